' Turns comma-separated text lines into typed records. Each class's Parse splits one line on
' commas and stores each column, by position, either in a ProtectedLong field or, for text
' columns, in a plain String. Parse always calls Initialize first. Initialize builds fresh
' ProtectedLong instances from the same fixed name string with 0 as the starting argument, so each
' Parse replaces whatever a previous call left in those fields. The read-only properties read the
' numbers back through GetValue and narrow them with CInt, while the two Flag properties report
' True only when the stored value equals 1. Parse must run before any property is read, and the
' only input checks are the ones that Split, array indexing and CInt already enforce.
Partial Public Class SevenIntRecord
    ''' <summary>
    ''' The seven fields take columns 0 through 6 of the parsed line in declaration order.
    ''' Initialize is what assigns them, so until the first Parse they hold only their default
    ''' values.
    ''' </summary>
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    Private _value5 As ProtectedLong
    Private _value6 As ProtectedLong
    Private _value7 As ProtectedLong
    ''' <summary>
    ''' Expects at least seven comma-separated integers, and any columns past the seventh are
    ''' ignored. With fewer columns, reading a missing part throws IndexOutOfRangeException after
    ''' Initialize has already replaced the fields. For "1,2,3", Value1 to Value3 are stored and the
    ''' call then fails on parts(3).
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        ' Runs before the split, so each parse starts from new instances and keeps nothing from an
        ' earlier line.
        Initialize("王国見聞録Ⅲ")
        ' Splitting on a single comma keeps empty columns. "4,,6" gives three parts, and CInt on
        ' the empty middle one throws InvalidCastException. An empty line yields one empty part
        ' and fails the same way.
        parts = line.Split(","c)
        ' CInt rounds fractional text to the nearest even integer, so "2.5" stores 2 and "3.5"
        ' stores 4. Text outside the Int32 range throws OverflowException.
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
        _value5.SetValue(CInt(parts(4)))
        _value6.SetValue(CInt(parts(5)))
        _value7.SetValue(CInt(parts(6)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            ' The value from GetValue is narrowed with CInt, which throws OverflowException if the
            ' result lies outside the Int32 range.
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value5 As Integer
        Get
            Return CInt(_value5.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value6 As Integer
        Get
            Return CInt(_value6.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value7 As Integer
        Get
            Return CInt(_value7.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' name is declared ByRef, but Parse passes a string literal, so VB hands over a temporary and
    ''' nothing assigned to name can reach the caller. Every field gets the same name, 0 and an
    ''' empty string as constructor arguments.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
        _value5 = New ProtectedLong(name, 0, "")
        _value6 = New ProtectedLong(name, 0, "")
        _value7 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Partial Public Class FourIntRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    ''' <summary>
    ''' Reads columns 0 to 3 as integers. "10,20,30,40,extra" parses because the fifth part is never
    ''' read, while "10,20,30" throws on parts(3).
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Parse calls this every time, so an instance can be re-parsed with a new line and keeps none
    ''' of the old numbers.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class ThreeIntRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    ''' <summary>
    ''' Needs at least three columns. Each CInt runs before its SetValue, so a bad value in column
    ''' 1, as in "7,x,9", leaves Value1 at 7 and Value2 and Value3 as Initialize built them.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Partial Public Class IntStringRecord
    ''' <summary>
    ''' The numeric column 0 goes through ProtectedLong, while the text column is kept as a plain
    ''' String outside Initialize.
    ''' </summary>
    Private _value As ProtectedLong
    ''' <summary>
    ''' Initialize does not reset this field, so if Parse throws before the label assignment, the
    ''' label from an earlier successful Parse stays next to a freshly built Value. Before any Parse
    ''' it is Nothing.
    ''' </summary>
    Private _label As String
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value.SetValue(CInt(parts(0)))
        ' Taken exactly as it appears, spaces included. Because the line was split on commas, a
        ' label cannot contain a comma, and text after a second comma is dropped: "5,abc,def"
        ' gives the label "abc".
        _label = parts(1)
    End Sub
    Public ReadOnly Property Value As Integer
        Get
            Return CInt(_value.GetValue())
        End Get
    End Property
    Public ReadOnly Property Label As String
        Get
            ' Returns the stored string with no conversion.
            Return _label
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class TenFieldRecord
    Private _value1 As ProtectedLong
    Private _label As String
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    ''' <summary>
    ''' Holds column 4 and is exposed only as a Boolean through Flag, never as an integer.
    ''' </summary>
    Private _flag As ProtectedLong
    Private _value4 As ProtectedLong
    Private _value5 As ProtectedLong
    Private _value6 As ProtectedLong
    Private _value7 As ProtectedLong
    Private _value8 As ProtectedLong
    ''' <summary>
    ''' Column 0 is Value1, column 1 is the label, columns 2 and 3 are Value2 and Value3, column 4
    ''' is the flag, and columns 5 through 9 are Value4 through Value8. Property numbers and column
    ''' indexes therefore differ from column 4 onward. "1,abc,2,3,1,4,5,6,7,8" gives Flag True and
    ''' Value8 = 8. At least ten parts are needed.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _label = parts(1)
        _value2.SetValue(CInt(parts(2)))
        _value3.SetValue(CInt(parts(3)))
        ' The flag column is parsed like any integer, so "2" or "-1" is accepted here and only
        ' interpreted later by Flag.
        _flag.SetValue(CInt(parts(4)))
        _value4.SetValue(CInt(parts(5)))
        _value5.SetValue(CInt(parts(6)))
        _value6.SetValue(CInt(parts(7)))
        _value7.SetValue(CInt(parts(8)))
        _value8.SetValue(CInt(parts(9)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' True only for a stored value of exactly 1. Values such as 0, 2 and -1 all give False, so the
    ''' column is not read as zero versus non-zero.
    ''' </summary>
    Public ReadOnly Property Flag As Boolean
        Get
            If _flag.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value5 As Integer
        Get
            Return CInt(_value5.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value6 As Integer
        Get
            Return CInt(_value6.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value7 As Integer
        Get
            Return CInt(_value7.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value8 As Integer
        Get
            Return CInt(_value8.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Builds nine ProtectedLong instances, including the flag. _label is not among them because it
    ''' is a String.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _flag = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
        _value5 = New ProtectedLong(name, 0, "")
        _value6 = New ProtectedLong(name, 0, "")
        _value7 = New ProtectedLong(name, 0, "")
        _value8 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class FourIntSetRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    ''' <summary>
    ''' Same four-integer layout as the other four-column records. Changing the column count means
    ''' editing Parse, the properties and Initialize together.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Partial Public Class FourIntListRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    ''' <summary>
    ''' Each of columns 0 to 3 must convert with CInt. A column such as "abc" throws
    ''' InvalidCastException and stops the parse at that column, leaving earlier columns stored.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class FourIntTableRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    ''' <summary>
    ''' A trailing comma, as in "1,2,3,4,", produces a fifth, empty part. The parse still succeeds
    ''' because only parts 0 to 3 are read.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Must create every field that Parse writes to, since Parse calls SetValue on these instances
    ''' straight after this returns.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Partial Public Class LabeledSixRecord
    Private _value1 As ProtectedLong
    ''' <summary>
    ''' A plain String like the other labels. It keeps its previous value when Parse fails at column
    ''' 0.
    ''' </summary>
    Private _label As String
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    Private _value5 As ProtectedLong
    ''' <summary>
    ''' Needs six parts: an integer, a label, then four integers mapped to Value2 through Value5.
    ''' For "9,abc,1,2,3,4", Value1 is 9 and Value5 is 4.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _label = parts(1)
        _value2.SetValue(CInt(parts(2)))
        _value3.SetValue(CInt(parts(3)))
        _value4.SetValue(CInt(parts(4)))
        _value5.SetValue(CInt(parts(5)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value5 As Integer
        Get
            Return CInt(_value5.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
        _value5 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class SixIntRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    Private _value5 As ProtectedLong
    Private _value6 As ProtectedLong
    ''' <summary>
    ''' Reads only columns 0 to 5. A line of seven integers parses with the seventh ignored, so an
    ''' extra or shifted column goes unnoticed instead of raising an error.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
        _value5.SetValue(CInt(parts(4)))
        _value6.SetValue(CInt(parts(5)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value5 As Integer
        Get
            Return CInt(_value5.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value6 As Integer
        Get
            Return CInt(_value6.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
        _value5 = New ProtectedLong(name, 0, "")
        _value6 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Partial Public Class FiveIntRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    Private _value5 As ProtectedLong
    ''' <summary>
    ''' Needs at least five columns. On "1,2,3,4" the failure comes at parts(4), after Value1 to
    ''' Value4 have been stored.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
        _value5.SetValue(CInt(parts(4)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value5 As Integer
        Get
            Return CInt(_value5.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
        _value5 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class IntIntStringRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    ''' <summary>
    ''' Set from column 2, after both integers. A failure in either numeric column therefore keeps
    ''' any label from an earlier Parse.
    ''' </summary>
    Private _label As String
    ''' <summary>
    ''' The layout is integer, integer, text. For "3,4,abc", Value1 is 3, Value2 is 4 and Label is
    ''' "abc". With only two parts, reading the label throws IndexOutOfRangeException after both
    ''' numbers are stored.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _label = parts(2)
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property
    ''' <summary>
    ''' Only the two numeric fields are rebuilt; Parse overwrites _label directly.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Partial Public Class FourIntEntryRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    ''' <summary>
    ''' Four integer columns in order. Columns past the fourth are ignored, and a missing one throws
    ''' on its index.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class SixIntTableRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    Private _value5 As ProtectedLong
    Private _value6 As ProtectedLong
    ''' <summary>
    ''' Each SetValue receives an Integer that has already been converted. A conversion error
    ''' therefore surfaces before the field for that column is written.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
        _value4.SetValue(CInt(parts(3)))
        _value5.SetValue(CInt(parts(4)))
        _value6.SetValue(CInt(parts(5)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value5 As Integer
        Get
            Return CInt(_value5.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value6 As Integer
        Get
            Return CInt(_value6.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
        _value5 = New ProtectedLong(name, 0, "")
        _value6 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class IntStringIntRecord
    Private _value1 As ProtectedLong
    Private _label As String
    Private _value2 As ProtectedLong
    ''' <summary>
    ''' The layout is integer, text, integer. A failure in column 2 happens after the label has been
    ''' replaced, so the record then holds the new label with Value2 as Initialize built it.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _label = parts(1)
        _value2.SetValue(CInt(parts(2)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds only the two numeric fields; Parse overwrites _label itself.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class FourteenFieldRecord
    Private _value1 As ProtectedLong
    Private _label As String
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    Private _value4 As ProtectedLong
    Private _value5 As ProtectedLong
    Private _value6 As ProtectedLong
    Private _value7 As ProtectedLong
    Private _value8 As ProtectedLong
    Private _value9 As ProtectedLong
    Private _value10 As ProtectedLong
    Private _value11 As ProtectedLong
    ''' <summary>
    ''' Column 12, which sits between Value11 and Value12 rather than at the end of the line.
    ''' </summary>
    Private _flag As ProtectedLong
    Private _value12 As ProtectedLong
    ''' <summary>
    ''' Needs fourteen parts. Columns 2 through 11 fill Value2 through Value11, column 12 feeds Flag
    ''' and column 13 fills Value12. So after the label each ValueN comes from column N, except
    ''' Value12, which comes from column 13.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _label = parts(1)
        _value2.SetValue(CInt(parts(2)))
        _value3.SetValue(CInt(parts(3)))
        _value4.SetValue(CInt(parts(4)))
        _value5.SetValue(CInt(parts(5)))
        _value6.SetValue(CInt(parts(6)))
        _value7.SetValue(CInt(parts(7)))
        _value8.SetValue(CInt(parts(8)))
        _value9.SetValue(CInt(parts(9)))
        _value10.SetValue(CInt(parts(10)))
        _value11.SetValue(CInt(parts(11)))
        ' Any integer is accepted here. Only Flag decides what the stored number means.
        _flag.SetValue(CInt(parts(12)))
        _value12.SetValue(CInt(parts(13)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value4 As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value5 As Integer
        Get
            Return CInt(_value5.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value6 As Integer
        Get
            Return CInt(_value6.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value7 As Integer
        Get
            Return CInt(_value7.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value8 As Integer
        Get
            Return CInt(_value8.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value9 As Integer
        Get
            Return CInt(_value9.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value10 As Integer
        Get
            Return CInt(_value10.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value11 As Integer
        Get
            Return CInt(_value11.GetValue())
        End Get
    End Property
    Public ReadOnly Property Flag As Boolean
        Get
            ' Same rule as the other Flag: only a stored 1 reads as True, and every other number
            ' reads as False.
            If _flag.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property Value12 As Integer
        Get
            Return CInt(_value12.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Thirteen instances, one for each numeric column including the flag.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
        _value4 = New ProtectedLong(name, 0, "")
        _value5 = New ProtectedLong(name, 0, "")
        _value6 = New ProtectedLong(name, 0, "")
        _value7 = New ProtectedLong(name, 0, "")
        _value8 = New ProtectedLong(name, 0, "")
        _value9 = New ProtectedLong(name, 0, "")
        _value10 = New ProtectedLong(name, 0, "")
        _value11 = New ProtectedLong(name, 0, "")
        _flag = New ProtectedLong(name, 0, "")
        _value12 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Partial Public Class ThreeIntPairRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    ''' <summary>
    ''' Three integers from columns 0 to 2. A four-column line also parses, with the fourth column
    ''' ignored.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Partial Public Class ThreeIntTableRecord
    Private _value1 As ProtectedLong
    Private _value2 As ProtectedLong
    Private _value3 As ProtectedLong
    ''' <summary>
    ''' Same layout as ThreeIntRecord. A leading comma, as in ",1,2", makes column 0 empty and
    ''' throws InvalidCastException before any value is stored.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _value2.SetValue(CInt(parts(1)))
        _value3.SetValue(CInt(parts(2)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value3 As Integer
        Get
            Return CInt(_value3.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
        _value3 = New ProtectedLong(name, 0, "")
    End Sub
End Class

Public Class IntStringIntSetRecord
    Private _value1 As ProtectedLong
    Private _label As String
    Private _value2 As ProtectedLong
    ''' <summary>
    ''' The layout is integer, text, integer. For "8,abc,2", Value1 is 8, Label is "abc" and Value2
    ''' is 2.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize("王国見聞録Ⅲ")
        parts = line.Split(","c)
        _value1.SetValue(CInt(parts(0)))
        _label = parts(1)
        _value2.SetValue(CInt(parts(2)))
    End Sub
    Public ReadOnly Property Value1 As Integer
        Get
            Return CInt(_value1.GetValue())
        End Get
    End Property
    Public ReadOnly Property Label As String
        Get
            ' Returns Nothing until some Parse has reached the label assignment.
            Return _label
        End Get
    End Property
    Public ReadOnly Property Value2 As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the two numeric fields for each Parse; the label is replaced only when Parse
    ''' reaches column 1.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _value1 = New ProtectedLong(name, 0, "")
        _value2 = New ProtectedLong(name, 0, "")
    End Sub
End Class
