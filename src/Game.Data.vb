''' <summary>
''' Holds groups of game numbers, each kept in a ProtectedLong wrapper instead of a plain field, and
''' exposes them as Integer or Boolean properties that convert on every read and write. Each wrapped
''' class builds all of its wrappers in a private Initialize, using an init string, and that step
''' runs before any value is set. Most blocks round-trip through two members. Serialize joins the
''' values with semicolons in a fixed order. A reading constructor splits the same text and restores
''' fields by position, leaving trailing fields untouched when the text is short. RecordEntry
''' instead fills itself from comma-separated text through LoadFromText, and ResourceStock keeps
''' plain Integer fields with no wrapping and no text form.
''' </summary>
Public Class CounterBlock
#Region "メンバー"
    ''' <summary>
    ''' Each stat has its own ProtectedLong. These stay Nothing until Initialize runs, which is why
    ''' both constructors call it first. The order here matches the order Serialize writes them.
    ''' </summary>
    Private 値_HitPoints As ProtectedLong
    Private 値_Attack As ProtectedLong
    Private 値_Defense As ProtectedLong
    Private 値_Speed As ProtectedLong
    Private 値_Score As ProtectedLong
    Private 値_Luck As ProtectedLong
    Private 値_Wisdom As ProtectedLong
    Private 値_Stamina As ProtectedLong
    Private 値_Agility As ProtectedLong
    Private 値_Charisma As ProtectedLong
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' Each read goes through GetValue and then CInt. If the held number does not fit in an
    ''' Integer, CInt raises OverflowException rather than truncating.
    ''' </summary>
    Public Property HitPoints As Integer
        Get
            Return CInt(Me.値_HitPoints.GetValue())
        End Get
        Set(value As Integer)
            ' The Integer is handed to SetValue as it is; no range check happens at this level.
            Me.値_HitPoints.SetValue(value)
        End Set
    End Property
    Public Property Attack As Integer
        Get
            Return CInt(Me.値_Attack.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Attack.SetValue(value)
        End Set
    End Property
    Public Property Defense As Integer
        Get
            Return CInt(Me.値_Defense.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Defense.SetValue(value)
        End Set
    End Property
    Public Property Speed As Integer
        Get
            Return CInt(Me.値_Speed.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Speed.SetValue(value)
        End Set
    End Property
    Public Property Score As Integer
        Get
            Return CInt(Me.値_Score.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Score.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' AddScore and SubtractScore adjust the score through the wrapper's own Increase and Decrease,
    ''' so callers need not read Score and write it back.
    ''' </summary>
    Public Sub AddScore(ByVal 値 As Integer)
        Me.値_Score.Increase(値)
    End Sub
    Public Sub SubtractScore(ByVal 値 As Integer)
        Me.値_Score.Decrease(値)
    End Sub
    Public Property Luck As Integer
        Get
            Return CInt(Me.値_Luck.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Luck.SetValue(value)
        End Set
    End Property
    Public Property Wisdom As Integer
        Get
            Return CInt(Me.値_Wisdom.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Wisdom.SetValue(value)
        End Set
    End Property
    Public Property Stamina As Integer
        Get
            Return CInt(Me.値_Stamina.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Stamina.SetValue(value)
        End Set
    End Property
    Public Property Agility As Integer
        Get
            Return CInt(Me.値_Agility.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Agility.SetValue(value)
        End Set
    End Property
    Public Property Charisma As Integer
        Get
            Return CInt(Me.値_Charisma.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Charisma.SetValue(value)
        End Set
    End Property
#End Region

#Region "通常メソッド"
    '初期生成
    Private Sub Initialize(ByRef 初期化文字列 As String)
        ' Every wrapper gets the same init string and the same 0 and empty-string arguments.
        ' Running Initialize again replaces all ten wrappers and drops their earlier values.
        Me.値_HitPoints = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Attack = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Defense = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Speed = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Score = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Luck = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Wisdom = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Stamina = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Agility = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Charisma = New ProtectedLong(初期化文字列, 0, "")
    End Sub
    '初期化コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String)
        ' Leaves every stat in the wrappers' initial state. Use the two-argument constructor to
        ' restore saved values.
        Me.Initialize(初期化文字列)
    End Sub
    Public Function Serialize() As String
        ' Dim 配列(9) gives ten slots, indices 0 to 9, one per stat. This index order is the save
        ' format that the reading constructor below expects.
        Dim 配列(9) As String
        配列(0) = CStr(Me.値_HitPoints.GetValue())
        配列(1) = CStr(Me.値_Attack.GetValue())
        配列(2) = CStr(Me.値_Defense.GetValue())
        配列(3) = CStr(Me.値_Speed.GetValue())
        配列(4) = CStr(Me.値_Score.GetValue())
        配列(5) = CStr(Me.値_Luck.GetValue())
        配列(6) = CStr(Me.値_Wisdom.GetValue())
        配列(7) = CStr(Me.値_Stamina.GetValue())
        配列(8) = CStr(Me.値_Agility.GetValue())
        配列(9) = CStr(Me.値_Charisma.GetValue())
        ' The parts are joined with semicolons. For example, HitPoints 30, Attack 5 and the other
        ' eight at 0 give "30;5;0;0;0;0;0;0;0;0".
        Return Join(配列, ";")
    End Function
    '読込コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String, ByVal 読込文字列 As String)
        ' The wrappers must exist before SetValue is called below, so Initialize runs first. Any
        ' field the text does not reach keeps its initial state.
        Me.Initialize(初期化文字列)

        ' Split never returns an empty array. An empty string yields one empty element, so UBound
        ' is 0 and CInt("") raises InvalidCastException.
        Dim 配列 As String() = 読込文字列.Split(New Char() {";"c})

        ' Each field is set only when the text has enough parts, so shorter saves still load. For
        ' example, "30;5" gives UBound 1: HitPoints becomes 30, Attack becomes 5 and the rest are
        ' skipped. Parts past index 9 are ignored. CInt rounds decimal text half to even, so "2.5"
        ' becomes 2, and non-numeric text throws.
        If UBound(配列, 1) >= 0 Then
            Me.値_HitPoints.SetValue(CInt(配列(0)))
        End If
        If UBound(配列, 1) >= 1 Then
            Me.値_Attack.SetValue(CInt(配列(1)))
        End If
        If UBound(配列, 1) >= 2 Then
            Me.値_Defense.SetValue(CInt(配列(2)))
        End If
        If UBound(配列, 1) >= 3 Then
            Me.値_Speed.SetValue(CInt(配列(3)))
        End If
        If UBound(配列, 1) >= 4 Then
            Me.値_Score.SetValue(CInt(配列(4)))
        End If
        If UBound(配列, 1) >= 5 Then
            Me.値_Luck.SetValue(CInt(配列(5)))
        End If
        If UBound(配列, 1) >= 6 Then
            Me.値_Wisdom.SetValue(CInt(配列(6)))
        End If
        If UBound(配列, 1) >= 7 Then
            Me.値_Stamina.SetValue(CInt(配列(7)))
        End If
        If UBound(配列, 1) >= 8 Then
            Me.値_Agility.SetValue(CInt(配列(8)))
        End If
        ' Index 9 is the last part Serialize writes, so a full save fills every field.
        If UBound(配列, 1) >= 9 Then
            Me.値_Charisma.SetValue(CInt(配列(9)))
        End If
    End Sub
#End Region
End Class

''' <summary>
''' A read-only record filled from one comma-separated line. It declares no constructor, so its
''' wrappers are Nothing until LoadFromText runs. Reading any numeric property before then raises
''' NullReferenceException.
''' </summary>
Public Class RecordEntry
#Region "メンバー"
    Private 値_RecordId As ProtectedLong
    ''' <summary>
    ''' The name is the only value kept as a plain String rather than in a ProtectedLong.
    ''' </summary>
    Private 値_RecordName As String
    Private 値_Level As ProtectedLong
    Private 値_Rank As ProtectedLong
    Private 値_Experience As ProtectedLong
    Private 値_Gold As ProtectedLong
    Private 値_HitPoints As ProtectedLong
    Private 値_MagicPoints As ProtectedLong
    Private 値_Attack As ProtectedLong
    Private 値_Defense As ProtectedLong
    Private 値_Speed As ProtectedLong
    Private 値_Magic As ProtectedLong
    Private 値_Evade As ProtectedLong
    Private 値_Luck As ProtectedLong
#End Region

#Region "通常メソッド"
    ''' <summary>
    ''' Loads by position with no bounds checks. The line needs at least 14 comma-separated parts,
    ''' or indexing raises IndexOutOfRangeException. Any extra parts are ignored.
    ''' </summary>
    Public Sub LoadFromText(ByVal 読込文字列 As String)
        ' Rebuilds every wrapper with a fixed literal rather than a caller-supplied init string,
        ' so each call also discards the values of any earlier load.
        Me.Initialize("王国見聞録Ⅲ")

        ' Commas split with no quoting. A name part such as "Al,Bo" makes 配列(2) equal "Bo", and
        ' CInt("Bo") then throws, so the name must not contain a comma.
        Dim 配列 As String() = 読込文字列.Split(New Char() {","c})

        ' Field order is id, name, level, rank, experience, gold, HP, MP, attack, defense, speed,
        ' magic, evade, luck. For example, "7,Ann,3,1,120,50,40,10,12,9,8,6,4,2" sets RecordId 7,
        ' Level 3 and Luck 2.
        Me.値_RecordId.SetValue(CInt(配列(0)))
        Me.値_RecordName = 配列(1)
        Me.値_Level.SetValue(CInt(配列(2)))
        Me.値_Rank.SetValue(CInt(配列(3)))
        Me.値_Experience.SetValue(CInt(配列(4)))
        Me.値_Gold.SetValue(CInt(配列(5)))
        Me.値_HitPoints.SetValue(CInt(配列(6)))
        Me.値_MagicPoints.SetValue(CInt(配列(7)))
        Me.値_Attack.SetValue(CInt(配列(8)))
        Me.値_Defense.SetValue(CInt(配列(9)))
        Me.値_Speed.SetValue(CInt(配列(10)))
        Me.値_Magic.SetValue(CInt(配列(11)))
        Me.値_Evade.SetValue(CInt(配列(12)))
        Me.値_Luck.SetValue(CInt(配列(13)))
    End Sub
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' Every property is read-only, so a record changes only through another LoadFromText call.
    ''' </summary>
    Public ReadOnly Property RecordId As Integer
        Get
            Return CInt(Me.値_RecordId.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing until LoadFromText has set it, whereas the numeric properties fail while
    ''' their wrappers are Nothing.
    ''' </summary>
    Public ReadOnly Property RecordName As String
        Get
            Return Me.値_RecordName
        End Get
    End Property
    Public ReadOnly Property Level As Integer
        Get
            Return CInt(Me.値_Level.GetValue())
        End Get
    End Property
    Public ReadOnly Property Rank As Integer
        Get
            Return CInt(Me.値_Rank.GetValue())
        End Get
    End Property
    Public ReadOnly Property Experience As Integer
        Get
            Return CInt(Me.値_Experience.GetValue())
        End Get
    End Property
    Public ReadOnly Property Gold As Integer
        Get
            Return CInt(Me.値_Gold.GetValue())
        End Get
    End Property
    Public ReadOnly Property HitPoints As Integer
        Get
            Return CInt(Me.値_HitPoints.GetValue())
        End Get
    End Property
    Public ReadOnly Property MagicPoints As Integer
        Get
            Return CInt(Me.値_MagicPoints.GetValue())
        End Get
    End Property
    Public ReadOnly Property Attack As Integer
        Get
            Return CInt(Me.値_Attack.GetValue())
        End Get
    End Property
    Public ReadOnly Property Defense As Integer
        Get
            Return CInt(Me.値_Defense.GetValue())
        End Get
    End Property
    Public ReadOnly Property Speed As Integer
        Get
            Return CInt(Me.値_Speed.GetValue())
        End Get
    End Property
    Public ReadOnly Property Magic As Integer
        Get
            Return CInt(Me.値_Magic.GetValue())
        End Get
    End Property
    Public ReadOnly Property Evade As Integer
        Get
            Return CInt(Me.値_Evade.GetValue())
        End Get
    End Property
    Public ReadOnly Property Luck As Integer
        Get
            Return CInt(Me.値_Luck.GetValue())
        End Get
    End Property
#End Region

    '初期生成
    Private Sub Initialize(ByRef 初期化文字列 As String)
        ' RecordName is absent here because it is a plain String that LoadFromText assigns
        ' directly.
        Me.値_RecordId = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Level = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Rank = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Experience = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Gold = New ProtectedLong(初期化文字列, 0, "")
        Me.値_HitPoints = New ProtectedLong(初期化文字列, 0, "")
        Me.値_MagicPoints = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Attack = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Defense = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Speed = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Magic = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Evade = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Luck = New ProtectedLong(初期化文字列, 0, "")
    End Sub
End Class

''' <summary>
''' Uses the same wrapper and semicolon save pattern as CounterBlock. It adds two flags stored as 0
''' or 1 and a fixed block of three slots reached through the default indexer.
''' </summary>
Public Class ResourceBlock
#Region "メンバー"
    Private 値_Count As ProtectedLong
    Private 値_IsActive As ProtectedLong
    Private 値_Capacity As ProtectedLong
    Private 値_Cooldown As ProtectedLong
    Private 値_Power As ProtectedLong
    Private 値_IsLocked As ProtectedLong
    Private 値_Duration As ProtectedLong
    ''' <summary>
    ''' 値_Slots(2) declares three elements, indices 0 to 2. The array starts filled with Nothing
    ''' until Initialize gives each element its own wrapper.
    ''' </summary>
    Private 値_Slots(2) As ProtectedLong
    Private 値_Reserve As ProtectedLong
#End Region

#Region "プロパティ"
    Public Property Count As Integer
        Get
            Return CInt(Me.値_Count.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Count.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Only a stored 1 reads as True, so a loaded value such as 2 or -1 reads as False. The setter
    ''' itself only ever writes 0 or 1.
    ''' </summary>
    Public Property IsActive As Boolean
        Get
            If Me.値_IsActive.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                Me.値_IsActive.SetValue(1)
            Else
                Me.値_IsActive.SetValue(0)
            End If
        End Set
    End Property
    Public Property Capacity As Integer
        Get
            Return CInt(Me.値_Capacity.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Capacity.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Capacity, Cooldown and Reserve can be adjusted in place through the wrapper, while Count,
    ''' Power and Duration can only be replaced through their setters.
    ''' </summary>
    Public Sub AddCapacity(ByVal 値 As Integer)
        Me.値_Capacity.Increase(値)
    End Sub
    Public Sub RemoveCapacity(ByVal 値 As Integer)
        Me.値_Capacity.Decrease(値)
    End Sub
    Public Property Cooldown As Integer
        Get
            Return CInt(Me.値_Cooldown.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Cooldown.SetValue(value)
        End Set
    End Property
    Public Sub AddCooldown(ByVal 値 As Integer)
        Me.値_Cooldown.Increase(値)
    End Sub
    Public Sub RemoveCooldown(ByVal 値 As Integer)
        Me.値_Cooldown.Decrease(値)
    End Sub
    Public Property Power As Integer
        Get
            Return CInt(Me.値_Power.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Power.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Same rule as IsActive: True only when the stored value is exactly 1.
    ''' </summary>
    Public Property IsLocked As Boolean
        Get
            If Me.値_IsLocked.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                Me.値_IsLocked.SetValue(1)
            Else
                Me.値_IsLocked.SetValue(0)
            End If
        End Set
    End Property
    Public Property Duration As Integer
        Get
            Return CInt(Me.値_Duration.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Duration.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Because this property is Default, callers can write block(1) for slot 1. Only the upper
    ''' bound is checked: any n of 3 or more reads as 0 and drops writes without error.
    ''' </summary>
    Default Public Property Slot(ByVal n As Integer) As Integer
        Get
            Dim 結果 As Integer = 0
            If n < 3 Then
                結果 = CInt(Me.値_Slots(n).GetValue())
            End If
            Return 結果
        End Get
        Set(value As Integer)
            ' Writes follow the same bound as reads, so block(3) = 7 changes nothing and block(3)
            ' still reads 0.
            If n < 3 Then
                Me.値_Slots(n).SetValue(value)
            End If
        End Set
    End Property
    Public Property Reserve As Integer
        Get
            Return CInt(Me.値_Reserve.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Reserve.SetValue(value)
        End Set
    End Property
    Public Sub AddReserve(ByVal 値 As Integer)
        Me.値_Reserve.Increase(値)
    End Sub
    Public Sub RemoveReserve(ByVal 値 As Integer)
        Me.値_Reserve.Decrease(値)
    End Sub
#End Region

#Region "通常メソッド"
    '初期生成
    Private Sub Initialize(ByRef 初期化文字列 As String)
        ' All eleven wrappers, including the three slots, are created here; the Slots array
        ' elements would otherwise stay Nothing.
        Me.値_Count = New ProtectedLong(初期化文字列, 0, "")
        Me.値_IsActive = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Capacity = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Cooldown = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Power = New ProtectedLong(初期化文字列, 0, "")
        Me.値_IsLocked = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Duration = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Slots(0) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Slots(1) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Slots(2) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Reserve = New ProtectedLong(初期化文字列, 0, "")
    End Sub
    '初期化コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String)
        Me.Initialize(初期化文字列)
    End Sub
    Public Function Serialize() As String
        ' Eleven parts, indices 0 to 10. The three slots sit at positions 7 to 9, between Duration
        ' and Reserve, and the reading constructor uses the same positions.
        Dim 配列(10) As String
        配列(0) = CStr(Me.値_Count.GetValue())
        配列(1) = CStr(Me.値_IsActive.GetValue())
        配列(2) = CStr(Me.値_Capacity.GetValue())
        配列(3) = CStr(Me.値_Cooldown.GetValue())
        配列(4) = CStr(Me.値_Power.GetValue())
        配列(5) = CStr(Me.値_IsLocked.GetValue())
        配列(6) = CStr(Me.値_Duration.GetValue())
        配列(7) = CStr(Me.値_Slots(0).GetValue())
        配列(8) = CStr(Me.値_Slots(1).GetValue())
        配列(9) = CStr(Me.値_Slots(2).GetValue())
        配列(10) = CStr(Me.値_Reserve.GetValue())
        Return Join(配列, ";")
    End Function
    '読込コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String, ByVal 読込文字列 As String)
        Me.Initialize(初期化文字列)

        ' A save from Serialize always has eleven parts, so every guard below passes. A shorter
        ' string stops filling at its last part.
        Dim 配列 As String() = 読込文字列.Split(New Char() {";"c})

        If UBound(配列, 1) >= 0 Then
            Me.値_Count.SetValue(CInt(配列(0)))
        End If
        If UBound(配列, 1) >= 1 Then
            ' The flag is stored as the raw number from the text, so a saved "2" is kept as 2 and
            ' IsActive then reads False.
            Me.値_IsActive.SetValue(CInt(配列(1)))
        End If
        If UBound(配列, 1) >= 2 Then
            Me.値_Capacity.SetValue(CInt(配列(2)))
        End If
        If UBound(配列, 1) >= 3 Then
            Me.値_Cooldown.SetValue(CInt(配列(3)))
        End If
        If UBound(配列, 1) >= 4 Then
            Me.値_Power.SetValue(CInt(配列(4)))
        End If
        If UBound(配列, 1) >= 5 Then
            Me.値_IsLocked.SetValue(CInt(配列(5)))
        End If
        If UBound(配列, 1) >= 6 Then
            Me.値_Duration.SetValue(CInt(配列(6)))
        End If
        If UBound(配列, 1) >= 7 Then
            Me.値_Slots(0).SetValue(CInt(配列(7)))
        End If
        If UBound(配列, 1) >= 8 Then
            Me.値_Slots(1).SetValue(CInt(配列(8)))
        End If
        If UBound(配列, 1) >= 9 Then
            Me.値_Slots(2).SetValue(CInt(配列(9)))
        End If
        If UBound(配列, 1) >= 10 Then
            ' Reserve is last, so a ten-part string restores all three slots but leaves Reserve in
            ' its initial state.
            Me.値_Reserve.SetValue(CInt(配列(10)))
        End If
    End Sub
#End Region
End Class

''' <summary>
''' Five single values followed by two five-element arrays. The first array is reached through the
''' default indexer and the second through GetSecondaryValue and SetSecondaryValue.
''' </summary>
Public Class LevelBlock
#Region "メンバー"
    Private 値_Total As ProtectedLong
    Private 値_IsEnabled As ProtectedLong
    Private 値_Ammo As ProtectedLong
    Private 値_Mana As ProtectedLong
    Private 値_Health As ProtectedLong
    ''' <summary>
    ''' Dim (4) gives five elements each, indices 0 to 4, all Nothing until Initialize fills them.
    ''' </summary>
    Private 値_Levels(4) As ProtectedLong
    Private 値_Secondary(4) As ProtectedLong
#End Region

#Region "プロパティ"
    Public Property Total As Integer
        Get
            Return CInt(Me.値_Total.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Total.SetValue(value)
        End Set
    End Property
    Public Property IsEnabled As Boolean
        Get
            ' True only for a stored 1, matching the other flag properties in this file.
            If Me.値_IsEnabled.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                Me.値_IsEnabled.SetValue(1)
            Else
                Me.値_IsEnabled.SetValue(0)
            End If
        End Set
    End Property
    Public Property Ammo As Integer
        Get
            Return CInt(Me.値_Ammo.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Ammo.SetValue(value)
        End Set
    End Property
    Public Sub AddAmmo(ByVal 値 As Integer)
        Me.値_Ammo.Increase(値)
    End Sub
    Public Sub RemoveAmmo(ByVal 値 As Integer)
        Me.値_Ammo.Decrease(値)
    End Sub
    Public Property Mana As Integer
        Get
            Return CInt(Me.値_Mana.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Mana.SetValue(value)
        End Set
    End Property
    Public Sub AddMana(ByVal 値 As Integer)
        Me.値_Mana.Increase(値)
    End Sub
    Public Sub RemoveMana(ByVal 値 As Integer)
        Me.値_Mana.Decrease(値)
    End Sub
    Public Property Health As Integer
        Get
            Return CInt(Me.値_Health.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Health.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Health, Ammo and Mana have in-place adjusters. Total and the two arrays do not.
    ''' </summary>
    Public Sub RemoveHealth(ByVal 値 As Integer)
        Me.値_Health.Decrease(値)
    End Sub
    Public Sub AddHealth(ByVal 値 As Integer)
        Me.値_Health.Increase(値)
    End Sub
    ''' <summary>
    ''' n runs from 0 to 4. An n of 5 or more returns 0 and ignores writes, so block(5) = 9 changes
    ''' nothing.
    ''' </summary>
    Default Public Property LevelValue(ByVal n As Integer) As Integer
        Get
            Dim 結果 As Integer = 0
            If n < 5 Then
                結果 = CInt(Me.値_Levels(n).GetValue())
            End If
            Return 結果
        End Get
        Set(value As Integer)
            If n < 5 Then
                Me.値_Levels(n).SetValue(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same upper-bound rule as LevelValue, applied to the second array. An out-of-range n returns
    ''' 0.
    ''' </summary>
    Public Function GetSecondaryValue(ByVal n As Integer) As Integer
        Dim 結果 As Integer = 0
        If n < 5 Then
            結果 = CInt(Me.値_Secondary(n).GetValue())
        End If
        Return 結果
    End Function
    ''' <summary>
    ''' Writes with n of 5 or more are dropped without error, mirroring GetSecondaryValue.
    ''' </summary>
    Public Sub SetSecondaryValue(ByVal n As Integer, ByVal 値 As Integer)
        If n < 5 Then
            Me.値_Secondary(n).SetValue(値)
        End If
    End Sub
#End Region

#Region "通常メソッド"
    '初期生成
    Private Sub Initialize(ByRef 初期化文字列 As String)
        Me.値_Total = New ProtectedLong(初期化文字列, 0, "")
        Me.値_IsEnabled = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Ammo = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Mana = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Health = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Levels(0) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Levels(1) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Levels(2) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Levels(3) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Levels(4) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Secondary(0) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Secondary(1) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Secondary(2) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Secondary(3) = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Secondary(4) = New ProtectedLong(初期化文字列, 0, "")
    End Sub
    '初期化コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String)
        Me.Initialize(初期化文字列)
    End Sub
    Public Function Serialize() As String
        ' Fifteen parts. Positions 0 to 4 hold the single values, 5 to 9 the level array and 10 to
        ' 14 the secondary array, so Levels(2) is at position 7.
        Dim 配列(14) As String
        配列(0) = CStr(Me.値_Total.GetValue())
        配列(1) = CStr(Me.値_IsEnabled.GetValue())
        配列(2) = CStr(Me.値_Ammo.GetValue())
        配列(3) = CStr(Me.値_Mana.GetValue())
        配列(4) = CStr(Me.値_Health.GetValue())
        配列(5) = CStr(Me.値_Levels(0).GetValue())
        配列(6) = CStr(Me.値_Levels(1).GetValue())
        配列(7) = CStr(Me.値_Levels(2).GetValue())
        配列(8) = CStr(Me.値_Levels(3).GetValue())
        配列(9) = CStr(Me.値_Levels(4).GetValue())
        配列(10) = CStr(Me.値_Secondary(0).GetValue())
        配列(11) = CStr(Me.値_Secondary(1).GetValue())
        配列(12) = CStr(Me.値_Secondary(2).GetValue())
        配列(13) = CStr(Me.値_Secondary(3).GetValue())
        配列(14) = CStr(Me.値_Secondary(4).GetValue())
        Return Join(配列, ";")
    End Function
    '読込コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String, ByVal 読込文字列 As String)
        Me.Initialize(初期化文字列)

        Dim 配列 As String() = 読込文字列.Split(New Char() {";"c})

        ' A ten-part save fills the single values and the level array, and leaves every secondary
        ' value as Initialize set it.
        If UBound(配列, 1) >= 0 Then
            Me.値_Total.SetValue(CInt(配列(0)))
        End If
        If UBound(配列, 1) >= 1 Then
            Me.値_IsEnabled.SetValue(CInt(配列(1)))
        End If
        If UBound(配列, 1) >= 2 Then
            Me.値_Ammo.SetValue(CInt(配列(2)))
        End If
        If UBound(配列, 1) >= 3 Then
            Me.値_Mana.SetValue(CInt(配列(3)))
        End If
        If UBound(配列, 1) >= 4 Then
            Me.値_Health.SetValue(CInt(配列(4)))
        End If
        If UBound(配列, 1) >= 5 Then
            Me.値_Levels(0).SetValue(CInt(配列(5)))
        End If
        If UBound(配列, 1) >= 6 Then
            Me.値_Levels(1).SetValue(CInt(配列(6)))
        End If
        If UBound(配列, 1) >= 7 Then
            Me.値_Levels(2).SetValue(CInt(配列(7)))
        End If
        If UBound(配列, 1) >= 8 Then
            Me.値_Levels(3).SetValue(CInt(配列(8)))
        End If
        If UBound(配列, 1) >= 9 Then
            Me.値_Levels(4).SetValue(CInt(配列(9)))
        End If
        If UBound(配列, 1) >= 10 Then
            Me.値_Secondary(0).SetValue(CInt(配列(10)))
        End If
        If UBound(配列, 1) >= 11 Then
            Me.値_Secondary(1).SetValue(CInt(配列(11)))
        End If
        If UBound(配列, 1) >= 12 Then
            Me.値_Secondary(2).SetValue(CInt(配列(12)))
        End If
        If UBound(配列, 1) >= 13 Then
            Me.値_Secondary(3).SetValue(CInt(配列(13)))
        End If
        If UBound(配列, 1) >= 14 Then
            Me.値_Secondary(4).SetValue(CInt(配列(14)))
        End If
    End Sub
#End Region
End Class

''' <summary>
''' Five values, one of them a 0/1 flag, saved and loaded through the same semicolon pattern.
''' </summary>
Public Class ProgressBlock
#Region "メンバー"
    Private 値_First As ProtectedLong
    Private 値_Second As ProtectedLong
    Private 値_Third As ProtectedLong
    Private 値_IsDone As ProtectedLong
    Private 値_Bonus As ProtectedLong
#End Region

#Region "プロパティ"
    Public Property First As Integer
        Get
            Return CInt(Me.値_First.GetValue())
        End Get
        Set(value As Integer)
            Me.値_First.SetValue(value)
        End Set
    End Property
    Public Property Second As Integer
        Get
            Return CInt(Me.値_Second.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Second.SetValue(value)
        End Set
    End Property
    Public Property Third As Integer
        Get
            Return CInt(Me.値_Third.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Third.SetValue(value)
        End Set
    End Property
    Public Property IsDone As Boolean
        Get
            ' Only a stored 1 reads as True. A loaded "3" at position 3 would read as False.
            If Me.値_IsDone.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                Me.値_IsDone.SetValue(1)
            Else
                Me.値_IsDone.SetValue(0)
            End If
        End Set
    End Property
    Public Property Bonus As Integer
        Get
            Return CInt(Me.値_Bonus.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Bonus.SetValue(value)
        End Set
    End Property
#End Region

#Region "通常メソッド"
    '初期生成
    Private Sub Initialize(ByRef 初期化文字列 As String)
        Me.値_First = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Second = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Third = New ProtectedLong(初期化文字列, 0, "")
        Me.値_IsDone = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Bonus = New ProtectedLong(初期化文字列, 0, "")
    End Sub
    '初期化コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String)
        Me.Initialize(初期化文字列)
    End Sub
    Public Function Serialize() As String
        ' Five parts in declaration order, so IsDone travels as 0 or 1 at position 3.
        Dim 配列(4) As String
        配列(0) = CStr(Me.値_First.GetValue())
        配列(1) = CStr(Me.値_Second.GetValue())
        配列(2) = CStr(Me.値_Third.GetValue())
        配列(3) = CStr(Me.値_IsDone.GetValue())
        配列(4) = CStr(Me.値_Bonus.GetValue())
        Return Join(配列, ";")
    End Function
    '読込コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String, ByVal 読込文字列 As String)
        Me.Initialize(初期化文字列)

        Dim 配列 As String() = 読込文字列.Split(New Char() {";"c})

        If UBound(配列, 1) >= 0 Then
            Me.値_First.SetValue(CInt(配列(0)))
        End If
        If UBound(配列, 1) >= 1 Then
            Me.値_Second.SetValue(CInt(配列(1)))
        End If
        If UBound(配列, 1) >= 2 Then
            Me.値_Third.SetValue(CInt(配列(2)))
        End If
        If UBound(配列, 1) >= 3 Then
            Me.値_IsDone.SetValue(CInt(配列(3)))
        End If
        If UBound(配列, 1) >= 4 Then
            Me.値_Bonus.SetValue(CInt(配列(4)))
        End If
    End Sub
#End Region
End Class

Partial Public Class PairRecord
#Region "メンバー"
    ''' <summary>
    ''' Both wrappers are Nothing until the private Initialize below runs, and both constructors
    ''' call it first.
    ''' </summary>
    Private 値_Primary As ProtectedLong
    Private 値_IsReady As ProtectedLong
#End Region

#Region "プロパティ"
    Public Property Primary As Integer
        Get
            Return CInt(Me.値_Primary.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Primary.SetValue(value)
        End Set
    End Property
    Public Property IsReady As Boolean
        Get
            If Me.値_IsReady.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                Me.値_IsReady.SetValue(1)
            Else
                Me.値_IsReady.SetValue(0)
            End If
        End Set
    End Property
#End Region

#Region "通常メソッド"
    '初期化コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String)
        Me.Initialize(初期化文字列)
    End Sub
    ''' <summary>
    ''' Produces two parts. For example, Primary 4 with IsReady True gives "4;1".
    ''' </summary>
    Public Function Serialize() As String
        Dim 配列(1) As String
        配列(0) = CStr(Me.値_Primary.GetValue())
        配列(1) = CStr(Me.値_IsReady.GetValue())
        Return Join(配列, ";")
    End Function
    '読込コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String, ByVal 読込文字列 As String)
        Me.Initialize(初期化文字列)

        Dim 配列 As String() = 読込文字列.Split(New Char() {";"c})

        ' Feeding "4;1" back sets Primary 4 and IsReady True. A lone "4" leaves the flag in its
        ' initial state.
        If UBound(配列, 1) >= 0 Then
            Me.値_Primary.SetValue(CInt(配列(0)))
        End If
        If UBound(配列, 1) >= 1 Then
            Me.値_IsReady.SetValue(CInt(配列(1)))
        End If
    End Sub
    Private Sub Initialize(ByRef 初期化文字列 As String)
        Me.値_Primary = New ProtectedLong(初期化文字列, 0, "")
        Me.値_IsReady = New ProtectedLong(初期化文字列, 0, "")
    End Sub
#End Region
End Class

''' <summary>
''' Holds a base and an offset in wrappers, with no Serialize and no reading constructor, so its
''' values have no text form here.
''' </summary>
Public Class RangeCounter
#Region "メンバー"
    Private 値_BaseValue As ProtectedLong
    Private 値_OffsetValue As ProtectedLong
#End Region

#Region "プロパティ"
    Public Property BaseValue As Integer
        Get
            Return CInt(Me.値_BaseValue.GetValue())
        End Get
        Set(value As Integer)
            Me.値_BaseValue.SetValue(value)
        End Set
    End Property
    Public Property OffsetValue As Integer
        Get
            Return CInt(Me.値_OffsetValue.GetValue())
        End Get
        Set(value As Integer)
            Me.値_OffsetValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Only the offset can be moved in place; the base changes only through its setter.
    ''' </summary>
    Public Sub AddOffset(ByVal 値 As Integer)
        Me.値_OffsetValue.Increase(値)
    End Sub
    Public Sub RemoveOffset(ByVal 値 As Integer)
        Me.値_OffsetValue.Decrease(値)
    End Sub
#End Region

#Region "通常メソッド"
    '初期生成
    Private Sub Initialize(ByRef 初期化文字列 As String)
        Me.値_BaseValue = New ProtectedLong(初期化文字列, 0, "")
        Me.値_OffsetValue = New ProtectedLong(初期化文字列, 0, "")
    End Sub
    '初期化コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String)
        ' This is the only constructor, so both values start in the wrappers' initial state.
        Me.Initialize(初期化文字列)
    End Sub
#End Region
End Class

Partial Public Class SimpleCounter
#Region "メンバー"
    ''' <summary>
    ''' Width and Height are wrapped like the other blocks but, as in RangeCounter, have no save or
    ''' load path.
    ''' </summary>
    Private 値_Width As ProtectedLong
    Private 値_Height As ProtectedLong
#End Region

#Region "プロパティ"
    Public Property Width As Integer
        Get
            Return CInt(Me.値_Width.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Width.SetValue(value)
        End Set
    End Property
    Public Property Height As Integer
        Get
            Return CInt(Me.値_Height.GetValue())
        End Get
        Set(value As Integer)
            Me.値_Height.SetValue(value)
        End Set
    End Property
#End Region

#Region "通常メソッド"
    '初期化コンストラクタ
    Public Sub New(ByRef 初期化文字列 As String)
        ' Initialize is declared after the constructor here, but it still has to run before either
        ' property is touched.
        Me.Initialize(初期化文字列)
    End Sub
    Private Sub Initialize(ByRef 初期化文字列 As String)
        Me.値_Width = New ProtectedLong(初期化文字列, 0, "")
        Me.値_Height = New ProtectedLong(初期化文字列, 0, "")
    End Sub
#End Region
End Class

''' <summary>
''' Unlike the classes above, keeps its nine amounts as plain Integer fields, so it has no init
''' string, no wrapper calls and no Serialize. Each amount starts at 0, as Integer fields do.
''' </summary>
Public Class ResourceStock
#Region "メンバー"
    Private 値_Wood As Integer
    Private 値_Stone As Integer
    Private 値_Iron As Integer
    Private 値_Coal As Integer
    Private 値_Grain As Integer
    Private 値_Cloth As Integer
    Private 値_Herbs As Integer
    Private 値_Ore As Integer
    Private 値_Gems As Integer
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' Getters and setters pass values straight through with no range check, so negative amounts
    ''' are stored as given.
    ''' </summary>
    Public Property Wood As Integer
        Get
            Return Me.値_Wood
        End Get
        Set(value As Integer)
            Me.値_Wood = value
        End Set
    End Property
    Public Property Stone As Integer
        Get
            Return Me.値_Stone
        End Get
        Set(value As Integer)
            Me.値_Stone = value
        End Set
    End Property
    Public Property Iron As Integer
        Get
            Return Me.値_Iron
        End Get
        Set(value As Integer)
            Me.値_Iron = value
        End Set
    End Property
    Public Property Coal As Integer
        Get
            Return Me.値_Coal
        End Get
        Set(value As Integer)
            Me.値_Coal = value
        End Set
    End Property
    Public Property Grain As Integer
        Get
            Return Me.値_Grain
        End Get
        Set(value As Integer)
            Me.値_Grain = value
        End Set
    End Property
    Public Property Cloth As Integer
        Get
            Return Me.値_Cloth
        End Get
        Set(value As Integer)
            Me.値_Cloth = value
        End Set
    End Property
    Public Property Herbs As Integer
        Get
            Return Me.値_Herbs
        End Get
        Set(value As Integer)
            Me.値_Herbs = value
        End Set
    End Property
    Public Property Ore As Integer
        Get
            Return Me.値_Ore
        End Get
        Set(value As Integer)
            Me.値_Ore = value
        End Set
    End Property
    Public Property Gems As Integer
        Get
            Return Me.値_Gems
        End Get
        Set(value As Integer)
            Me.値_Gems = value
        End Set
    End Property
#End Region
End Class
