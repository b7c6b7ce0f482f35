''' <summary>
''' Holds a game unit's numeric state in five classes. CharacterStats and UnitRecord keep each
''' number in a ProtectedLong built from a key given to their constructor, ProgressInfo and
''' BattleState use plain Integer and Boolean fields, and ItemData fills its ProtectedLong fields
''' from one comma-separated text record. Each ProtectedLong-backed property forwards its getter to
''' GetValue and its setter to SetValue, and the Add, Subtract, Spend and Reduce helpers forward to
''' Increase or Decrease, so arithmetic on those values happens inside ProtectedLong. A Boolean kept
''' in a ProtectedLong is written as 1 or 0 and reads as true only when the stored value equals 1.
''' The wrappers must be created before any property is used: CharacterStats and UnitRecord do this
''' in their constructors, and ItemData does it at the start of ParseRecord.
''' </summary>
Public Class CharacterStats
    Public Property Health() As Integer
        Get
            Return Me.healthValue.GetValue
        End Get
        Set(ByVal captureY As Integer)
            Me.healthValue.SetValue(captureY)
        End Set
    End Property
    ''' <summary>
    ''' Each stat field holds a ProtectedLong rather than an Integer, and it stays Nothing until
    ''' InitializeFields runs, so the property above depends on the constructor having finished.
    ''' </summary>
    Private healthValue As ProtectedLong
    Public Property Mana() As Integer
        Get
            Return Me.manaValue.GetValue
        End Get
        Set(ByVal icY As Integer)
            Me.manaValue.SetValue(icY)
        End Set
    End Property
    ''' <summary>
    ''' Changes mana in place through Increase instead of reading Mana, adding and writing back
    ''' through the property. In this class only Mana and Luck have such add and subtract helpers.
    ''' </summary>
    Public Sub AddMana(ByVal value As Integer)
        Me.manaValue.Increase(value)
    End Sub
    Public Sub SubtractMana(ByVal value As Integer)
        Me.manaValue.Decrease(value)
    End Sub
    Private manaValue As ProtectedLong
    Public Property Strength() As Integer
        Get
            Return Me.strengthValue.GetValue
        End Get
        Set(ByVal beforeBattleNumber As Integer)
            Me.strengthValue.SetValue(beforeBattleNumber)
        End Set
    End Property
    Private strengthValue As ProtectedLong
    Public Property Agility() As Integer
        Get
            Return Me.agilityValue.GetValue
        End Get
        Set(ByVal beforeEnemyNumber As Integer)
            Me.agilityValue.SetValue(beforeEnemyNumber)
        End Set
    End Property
    Private agilityValue As ProtectedLong
    Public Property Intellect() As Integer
        Get
            Return Me.intellectValue.GetValue
        End Get
        Set(ByVal beforeEnemyAction As Integer)
            Me.intellectValue.SetValue(beforeEnemyAction)
        End Set
    End Property
    Private intellectValue As ProtectedLong
    Public Property Vitality() As Integer
        Get
            Return Me.vitalityValue.GetValue
        End Get
        Set(ByVal useEnemyItem As Integer)
            Me.vitalityValue.SetValue(useEnemyItem)
        End Set
    End Property
    Private vitalityValue As ProtectedLong
    Public Property Luck() As Integer
        Get
            Return Me.luckValue.GetValue
        End Get
        Set(ByVal pcX As Integer)
            Me.luckValue.SetValue(pcX)
        End Set
    End Property
    Public Sub AddLuck(ByVal value As Integer)
        Me.luckValue.Increase(value)
    End Sub
    Public Sub SubtractLuck(ByVal value As Integer)
        Me.luckValue.Decrease(value)
    End Sub
    Private luckValue As ProtectedLong
    Public Property Defense() As Integer
        Get
            Return Me.defenseValue.GetValue
        End Get
        Set(ByVal iX As Integer)
            Me.defenseValue.SetValue(iX)
        End Set
    End Property
    Private defenseValue As ProtectedLong
    Public Property Resistance() As Integer
        Get
            Return Me.resistanceValue.GetValue
        End Get
        Set(ByVal iY As Integer)
            Me.resistanceValue.SetValue(iY)
        End Set
    End Property
    Private resistanceValue As ProtectedLong
    ''' <summary>
    ''' Creates one ProtectedLong per stat, all sharing the same key, a starting value of 0 and an
    ''' empty third argument. A stat added to this class needs its own line here, or its property
    ''' will call GetValue on a Nothing field.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        Me.healthValue = New ProtectedLong(key, 0, "")
        Me.manaValue = New ProtectedLong(key, 0, "")
        Me.strengthValue = New ProtectedLong(key, 0, "")
        Me.agilityValue = New ProtectedLong(key, 0, "")
        Me.intellectValue = New ProtectedLong(key, 0, "")
        Me.vitalityValue = New ProtectedLong(key, 0, "")
        Me.luckValue = New ProtectedLong(key, 0, "")
        Me.defenseValue = New ProtectedLong(key, 0, "")
        Me.resistanceValue = New ProtectedLong(key, 0, "")
    End Sub
    ''' <summary>
    ''' Every stat wrapper receives the same key given here, so the whole object is built from one
    ''' key.
    ''' </summary>
    Public Sub New(ByRef key As String)
        Call Me.InitializeFields(key)
    End Sub
End Class


''' <summary>
''' Per-unit record whose numbers all live in ProtectedLong wrappers sharing one key: level,
''' experience, twelve item slots, eight flags, limits, bonuses, condition values and recruitment.
''' Title and IsLocked are the only plain fields.
''' </summary>
Public Class UnitRecord
    Public Property Level() As Integer
        Get
            Return Me.levelValue.GetValue
        End Get
        Set(ByVal level As Integer)
            Me.levelValue.SetValue(level)
        End Set
    End Property
    Private levelValue As ProtectedLong
    Public Property Experience() As Integer
        Get
            Return Me.experienceValue.GetValue
        End Get
        Set(ByVal exp As Integer)
            Me.experienceValue.SetValue(exp)
        End Set
    End Property
    Public Sub AddExperience(ByVal value As Integer)
        Me.experienceValue.Increase(value)
    End Sub
    Public Sub SubtractExperience(ByVal value As Integer)
        Me.experienceValue.Decrease(value)
    End Sub
    Private experienceValue As ProtectedLong
    ''' <summary>
    ''' Item slots are addressed 0 through 11, and the getter converts the wrapper's value with
    ''' CInt. An index of 12 or more reads as 0 and a write to it is dropped without error:
    ''' record(3) = 7 makes record(3) give 7, but record(12) = 7 changes nothing and record(12)
    ''' gives 0.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Integer
        Get
            Dim result As Integer = 0
            If index < 12 Then
                result = CInt(Me.itemValues(index).GetValue)
            End If
            Return result
        End Get
        Set(ByVal value As Integer)
            If index < 12 Then
                Me.itemValues(index).SetValue(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Declared with upper bound 11, so the array has 12 elements, matching the guard in Item. Each
    ''' element is Nothing until InitializeFields fills it.
    ''' </summary>
    Private itemValues(11) As ProtectedLong
    ''' <summary>
    ''' Reports true only when the stored flag is exactly 1, so a flag holding any other number,
    ''' such as 2, reads as false. An index of 8 or more also reads as false.
    ''' </summary>
    Public Function IsFlagSet(ByVal index As Integer) As Boolean
        Dim result As Boolean = False
        If index < 8 Then
            If Me.flagValues(index).GetValue() = 1 Then
                result = True
            Else
                result = False
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Stores a Boolean as 1 or 0 so that IsFlagSet can test for 1. Indices of 8 or more are
    ''' ignored.
    ''' </summary>
    Public Sub SetFlag(ByVal index As Integer, ByVal value As Boolean)
        If index < 8 Then
            If value Then
                Me.flagValues(index).SetValue(1)
            Else
                Me.flagValues(index).SetValue(0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Upper bound 7 gives eight flags, at indices 0 through 7.
    ''' </summary>
    Private flagValues(7) As ProtectedLong
    Public Property MaxLevel() As Integer
        Get
            Return Me.maxLevelValue.GetValue
        End Get
        Set(ByVal baseAbility As Integer)
            Me.maxLevelValue.SetValue(baseAbility)
        End Set
    End Property
    Private maxLevelValue As ProtectedLong
    ''' <summary>
    ''' Limits and bonuses each hold three values, at indices 0 to 2. As with Item, a read past 2
    ''' returns 0 and a write past 2 is dropped.
    ''' </summary>
    Public Function GetLimit(ByVal index As Integer) As Integer
        Dim result As Integer = 0
        If index < 3 Then
            result = CInt(Me.limitValues(index).GetValue)
        End If
        Return result
    End Function
    Public Sub SetLimit(ByVal index As Integer, ByVal value As Integer)
        If index < 3 Then
            Me.limitValues(index).SetValue(value)
        End If
    End Sub
    Private limitValues(2) As ProtectedLong
    Public Function GetBonus(ByVal index As Integer) As Integer
        Dim result As Integer = 0
        If index < 3 Then
            result = CInt(Me.bonusValues(index).GetValue)
        End If
        Return result
    End Function
    Public Sub SetBonus(ByVal index As Integer, ByVal value As Integer)
        If index < 3 Then
            Me.bonusValues(index).SetValue(value)
        End If
    End Sub
    Private bonusValues(2) As ProtectedLong
    Public Property Rank() As Integer
        Get
            Return Me.rankValue.GetValue
        End Get
        Set(ByVal values As Integer)
            Me.rankValue.SetValue(values)
        End Set
    End Property
    Private rankValue As ProtectedLong
    Public Property Gold() As Integer
        Get
            Return Me.goldValue.GetValue
        End Get
        Set(ByVal pcAction As Integer)
            Me.goldValue.SetValue(pcAction)
        End Set
    End Property
    ''' <summary>
    ''' Gold changes are computed by the wrapper: AddGold forwards to Increase and SpendGold to
    ''' Decrease. SpendGold passes the amount on as given, and nothing in this class compares it
    ''' with the current Gold first.
    ''' </summary>
    Public Sub AddGold(ByVal value As Integer)
        Me.goldValue.Increase(value)
    End Sub
    Public Sub SpendGold(ByVal value As Integer)
        Me.goldValue.Decrease(value)
    End Sub
    Private goldValue As ProtectedLong
    Public Property Hunger() As Integer
        Get
            Return Me.hungerValue.GetValue
        End Get
        Set(ByVal xPosition As Integer)
            Me.hungerValue.SetValue(xPosition)
        End Set
    End Property
    Private hungerValue As ProtectedLong
    Public Property Fatigue() As Integer
        Get
            Return Me.fatigueValue.GetValue
        End Get
        Set(ByVal yPosition As Integer)
            Me.fatigueValue.SetValue(yPosition)
        End Set
    End Property
    Private fatigueValue As ProtectedLong
    Public Property Morale() As Integer
        Get
            Return Me.moraleValue.GetValue
        End Get
        Set(ByVal linePosition As Integer)
            Me.moraleValue.SetValue(linePosition)
        End Set
    End Property
    ''' <summary>
    ''' Morale can only be lowered through a helper. Raising it means reading Morale and writing the
    ''' new total through the setter.
    ''' </summary>
    Public Sub ReduceMorale(ByVal value As Integer)
        Me.moraleValue.Decrease(value)
    End Sub
    Private moraleValue As ProtectedLong
    Public Property Charm() As Integer
        Get
            Return Me.charmValue.GetValue
        End Get
        Set(ByVal bgmData As Integer)
            Me.charmValue.SetValue(bgmData)
        End Set
    End Property
    Private charmValue As ProtectedLong
    Public Property Wisdom() As Integer
        Get
            Return Me.wisdomValue.GetValue
        End Get
        Set(ByVal bgsData As Integer)
            Me.wisdomValue.SetValue(bgsData)
        End Set
    End Property
    Private wisdomValue As ProtectedLong
    Public Property Dexterity() As Integer
        Get
            Return Me.dexterityValue.GetValue
        End Get
        Set(ByVal localData As Integer)
            Me.dexterityValue.SetValue(localData)
        End Set
    End Property
    Private dexterityValue As ProtectedLong
    Public Property Constitution() As Integer
        Get
            Return Me.constitutionValue.GetValue
        End Get
        Set(ByVal tempData As Integer)
            Me.constitutionValue.SetValue(tempData)
        End Set
    End Property
    Private constitutionValue As ProtectedLong
    Public Property Speed() As Integer
        Get
            Return Me.speedValue.GetValue
        End Get
        Set(ByVal battleBgmData As Integer)
            Me.speedValue.SetValue(battleBgmData)
        End Set
    End Property
    Public Sub AddSpeed(ByVal value As Integer)
        Me.speedValue.Increase(value)
    End Sub
    Public Sub SubtractSpeed(ByVal value As Integer)
        Me.speedValue.Decrease(value)
    End Sub
    Private speedValue As ProtectedLong
    ''' <summary>
    ''' Backed by a ProtectedLong holding 1 or 0 instead of a Boolean field, and only the value 1
    ''' reads as recruited.
    ''' </summary>
    Public Property IsRecruited() As Boolean
        Get
            If Me.recruitedValue.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal fogUseHide As Boolean)
            If fogUseHide Then
                Me.recruitedValue.SetValue(1)
            Else
                Me.recruitedValue.SetValue(0)
            End If
        End Set
    End Property
    Private recruitedValue As ProtectedLong
    Public Property Turns() As Integer
        Get
            Return Me.turnsValue.GetValue
        End Get
        Set(ByVal latestTreasureData As Integer)
            Me.turnsValue.SetValue(latestTreasureData)
        End Set
    End Property
    Private turnsValue As ProtectedLong
    ''' <summary>
    ''' Title is a plain String outside ProtectedLong and is not set by InitializeFields, so it is
    ''' Nothing until assigned.
    ''' </summary>
    Public Property Title() As String
        Get
            Return Me.titleValue
        End Get
        Set(ByVal stopedCommandString As String)
            Me.titleValue = stopedCommandString
        End Set
    End Property
    Private titleValue As String
    ''' <summary>
    ''' IsLocked is also a plain field, so a new record reads it as False.
    ''' </summary>
    Public Property IsLocked() As Boolean
        Get
            Return Me.lockedValue
        End Get
        Set(ByVal stopAndStartCommand As Boolean)
            Me.lockedValue = stopAndStartCommand
        End Set
    End Property
    Private lockedValue As Boolean
    ''' <summary>
    ''' Creates all 41 ProtectedLong wrappers, each with the shared key and a start of 0. Elements
    ''' of the item, flag, limit and bonus arrays are created one by one because declaring an array
    ''' with bounds leaves every element Nothing. Growing an array means adding its new elements
    ''' here as well.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        Me.levelValue = New ProtectedLong(key, 0, "")
        Me.experienceValue = New ProtectedLong(key, 0, "")
        Me.itemValues(0) = New ProtectedLong(key, 0, "")
        Me.itemValues(1) = New ProtectedLong(key, 0, "")
        Me.itemValues(2) = New ProtectedLong(key, 0, "")
        Me.itemValues(3) = New ProtectedLong(key, 0, "")
        Me.itemValues(4) = New ProtectedLong(key, 0, "")
        Me.itemValues(5) = New ProtectedLong(key, 0, "")
        Me.itemValues(6) = New ProtectedLong(key, 0, "")
        Me.itemValues(7) = New ProtectedLong(key, 0, "")
        Me.itemValues(8) = New ProtectedLong(key, 0, "")
        Me.itemValues(9) = New ProtectedLong(key, 0, "")
        Me.itemValues(10) = New ProtectedLong(key, 0, "")
        Me.itemValues(11) = New ProtectedLong(key, 0, "")
        Me.flagValues(0) = New ProtectedLong(key, 0, "")
        Me.flagValues(1) = New ProtectedLong(key, 0, "")
        Me.flagValues(2) = New ProtectedLong(key, 0, "")
        Me.flagValues(3) = New ProtectedLong(key, 0, "")
        Me.flagValues(4) = New ProtectedLong(key, 0, "")
        Me.flagValues(5) = New ProtectedLong(key, 0, "")
        Me.flagValues(6) = New ProtectedLong(key, 0, "")
        Me.flagValues(7) = New ProtectedLong(key, 0, "")
        Me.maxLevelValue = New ProtectedLong(key, 0, "")
        Me.limitValues(0) = New ProtectedLong(key, 0, "")
        Me.limitValues(1) = New ProtectedLong(key, 0, "")
        Me.limitValues(2) = New ProtectedLong(key, 0, "")
        Me.bonusValues(0) = New ProtectedLong(key, 0, "")
        Me.bonusValues(1) = New ProtectedLong(key, 0, "")
        Me.bonusValues(2) = New ProtectedLong(key, 0, "")
        Me.rankValue = New ProtectedLong(key, 0, "")
        Me.goldValue = New ProtectedLong(key, 0, "")
        Me.hungerValue = New ProtectedLong(key, 0, "")
        Me.fatigueValue = New ProtectedLong(key, 0, "")
        Me.moraleValue = New ProtectedLong(key, 0, "")
        Me.charmValue = New ProtectedLong(key, 0, "")
        Me.wisdomValue = New ProtectedLong(key, 0, "")
        Me.dexterityValue = New ProtectedLong(key, 0, "")
        Me.constitutionValue = New ProtectedLong(key, 0, "")
        Me.speedValue = New ProtectedLong(key, 0, "")
        Me.recruitedValue = New ProtectedLong(key, 0, "")
        Me.turnsValue = New ProtectedLong(key, 0, "")
    End Sub
    ''' <summary>
    ''' The same key is handed to every wrapper in the record.
    ''' </summary>
    Public Sub New(ByRef key As String)
        Call Me.InitializeFields(key)
    End Sub
End Class
''' <summary>
''' Plain holder for a score, a visibility flag and a stage number. The values are ordinary fields,
''' so a new instance reads 0, False and 0, and nothing checks what is written.
''' </summary>
Public Class ProgressInfo
    Public Property Score() As Integer
        Get
            Return Me.scoreValue
        End Get
        Set(ByVal capturePointNumber As Integer)
            Me.scoreValue = capturePointNumber
        End Set
    End Property
    Private scoreValue As Integer
    Public Property IsVisible() As Boolean
        Get
            Return Me.visibleValue
        End Get
        Set(ByVal captureBoolean As Boolean)
            Me.visibleValue = captureBoolean
        End Set
    End Property
    Private visibleValue As Boolean
    Public Property Stage() As Integer
        Get
            Return Me.stageValue
        End Get
        Set(ByVal captureSwitch As Integer)
            Me.stageValue = captureSwitch
        End Set
    End Property
    Private stageValue As Integer
End Class
''' <summary>
''' Per-battle working values kept in ordinary Integer and Boolean fields rather than ProtectedLong.
''' There is therefore no key and no constructor, and a new instance starts with every number at 0
''' and every flag False.
''' </summary>
Public Class BattleState
    Public Property Round() As Integer
        Get
            Return Me.roundValue
        End Get
        Set(ByVal value As Integer)
            Me.roundValue = value
        End Set
    End Property
    Private roundValue As Integer
    ''' <summary>
    ''' IsPlayerTurn and IsEnemyTurn are separate fields, and setting one does not change the other,
    ''' so callers must keep them consistent.
    ''' </summary>
    Public Property IsPlayerTurn() As Boolean
        Get
            Return Me.playerTurnValue
        End Get
        Set(ByVal value As Boolean)
            Me.playerTurnValue = value
        End Set
    End Property
    Private playerTurnValue As Boolean
    Public Property IsEnemyTurn() As Boolean
        Get
            Return Me.enemyTurnValue
        End Get
        Set(ByVal value As Boolean)
            Me.enemyTurnValue = value
        End Set
    End Property
    Private enemyTurnValue As Boolean
    Public Property IsFinished() As Boolean
        Get
            Return Me.finishedValue
        End Get
        Set(ByVal value As Boolean)
            Me.finishedValue = value
        End Set
    End Property
    Private finishedValue As Boolean
    Public Property Damage() As Integer
        Get
            Return Me.damageValue
        End Get
        Set(ByVal value As Integer)
            Me.damageValue = value
        End Set
    End Property
    ''' <summary>
    ''' Lowers the same damageValue that AddHits raises: with Damage 5, ApplyDamage(2) leaves 3, and
    ''' a following AddHits(1) makes it 4.
    ''' </summary>
    Public Sub ApplyDamage(ByVal value As Integer)
        Me.damageValue = Me.damageValue - value
    End Sub
    ''' <summary>
    ''' Raises Damage (the number of hits) by value; DoubleHit adds 1, so Damage 1 becomes 2.
    ''' </summary>
    Public Sub AddHits(ByVal value As Integer)
        Me.damageValue = Me.damageValue + value
    End Sub
    Private damageValue As Integer
    Public Property IsCritical() As Boolean
        Get
            Return Me.criticalValue
        End Get
        Set(ByVal value As Boolean)
            Me.criticalValue = value
        End Set
    End Property
    Private criticalValue As Boolean
    Public Property IsStunned() As Boolean
        Get
            Return Me.stunnedValue
        End Get
        Set(ByVal value As Boolean)
            Me.stunnedValue = value
        End Set
    End Property
    Private stunnedValue As Boolean
    Public Property Energy() As Integer
        Get
            Return Me.energyValue
        End Get
        Set(ByVal value As Integer)
            Me.energyValue = value
        End Set
    End Property
    Private energyValue As Integer
    ''' <summary>
    ''' Holds three item values at indices 0 to 2. An index of 3 or more reads as 0 and its writes
    ''' are ignored.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Integer
        Get
            Dim result As Integer = 0
            If index < 3 Then
                result = Me.itemValues(index)
            End If
            Return result
        End Get
        Set(ByVal value As Integer)
            If index < 3 Then
                Me.itemValues(index) = value
            End If
        End Set
    End Property
    Private itemValues(2) As Integer
    Public Property Initiative() As Integer
        Get
            Return Me.initiativeValue
        End Get
        Set(ByVal value As Integer)
            Me.initiativeValue = value
        End Set
    End Property
    Private initiativeValue As Integer
    Public Property ActionCount() As Integer
        Get
            Return Me.actionCountValue
        End Get
        Set(ByVal value As Integer)
            Me.actionCountValue = value
        End Set
    End Property
    Private actionCountValue As Integer
    ''' <summary>
    ''' Slot and modifier values follow the same three-element pattern in their own arrays, so they
    ''' never share storage with Item.
    ''' </summary>
    Public Function GetSlotValue(ByVal index As Integer) As Integer
        Dim result As Integer = 0
        If index < 3 Then
            result = Me.slotValues(index)
        End If
        Return result
    End Function
    Public Sub SetSlotValue(ByVal index As Integer, ByVal value As Integer)
        If index < 3 Then
            Me.slotValues(index) = value
        End If
    End Sub
    Private slotValues(2) As Integer
    Public Function GetModifier(ByVal index As Integer) As Integer
        Dim result As Integer = 0
        If index < 3 Then
            result = Me.modifierValues(index)
        End If
        Return result
    End Function
    Public Sub SetModifier(ByVal index As Integer, ByVal value As Integer)
        If index < 3 Then
            Me.modifierValues(index) = value
        End If
    End Sub
    Private modifierValues(2) As Integer
End Class
Partial Public Class ItemData
    Private idValue As ProtectedLong
    Private nameValue As String
    Private attackValue As ProtectedLong
    Private durabilityValue As ProtectedLong
    Private priceValue As ProtectedLong
    Private consumableValue As ProtectedLong
    Private rarityValue As ProtectedLong
    Private itemLevelValue As ProtectedLong
    Private slotValue As ProtectedLong
    Private categoryValue As ProtectedLong
    ''' <summary>
    ''' Expects at least ten comma-separated fields, in the order id, name, attack, durability,
    ''' price, consumable flag, rarity, item level, slot and category, and ignores any extra fields.
    ''' For example "3,Sword,10,50,120,0,2,5,1,4" gives Id 3, Name Sword, Attack 10, Durability 50,
    ''' Price 120, IsConsumable False, Rarity 2, ItemLevel 5, Slot 1 and Category 4.
    ''' </summary>
    Public Sub ParseRecord(ByVal value As String)
        ' Fresh wrappers are created on every call with the same fixed key, so parsing a second
        ' record replaces the earlier values rather than adding to them.
        Me.InitializeFields("王国見聞録Ⅲ")
        ' Split does no quoting, so a comma inside the name shifts every later field. A record
        ' with fewer than ten parts throws IndexOutOfRangeException at the first missing index.
        Dim fields As String() = value.Split(","c)
        ' CInt throws InvalidCastException on a non-numeric field. On a value such as "2.5" it
        ' rounds to the nearest even integer, giving 2.
        Me.idValue.SetValue(CInt(fields(0)))
        ' The name is stored exactly as split, including any spaces around it.
        Me.nameValue = fields(1)
        Me.attackValue.SetValue(CInt(fields(2)))
        Me.durabilityValue.SetValue(CInt(fields(3)))
        Me.priceValue.SetValue(CInt(fields(4)))
        ' Only a 1 in this field makes IsConsumable true.
        Me.consumableValue.SetValue(CInt(fields(5)))
        Me.rarityValue.SetValue(CInt(fields(6)))
        Me.itemLevelValue.SetValue(CInt(fields(7)))
        Me.slotValue.SetValue(CInt(fields(8)))
        Me.categoryValue.SetValue(CInt(fields(9)))
    End Sub
    Public ReadOnly Property Id() As Integer
        Get
            Return Me.idValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return Me.nameValue
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return Me.attackValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Durability() As Integer
        Get
            Return Me.durabilityValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Price() As Integer
        Get
            Return Me.priceValue.GetValue
        End Get
    End Property
    ''' <summary>
    ''' True only for a stored 1, so 0, 2 or any other number reads as not consumable.
    ''' </summary>
    Public ReadOnly Property IsConsumable() As Boolean
        Get
            If Me.consumableValue.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property Rarity() As Integer
        Get
            Return Me.rarityValue.GetValue
        End Get
    End Property
    Public ReadOnly Property ItemLevel() As Integer
        Get
            Return Me.itemLevelValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Slot() As Integer
        Get
            Return Me.slotValue.GetValue
        End Get
    End Property
    Public ReadOnly Property Category() As Integer
        Get
            Return Me.categoryValue.GetValue
        End Get
    End Property
    ''' <summary>
    ''' Builds the nine numeric wrappers and leaves nameValue alone, because ParseRecord assigns it
    ''' directly. ParseRecord passes a string literal to this ByRef parameter, which VB passes as a
    ''' temporary copy.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        idValue = New ProtectedLong(value, 0, "")
        attackValue = New ProtectedLong(value, 0, "")
        durabilityValue = New ProtectedLong(value, 0, "")
        priceValue = New ProtectedLong(value, 0, "")
        consumableValue = New ProtectedLong(value, 0, "")
        rarityValue = New ProtectedLong(value, 0, "")
        itemLevelValue = New ProtectedLong(value, 0, "")
        slotValue = New ProtectedLong(value, 0, "")
        categoryValue = New ProtectedLong(value, 0, "")
    End Sub
End Class
