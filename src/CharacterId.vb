Option Strict On

''' <summary>
''' Characters are numbered 1 to 38. No member has the value 0, so an unset CharacterId matches
''' no named character.
''' </summary>
Public Enum CharacterId
    Character01 = 1
    Character02 = 2
    Character03 = 3
    Character04 = 4
    Character05 = 5
    Character06 = 6
    Character07 = 7
    Character08 = 8
    Character09 = 9
    Character10 = 10
    Character11 = 11
    Character12 = 12
    Character13 = 13
    Character14 = 14
    Character15 = 15
    Character16 = 16
    Character17 = 17
    Character18 = 18
    Character19 = 19
    Character20 = 20
    Character21 = 21
    Character22 = 22
    Character23 = 23
    Character24 = 24
    Character25 = 25
    Character26 = 26
    Character27 = 27
    Character28 = 28
    Character29 = 29
    Character30 = 30
    Character31 = 31
    Character32 = 32
    Character33 = 33
    Character34 = 34
    Character35 = 35
    Character36 = 36
    Character37 = 37
    Character38 = 38
End Enum
