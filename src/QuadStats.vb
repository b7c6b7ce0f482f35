''' <summary>
''' Holds small groups of integer counters behind ordinary Integer or Boolean properties, each
''' counter kept in its own ProtectedLong that is read through GetValue and written through
''' SetValue. Each holder builds its ProtectedLong objects in a private InitializeFields that gives
''' every one the same key and a starting 0. The classes with a constructor call it there, so their
''' properties work as soon as the object exists. QuadStats, PairStats2 and Route can also save
''' themselves to a semicolon-joined string and rebuild from one. The row and record classes instead
''' fill themselves from one comma-separated line under a fixed key and then expose read-only
''' values, while Accumulator keeps two plain Integer fields.
''' </summary>
Public Class QuadStats
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    Private thirdValue As ProtectedLong
    Private fourthValue As ProtectedLong
    Public Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
        Set(ByVal value As Integer)
            firstValue.SetValue(value)
        End Set
    End Property
    Public Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
        Set(ByVal value As Integer)
            secondValue.SetValue(value)
        End Set
    End Property
    Public Property Third As Integer
        Get
            Return thirdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            thirdValue.SetValue(value)
        End Set
    End Property
    Public Property Fourth As Integer
        Get
            Return fourthValue.GetValue
        End Get
        Set(ByVal value As Integer)
            fourthValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Creates a fresh ProtectedLong for every counter, all with the caller's key, an initial 0 and
    ''' an empty third argument; both constructors call this first so no field is Nothing when a
    ''' property is touched.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
        thirdValue = New ProtectedLong(key, 0, "")
        fourthValue = New ProtectedLong(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
    ''' <summary>
    ''' Writes the four values in field order joined by semicolons, the layout the two-argument
    ''' constructor reads back; for example First=3, Second=0, Third=12, Fourth=7 gives "3;0;12;7".
    ''' </summary>
    Public Function Serialize() As String
        Dim parts(3) As String, result As String
        parts(0) = firstValue.GetValue
        parts(1) = secondValue.GetValue
        parts(2) = thirdValue.GetValue
        parts(3) = fourthValue.GetValue
        result = Join(parts, ";")
        Return result
    End Function
    ''' <summary>
    ''' Rebuilds an instance from text in the Serialize layout: the counters are created first, then
    ''' each semicolon-separated part is parsed with CInt and stored in field order.
    ''' </summary>
    Sub New(ByRef key As String, data As String)
        Dim text As String, parts() As String
        InitializeFields(key)
        text = data
        ' Splitting an empty string still returns one empty element, so UBound is at least 0 and
        ' the first CInt always runs; a blank or non-numeric part makes CInt throw.
        parts = text.Split(";")
        ' Each guard only skips parts that are absent, so "8;2" sets First and Second and leaves
        ' Third and Fourth at 0, and parts after the fourth are ignored; CInt rounds a decimal
        ' part to the nearest even integer, so "2.5" stores 2.
        If UBound(parts) >= 0 Then firstValue.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then secondValue.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then thirdValue.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then fourthValue.SetValue(CInt(parts(3)))
    End Sub
End Class
Public Class PairStats2
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    Public Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
        Set(ByVal value As Integer)
            firstValue.SetValue(value)
        End Set
    End Property
    Public Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
        Set(ByVal value As Integer)
            secondValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Second is shifted in place through ProtectedLong's own Decrease rather than by a
    ''' get-then-set; IncreaseSecond below is its counterpart.
    ''' </summary>
    Public Sub DecreaseSecond(ByVal amount As Integer)
        secondValue.Decrease(amount)
    End Sub
    Public Sub IncreaseSecond(ByVal amount As Integer)
        secondValue.Increase(amount)
    End Sub
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
    ''' <summary>
    ''' Produces "First;Second", e.g. 10 and 4 give "10;4", the layout the two-argument constructor
    ''' expects.
    ''' </summary>
    Public Function Serialize() As String
        Dim parts(1) As String, result As String
        parts(0) = firstValue.GetValue
        parts(1) = secondValue.GetValue
        result = Join(parts, ";")
        Return result
    End Function
    Sub New(ByRef key As String, data As String)
        Dim text As String, parts() As String
        InitializeFields(key)
        text = data
        parts = text.Split(";")
        ' With a single part such as "10", only First is set and Second keeps the 0 from
        ' InitializeFields.
        If UBound(parts) >= 0 Then firstValue.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then secondValue.SetValue(CInt(parts(1)))
    End Sub
End Class
Partial Public Class TripleStats
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    Private thirdValue As ProtectedLong
    Public Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
        Set(ByVal value As Integer)
            firstValue.SetValue(value)
        End Set
    End Property
    Public Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
        Set(ByVal value As Integer)
            secondValue.SetValue(value)
        End Set
    End Property
    Public Property Third As Integer
        Get
            Return thirdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            thirdValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Creates the three counters with the caller's key, so each starts at 0 and the properties are
    ''' usable at once.
    ''' </summary>
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
        thirdValue = New ProtectedLong(key, 0, "")
    End Sub
End Class
Public Class SextetStats
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    Private thirdValue As ProtectedLong
    Private fourthValue As ProtectedLong
    Private fifthValue As ProtectedLong
    Private sixthValue As ProtectedLong
    Public Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
        Set(ByVal value As Integer)
            firstValue.SetValue(value)
        End Set
    End Property
    Public Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
        Set(ByVal value As Integer)
            secondValue.SetValue(value)
        End Set
    End Property
    Public Property Third As Integer
        Get
            Return thirdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            thirdValue.SetValue(value)
        End Set
    End Property
    Public Property Fourth As Integer
        Get
            Return fourthValue.GetValue
        End Get
        Set(ByVal value As Integer)
            fourthValue.SetValue(value)
        End Set
    End Property
    Public Property Fifth As Integer
        Get
            Return fifthValue.GetValue
        End Get
        Set(ByVal value As Integer)
            fifthValue.SetValue(value)
        End Set
    End Property
    Public Property Sixth As Integer
        Get
            Return sixthValue.GetValue
        End Get
        Set(ByVal value As Integer)
            sixthValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Six counters, all under one key and starting at 0; the constructor runs this before any
    ''' property can be reached, since the fields are Nothing until then.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
        thirdValue = New ProtectedLong(key, 0, "")
        fourthValue = New ProtectedLong(key, 0, "")
        fifthValue = New ProtectedLong(key, 0, "")
        sixthValue = New ProtectedLong(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
End Class
Public Class MixedStats
    Private baseValue As ProtectedLong
    ''' <summary>
    ''' Three slots, indexes 0 to 2, reached through the default Slot property rather than through
    ''' named properties.
    ''' </summary>
    Private slotValues(2) As ProtectedLong
    ''' <summary>
    ''' The three text fields are plain Strings, not ProtectedLong, and start as Nothing because
    ''' InitializeFields never sets them.
    ''' </summary>
    Private titleValue As String
    Private subtitleValue As String
    Private noteValue As String
    Private extraValue As ProtectedLong
    Private bonusValue As ProtectedLong
    Private penaltyValue As ProtectedLong
    Public Property Base As Integer
        Get
            Return baseValue.GetValue
        End Get
        Set(ByVal value As Integer)
            baseValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Being the default property, it lets an instance be indexed directly, e.g. stats(1) = 40
    ''' writes the middle slot.
    ''' </summary>
    Default Public Property Slot(ByVal index As Integer) As Integer
        Get
            Dim result As Integer = 0
            ' Indexes of 3 or more are not stored: reading Slot(3) returns 0 and writing it does
            ' nothing.
            If index < 3 Then result = slotValues(index).GetValue()
            Return result
        End Get
        Set(ByVal value As Integer)
            If index < 3 Then slotValues(index).SetValue(value)
        End Set
    End Property
    Public Property Title As String
        Get
            Dim result As String = titleValue
            Return result
        End Get
        Set(ByVal value As String)
            titleValue = value
        End Set
    End Property
    Public Property Subtitle As String
        Get
            Dim result As String = subtitleValue
            Return result
        End Get
        Set(ByVal value As String)
            subtitleValue = value
        End Set
    End Property
    Public Property Note As String
        Get
            Dim result As String = noteValue
            Return result
        End Get
        Set(ByVal value As String)
            noteValue = value
        End Set
    End Property
    Public Property Extra As Integer
        Get
            Return extraValue.GetValue
        End Get
        Set(ByVal value As Integer)
            extraValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Extra is lowered in place through ProtectedLong.Decrease; AddPrize below raises the same
    ''' counter.
    ''' </summary>
    Public Sub DecreaseExtra(ByVal amount As Integer)
        extraValue.Decrease(amount)
    End Sub
    ''' <summary>
    ''' Adds a lottery payout to Extra (the turn's prize total).
    ''' </summary>
    Public Sub AddPrize(ByVal amount As Integer)
        extraValue.Increase(amount)
    End Sub
    Public Property Bonus As Integer
        Get
            Return bonusValue.GetValue
        End Get
        Set(ByVal value As Integer)
            bonusValue.SetValue(value)
        End Set
    End Property
    Public Property Penalty As Integer
        Get
            Return penaltyValue.GetValue
        End Get
        Set(ByVal value As Integer)
            penaltyValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Builds the base, the three slots and the three trailing counters under one key; the text
    ''' fields are not set here because they are not ProtectedLong.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        baseValue = New ProtectedLong(key, 0, "")
        slotValues(0) = New ProtectedLong(key, 0, "")
        slotValues(1) = New ProtectedLong(key, 0, "")
        slotValues(2) = New ProtectedLong(key, 0, "")
        extraValue = New ProtectedLong(key, 0, "")
        bonusValue = New ProtectedLong(key, 0, "")
        penaltyValue = New ProtectedLong(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
End Class
Partial Public Class Route
    Private primaryValue As ProtectedLong
    Private enabledValue As ProtectedLong
    Public Property Primary As Integer
        Get
            Return primaryValue.GetValue
        End Get
        Set(ByVal value As Integer)
            primaryValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' The flag is stored as a number: True writes 1 and False writes 0, and on reading only an
    ''' exact 1 counts as True.
    ''' </summary>
    Public Property IsEnabled As Boolean
        Get
            ' A stored value of 2, which the two-argument constructor can load, therefore reads as
            ' False.
            If enabledValue.GetValue = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then enabledValue.SetValue(1) Else enabledValue.SetValue(0)
        End Set
    End Property
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
    ''' <summary>
    ''' Writes "Primary;flag" with the flag as its stored number, e.g. Primary 5 while enabled gives
    ''' "5;1".
    ''' </summary>
    Public Function Serialize() As String
        Dim parts(1) As String, result As String
        parts(0) = primaryValue.GetValue
        parts(1) = enabledValue.GetValue
        result = Join(parts, ";")
        Return result
    End Function
    Sub New(ByRef key As String, data As String)
        Dim text As String, parts() As String
        InitializeFields(key)
        text = data
        parts = text.Split(";")
        If UBound(parts) >= 0 Then primaryValue.SetValue(CInt(parts(0)))
        ' The second part goes straight into the flag counter without being limited to 0 or 1.
        If UBound(parts) >= 1 Then enabledValue.SetValue(CInt(parts(1)))
    End Sub
    Private Sub InitializeFields(ByRef key As String)
        primaryValue = New ProtectedLong(key, 0, "")
        enabledValue = New ProtectedLong(key, 0, "")
    End Sub
End Class
''' <summary>
''' Two plain Integers with no ProtectedLong wrapping and no key; both start at 0, the Integer field
''' default.
''' </summary>
Public Class Accumulator
    Private storedBase As Integer
    Private storedCurrent As Integer
    Public Property BaseValue As Integer
        Get
            Return storedBase
        End Get
        Set(ByVal value As Integer)
            storedBase = value
        End Set
    End Property
    Public Property CurrentValue As Integer
        Get
            Return storedCurrent
        End Get
        Set(ByVal value As Integer)
            storedCurrent = value
        End Set
    End Property
    ''' <summary>
    ''' Increase and Decrease change only CurrentValue, so with base 50 and current 50, Decrease(20)
    ''' leaves base 50 and current 30.
    ''' </summary>
    Public Sub Increase(ByVal amount As Integer)
        storedCurrent += amount
    End Sub
    Public Sub Decrease(ByVal amount As Integer)
        storedCurrent -= amount
    End Sub
End Class
Partial Public Class FiveFieldRow
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    Private thirdValue As ProtectedLong
    Private fourthValue As ProtectedLong
    Private fifthValue As ProtectedLong
    ''' <summary>
    ''' Fills all five values from one comma-separated line under a fixed literal key; no
    ''' constructor creates the fields, so this must run before any property is read.
    ''' </summary>
    Public Sub LoadFromText(ByVal line As String)
        Dim fields() As String
        ' Recreating the fields on every call means a second load replaces the earlier objects
        ' rather than updating them.
        InitializeFields("王国見聞録Ⅲ")
        ' The line needs at least five fields because fields(4) is read unconditionally, and extra
        ' fields are ignored; "1,2,3,4,5" gives First 1 and Fifth 5, while a four-field line
        ' throws after the first four are already stored.
        fields = line.Split(",")
        firstValue.SetValue(CInt(fields(0))) : secondValue.SetValue(CInt(fields(1)))
        thirdValue.SetValue(CInt(fields(2))) : fourthValue.SetValue(CInt(fields(3)))
        fifthValue.SetValue(CInt(fields(4)))
    End Sub
    ''' <summary>
    ''' Read-only: a value changes only when LoadFromText runs again.
    ''' </summary>
    Public ReadOnly Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Third As Integer
        Get
            Return thirdValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Fourth As Integer
        Get
            Return fourthValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Fifth As Integer
        Get
            Return fifthValue.GetValue
        End Get
    End Property
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
        thirdValue = New ProtectedLong(key, 0, "")
        fourthValue = New ProtectedLong(key, 0, "")
        fifthValue = New ProtectedLong(key, 0, "")
    End Sub
End Class
Public Class QuadFieldRow
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    Private thirdValue As ProtectedLong
    Private fourthValue As ProtectedLong
    ''' <summary>
    ''' Reads exactly four comma-separated numbers under the same fixed key; a line with fewer than
    ''' four throws when the missing index is reached.
    ''' </summary>
    Public Sub LoadFromText(ByVal line As String)
        Dim fields() As String
        InitializeFields("王国見聞録Ⅲ")
        fields = line.Split(",")
        firstValue.SetValue(CInt(fields(0))) : secondValue.SetValue(CInt(fields(1)))
        thirdValue.SetValue(CInt(fields(2))) : fourthValue.SetValue(CInt(fields(3)))
    End Sub
    Public ReadOnly Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Third As Integer
        Get
            Return thirdValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Fourth As Integer
        Get
            Return fourthValue.GetValue
        End Get
    End Property
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
        thirdValue = New ProtectedLong(key, 0, "")
        fourthValue = New ProtectedLong(key, 0, "")
    End Sub
End Class
Partial Public Class FiveFieldRecord
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    Private thirdValue As ProtectedLong
    Private fourthValue As ProtectedLong
    Private fifthValue As ProtectedLong
    ''' <summary>
    ''' Five numbers from one comma-separated line under the fixed key, loaded in field order after
    ''' the fields are recreated.
    ''' </summary>
    Public Sub LoadFromText(ByVal line As String)
        Dim fields() As String
        InitializeFields("王国見聞録Ⅲ")
        fields = line.Split(",")
        ' If fields(2) is not numeric, CInt throws after First and Second are stored, leaving
        ' Third to Fifth at 0 in the fresh fields.
        firstValue.SetValue(CInt(fields(0))) : secondValue.SetValue(CInt(fields(1)))
        thirdValue.SetValue(CInt(fields(2))) : fourthValue.SetValue(CInt(fields(3)))
        fifthValue.SetValue(CInt(fields(4)))
    End Sub
    Public ReadOnly Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Third As Integer
        Get
            Return thirdValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Fourth As Integer
        Get
            Return fourthValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Fifth As Integer
        Get
            Return fifthValue.GetValue
        End Get
    End Property
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
        thirdValue = New ProtectedLong(key, 0, "")
        fourthValue = New ProtectedLong(key, 0, "")
        fifthValue = New ProtectedLong(key, 0, "")
    End Sub
End Class
Partial Public Class PairFieldRow
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    ''' <summary>
    ''' Only the first two comma-separated numbers are parsed, so "7,9,x" still loads 7 and 9.
    ''' </summary>
    Public Sub LoadFromText(ByVal line As String)
        Dim fields() As String
        InitializeFields("王国見聞録Ⅲ")
        fields = line.Split(",")
        firstValue.SetValue(CInt(fields(0))) : secondValue.SetValue(CInt(fields(1)))
    End Sub
    Public ReadOnly Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
    End Property
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
    End Sub
End Class
Partial Public Class TripleTotals
    Private firstValue As ProtectedLong
    Private secondValue As ProtectedLong
    Private thirdValue As ProtectedLong
    Public Property First As Integer
        Get
            Return firstValue.GetValue
        End Get
        Set(ByVal value As Integer)
            firstValue.SetValue(value)
        End Set
    End Property
    Public Property Second As Integer
        Get
            Return secondValue.GetValue
        End Get
        Set(ByVal value As Integer)
            secondValue.SetValue(value)
        End Set
    End Property
    Public Property Third As Integer
        Get
            Return thirdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            thirdValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Only the caller's key is needed; all three totals begin at 0 and are changed through the
    ''' setters.
    ''' </summary>
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
    Private Sub InitializeFields(ByRef key As String)
        firstValue = New ProtectedLong(key, 0, "")
        secondValue = New ProtectedLong(key, 0, "")
        thirdValue = New ProtectedLong(key, 0, "")
    End Sub
End Class
