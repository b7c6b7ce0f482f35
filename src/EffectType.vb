Option Strict On

''' <summary>
''' Effects are numbered 1 to 21. The value 0 is not a named member.
''' </summary>
Public Enum EffectType
    Effect01 = 1
    Effect02 = 2
    Effect03 = 3
    Effect04 = 4
    Effect05 = 5
    Effect06 = 6
    Effect07 = 7
    Effect08 = 8
    Effect09 = 9
    Effect10 = 10
    Effect11 = 11
    Effect12 = 12
    Effect13 = 13
    Effect14 = 14
    Effect15 = 15
    Effect16 = 16
    Effect17 = 17
    Effect18 = 18
    Effect19 = 19
    Effect20 = 20
    Effect21 = 21
End Enum
