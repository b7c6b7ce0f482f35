' Numbers the kinds of attack effect consecutively from 1 (Normal) to 21 (ColumnAttack), with no
' gaps.
Option Strict On

Public Enum EffectType
    Normal = 1
    Critical = 2
    SureHit = 3
    DoubleHit = 4
    TripleHit = 5
    QuadHit = 6
    AllTargets = 7
    Preemptive = 8
    BurnAttack = 9
    StaggerAttack = 10
    ParalyzeAttack = 11
    DeathAttack = 12
    BlindAttack = 13
    WeakenAttack = 14
    FragileAttack = 15
    SleepAttack = 16
    Drain = 17
    MinimumDamage = 18
    Growth = 19
    RowAttack = 20
    ColumnAttack = 21
End Enum
