''' <summary>
''' Holds one character row read from a comma-separated line. LoadRecord first rebuilds every
''' ProtectedLong through InitializeFields, then splits the text. It keeps column 1 as the Label
''' string and stores each other column from 0 to 22 in its own ProtectedLong. The read-only Stat
''' properties convert those values back to Integer through GetValue. Stat values reflect a line
''' only after LoadRecord has run, and each later load replaces all of them.
''' </summary>
Public Class CharacterRecord
    ''' <summary>
    ''' Holds column 0. There is no _stat1 because column 1 is the text kept in _label.
    ''' </summary>
    Private _stat0 As ProtectedLong
    ''' <summary>
    ''' InitializeFields never touches this field. If a load fails before column 1 is assigned, the
    ''' label from the previous successful load stays in place.
    ''' </summary>
    Private _label As String
    Private _stat2 As ProtectedLong
    Private _stat3 As ProtectedLong
    Private _stat4 As ProtectedLong
    Private _stat5 As ProtectedLong
    Private _stat6 As ProtectedLong
    Private _stat7 As ProtectedLong
    Private _stat8 As ProtectedLong
    Private _stat9 As ProtectedLong
    Private _stat10 As ProtectedLong
    Private _stat11 As ProtectedLong
    Private _stat12 As ProtectedLong
    Private _stat13 As ProtectedLong
    Private _stat14 As ProtectedLong
    Private _stat15 As ProtectedLong
    Private _stat16 As ProtectedLong
    Private _stat17 As ProtectedLong
    Private _stat18 As ProtectedLong
    Private _stat19 As ProtectedLong
    Private _stat20 As ProtectedLong
    Private _stat21 As ProtectedLong
    Private _stat22 As ProtectedLong

    ''' <summary>
    ''' Leaves every ProtectedLong field unassigned. They are created only when LoadRecord calls
    ''' InitializeFields.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Needs at least 23 comma-separated columns (indices 0 to 22). Extra columns are ignored, and
    ''' a shorter line raises IndexOutOfRangeException at the first missing index. Each numeric
    ''' column goes through CInt, so an empty or non-numeric column raises InvalidCastException.
    ''' Decimal text is rounded half to even: "2.5" is stored as 2 and "3.5" as 4. If an exception
    ''' occurs, the columns before the bad one hold new values and the later ones stay as
    ''' InitializeFields built them.
    ''' </summary>
    Public Sub LoadRecord(ByVal e As String)
        Dim ss() As String
        ' Rebuilding before parsing stops any numeric value from an earlier load from surviving
        ' into this one. Every ProtectedLong gets the same fixed string literal as its first
        ' argument.
        InitializeFields("王国見聞録Ⅲ")
        ' The label cannot contain a comma. A comma would split it into two columns and shift
        ' every later stat by one position.
        ss = e.Split(","c)
        _stat0.SetValue(CInt(ss(0)))
        ' Column 1 is stored as plain text, with no numeric conversion and no ProtectedLong.
        _label = ss(1)
        _stat2.SetValue(CInt(ss(2)))
        _stat3.SetValue(CInt(ss(3)))
        _stat4.SetValue(CInt(ss(4)))
        _stat5.SetValue(CInt(ss(5)))
        _stat6.SetValue(CInt(ss(6)))
        _stat7.SetValue(CInt(ss(7)))
        _stat8.SetValue(CInt(ss(8)))
        _stat9.SetValue(CInt(ss(9)))
        _stat10.SetValue(CInt(ss(10)))
        _stat11.SetValue(CInt(ss(11)))
        _stat12.SetValue(CInt(ss(12)))
        _stat13.SetValue(CInt(ss(13)))
        _stat14.SetValue(CInt(ss(14)))
        _stat15.SetValue(CInt(ss(15)))
        _stat16.SetValue(CInt(ss(16)))
        _stat17.SetValue(CInt(ss(17)))
        _stat18.SetValue(CInt(ss(18)))
        _stat19.SetValue(CInt(ss(19)))
        _stat20.SetValue(CInt(ss(20)))
        _stat21.SetValue(CInt(ss(21)))
        ' Column 22 is the last column read. Any text after it on the line is never looked at.
        _stat22.SetValue(CInt(ss(22)))
    End Sub

    ''' <summary>
    ''' Every Stat getter narrows GetValue's result with CInt. That throws OverflowException if the
    ''' value held lies outside the Integer range.
    ''' </summary>
    Public ReadOnly Property Stat0() As Integer
        Get
            Return CInt(_stat0.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Returns whatever text column 1 held, including surrounding spaces, because Split does no
    ''' trimming.
    ''' </summary>
    Public ReadOnly Property Label() As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Stat2() As Integer
        Get
            Return CInt(_stat2.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat3() As Integer
        Get
            Return CInt(_stat3.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat4() As Integer
        Get
            Return CInt(_stat4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat5() As Integer
        Get
            Return CInt(_stat5.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat6() As Integer
        Get
            Return CInt(_stat6.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat7() As Integer
        Get
            Return CInt(_stat7.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat8() As Integer
        Get
            Return CInt(_stat8.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat9() As Integer
        Get
            Return CInt(_stat9.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat10() As Integer
        Get
            Return CInt(_stat10.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat11() As Integer
        Get
            Return CInt(_stat11.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat12() As Integer
        Get
            Return CInt(_stat12.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat13() As Integer
        Get
            Return CInt(_stat13.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat14() As Integer
        Get
            Return CInt(_stat14.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat15() As Integer
        Get
            Return CInt(_stat15.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat16() As Integer
        Get
            Return CInt(_stat16.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat17() As Integer
        Get
            Return CInt(_stat17.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat18() As Integer
        Get
            Return CInt(_stat18.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat19() As Integer
        Get
            Return CInt(_stat19.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat20() As Integer
        Get
            Return CInt(_stat20.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat21() As Integer
        Get
            Return CInt(_stat21.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stat22() As Integer
        Get
            Return CInt(_stat22.GetValue())
        End Get
    End Property

    ''' <summary>
    ''' Creates a fresh ProtectedLong for each of the 22 numeric fields, all with the same three
    ''' arguments, and discards any earlier instances. Leaving _label untouched is why the label can
    ''' outlive a failed load.
    ''' </summary>
    Private Sub InitializeFields(ByRef e As String)
        _stat0 = New ProtectedLong(e, 0L, "")
        _stat2 = New ProtectedLong(e, 0L, "")
        _stat3 = New ProtectedLong(e, 0L, "")
        _stat4 = New ProtectedLong(e, 0L, "")
        _stat5 = New ProtectedLong(e, 0L, "")
        _stat6 = New ProtectedLong(e, 0L, "")
        _stat7 = New ProtectedLong(e, 0L, "")
        _stat8 = New ProtectedLong(e, 0L, "")
        _stat9 = New ProtectedLong(e, 0L, "")
        _stat10 = New ProtectedLong(e, 0L, "")
        _stat11 = New ProtectedLong(e, 0L, "")
        _stat12 = New ProtectedLong(e, 0L, "")
        _stat13 = New ProtectedLong(e, 0L, "")
        _stat14 = New ProtectedLong(e, 0L, "")
        _stat15 = New ProtectedLong(e, 0L, "")
        _stat16 = New ProtectedLong(e, 0L, "")
        _stat17 = New ProtectedLong(e, 0L, "")
        _stat18 = New ProtectedLong(e, 0L, "")
        _stat19 = New ProtectedLong(e, 0L, "")
        _stat20 = New ProtectedLong(e, 0L, "")
        _stat21 = New ProtectedLong(e, 0L, "")
        _stat22 = New ProtectedLong(e, 0L, "")
    End Sub
End Class
