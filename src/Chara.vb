''' <summary>
''' Stores game numbers inside ProtectedLong wrappers and exposes them through properties, mostly
''' typed Integer: each read goes through GetValue and CInt, and each write or Add/Subtract helper
''' passes straight to the wrapper's SetValue, Increase or Decrease. PairedStatus, SextetStatus,
''' DualLevelStats and PlayerStats2 are mutable holders whose constructors hand one caller string to
''' every ProtectedLong they build. ProfileRecord, UnitRecord2, ItemRecord2, QuestRecord, ShopRecord
''' and EventRecord are read-only rows filled from one comma-separated line by LoadFromCsv. Each
''' LoadFromCsv rebuilds its numeric wrappers through InitializeFields first and then assigns
''' columns by fixed index, so the input's column order must match the assignment order exactly.
''' PairedStatus and SextetStatus also round-trip through a semicolon-joined string: Serialize
''' writes the values in field order and the two-string constructor reads them back by position.
''' </summary>
Public Class PairedStatus
    ''' <summary>
    ''' The two wrappers are created by InitializeFields, which both constructors call before
    ''' anything else touches them.
    ''' </summary>
    Private _first As ProtectedLong
    Private _second As ProtectedLong
    ''' <summary>
    ''' Forwards value to Decrease on the second wrapper, making this the subtracting partner of
    ''' IncreaseSecond; First has no such helpers and changes only through its setter.
    ''' </summary>
    Public Sub ApplySecondDelta(ByVal value As Integer)
        _second.Decrease(value)
    End Sub
    Public Sub IncreaseSecond(ByVal value As Integer)
        _second.Increase(value)
    End Sub
    ''' <summary>
    ''' Builds both wrappers with the same arguments: the caller's string, 0 and an empty string.
    ''' Calling it again would replace both instances and drop the values they held.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _first = New ProtectedLong(value, 0, "")
        _second = New ProtectedLong(value, 0, "")
    End Sub
    Public Property Second() As Integer
        Get
            ' CInt narrows the wrapper's value to Integer and throws OverflowException if that
            ' value lies outside the Integer range.
            Return CInt(_second.GetValue())
        End Get
        Set(ByVal value As Integer)
            _second.SetValue(value)
        End Set
    End Property
    Public Property First() As Integer
        Get
            Return CInt(_first.GetValue())
        End Get
        Set(ByVal value As Integer)
            _first.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' The one-argument form only builds the wrappers; values stay as the new ProtectedLong
    ''' instances hold them until a setter or helper runs.
    ''' </summary>
    Public Sub New(ByRef value As String)
        InitializeFields(value)
    End Sub
    ''' <summary>
    ''' Writes First, then Second, joined by a semicolon. For example, First 12 and Second 7 give
    ''' "12;7", which is the exact format the two-string constructor parses back.
    ''' </summary>
    Public Overloads Function Serialize() As String
        Dim buf As String = Join(New String() {CStr(_first.GetValue()), CStr(_second.GetValue())}, ";")
        Return buf
    End Function
    ''' <summary>
    ''' value1 goes to InitializeFields just as in the one-argument constructor. value2 is data in
    ''' the Serialize format, applied by position once the wrappers exist.
    ''' </summary>
    Public Sub New(ByRef value1 As String, ByVal value2 As String)
        InitializeFields(value1)
        'データ読込
        Dim TempStr As String = value2
        Dim buf() As String
        ' Split always yields at least one element, so an empty value2 gives one empty entry and
        ' CInt("") throws InvalidCastException. A value2 of Nothing throws at the Split call
        ' itself.
        buf = TempStr.Split(";"c)
        ' Each guard checks that the index is present. "12" sets First to 12 and leaves Second
        ' untouched, and entries past the second, as in "1;2;3", are ignored. CInt rounds
        ' fractional text half to even, so "2.5" stores 2.
        If UBound(buf) >= 0 Then _first.SetValue(CInt(buf(0)))
        If UBound(buf) >= 1 Then _second.SetValue(CInt(buf(1)))
    End Sub
End Class


''' <summary>
''' Six independent values using the same semicolon scheme as PairedStatus. Only Fourth and Fifth
''' have Add/Subtract helpers; First, Second, Third and Sixth change only through their setters.
''' </summary>
Public Class SextetStatus
    Private _first As ProtectedLong
    Private _second As ProtectedLong
    Private _third As ProtectedLong
    Private _fourth As ProtectedLong
    Private _fifth As ProtectedLong
    Private _sixth As ProtectedLong
    ''' <summary>
    ''' All six wrappers receive the same constructor string. They must exist before any property,
    ''' helper or Serialize call, and both constructors guarantee this by calling here first.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _first = New ProtectedLong(value, 0, "")
        _second = New ProtectedLong(value, 0, "")
        _third = New ProtectedLong(value, 0, "")
        _fourth = New ProtectedLong(value, 0, "")
        _fifth = New ProtectedLong(value, 0, "")
        _sixth = New ProtectedLong(value, 0, "")
    End Sub
    Public Sub New(ByRef value As String)
        InitializeFields(value)
    End Sub
    Public Property Sixth() As Integer
        Get
            Return CInt(_sixth.GetValue())
        End Get
        Set(ByVal value As Integer)
            _sixth.SetValue(value)
        End Set
    End Property
    Public Property Fifth() As Integer
        Get
            Return CInt(_fifth.GetValue())
        End Get
        Set(ByVal value As Integer)
            _fifth.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Calls Increase on the wrapper directly, so the change does not pass through CInt and the
    ''' Integer property.
    ''' </summary>
    Public Sub AddToFifth(ByVal value As Integer)
        _fifth.Increase(value)
    End Sub
    Public Sub SubtractFromFifth(ByVal value As Integer)
        _fifth.Decrease(value)
    End Sub
    Public Property Fourth() As Integer
        Get
            Return CInt(_fourth.GetValue())
        End Get
        Set(ByVal value As Integer)
            _fourth.SetValue(value)
        End Set
    End Property
    Public Sub AddToFourth(ByVal value As Integer)
        _fourth.Increase(value)
    End Sub
    Public Sub SubtractFromFourth(ByVal value As Integer)
        _fourth.Decrease(value)
    End Sub
    Public Property Third() As Integer
        Get
            Return CInt(_third.GetValue())
        End Get
        Set(ByVal value As Integer)
            _third.SetValue(value)
        End Set
    End Property
    Public Property Second() As Integer
        Get
            Return CInt(_second.GetValue())
        End Get
        Set(ByVal value As Integer)
            _second.SetValue(value)
        End Set
    End Property
    Public Property First() As Integer
        Get
            Return CInt(_first.GetValue())
        End Get
        Set(ByVal value As Integer)
            _first.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Emits all six values in field order, for example "1;2;3;4;5;6". The two-string constructor
    ''' reads them back by the same positions, so reordering either side alone would swap fields.
    ''' </summary>
    Public Overloads Function Serialize() As String
        Dim buf As String = Join(New String() {CStr(_first.GetValue()), CStr(_second.GetValue()), CStr(_third.GetValue()), CStr(_fourth.GetValue()), CStr(_fifth.GetValue()), CStr(_sixth.GetValue())}, ";")
        Return buf
    End Function
    Public Sub New(ByRef value1 As String, ByVal value2 As String)
        InitializeFields(value1)
        'データ読込
        Dim TempStr As String = value2
        Dim buf() As String
        ' Positions 0 to 5 map to First through Sixth. Input such as "4;5" sets First to 4 and
        ' Second to 5 and leaves the other four as initialized; entries beyond the sixth are
        ' ignored.
        buf = TempStr.Split(";"c)
        If UBound(buf) >= 0 Then _first.SetValue(CInt(buf(0)))
        If UBound(buf) >= 1 Then _second.SetValue(CInt(buf(1)))
        If UBound(buf) >= 2 Then _third.SetValue(CInt(buf(2)))
        If UBound(buf) >= 3 Then _fourth.SetValue(CInt(buf(3)))
        If UBound(buf) >= 4 Then _fifth.SetValue(CInt(buf(4)))
        If UBound(buf) >= 5 Then _sixth.SetValue(CInt(buf(5)))
    End Sub
End Class


''' <summary>
''' Two level counters with Add and Subtract helpers. Unlike the two classes above, it has no
''' Serialize method or parsing constructor, so its values change only through the properties and
''' helpers.
''' </summary>
Public Class DualLevelStats
    Private _primaryLevel As ProtectedLong
    Private _secondaryLevel As ProtectedLong
    ''' <summary>
    ''' Builds both wrappers from the caller's string. The only constructor calls this, so every
    ''' property and helper is usable right after construction.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _primaryLevel = New ProtectedLong(value, 0, "")
        _secondaryLevel = New ProtectedLong(value, 0, "")
    End Sub
    Public Property SecondaryLevel() As Integer
        Get
            Return CInt(_secondaryLevel.GetValue())
        End Get
        Set(ByVal value As Integer)
            _secondaryLevel.SetValue(value)
        End Set
    End Property
    Public Sub AddToSecondary(ByVal value As Integer)
        _secondaryLevel.Increase(value)
    End Sub
    Public Sub SubtractFromSecondary(ByVal value As Integer)
        _secondaryLevel.Decrease(value)
    End Sub
    Public Property PrimaryLevel() As Integer
        Get
            Return CInt(_primaryLevel.GetValue())
        End Get
        Set(ByVal value As Integer)
            _primaryLevel.SetValue(value)
        End Set
    End Property
    Public Sub AddToPrimary(ByVal value As Integer)
        _primaryLevel.Increase(value)
    End Sub
    Public Sub SubtractFromPrimary(ByVal value As Integer)
        _primaryLevel.Decrease(value)
    End Sub
    Public Sub New(ByRef value As String)
        InitializeFields(value)
    End Sub
End Class


Partial Public Class ProfileRecord
    ''' <summary>
    ''' A read-only record whose values come only from LoadFromCsv. The parameterless constructor
    ''' sets every number to 0, as GameDataStore returns it for an id that is not found.
    ''' </summary>
    Private _recordId As ProtectedLong
    ''' <summary>
    ''' _label is a plain String rather than a ProtectedLong, so InitializeFields never resets it;
    ''' it stays Nothing until LoadFromCsv assigns column 1.
    ''' </summary>
    Private _label As String
    Private _rank As ProtectedLong
    Private _tier As ProtectedLong
    Private _power As ProtectedLong
    Private _agility As ProtectedLong
    Private _wisdom As ProtectedLong
    Private _vitality As ProtectedLong
    Private _luck As ProtectedLong
    Private _charm As ProtectedLong
    Private _stamina As ProtectedLong
    Private _speed As ProtectedLong
    Private _defense As ProtectedLong
    Private _attack As ProtectedLong
    Private _magic As ProtectedLong
    Private _resistance As ProtectedLong
    Private _morale As ProtectedLong
    ''' <summary>
    ''' Builds the numeric wrappers from Painter.GameTitle so the properties can be read before any
    ''' load. LoadFromCsv later rebuilds them from a fixed string literal instead.
    ''' </summary>
    Public Sub New()
        InitializeFields(Painter.GameTitle)
    End Sub
    Public ReadOnly Property RecordId() As Integer
        Get
            Return CInt(_recordId.GetValue())
        End Get
    End Property
    Public ReadOnly Property Label() As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Rank() As Integer
        Get
            Return CInt(_rank.GetValue())
        End Get
    End Property
    Public ReadOnly Property Tier() As Integer
        Get
            Return CInt(_tier.GetValue())
        End Get
    End Property
    Public ReadOnly Property Power() As Integer
        Get
            Return CInt(_power.GetValue())
        End Get
    End Property
    Public ReadOnly Property Agility() As Integer
        Get
            Return CInt(_agility.GetValue())
        End Get
    End Property
    Public ReadOnly Property Wisdom() As Integer
        Get
            Return CInt(_wisdom.GetValue())
        End Get
    End Property
    Public ReadOnly Property Vitality() As Integer
        Get
            Return CInt(_vitality.GetValue())
        End Get
    End Property
    Public ReadOnly Property Luck() As Integer
        Get
            Return CInt(_luck.GetValue())
        End Get
    End Property
    Public ReadOnly Property Charm() As Integer
        Get
            Return CInt(_charm.GetValue())
        End Get
    End Property
    Public ReadOnly Property Stamina() As Integer
        Get
            Return CInt(_stamina.GetValue())
        End Get
    End Property
    Public ReadOnly Property Speed() As Integer
        Get
            Return CInt(_speed.GetValue())
        End Get
    End Property
    Public ReadOnly Property Defense() As Integer
        Get
            Return CInt(_defense.GetValue())
        End Get
    End Property
    Public ReadOnly Property Attack() As Integer
        Get
            Return CInt(_attack.GetValue())
        End Get
    End Property
    Public ReadOnly Property Magic() As Integer
        Get
            Return CInt(_magic.GetValue())
        End Get
    End Property
    Public ReadOnly Property Resistance() As Integer
        Get
            Return CInt(_resistance.GetValue())
        End Get
    End Property
    Public ReadOnly Property Morale() As Integer
        Get
            Return CInt(_morale.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Parses one line of at least 17 comma-separated columns: 0 is the id, 1 the label, and 2 to
    ''' 16 the numbers in field order. With fewer columns, IndexOutOfRangeException is raised part
    ''' way, after earlier columns were already stored; extra columns are ignored.
    ''' </summary>
    Public Sub LoadFromCsv(ByVal value As String)
        Dim ver As String()
        ' Rebuilds every numeric wrapper first, so values from an earlier load are discarded and
        ' each SetValue below writes into a fresh instance.
        Call InitializeFields("王国見聞録Ⅲ")
        Dim TempStr As String = value
        ' A plain Split with no quote handling. A comma inside the label shifts every later column
        ' by one, so column 2 receives label text and CInt throws InvalidCastException unless that
        ' text is numeric.
        ver = TempStr.Split(","c)
        _recordId.SetValue(CInt(ver(0)))
        ' The label is stored verbatim, including any spaces around it.
        _label = ver(1)
        _rank.SetValue(CInt(ver(2)))
        _tier.SetValue(CInt(ver(3)))
        _power.SetValue(CInt(ver(4)))
        _agility.SetValue(CInt(ver(5)))
        _wisdom.SetValue(CInt(ver(6)))
        _vitality.SetValue(CInt(ver(7)))
        _luck.SetValue(CInt(ver(8)))
        _charm.SetValue(CInt(ver(9)))
        _stamina.SetValue(CInt(ver(10)))
        _speed.SetValue(CInt(ver(11)))
        _defense.SetValue(CInt(ver(12)))
        _attack.SetValue(CInt(ver(13)))
        _magic.SetValue(CInt(ver(14)))
        _resistance.SetValue(CInt(ver(15)))
        _morale.SetValue(CInt(ver(16)))
    End Sub
    ''' <summary>
    ''' Covers the sixteen numeric fields but not _label. A field added to the class must also be
    ''' added here, or LoadFromCsv would call SetValue on a wrapper that was never rebuilt.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _recordId = New ProtectedLong(value, 0, "")
        _rank = New ProtectedLong(value, 0, "")
        _tier = New ProtectedLong(value, 0, "")
        _power = New ProtectedLong(value, 0, "")
        _agility = New ProtectedLong(value, 0, "")
        _wisdom = New ProtectedLong(value, 0, "")
        _vitality = New ProtectedLong(value, 0, "")
        _luck = New ProtectedLong(value, 0, "")
        _charm = New ProtectedLong(value, 0, "")
        _stamina = New ProtectedLong(value, 0, "")
        _speed = New ProtectedLong(value, 0, "")
        _defense = New ProtectedLong(value, 0, "")
        _attack = New ProtectedLong(value, 0, "")
        _magic = New ProtectedLong(value, 0, "")
        _resistance = New ProtectedLong(value, 0, "")
        _morale = New ProtectedLong(value, 0, "")
    End Sub
End Class


''' <summary>
''' A read-only unit row. Its parameterless constructor builds nothing, so LoadFromCsv must run
''' before any numeric property is read.
''' </summary>
Public Class UnitRecord2
    Private _unitId As ProtectedLong
    ''' <summary>
    ''' The name and the class name are plain strings kept outside InitializeFields, so they keep
    ''' their old text until a load reaches columns 1 and 4.
    ''' </summary>
    Private _unitName As String
    Private _health As ProtectedLong
    Private _mana As ProtectedLong
    Private _className As String
    Private _strength As ProtectedLong
    Private _intellect As ProtectedLong
    Private _dexterity As ProtectedLong
    Private _endurance As ProtectedLong
    Private _perception As ProtectedLong
    Private _charisma As ProtectedLong
    Private _initiative As ProtectedLong
    Public Sub New()
    End Sub
    Public ReadOnly Property UnitId() As Integer
        Get
            Return CInt(_unitId.GetValue())
        End Get
    End Property
    Public ReadOnly Property UnitName() As String
        Get
            Return _unitName
        End Get
    End Property
    Public ReadOnly Property Health() As Integer
        Get
            Return CInt(_health.GetValue())
        End Get
    End Property
    Public ReadOnly Property Mana() As Integer
        Get
            Return CInt(_mana.GetValue())
        End Get
    End Property
    Public ReadOnly Property ClassName() As String
        Get
            Return _className
        End Get
    End Property
    Public ReadOnly Property Strength() As Integer
        Get
            Return CInt(_strength.GetValue())
        End Get
    End Property
    Public ReadOnly Property Intellect() As Integer
        Get
            Return CInt(_intellect.GetValue())
        End Get
    End Property
    Public ReadOnly Property Dexterity() As Integer
        Get
            Return CInt(_dexterity.GetValue())
        End Get
    End Property
    Public ReadOnly Property Endurance() As Integer
        Get
            Return CInt(_endurance.GetValue())
        End Get
    End Property
    Public ReadOnly Property Perception() As Integer
        Get
            Return CInt(_perception.GetValue())
        End Get
    End Property
    Public ReadOnly Property Charisma() As Integer
        Get
            Return CInt(_charisma.GetValue())
        End Get
    End Property
    Public ReadOnly Property Initiative() As Integer
        Get
            Return CInt(_initiative.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Expects at least 12 columns: 0 id, 1 name, 2 health, 3 mana, 4 class name, and 5 to 11
    ''' strength through initiative. The two text columns sit between the numbers, so numeric
    ''' indexes skip them: strength is column 5, not 3.
    ''' </summary>
    Public Sub LoadFromCsv(ByVal value As String)
        Dim ver As String()
        Call InitializeFields("王国見聞録Ⅲ")
        Dim TempStr As String = value
        ver = TempStr.Split(","c)
        _unitId.SetValue(CInt(ver(0)))
        ' If the line has only one column, this access throws after the id was stored, leaving the
        ' previous name beside fresh numeric wrappers.
        _unitName = ver(1)
        _health.SetValue(CInt(ver(2)))
        _mana.SetValue(CInt(ver(3)))
        _className = ver(4)
        _strength.SetValue(CInt(ver(5)))
        _intellect.SetValue(CInt(ver(6)))
        _dexterity.SetValue(CInt(ver(7)))
        _endurance.SetValue(CInt(ver(8)))
        _perception.SetValue(CInt(ver(9)))
        _charisma.SetValue(CInt(ver(10)))
        _initiative.SetValue(CInt(ver(11)))
    End Sub
    ''' <summary>
    ''' Rebuilds only the ten numeric wrappers; _unitName and _className are not touched here.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _unitId = New ProtectedLong(value, 0, "")
        _health = New ProtectedLong(value, 0, "")
        _mana = New ProtectedLong(value, 0, "")
        _strength = New ProtectedLong(value, 0, "")
        _intellect = New ProtectedLong(value, 0, "")
        _dexterity = New ProtectedLong(value, 0, "")
        _endurance = New ProtectedLong(value, 0, "")
        _perception = New ProtectedLong(value, 0, "")
        _charisma = New ProtectedLong(value, 0, "")
        _initiative = New ProtectedLong(value, 0, "")
    End Sub
End Class


''' <summary>
''' An item row made only of numbers: fourteen columns map one to one onto the fields in declaration
''' order.
''' </summary>
Public Class ItemRecord2
    Private _itemId As ProtectedLong
    Private _quantity As ProtectedLong
    Private _price As ProtectedLong
    Private _weight As ProtectedLong
    Private _durability As ProtectedLong
    Private _rarity As ProtectedLong
    Private _level As ProtectedLong
    Private _damage As ProtectedLong
    Private _armor As ProtectedLong
    Private _cooldown As ProtectedLong
    Private _range As ProtectedLong
    Private _stackLimit As ProtectedLong
    Private _sellValue As ProtectedLong
    Private _flags As ProtectedLong
    ''' <summary>
    ''' Leaves every wrapper unbuilt. LoadFromCsv creates them, so it must run before any property
    ''' is read.
    ''' </summary>
    Public Sub New()
    End Sub
    Public ReadOnly Property ItemId() As Integer
        Get
            Return CInt(_itemId.GetValue())
        End Get
    End Property
    Public ReadOnly Property Quantity() As Integer
        Get
            Return CInt(_quantity.GetValue())
        End Get
    End Property
    Public ReadOnly Property Price() As Integer
        Get
            Return CInt(_price.GetValue())
        End Get
    End Property
    Public ReadOnly Property Weight() As Integer
        Get
            Return CInt(_weight.GetValue())
        End Get
    End Property
    Public ReadOnly Property Durability() As Integer
        Get
            Return CInt(_durability.GetValue())
        End Get
    End Property
    Public ReadOnly Property Rarity() As Integer
        Get
            Return CInt(_rarity.GetValue())
        End Get
    End Property
    Public ReadOnly Property Level() As Integer
        Get
            Return CInt(_level.GetValue())
        End Get
    End Property
    Public ReadOnly Property Damage() As Integer
        Get
            Return CInt(_damage.GetValue())
        End Get
    End Property
    Public ReadOnly Property Armor() As Integer
        Get
            Return CInt(_armor.GetValue())
        End Get
    End Property
    Public ReadOnly Property Cooldown() As Integer
        Get
            Return CInt(_cooldown.GetValue())
        End Get
    End Property
    Public ReadOnly Property Range() As Integer
        Get
            Return CInt(_range.GetValue())
        End Get
    End Property
    Public ReadOnly Property StackLimit() As Integer
        Get
            Return CInt(_stackLimit.GetValue())
        End Get
    End Property
    Public ReadOnly Property SellValue() As Integer
        Get
            Return CInt(_sellValue.GetValue())
        End Get
    End Property
    Public ReadOnly Property Flags() As Integer
        Get
            Return CInt(_flags.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Needs at least 14 integer columns, from index 0 (item id) to index 13 (flags). A 13-column
    ''' line fails at flags with IndexOutOfRangeException after the first 13 values have already
    ''' been stored.
    ''' </summary>
    Public Sub LoadFromCsv(ByVal value As String)
        Dim ver As String()
        Call InitializeFields("王国見聞録Ⅲ")
        Dim TempStr As String = value
        ver = TempStr.Split(","c)
        _itemId.SetValue(CInt(ver(0)))
        _quantity.SetValue(CInt(ver(1)))
        _price.SetValue(CInt(ver(2)))
        _weight.SetValue(CInt(ver(3)))
        _durability.SetValue(CInt(ver(4)))
        _rarity.SetValue(CInt(ver(5)))
        _level.SetValue(CInt(ver(6)))
        _damage.SetValue(CInt(ver(7)))
        _armor.SetValue(CInt(ver(8)))
        _cooldown.SetValue(CInt(ver(9)))
        _range.SetValue(CInt(ver(10)))
        _stackLimit.SetValue(CInt(ver(11)))
        _sellValue.SetValue(CInt(ver(12)))
        _flags.SetValue(CInt(ver(13)))
    End Sub
    Private Sub InitializeFields(ByRef value As String)
        _itemId = New ProtectedLong(value, 0, "")
        _quantity = New ProtectedLong(value, 0, "")
        _price = New ProtectedLong(value, 0, "")
        _weight = New ProtectedLong(value, 0, "")
        _durability = New ProtectedLong(value, 0, "")
        _rarity = New ProtectedLong(value, 0, "")
        _level = New ProtectedLong(value, 0, "")
        _damage = New ProtectedLong(value, 0, "")
        _armor = New ProtectedLong(value, 0, "")
        _cooldown = New ProtectedLong(value, 0, "")
        _range = New ProtectedLong(value, 0, "")
        _stackLimit = New ProtectedLong(value, 0, "")
        _sellValue = New ProtectedLong(value, 0, "")
        _flags = New ProtectedLong(value, 0, "")
    End Sub
End Class


''' <summary>
''' Mutable player counters plus three fixed-size slot groups. Every value lives in its own
''' ProtectedLong built by the constructor, and slot access is guarded only against indexes at or
''' above each group's size.
''' </summary>
Public Class PlayerStats2
    Private _health As ProtectedLong
    Private _mana As ProtectedLong
    Private _stamina As ProtectedLong
    Private _experience As ProtectedLong
    ''' <summary>
    ''' Declared with upper bound 9, giving ten slots indexed 0 to 9, which matches the index &lt;
    ''' 10 checks in Item.
    ''' </summary>
    Private _slots(9) As ProtectedLong
    Private _gold As ProtectedLong
    Private _kills As ProtectedLong
    ''' <summary>
    ''' Holds the IsAlive flag as a number: the setter writes 1 for True and 0 for False.
    ''' </summary>
    Private _alive As ProtectedLong
    Private _deaths As ProtectedLong
    Private _wins As ProtectedLong
    Private _losses As ProtectedLong
    ''' <summary>
    ''' Upper bound 4 gives five entries, 0 to 4, matching the index &lt; 5 checks in the rank slot
    ''' methods. _skillSlots below has the same shape.
    ''' </summary>
    Private _rankSlots(4) As ProtectedLong
    Private _skillSlots(4) As ProtectedLong
    ''' <summary>
    ''' Declaring the arrays only sizes them; each element is created here. Adding a slot means
    ''' enlarging the array, adding its line here and raising the matching bound check.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _health = New ProtectedLong(value, 0, "")
        _mana = New ProtectedLong(value, 0, "")
        _stamina = New ProtectedLong(value, 0, "")
        _experience = New ProtectedLong(value, 0, "")
        _slots(0) = New ProtectedLong(value, 0, "")
        _slots(1) = New ProtectedLong(value, 0, "")
        _slots(2) = New ProtectedLong(value, 0, "")
        _slots(3) = New ProtectedLong(value, 0, "")
        _slots(4) = New ProtectedLong(value, 0, "")
        _slots(5) = New ProtectedLong(value, 0, "")
        _slots(6) = New ProtectedLong(value, 0, "")
        _slots(7) = New ProtectedLong(value, 0, "")
        _slots(8) = New ProtectedLong(value, 0, "")
        _slots(9) = New ProtectedLong(value, 0, "")
        _gold = New ProtectedLong(value, 0, "")
        _kills = New ProtectedLong(value, 0, "")
        _alive = New ProtectedLong(value, 0, "")
        _deaths = New ProtectedLong(value, 0, "")
        _wins = New ProtectedLong(value, 0, "")
        _losses = New ProtectedLong(value, 0, "")
        _rankSlots(0) = New ProtectedLong(value, 0, "")
        _rankSlots(1) = New ProtectedLong(value, 0, "")
        _rankSlots(2) = New ProtectedLong(value, 0, "")
        _rankSlots(3) = New ProtectedLong(value, 0, "")
        _rankSlots(4) = New ProtectedLong(value, 0, "")
        _skillSlots(0) = New ProtectedLong(value, 0, "")
        _skillSlots(1) = New ProtectedLong(value, 0, "")
        _skillSlots(2) = New ProtectedLong(value, 0, "")
        _skillSlots(3) = New ProtectedLong(value, 0, "")
        _skillSlots(4) = New ProtectedLong(value, 0, "")
    End Sub
    Public Sub New(ByRef value As String)
        InitializeFields(value)
    End Sub
    Public Property Health() As Integer
        Get
            Return CInt(_health.GetValue())
        End Get
        Set(ByVal value As Integer)
            _health.SetValue(value)
        End Set
    End Property
    Public Sub AddToHealth(ByVal value As Integer)
        _health.Increase(value)
    End Sub
    Public Sub SubtractFromHealth(ByVal value As Integer)
        _health.Decrease(value)
    End Sub
    Public Property Mana() As Integer
        Get
            Return CInt(_mana.GetValue())
        End Get
        Set(ByVal value As Integer)
            _mana.SetValue(value)
        End Set
    End Property
    Public Sub AddToMana(ByVal value As Integer)
        _mana.Increase(value)
    End Sub
    Public Sub SubtractFromMana(ByVal value As Integer)
        _mana.Decrease(value)
    End Sub
    ''' <summary>
    ''' Stamina can be lowered with SubtractFromStamina but has no add helper, so raising it must go
    ''' through this setter.
    ''' </summary>
    Public Property Stamina() As Integer
        Get
            Return CInt(_stamina.GetValue())
        End Get
        Set(ByVal value As Integer)
            _stamina.SetValue(value)
        End Set
    End Property
    Public Sub SubtractFromStamina(ByVal value As Integer)
        _stamina.Decrease(value)
    End Sub
    ''' <summary>
    ''' Experience, like Deaths, has no helpers, so any change to it goes through the setter.
    ''' </summary>
    Public Property Experience() As Integer
        Get
            Return CInt(_experience.GetValue())
        End Get
        Set(ByVal value As Integer)
            _experience.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' A Default property, so callers can write stats(3) for slot 3. Indexes of 10 or more read as
    ''' 0, and writes to them are dropped. Only the upper bound is checked, so a negative index
    ''' reaches the array and throws IndexOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Integer
        Get
            If index < 10 Then
                Return CInt(_slots(index).GetValue())
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If index < 10 Then
                _slots(index).SetValue(value)
            End If
        End Set
    End Property
    Public Property Gold() As Integer
        Get
            Return CInt(_gold.GetValue())
        End Get
        Set(ByVal value As Integer)
            _gold.SetValue(value)
        End Set
    End Property
    Public Sub AddToGold(ByVal value As Integer)
        _gold.Increase(value)
    End Sub
    Public Sub SubtractFromGold(ByVal value As Integer)
        _gold.Decrease(value)
    End Sub
    Public Property Kills() As Integer
        Get
            Return CInt(_kills.GetValue())
        End Get
        Set(ByVal value As Integer)
            _kills.SetValue(value)
        End Set
    End Property
    Public Sub AddToKills(ByVal value As Integer)
        _kills.Increase(value)
    End Sub
    Public Sub SubtractFromKills(ByVal value As Integer)
        _kills.Decrease(value)
    End Sub
    Public Property IsAlive() As Boolean
        Get
            ' Only exactly 1 reads as True; 0 or any other stored number reads as False.
            If _alive.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                _alive.SetValue(1)
            Else
                _alive.SetValue(0)
            End If
        End Set
    End Property
    Public Property Deaths() As Integer
        Get
            Return CInt(_deaths.GetValue())
        End Get
        Set(ByVal value As Integer)
            _deaths.SetValue(value)
        End Set
    End Property
    Public Property Wins() As Integer
        Get
            Return CInt(_wins.GetValue())
        End Get
        Set(ByVal value As Integer)
            _wins.SetValue(value)
        End Set
    End Property
    Public Sub AddToWins(ByVal value As Integer)
        _wins.Increase(value)
    End Sub
    Public Sub SubtractFromWins(ByVal value As Integer)
        _wins.Decrease(value)
    End Sub
    Public Property Losses() As Integer
        Get
            Return CInt(_losses.GetValue())
        End Get
        Set(ByVal value As Integer)
            _losses.SetValue(value)
        End Set
    End Property
    Public Sub AddToLosses(ByVal value As Integer)
        _losses.Increase(value)
    End Sub
    Public Sub SubtractFromLosses(ByVal value As Integer)
        _losses.Decrease(value)
    End Sub
    ''' <summary>
    ''' Returns 0 for index 5 or more instead of throwing, so a caller cannot tell a slot holding 0
    ''' from an out-of-range request. Negative indexes still throw.
    ''' </summary>
    Public Function GetRankSlot(ByVal index As Integer) As Integer
        If index < 5 Then
            Return CInt(_rankSlots(index).GetValue())
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Writes at index 5 or more are silently ignored, and the Add and Subtract methods below use
    ''' the same guard.
    ''' </summary>
    Public Sub SetRankSlot(ByVal index As Integer, ByVal value As Integer)
        If index < 5 Then
            _rankSlots(index).SetValue(value)
        End If
    End Sub
    Public Sub AddToRankSlot(ByVal index As Integer, ByVal value As Integer)
        If index < 5 Then
            _rankSlots(index).Increase(value)
        End If
    End Sub
    Public Sub SubtractFromRankSlot(ByVal index As Integer, ByVal value As Integer)
        If index < 5 Then
            _rankSlots(index).Decrease(value)
        End If
    End Sub
    ''' <summary>
    ''' The skill slot methods mirror the rank slot methods: the same five entries, the same index
    ''' &lt; 5 guard and the same 0 result for high indexes.
    ''' </summary>
    Public Function GetSkillSlot(ByVal index As Integer) As Integer
        If index < 5 Then
            Return CInt(_skillSlots(index).GetValue())
        Else
            Return 0
        End If
    End Function
    Public Sub SetSkillSlot(ByVal index As Integer, ByVal value As Integer)
        If index < 5 Then
            _skillSlots(index).SetValue(value)
        End If
    End Sub
    Public Sub AddToSkillSlot(ByVal index As Integer, ByVal value As Integer)
        If index < 5 Then
            _skillSlots(index).Increase(value)
        End If
    End Sub
    Public Sub SubtractFromSkillSlot(ByVal index As Integer, ByVal value As Integer)
        If index < 5 Then
            _skillSlots(index).Decrease(value)
        End If
    End Sub
End Class


Partial Public Class QuestRecord
    Private _questId As ProtectedLong
    Private _questTitle As String
    Private _stage As ProtectedLong
    Private _reward As ProtectedLong
    Private _difficulty As ProtectedLong
    Private _duration As ProtectedLong
    Private _timeLimit As ProtectedLong
    ''' <summary>
    ''' The empty constructor does not call InitializeFields, so the numeric wrappers exist only
    ''' after LoadFromCsv.
    ''' </summary>
    Public Sub New()
    End Sub
    Public ReadOnly Property QuestId() As Integer
        Get
            Return CInt(_questId.GetValue())
        End Get
    End Property
    Public ReadOnly Property QuestTitle() As String
        Get
            Return _questTitle
        End Get
    End Property
    Public ReadOnly Property Stage() As Integer
        Get
            Return CInt(_stage.GetValue())
        End Get
    End Property
    Public ReadOnly Property Reward() As Integer
        Get
            Return CInt(_reward.GetValue())
        End Get
    End Property
    Public ReadOnly Property Difficulty() As Integer
        Get
            Return CInt(_difficulty.GetValue())
        End Get
    End Property
    Public ReadOnly Property Duration() As Integer
        Get
            Return CInt(_duration.GetValue())
        End Get
    End Property
    Public ReadOnly Property TimeLimit() As Integer
        Get
            Return CInt(_timeLimit.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Expects at least 7 columns: 0 id, 1 title, then stage, reward, difficulty, duration and time
    ''' limit. For example, "5,Find,2,100,3,10,60" gives QuestId 5, Stage 2 and TimeLimit 60.
    ''' </summary>
    Public Sub LoadFromCsv(ByVal value As String)
        Dim ver As String()
        Call InitializeFields("王国見聞録Ⅲ")
        Dim TempStr As String = value
        ver = TempStr.Split(","c)
        _questId.SetValue(CInt(ver(0)))
        ' The title is stored verbatim. A comma inside it moves the rest of the title into the
        ' stage column, where CInt throws on non-numeric text.
        _questTitle = ver(1)
        _stage.SetValue(CInt(ver(2)))
        _reward.SetValue(CInt(ver(3)))
        _difficulty.SetValue(CInt(ver(4)))
        _duration.SetValue(CInt(ver(5)))
        _timeLimit.SetValue(CInt(ver(6)))
    End Sub
    ''' <summary>
    ''' Rebuilds the six numeric wrappers only; _questTitle keeps its last value until LoadFromCsv
    ''' overwrites it.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _questId = New ProtectedLong(value, 0, "")
        _stage = New ProtectedLong(value, 0, "")
        _reward = New ProtectedLong(value, 0, "")
        _difficulty = New ProtectedLong(value, 0, "")
        _duration = New ProtectedLong(value, 0, "")
        _timeLimit = New ProtectedLong(value, 0, "")
    End Sub
End Class


''' <summary>
''' A read-only shop row with one text column (the name) and ten numbers. Like the other records, it
''' needs LoadFromCsv before any numeric property is read.
''' </summary>
Public Class ShopRecord
    Private _shopId As ProtectedLong
    Private _shopName As String
    Private _stock As ProtectedLong
    Private _buyPrice As ProtectedLong
    Private _sellPrice As ProtectedLong
    Private _restockTime As ProtectedLong
    Private _discount As ProtectedLong
    Private _minLevel As ProtectedLong
    Private _maxLevel As ProtectedLong
    Private _taxRate As ProtectedLong
    Private _vendorLevel As ProtectedLong
    Public Sub New()
    End Sub
    Public ReadOnly Property ShopId() As Integer
        Get
            Return CInt(_shopId.GetValue())
        End Get
    End Property
    Public ReadOnly Property ShopName() As String
        Get
            Return _shopName
        End Get
    End Property
    Public ReadOnly Property Stock() As Integer
        Get
            Return CInt(_stock.GetValue())
        End Get
    End Property
    Public ReadOnly Property BuyPrice() As Integer
        Get
            Return CInt(_buyPrice.GetValue())
        End Get
    End Property
    Public ReadOnly Property SellPrice() As Integer
        Get
            Return CInt(_sellPrice.GetValue())
        End Get
    End Property
    Public ReadOnly Property RestockTime() As Integer
        Get
            Return CInt(_restockTime.GetValue())
        End Get
    End Property
    Public ReadOnly Property Discount() As Integer
        Get
            Return CInt(_discount.GetValue())
        End Get
    End Property
    Public ReadOnly Property MinLevel() As Integer
        Get
            Return CInt(_minLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property MaxLevel() As Integer
        Get
            Return CInt(_maxLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property TaxRate() As Integer
        Get
            Return CInt(_taxRate.GetValue())
        End Get
    End Property
    Public ReadOnly Property VendorLevel() As Integer
        Get
            Return CInt(_vendorLevel.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Needs at least 11 columns, with the shop name at index 1 and numbers everywhere else. CInt
    ''' rounds fractional text half to even, so a tax rate written "3.5" stores 4 and "2.5" stores
    ''' 2.
    ''' </summary>
    Public Sub LoadFromCsv(ByVal value As String)
        Dim ver As String()
        Call InitializeFields("王国見聞録Ⅲ")
        Dim TempStr As String = value
        ver = TempStr.Split(","c)
        _shopId.SetValue(CInt(ver(0)))
        _shopName = ver(1)
        _stock.SetValue(CInt(ver(2)))
        _buyPrice.SetValue(CInt(ver(3)))
        _sellPrice.SetValue(CInt(ver(4)))
        _restockTime.SetValue(CInt(ver(5)))
        _discount.SetValue(CInt(ver(6)))
        _minLevel.SetValue(CInt(ver(7)))
        _maxLevel.SetValue(CInt(ver(8)))
        _taxRate.SetValue(CInt(ver(9)))
        _vendorLevel.SetValue(CInt(ver(10)))
    End Sub
    ''' <summary>
    ''' Rebuilds the ten numeric wrappers; _shopName is not part of this reset.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _shopId = New ProtectedLong(value, 0, "")
        _stock = New ProtectedLong(value, 0, "")
        _buyPrice = New ProtectedLong(value, 0, "")
        _sellPrice = New ProtectedLong(value, 0, "")
        _restockTime = New ProtectedLong(value, 0, "")
        _discount = New ProtectedLong(value, 0, "")
        _minLevel = New ProtectedLong(value, 0, "")
        _maxLevel = New ProtectedLong(value, 0, "")
        _taxRate = New ProtectedLong(value, 0, "")
        _vendorLevel = New ProtectedLong(value, 0, "")
    End Sub
End Class


Partial Public Class EventRecord
    ''' <summary>
    ''' All thirteen fields are numeric, so every column from 0 to 12 goes through CInt.
    ''' </summary>
    Private _eventId As ProtectedLong
    Private _startDay As ProtectedLong
    Private _endDay As ProtectedLong
    Private _priority As ProtectedLong
    Private _repeatCount As ProtectedLong
    Private _cooldown As ProtectedLong
    Private _triggerX As ProtectedLong
    Private _triggerY As ProtectedLong
    Private _radius As ProtectedLong
    Private _rewardMin As ProtectedLong
    Private _rewardMax As ProtectedLong
    Private _flags As ProtectedLong
    Private _variant As ProtectedLong
    Public Sub New()
    End Sub
    Public ReadOnly Property EventId() As Integer
        Get
            Return CInt(_eventId.GetValue())
        End Get
    End Property
    Public ReadOnly Property StartDay() As Integer
        Get
            Return CInt(_startDay.GetValue())
        End Get
    End Property
    Public ReadOnly Property EndDay() As Integer
        Get
            Return CInt(_endDay.GetValue())
        End Get
    End Property
    Public ReadOnly Property Priority() As Integer
        Get
            Return CInt(_priority.GetValue())
        End Get
    End Property
    Public ReadOnly Property RepeatCount() As Integer
        Get
            Return CInt(_repeatCount.GetValue())
        End Get
    End Property
    Public ReadOnly Property Cooldown() As Integer
        Get
            Return CInt(_cooldown.GetValue())
        End Get
    End Property
    Public ReadOnly Property TriggerX() As Integer
        Get
            Return CInt(_triggerX.GetValue())
        End Get
    End Property
    Public ReadOnly Property TriggerY() As Integer
        Get
            Return CInt(_triggerY.GetValue())
        End Get
    End Property
    Public ReadOnly Property Radius() As Integer
        Get
            Return CInt(_radius.GetValue())
        End Get
    End Property
    Public ReadOnly Property RewardMin() As Integer
        Get
            Return CInt(_rewardMin.GetValue())
        End Get
    End Property
    Public ReadOnly Property RewardMax() As Integer
        Get
            Return CInt(_rewardMax.GetValue())
        End Get
    End Property
    Public ReadOnly Property Flags() As Integer
        Get
            Return CInt(_flags.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' The square brackets are needed because Variant is a reserved word in Visual Basic.
    ''' </summary>
    Public ReadOnly Property [Variant]() As Integer
        Get
            Return CInt(_variant.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Requires at least 13 integer columns in field order: id, start day, end day, priority,
    ''' repeat count, cooldown, trigger x, trigger y, radius, reward min, reward max, flags,
    ''' variant. No check relates the pairs, so an end day before the start day, or a minimum above
    ''' the maximum, is stored as given.
    ''' </summary>
    Public Sub LoadFromCsv(ByVal value As String)
        Dim ver As String()
        Call InitializeFields("王国見聞録Ⅲ")
        Dim TempStr As String = value
        ver = TempStr.Split(","c)
        _eventId.SetValue(CInt(ver(0)))
        _startDay.SetValue(CInt(ver(1)))
        _endDay.SetValue(CInt(ver(2)))
        _priority.SetValue(CInt(ver(3)))
        _repeatCount.SetValue(CInt(ver(4)))
        _cooldown.SetValue(CInt(ver(5)))
        _triggerX.SetValue(CInt(ver(6)))
        _triggerY.SetValue(CInt(ver(7)))
        _radius.SetValue(CInt(ver(8)))
        _rewardMin.SetValue(CInt(ver(9)))
        _rewardMax.SetValue(CInt(ver(10)))
        _flags.SetValue(CInt(ver(11)))
        _variant.SetValue(CInt(ver(12)))
    End Sub
    ''' <summary>
    ''' Rebuilds all thirteen wrappers, so every reload writes into fresh instances before the first
    ''' SetValue.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _eventId = New ProtectedLong(value, 0, "")
        _startDay = New ProtectedLong(value, 0, "")
        _endDay = New ProtectedLong(value, 0, "")
        _priority = New ProtectedLong(value, 0, "")
        _repeatCount = New ProtectedLong(value, 0, "")
        _cooldown = New ProtectedLong(value, 0, "")
        _triggerX = New ProtectedLong(value, 0, "")
        _triggerY = New ProtectedLong(value, 0, "")
        _radius = New ProtectedLong(value, 0, "")
        _rewardMin = New ProtectedLong(value, 0, "")
        _rewardMax = New ProtectedLong(value, 0, "")
        _flags = New ProtectedLong(value, 0, "")
        _variant = New ProtectedLong(value, 0, "")
    End Sub
End Class
