' Names each stat change as a numbered value from 1 upward, in blocks of four per stat: up, large
' up, down, large down.
Option Strict On

''' <summary>
''' Within a block the plain variant is odd and the large one even, e.g. AttackUp 5 and
''' AttackUpLarge 6, so a value's size follows from its parity.
''' </summary>
Public Enum CharacterId
    HitPointsUp = 1
    HitPointsUpLarge = 2
    HitPointsDown = 3
    HitPointsDownLarge = 4
    AttackUp = 5
    AttackUpLarge = 6
    AttackDown = 7
    AttackDownLarge = 8
    ObserveUp = 9
    ObserveUpLarge = 10
    ObserveDown = 11
    ObserveDownLarge = 12
    GuardUp = 13
    GuardUpLarge = 14
    GuardDown = 15
    GuardDownLarge = 16
    CautionUp = 17
    CautionUpLarge = 18
    CautionDown = 19
    CautionDownLarge = 20
    AgilityUp = 21
    AgilityUpLarge = 22
    AgilityDown = 23
    AgilityDownLarge = 24
    DefenseUp = 25
    DefenseUpLarge = 26
    DefenseDown = 27
    DefenseDownLarge = 28
    VitalityUp = 29
    VitalityUpLarge = 30
    VitalityDown = 31
    VitalityDownLarge = 32
    IntellectUp = 33
    IntellectUpLarge = 34
    IntellectDown = 35
    IntellectDownLarge = 36
    ''' <summary>
    ''' The Resistance block stops after its two up members, so 38 is the highest value.
    ''' </summary>
    ResistanceUp = 37
    ResistanceUpLarge = 38
End Enum
