''' <summary>
''' Holds four groups of character numbers: vital stats, status flags, resource totals and attribute
''' scores. Each value lives in a ProtectedLong field behind an Integer or Boolean property, and
''' some values also have Add or Subtract helpers that call Increase or Decrease. Every class
''' follows the same pattern: a private init_setinstance builds all fields from the shared
''' buffer_init, and the one-argument constructor stops there. The two-argument constructor goes
''' further and fills the fields by position from a semicolon-separated string. Serialize writes the
''' same fields in the same order joined by semicolons, so its output can be passed back to the
''' two-argument constructor to rebuild the values.
''' </summary>
Public Class VitalStats
    ''' <summary>
    ''' Each field stays Nothing until init_setinstance creates it, so every member depends on a
    ''' constructor having called that method first.
    ''' </summary>
    Private hpValue As ProtectedLong
    Private energyValue As ProtectedLong
    Private moraleValue As ProtectedLong
    Private fatigueValue As ProtectedLong
    ''' <summary>
    ''' Stores the alive flag as a number; IsAlive reads 1 as True and any other value as False.
    ''' </summary>
    Private aliveValue As ProtectedLong

    ''' <summary>
    ''' Hp has no add or subtract helper, so callers change it by reading, computing and writing
    ''' back through this property.
    ''' </summary>
    Public Property Hp() As Integer
        Get
            Return CInt(Me.hpValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.hpValue.SetValue(value)
        End Set
    End Property

    Public Property Energy() As Integer
        Get
            Return CInt(Me.energyValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.energyValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Changes energy through Increase instead of a read-modify-write through the Energy property,
    ''' leaving the arithmetic to ProtectedLong.
    ''' </summary>
    Public Sub AddEnergy(ByVal val As Integer)
        Call Me.energyValue.Increase(val)
    End Sub
    Public Sub SubtractEnergy(ByVal val As Integer)
        Call Me.energyValue.Decrease(val)
    End Sub

    Public Property Morale() As Integer
        Get
            Return CInt(Me.moraleValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.moraleValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Morale can be lowered in place but has no matching add helper; raising it goes through the
    ''' Morale setter.
    ''' </summary>
    Public Sub SubtractMorale(ByVal val As Integer)
        Call Me.moraleValue.Decrease(val)
    End Sub

    Public Property Fatigue() As Integer
        Get
            Return CInt(Me.fatigueValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.fatigueValue.SetValue(value)
        End Set
    End Property
    Public Sub AddFatigue(ByVal val As Integer)
        Call Me.fatigueValue.Increase(val)
    End Sub
    Public Sub SubtractFatigue(ByVal val As Integer)
        Call Me.fatigueValue.Decrease(val)
    End Sub

    ''' <summary>
    ''' Reads True only when the stored number is exactly 1, so a value such as 2 loaded by the
    ''' two-argument constructor reads as False. The setter writes only 1 or 0, so a flag set here
    ''' survives a Serialize round trip unchanged.
    ''' </summary>
    Public Property IsAlive() As Boolean
        Get
            If Me.aliveValue.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.aliveValue.SetValue(1)
            Else
                Me.aliveValue.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates all five fields with the same arguments and passes the caller's buffer variable by
    ''' reference to each one. Both constructors call this first because every property dereferences
    ''' these fields.
    ''' </summary>
    Private Sub init_setinstance(ByRef buffer As String)
        Me.hpValue = New ProtectedLong(buffer, 0, "")
        Me.energyValue = New ProtectedLong(buffer, 0, "")
        Me.moraleValue = New ProtectedLong(buffer, 0, "")
        Me.fatigueValue = New ProtectedLong(buffer, 0, "")
        Me.aliveValue = New ProtectedLong(buffer, 0, "")
    End Sub

    Public Sub New(ByRef buffer_init As String)  '初期化時データ

        Me.init_setinstance(buffer_init)

    End Sub

    ''' <summary>
    ''' Writes the fields in the fixed order hp, energy, morale, fatigue, alive, which the
    ''' two-argument constructor reads back by position. For example, Hp 10, Energy 5, Morale 3,
    ''' Fatigue 0 and alive gives "10;5;3;0;1".
    ''' </summary>
    Public Function Serialize() As String
        Dim output As String() = New String(4) {}
        output(0) = CStr(Me.hpValue.GetValue())
        output(1) = CStr(Me.energyValue.GetValue())
        output(2) = CStr(Me.moraleValue.GetValue())
        output(3) = CStr(Me.fatigueValue.GetValue())
        output(4) = CStr(Me.aliveValue.GetValue())

        Dim output_con As String
        output_con = Join(output, ";")

        Return output_con
    End Function

    Public Sub New(ByRef buffer_init As String, ByVal buffer As String)    '実働時データ

        Call Me.init_setinstance(buffer_init)

        Dim strArray As String()
        ' Split gives one part per field, and an empty buffer still gives one empty part.
        strArray = buffer.Split(";"c)

        ' A field is loaded only if the string has enough parts. A shorter string such as "10;5"
        ' sets hp and energy and leaves morale, fatigue and alive at their initial values, and any
        ' parts beyond the fifth are ignored. A part that CInt cannot convert, including an empty
        ' one, throws InvalidCastException and stops construction.
        If (UBound(strArray) >= 0) Then
            Me.hpValue.SetValue(CInt(strArray(0)))
        End If
        If (UBound(strArray) >= 1) Then
            Me.energyValue.SetValue(CInt(strArray(1)))
        End If
        If (UBound(strArray) >= 2) Then
            Me.moraleValue.SetValue(CInt(strArray(2)))
        End If
        If (UBound(strArray) >= 3) Then
            Me.fatigueValue.SetValue(CInt(strArray(3)))
        End If
        If (UBound(strArray) >= 4) Then
            ' The alive flag is loaded as a raw number rather than through IsAlive, so the saved
            ' digit is kept exactly as written.
            Me.aliveValue.SetValue(CInt(strArray(4)))
        End If
    End Sub
End Class

''' <summary>
''' Uses the same construct, serialize and parse pattern as VitalStats for strength, agility and the
''' shielded flag, in that order.
''' </summary>
Public Class StatusFlags
    Private strengthValue As ProtectedLong
    Private agilityValue As ProtectedLong
    Private shieldedValue As ProtectedLong

    Public Property Strength() As Integer
        Get
            Return CInt(Me.strengthValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.strengthValue.SetValue(value)
        End Set
    End Property

    Public Property Agility() As Integer
        Get
            Return CInt(Me.agilityValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.agilityValue.SetValue(value)
        End Set
    End Property
    Public Sub AddAgility(ByVal val As Integer)
        Call Me.agilityValue.Increase(val)
    End Sub
    Public Sub SubtractAgility(ByVal val As Integer)
        Call Me.agilityValue.Decrease(val)
    End Sub

    ''' <summary>
    ''' As with IsAlive, only a stored 1 reads as True.
    ''' </summary>
    Public Property IsShielded() As Boolean
        Get
            If Me.shieldedValue.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.shieldedValue.SetValue(1)
            Else
                Me.shieldedValue.SetValue(0)
            End If
        End Set
    End Property

    Private Sub init_setinstance(ByRef buffer As String)
        Me.strengthValue = New ProtectedLong(buffer, 0, "")
        Me.agilityValue = New ProtectedLong(buffer, 0, "")
        Me.shieldedValue = New ProtectedLong(buffer, 0, "")
    End Sub

    Public Sub New(ByRef buffer_init As String)  '初期化時データ

        Me.init_setinstance(buffer_init)

    End Sub

    ''' <summary>
    ''' Produces three parts; for example, strength 7, agility 4 and shielded gives "7;4;1".
    ''' </summary>
    Public Function Serialize() As String
        Dim output As String() = New String(2) {}
        output(0) = CStr(Me.strengthValue.GetValue())
        output(1) = CStr(Me.agilityValue.GetValue())
        output(2) = CStr(Me.shieldedValue.GetValue())

        Dim output_con As String
        output_con = Join(output, ";")

        Return output_con
    End Function

    Public Sub New(ByRef buffer_init As String, ByVal buffer As String)    '実働時データ

        Call Me.init_setinstance(buffer_init)

        Dim strArray As String()
        strArray = buffer.Split(";"c)

        ' Missing trailing parts leave the matching fields at their initial values, so "7" loads
        ' only strength.
        If (UBound(strArray) >= 0) Then
            Me.strengthValue.SetValue(CInt(strArray(0)))
        End If
        If (UBound(strArray) >= 1) Then
            Me.agilityValue.SetValue(CInt(strArray(1)))
        End If
        If (UBound(strArray) >= 2) Then
            Me.shieldedValue.SetValue(CInt(strArray(2)))
        End If
    End Sub
End Class

''' <summary>
''' Holds five resource counts in the order wood, stone, iron, food, water, using the same
''' construct, serialize and parse pattern as VitalStats.
''' </summary>
Public Class ResourceTotals
    Private woodValue As ProtectedLong
    Private stoneValue As ProtectedLong
    Private ironValue As ProtectedLong
    Private foodValue As ProtectedLong
    Private waterValue As ProtectedLong

    Public Property Wood() As Integer
        Get
            Return CInt(Me.woodValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.woodValue.SetValue(value)
        End Set
    End Property

    Public Property Stone() As Integer
        Get
            Return CInt(Me.stoneValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.stoneValue.SetValue(value)
        End Set
    End Property

    Public Property Iron() As Integer
        Get
            Return CInt(Me.ironValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.ironValue.SetValue(value)
        End Set
    End Property

    Public Property Food() As Integer
        Get
            Return CInt(Me.foodValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.foodValue.SetValue(value)
        End Set
    End Property

    Public Property Water() As Integer
        Get
            Return CInt(Me.waterValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.waterValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Water is the only resource with in-place add and subtract helpers; the other four change
    ''' through their setters.
    ''' </summary>
    Public Sub AddWater(ByVal val As Integer)
        Call Me.waterValue.Increase(val)
    End Sub
    Public Sub SubtractWater(ByVal val As Integer)
        Call Me.waterValue.Decrease(val)
    End Sub

    Private Sub init_setinstance(ByRef buffer As String)
        Me.woodValue = New ProtectedLong(buffer, 0, "")
        Me.stoneValue = New ProtectedLong(buffer, 0, "")
        Me.ironValue = New ProtectedLong(buffer, 0, "")
        Me.foodValue = New ProtectedLong(buffer, 0, "")
        Me.waterValue = New ProtectedLong(buffer, 0, "")
    End Sub

    Public Sub New(ByRef buffer_init As String)  '初期化時データ

        Me.init_setinstance(buffer_init)

    End Sub

    ''' <summary>
    ''' For example, wood 12, stone 0, iron 3, food 8 and water 20 gives "12;0;3;8;20".
    ''' </summary>
    Public Function Serialize() As String
        Dim output As String() = New String(4) {}
        output(0) = CStr(Me.woodValue.GetValue())
        output(1) = CStr(Me.stoneValue.GetValue())
        output(2) = CStr(Me.ironValue.GetValue())
        output(3) = CStr(Me.foodValue.GetValue())
        output(4) = CStr(Me.waterValue.GetValue())

        Dim output_con As String
        output_con = Join(output, ";")

        Return output_con
    End Function

    Public Sub New(ByRef buffer_init As String, ByVal buffer As String)    '実働時データ

        Call Me.init_setinstance(buffer_init)

        Dim strArray As String()
        strArray = buffer.Split(";"c)

        ' A four-part string such as "12;0;3;8" loads wood through food and leaves water at its
        ' initial value.
        If (UBound(strArray) >= 0) Then
            Me.woodValue.SetValue(CInt(strArray(0)))
        End If
        If (UBound(strArray) >= 1) Then
            Me.stoneValue.SetValue(CInt(strArray(1)))
        End If
        If (UBound(strArray) >= 2) Then
            Me.ironValue.SetValue(CInt(strArray(2)))
        End If
        If (UBound(strArray) >= 3) Then
            Me.foodValue.SetValue(CInt(strArray(3)))
        End If
        If (UBound(strArray) >= 4) Then
            Me.waterValue.SetValue(CInt(strArray(4)))
        End If
    End Sub
End Class

''' <summary>
''' Holds four scores in the order intellect, wisdom, dexterity, charisma, with no boolean fields,
''' so every serialized part is a plain number.
''' </summary>
Public Class AttributeScores
    Private intellectValue As ProtectedLong
    Private wisdomValue As ProtectedLong
    Private dexterityValue As ProtectedLong
    Private charismaValue As ProtectedLong

    Public Property Intellect() As Integer
        Get
            Return CInt(Me.intellectValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.intellectValue.SetValue(value)
        End Set
    End Property

    Public Property Wisdom() As Integer
        Get
            Return CInt(Me.wisdomValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.wisdomValue.SetValue(value)
        End Set
    End Property

    Public Property Dexterity() As Integer
        Get
            Return CInt(Me.dexterityValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.dexterityValue.SetValue(value)
        End Set
    End Property

    Public Property Charisma() As Integer
        Get
            Return CInt(Me.charismaValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.charismaValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Charisma is the only score here with an in-place helper, and that helper only lowers it.
    ''' </summary>
    Public Sub SubtractCharisma(ByVal val As Integer)
        Call Me.charismaValue.Decrease(val)
    End Sub

    Private Sub init_setinstance(ByRef buffer As String)
        Me.intellectValue = New ProtectedLong(buffer, 0, "")
        Me.wisdomValue = New ProtectedLong(buffer, 0, "")
        Me.dexterityValue = New ProtectedLong(buffer, 0, "")
        Me.charismaValue = New ProtectedLong(buffer, 0, "")
    End Sub

    Public Sub New(ByRef buffer_init As String)  '初期化時データ

        Me.init_setinstance(buffer_init)

    End Sub

    ''' <summary>
    ''' Writes four parts, so the parsing constructor loads at most up to UBound 3.
    ''' </summary>
    Public Function Serialize() As String
        Dim output As String() = New String(3) {}
        output(0) = CStr(Me.intellectValue.GetValue())
        output(1) = CStr(Me.wisdomValue.GetValue())
        output(2) = CStr(Me.dexterityValue.GetValue())
        output(3) = CStr(Me.charismaValue.GetValue())

        Dim output_con As String
        output_con = Join(output, ";")

        Return output_con
    End Function

    Public Sub New(ByRef buffer_init As String, ByVal buffer As String)    '実働時データ

        Call Me.init_setinstance(buffer_init)

        Dim strArray As String()
        strArray = buffer.Split(";"c)

        ' Parts are applied in the same order Serialize writes them, and a short string leaves the
        ' later scores at their initial values.
        If (UBound(strArray) >= 0) Then
            Me.intellectValue.SetValue(CInt(strArray(0)))
        End If
        If (UBound(strArray) >= 1) Then
            Me.wisdomValue.SetValue(CInt(strArray(1)))
        End If
        If (UBound(strArray) >= 2) Then
            Me.dexterityValue.SetValue(CInt(strArray(2)))
        End If
        If (UBound(strArray) >= 3) Then
            Me.charismaValue.SetValue(CInt(strArray(3)))
        End If
    End Sub
End Class
