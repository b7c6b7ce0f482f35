' Resolves a turn-based fight between an ally party and an enemy party, painting every step onto
' one Graphics object and raising StepProgressed after each frame so the host can show it and
' pause. RunBattle stores the party, stats, background and wait time in fields that the other
' methods read, so it has to run before them. Each round builds a turn order and one BattleState
' per acting unit, resolves states with IsCritical set in a first pass and the rest in a second,
' then applies burns and flee checks. Units are matched across the order list, the action
' collections and the party collections by their Level value, used bare or under the key "ID" &
' Level. A unit is out of play once its Experience is not above 0, and an enemy also once
' IsRecruited is set.
Partial Public Class BattleSystem
    ''' <summary>
    ''' FindFrontRow tries rows 0 through MaxRow inclusive, so five row values are checked before it
    ''' gives up and returns -1.
    ''' </summary>
    Private Const MaxRow As Integer = 4
    ''' <summary>
    ''' Assigned by RunBattle from the caller's party; EnemyAttack fetches targets from it by the
    ''' key "ID" &amp; Level, so each ally has to be stored under that key for the lookup to
    ''' succeed.
    ''' </summary>
    Private allies As Collection
    ''' <summary>
    ''' Only passed through to the Painter drawing calls; nothing here reads its contents.
    ''' </summary>
    Private characterStats As CharacterStats

    ''' <summary>
    ''' Name of the bitmap DrawBackground fetches from Painter.ImageStore; empty from the
    ''' constructor until RunBattle sets it.
    ''' </summary>
    Private backgroundName As String
    ''' <summary>
    ''' Text lines added through AddMessage; each attack and each battle clears it first, so it
    ''' holds only the current action's lines.
    ''' </summary>
    Private messages As Collection

    ''' <summary>
    ''' Value handed to StepProgressed with every frame; RunBattle maps the speed argument 0, 1, 2
    ''' and 3 to 10, 100, 500 and 1000, and any other value to 2000.
    ''' </summary>
    Private waitTime As Integer
    ''' <summary>
    ''' Raised through OnStepProgressed after each drawn frame, carrying waitTime and the same
    ''' Graphics the frame was drawn on.
    ''' </summary>
    Public Event StepProgressed As StepProgressHandler
    Public Event MessageLogged As MessageHandler

    Public Delegate Sub StepProgressHandler(ByVal value As Integer, ByRef g As Graphics)
    Public Delegate Sub MessageHandler(ByVal value As String)

    ''' <summary>
    ''' Passing 1 as the Before argument puts the new text at index 1, so the collection reads
    ''' newest line first.
    ''' </summary>
    Private Sub AddMessage(ByVal text As String)
        messages.Add(text, , 1)
    End Sub
    ''' <summary>
    ''' Stops at the first ally whose Experience is above 0; an empty party returns False, which
    ''' RunBattle reads as a lost battle.
    ''' </summary>
    Private Function HasLivingAlly() As Boolean
        Dim result As Boolean = False
        For Each unit As UnitRecord In allies
            With unit
                If .Experience > 0 Then
                    result = True
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Unlike HasLivingAlly it also passes over enemies with IsRecruited set, so enemies that fled
    ''' do not keep the round loop going; an empty collection returns False.
    ''' </summary>
    Private Function HasActiveEnemy(ByRef enemies As Collection) As Boolean
        Dim result As Boolean = False
        For Each unit As UnitRecord In enemies
            With unit
                If .Experience > 0 AndAlso .IsRecruited = False Then
                    result = True
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' 勝利後の精算: 倒した敵(逃げた敵は除く)をモンスター図鑑の遭遇数に1ずつ記録する。
    ''' </summary>
    Private Sub SettleEnemies(ByVal enemies As Collection)
        ' RunBattle calls this only after the loop ends with an ally still standing, so it runs
        ' once per won battle; enemies that fled keep IsRecruited True and are passed over.
        For Each unit As UnitRecord In enemies
            With unit
                If .Experience <= 0 AndAlso .IsRecruited = False Then
                    Painter.Expedition.MarkStockUsed(.Dexterity)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Builds the turn order sorted by unit(11), highest first: each active enemy is inserted
    ''' before the first entry whose Stage is strictly lower, otherwise appended. Example: with
    ''' Stages [9, 5], a new 7 lands before the 5 giving [9, 7, 5], while a new 5 is appended giving
    ''' [9, 5, 5], so ties keep arrival order. Because RunBattle calls this before AddAllyOrder, an
    ''' enemy precedes an ally with the same unit(11).
    ''' </summary>
    Private Sub AddEnemyOrder(ByRef order As Collection, ByRef enemies As Collection)
        For Each unit As UnitRecord In enemies
            With unit
                ' Every enemy's label is cleared here, defeated and fled ones too, before the
                ' round's first frame.
                .Title = ""
                If .Experience > 0 AndAlso .IsRecruited = False Then
                    If order.Count > 0 Then
                        Dim inserted As Boolean = False
                        For i As Integer = 1 To order.Count
                            Dim current As ProgressInfo = order(i)
                            If current.Stage < unit(11) Then
                                Dim entry As New ProgressInfo
                                entry.Score = .Level
                                ' IsVisible False marks the entry as an enemy; RunBattle branches
                                ' on it to choose FindEnemy over FindAlly, and Score carries the
                                ' Level used as the lookup id.
                                entry.IsVisible = False
                                entry.Stage = unit(11)
                                order.Add(entry, , i)
                                inserted = True
                                Exit For
                            End If
                        Next
                        If inserted = False Then
                            Dim entry As New ProgressInfo
                            entry.Score = .Level
                            entry.IsVisible = False
                            entry.Stage = unit(11)
                            order.Add(entry)
                        End If
                    Else
                        Dim entry As New ProgressInfo
                        entry.IsVisible = False
                        entry.Score = .Level
                        entry.Stage = unit(11)
                        order.Add(entry)
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Same stable descending insertion as AddEnemyOrder, run second so allies follow enemies of
    ''' equal unit(11); entries are marked IsVisible True, and no IsRecruited test is made for
    ''' allies.
    ''' </summary>
    Private Sub AddAllyOrder(ByRef order As Collection)
        For Each unit As UnitRecord In allies
            With unit
                Dim isAlive As Boolean
                Dim inserted As Boolean
                .Title = ""
                isAlive = False
                If .Experience > 0 Then
                    isAlive = True
                End If
                If isAlive = True Then
                    If order.Count > 0 Then
                        inserted = False
                        For i As Integer = 1 To order.Count
                            Dim current As ProgressInfo = order(i)
                            If current.Stage < unit(11) Then
                                Dim entry As New ProgressInfo
                                entry.Score = .Level
                                entry.IsVisible = True
                                entry.Stage = unit(11)
                                order.Add(entry, , i)
                                inserted = True
                                Exit For
                            End If
                        Next
                        If inserted = False Then
                            Dim entry As New ProgressInfo
                            entry.Score = .Level
                            entry.IsVisible = True
                            entry.Stage = unit(11)
                            order.Add(entry)
                        End If
                    Else
                        Dim entry As New ProgressInfo
                        entry.IsVisible = True
                        entry.Score = .Level
                        entry.Stage = unit(11)
                        order.Add(entry)
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Creates one BattleState per active enemy, keyed "ID" &amp; Level, and tries each of the
    ''' three limit slots in turn. A slot holding a nonzero limit id is looked up through FindBonus
    ''' and fires when a 1 to 100 roll is at or below Painter.Finance.GetAbilityBonus for that slot
    ''' index, with no cost to the enemy. A fired slot adds to Round, records the item id and bonus
    ''' in the next packed slot, and may set one flag or field according to its EffectType.
    ''' </summary>
    Private Sub BuildEnemyActions(ByRef actions As Collection, ByRef enemies As Collection)
        For Each unit As UnitRecord In enemies
            With unit
                If .Experience > 0 AndAlso .IsRecruited = False Then
                    Dim action As New BattleState
                    action.ActionCount = .Level
                    ' Damage is the hit count: AllyAttack and EnemyAttack loop from 1 to
                    ' action.Damage. DoubleHit, TripleHit and QuadHit later pass 1, 2 and 3 to
                    ' AddHits.
                    action.Damage = 1
                    ' slot advances only when a skill fires, so fired skills fill SetSlotValue
                    ' positions from 0 without gaps; effectSlot does the same for the ailment ids
                    ' stored through the default indexer, which the attack methods read at indices
                    ' 0 to 2.
                    Dim slot As Integer = 0
                    Dim effectSlot As Integer = 0
                    Dim index As Integer
                    For index = 0 To 2
                        If .GetLimit(index) > 0 Then
                            Dim item As ItemData = Painter.IslandCatalog.FindBonus(.GetLimit(index))
                            Dim effect As EffectType = CType(item.Id, EffectType)
                            If CommonUtils.NextRandom(1, 100) <= Painter.Finance.GetAbilityBonus(index) Then
                                ' Round is a power bonus in percent: MinimumDamage adds nothing,
                                ' Growth adds Durability only, and every other effect adds
                                ' Durability + Price * GetBonus(index). Example: Durability 10,
                                ' Price 5 and bonus 2 add 20, which the attack turns into a power
                                ' rate of 1.20.
                                Select Case effect
                                    Case EffectType.MinimumDamage
                                    Case EffectType.Growth
                                        action.Round += item.Durability
                                    Case Else
                                        action.Round += item.Durability + item.Price * .GetBonus(index)
                                End Select

                                action.SetSlotValue(slot, item.Id)
                                action.SetModifier(slot, .GetBonus(index))
                                slot += 1
                                ' The flag names do not match the effects, so follow their
                                ' readers: Critical sets IsEnemyTurn (20% chance of +1 damage
                                ' multiplier), SureHit sets IsFinished (hit chance forced to 100),
                                ' AllTargets sets IsPlayerTurn (SelectTargets takes every target),
                                ' Preemptive sets IsCritical (acts in RunBattle's first pass) and
                                ' Drain sets IsStunned (AllyAttack heals the attacker by a quarter
                                ' of the damage dealt).
                                Select Case effect
                                    Case EffectType.Normal
                                    Case EffectType.Critical
                                        action.IsEnemyTurn = True
                                    Case EffectType.SureHit
                                        action.IsFinished = True
                                    Case EffectType.DoubleHit
                                        action.AddHits(1)
                                    Case EffectType.TripleHit
                                        action.AddHits(2)
                                    Case EffectType.QuadHit
                                        action.AddHits(3)
                                    Case EffectType.AllTargets
                                        action.IsPlayerTurn = True
                                    Case EffectType.Preemptive
                                        action.IsCritical = True
                                    Case EffectType.BurnAttack, EffectType.StaggerAttack,
                                        EffectType.ParalyzeAttack, EffectType.DeathAttack, EffectType.BlindAttack,
                                        EffectType.WeakenAttack, EffectType.FragileAttack, EffectType.SleepAttack
                                        ' Only three limit slots exist, so effectSlot stays within
                                        ' 0 to 2, the indices the attack loops read.
                                        action(effectSlot) = item.Id
                                        effectSlot += 1
                                    Case EffectType.Drain
                                        action.IsStunned = True
                                    Case EffectType.MinimumDamage
                                        ' Energy acts as a damage floor: once damage is computed,
                                        ' a larger Energy replaces it.
                                        action.Energy = item.Durability + item.Price * .GetBonus(index)
                                    Case EffectType.Growth
                                    Case EffectType.RowAttack, EffectType.ColumnAttack
                                        ' Initiative keeps the effect id itself; SelectTargets
                                        ' casts it back to EffectType to choose row or column
                                        ' targeting.
                                        action.Initiative = item.Id
                                End Select
                            End If
                        End If
                    Next index
                    ' Level has to be unique among enemies because Collection.Add raises an error
                    ' for a key already present; RunBattle later reads the state back with the
                    ' same key.
                    actions.Add(action, "ID" & .Level)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Mirrors BuildEnemyActions, except that each skill costs gold: cost = Rarity + ItemLevel *
    ''' GetBonus(index) is checked before the roll, and gold is spent only when the roll succeeds.
    ''' Example: Rarity 3, ItemLevel 2 and bonus 4 give cost 11, so a unit holding 10 gold skips
    ''' that slot without rolling.
    ''' </summary>
    Private Sub BuildAllyActions(ByRef actions As Collection)

        For Each unit As UnitRecord In allies
            With unit
                If .Experience > 0 Then
                    Dim action As BattleState = New BattleState
                    Dim slot As Integer = 0
                    Dim effectSlot As Integer = 0
                    Dim index As Integer = 0
                    With unit
                        action.ActionCount = .Level
                        action.Damage = 1
                    End With
                    Dim effect As EffectType
                    Dim item As ItemData
                    Dim cost As Integer
                    For index = 0 To 2
                        If unit.GetLimit(index) > 0 Then
                            item = Painter.IslandCatalog.FindBonus(unit.GetLimit(index))
                            effect = CType(item.Id, EffectType)
                            With unit
                                cost = item.Rarity + item.ItemLevel * .GetBonus(index)
                            End With

                            If unit.Gold >= cost Then
                                If CommonUtils.NextRandom(1, 100) <= Painter.Finance.GetAbilityBonus(index) Then
                                    With unit
                                        ' A Rank 3 unit gets a 15% chance to have the cost waived,
                                        ' but only after the gold check has already passed at the
                                        ' full cost.
                                        If .Rank = 3 Then
                                            If CommonUtils.NextRandom(1, 100) <= 15 Then
                                                cost = 0
                                            End If
                                        End If
                                        ' Spending sits inside the success branch, so a failed
                                        ' roll leaves gold untouched.
                                        .SpendGold(cost)
                                        Select Case effect
                                            Case EffectType.MinimumDamage
                                            Case EffectType.Growth
                                                action.Round += item.Durability
                                            Case Else
                                                action.Round += item.Durability + item.Price * .GetBonus(index)
                                        End Select
                                    End With

                                    action.SetSlotValue(slot, item.Id)
                                    action.SetModifier(slot, unit.GetBonus(index))
                                    slot += 1
                                    Select Case effect
                                        Case EffectType.Normal
                                        Case EffectType.Critical
                                            action.IsEnemyTurn = True
                                        Case EffectType.SureHit
                                            action.IsFinished = True
                                        Case EffectType.DoubleHit
                                            action.AddHits(1)
                                        Case EffectType.TripleHit
                                            action.AddHits(2)
                                        Case EffectType.QuadHit
                                            action.AddHits(3)
                                        Case EffectType.AllTargets
                                            action.IsPlayerTurn = True
                                        Case EffectType.Preemptive
                                            action.IsCritical = True
                                        ' Allies record only these five ailment effects; any other
                                        ' ailment id still takes a slot and adds to Round but
                                        ' leaves the ailment indexer untouched.
                                        Case EffectType.BurnAttack, EffectType.StaggerAttack,
                                            EffectType.ParalyzeAttack, EffectType.DeathAttack, EffectType.BlindAttack
                                            action(effectSlot) = item.Id
                                            effectSlot += 1
                                        Case EffectType.Drain
                                            action.IsStunned = True
                                        Case EffectType.MinimumDamage
                                            action.Energy = item.Durability + item.Price * unit.GetBonus(index)
                                        Case EffectType.Growth
                                        Case EffectType.RowAttack, EffectType.ColumnAttack
                                            action.Initiative = item.Id
                                    End Select
                                End If
                            End If
                        End If
                    Next
                    ' Allies are keyed by Level the same way, in a separate collection from the
                    ' enemy states, so an ally and an enemy may share a Level.
                    actions.Add(action, "ID" & unit.Level)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Linear search by Level; when no ally matches, a new UnitRecord built from a constant string
    ''' is returned instead of Nothing, and RunBattle's Experience check on it decides whether
    ''' anything acts.
    ''' </summary>
    Private Function FindAlly(ByVal id As Integer) As UnitRecord
        Dim result As New UnitRecord("王国見聞録Ⅲ")
        Dim unit As UnitRecord
        For Each unit In allies
            With unit
                If .Level = id Then
                    result = unit
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Same lookup as FindAlly over the given enemy collection, with the same kind of fallback
    ''' record when no Level matches.
    ''' </summary>
    Private Function FindEnemy(ByVal id As Integer, ByRef enemies As Collection) As UnitRecord
        Dim result As New UnitRecord("王国見聞録Ⅲ")
        For Each unit As UnitRecord In enemies
            With unit
                If .Level = id Then
                    result = unit
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the lowest Charm row, from 0 up to MaxRow, holding a unit with Experience above 0
    ''' and IsRecruited False, or -1 when none does. Example: living units only on rows 2 and 3 give
    ''' 2. Exit For leaves only the inner scan, so the result check is what ends the Do loop.
    ''' </summary>
    Private Function FindFrontRow(ByRef units As Collection) As Integer
        Dim result As Integer = -1
        Dim row As Integer = 0
        Do
            For Each unit As UnitRecord In units
                With unit
                    If .Experience > 0 AndAlso .IsRecruited = False Then
                        If .Charm = row Then
                            result = row
                            Exit For
                        End If
                    End If
                End With
            Next

            If result >= 0 Then
                Exit Do
            End If
            row += 1
        Loop Until row > MaxRow
        Return result
    End Function
    ''' <summary>
    ''' Picks targets in one of three ways, checked in order: IsPlayerTurn takes every active
    ''' candidate, a nonzero Initiative targets a row or a column, and otherwise one active
    ''' candidate is chosen at random. Each target is returned as a ProgressInfo whose Score is the
    ''' unit's Level, which the attack methods turn into an "ID" key. An empty result makes
    ''' RunBattle skip the attack.
    ''' </summary>
    Private Function SelectTargets(ByRef attacker As UnitRecord, ByRef action As BattleState, ByRef candidates As Collection) As Collection
        Dim result As New Collection
        If action.IsPlayerTurn = True Then
            For Each unit As UnitRecord In candidates
                With unit
                    If .Experience > 0 AndAlso .IsRecruited = False Then
                        Dim target As New ProgressInfo
                        target.Score = .Level
                        result.Add(target)
                    End If
                End With
            Next
        ElseIf action.Initiative > 0 Then
            Select Case CType(action.Initiative, EffectType)
                Case EffectType.RowAttack
                    ' Row attack: every active candidate standing in the front row found by
                    ' FindFrontRow.
                    Dim row As Integer = FindFrontRow(candidates)
                    If row >= 0 Then
                        For Each unit As UnitRecord In candidates
                            If unit.Charm = row Then
                                If unit.Experience > 0 AndAlso unit.IsRecruited = False Then
                                    Dim target As New ProgressInfo
                                    target.Score = unit.Level
                                    result.Add(target)
                                End If
                            End If
                        Next
                    End If
                Case EffectType.ColumnAttack
                    Dim row As Integer = FindFrontRow(candidates)
                    ' Column attack collects the Wisdom of each active front-row unit, chooses one
                    ' at random, then takes every candidate in any row whose span from Wisdom to
                    ' Wisdom + Constitution - 1 covers that value. Example: a pick of 2 includes a
                    ' unit with Wisdom 1 and Constitution 2, spanning 1 to 2.
                    Dim positions(4) As Integer
                    Dim count As Integer = 0
                    If row >= 0 Then
                        For Each unit As UnitRecord In candidates
                            If unit.Charm = row Then
                                If unit.Experience > 0 AndAlso unit.IsRecruited = False Then
                                    positions(count) = unit.Wisdom
                                    count += 1
                                End If
                            End If
                        Next
                    End If
                    If count > 0 Then
                        Dim pick As Integer = positions(CommonUtils.NextRandom(0, count - 1))
                        For Each unit As UnitRecord In candidates
                            ' This pass has no Experience or IsRecruited test; the attack methods
                            ' skip out-of-play units as they resolve each target.
                            If unit.Wisdom = pick OrElse (unit.Wisdom <= pick AndAlso unit.Wisdom + unit.Constitution - 1 >= pick) Then
                                Dim target As New ProgressInfo
                                target.Score = unit.Level
                                result.Add(target)
                            End If
                        Next
                    End If
            End Select
        Else
            Dim count As Integer = 0
            ' Sized to every candidate, active or not; count tracks how many slots were filled,
            ' and a count of 0 returns the empty collection.
            Dim ids(candidates.Count - 1) As Integer
            For Each unit As UnitRecord In candidates
                With unit
                    If .Experience > 0 AndAlso .IsRecruited = False Then
                        ids(count) = .Level
                        count += 1
                    End If
                End With
            Next
            If count > 0 Then
                Dim pick As Integer = CommonUtils.NextRandom(0, count - 1)
                For Each unit As UnitRecord In candidates
                    With unit
                        ' Looks the chosen Level up again to build the single target entry.
                        If .Level = ids(pick) Then
                            Dim target As New ProgressInfo
                            target.Score = .Level
                            result.Add(target)
                            Exit For
                        End If
                    End With
                Next
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs one ally's turn: an optional paralysis skip, an opening frame, skill bookkeeping, then
    ''' one pass per hit over every target with hit, damage and ailment rolls and a frame after each
    ''' pass, and finally the drain heal. Damage lowers the target's Experience, and its label goes
    ''' into Title for the frame.
    ''' </summary>
    Private Sub AllyAttack(ByRef g As Graphics, ByRef attacker As UnitRecord, ByRef action As BattleState, ByRef targets As Collection, ByRef enemies As Collection)

        messages.Clear()
        ClearLabels(enemies)
        Dim drainTotal As Integer = 0
        ' Status flag 2 costs the turn 25% of the time; the frame and StepProgressed still run, so
        ' the skipped turn is shown.
        If attacker.IsFlagSet(2) = True Then
            If CommonUtils.NextRandom(1, 100) <= 25 Then
                AddMessage(Painter.Finance.GetCharacterName(attacker.Level) & "は麻痺で動けない")
                DrawBackground(g)
                Painter.DrawSkillEffects(g, allies, characterStats, 4, 5, Painter.DrawMode.Attack, attacker.Level, GameLabels.TrapKind.None, 0, action)
                Painter.DrawAttackLog(g, enemies, characterStats, 0, Nothing, 0)
                OnStepProgressed(waitTime, g)

                Return
            End If
        End If

        DrawBackground(g)
        Painter.DrawSkillEffects(g, allies, characterStats, 4, 5, Painter.DrawMode.Attack, attacker.Level, GameLabels.TrapKind.None, 0, action)
        Painter.DrawAttackLog(g, enemies, characterStats, 0, Nothing, 0)
        OnStepProgressed(waitTime, g)
        ' Each fired slot resets the attacker's progress for that skill through
        ' Painter.Finance.ResetSkillProgress.
        For index As Integer = 0 To 2
            If action.GetSlotValue(index) > 0 Then
                Painter.Finance.ResetSkillProgress(attacker.Level, action.GetSlotValue(index))
                Dim item As ItemData = Painter.IslandCatalog.FindBonus(action.GetSlotValue(index))
                ' Each use of item Id 15 raises the bonus through SetBonus for the first limit
                ' slot holding that item.
                If item.Id = 15 Then
                    For slot As Integer = 0 To 2
                        If attacker.GetLimit(slot) = item.Id Then
                            attacker.SetBonus(slot, attacker.GetBonus(slot) + 1)
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
        ' Power and rate are recomputed on every hit, but from values this loop does not change,
        ' so each hit starts from the same power.
        For hit As Integer = 1 To action.Damage
            Dim results As String() = New String((targets.Count - 1)) {}
            Dim power As Integer = attacker(7)
            Dim rate As Double = 1.0#
            ' Rate examples: Round 30 gives 1.30, Round -40 gives 0.60, and any Round below -100
            ' gives 0; attacker flag 1 then takes a further 0.3 off. With attacker(7) 50 and Round
            ' 50 the rate is 1.5 and power becomes 75.
            If action.Round > 0 Then
                rate = rate + CDbl(action.Round / 100)
            ElseIf action.Round < 0 Then
                If action.Round < -100 Then
                    rate = 0.0#
                Else
                    rate = rate - (CDbl(System.Math.Abs(action.Round)) / 100)
                End If
            End If
            If attacker.IsFlagSet(1) = True Then
                rate = rate - 0.3#
            End If
            power = Fix(power * rate)
            ' A negative rate, reachable once flag 1 pulls it below zero, is lifted to a power of
            ' 1 here.
            If power < 0 Then
                power = 1
            End If
            ' The weapon kind comes from the attacker's Stat17 through FindDialog and chooses both
            ' the sound and, later, the base distance.
            Dim character As CharacterRecord = Painter.IslandCatalog.FindDialog(attacker.Level)
            Dim weapon As GameLabels.EquipmentKind = CType(character.Stat17, GameLabels.EquipmentKind)
            Select Case weapon
                Case GameLabels.EquipmentKind.Sword, GameLabels.EquipmentKind.Greatsword
                    Painter.Config.PlaySound("剣攻撃")
                Case GameLabels.EquipmentKind.Spear, GameLabels.EquipmentKind.LongSpear
                    Painter.Config.PlaySound("槍攻撃")
                Case GameLabels.EquipmentKind.Crossbow, GameLabels.EquipmentKind.Bow
                    Painter.Config.PlaySound("弓攻撃")
            End Select
            For targetIndex As Integer = 1 To targets.Count
                Dim info As ProgressInfo = targets(targetIndex)
                ' Targets are fetched by "ID" & Level, so the enemy collection has to be keyed
                ' that way.
                Dim target As UnitRecord = enemies("ID" & info.Score)
                With target
                    .Title = ""
                    If .Experience > 0 AndAlso .IsRecruited = False Then
                        Dim armor As ItemRecord = Painter.IslandCatalog.FindHint(.Dexterity)
                        Dim allyRow As Integer = FindFrontRow(allies)
                        Dim enemyRow As Integer = FindFrontRow(enemies)
                        ' Distance adds each side's offset from its own front row. Example:
                        ' attacker Charm 2 with ally front row 0 and target Charm 1 with enemy
                        ' front row 1 give 2 + 0 = 2.
                        Dim distance As Integer = attacker.Charm - allyRow + .Charm - enemyRow
                        Dim hitChance As Integer = attacker.Hunger
                        Dim ratio As Double
                        ' The ratio compares attacker(11) with half of target(10): below 1 it
                        ' scales the hit chance down, from 1 to 2 it leaves it, above 2 it adds
                        ' Fix((ratio - 1) * 2), capped at 100. Example: 60 against 20 gives ratio
                        ' 6 and adds 10; 30 against 40 gives 1.5 and changes nothing.
                        ratio = attacker(11) / (target(10) / 2.0#)
                        If ratio < 1.0# Then
                            hitChance = Fix(hitChance * ratio)
                        ElseIf ratio > 2.0# Then
                            hitChance = hitChance + Fix((ratio - 1.0#) * 2.0#)
                            If hitChance > 100 Then
                                hitChance = 100
                            End If
                        End If
                        ' The halved value is stored back into an Integer, so it is rounded half
                        ' to even rather than truncated: 75 becomes 38.
                        If attacker.IsFlagSet(4) Then
                            hitChance = hitChance / 2.0#
                        End If
                        If action.IsFinished Then
                            hitChance = 100
                        End If
                        ' Target flag 7 forces a hit here, adds 1 to the multiplier and is cleared
                        ' once the hit lands; the floor of 5 below keeps any attack at least a 5%
                        ' chance.
                        If .IsFlagSet(7) Then
                            hitChance = 100
                        End If
                        If hitChance < 5 Then
                            hitChance = 5
                        End If
                        If CommonUtils.NextRandom(1, 100) <= hitChance Then
                            ' The base multiplier is 1.00 to 1.20. The Else branch runs whenever
                            ' the Critical test fails, including a failed 20% roll, so flag 7 can
                            ' still add its 1, but the two bonuses never stack.
                            Dim multiplier As Double = 1.0# + (CommonUtils.NextRandom(0, 20) / 100)
                            If action.IsEnemyTurn AndAlso CommonUtils.NextRandom(1, 100) <= 20 Then
                                multiplier += 1
                            Else
                                If .IsFlagSet(7) Then
                                    multiplier += 1
                                End If
                            End If

                            ' Weapons not listed keep a base distance of 1; each step of distance
                            ' beyond the base takes 0.1 off the multiplier. Example: a Spear (base
                            ' 3) at distance 5 loses 0.2.
                            Dim baseDistance As Integer = 1
                            Select Case weapon
                                Case GameLabels.EquipmentKind.Sword
                                    baseDistance = 0
                                Case GameLabels.EquipmentKind.Greatsword
                                    baseDistance = 1
                                Case GameLabels.EquipmentKind.Spear
                                    baseDistance = 3
                                Case GameLabels.EquipmentKind.LongSpear
                                    baseDistance = 5
                                Case GameLabels.EquipmentKind.Bow
                                    baseDistance = 7
                                Case GameLabels.EquipmentKind.Crossbow
                                    baseDistance = 8
                            End Select
                            If distance > baseDistance Then
                                Dim excess As Integer = distance - baseDistance
                                multiplier = multiplier - (CDbl(excess) / 10.0#)
                            End If
                            If .IsFlagSet(7) = True Then
                                .SetFlag(7, False)
                            End If
                            ' Backslash binds tighter than minus, so half of target(8) in whole
                            ' numbers is subtracted. Example: power 45, multiplier 1.1 and
                            ' target(8) 21 give Fix(49.5 - 10) = 39. An armor with IsEnabled3 set
                            ' turns every hit into 1 before the Energy floor applies, and also
                            ' blocks ailments below.
                            Dim damage As Integer = Fix(power * multiplier - (target(8) \ 2))
                            If damage <= 0 OrElse armor.IsEnabled3 = True Then
                                damage = 1
                            End If
                            If action.Energy > damage Then
                                damage = action.Energy
                            End If
                            results(targetIndex - 1) = CStr(damage)
                            .Title = damage.ToString
                            .SubtractExperience(damage)
                            ' Drain adds damage \ 4 per hit and per target, summed across the
                            ' whole action and healed once after the hit loop; damage of 3 or less
                            ' adds nothing.
                            If action.IsStunned = True Then
                                If damage >= 4 Then
                                    drainTotal = drainTotal + (damage \ 4)
                                End If
                            End If

                            For effectIndex As Integer = 0 To 2
                                If action(effectIndex) > 0 Then
                                    If armor.IsEnabled3 = False Then
                                        Dim chance As Integer = 0
                                        ' Burned with a chance of 0 is the default, so an id not
                                        ' handled below applies nothing. Each stored effect rolls
                                        ' on its own per hit, and a Fainted result zeroes
                                        ' Experience instead of setting a flag.
                                        Dim ailment As GameLabels.StatusAilment = GameLabels.StatusAilment.Burned
                                        Select Case CType(action(effectIndex), EffectType)
                                            Case EffectType.BurnAttack
                                                chance = 14
                                                ailment = GameLabels.StatusAilment.Burned
                                            Case EffectType.BlindAttack
                                                chance = 16
                                                ailment = GameLabels.StatusAilment.Blinded
                                            Case EffectType.DeathAttack
                                                chance = 4
                                                ailment = GameLabels.StatusAilment.Fainted
                                            Case EffectType.StaggerAttack
                                                chance = 8
                                                ailment = GameLabels.StatusAilment.Frozen
                                            Case EffectType.ParalyzeAttack
                                                chance = 12
                                                ailment = GameLabels.StatusAilment.Paralyzed
                                        End Select
                                        If CommonUtils.NextRandom(1, 100) <= chance Then
                                            If ailment = GameLabels.StatusAilment.Fainted Then
                                                .Experience = 0
                                            Else
                                                .SetFlag(ailment, True)
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        Else
                            results(targetIndex - 1) = "ミス"
                            .Title = "ミス"
                        End If
                    End If
                End With
            Next
            DrawBackground(g)
            Painter.DrawSkillEffects(g, allies, characterStats, 4, 5, Painter.DrawMode.Attack, attacker.Level, GameLabels.TrapKind.None, 0, action)

            Painter.DrawAttackLog(g, enemies, characterStats, 0, Nothing, 0)
            OnStepProgressed(waitTime, g)
            ' The all-enemies-down test runs only after the second and later hits, so a multi-hit
            ' action plays at least two frames even if the first hit ends the fight; downed
            ' targets are skipped by the Experience test.
            If hit > 1 Then
                If HasActiveEnemy(enemies) = False Then
                    Exit For
                End If
            End If
        Next hit
        ' The heal is capped at attacker(0). Example: with unit(0) 100, Experience 95 and
        ' drainTotal 12, Experience ends at 100.
        If drainTotal > 0 Then
            attacker.AddExperience(drainTotal)
            If attacker.Experience > attacker(0) Then
                attacker.Experience = attacker(0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Enemy counterpart of AllyAttack: paralysis skips 15% of the time without drawing a frame,
    ''' each hit draws a frame before and after resolving targets, range comes from the attacker's
    ''' item record, targets may carry flag 5 that weakens their defense and perks that protect
    ''' them, three more ailments exist, and there is no drain. IsLocked set by a perk is cleared
    ''' after each hit's closing frame.
    ''' </summary>
    Private Sub EnemyAttack(ByRef g As Graphics, ByRef attacker As UnitRecord, ByRef action As BattleState, ByRef targets As Collection, ByVal enemies As Collection)
        messages.Clear()
        ClearLabels(enemies)
        If attacker.IsFlagSet(2) = True Then
            If CommonUtils.NextRandom(1, 100) <= 15 Then
                AddMessage(Painter.Expedition.GetMonsterName(attacker.Dexterity) & "は麻痺で動けない")
                Return
            End If
        End If
        For hit As Integer = 1 To action.Damage
            Dim results As String() = New String((targets.Count - 1)) {}
            Dim power As Integer = attacker(7)
            Dim rate As Double = 1.0#
            If action.Round > 0 Then
                rate = rate + CDbl(action.Round / 100)
            ElseIf action.Round < 0 Then
                If action.Round < -100 Then
                    rate = 0.0#
                Else
                    rate = rate - (CDbl(System.Math.Abs(action.Round)) / 100)
                End If
            End If
            If attacker.IsFlagSet(1) = True Then
                rate = rate - 0.3#
            End If
            power = Fix(power * rate)
            If power < 0 Then
                power = 1
            End If
            DrawBackground(g)
            Painter.DrawSkillEffects(g, allies, characterStats, 4, 5, Painter.DrawMode.Attack, 0, GameLabels.TrapKind.None, 0, action)
            Painter.DrawAttackLog(g, enemies, characterStats, attacker.Level, action, 0)
            OnStepProgressed(waitTime, g)
            Painter.Config.PlaySound("モンスター攻撃")
            For targetIndex As Integer = 1 To targets.Count
                Dim info As ProgressInfo = targets(targetIndex)
                Dim target As UnitRecord = allies("ID" & info.Score)
                With target
                    If .Experience > 0 Then
                        Dim allyRow As Integer = FindFrontRow(allies)
                        Dim enemyRow As Integer = FindFrontRow(enemies)
                        ' Same distance rule as AllyAttack with the sides swapped: the target's
                        ' offset from the ally front row plus the attacker's offset from the enemy
                        ' front row.
                        Dim distance As Integer = target.Charm - allyRow + attacker.Charm - enemyRow

                        Dim character As CharacterRecord = Painter.IslandCatalog.FindDialog(.Level)
                        Dim weapon As GameLabels.EquipmentKind = CType(character.Stat17, GameLabels.EquipmentKind)
                        Dim armor As ItemRecord = Painter.IslandCatalog.FindHint(attacker.Dexterity)
                        ' Range comes from the attacker's FindHint(Dexterity) record, while the
                        ' perk comes from the target's character record through FindDialog.
                        Dim range As GameLabels.Distance = CType(armor.Value16, GameLabels.Distance)
                        Dim perk As GameLabels.Perk = CType(character.Stat19, GameLabels.Perk)
                        Dim hitChance As Integer = attacker.Hunger
                        Dim ratio As Double
                        ratio = attacker(11) / (target(10) / 2.0#)
                        If ratio < 1.0# Then
                            ' This product is stored into an Integer with half-to-even rounding,
                            ' where AllyAttack uses Fix: a hit chance of 51 at ratio 0.5 gives 26
                            ' here but 25 there.
                            hitChance = hitChance * ratio
                        ElseIf ratio > 2.0# Then
                            hitChance = hitChance + Fix((ratio - 1.0#) * 2.0#)
                            If hitChance > 100 Then
                                hitChance = 100
                            End If
                        End If
                        If attacker.IsFlagSet(4) Then
                            hitChance = hitChance / 2.0#
                        End If

                        If action.IsFinished Then
                            hitChance = 100
                        End If
                        ' Target flag 7 or flag 3 forces a hit; only flag 7 adds to the multiplier
                        ' and is cleared.
                        If .IsFlagSet(7) OrElse .IsFlagSet(3) Then
                            hitChance = 100
                        End If
                        If hitChance < 5 Then
                            hitChance = 5
                        End If
                        If CommonUtils.NextRandom(1, 100) <= hitChance Then
                            Dim multiplier As Double = 1.0# + (CommonUtils.NextRandom(0, 20) / 100)
                            If action.IsEnemyTurn AndAlso CommonUtils.NextRandom(1, 100) <= 20 Then
                                multiplier += 1
                            Else
                                If .IsFlagSet(7) Then
                                    multiplier += 1
                                End If
                            End If
                            ' Range kinds other than the three listed keep a base distance of 1.
                            Dim baseDistance As Integer = 1
                            Select Case range
                                Case GameLabels.Distance.NearRange
                                    baseDistance = 1
                                Case GameLabels.Distance.MidRange
                                    baseDistance = 4
                                Case GameLabels.Distance.FarRange
                                    baseDistance = 7
                            End Select
                            If distance > baseDistance Then
                                Dim excess As Integer = distance - baseDistance
                                multiplier = multiplier - (CDbl(excess) / 10.0#)
                            End If
                            If .IsFlagSet(7) = True Then
                                .SetFlag(7, False)
                            End If
                            ' Flag 5 cuts the defense factor to 0.7. Example: target(8) 30 then
                            ' subtracts CLng(21) \ 2 = 10 instead of 15.
                            Dim defense As Double = 1.0#
                            If .IsFlagSet(5) Then
                                defense = defense - 0.3#
                            End If
                            Dim damage As Integer = Fix(power * multiplier - CLng(target(8) * defense) \ 2)
                            If damage <= 0 Then
                                damage = 1
                            End If
                            If action.Energy > damage Then
                                damage = action.Energy
                            End If
                            ' Perks act after the Energy floor: AbsoluteDefense has a 10% chance
                            ' to zero the damage, GreatDefense a 20% chance to halve it with
                            ' half-to-even rounding (25 becomes 12). Either one sets IsLocked,
                            ' which stays for this hit's closing frame.
                            Select Case perk
                                Case GameLabels.Perk.AbsoluteDefense
                                    If CommonUtils.NextRandom(1, 100) <= 10 Then
                                        damage = 0
                                        .IsLocked = True
                                    End If
                                Case GameLabels.Perk.GreatDefense
                                    If CommonUtils.NextRandom(1, 100) <= 20 Then
                                        damage = damage / 2.0#
                                        .IsLocked = True
                                    End If
                            End Select
                            results(targetIndex - 1) = CStr(damage)
                            .Title = CStr(damage)
                            .SubtractExperience(damage)
                            ' ArchangelBreath revives a target left at exactly 0 to full unit(0),
                            ' only while Speed is 0, and calls AddSpeed(1) on use. AngelGuard
                            ' fires at or below a fifth of unit(0) while Speed is under 5, with
                            ' chance (5 - Speed) * 20, which is 100% at Speed 0 and 40% at Speed
                            ' 3, and heals half of unit(0).
                            Select Case perk
                                Case GameLabels.Perk.ArchangelBreath
                                    If .Experience = 0 AndAlso .Speed = 0 Then
                                        .AddSpeed(1)
                                        .Experience = target(0)
                                        .IsLocked = True
                                    End If
                                Case GameLabels.Perk.AngelGuard
                                    If .Experience <= target(0) \ 5 AndAlso .Speed < 5 Then
                                        If CommonUtils.NextRandom(1, 100) <= (5 - .Speed) * 20 Then
                                            .AddSpeed(1)
                                            .Experience += target(0) \ 2
                                            .IsLocked = True
                                        End If
                                    End If
                            End Select

                            For effectIndex As Integer = 0 To 2
                                If action(effectIndex) > 0 Then
                                    Dim chance As Integer = 0
                                    Dim ailment As GameLabels.StatusAilment = GameLabels.StatusAilment.Burned
                                    Select Case CType(action(effectIndex), EffectType)
                                        Case EffectType.BurnAttack
                                            chance = 14
                                            ailment = GameLabels.StatusAilment.Burned
                                        Case EffectType.BlindAttack
                                            chance = 16
                                            ailment = GameLabels.StatusAilment.Blinded
                                        Case EffectType.DeathAttack
                                            chance = 4
                                            ailment = GameLabels.StatusAilment.Fainted
                                        Case EffectType.StaggerAttack
                                            chance = 8
                                            ailment = GameLabels.StatusAilment.Frozen
                                        Case EffectType.ParalyzeAttack
                                            chance = 12
                                            ailment = GameLabels.StatusAilment.Paralyzed
                                        Case EffectType.SleepAttack
                                            chance = 20
                                            ailment = GameLabels.StatusAilment.Cursed
                                        Case EffectType.FragileAttack
                                            chance = 18
                                            ailment = GameLabels.StatusAilment.Bleeding
                                        Case EffectType.WeakenAttack
                                            chance = 10
                                            ailment = GameLabels.StatusAilment.Poisoned
                                    End Select
                                    ' SpiritBlessing zeroes the chance for Poisoned, Paralyzed and
                                    ' Cursed, leaving the other ailments to roll normally.
                                    If perk = GameLabels.Perk.SpiritBlessing Then
                                        Select Case ailment
                                            Case GameLabels.StatusAilment.Poisoned, GameLabels.StatusAilment.Paralyzed,
                                                GameLabels.StatusAilment.Cursed
                                                chance = 0
                                        End Select
                                    End If
                                    If CommonUtils.NextRandom(1, 100) <= chance Then
                                        If ailment = GameLabels.StatusAilment.Fainted Then
                                            .Experience = 0
                                        Else
                                            .SetFlag(ailment, True)
                                        End If

                                    End If

                                End If
                            Next
                        Else
                            results(targetIndex - 1) = "ミス"
                            .Title = "ミス"
                        End If

                    End If
                End With
            Next
            ' The closing frame passes Nothing as the skill state to DrawSkillEffects, unlike the
            ' opening frame.
            DrawBackground(g)
            Painter.DrawSkillEffects(g, allies, characterStats, 4, 5, Painter.DrawMode.Attack, 0, GameLabels.TrapKind.None, 0, Nothing)
            Painter.DrawAttackLog(g, enemies, characterStats, attacker.Level, action, 0)
            OnStepProgressed(waitTime, g)
            ' The IsLocked marks from the perks are cleared only after the closing frame has shown
            ' them.
            For targetIndex As Integer = 1 To targets.Count
                Dim info As ProgressInfo = targets(targetIndex)
                Dim target As UnitRecord = allies("ID" & info.Score)
                With target
                    If .IsLocked = True Then
                        .IsLocked = False
                    End If
                End With
            Next
            ' Same rule as AllyAttack: the loop can stop early only after its second hit.
            If HasLivingAlly() = False Then
                If hit > 1 Then
                    Exit For
                End If
            End If
        Next hit

    End Sub
    Private Sub ResetAllies()
        For Each unit As UnitRecord In allies
            With unit
            End With
        Next
    End Sub
    Private Sub ResetEnemies(ByRef enemies As Collection)
        For Each unit As UnitRecord In enemies
            With unit
            End With
        Next
    End Sub
    Private Sub DrawField(ByRef g As Graphics)
    End Sub
    ''' <summary>
    ''' Burn damage for every active unit with flag 0: allies lose unit(0) \ r with r from 10 to 20,
    ''' enemies unit(0) \ r with r from 8 to 14. Example: unit(0) 120 and r 12 lose 10. A frame is
    ''' drawn only when someone burned.
    ''' </summary>
    Private Sub ApplyBurns(ByRef g As Graphics, ByRef enemies As Collection)

        Dim anyBurned As Boolean = False
        ClearLabels(enemies)
        For Each unit As UnitRecord In allies
            With unit
                If .Experience > 0 AndAlso .IsFlagSet(0) Then
                    Dim burn As Integer = unit(0) \ CommonUtils.NextRandom(10, 20)
                    .SubtractExperience(burn)
                    .Title = "やけど " & burn
                    anyBurned = True
                End If
            End With
        Next
        For Each unit As UnitRecord In enemies

            With unit
                If .Experience > 0 AndAlso .IsRecruited = False Then
                    If .IsFlagSet(0) = True Then
                        Dim burn As Integer = unit(0) \ CommonUtils.NextRandom(8, 14)
                        .SubtractExperience(burn)
                        .Title = "やけど " & burn
                        anyBurned = True
                    End If
                End If
            End With
        Next
        If anyBurned = True Then
            DrawBackground(g)
            Painter.DrawSkillEffects(g, allies, characterStats, 4, 5, Painter.DrawMode.Attack, 0, GameLabels.TrapKind.None, 0, Nothing)
            Painter.DrawAttackLog(g, enemies, characterStats, 0, Nothing, 0)
            OnStepProgressed(waitTime, g)
        End If
    End Sub
    ''' <summary>
    ''' Each active enemy may flee, with a chance that falls as .Turns grows and gains a small bonus
    ''' at low HP; a Turns value outside 0 to 4 gives 0 and the enemy stays. Examples: Turns 1 at an
    ''' hpPercent of 10 gives 12 + (30 - 10) \ 5 = 16; Turns 2 at 20 gives 8 + 1 = 9; Turns 4 at 20
    ''' gives 0.
    ''' </summary>
    Private Sub CheckFlee(ByRef g As Graphics, ByVal enemies As Collection)

        ClearLabels(enemies)

        For Each unit As UnitRecord In enemies

            With unit
                If .Experience > 0 AndAlso .IsRecruited = False Then
                    Dim fleeing As Boolean = False
                    Dim chance As Integer = 0
                    ' Fix truncates the percentage. Example: 37 of 120 is 30.8, which becomes 30.
                    Dim hpPercent As Integer = Fix((.Experience / unit(0)) * 100)
                    Select Case .Turns
                        Case 0
                            chance = 16
                        Case 1
                            chance = 12
                            If hpPercent <= 30 Then
                                chance = chance + ((30 - hpPercent) \ 5)
                            End If

                        Case 2
                            chance = 8
                            If hpPercent <= 24 Then
                                chance = chance + ((25 - hpPercent) \ 5)
                            End If
                        Case 3
                            chance = 4
                            If hpPercent <= 20 Then
                                chance = chance + ((20 - hpPercent) \ 5)
                            End If
                        Case 4
                            If hpPercent <= 15 Then
                                chance = 4
                            End If
                    End Select
                    If chance > 0 Then
                        If CommonUtils.NextRandom(1, 100) <= chance Then
                            fleeing = True
                        End If
                    End If
                    If fleeing Then
                        ' A fled enemy keeps its Experience, but IsRecruited True removes it from
                        ' targeting, the turn order and the win test, and SettleEnemies passes it
                        ' over. A frame passing the fleeing unit's Level is drawn for each one
                        ' that flees.
                        .IsRecruited = True
                        .Title = "逃走"
                        DrawBackground(g)
                        Painter.DrawSkillEffects(g, allies, characterStats, 4, 0, Painter.DrawMode.Attack, 0, GameLabels.TrapKind.None, 0, Nothing)
                        Painter.DrawAttackLog(g, enemies, characterStats, 0, Nothing, .Level)
                        OnStepProgressed(waitTime, g)
                        ClearLabels(enemies)
                    End If
                End If
            End With
        Next
    End Sub


    ''' <summary>
    ''' Copies the 1120 by 630 region at the bitmap's top left onto the Graphics origin, covering
    ''' the previous frame.
    ''' </summary>
    Private Sub DrawBackground(ByRef g As Graphics)

        g.DrawImage(Painter.ImageStore.GetBitmap(backgroundName), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' RaiseEvent runs handlers synchronously, so any delay a handler applies using value paces the
    ''' battle before the next step.
    ''' </summary>
    Private Sub OnStepProgressed(ByVal value As Integer, ByRef g As Graphics)

        RaiseEvent StepProgressed(value, g)
    End Sub
    ''' <summary>
    ''' Also clears IsLocked on allies, so perk marks from one action do not carry into the next
    ''' action's frames.
    ''' </summary>
    Private Sub ClearLabels(ByRef enemies As Collection)
        Dim unit As UnitRecord
        For Each unit In allies
            With unit
                .Title = ""
                .IsLocked = False
            End With
        Next
        For Each unit In enemies
            With unit
                .Title = ""
            End With
        Next


    End Sub
    ''' <summary>
    ''' Runs rounds until one side is out and returns True when no ally is left standing, False when
    ''' the allies won. On a win, defeated enemies are settled and every ally's Morale is reset,
    ''' with allies at exactly 0 Experience raised to 1.
    ''' </summary>
    Public Function RunBattle(ByRef g As Graphics, ByVal speed As Integer, ByVal stats As CharacterStats, ByRef party As Collection, ByVal enemyParty As Collection, ByVal background As String) As Boolean
        Dim result As Boolean = False

        messages.Clear()
        Painter.Config.PlaySound("戦闘")
        ' Enemy units are changed through this reference during the fight, and fled ones stay in
        ' the collection with IsRecruited set.
        Dim enemies As Collection = enemyParty
        Dim allyActions As New Collection
        Dim enemyActions As New Collection
        Dim order As New Collection
        allies = party
        characterStats = stats
        backgroundName = background
        Select Case speed
            Case 0
                waitTime = 10
            Case 1
                waitTime = 100
            Case 2
                waitTime = 500
            Case 3
                waitTime = 1000
            Case Else
                waitTime = 2000
        End Select
        ' Each round rebuilds the order and actions from scratch, so units downed or fled last
        ' round drop out and skill rolls are made anew.
        Do
            allyActions.Clear()
            enemyActions.Clear()
            order.Clear()
            DrawBackground(g)
            Painter.DrawSkillEffects(g, allies, characterStats, 4, 5, Painter.DrawMode.Attack, 0, GameLabels.TrapKind.None, 0, Nothing)
            Painter.DrawAttackLog(g, enemies, characterStats, 0, Nothing, 0)
            OnStepProgressed(waitTime, g)
            AddEnemyOrder(order, enemies)
            AddAllyOrder(order)
            BuildAllyActions(allyActions)
            BuildEnemyActions(enemyActions, enemies)
            ' The first pass runs only states with IsCritical, which Preemptive sets; units downed
            ' earlier in the pass are skipped by their Experience test.
            For Each entry As ProgressInfo In order
                If entry.IsVisible = True Then
                    Dim ally As UnitRecord = FindAlly(entry.Score)
                    If ally.Experience > 0 Then
                        ' The key exists because BuildAllyActions and AddAllyOrder use the same
                        ' Experience test, and nothing revives a unit between them.
                        Dim action As BattleState = allyActions("ID" & ally.Level)
                        If action.IsCritical = True Then
                            Dim targets As Collection = SelectTargets(ally, action, enemies)
                            If targets.Count > 0 Then
                                AllyAttack(g, ally, action, targets, enemies)
                            End If
                        End If
                    End If
                Else
                    Dim enemy As UnitRecord = FindEnemy(entry.Score, enemies)
                    If enemy.Experience > 0 AndAlso enemy.IsRecruited = False Then
                        ' Enemy keys follow the same test as AddEnemyOrder and BuildEnemyActions,
                        ' including IsRecruited.
                        Dim action As BattleState = enemyActions("ID" & enemy.Level)
                        If action.IsCritical = True Then
                            Dim targets As Collection = SelectTargets(enemy, action, allies)
                            If targets.Count > 0 Then
                                EnemyAttack(g, enemy, action, targets, enemies)
                            End If
                        End If
                    End If
                End If
            Next
            ' The second pass runs every remaining state, so a Preemptive unit acts once per
            ' round, in the first pass.
            For Each entry As ProgressInfo In order
                If entry.IsVisible = True Then
                    Dim ally As UnitRecord = FindAlly(entry.Score)
                    If ally.Experience > 0 Then
                        Dim action As BattleState = allyActions("ID" & ally.Level)
                        If action.IsCritical = False Then
                            Dim targets As Collection = SelectTargets(ally, action, enemies)
                            If targets.Count > 0 Then
                                AllyAttack(g, ally, action, targets, enemies)
                            End If
                        End If
                    End If
                Else
                    Dim enemy As UnitRecord = FindEnemy(entry.Score, enemies)
                    If enemy.Experience > 0 AndAlso enemy.IsRecruited = False Then
                        Dim action As BattleState = enemyActions("ID" & enemy.Level)
                        If action.IsCritical = False Then
                            Dim targets As Collection = SelectTargets(enemy, action, allies)
                            If targets.Count > 0 Then
                                EnemyAttack(g, enemy, action, targets, enemies)
                            End If
                        End If
                    End If
                End If
            Next
            ' Burns and flee checks happen only while both sides remain, and flee is skipped if
            ' burns finish off the allies.
            If HasLivingAlly() = True Then
                If HasActiveEnemy(enemies) = True Then
                    ApplyBurns(g, enemies)
                    If HasLivingAlly() = True Then
                        CheckFlee(g, enemies)
                    End If
                End If
            End If
        Loop While HasActiveEnemy(enemies) = True AndAlso HasLivingAlly() = True
        ' Victory cleanup; a loss leaves the party as the fight left it.
        If HasLivingAlly() = True Then
            SettleEnemies(enemies)
            For Each unit As UnitRecord In allies
                With unit
                    .Morale = 0
                    If .Experience = 0 Then
                        .Experience = 1
                    End If
                End With
            Next
        End If
        result = Not (HasLivingAlly())
        Return result
    End Function
    ''' <summary>
    ''' Sets defaults only; allies and characterStats stay unset until RunBattle assigns them.
    ''' </summary>
    Public Sub New()
        backgroundName = ""
        messages = New Collection
        waitTime = 10
    End Sub
End Class
