''' <summary>
''' Keeps a player's saved numbers in ProtectedLong fields exposed as Integer or Boolean members.
''' These cover single stats, twelve skills, twelve tokens, two flags, three bonuses, turns and
''' score. init_setinstance creates every field from the shared buffer_init and sets gold's Maximum
''' to 9999. The one-argument constructor stops there, while the two-argument constructor then loads
''' a semicolon-separated string by position. Serialize writes all 38 values in that same positional
''' order, so its output feeds straight back into the two-argument constructor. The indexed members
''' check only an upper bound before touching their arrays.
''' </summary>
Public Class PlayerSave
    Private healthValue As ProtectedLong
    Private manaValue As ProtectedLong
    Private staminaValue As ProtectedLong
    Private experienceValue As ProtectedLong
    Private goldValue As ProtectedLong
    Private levelValue As ProtectedLong
    Private rankValue As ProtectedLong
    ''' <summary>
    ''' VB array declarations give the upper index, so (11) makes twelve slots, 0 to 11, matching
    ''' the 12 &gt; num checks in the skill members.
    ''' </summary>
    Private skillValues(11) As ProtectedLong
    ''' <summary>
    ''' Twelve token slots, sized and bound-checked the same way as skillValues.
    ''' </summary>
    Private tokenValues(11) As ProtectedLong
    ''' <summary>
    ''' Stored as 1 or 0 through IsUnlocked; the same holds for hardcoreValue and IsHardcore.
    ''' </summary>
    Private unlockedValue As ProtectedLong
    Private hardcoreValue As ProtectedLong
    ''' <summary>
    ''' Three bonus slots, 0 to 2, checked against 3 in GetBonus and SetBonus.
    ''' </summary>
    Private bonusValues(2) As ProtectedLong
    Private turnsValue As ProtectedLong
    Private scoreValue As ProtectedLong

#Region "プロパティ"
    Public Property Health() As Integer
        Get
            Return CInt(Me.healthValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.healthValue.SetValue(value)
        End Set
    End Property

    Public Property Mana() As Integer
        Get
            Return CInt(Me.manaValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.manaValue.SetValue(value)
        End Set
    End Property
    Public Sub AddMana(ByVal val As Integer)
        Call Me.manaValue.Increase(val)
    End Sub
    Public Sub SubtractMana(ByVal val As Integer)
        Call Me.manaValue.Decrease(val)
    End Sub

    Public Property Stamina() As Integer
        Get
            Return CInt(Me.staminaValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.staminaValue.SetValue(value)
        End Set
    End Property
    Public Sub AddStamina(ByVal val As Integer)
        Call Me.staminaValue.Increase(val)
    End Sub
    Public Sub SubtractStamina(ByVal val As Integer)
        Call Me.staminaValue.Decrease(val)
    End Sub

    Public Property Experience() As Integer
        Get
            Return CInt(Me.experienceValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.experienceValue.SetValue(value)
        End Set
    End Property
    Public Sub AddExperience(ByVal val As Integer)
        Call Me.experienceValue.Increase(val)
    End Sub
    Public Sub SubtractExperience(ByVal val As Integer)
        Call Me.experienceValue.Decrease(val)
    End Sub

    ''' <summary>
    ''' Gold's ProtectedLong has its Maximum set to 9999 in init_setinstance. The setter and both
    ''' helpers pass values straight to it, so any handling of that maximum happens inside
    ''' ProtectedLong.
    ''' </summary>
    Public Property Gold() As Integer
        Get
            Return CInt(Me.goldValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.goldValue.SetValue(value)
        End Set
    End Property
    Public Sub AddGold(ByVal val As Integer)
        Call Me.goldValue.Increase(val)
    End Sub
    Public Sub SubtractGold(ByVal val As Integer)
        Call Me.goldValue.Decrease(val)
    End Sub

    ''' <summary>
    ''' Level and Rank have no in-place helpers; besides loading, they change only through their
    ''' setters.
    ''' </summary>
    Public Property Level() As Integer
        Get
            Return CInt(Me.levelValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.levelValue.SetValue(value)
        End Set
    End Property

    Public Property Rank() As Integer
        Get
            Return CInt(Me.rankValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.rankValue.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Because this is the Default property, an instance can be indexed directly, so save(3) reads
    ''' skill 3. Indices 12 and above read 0 and writes to them are dropped. A negative index passes
    ''' the check, reaches the array and throws IndexOutOfRangeException.
    ''' </summary>
    Default Public Property Skill(ByVal num As Integer) As Integer
        Get
            If (12 > num) Then
                Return CInt(Me.skillValues(num).GetValue())
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            If (12 > num) Then
                Call Me.skillValues(num).SetValue(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Uses the same bound check as Skill, so AddSkill(12, 5) does nothing while AddSkill(2, 5)
    ''' increases skill 2 by 5.
    ''' </summary>
    Public Sub AddSkill(ByVal num As Integer, ByVal val As Integer)
        If (12 > num) Then
            Call Me.skillValues(num).Increase(val)
        End If
    End Sub
    Public Sub SubtractSkill(ByVal num As Integer, ByVal val As Integer)
        If (12 > num) Then
            Call Me.skillValues(num).Decrease(val)
        End If
    End Sub

    ''' <summary>
    ''' Tokens mirror skills but use Get and Set methods instead of an indexed property;
    ''' GetToken(15) returns 0 without touching the array.
    ''' </summary>
    Public Function GetToken(ByVal num As Integer) As Integer
        If (12 > num) Then
            Return CInt(Me.tokenValues(num).GetValue())
        End If
        Return 0
    End Function
    Public Sub SetToken(ByVal num As Integer, ByVal val As Integer)
        If (12 > num) Then
            Call Me.tokenValues(num).SetValue(val)
        End If
    End Sub
    Public Sub AddToken(ByVal num As Integer, ByVal val As Integer)
        If (12 > num) Then
            Call Me.tokenValues(num).Increase(val)
        End If
    End Sub
    Public Sub SubtractToken(ByVal num As Integer, ByVal val As Integer)
        If (12 > num) Then
            Call Me.tokenValues(num).Decrease(val)
        End If
    End Sub

    ''' <summary>
    ''' Only a stored 1 reads as True, so a loaded value such as 2 reads as False.
    ''' </summary>
    Public Property IsUnlocked() As Boolean
        Get
            If Me.unlockedValue.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.unlockedValue.SetValue(1)
            Else
                Me.unlockedValue.SetValue(0)
            End If
        End Set
    End Property

    Public Property IsHardcore() As Boolean
        Get
            If Me.hardcoreValue.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Me.hardcoreValue.SetValue(1)
            Else
                Me.hardcoreValue.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Bonus slots have get and set but no add or subtract. GetBonus with an index of 3 or more
    ''' returns 0, and SetBonus ignores such indices.
    ''' </summary>
    Public Function GetBonus(ByVal num As Integer) As Integer
        If (3 > num) Then
            Return CInt(Me.bonusValues(num).GetValue())
        End If
        Return 0
    End Function
    Public Sub SetBonus(ByVal num As Integer, ByVal val As Integer)
        If (3 > num) Then
            Call Me.bonusValues(num).SetValue(val)
        End If
    End Sub

    Public Property Turns() As Integer
        Get
            Return CInt(Me.turnsValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.turnsValue.SetValue(value)
        End Set
    End Property
    Public Sub AddTurns(ByVal val As Integer)
        Call Me.turnsValue.Increase(val)
    End Sub
    Public Sub SubtractTurns(ByVal val As Integer)
        Call Me.turnsValue.Decrease(val)
    End Sub

    Public Property Score() As Integer
        Get
            Return CInt(Me.scoreValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.scoreValue.SetValue(value)
        End Set
    End Property
    Public Sub AddScore(ByVal val As Integer)
        Call Me.scoreValue.Increase(val)
    End Sub
    Public Sub SubtractScore(ByVal val As Integer)
        Call Me.scoreValue.Decrease(val)
    End Sub
#End Region

    ''' <summary>
    ''' Every field must be built here before any member is used, because all getters and setters
    ''' dereference them. The two-argument constructor relies on this running before its SetValue
    ''' calls. The same buffer variable is passed by reference to all 38 instances.
    ''' </summary>
    Private Sub init_setinstance(ByRef buffer As String)
        'データのセット
        Me.healthValue = New ProtectedLong(buffer, 0, "")
        Me.manaValue = New ProtectedLong(buffer, 0, "")
        Me.staminaValue = New ProtectedLong(buffer, 0, "")
        Me.experienceValue = New ProtectedLong(buffer, 0, "")
        Me.goldValue = New ProtectedLong(buffer, 0, "")
        ' This is set right after gold is created and before the two-argument constructor loads
        ' the saved gold, so whatever ProtectedLong does with Maximum is already in effect for
        ' that load. Serialize does not write this limit; it is reapplied on every construction by
        ' this method.
        Me.goldValue.Maximum = 9999
        Me.levelValue = New ProtectedLong(buffer, 0, "")
        Me.rankValue = New ProtectedLong(buffer, 0, "")
        ' Declaring the array only allocates twelve slots that start as Nothing, so each element
        ' needs its own instance here.
        Me.skillValues(0) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(1) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(2) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(3) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(4) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(5) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(6) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(7) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(8) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(9) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(10) = New ProtectedLong(buffer, 0, "")
        Me.skillValues(11) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(0) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(1) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(2) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(3) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(4) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(5) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(6) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(7) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(8) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(9) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(10) = New ProtectedLong(buffer, 0, "")
        Me.tokenValues(11) = New ProtectedLong(buffer, 0, "")
        Me.unlockedValue = New ProtectedLong(buffer, 0, "")
        Me.hardcoreValue = New ProtectedLong(buffer, 0, "")
        ' The three bonus slots are filled the same way; skipping any element would leave it
        ' Nothing and make its getter throw.
        Me.bonusValues(0) = New ProtectedLong(buffer, 0, "")
        Me.bonusValues(1) = New ProtectedLong(buffer, 0, "")
        Me.bonusValues(2) = New ProtectedLong(buffer, 0, "")
        Me.turnsValue = New ProtectedLong(buffer, 0, "")
        Me.scoreValue = New ProtectedLong(buffer, 0, "")
    End Sub

    Public Sub New(ByRef buffer_init As String)  '初期化時データ

        Me.init_setinstance(buffer_init)

    End Sub

    ''' <summary>
    ''' The 38 parts are laid out as follows: 0 health, 1 mana, 2 stamina, 3 experience, 4 gold, 5
    ''' level, 6 rank, 7 to 18 skills 0 to 11, 19 to 30 tokens 0 to 11, 31 unlocked, 32 hardcore, 33
    ''' to 35 bonuses 0 to 2, 36 turns and 37 score.
    ''' </summary>
    Public Function Serialize() As String
        ' An upper bound of 37 gives 38 parts. Adding a field means raising this bound, writing
        ' the new part at the end and adding a matching UBound check at the same position in the
        ' parsing constructor.
        Dim output As String() = New String(37) {}
        output(0) = CStr(Me.healthValue.GetValue())
        output(1) = CStr(Me.manaValue.GetValue())
        output(2) = CStr(Me.staminaValue.GetValue())
        output(3) = CStr(Me.experienceValue.GetValue())
        output(4) = CStr(Me.goldValue.GetValue())
        output(5) = CStr(Me.levelValue.GetValue())
        output(6) = CStr(Me.rankValue.GetValue())
        ' Skill k goes to part 7 + k, so skill 4 is part 11.
        output(7) = CStr(Me.skillValues(0).GetValue())
        output(8) = CStr(Me.skillValues(1).GetValue())
        output(9) = CStr(Me.skillValues(2).GetValue())
        output(10) = CStr(Me.skillValues(3).GetValue())
        output(11) = CStr(Me.skillValues(4).GetValue())
        output(12) = CStr(Me.skillValues(5).GetValue())
        output(13) = CStr(Me.skillValues(6).GetValue())
        output(14) = CStr(Me.skillValues(7).GetValue())
        output(15) = CStr(Me.skillValues(8).GetValue())
        output(16) = CStr(Me.skillValues(9).GetValue())
        output(17) = CStr(Me.skillValues(10).GetValue())
        output(18) = CStr(Me.skillValues(11).GetValue())
        ' Token k goes to part 19 + k, so token 4 is part 23.
        output(19) = CStr(Me.tokenValues(0).GetValue())
        output(20) = CStr(Me.tokenValues(1).GetValue())
        output(21) = CStr(Me.tokenValues(2).GetValue())
        output(22) = CStr(Me.tokenValues(3).GetValue())
        output(23) = CStr(Me.tokenValues(4).GetValue())
        output(24) = CStr(Me.tokenValues(5).GetValue())
        output(25) = CStr(Me.tokenValues(6).GetValue())
        output(26) = CStr(Me.tokenValues(7).GetValue())
        output(27) = CStr(Me.tokenValues(8).GetValue())
        output(28) = CStr(Me.tokenValues(9).GetValue())
        output(29) = CStr(Me.tokenValues(10).GetValue())
        output(30) = CStr(Me.tokenValues(11).GetValue())
        ' Flags are written as their raw stored numbers, which are 1 or 0 when set through the
        ' Boolean properties.
        output(31) = CStr(Me.unlockedValue.GetValue())
        output(32) = CStr(Me.hardcoreValue.GetValue())
        output(33) = CStr(Me.bonusValues(0).GetValue())
        output(34) = CStr(Me.bonusValues(1).GetValue())
        output(35) = CStr(Me.bonusValues(2).GetValue())
        output(36) = CStr(Me.turnsValue.GetValue())
        output(37) = CStr(Me.scoreValue.GetValue())

        Dim output_con As String
        ' Join puts semicolons only between parts, giving 37 separators for 38 parts.
        output_con = Join(output, ";")

        Return output_con
    End Function

    Public Sub New(ByRef buffer_init As String, ByVal buffer As String)    '実働時データ

        Call Me.init_setinstance(buffer_init)

        Dim strArray As String()
        ' An empty buffer still splits into one empty part, which CInt rejects with
        ' InvalidCastException; any part that is not a number fails the same way.
        strArray = buffer.Split(";"c)

        ' Each part is applied only when the split reached that index. A 19-part string that ends
        ' after the last skill loads those fields and leaves tokens onward at their initial
        ' values, and parts after index 37 are ignored.
        If (UBound(strArray) >= 0) Then
            Me.healthValue.SetValue(CInt(strArray(0)))
        End If
        If (UBound(strArray) >= 1) Then
            Me.manaValue.SetValue(CInt(strArray(1)))
        End If
        If (UBound(strArray) >= 2) Then
            Me.staminaValue.SetValue(CInt(strArray(2)))
        End If
        If (UBound(strArray) >= 3) Then
            Me.experienceValue.SetValue(CInt(strArray(3)))
        End If
        If (UBound(strArray) >= 4) Then
            ' The loaded gold goes through SetValue after Maximum was set, so it gets the same
            ' handling as a runtime Gold assignment.
            Me.goldValue.SetValue(CInt(strArray(4)))
        End If
        If (UBound(strArray) >= 5) Then
            Me.levelValue.SetValue(CInt(strArray(5)))
        End If
        If (UBound(strArray) >= 6) Then
            Me.rankValue.SetValue(CInt(strArray(6)))
        End If
        If (UBound(strArray) >= 7) Then
            ' Parts 7 to 18 fill skills 0 to 11 in order, the inverse of the 7 + k placement in
            ' Serialize.
            Me.skillValues(0).SetValue(CInt(strArray(7)))
        End If
        If (UBound(strArray) >= 8) Then
            Me.skillValues(1).SetValue(CInt(strArray(8)))
        End If
        If (UBound(strArray) >= 9) Then
            Me.skillValues(2).SetValue(CInt(strArray(9)))
        End If
        If (UBound(strArray) >= 10) Then
            Me.skillValues(3).SetValue(CInt(strArray(10)))
        End If
        If (UBound(strArray) >= 11) Then
            Me.skillValues(4).SetValue(CInt(strArray(11)))
        End If
        If (UBound(strArray) >= 12) Then
            Me.skillValues(5).SetValue(CInt(strArray(12)))
        End If
        If (UBound(strArray) >= 13) Then
            Me.skillValues(6).SetValue(CInt(strArray(13)))
        End If
        If (UBound(strArray) >= 14) Then
            Me.skillValues(7).SetValue(CInt(strArray(14)))
        End If
        If (UBound(strArray) >= 15) Then
            Me.skillValues(8).SetValue(CInt(strArray(15)))
        End If
        If (UBound(strArray) >= 16) Then
            Me.skillValues(9).SetValue(CInt(strArray(16)))
        End If
        If (UBound(strArray) >= 17) Then
            Me.skillValues(10).SetValue(CInt(strArray(17)))
        End If
        If (UBound(strArray) >= 18) Then
            Me.skillValues(11).SetValue(CInt(strArray(18)))
        End If
        If (UBound(strArray) >= 19) Then
            ' Parts 19 to 30 fill tokens 0 to 11, the inverse of the 19 + k placement in
            ' Serialize.
            Me.tokenValues(0).SetValue(CInt(strArray(19)))
        End If
        If (UBound(strArray) >= 20) Then
            Me.tokenValues(1).SetValue(CInt(strArray(20)))
        End If
        If (UBound(strArray) >= 21) Then
            Me.tokenValues(2).SetValue(CInt(strArray(21)))
        End If
        If (UBound(strArray) >= 22) Then
            Me.tokenValues(3).SetValue(CInt(strArray(22)))
        End If
        If (UBound(strArray) >= 23) Then
            Me.tokenValues(4).SetValue(CInt(strArray(23)))
        End If
        If (UBound(strArray) >= 24) Then
            Me.tokenValues(5).SetValue(CInt(strArray(24)))
        End If
        If (UBound(strArray) >= 25) Then
            Me.tokenValues(6).SetValue(CInt(strArray(25)))
        End If
        If (UBound(strArray) >= 26) Then
            Me.tokenValues(7).SetValue(CInt(strArray(26)))
        End If
        If (UBound(strArray) >= 27) Then
            Me.tokenValues(8).SetValue(CInt(strArray(27)))
        End If
        If (UBound(strArray) >= 28) Then
            Me.tokenValues(9).SetValue(CInt(strArray(28)))
        End If
        If (UBound(strArray) >= 29) Then
            Me.tokenValues(10).SetValue(CInt(strArray(29)))
        End If
        If (UBound(strArray) >= 30) Then
            Me.tokenValues(11).SetValue(CInt(strArray(30)))
        End If
        If (UBound(strArray) >= 31) Then
            ' Flags are loaded as raw numbers rather than through IsUnlocked and IsHardcore, so a
            ' saved value other than 0 or 1 is kept and reads as False.
            Me.unlockedValue.SetValue(CInt(strArray(31)))
        End If
        If (UBound(strArray) >= 32) Then
            Me.hardcoreValue.SetValue(CInt(strArray(32)))
        End If
        If (UBound(strArray) >= 33) Then
            ' Parts 33 to 35 fill bonus slots 0 to 2.
            Me.bonusValues(0).SetValue(CInt(strArray(33)))
        End If
        If (UBound(strArray) >= 34) Then
            Me.bonusValues(1).SetValue(CInt(strArray(34)))
        End If
        If (UBound(strArray) >= 35) Then
            Me.bonusValues(2).SetValue(CInt(strArray(35)))
        End If
        If (UBound(strArray) >= 36) Then
            ' Turns loads from part 36, and a 37-part string stops here and leaves score at its
            ' initial value.
            Me.turnsValue.SetValue(CInt(strArray(36)))
        End If
        If (UBound(strArray) >= 37) Then
            ' Score is the last part: a full 38-part string has UBound 37, so every field is
            ' loaded.
            Me.scoreValue.SetValue(CInt(strArray(37)))
        End If
    End Sub
End Class
