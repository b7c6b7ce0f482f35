''' <summary>
''' Holds one game's mutable state in seven keyed Collections (party members, items, crafted
''' recipes, learned skills, ailments, routes and proxy tasks) and carries every rule that reads or
''' changes it. Serialize and Deserialize turn the seven collections into a '/'-separated string of
''' ':'-separated records and back in a fixed order. Turn methods tick ailment counters, recover
''' members and finish proxy tasks. Other methods mix these records with catalog and company data
''' reached through Painter to compute costs, roll gains and build Row lists for menus.
''' InitializeWorld or Deserialize has to fill the collections before any lookup, because
''' FindCharacter falls back to a fresh PlayerSave that is not stored.
''' </summary>
Public Class GameWorld
    ''' <summary>
    ''' Party members, keyed "ID" &amp; Health; Health is the member id that FindCharacter,
    ''' HasStatusEffect and the other member methods look up.
    ''' </summary>
    Private memberList As New Collection
    ''' <summary>
    ''' Item stock entries, keyed "ID" &amp; Hp (the item id); Energy is usable stock, Morale is
    ''' broken stock, Fatigue is research progress and IsAlive marks a discovered recipe.
    ''' </summary>
    Private itemList As New Collection
    ''' <summary>
    ''' Crafted-recipe entries, keyed "ID" &amp; Strength (the recipe id); Agility is crafted stock
    ''' and IsShielded marks a recipe that may be crafted.
    ''' </summary>
    Private recipeList As New Collection
    ''' <summary>
    ''' Learned skills: Wood is the record number used as the key, Stone the member id, Iron the
    ''' skill id, Food the skill level and Water a discount on the next upgrade.
    ''' </summary>
    Private skillList As New Collection
    ''' <summary>
    ''' Ailment entries: Wisdom is the member id, Dexterity the ailment kind and Charisma the turns
    ''' left, where 0 means inactive. Entries are reused rather than removed.
    ''' </summary>
    Private ailmentList As New Collection
    ''' <summary>
    ''' Route entries keyed "ID" &amp; Primary; InitializeWorld creates ids 3 to 12 disabled.
    ''' </summary>
    Private routeList As New Collection
    ''' <summary>
    ''' Pending proxy tasks keyed "ID" &amp; MemberId, so each member can hold at most one task at a
    ''' time.
    ''' </summary>
    Private proxyList As New Collection

    ''' <summary>
    ''' 追加効果スロットごとの発動率(%)
    ''' </summary>
    Private slotRates As Integer() = {70, 50, 30}

    ''' <summary>
    ''' 各種データを全て削除する
    ''' </summary>
    Private Sub ClearAll()
        ' Called by Deserialize and InitializeWorld before they rebuild, so records from the
        ' previous state never mix with the new ones.
        memberList.Clear()
        itemList.Clear()
        recipeList.Clear()
        skillList.Clear()
        ailmentList.Clear()
        routeList.Clear()
        proxyList.Clear()
    End Sub

    ''' <summary>
    ''' セーブ用文字列制作
    ''' </summary>
    Public Function Serialize() As String
        ' The output has seven sections in a fixed order: members, items, recipes, skills,
        ' ailments, routes, proxy tasks. Deserialize reads them back by position, so the order
        ' here and there must match.
        Dim ret As String
        ' Dim str(6) gives indices 0 to 6, which is one string per collection.
        Dim str(6) As String

        '配列作成
        For Each lta As PlayerSave In memberList
            With lta
                ' Each record's own Serialize text is followed by ':'. Record text therefore must
                ' not contain ':' or '/', or Deserialize will split it wrongly.
                str(0) &= .Serialize & ":"
            End With
        Next
        ' Removes the trailing ':' left by the loop; the same step follows each of the seven
        ' loops.
        str(0) = CommonUtils.TrimLastChar(str(0))
        For Each ltb As VitalStats In itemList
            With ltb
                str(1) &= .Serialize & ":"
            End With
        Next
        str(1) = CommonUtils.TrimLastChar(str(1))
        For Each ltc As StatusFlags In recipeList
            With ltc
                str(2) &= .Serialize & ":"
            End With
        Next
        str(2) = CommonUtils.TrimLastChar(str(2))
        For Each ltd As ResourceTotals In skillList
            With ltd
                str(3) &= .Serialize & ":"
            End With
        Next
        str(3) = CommonUtils.TrimLastChar(str(3))
        For Each lte As AttributeScores In ailmentList
            With lte
                str(4) &= .Serialize & ":"
            End With
        Next
        str(4) = CommonUtils.TrimLastChar(str(4))
        For Each ltf As Route In routeList
            With ltf
                str(5) &= .Serialize & ":"
            End With
        Next
        str(5) = CommonUtils.TrimLastChar(str(5))
        For Each ltg As ProxyTask In proxyList
            With ltg
                str(6) &= .Serialize & ":"
            End With
        Next
        str(6) = CommonUtils.TrimLastChar(str(6))

        ' Example: two members, one item and one of each other record give
        ' "m1:m2/i1/r1/s1/a1/t1/p1".
        ret = Join(str, "/")

        Return ret
    End Function

    ''' <summary>
    ''' ロード用ＤＢをセット
    ''' </summary>
    Public Sub Deserialize(ByVal data As String)
        ' Splits into at most the seven sections written by Serialize; records inside a section
        ' are split on ':' below.
        Dim tmp As String() = data.Split("/")

        ' Clearing happens after the split but before any record is built. A failure while parsing
        ' therefore leaves the world partly loaded rather than in its old state.
        ClearAll()

        Dim tmp_str() As String

        ' The nested UBound checks let a string with fewer than seven sections load. Collections
        ' whose section is missing simply stay empty.
        If UBound(tmp) >= 0 Then
            ' An empty section means an empty collection; without this check, splitting "" would
            ' give one blank record.
            If tmp(0) <> "" Then
                tmp_str = tmp(0).Split(":")
                For i As Integer = 0 To tmp_str.Length - 1
                    ' Each record type rebuilds itself from its own text through the constructor
                    ' that takes the fixed title string and the record text.
                    Dim obj As New PlayerSave("王国見聞録Ⅲ", tmp_str(i))
                    ' Keys must be unique. Collection.Add raises an error on a duplicate key, so
                    ' two members with the same Health in the data stop the load.
                    memberList.Add(obj, "ID" & obj.Health)
                Next
            End If

            If UBound(tmp) >= 1 Then
                If tmp(1) <> "" Then
                    tmp_str = tmp(1).Split(":")
                    For i As Integer = 0 To tmp_str.Length - 1
                        Dim obj As New VitalStats("王国見聞録Ⅲ", tmp_str(i))
                        ' Items are keyed by Hp, the same key AddFacility, AddBrokenItem and
                        ' UnlockFacility use when they add new entries.
                        itemList.Add(obj, "ID" & obj.Hp)
                    Next
                End If

                If UBound(tmp) >= 2 Then
                    If tmp(2) <> "" Then
                        tmp_str = tmp(2).Split(":")
                        For i As Integer = 0 To tmp_str.Length - 1
                            Dim obj As New StatusFlags("王国見聞録Ⅲ", tmp_str(i))
                            ' Recipes are keyed by Strength, matching UnlockRecipe and
                            ' AddCraftedStock.
                            recipeList.Add(obj, "ID" & obj.Strength)
                        Next
                    End If

                    If UBound(tmp) >= 3 Then
                        If tmp(3) <> "" Then
                            tmp_str = tmp(3).Split(":")
                            For i As Integer = 0 To tmp_str.Length - 1
                                Dim obj As New ResourceTotals("王国見聞録Ⅲ", tmp_str(i))
                                ' Skills are keyed by Wood. LearnSkill picks the lowest unused
                                ' Wood number, so this key stays unique for skills it creates.
                                skillList.Add(obj, "ID" & obj.Wood)
                            Next
                        End If

                        If UBound(tmp) >= 4 Then
                            If tmp(4) <> "" Then
                                tmp_str = tmp(4).Split(":")
                                For i As Integer = 0 To tmp_str.Length - 1
                                    Dim obj As New AttributeScores("王国見聞録Ⅲ", tmp_str(i))
                                    ' Loaded ailments are keyed by Intellect, the running number
                                    ' ApplyStatusEffect stores when it creates an entry.
                                    ailmentList.Add(obj, "ID" & obj.Intellect)
                                Next
                            End If

                            If UBound(tmp) >= 5 Then
                                If tmp(5) <> "" Then
                                    tmp_str = tmp(5).Split(":")
                                    For i As Integer = 0 To tmp_str.Length - 1
                                        Dim obj As New Route("王国見聞録Ⅲ", tmp_str(i))
                                        ' Routes are keyed by Primary, as InitializeWorld does.
                                        routeList.Add(obj, "ID" & obj.Primary)
                                    Next
                                End If

                                If UBound(tmp) >= 6 Then
                                    If tmp(6) <> "" Then
                                        tmp_str = tmp(6).Split(":")
                                        For i As Integer = 0 To tmp_str.Length - 1
                                            Dim obj As New ProxyTask("王国見聞録Ⅲ", tmp_str(i))
                                            ' Proxy tasks are keyed by MemberId, as in
                                            ' AddProxyTask, which limits each member to one task.
                                            proxyList.Add(obj, "ID" & obj.MemberId)
                                        Next
                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            End If

        End If

    End Sub

#Region "ターン制御"

    ''' <summary>
    ''' ターン更新処理（カウントダウン、休息効果反映等）
    ''' </summary>
    Public Function TickStatusEffects() As Collection
        ' Collects display text items for ailments that ended this turn; the caller draws them.
        Dim ret As New Collection

        '状態異常の毎ターン効果
        For Each lta As AttributeScores In ailmentList
            With lta
                ' Only active ailments count down. An entry at 0 stays in the list so
                ' ApplyStatusEffect can reuse it later.
                If .Charisma > 0 Then
                    .SubtractCharisma(1)
                    ' The message appears only on the turn the counter reaches 0. Example:
                    ' Charisma 1 becomes 0 and one "recovered" line is added; later turns skip the
                    ' entry.
                    If .Charisma = 0 Then
                        ' Dexterity holds the ailment kind. A kind not listed in the Select leaves
                        ' state empty, but the message is still added.
                        Dim eve As GameLabels.StatusAilment = .Dexterity
                        Dim state As String = ""
                        Select Case eve
                            Case GameLabels.StatusAilment.Fainted
                                state = "気絶"
                            Case GameLabels.StatusAilment.Frozen
                                state = "氷"
                            Case GameLabels.StatusAilment.Blinded
                                state = "暗闇"
                            Case GameLabels.StatusAilment.Paralyzed
                                state = "麻痺"
                            Case GameLabels.StatusAilment.Cursed
                                state = "呪い"
                            Case GameLabels.StatusAilment.Poisoned
                                state = "毒"
                            Case GameLabels.StatusAilment.Bleeding
                                state = "流血"
                            Case GameLabels.StatusAilment.Burned
                                state = "火傷"
                        End Select
                        ' Wisdom is the affected member's id. The name comes from the catalog
                        ' through GetCharacterName.
                        Painter.AddTextItem(ret, GetCharacterName(.Wisdom) & "は" & state & "から回復した", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    End If
                End If
            End With
        Next

        ' Company energy feeds the extra fatigue recovery: Energy 100 gives 100 \ 8 = 12, and
        ' Energy 200 gives 25, capped to 20 below.
        Dim rand As Integer = Painter.CompanyState.Energy \ 8
        If rand > 20 Then
            rand = 20
        End If
        ' Only unlocked members recover. Members still waiting to join are left unchanged.
        For Each lta As PlayerSave In memberList
            With lta
                If .IsUnlocked = True Then
                    ' A Burned member regains no Turns this tick. Otherwise Turns rises by a
                    ' NextRandom(10, 20) amount and is capped at the member's indexed value 0, the
                    ' Hp stat InitializeWorld and RollStatGains fill.
                    If HasStatusEffect(.Health, GameLabels.StatusAilment.Burned) = False Then
                        .AddTurns(CommonUtils.NextRandom(10, 20))
                        If .Turns > lta(0) Then
                            .Turns = lta(0)
                        End If
                    End If
                    ' A Poisoned member gets no recovery here. Otherwise Experience, which
                    ' AddFatigue uses as fatigue, drops by NextRandom(5, 15) plus the energy bonus
                    ' above.
                    If HasStatusEffect(.Health, GameLabels.StatusAilment.Poisoned) = False Then
                        .SubtractExperience(CommonUtils.NextRandom(5, 15) + rand)
                    End If
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 代行屋生産処理
    ''' </summary>
    Public Function CompleteProxyTasks() As Messages
        ' Result lines are written by index into Messages, starting at 0, one per task that
        ' finished this turn.
        Dim ret As New Messages
        Dim cnt As Integer = 0

        For Each lta As ProxyTask In proxyList
            With lta
                ' Each call advances every pending task by one turn.
                .AddProgress(1)
                ' The test is exact equality. Progress starts at 0 from AddProxyTask and grows by
                ' 1, so a task finishes on the call where it reaches TurnsNeeded.
                If .Progress = .TurnsNeeded Then
                    ' A finished task adds ten units of its product to usable item stock.
                    AddFacility(.ProductId, 10)
                    ret(cnt) = "代行屋が" & GetItemName(.ProductId) & "を10個採取しました"
                    ' The task is removed by its member key, so that member can take a new task.
                    proxyList.Remove("ID" & .MemberId)
                    cnt += 1
                End If
            End With
        Next

        Return ret
    End Function

#End Region

#Region "能力値限界値計算"

    ''' <summary>
    ''' ステータスアップ限界値計算（ティア取得前）
    ''' </summary>
    Public Function GetSlotBonus(ByVal rank As Integer) As Integer
        ' Returns 0 for any rank outside 1 to 5.
        Dim ret As Integer = 0

        ' The bonus grows by 4, 5, 6 and 7 per rank: rank 1 gives 3, rank 2 gives 7, rank 3 gives
        ' 12, rank 4 gives 18 and rank 5 gives 25.
        Select Case rank
            Case 1
                ret = 3
            Case 2
                ret = 7
            Case 3
                ret = 12
            Case 4
                ret = 18
            Case 5
                ret = 25
        End Select

        Return ret
    End Function


#End Region

#Region "BP"

    ''' <summary>
    ''' ギルドレベルから必要なBPを求める
    ''' </summary>
    Public Function CalcTradeValue(ByVal gu As Integer, ByVal lv As Integer, ByVal cb As Integer, ByVal t As GameLabels.ProjectKind) As Integer
        Dim ret As Integer = 0

        ' Only cb from 1 to 5 gets a value; 0, negatives and 6 or more return 0.
        If cb <= 0 Then
        ElseIf cb >= 6 Then
        Else

            ' Reads the world slot found from gu and lv; its Value1 and Value7 feed the formulas
            ' below.
            Dim yu As ExtendedCounters = Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(gu, lv))
            Select Case t
                Case GameLabels.ProjectKind.Explore
                    ' Explore reads a catalog record reached through the equipment id the
                    ' expedition finds for the slot's Value1.
                    Dim wp As TenFieldRecord = Painter.IslandCatalog.FindCharacter(Painter.Expedition.FindEquipmentId(yu.Value1))
                    ' Example: Value2 = 4 and Value3 = 2 give (25 \ 500) + 2 * 100 * 16 = 0 + 3200
                    ' = 3200. The first term stays 0 until Value2 + 1 reaches 23.
                    ret = ((wp.Value2 + 1) ^ 2) \ 500 + wp.Value3 * 100 * ((wp.Value2 + 0) ^ 2)
                Case GameLabels.ProjectKind.Build
                    ' Example: Value7 = 2 and cb = 3 give 9 * 500 + 3 * 200 = 4500 + 600 = 5100.
                    ret = (((yu.Value7 + 1) ^ 2) * 500) + (cb * 200)
                Case GameLabels.ProjectKind.Renovate
                    ' Example: Value7 = 2 and cb = 3 give 8 * 1000 + 3 * 200 * 4 = 8000 + 2400 =
                    ' 10400. The Restore, Negotiate and Manage cases below use the same shape with
                    ' other factors.
                    ret = ((yu.Value7 ^ 3) * 1000) + (cb * 200 * (yu.Value7 ^ 2))
                Case GameLabels.ProjectKind.Restore
                    ret = ((yu.Value7 ^ 3) * 400) + (cb * 100 * (yu.Value7 ^ 2))
                Case GameLabels.ProjectKind.Negotiate
                    ret = ((yu.Value7 ^ 3) * 600) + (cb * 200 * (yu.Value7 ^ 2))
                Case GameLabels.ProjectKind.Manage
                    ret = ((yu.Value7 ^ 3) * 500) + (cb * 150 * (yu.Value7 ^ 2))
            End Select

        End If

        Return ret
    End Function

    ''' <summary>
    ''' 建物レベルから必要なBPを求める
    ''' </summary>
    Public Function CalcFacilityValue(ByVal t As GameLabels.ProjectKind, ByVal lv As Integer, ByVal id As Integer) As Integer
        ' Only Research and MedicineCraft get a value; every other kind, and id 0, return 0.
        Dim ret As Integer = 0

        If t = GameLabels.ProjectKind.Research Then
            If id <> 0 Then
                Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)
                ' The ^ operator returns Double, so tr is converted when it is stored in an
                ' Integer.
                Dim tr As Integer = (pro.Duration + 1) ^ 3
                ' Example: Duration 1 and lv 2 give tr = 8, then 8 * 500 + 2 * 300 * 4 = 4000 +
                ' 2400 = 6400.
                ret = tr * 500 + lv * 300 * (pro.Duration + 1) ^ 2
            End If
        ElseIf t = GameLabels.ProjectKind.MedicineCraft Then
            If id <> 0 Then
                Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(id)
                ' Example: TaxRate 1 and lv 2 give 8 * 800 + 4 * 2 * 400 = 6400 + 3200 = 9600.
                ret = (pro.TaxRate + 1) ^ 3 * 800 + (pro.TaxRate + 1) ^ 2 * lv * 400
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' アクティヴ・レベルに応じたBP獲得量を求める
    ''' </summary>
    Public Function RollOutput(ByVal t As GameLabels.ProjectKind, Optional ByVal lv As Integer = 1, Optional ByVal apl As Integer = 1) As Integer
        Dim ret As Integer = 0

        ' The reduction below uses apl - 1, so the default apl of 1 removes nothing beyond
        ' whatever NextRandom(0, 0) returns.
        apl -= 1

        '通常BP獲得
        Select Case t
            Case GameLabels.ProjectKind.Explore
                ' Both bounds grow with lv. Example: lv 3 gives NextRandom(15, 26).
                ret = CommonUtils.NextRandom(12 + lv, 20 + (lv * 2))
            Case GameLabels.ProjectKind.Build
                ' Build ignores lv and always draws from NextRandom(12, 18).
                ret = CommonUtils.NextRandom(12, 18)
            Case GameLabels.ProjectKind.Renovate
                ret = CommonUtils.NextRandom(15 + (lv * 2), 25 + (lv * 2))
            Case GameLabels.ProjectKind.Restore
                ret = CommonUtils.NextRandom(9 + lv, 16 + (lv * 2))
            Case GameLabels.ProjectKind.Negotiate
                ret = CommonUtils.NextRandom(12 + lv, 22 + (lv * 2))
            Case GameLabels.ProjectKind.Manage
                ret = CommonUtils.NextRandom(10 + lv, 15 + (lv * 2))
            Case GameLabels.ProjectKind.Research
                ret = CommonUtils.NextRandom(13 + lv, 18 + (lv * 2))
            Case GameLabels.ProjectKind.MedicineCraft
                ' The upper bound 6 + lv * 1.5 is a Double that can be fractional, for example
                ' 10.5 at lv 3.
                ret = CommonUtils.NextRandom(3 + lv, 6 + (lv * 1.5))
            Case GameLabels.ProjectKind.Arena
                ' Arena's lower bound stays 10; only the upper bound grows, by 3 per lv.
                ret = CommonUtils.NextRandom(10, 15 + (lv * 3))
        End Select

        '必要BP減少
        Select Case t
            ' Every kind except Explore and Arena loses a second roll. Example: apl 3 becomes 2,
            ' so NextRandom(2, 4) is subtracted. Nothing here stops the result from going below
            ' zero.
            Case GameLabels.ProjectKind.Renovate, GameLabels.ProjectKind.Build, GameLabels.ProjectKind.Research, GameLabels.ProjectKind.Negotiate, GameLabels.ProjectKind.Manage, GameLabels.ProjectKind.Restore, GameLabels.ProjectKind.MedicineCraft
                ret -= CommonUtils.NextRandom(apl, apl * 2)
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' 試行可能回数を求める
    ''' </summary>
    Public Function CalcUpgradeCost(ByVal t As GameLabels.ProjectKind, Optional ByVal i_id As Integer = 0, Optional ByVal lv As Integer = 0, Optional ByVal scale As Integer = 1) As Integer
        Dim ret As Integer = 0
        ' Scale 2 to 5 maps to multipliers 1.2, 1.4, 1.7 and 2.0. Scale 1 and any other value keep
        ' 1.0. Only the Build to MedicineCraft branches use it.
        Dim size As Double = 1.0#
        Select Case scale
            Case 2
                size = 1.2
            Case 3
                size = 1.4
            Case 4
                size = 1.7
            Case 5
                size = 2.0
        End Select

        '必要BP量と難易度（Lv)から試行可能回数を決定する。
        Select Case t

            Case GameLabels.ProjectKind.Explore
                Dim wp As TenFieldRecord = Painter.IslandCatalog.FindCharacter(i_id)
                ' Example: Value2 = 3 and Value3 = 2 give 9 * 4 + 4 * 3 * 3 = 36 + 36 = 72.
                ret = ((wp.Value2 ^ 2) * 4) + ((6 - wp.Value3) * wp.Value2 * 3)

            Case GameLabels.ProjectKind.Arena
                ' per comes from the expedition's MirrorRow for the current turn of the year and
                ' lowers the level term through (6 - per).
                Dim per As Integer = Painter.Expedition.MirrorRow(Painter.CompanyState.GetTurnOfYear())
                ' Example: i_id = 2 gives 9 * 2 = 18. With lv = 1 and per = 1, it adds (1 * 3)^2 *
                ' 5 = 45, for 63. With lv = 0 the result is just 18.
                ret = ((i_id + 1) ^ 2) * 2
                If lv > 0 Then
                    ret += (lv * (i_id + 1)) ^ 2 * (6 - per)
                End If

            Case GameLabels.ProjectKind.Build
                Dim tr As CharacterRecord2 = Painter.IslandCatalog.FindStage(i_id)
                ' pw grows with the square of lv + 1: lv 2 gives 9 / 3 = 3.
                Dim pw As Double = ((lv + 1) ^ 2) / 3
                ' The natural log of the stage Rank scales the cost. Rank 1 gives 0, which leaves
                ' only the base 4. Rank must be positive for Math.Log to give a finite number.
                Dim lg As Double = Math.Log(tr.Rank)
                ' Example: lv 2, Rank 10 (ln ≈ 2.303) and size 1.0 give 4 + 1.6 * 3 * 2.303 ≈
                ' 15.05, which Fix cuts to 15. The next four kinds differ only in the factor: 1.8,
                ' 1.4, 1.7 and 2.
                ret = Fix(4 + 1.6 * pw * lg * size)

            Case GameLabels.ProjectKind.Renovate
                Dim tr As CharacterRecord2 = Painter.IslandCatalog.FindStage(i_id)
                Dim pw As Double = ((lv + 1) ^ 2) / 3
                Dim lg As Double = Math.Log(tr.Rank)
                ret = Fix(4 + 1.8 * pw * lg * size)

            Case GameLabels.ProjectKind.Restore
                Dim tr As CharacterRecord2 = Painter.IslandCatalog.FindStage(i_id)
                Dim pw As Double = ((lv + 1) ^ 2) / 3
                Dim lg As Double = Math.Log(tr.Rank)
                ret = Fix(4 + 1.4 * pw * lg * size)

            Case GameLabels.ProjectKind.Negotiate
                Dim tr As CharacterRecord2 = Painter.IslandCatalog.FindStage(i_id)
                Dim pw As Double = ((lv + 1) ^ 2) / 3
                Dim lg As Double = Math.Log(tr.Rank)
                ret = Fix(4 + 1.7 * pw * lg * size)

            Case GameLabels.ProjectKind.Manage
                Dim tr As CharacterRecord2 = Painter.IslandCatalog.FindStage(i_id)
                Dim pw As Double = ((lv + 1) ^ 2) / 3
                Dim lg As Double = Math.Log(tr.Rank)
                ret = Fix(4 + 2 * pw * lg * size)

            Case GameLabels.ProjectKind.Research
                Dim tr As QuestRecord = Painter.IslandCatalog.FindBoss(i_id)
                ' Research uses the item's Duration, not lv.
                Dim pw As Double = ((tr.Duration + 1) ^ 2) / 3
                ' Example: Duration 2 gives pw = 3; with size 1.2, 4 * 3 * 1.2 = 14.4 becomes 14,
                ' so the result is 20.
                ret = 6 + Fix(4 * pw * size)

            Case GameLabels.ProjectKind.MedicineCraft
                Dim tr As ShopRecord = Painter.IslandCatalog.FindCutscene(i_id)
                Dim pw As Double = ((tr.TaxRate + 1) ^ 2) / 3
                ' Example: TaxRate 1 gives pw ≈ 1.333; with size 1.0, 5 * 1.333 ≈ 6.67 becomes 6,
                ' so the result is 12.
                ret = 6 + Fix(5 * pw * size)
        End Select

        Return ret
    End Function

#End Region

#Region "商品取得"
    ''' <summary>
    ''' 仲間の名前を取得する
    ''' </summary>
    Public Function GetCharacterName(ByVal id As Integer) As String
        Dim ret As String

        ' Reads the catalog record, not the saved member. Any id known to the catalog has a name,
        ' even one that is not in memberList.
        Dim sh_data As CharacterRecord = Painter.IslandCatalog.FindDialog(id)

        ret = sh_data.Label

        Return ret
    End Function

    ''' <summary>
    ''' 仲間の習熟BP取得
    ''' </summary>
    Public Function GetLevel(ByVal id As Integer) As Integer
        Dim ret As Integer

        ' FindCharacter returns a fresh PlayerSave for an unknown id, so the result is then that
        ' object's Experience value.
        Dim mn As PlayerSave = FindCharacter(id)
        ret = mn.Experience

        Return ret
    End Function

    ''' <summary>
    ''' Returns fixed display text for each listed perk; any other perk gives "".
    ''' </summary>
    Public Function GetAbilityDescription(ByVal e As GameLabels.Perk) As String
        Dim ret As String = ""

        Select Case e
            Case GameLabels.Perk.AbsoluteDefense
                ret = "戦闘時、10%の確率でダメージを無効にする"
            Case GameLabels.Perk.GreatDefense
                ret = "戦闘時、20%の確率でダメージを半減する"
            Case GameLabels.Perk.SaintPrayer
                ret = "戦闘時、15%の確率でWP消費を無効にする"
            Case GameLabels.Perk.AngelGuard
                ret = "戦闘時、瀕死状態になると、最大HPの50%を回復することがある"
            Case GameLabels.Perk.ArchangelBreath
                ret = "探索時、HPが0になっても一度だけ全回復する"
            Case GameLabels.Perk.DemonWhisper
                ret = "研究時、通常より能力を発揮することがある"
            Case GameLabels.Perk.SpiritBlessing
                ret = "毒、麻痺、呪い無効"
            Case GameLabels.Perk.HaggleMaster
                ret = "交易品売却時、高く売れることがある"
            Case GameLabels.Perk.StrongArm
                ret = "建設時、通常より能力を発揮することがある"
            Case GameLabels.Perk.Debater
                ret = "交渉時、通常より能力を発揮することがある"
            Case GameLabels.Perk.CostCutter
                ret = "経営時、通常より能力を発揮することがある"
            Case GameLabels.Perk.SuperRegen
                ret = "疲労がたまったとき、60%の確率で疲労が0になることがある"
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' 仲間のレベル合計を求める
    ''' </summary>
    Public Function SumLevels() As Integer
        Dim ret As Integer = 0

        ' Only unlocked members count. Mana is raised by one per level in RollStatGains, so the
        ' sum is the party's total level.
        For Each lta As PlayerSave In memberList
            With lta
                If .IsUnlocked = True Then
                    ret += .Mana
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 仲間の数を求める
    ''' </summary>
    Public Function CountActiveMembers() As Integer
        Dim ret As Integer = 0

        For Each lta As PlayerSave In memberList
            With lta
                If .IsUnlocked = True Then
                    ret += 1
                End If
            End With
        Next

        Return ret
    End Function

#End Region

#Region "状態異常系"

    ''' <summary>
    ''' add_jt defaults to Nothing, which for an enum is 0, so by default only IsUnlocked is
    ''' checked.
    ''' </summary>
    Public Function CanAct(ByVal id As Integer, Optional ByVal add_jt As GameLabels.ProjectKind = Nothing) As Boolean
        Dim ret As Boolean

        Dim str As PlayerSave = FindCharacter(id)
        ' A member that has not joined can never act, whatever the project kind.
        ret = str.IsUnlocked
        If ret = True Then
            If add_jt > 0 Then

                '気絶していたらNG
                If HasStatusEffect(id, GameLabels.StatusAilment.Fainted) = True Then
                    ret = False
                Else

                    Select Case add_jt
                        ' Bleeding blocks Explore and Arena. Frozen, Poisoned and Burned never
                        ' block an action in this method.
                        Case GameLabels.ProjectKind.Explore, GameLabels.ProjectKind.Arena
                            '流血状態なら不可
                            If HasStatusEffect(id, GameLabels.StatusAilment.Bleeding) = True Then
                                ret = False
                            End If
                        Case GameLabels.ProjectKind.Build, GameLabels.ProjectKind.Renovate, GameLabels.ProjectKind.Restore
                            '呪い状態なら不可
                            If HasStatusEffect(id, GameLabels.StatusAilment.Cursed) = True Then
                                ret = False
                            End If
                        Case GameLabels.ProjectKind.Negotiate
                            '麻痺状態なら不可
                            If HasStatusEffect(id, GameLabels.StatusAilment.Paralyzed) = True Then
                                ret = False
                            End If
                        Case GameLabels.ProjectKind.Manage
                            '麻痺状態なら不可
                            If HasStatusEffect(id, GameLabels.StatusAilment.Paralyzed) = True Then
                                ret = False
                            End If
                        ' Blinded blocks Research and MedicineCraft; other kinds not named in this
                        ' Select get no extra check.
                        Case GameLabels.ProjectKind.Research, GameLabels.ProjectKind.MedicineCraft
                            '暗闇なら不可
                            If HasStatusEffect(id, GameLabels.StatusAilment.Blinded) = True Then
                                ret = False
                            End If
                    End Select

                End If
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 状態異常をもっているかどうか
    ''' </summary>
    ''' <param name="id">仲間ID</param>
    ''' <param name="eve">状態異常</param>
    ''' <returns>継続中ならTrue</returns>
    Public Function HasStatusEffect(ByVal id As Integer, ByVal eve As GameLabels.StatusAilment) As Boolean
        Dim ret As Boolean = False
        ' Looks for the single entry for this member and ailment kind. ApplyStatusEffect reuses
        ' existing entries, so there is at most one per pair in entries it creates.
        For Each lte As AttributeScores In ailmentList
            With lte
                If .Wisdom = id AndAlso .Dexterity = eve Then
                    ' An entry whose counter has run down to 0 stays in the list but counts as not
                    ' affected.
                    If .Charisma > 0 Then
                        ret = True
                    End If
                    ' The search stops at the first matching pair even if that entry is inactive.
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    Private Function RollAilmentTurns(ByVal eve As GameLabels.StatusAilment) As Integer
        Dim ret As Integer = 0
        Dim max As Integer = 10
        Dim min As Integer = 1
        ' Every duration has this base of 3 added. Burned, for example, draws from NextRandom(6,
        ' 9).
        Dim stmin As Integer = 3

        ' A kind with no case here, such as Frozen, keeps the default bounds 1 and 10.
        Select Case eve
            Case GameLabels.StatusAilment.Burned
                min = 3 + stmin
                max = 6 + stmin
            Case GameLabels.StatusAilment.Poisoned
                min = 2 + stmin
                max = 5 + stmin
            Case GameLabels.StatusAilment.Paralyzed
                min = 2 + stmin
                max = 4 + stmin
            Case GameLabels.StatusAilment.Cursed
                min = 2 + stmin
                max = 6 + stmin
            Case GameLabels.StatusAilment.Blinded
                min = 2 + stmin
                max = 3 + stmin
            Case GameLabels.StatusAilment.Bleeding
                min = 1 + stmin
                max = 3 + stmin
            Case GameLabels.StatusAilment.Fainted
                min = 1 + stmin
                max = 5 + stmin
        End Select
        ret = CommonUtils.NextRandom(min, max)

        Return ret
    End Function

    Public Sub ApplyStatusEffect(ByVal id As Integer, ByVal eve As GameLabels.StatusAilment)
        Dim ret As Boolean = False
        ' An existing entry for the same member and kind is reused, so repeated hits never add
        ' duplicates.
        For Each lte As AttributeScores In ailmentList
            With lte
                If .Wisdom = id AndAlso .Dexterity = eve Then
                    ' An ailment that is still active is neither extended nor rerolled; only an
                    ' expired entry (Charisma 0) gets a fresh duration.
                    If .Charisma = 0 Then
                        .Charisma = RollAilmentTurns(eve)
                    End If
                    ret = True
                    Exit For
                End If
            End With
        Next
        '無かったら新規追加
        If ret = False Then
            Dim add As New AttributeScores("王国見聞録Ⅲ")
            With add
                ' Intellect stores the list size before adding, so entries get running numbers 0,
                ' 1, 2 and so on, which Deserialize later uses as keys.
                .Intellect = ailmentList.Count
                .Wisdom = id
                .Dexterity = eve
                .Charisma = RollAilmentTurns(eve)
            End With
            ' & binds looser than +, so the key is "ID" followed by Count + 1. Example: with 3
            ' entries the new one gets Intellect 3 and key "ID4".
            ailmentList.Add(add, "ID" & ailmentList.Count + 1)
        End If
    End Sub

    Private Sub CureStatusEffect(ByVal id As Integer, ByVal eve As GameLabels.StatusAilment)
        For Each lte As AttributeScores In ailmentList
            With lte
                ' Curing sets the counter to 0 and keeps the entry, so later hits reuse it and
                ' TickStatusEffects shows no message for it.
                If .Wisdom = id AndAlso .Dexterity = eve Then
                    .Charisma = 0
                    Exit For
                End If
            End With
        Next
    End Sub
#End Region

#Region "仲間"

    ''' <summary>
    ''' 仲間集合イベント処理
    ''' </summary>
    Public Function GetAvailableVisitors(ByVal i_id As Integer) As Collection
        ' Builds one single-cell Row per member who can be met at location i_id; cell 0 holds the
        ' member id.
        Dim ret As New Collection

        '該当する仲間を探して、転移させる
        For Each lta As PlayerSave In memberList
            With lta
                ' Only members who have not joined yet are candidates.
                If .IsUnlocked = False Then
                    Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(.Health)
                    ' Stat20 in the member's catalog record names the location where that member
                    ' waits.
                    If pro.Stat20 = i_id Then
                        Dim add As New Row(1)
                        add.SetText(0, .Health)
                        ret.Add(add)
                        ' IsHardcore marks the member as met. IsContacted and GetVisitorRows read
                        ' this flag later.
                        .IsHardcore = True
                    End If
                End If
            End With
        Next

        Return ret
    End Function


    ''' <summary>
    ''' 交易物をプレゼントした時の処理
    ''' </summary>
    Public Function CompleteVisitorRequest(ByVal id As Integer) As String
        Dim ret As String = ""
        Dim lv As Integer

        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(id)
        Dim str As PlayerSave = FindCharacter(id)

        ' The member's request stage is Score + 1. FindVisitorProgress gives the matching quota
        ' id, or 0 when this member has no request at that stage.
        lv = FindVisitorProgress(id, str.Score + 1)

        If lv > 0 Then
            Dim er As VisitorQuota = Painter.IslandCatalog.FindTavern(lv)
            ' The condition is checked again here, so a call made when it no longer holds changes
            ' nothing and returns "".
            Dim com As Boolean = MeetsRequirement(er.ConditionKind, er.ConditionTarget)
            Dim t As GameLabels.AchievementStat = er.ConditionKind
            If com = True Then
                Select Case t
                    Case GameLabels.AchievementStat.Dish
                        ' Dish requests use up one unit through the fleet; Money requests take the
                        ' gold. Treasure and Weapon requests are only shown, and nothing is
                        ' consumed.
                        Painter.FleetState.UnassignCrew(er.ConditionTarget, 1)

                        ret = "美味い"

                    Case GameLabels.AchievementStat.Money
                        Painter.CompanyState.RemoveGold(er.ConditionTarget, True)
                        ret = "ありがとう"

                    Case GameLabels.AchievementStat.Treasure, GameLabels.AchievementStat.Weapon
                        ret = "良い物を見せてもらった"
                End Select

                ' A request also counts when it is met but its kind has no case above; those kinds
                ' give no reply line.
                str.AddScore(1)
                ' Joining happens when no quota exists for the next stage. Example: a member with
                ' stages 1 and 2 joins after the second success, because stage 3 is missing.
                If FindVisitorProgress(id, str.Score + 1) = 0 Then
                    ret = CommonUtils.AppendLine(ret, vbCrLf & pro.Label & "が仲間になりました")
                    str.IsUnlocked = True
                End If

            End If
        End If

        Return ret
    End Function


    Public Function GetVisitorRequestText(ByVal id As Integer, ByRef res As Boolean) As String
        Dim ret As String = ""
        Dim lv As Integer

        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(id)
        Dim str As PlayerSave = FindCharacter(id)
        ' res starts False and becomes True only for Dish, Treasure, Money and Weapon when the
        ' condition holds. Those are the kinds CompleteVisitorRequest acts on.
        res = False

        lv = FindVisitorProgress(id, str.Score + 1)

        If lv > 0 Then
            Dim er As VisitorQuota = Painter.IslandCatalog.FindTavern(lv)
            Dim com As Boolean = MeetsRequirement(er.ConditionKind, er.ConditionTarget)
            Dim t As GameLabels.AchievementStat = er.ConditionKind

            ' Every branch reads the same quota record: ConditionKind chooses the text and
            ' ConditionTarget supplies the number or id.
            Select Case t
                Case GameLabels.AchievementStat.Dish
                    Dim it As ProfileRecord = Painter.IslandCatalog.FindEnemy(er.ConditionTarget)

                    ret = it.Label & "が食べたい"
                    If com = True Then
                        ret &= vbCrLf & pro.Label & "にあげますか？"
                        res = True
                    End If

                Case GameLabels.AchievementStat.Treasure
                    Dim rec As IntStringIntSetRecord = Painter.IslandCatalog.FindWeather(er.ConditionTarget)

                    ret = rec.Label & "が見てみたい"
                    If com = True Then
                        ret &= vbCrLf & pro.Label & "に見せますか?"
                        res = True
                    End If

                Case GameLabels.AchievementStat.Money
                    ret = er.ConditionTarget & "J欲しい"
                    If com = True Then
                        ret &= vbCrLf & pro.Label & "にあげますか?"
                        res = True
                    End If

                Case GameLabels.AchievementStat.Profit
                    ' Stat2 only chooses between two sentence endings; the figures shown are the
                    ' same either way.
                    If pro.Stat2 = 0 Then
                        ret = "商人なら" & er.ConditionTarget & "Jくらいの売り上げはあるよな"
                    Else
                        ret = "商人なら" & er.ConditionTarget & "Jくらいの売り上げはあるよね"
                    End If
                    If com = True Then
                        If pro.Stat2 = 0 Then
                            ' For statistic requests the current figure is appended whether or not
                            ' the target is met, and res stays False.
                            ret &= vbCrLf & Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSales) & "Jか、さすがだな"
                        Else
                            ret &= vbCrLf & Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSales) & "Jか、さすがね"
                        End If
                    Else
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSales) & "Jか、まだまだだな"
                        Else
                            ret &= vbCrLf & Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSales) & "Jか、まだまだね"
                        End If
                    End If

                Case GameLabels.AchievementStat.TotalSoldCount
                    If pro.Stat2 = 0 Then
                        ret = "商人なら" & er.ConditionTarget & "くらいの売却数はあるよな"
                    Else
                        ret = "商人なら" & er.ConditionTarget & "くらいの売却数はあるよね"
                    End If
                    If com = True Then
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.WorldState.GetTotalQuantity & "か、さすがだな"
                        Else
                            ret &= vbCrLf & Painter.WorldState.GetTotalQuantity & "か、さすがね"
                        End If
                    Else
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.WorldState.GetTotalQuantity & "か、まだまだだな"
                        Else
                            ret &= vbCrLf & Painter.WorldState.GetTotalQuantity & "か、まだまだね"
                        End If
                    End If

                Case GameLabels.AchievementStat.Weapon
                    Dim ddt As QuestRecord = Painter.IslandCatalog.FindBoss(er.ConditionTarget)

                    ret = ddt.QuestTitle & "が見てみたい"
                    If com = True Then
                        ret &= vbCrLf & pro.Label & "に見せますか?"
                        res = True
                    End If

                Case GameLabels.AchievementStat.OwnedTileCount
                    If pro.Stat2 = 0 Then
                        ret = "商人なら所有タイル" & er.ConditionTarget & "はあるよな"
                    Else
                        ret = "商人なら所有タイル" & er.ConditionTarget & "はあるよね"
                    End If
                    If com = True Then
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.WorldState.CountActive & "か、さすがだな"
                        Else
                            ret &= vbCrLf & Painter.WorldState.CountActive & "か、さすがね"
                        End If
                    Else
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.WorldState.CountActive & "か、まだまだだな"
                        Else
                            ret &= vbCrLf & Painter.WorldState.CountActive & "か、まだまだね"
                        End If
                    End If

                Case GameLabels.AchievementStat.TotalOwnedPropertyLevel
                    If pro.Stat2 = 0 Then
                        ret = "商人なら建物の合計Lv" & er.ConditionTarget & "はあるよな"
                    Else
                        ret = "商人なら建物の合計Lv" & er.ConditionTarget & "はあるよね"
                    End If
                    If com = True Then
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & "合計Lv" & Painter.WorldState.SumCompletedLevels & "か、さすがだな"
                        Else
                            ret &= vbCrLf & "合計Lv" & Painter.WorldState.SumCompletedLevels & "か、さすがね"
                        End If
                    Else
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & "合計Lv" & Painter.WorldState.SumCompletedLevels & "か、まだまだだな"
                        Else
                            ret &= vbCrLf & "合計Lv" & Painter.WorldState.SumCompletedLevels & "か、まだまだね"
                        End If
                    End If

                ' LabyrinthClearCount and Laboratory requests show only the request text, with no
                ' progress figure and no res.
                Case GameLabels.AchievementStat.LabyrinthClearCount
                    ret = er.ConditionTarget & "つ以上、迷宮を探索完了できるくらい強い人物と旅をしたいものだ"

                Case GameLabels.AchievementStat.Laboratory
                    ret = "研究室がある船に乗りたいものだ"

                Case GameLabels.AchievementStat.VisitedIslandCount
                    If pro.Stat2 = 0 Then
                        ret = "商人なら" & er.ConditionTarget & "島以上は訪れたよな"
                    Else
                        ret = "商人なら" & er.ConditionTarget & "島以上は訪れたよね"
                    End If
                    If com = True Then
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.WorldState.CountEarning & "島か、さすがだな"
                        Else
                            ret &= vbCrLf & Painter.WorldState.CountEarning & "島か、さすがね"
                        End If
                    Else
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.WorldState.CountEarning & "島か、まだまだだな"
                        Else
                            ret &= vbCrLf & Painter.WorldState.CountEarning & "島か、まだまだだね"
                        End If
                    End If

                Case GameLabels.AchievementStat.TotalPassengerCount
                    If pro.Stat2 = 0 Then
                        ret = "商人なら" & er.ConditionTarget & "人くらいの乗客は乗せたよな"
                    Else
                        ret = "商人なら" & er.ConditionTarget & "人くらいの乗客は乗せたよね"
                    End If
                    If com = True Then
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalPassengers) & "人か、さすがだな"
                        Else
                            ret &= vbCrLf & Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalPassengers) & "人か、さすがね"
                        End If
                    Else
                        If pro.Stat2 = 0 Then
                            ret &= vbCrLf & Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalPassengers) & "人か、まだまだだな"
                        Else
                            ret &= vbCrLf & Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalPassengers) & "人か、まだまだだね"
                        End If
                    End If
            End Select
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 仲間クエストレベル取得
    ''' </summary>
    Public Function FindVisitorProgress(ByVal id As Integer, ByVal qc As Integer) As Integer
        Dim ret As Integer = 0
        ' Linear search of the catalog list; the first quota that matches member and stage wins.
        For Each lta As VisitorQuota In Painter.IslandCatalog.TavernList
            With lta
                If .CharaId = id AndAlso .StageNo = qc Then
                    ' 0 means not found, so catalog quota Ids need to be nonzero for callers to
                    ' tell the cases apart.
                    ret = .Id
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    Public Function IsContacted(ByVal id As Integer) As Boolean
        Dim ret As Boolean = False

        Dim str As PlayerSave = FindCharacter(id)
        ' IsHardcore is set by GetAvailableVisitors or by InitializeWorld for the two starting
        ' members.
        ret = str.IsHardcore

        Return ret
    End Function

    Public Function FindCharacter(ByVal id As Integer) As PlayerSave
        Dim ret As PlayerSave

        Try
            ' Collection lookup by key; a missing key raises an error, which is caught below.
            ret = memberList("ID" & id)
        Catch ex As Exception
            Dim title As String = "王国見聞録Ⅲ"
            ' An unknown id returns a new PlayerSave that is not added to memberList, so any
            ' change made to it is lost.
            ret = New PlayerSave(title)
            Dim trace As New System.Diagnostics.StackTrace
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' レベルアップに必要なEXPを求める
    ''' </summary>
    Public Function GetExpForLevel(ByVal lv As Integer) As Integer
        ' Experience needed to leave level lv: level 1 needs 100, level 5 needs 260, and each
        ' level adds 40.
        Dim ret As Integer = lv * 40 + 60
        Return ret
    End Function

    ''' <summary>
    ''' EXP獲得による仲間のレベルアップ
    ''' </summary>
    ''' <param name="id">レベルアップさせる仲間のID</param>
    Public Sub RollStatGains(ByVal id As Integer, Optional ByVal n_count As Integer = 1)
        ' mn_p holds the member's catalog growth rates; mn holds the saved stats that change.
        Dim mn As PlayerSave = FindCharacter(id)
        Dim mn_p As CharacterRecord = Painter.IslandCatalog.FindDialog(id)

        For i As Integer = 1 To n_count
            With mn
                ' Mana counts levels, so each pass of the outer loop is one level-up.
                .AddMana(1)

                Dim j As Integer
                ' Walks all twelve SkillKind values by their numeric value, which also serves as
                ' the stat index for GetToken, SetToken, AddSkill and mn(j).
                For j = 0 To 11
                    Dim p_n As GameLabels.SkillKind = j
                    'タイプ補正
                    Dim value As Integer = 0
                    Select Case p_n
                        Case GameLabels.SkillKind.Hp
                            ' Hp gets +6 and WorkPoints +3 on top of their catalog rates, so those
                            ' two grow faster.
                            value = mn_p.Stat5 + 6
                        Case GameLabels.SkillKind.Attack
                            value = mn_p.Stat12
                        Case GameLabels.SkillKind.Speed
                            value = mn_p.Stat16
                        Case GameLabels.SkillKind.Construction
                            value = mn_p.Stat7
                        Case GameLabels.SkillKind.Defense
                            value = mn_p.Stat13
                        Case GameLabels.SkillKind.Luck
                            value = mn_p.Stat11
                        Case GameLabels.SkillKind.Management
                            value = mn_p.Stat9
                        Case GameLabels.SkillKind.Negotiation
                            value = mn_p.Stat6
                        Case GameLabels.SkillKind.Observation
                            value = mn_p.Stat10
                        Case GameLabels.SkillKind.Research
                            value = mn_p.Stat8
                        Case GameLabels.SkillKind.Evasion
                            value = mn_p.Stat14     '発生値
                        Case GameLabels.SkillKind.WorkPoints
                            value = mn_p.Stat15 + 3
                    End Select
                    ' value = rate * 10 + (30 - Stat3 \ 2) + the leftover carried from earlier
                    ' levels. Example: rate 2, Stat3 20 and token 0 give 20 + 20 = 40.
                    value = (value * 10) + (30 - (mn_p.Stat3 \ 2)) + .GetToken(j)
                    '最終発生値
                    Dim p_value As Integer = Fix(value / 35)
                    If p_value > 0 Then
                        .AddSkill(j, p_value)
                        ' An Hp gain also raises Turns by the same amount, capped at the new Hp.
                        If p_n = GameLabels.SkillKind.Hp Then
                            .AddTurns(p_value)
                            If mn(p_n) < .Turns Then
                                .Turns = mn(p_n)
                            End If
                        End If
                    End If
                    ' The remainder is stored for the next level, so partial progress is never
                    ' lost: 40 leaves 5 and 70 leaves 0.
                    .SetToken(j, value - (p_value * 35))
                Next j

            End With
        Next


    End Sub

    Public Function GetPrimaryRole(ByVal mn As Integer) As String
        Dim ret As String = ""

        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(mn)
        ' Stat17 is the member's main equipment category; GetBaseAccuracy, GetLearnableSkills and
        ' GetEquipmentOptions use the same field.
        ret = Painter.Labels.EquipmentKindLabel(pro.Stat17)

        Return ret
    End Function

    Public Function GetSecondaryRole(ByVal mn As Integer) As String
        Dim ret As String = ""

        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(mn)
        ' Stat18 is the second equipment category; GetAccessoryOptions uses the same field.
        ret = Painter.Labels.EquipmentKindLabel(pro.Stat18)

        Return ret
    End Function

    Public Function GetBaseAccuracy(ByVal mn As Integer) As Integer
        Dim ret As Integer = 0

        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(mn)
        Dim b_value As GameLabels.EquipmentKind = pro.Stat17
        ' Accuracy comes only from the main equipment category; any category not listed gives 0.
        Select Case b_value
            Case GameLabels.EquipmentKind.Bow
                ret = 60
            Case GameLabels.EquipmentKind.Crossbow
                ret = 70
            Case GameLabels.EquipmentKind.Spear
                ret = 65
            Case GameLabels.EquipmentKind.Sword
                ret = 70
            Case GameLabels.EquipmentKind.Longspear
                ret = 75
            Case GameLabels.EquipmentKind.Greatsword
                ret = 80
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' 仲間の習得スキル１変更
    ''' </summary>
    Public Sub SetPrimaryWeapon(ByVal id As Integer, ByVal skill_id As Integer)
        ' Level holds the id of the item equipped in the first slot, and 0 means none.
        Dim mn As PlayerSave = FindCharacter(id)

        ' An item already equipped goes back into usable stock through AddFacility before the new
        ' one is set.
        If mn.Level > 0 Then
            'すでに1がセット済みであれば、その分を返却する
            AddFacility(mn.Level)
        End If

        mn.Level = skill_id
        ' IncreaseStock subtracts from the item entry's Energy, so equipping moves one unit from
        ' stock to the member.
        IncreaseStock(skill_id)
    End Sub

    ''' <summary>
    ''' 仲間の習得スキル２変更
    ''' </summary>
    Public Sub SetSecondaryWeapon(ByVal id As Integer, ByVal skill_id As Integer)
        Dim mn As PlayerSave = FindCharacter(id)

        ' Rank plays the same role for the second slot that Level plays for the first.
        If mn.Rank > 0 Then
            AddFacility(mn.Rank)
        End If

        mn.Rank = skill_id
        IncreaseStock(skill_id)
    End Sub

    ''' <summary>
    ''' 仲間のその時点での体力限界値を設定
    ''' </summary>
    Public Sub SetMaxHp(ByVal id As Integer, ByVal value As Integer)
        Dim mn As PlayerSave = FindCharacter(id)

        mn.Turns = value
        ' A Turns value of 0 is raised to 1.
        If mn.Turns = 0 Then
            mn.Turns = 1
        End If
    End Sub

    ''' <summary>
    ''' 仲間の疲労を設定
    ''' </summary>
    Public Sub ApplyRecovery(ByVal id As Integer, ByVal value As Integer)
        Dim mn As PlayerSave = FindCharacter(id)
        ' Gold on a member is the point pool that LearnSkill and UpgradeSkill spend and that
        ' GetLearnableSkills compares against.
        mn.AddGold(value)
    End Sub

    ''' <summary>
    ''' 仲間のＥＸＰを上昇させる
    ''' </summary>
    Public Sub GainExperience(ByVal id As Integer, ByVal p_exp As Integer, Optional ByVal edu As Boolean = True, Optional ByRef c As Collection = Nothing)
        Dim mn As PlayerSave = FindCharacter(id)

        ' Company capacity 16 adds a tenth of the gain per point. Example: capacity 2 and 50 exp
        ' give 50 + Fix(50 * 0.2) = 60.
        If edu = True AndAlso Painter.CompanyState.GetCapacity(16) > 0 Then
            p_exp += Fix(p_exp * (Painter.CompanyState.GetCapacity(16) / 10))
        End If

        ' Stamina holds the member's unspent experience.
        mn.AddStamina(p_exp)
        Dim bf_lv As Integer = mn.Mana
        ' The Mana < 1000 test runs once before the loop; the loop itself only checks the
        ' experience needed.
        If mn.Mana < 1000 Then
            'レベルアップ後EXPの方が大きい場合、レベルアップする
            While (GetExpForLevel(mn.Mana) <= mn.Stamina)
                ' The cost is read before RollStatGains raises Mana, so the old level's cost is
                ' the one paid.
                Dim next_value As Integer = GetExpForLevel(mn.Mana)
                RollStatGains(id)
                mn.SubtractStamina(next_value)
            End While
        End If

        If IsNothing(c) = False Then
            ' s_lv counts every level gained by this call, so one message covers several
            ' level-ups.
            Dim s_lv As Integer = mn.Mana - bf_lv
            If s_lv > 0 Then
                Dim add As New GraphicsHelpers.TextLine(GetCharacterName(id) & "がレベルアップ(+" & s_lv & ")", 0, 0, 300, 20)
                c.Add(add)
            End If
        End If
    End Sub

    Public Sub AddFatigue(ByVal id As Integer, ByVal value As Integer, Optional ByRef c As Collection = Nothing)
        Dim mn As PlayerSave = FindCharacter(id)
        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(id)
        ' Stat19 is the member's perk; only SuperRegen affects this method.
        Dim mn_eve As GameLabels.Perk = pro.Stat19
        With mn
            ' Experience here is the member's fatigue, kept between 0 and 100.
            .AddExperience(value)
            If .Experience > 100 Then
                .Experience = 100
            End If
            ' At 60 or below there is never a faint chance.
            If .Experience > 60 Then
                ' Chance rises faster than linearly: fatigue 76 gives 16^1.25 = 32%, and fatigue
                ' 100 gives about 100%.
                Dim rate As Integer = Fix((.Experience - 60) ^ 1.25)
                Dim exc As Boolean = False
                ' Reaching 100 always triggers a faint, whatever the roll.
                If CommonUtils.NextRandom(1, 100) <= rate OrElse .Experience = 100 Then
                    exc = True
                End If
                '疲労回復チェック
                If exc = True AndAlso mn_eve = GameLabels.Perk.SuperRegen AndAlso .Experience >= 70 AndAlso CommonUtils.NextRandom(1, 100) <= 65 Then
                    exc = False
                    .Experience = 0
                    Dim sub_msg As New GraphicsHelpers.TextLine(GetCharacterName(id) & "は" & Painter.Labels.PerkLabel(mn_eve) & "で疲労がなくなった", 0, 0, 300, 20)
                    If IsNothing(c) = False Then
                        c.Add(sub_msg)
                    End If
                End If

                If exc = True Then
                    ' The faint goes through ApplyStatusEffect, so a faint that is still running
                    ' is not extended.
                    ApplyStatusEffect(.Health, GameLabels.StatusAilment.Fainted)
                End If

                If exc = True AndAlso IsNothing(c) = False Then
                    Dim add As New GraphicsHelpers.TextLine(GetCharacterName(id) & "は疲労で気絶しました", 0, 0, 300, 20)
                    c.Add(add)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' 仲間の習熟品質値を取得
    ''' </summary>
    Public Function GetRank(ByVal id As Integer) As Integer
        Dim ret As Integer = 0
        Dim mn As PlayerSave = FindCharacter(id)
        ' Score counts the visitor requests already completed (see CompleteVisitorRequest).
        ret = mn.Score
        Return ret
    End Function

    ''' <summary>
    ''' 条件クリア確認
    ''' </summary>
    Public Function MeetsRequirement(ByVal cnd As GameLabels.AchievementStat, ByVal c_value As Integer) As Boolean
        Dim ret As Boolean = False

        Select Case cnd
            Case GameLabels.AchievementStat.Dish
                ' Dish only needs a nonzero crew total for c_value; c_value is an id here, not a
                ' threshold.
                If Painter.FleetState.SumCrewAssigned(c_value) > 0 Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.Treasure
                ' Treasure also uses c_value as an id; most of the other kinds compare a total
                ' with c_value as a minimum.
                If Painter.Expedition.IsTreasureFound(c_value) = True Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.Money
                If Painter.CompanyState.Gold >= c_value Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.Profit
                If Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSales) >= c_value Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.TotalSoldCount
                If Painter.WorldState.GetTotalQuantity >= c_value Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.Weapon
                ' A weapon counts if it is in usable stock or is equipped in any member's first
                ' slot.
                If GetStock(c_value) > 0 Then
                    ret = True
                Else
                    ' The loop does not stop at the first match; a later member cannot undo a
                    ' True.
                    For Each mn_d As PlayerSave In memberList
                        With mn_d
                            If .Level = c_value Then
                                ret = True
                            End If
                        End With
                    Next
                End If

            Case GameLabels.AchievementStat.OwnedTileCount
                If Painter.WorldState.CountActive >= c_value Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.TotalOwnedPropertyLevel
                If Painter.WorldState.SumCompletedLevels >= c_value Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.LabyrinthClearCount
                If Painter.Expedition.CountWorkingExplorers >= c_value Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.Laboratory
                If Painter.FleetState.SumModuleBonus >= c_value Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.VisitedIslandCount
                If Painter.WorldState.CountEarning >= c_value Then
                    ret = True
                End If

            Case GameLabels.AchievementStat.TotalPassengerCount
                If Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalPassengers) >= c_value Then
                    ret = True
                End If
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' 仲間の習得可能スキル1覧を取得
    ''' </summary>
    Public Function GetLearnableSkills(ByVal id As Integer) As ArrayList
        Dim ret As New ArrayList

        Dim mn As PlayerSave = FindCharacter(id)
        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(id)
        For Each lta As ItemData In Painter.IslandCatalog.BonusList
            With lta
                Dim sk_id As Integer = .Id
                ' Offers only non-consumable skills the member has not learned yet.
                If .IsConsumable = False AndAlso HasSkill(id, sk_id) = False Then
                    Dim check As Boolean = False
                    ' The learning cost (Slot) must fit in the member's current Gold.
                    If .Slot <= mn.Gold Then
                        check = True
                    End If
                    If check = True Then
                        ' Row, column and blind attacks are hidden first and then shown again only
                        ' for the matching equipment category.
                        Select Case sk_id
                            Case EffectType.RowAttack, EffectType.ColumnAttack, EffectType.BlindAttack
                                check = False
                        End Select
                        ' Sword types get RowAttack, spear types ColumnAttack and bow types
                        ' BlindAttack; any other category never gets these three.
                        Select Case pro.Stat17
                            Case GameLabels.EquipmentKind.Sword, GameLabels.EquipmentKind.Greatsword
                                If sk_id = EffectType.RowAttack Then
                                    check = True
                                End If
                            Case GameLabels.EquipmentKind.Spear, GameLabels.EquipmentKind.Longspear
                                If sk_id = EffectType.ColumnAttack Then
                                    check = True
                                End If
                            Case GameLabels.EquipmentKind.Bow, GameLabels.EquipmentKind.Crossbow
                                If sk_id = EffectType.BlindAttack Then
                                    check = True
                                End If
                        End Select
                    End If

                    'アクティブ・パッシブスキル
                    If check = True Then
                        Dim en As EffectType = sk_id
                        ' Cells: 0 a fixed 0, 1 name, 2 attack (Durability), 3 WP (Rarity), 4 cost
                        ' (Slot), 5 effect text and 6 skill id.
                        Dim add As New Row(6)
                        add.SetText(0, 0)
                        add.SetText(1, .Name)
                        add.SetText(2, .Durability)
                        add.SetText(3, .Rarity)
                        add.SetText(4, .Slot)
                        add.SetText(5, GetEffectDescription(en))
                        add.SetText(6, sk_id)
                        ret.Add(add)
                    End If
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 仲間のスキルUPに必要なBP量を取得する
    ''' </summary>
    Private Function GetSkillUpCost(ByVal id As Integer, ByVal sk_id As Integer, ByVal lv As Integer) As Integer
        Dim ret As Integer = 0

        For Each lta As ResourceTotals In skillList
            With lta
                If .Stone = id AndAlso .Iron = sk_id Then
                    '見つかった
                    Dim sk As ItemData = Painter.IslandCatalog.FindBonus(.Iron)
                    ' Next-level cost is Category times the target level, minus the stored Water
                    ' discount, and never below 0. Example: Category 5, level 3 and Water 4 give
                    ' 11.
                    ret = (sk.Category * lv) - .Water
                    If ret < 0 Then
                        ret = 0
                    End If
                    Exit For
                End If
            End With
        Next

        ' A member who does not know the skill gets cost 0.
        Return ret
    End Function

    ''' <summary>
    ''' Returns fixed text for each effect; any other effect gives "".
    ''' </summary>
    Private Function GetEffectDescription(ByVal sk As EffectType) As String
        Dim ret As String = ""
        Select Case sk
            Case EffectType.BurnAttack
                ret = "モンスターが14％の確率で火傷になる"
            Case EffectType.Drain
                ret = "与えたダメージの25%を回復"
            Case EffectType.BlindAttack
                ret = "モンスターが16％の確率で暗闇になる"
            Case EffectType.MinimumDamage
                ret = "命中したら1+Lv*2のダメージを保障"
            Case EffectType.DeathAttack
                ret = "モンスターが4％の確率で即死する"
            Case EffectType.StaggerAttack
                ret = "モンスターが8％の確率で氷になる"
            Case EffectType.ParalyzeAttack
                ret = "モンスターが12％の確率で麻痺になる"
            Case EffectType.RowAttack
                ret = "最前列のモンスターにダメージ"
            Case EffectType.ColumnAttack
                ret = "後方のモンスターにもダメージ"
            Case EffectType.Critical
                ret = "モンスターに12%の確率で会心攻撃"
            Case EffectType.DeathAttack
                ret = ""
            Case EffectType.Growth
                ret = "(Lv*3)%アップ"
        End Select
        Return ret
    End Function

    Public Function GetSkillName(ByVal sk_id As Integer) As String
        Dim ret As String = ""
        Dim sk As ItemData = Painter.IslandCatalog.FindBonus(sk_id)     '１件のスキル
        ret = sk.Name

        Return ret
    End Function

    ''' <summary>
    ''' ランクアップ可能スキル一覧を取得
    ''' </summary>
    Public Function GetSkillDisplayList(ByVal id As Integer) As ArrayList
        Dim ret As New ArrayList

        Dim mn As PlayerSave = FindCharacter(id)

        For Each lta As ResourceTotals In skillList
            With lta
                ' Lists only the member's skills below level 10, so level 10 is the upgrade cap
                ' shown to the player.
                If .Stone = id AndAlso .Food < 10 Then
                    Dim sk As ItemData = Painter.IslandCatalog.FindBonus(.Iron)
                    ' The affordability test uses Category * (Food + 1) without the Water discount
                    ' that GetSkillUpCost applies for the cost shown in cell 4.
                    If (sk.Category * (.Food + 1)) <= mn.Gold Then
                        'タイプごとにアップ先スキル名称を変える
                        '通常
                        Dim en As EffectType = .Iron
                        Select Case en
                            ' Growth keeps its base attack value; the other branches add Price per
                            ' level to Durability.
                            Case EffectType.Growth
                                Dim add As New Row(6)
                                add.SetText(0, 0)
                                add.SetText(1, sk.Name & " Lv" & (.Food + 1))
                                add.SetText(2, sk.Durability)
                                ' The WP column shows the next level's value with the per-level
                                ' step in brackets. Example: Rarity 5, ItemLevel 2, next level 3
                                ' gives "11(+2)".
                                add.SetText(3, (sk.Rarity + (sk.ItemLevel * (.Food + 1))) & "(+" & sk.ItemLevel & ")")
                                add.SetText(4, GetSkillUpCost(id, .Iron, (.Food + 1)))
                                add.SetText(5, GetEffectDescription(en))
                                add.SetText(6, sk.Id)
                                ret.Add(add)
                            Case EffectType.MinimumDamage
                                Dim add As New Row(6)
                                add.SetText(0, 0)
                                add.SetText(1, sk.Name & " Lv" & (.Food + 1))
                                add.SetText(2, (sk.Durability + (sk.Price * (.Food + 1))) & "(+" & sk.Price & ")")
                                add.SetText(3, (sk.Rarity + (sk.ItemLevel * (.Food + 1))) & "(+" & sk.ItemLevel & ")")
                                add.SetText(4, GetSkillUpCost(id, .Iron, (.Food + 1)))
                                add.SetText(5, GetEffectDescription(en))
                                add.SetText(6, sk.Id)
                                ret.Add(add)
                            Case Else
                                Dim add As New Row(6)
                                add.SetText(0, 0)
                                add.SetText(1, sk.Name & " Lv" & (.Food + 1))
                                add.SetText(2, (sk.Durability + (sk.Price * (.Food + 1))) & "(+" & sk.Price & ")")
                                add.SetText(3, (sk.Rarity + (sk.ItemLevel * (.Food + 1))) & "(+" & sk.ItemLevel & ")")
                                add.SetText(4, GetSkillUpCost(id, .Iron, (.Food + 1)))
                                add.SetText(5, GetEffectDescription(en))
                                add.SetText(6, sk.Id)
                                ret.Add(add)
                        End Select

                    End If
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 追加効果スロットを入れ替える
    ''' </summary>
    Public Sub SwapSlots(ByVal id As Integer, ByVal bk_id As Integer, ByVal af_id As Integer)
        ' Matches members by Health; an id with no member changes nothing.
        For Each lta As PlayerSave In memberList
            With lta
                If .Health = id Then
                    ' Both values are read before either is written, so the swap needs no
                    ' temporary member.
                    Dim bk_v As Integer = .GetBonus(bk_id)
                    Dim af_v As Integer = .GetBonus(af_id)
                    .SetBonus(bk_id, af_v)
                    .SetBonus(af_id, bk_v)
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' 仲間の追加効果スロットの値
    ''' </summary>
    Default Public Property SlotBonus(ByVal id As Integer, ByVal slot As Integer) As Integer
        Get
            ' The class default property, used as world(id, slot). An unknown id reads 0, and a
            ' write to an unknown id does nothing.
            Dim ret As Integer = 0
            For Each lta As PlayerSave In memberList
                With lta
                    If .Health = id Then
                        ret = .GetBonus(slot)
                        Exit For
                    End If
                End With
            Next
            Return ret
        End Get
        Set(ByVal value As Integer)
            For Each lta As PlayerSave In memberList
                With lta
                    If .Health = id Then
                        .SetBonus(slot, value)
                        Exit For
                    End If
                End With
            Next
        End Set
    End Property

    ''' <summary>
    ''' 仲間のスキルのレベルを上げる
    ''' </summary>
    Public Sub UpgradeSkill(ByVal id As Integer, ByVal sk_id As Integer)
        For Each lta As ResourceTotals In skillList
            With lta
                If .Stone = id AndAlso .Iron = sk_id Then
                    Dim sk As ItemData = Painter.IslandCatalog.FindBonus(sk_id)
                    Dim mn As PlayerSave = FindCharacter(id)
                    ' The upgrade is charged only if the member's Gold covers the cost. This
                    ' method applies no level cap; the limit of 10 is applied in
                    ' GetSkillDisplayList.
                    If mn.Gold >= GetSkillUpCost(id, .Iron, .Food + 1) Then
                        mn.SubtractGold(GetSkillUpCost(id, .Iron, .Food + 1))
                        .Food += 1
                        ' Water is cleared once it has been used as the discount for this upgrade.
                        .Water = 0
                    End If
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' 仲間にスキルを習得させる
    ''' </summary>
    Public Sub LearnSkill(ByVal id As Integer, ByVal sk_id As Integer)
        Dim add As New ResourceTotals("王国見聞録Ⅲ")
        Dim new_id As Integer = 0

        '空いている番号を探す
        For no As Integer = 1 To 1000
            Dim found As Boolean = False
            For Each lta As ResourceTotals In skillList
                If lta.Wood = no Then
                    found = True
                    Exit For
                End If
            Next
            If found = False Then
                new_id = no
                Exit For
            End If
        Next

        Dim mn As PlayerSave = FindCharacter(id)
        Dim sk As ItemData = Painter.IslandCatalog.FindBonus(sk_id)
        ' If the member cannot pay Slot, nothing is charged and no record is added.
        If mn.Gold >= sk.Slot Then
            mn.SubtractGold(sk.Slot)
            With add
                .Wood = new_id
                .Stone = id
                .Iron = sk_id
                .Food = 0
            End With
            ' Skills start at level 0, keyed by their new Wood number.
            skillList.Add(add, "ID" & add.Wood)
        End If
    End Sub

    ''' <summary>
    ''' 仲間のスキルのレベルを返す
    ''' </summary>
    Public Function GetSkillLevel(ByVal id As Integer, ByVal sk_id As Integer) As Integer
        Dim ret As Integer = 0

        For Each lta As ResourceTotals In skillList
            With lta
                If .Stone = id AndAlso .Iron = sk_id Then
                    ' Returns 0 both for level 0 and for a skill not learned; HasSkill tells the
                    ' two apart.
                    ret = .Food
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 戦闘で使用するスキルのWPを返す
    ''' </summary>
    Public Function GetSkillWp(ByVal sk_id As Integer, ByVal lv As Integer) As Integer
        Dim ret As Integer = 0

        Dim sk As ItemData = Painter.IslandCatalog.FindBonus(sk_id)     '１件のスキル
        ' Example: Rarity 5, ItemLevel 2 and level 3 give 5 + 6 = 11 WP.
        ret = sk.Rarity + (sk.ItemLevel * lv)

        Return ret
    End Function

    Public Function GetAbilityBonus(ByVal e As Integer) As Integer
        Dim ret As Integer = 0
        ' Any slot outside 0 to 2 returns 0.
        If e >= 0 AndAlso e < slotRates.Count Then
            ret = slotRates(e)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 仲間の能力を取得する
    ''' </summary>
    Public Function BuildSkillDetails(ByVal id As Integer) As Collection
        Dim ret As New Collection

        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(id)
        Dim mn As PlayerSave = FindCharacter(id)
        Dim sk_d As Collection = Painter.IslandCatalog.BonusList

        ' The first three rows describe the bonus slots with their trigger rate; the catalog skill
        ' rows follow.
        For i As Integer = 0 To 2
            Dim add As New Row(2)
            add.SetText(0, "追加効果" & (i + 1) & " 発動" & GetAbilityBonus(i) & "% ")
            ' A slot value above 0 is a skill id. The row shows its level, attack and WP; Growth
            ' keeps its base attack.
            If mn.GetBonus(i) > 0 Then
                add.SetText(0, add.GetText(0) & GetSkillName(mn.GetBonus(i)) & " Lv" & GetSkillLevel(id, mn.GetBonus(i)))
                Dim sk As ItemData = Painter.IslandCatalog.FindBonus(mn.GetBonus(i))
                If sk.Id = EffectType.Growth Then
                    add.SetText(1, "攻撃力 " & sk.Durability & " WP " & (sk.Rarity + (sk.ItemLevel * GetSkillLevel(id, mn.GetBonus(i)))))
                Else
                    add.SetText(1, "攻撃力 " & (sk.Durability + (sk.Price * GetSkillLevel(id, mn.GetBonus(i)))) & " WP " & (sk.Rarity + (sk.ItemLevel * GetSkillLevel(id, mn.GetBonus(i)))))
                End If
            Else
                add.SetText(0, add.GetText(0) & "未設定")
            End If
            ret.Add(add)
        Next


        ' One row per non-consumable catalog skill: learned skills show their level and next cost,
        ' and unlearned ones show their learning cost.
        For Each lta As ItemData In sk_d
            With lta
                '獲得済みかつアクティヴ・スキルでない
                If .IsConsumable = False Then
                    Dim comp As Boolean = False
                    If comp = False Then
                        Dim add As New Row(2)
                        Dim check As Boolean = True
                        '獲得可能になった
                        If HasSkill(id, .Id) = True Then
                            add.SetText(0, GetSkillName(.Id))
                            add.SetText(1, "Lv" & GetSkillLevel(id, .Id))
                            ' At level 10 or above the next-cost cell is left blank, which matches
                            ' the cap in GetSkillDisplayList.
                            If GetSkillLevel(pro.Stat0, .Id) < 10 Then
                                add.SetText(2, "NextLv " & GetSkillUpCost(id, .Id, GetSkillLevel(id, .Id) + 1) & "BP")
                            Else
                                add.SetText(2, "")
                            End If
                        Else
                            '追加で条件チェック
                            '戦闘補正スキル（モンスター、特定部位）
                            Select Case .Id
                                ' The same equipment-category filter as GetLearnableSkills, but
                                ' without the cost check; learnable skills appear even when the
                                ' member cannot pay.
                                Case EffectType.RowAttack, EffectType.ColumnAttack, EffectType.BlindAttack
                                    check = False
                            End Select

                            Select Case pro.Stat17
                                Case GameLabels.EquipmentKind.Sword, GameLabels.EquipmentKind.Greatsword
                                    If .Id = EffectType.RowAttack Then
                                        check = True
                                    End If
                                Case GameLabels.EquipmentKind.Spear, GameLabels.EquipmentKind.Longspear
                                    If .Id = EffectType.ColumnAttack Then
                                        check = True
                                    End If
                                Case GameLabels.EquipmentKind.Bow, GameLabels.EquipmentKind.Crossbow
                                    If .Id = EffectType.BlindAttack Then
                                        check = True
                                    End If
                            End Select

                            If check = True Then
                                '条件をクリア済み
                                add.SetText(0, GetSkillName(.Id))
                                add.SetText(1, "")
                                add.SetText(2, .Slot & "BP必要")
                            End If
                        End If

                        If check = True Then
                            ret.Add(add)
                        End If

                    End If

                End If
            End With
        Next

        Return ret
    End Function

    Public Function HasSkill(ByVal id As Integer, ByVal sk_id As Integer) As Boolean
        Dim ret As Boolean = False

        For Each lta As ResourceTotals In skillList
            With lta
                If .Stone = id AndAlso .Iron = sk_id Then
                    ret = True
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' スキルの忘却処理
    ''' </summary>
    Public Sub ResetSkillProgress(ByVal mn_id As Integer, ByVal s_id As Integer)
        For Each lta As ResourceTotals In skillList
            With lta
                If .Stone = mn_id AndAlso .Iron = s_id Then
                    ' Each call adds 4 to Water, which GetSkillUpCost subtracts from the next
                    ' upgrade cost until UpgradeSkill clears it.
                    .AddWater(4)
                    Exit For
                End If
            End With
        Next
    End Sub

    Public Function GetSkillRemovalOptions(ByVal id As Integer, ByVal eqp As Integer) As ArrayList
        Dim ret As New ArrayList

        Dim mn As PlayerSave = FindCharacter(id)

        ' When the slot already holds a skill, the list starts with a remove row that carries
        ' skill id 0 in cell 5.
        If mn.GetBonus(eqp) > 0 Then
            Dim add As New Row(5)
            With add
                .SetText(0, 0)
                .SetText(1, "追加効果をはずす")
                .SetText(5, 0)
            End With
            ret.Add(add)
        End If

        For Each lta As ResourceTotals In skillList
            With lta
                If .Stone = id Then

                    Dim check As Boolean = False      '既に付いていないかチェック
                    ' Skills already in any of the three slots are left out, so one skill can
                    ' never fill two slots through this list.
                    For i As Integer = 0 To 2
                        If mn.GetBonus(i) = .Iron Then
                            check = True
                            Exit For
                        End If
                    Next

                    If check = False Then
                        Dim skl As ItemData = Painter.IslandCatalog.FindBonus(.Iron)     '１件のスキル
                        Dim se As EffectType = .Iron       '発動効果
                        ' Growth and MinimumDamage show base attack; other skills add Price per
                        ' level. WP always grows with level.
                        If se = EffectType.Growth Then
                            Dim add As New Row(5)
                            add.SetText(0, 0)
                            add.SetText(1, skl.Name & " Lv" & .Food)
                            add.SetText(2, skl.Durability)
                            add.SetText(3, skl.Rarity + (skl.ItemLevel * .Food))
                            add.SetText(4, GetEffectDescription(se))
                            add.SetText(5, skl.Id)
                            ret.Add(add)
                        ElseIf se = EffectType.MinimumDamage Then
                            Dim add As New Row(5)
                            add.SetText(0, 0)
                            add.SetText(1, skl.Name & " Lv" & .Food)
                            add.SetText(2, skl.Durability)
                            add.SetText(3, skl.Rarity + (skl.ItemLevel * .Food))
                            add.SetText(4, GetEffectDescription(se))
                            add.SetText(5, skl.Id)
                            ret.Add(add)
                        Else
                            Dim add As New Row(5)
                            add.SetText(0, 0)
                            add.SetText(1, skl.Name & " Lv" & .Food)
                            add.SetText(2, skl.Durability + (skl.Price * .Food))
                            add.SetText(3, skl.Rarity + (skl.ItemLevel * .Food))
                            add.SetText(4, GetEffectDescription(se))
                            add.SetText(5, skl.Id)
                            ret.Add(add)
                        End If
                    End If
                End If
            End With
        Next

        Return ret
    End Function

    Public Sub SetSlotSkill(ByVal id As Integer, ByVal eqp As Integer, ByVal sk As Integer)
        Dim mn As PlayerSave = FindCharacter(id)
        mn.SetBonus(sk, eqp)

    End Sub

#End Region

#Region "道具"

    ''' <summary>
    ''' 所持道具を売却する
    ''' </summary>
    Public Sub UseItem(ByVal type As GameLabels.ItemCondition, ByVal id As Integer, ByVal num As Integer)
        ' Turns held goods into workshop levels of the item's grade (Duration or TaxRate). The
        ' count must be covered, or nothing happens.
        Select Case type
            Case GameLabels.ItemCondition.BrokenItem
                Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)
                If GetSecondaryStock(id) >= num Then
                    ReduceSecondaryStock(id, num)
                    ' Broken items give half the amount, rounded down. Example: TimeLimit 5 and 3
                    ' units give (5 \ 2) * 3 = 6.
                    Painter.CompanyState.AddWorkshopLevel(pro.Duration, (pro.TimeLimit \ 2) * num)
                End If
            Case GameLabels.ItemCondition.Item
                Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)
                If GetStock(id) >= num Then
                    ' IncreaseStock subtracts num from the item's usable stock, so intact items
                    ' give their full TimeLimit per unit.
                    IncreaseStock(id, num)
                    Painter.CompanyState.AddWorkshopLevel(pro.Duration, (pro.TimeLimit) * num)
                End If
            Case GameLabels.ItemCondition.Medicine
                Dim prd As ShopRecord = Painter.IslandCatalog.FindCutscene(id)
                If GetCraftStock(id) >= num Then
                    ReduceCraftStock(id, num)
                    ' Crafted items come from recipe stock and give VendorLevel per unit at grade
                    ' TaxRate.
                    Painter.CompanyState.AddWorkshopLevel(prd.TaxRate, (prd.VendorLevel) * num)
                End If
        End Select
    End Sub

    Private Function BuildItemRow(ByRef lta As VitalStats, ByVal t As GameLabels.ItemCondition) As Row
        ' Cells: 0 name, 1 grade and yield, 2 count, 3 research progress, 4 to 9 step buttons, 10
        ' a 0, 11 the condition kind and 12 the item id.
        Dim add As New Row(12)
        With lta
            Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
            add.SetText(3, .Fatigue)
            add.SetText(4, "<<")
            add.SetText(5, "<<")
            add.SetText(6, "<<")
            add.SetText(7, ">>")
            add.SetText(8, ">>")
            add.SetText(9, ">>")
            add.SetText(10, 0)
            add.SetText(12, .Hp)
            add.SetText(11, t)

            Select Case t
                Case GameLabels.ItemCondition.BrokenItem
                    add.SetText(0, "壊れた" & pro.QuestTitle)
                    add.SetText(1, Painter.Labels.ResourceGradeLabel(pro.Duration) & (pro.TimeLimit \ 2) & "個")
                    add.SetText(2, .Morale)
                Case GameLabels.ItemCondition.Item
                    add.SetText(0, pro.QuestTitle)
                    add.SetText(1, Painter.Labels.ResourceGradeLabel(pro.Duration) & (pro.TimeLimit) & "個")
                    ' The count column shows broken stock (Morale) for BrokenItem rows and usable
                    ' stock (Energy) for Item rows.
                    add.SetText(2, .Energy)
            End Select
            ' Grades 0 to 4 each get their own colour for the yield cell; any other grade gets
            ' none.
            Select Case pro.Duration
                Case 0
                    add.SetAltText(1, "ff00ff")
                Case 1
                    add.SetAltText(1, "00ff00")
                Case 2
                    add.SetAltText(1, "00ffff")
                Case 3
                    add.SetAltText(1, "c0c0c0")
                Case 4
                    add.SetAltText(1, "ffd700")
            End Select
        End With

        Return add
    End Function

    Public Function GetItemList() As ArrayList
        Dim ret As New ArrayList

        ' The nested loops fix the order: broken goods by id 101 to 280, then usable goods by id
        ' 101 to 280, then materials by catalog order, then crafted items 1 to 35. Ids outside
        ' these ranges never appear.
        Dim counter As Integer = 101
        'まず破壊ステッカー
        Do
            For Each lta As VitalStats In itemList
                With lta
                    If .Hp = counter Then
                        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                        ' Stage 1 marks a material; materials are left out of the two goods
                        ' passes.
                        If pro.Stage <> 1 AndAlso .Morale > 0 Then
                            ret.Add(BuildItemRow(lta, GameLabels.ItemCondition.BrokenItem))
                        End If
                        Exit For
                    End If
                End With
            Next
            counter += 1
        Loop While counter <= 280

        '次に品物
        counter = 101
        Do
            For Each lta As VitalStats In itemList
                With lta
                    If .Hp = counter Then
                        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                        If pro.Stage <> 1 AndAlso .Energy > 0 Then
                            ret.Add(BuildItemRow(lta, GameLabels.ItemCondition.Item))
                        End If
                        Exit For
                    End If
                End With
            Next
            counter += 1
        Loop While counter <= 280

        '次に素材
        counter = 1
        Do
            For Each lta As VitalStats In itemList
                With lta
                    ' Materials are ordered by catalog Difficulty from 1 to 90 rather than by id.
                    Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                    If pro.Difficulty = counter Then
                        If pro.Stage = 1 AndAlso .Energy > 0 Then
                            ret.Add(BuildItemRow(lta, GameLabels.ItemCondition.Item))
                        End If
                        ' The pass stops at the first entry with this Difficulty, even one that is
                        ' not shown.
                        Exit For
                    End If
                End With
            Next
            counter += 1
        Loop While counter <= 90

        '次にリソース
        counter = 1
        Do
            For Each lta As StatusFlags In recipeList
                With lta
                    If .Strength = counter Then
                        Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(.Strength)
                        If .Agility > 0 Then
                            Dim add As New Row(12)
                            add.SetText(0, pro.ShopName)
                            add.SetText(1, Painter.Labels.ResourceGradeLabel(pro.TaxRate) & (pro.VendorLevel) & "個")
                            add.SetText(2, .Agility)
                            add.SetText(3, 0)
                            add.SetText(4, "<<")
                            add.SetText(5, "<<")
                            add.SetText(6, "<<")
                            add.SetText(7, ">>")
                            add.SetText(8, ">>")
                            add.SetText(9, ">>")
                            add.SetText(10, 0)
                            ' Crafted rows carry 3 in cell 11 in place of an ItemCondition value,
                            ' and their colour cell is set to empty text.
                            add.SetText(11, 3)
                            add.SetText(12, .Strength)
                            Select Case pro.TaxRate
                                Case 0
                                    add.SetAltText(1, "")
                                Case 1
                                    add.SetAltText(1, "")
                                Case 2
                                    add.SetAltText(1, "")
                                Case 3
                                    add.SetAltText(1, "")
                                Case 4
                                    add.SetAltText(1, "")
                            End Select
                            ret.Add(add)
                        End If
                        Exit For
                    End If
                End With
            Next
            counter += 1
        Loop While counter <= 35
        Return ret
    End Function

    Public Sub BuildFacility(ByVal id As Integer)
        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)

        ' Repair uses up TimeLimit workshop levels of the item's grade, the Create cost in gold
        ' and one broken unit, and adds one usable unit. CanBuild checks the same level and gold.
        Painter.CompanyState.RemoveWorkshopLevel(pro.Duration, pro.TimeLimit)               '持っている分を返却
        Painter.CompanyState.RemoveGold(GetCost(GameLabels.ActionKind.Create, id), True)
        ReduceSecondaryStock(id)
        AddFacility(id)
    End Sub

    Public Sub UpgradeFacility(ByVal id As Integer)
        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)

        ' Upgrading needs twice the workshop levels and the Renovate cost, takes no broken unit,
        ' and adds one usable unit; CanUpgrade checks the same amounts.
        Painter.CompanyState.RemoveWorkshopLevel(pro.Duration, (pro.TimeLimit * 2))         '持っている分を返却
        Painter.CompanyState.RemoveGold(GetCost(GameLabels.ActionKind.Renovate, id), True)  '現在の研究ＮＯを消す
        AddFacility(id)
    End Sub

    Public Function CanBuild(ByVal id As Integer) As Boolean
        Dim ret As Boolean = False

        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)

        If Painter.CompanyState.GetWorkshopLevel(pro.Duration) >= pro.TimeLimit AndAlso GetCost(GameLabels.ActionKind.Create, id) <= Painter.CompanyState.Gold Then
            ret = True
        End If

        Return ret
    End Function

    Public Function CanUpgrade(ByVal id As Integer) As Boolean
        Dim ret As Boolean = False

        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)

        If Painter.CompanyState.GetWorkshopLevel(pro.Duration) >= (pro.TimeLimit * 2) AndAlso Painter.CompanyState.Gold >= GetCost(GameLabels.ActionKind.Renovate, id) Then
            ret = True
        End If

        Return ret
    End Function

    Public Function GetCost(ByVal en As GameLabels.ActionKind, ByVal prd As Integer) As Integer
        Dim ret As Integer = 0

        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(prd)
        If en = GameLabels.ActionKind.Create Then
            ' Example: Reward 10 and Duration 1 give 100 * 50 + 4 * 5000 = 25000. Renovate doubles
            ' both terms, giving 50000; other action kinds give 0.
            ret = (pro.Reward ^ 2) * 50 + (pro.Duration + 1) ^ 2 * 5000
        ElseIf en = GameLabels.ActionKind.Renovate Then
            ret = (pro.Reward ^ 2) * 100 + (pro.Duration + 1) ^ 2 * 10000
        End If

        Return ret
    End Function

    Public Function GetBuildMenu(ByVal s_id As Integer) As ArrayList
        Dim ret As New ArrayList

        ' The slot's Value7 caps the grade: only goods with Duration below it are offered.
        Dim yut As ExtendedCounters = Painter.WorldState.FindSlot(s_id)

        For Each lta As VitalStats In itemList
            With lta
                ' Only items with broken stock are listed, since building repairs a broken unit.
                If .Morale > 0 Then
                    Dim add As New Row(9)
                    Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                    Dim check As Boolean = False
                    ' Stage must be above 1, so materials are excluded.
                    If pro.Stage > 1 AndAlso pro.Duration < yut.Value7 Then
                        check = True
                    End If
                    If check = True Then
                        add.SetText(0, 0)
                        add.SetText(1, pro.QuestTitle)
                        add.SetText(2, Painter.Labels.EquipmentKindLabel(pro.Stage))
                        add.SetText(3, pro.Reward)
                        add.SetText(4, .Energy)
                        add.SetText(5, .Morale)
                        If .IsAlive = True Then
                            add.SetText(6, "発明済")
                        Else
                            add.SetText(6, "未発明")
                        End If
                        add.SetText(7, Painter.Labels.ResourceGradeLabel(pro.Duration) & pro.TimeLimit)
                        ' Requirement and cost cells turn red when the company lacks workshop
                        ' levels or gold. Otherwise the requirement gets its grade colour.
                        If Painter.CompanyState.GetWorkshopLevel(pro.Duration) < pro.TimeLimit Then
                            add.SetAltText(7, "ff0000")
                        Else
                            Select Case pro.Duration
                                Case 0
                                    add.SetAltText(7, "ff00ff")
                                Case 1
                                    add.SetAltText(7, "00ff00")
                                Case 2
                                    add.SetAltText(7, "00ffff")
                                Case 3
                                    add.SetAltText(7, "c0c0c0")
                                Case 4
                                    add.SetAltText(7, "ffd700")
                            End Select
                        End If
                        Dim p_gt As Integer = GetCost(GameLabels.ActionKind.Create, .Hp)
                        add.SetText(8, p_gt)
                        If Painter.CompanyState.Gold < p_gt Then
                            add.SetAltText(8, "ff0000")
                        End If
                        add.SetText(9, .Hp)
                        ret.Add(add)
                    End If
                End If
            End With
        Next
        If ret.Count > 0 Then
            Dim lsg As New ColumnSortState
            ' Rows are sorted on column 8, the gold cost.
            lsg.ToggleSortColumn(8)
            CommonUtils.SortArrayList(ret, lsg)           '並び変え
        End If

        Return ret
    End Function

    Public Function GetFacilityKind(ByVal i_id As Integer) As GameLabels.WeaponGroup
        Dim ret As GameLabels.WeaponGroup = 0
        ' Finds the first gate whose Value2 is the given id and returns its Value3 as the weapon
        ' group; 0 if none matches.
        For Each lta As ThreeIntRecord In Painter.IslandCatalog.GateList
            With lta
                If .Value2 = i_id Then
                    ret = .Value3
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    Public Function GetUpgradeMenu(ByVal s_id As Integer) As ArrayList
        Dim ret As New ArrayList

        Dim yut As ExtendedCounters = Painter.WorldState.FindSlot(s_id)

        For Each lta As VitalStats In itemList
            With lta
                ' Only items with a discovered recipe (IsAlive) can be upgraded.
                If .IsAlive = True Then
                    Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                    Dim it As GameLabels.WeaponGroup = GetFacilityKind(yut.Value2)
                    Dim check As Boolean = False
                    Dim tp As GameLabels.EquipmentKind = pro.Stage
                    ' The slot's group must match the item's equipment kind, and its Value7 must
                    ' exceed the item grade. Kinds not listed, such as materials, are never
                    ' offered.
                    Select Case tp
                        Case GameLabels.EquipmentKind.Sword, GameLabels.EquipmentKind.Greatsword
                            If it = GameLabels.WeaponGroup.SwordAndGreatsword AndAlso pro.Duration < yut.Value7 Then
                                check = True
                            End If
                        Case GameLabels.EquipmentKind.Spear, GameLabels.EquipmentKind.Longspear
                            If it = GameLabels.WeaponGroup.SpearAndLongspear AndAlso pro.Duration < yut.Value7 Then
                                check = True
                            End If
                        Case GameLabels.EquipmentKind.Bow, GameLabels.EquipmentKind.Crossbow
                            If it = GameLabels.WeaponGroup.BowAndCrossbow AndAlso pro.Duration < yut.Value7 Then
                                check = True
                            End If
                        Case GameLabels.EquipmentKind.Clothes, GameLabels.EquipmentKind.Armor, GameLabels.EquipmentKind.HeavyArmor
                            If it = GameLabels.WeaponGroup.ClothesAndArmor AndAlso pro.Duration < yut.Value7 Then
                                check = True
                            End If
                    End Select
                    If check = True Then
                        Dim add As New Row(8)
                        add.SetText(0, 0)
                        add.SetText(1, pro.QuestTitle)
                        add.SetText(2, Painter.Labels.EquipmentKindLabel(pro.Stage))
                        add.SetText(3, pro.Reward)
                        add.SetText(4, .Energy)
                        add.SetText(5, .Morale)
                        ' Shows the doubled workshop requirement that UpgradeFacility spends.
                        add.SetText(6, Painter.Labels.ResourceGradeLabel(pro.Duration) & (pro.TimeLimit * 2))
                        If Painter.CompanyState.GetWorkshopLevel(pro.Duration) < pro.TimeLimit * 2 Then
                            add.SetAltText(6, "ff0000")
                        Else
                            Select Case pro.Duration
                                Case 0
                                    add.SetAltText(6, "ff00ff")
                                Case 1
                                    add.SetAltText(6, "00ff00")
                                Case 2
                                    add.SetAltText(6, "00ffff")
                                Case 3
                                    add.SetAltText(6, "c0c0c0")
                                Case 4
                                    add.SetAltText(6, "ffd700")
                            End Select
                        End If
                        Dim p_gt As Integer = GetCost(GameLabels.ActionKind.Renovate, .Hp)
                        add.SetText(7, p_gt)
                        If Painter.CompanyState.Gold < p_gt Then
                            add.SetAltText(7, "ff0000")
                        End If
                        add.SetText(8, .Hp)
                        ret.Add(add)
                    End If

                End If
            End With
        Next

        If ret.Count > 0 Then
            Dim lsg As New ColumnSortState
            ' Rows are sorted on column 7, the gold cost.
            lsg.ToggleSortColumn(7)           '並び変え
            CommonUtils.SortArrayList(ret, lsg)           '並び変え
        End If

        Return ret
    End Function

    Public Function HasActiveProjects() As Boolean
        Dim ret As Boolean = False

        For Each lta As VitalStats In itemList
            With lta
                ' True as soon as any item has broken stock, which is the condition GetBuildMenu
                ' lists by.
                If .Morale > 0 Then
                    ret = True
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    Public Function HasCompletedResearch() As Boolean
        Dim ret As Boolean = False

        For Each lta As VitalStats In itemList
            With lta
                ' True as soon as any item has a discovered recipe, which is the condition
                ' GetUpgradeMenu lists by.
                If .IsAlive = True Then
                    ret = True
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function
#End Region

#Region "リソース"

    ''' <summary>
    ''' 生産可能なリソースを取得
    ''' </summary>
    Public Function GetCraftMenu() As ArrayList
        Dim ret As New ArrayList
        ' Recipe ids are scanned from 1 to 35 so the menu keeps id order.
        Dim td As Integer = 1

        Do
            For Each lta As StatusFlags In recipeList
                With lta
                    If .Strength = td Then
                        ' Recipes not yet unlocked stop the search for this id without adding a
                        ' row.
                        If .IsShielded = False Then
                            Exit For
                        End If
                        Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(.Strength)
                        ' The catalog Stock value must be below 10, and each nonzero ingredient id
                        ' (Discount, MinLevel, MaxLevel) needs usable stock above 0.
                        If pro.Stock < 10 AndAlso (pro.Discount = 0 OrElse GetStock(pro.Discount) > 0) AndAlso _
                            (pro.MinLevel = 0 OrElse GetStock(pro.MinLevel) > 0) AndAlso (pro.MaxLevel = 0 OrElse GetStock(pro.MaxLevel) > 0) Then
                            Dim add As New Row(7)
                            add.SetText(0, 0)
                            add.SetText(1, GetRecipeName(.Strength))
                            add.SetText(2, pro.RestockTime)
                            add.SetText(3, .Agility)
                            add.SetText(4, GetEffectText(.Strength))
                            add.SetText(5, .Strength)
                            ret.Add(add)
                        End If
                        Exit For
                    End If
                End With
            Next
            td += 1
        Loop While td <= 35

        Return ret
    End Function

    ''' <summary>
    ''' 作成可能な素材（Toolのみ）を取得する
    ''' </summary>
    Public Function GetMaterialMenu() As ArrayList
        Dim ret As New ArrayList
        Dim td As Integer = 1

        Do
            For Each lta As VitalStats In itemList
                With lta
                    If .Hp = td Then
                        ' Items with no stock, or with research already at 100, end the search for
                        ' this id.
                        If .Energy <= 0 OrElse .Fatigue >= 100 Then
                            Exit For
                        End If
                        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                        ' Only materials (Stage 1) are listed; cell 4 carries the grade plus 1 as
                        ' a sort key.
                        If pro.Stage = 1 Then     '本ToolのＩＤからマッチする方を生産
                            Dim add As New Row(5)
                            add.SetText(0, 0)
                            add.SetText(1, GetItemName(.Hp))               '品物名称
                            add.SetText(2, .Fatigue)                    '達成度
                            add.SetText(3, .Energy)                    '所持数
                            add.SetText(4, pro.Duration + 1)             '整理順
                            add.SetText(5, .Hp)                    '品物ID
                            ret.Add(add)
                        End If
                        Exit For
                    End If
                End With
            Next
            td += 1
        Loop While td <= 90

        Return ret
    End Function

    ''' <summary>
    ''' 生産達成済みリソースの達成値を取得
    ''' </summary>
    Public Function GetResearchProgress(ByVal id As Integer) As Integer
        Dim ret As Integer = 0
        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ' Fatigue holds research progress from 0 to 100; an item with no entry gives
                    ' 0.
                    ret = .Fatigue
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

#End Region

#Region "研究成果"

    ''' <summary>
    ''' 開発許可を与える
    ''' </summary>
    Public Sub AddProxyTask(ByVal mem_id As Integer, ByVal prd_id As Integer)
        Dim add As New ProxyTask("王国見聞録Ⅲ")
        With add
            .MemberId = mem_id
            .ProductId = prd_id
            Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(prd_id)
            ' Task length is drawn from NextRandom(3, 2 * Duration + 4); Duration 2 gives bounds 3
            ' and 8.
            .TurnsNeeded = CommonUtils.NextRandom(3, (pro.Duration * 2) + 4)
            .Progress = 0
            ' Starting a task uses up one upgrade level of the product's grade.
            Painter.CompanyState.RemoveUpgradeLevel(pro.Duration, 1)
        End With
        ' Keyed by member: adding a second task for the same member raises a duplicate-key error,
        ' so IsProxyFree should be checked first.
        proxyList.Add(add, "ID" & add.MemberId)
    End Sub

    Public Function IsProxyFree(ByVal id As Integer) As Boolean
        Dim ret As Boolean = True

        '研究成果は得られているか
        For Each lta As ProxyTask In proxyList
            With lta
                If .MemberId = id Then
                    ret = False
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function


    ''' <summary>
    ''' 品目開発の自己資金開発条件が満たされているか
    ''' </summary>
    Public Function HasStock(ByVal prd As Integer) As Boolean
        Dim ret As Boolean = False
        Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(prd)

        ' Reads the company's default property for the product's grade; any positive value counts.
        If Painter.CompanyState(pro.Duration) > 0 Then
            ret = True
        End If

        Return ret
    End Function

#End Region

#Region "在庫"

    Public Sub AddFacility(ByVal id As Integer, Optional ByVal num As Integer = 1)
        Dim ret As Boolean = False
        For Each lta As VitalStats In itemList
            With lta
                ' Adds to usable stock (Energy) of an existing entry, or creates an entry with
                ' that stock.
                If .Hp = id Then
                    .AddEnergy(num)
                    ret = True
                    Exit For
                End If
            End With
        Next
        '無かったら新規追加
        If ret = False Then
            Dim add As New VitalStats("王国見聞録Ⅲ")
            With add
                .Hp = id
                .Energy = num
            End With
            itemList.Add(add, "ID" & add.Hp)
        End If
    End Sub

    ''' <summary>
    ''' 壊れた品物を追加する（修理するまで使えない）
    ''' </summary>
    Public Sub AddBrokenItem(ByVal id As Integer, Optional ByVal num As Integer = 1)
        Dim ret As Boolean = False
        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ' Adds to broken stock (Morale), or creates an entry that holds only broken
                    ' units.
                    .Morale += num
                    ret = True
                    Exit For
                End If
            End With
        Next
        '無かったら新規追加
        If ret = False Then
            Dim add As New VitalStats(Painter.GameTitle)
            With add
                .Hp = id
                .Morale = num
            End With
            itemList.Add(add, "ID" & add.Hp)
        End If
    End Sub

    Public Sub UnlockFacility(ByVal id As Integer)
        Dim ret As Boolean = False
        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ' Marks the recipe as discovered (IsAlive), creating an entry with no stock if
                    ' needed.
                    .IsAlive = True
                    ret = True
                    Exit For
                End If
            End With
        Next
        '無かったら新規追加
        If ret = False Then
            Dim add As New VitalStats("王国見聞録Ⅲ")
            With add
                .Hp = id
                .IsAlive = True
            End With
            itemList.Add(add, "ID" & id)
        End If
    End Sub

    Public Sub IncreaseStock(ByVal id As Integer, Optional ByVal num As Integer = 1)
        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ' Subtracts num from the item's Energy. An id with no entry, for example an
                    ' unused ingredient id of 0, changes nothing.
                    .SubtractEnergy(num)
                    Exit For
                End If
            End With
        Next
    End Sub

    Public Sub ReduceSecondaryStock(ByVal id As Integer, Optional ByVal num As Integer = 1)
        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ' Subtracts from broken stock; an id with no entry changes nothing.
                    .SubtractMorale(num)
                    Exit For
                End If
            End With
        Next
    End Sub

    Public Function CountUnlocked() As Integer
        Dim ret As Integer = 0

        For Each lta As VitalStats In itemList
            With lta
                ' Counts discovered recipes, whatever the stock.
                If .IsAlive = True Then
                    ret += 1
                End If
            End With
        Next

        Return ret
    End Function

    Public Function CountByKind(ByVal kind As GameLabels.WeaponGroup) As Integer
        Dim ret As Integer = 0

        For Each lta As VitalStats In itemList
            With lta
                If .IsAlive = True Then
                    Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                    Dim tp As GameLabels.EquipmentKind = pro.Stage
                    Select Case kind
                        ' The all-items group counts every discovered recipe; each other group
                        ' counts its equipment kinds.
                        Case GameLabels.WeaponGroup.全て
                            ret += 1
                        Case GameLabels.WeaponGroup.SwordAndGreatsword
                            If tp = GameLabels.EquipmentKind.Sword Or tp = GameLabels.EquipmentKind.Greatsword Then
                                ret += 1
                            End If
                        Case GameLabels.WeaponGroup.SpearAndLongspear
                            If tp = GameLabels.EquipmentKind.Spear Or tp = GameLabels.EquipmentKind.Longspear Then
                                ret += 1
                            End If
                        Case GameLabels.WeaponGroup.BowAndCrossbow
                            If tp = GameLabels.EquipmentKind.Bow Or tp = GameLabels.EquipmentKind.Crossbow Then
                                ret += 1
                            End If
                        Case GameLabels.WeaponGroup.ClothesAndArmor
                            If tp = GameLabels.EquipmentKind.Clothes Or tp = GameLabels.EquipmentKind.Armor Or tp = GameLabels.EquipmentKind.HeavyArmor Then
                                ret += 1
                            End If
                    End Select
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 研究を進める
    ''' </summary>
    Public Sub ProgressResearch(ByVal id As Integer, ByVal value As Integer, ByRef c As Collection)
        ' Each research step uses up one usable unit of the item before progress is added.
        IncreaseStock(id, 1)

        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)
                    ' Higher grades progress more slowly: value 50 at Duration 1 adds 25.
                    value \= (pro.Duration + 1)
                    .AddFatigue(value)
                    ' Progress is capped at 100. Completing research may unlock recipes that use
                    ' this item as an ingredient.
                    If .Fatigue >= 100 Then
                        Dim add As New GraphicsHelpers.TextLine(pro.QuestTitle & "の研究が終わりました", 0, 0, 300, 20)
                        ' c must be a Collection here; a missing one would fail at this Add.
                        c.Add(add)
                        .Fatigue = 100
                        CheckCraftUnlocks(.Hp, c)
                    Else
                        Dim add As New GraphicsHelpers.TextLine(pro.QuestTitle & "の研究が" & .Fatigue & "％になりました(+" & value & ")", 0, 0, 300, 20)
                        c.Add(add)
                    End If
                    ' Runs after every step, because discovery thresholds sit below 100.
                    CheckRecipeDiscovery(.Hp, c)
                    Exit For
                End If
            End With
        Next
    End Sub

    Public Function CountCompletedResearch() As Integer
        Dim ret As Integer = 0

        For Each lta As VitalStats In itemList
            With lta
                If .Fatigue >= 100 Then
                    ret += 1
                End If
            End With
        Next

        Return ret
    End Function

    Public Function IsRecipeKnown(ByVal id As Integer) As Boolean
        Dim ret As Boolean = False

        For Each lta As StatusFlags In recipeList
            With lta
                If .Strength = id Then
                    ' Returns the recipe's IsShielded flag, which marks it as craftable; an id
                    ' with no entry gives False.
                    ret = .IsShielded
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 研究完了により作成可能になったレシピを解放する
    ''' </summary>
    Public Sub CheckCraftUnlocks(ByVal id As Integer, ByRef c As Collection)
        Dim recipes As Collection = Painter.IslandCatalog.CutsceneList

        For Each lta As ShopRecord In recipes
            With lta
                If IsRecipeKnown(.ShopId) = False Then
                    ' Only recipes that use the finished item as one of their up to three
                    ' ingredients are checked.
                    If .Discount = id OrElse .MinLevel = id OrElse .MaxLevel = id Then
                        Dim check As Boolean = True
                        ' Each nonzero ingredient must be fully researched. Example: ingredients
                        ' at 100 and 80 keep the recipe locked until the second reaches 100.
                        If .Discount > 0 AndAlso GetResearchProgress(.Discount) < 100 Then
                            check = False
                        End If
                        If .MinLevel > 0 AndAlso GetResearchProgress(.MinLevel) < 100 Then
                            check = False
                        End If
                        If .MaxLevel > 0 AndAlso GetResearchProgress(.MaxLevel) < 100 Then
                            check = False
                        End If
                        If check = True Then
                            UnlockRecipe(.ShopId)
                            Dim add As New GraphicsHelpers.TextLine(.ShopName & "を作成できるようになりました", 0, 0, 300, 20)
                            c.Add(add)
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns IsAlive, the discovered flag; an id with no entry gives False.
    ''' </summary>
    Public Function IsBuilt(ByVal id As Integer) As Boolean
        Dim ret As Boolean = False

        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ret = .IsAlive
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Reads the same IsAlive flag as IsBuilt.
    ''' </summary>
    Public Function IsResearched(ByVal id As Integer) As Boolean
        Dim ret As Boolean = False

        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ret = .IsAlive
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 研究の進み具合からレシピを発見する
    ''' </summary>
    Public Sub CheckRecipeDiscovery(ByVal id As Integer, ByRef c As Collection)
        Dim list As Collection = Painter.IslandCatalog.ShrineList

        For Each lta As RecipeDiscovery In list
            With lta
                ' Only facilities whose recipe has not yet been discovered are checked.
                If IsBuilt(.FacilityId) = False Then
                    If .FirstResearchId = id OrElse .SecondResearchId = id OrElse .ThirdResearchId = id Then
                        Dim check As Boolean = True
                        ' The three research ids need at least 40%, 30% and 20% progress. Example:
                        ' first at 45 and second at 25 fails on the second.
                        If .FirstResearchId > 0 AndAlso GetResearchProgress(.FirstResearchId) < 40 Then
                            check = False
                        End If
                        If check = True AndAlso .SecondResearchId > 0 AndAlso GetResearchProgress(.SecondResearchId) < 30 Then
                            check = False
                        End If
                        If check = True AndAlso .ThirdResearchId > 0 AndAlso GetResearchProgress(.ThirdResearchId) < 20 Then
                            check = False
                        End If
                        If check = True Then
                            UnlockFacility(.FacilityId)
                            Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(.FacilityId)
                            Dim add As New GraphicsHelpers.TextLine(pro.QuestTitle & "のレシピを発見しました", 0, 0, 300, 20)
                            c.Add(add)
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    Public Function GetItemName(ByVal id As Integer) As String
        Dim ret As String = ""

        ' An id the catalog cannot resolve gives "" instead of an error.
        Try
            Dim pro As QuestRecord = Painter.IslandCatalog.FindBoss(id)
            ret = pro.QuestTitle
        Catch ex As Exception
            Dim trace As New System.Diagnostics.StackTrace
        End Try

        Return ret
    End Function

    Public Function GetStock(ByVal id As Integer) As Integer
        Dim ret As Integer = 0

        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ' Usable stock; an item with no entry gives 0.
                    ret = .Energy
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    Public Function GetSecondaryStock(ByVal id As Integer) As Integer
        Dim ret As Integer = 0

        For Each lta As VitalStats In itemList
            With lta
                If .Hp = id Then
                    ' Broken stock; an item with no entry gives 0.
                    ret = .Morale
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    Public Function IsCraftable(ByVal id As Integer) As Boolean
        Dim ret As Boolean = False

        For Each lta As StatusFlags In recipeList
            With lta
                If .Strength = id Then
                    ret = .IsShielded
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

#End Region

#Region "レシピ"

    ''' <summary>
    ''' レシピの原料一覧を表示する
    ''' </summary>
    Public Sub ShowMaterialList(ByVal id As String, ByVal callback As GraphicsHelpers.ListCallback)
        ' A non-numeric id does nothing, and the callback is not invoked.
        If IsNumeric(id) Then
            Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(CInt(id))
            Dim c As New Collection
            With pro
                ' Lists only the nonzero ingredient ids, each with its current usable stock.
                If .Discount > 0 Then
                    Painter.AddTextItem(c, "原料1 " & GetItemName(.Discount) & " " & GetStock(.Discount) & "個", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If
                If .MinLevel > 0 Then
                    Painter.AddTextItem(c, "原料2 " & GetItemName(.MinLevel) & " " & GetStock(.MinLevel) & "個", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If
                If .MaxLevel > 0 Then
                    Painter.AddTextItem(c, "原料3 " & GetItemName(.MaxLevel) & " " & GetStock(.MaxLevel) & "個", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If
            End With
            callback.Invoke(c)
        End If
    End Sub

    ''' <summary>
    ''' レシピからまとめて作成する
    ''' </summary>
    Public Sub CraftItemBatch(ByVal id As Integer, ByVal value As Integer, Optional ByRef c As Collection = Nothing)
        Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(id)
        ' Base output is 2, plus 1 for each of RestockTime times 2, 4, 6 and 8 that value reaches,
        ' up to 6. Example: RestockTime 10 and value 45 pass 20 and 40, giving 4.
        Dim num As Integer = 2
        If pro.RestockTime * 2 <= value Then
            num += 1
        End If
        If pro.RestockTime * 4 <= value Then
            num += 1
        End If
        If pro.RestockTime * 6 <= value Then
            num += 1
        End If
        If pro.RestockTime * 8 <= value Then
            num += 1
        End If

        With pro
            ' One unit of each ingredient is used up whatever the output count.
            IncreaseStock(.Discount, 1)
            IncreaseStock(.MinLevel, 1)
            IncreaseStock(.MaxLevel, 1)
            AddCraftedStock(.ShopId, num)
            If IsNothing(c) = False Then
                Dim add As New GraphicsHelpers.TextLine(.ShopName & "を" & num & "個作りました", 0, 0, 300, 20)
                c.Add(add)
            End If
        End With
    End Sub

    ''' <summary>
    ''' 作成品を使用して効果を反映する
    ''' </summary>
    Public Function ApplyItemEffect(ByVal id As Integer, ByVal item_id As Integer) As String
        Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(item_id)
        ' The catalog Stock field is read as the recovery kind; GetCraftOptions and GetEffectText
        ' read it the same way.
        Dim kind As GameLabels.RecoveryKind = pro.Stock
        Dim ret As String = Painter.Labels.RecoveryKindLabel(kind)
        ' One crafted unit is used up, and the company counter is raised, before the effect is
        ' known; a failed cure still uses up the item.
        ReduceCraftStock(item_id, 1)
        Painter.CompanyState.AddSeedSalt(1)

        If id > 0 Then
            Dim mn As PlayerSave = FindCharacter(id)
            Dim eve As GameLabels.StatusAilment = GameLabels.StatusAilment.Burned
            Dim cure As Boolean = True
            Select Case kind
                Case GameLabels.RecoveryKind.HealActionPower
                Case GameLabels.RecoveryKind.HealStamina
                    ' Stamina healing adds BuyPrice to Turns and caps it at stat 0, the member's
                    ' Hp.
                    mn.AddTurns(pro.BuyPrice)
                    If mn.Turns > mn(0) Then
                        mn.Turns = mn(0)
                    End If
                    ' Text is inserted before the last two characters of the label, so labels need
                    ' at least two characters for Insert to work.
                    ret = ret.Insert(ret.Count - 2, "が" & pro.BuyPrice) & "しました"
                    cure = False
                Case GameLabels.RecoveryKind.HealFatigue
                    ' Fatigue healing lowers Experience, the fatigue value, by BuyPrice.
                    mn.SubtractExperience(pro.BuyPrice)
                    ret = ret.Insert(ret.Count - 2, "が" & pro.BuyPrice) & "しました"
                    cure = False
                Case GameLabels.RecoveryKind.HealPoison
                    eve = GameLabels.StatusAilment.Poisoned
                Case GameLabels.RecoveryKind.HealFaint
                    eve = GameLabels.StatusAilment.Fainted
                Case GameLabels.RecoveryKind.HealDarkness
                    eve = GameLabels.StatusAilment.Blinded
                Case GameLabels.RecoveryKind.HealParalysis
                    eve = GameLabels.StatusAilment.Paralyzed
                Case GameLabels.RecoveryKind.HealCurse
                    eve = GameLabels.StatusAilment.Cursed
                Case GameLabels.RecoveryKind.HealBleeding
                    eve = GameLabels.StatusAilment.Bleeding
                Case GameLabels.RecoveryKind.HealBurn
                    eve = GameLabels.StatusAilment.Burned
            End Select

            If cure = True Then
                ' For ailment cures BuyPrice is a percent chance: BuyPrice 60 cures on about 60 of
                ' 100 rolls.
                If CommonUtils.NextRandom(1, 100) <= pro.BuyPrice Then
                    CureStatusEffect(id, eve)
                    ret = ret.Insert(ret.Count - 2, "が") & "しました"
                Else
                    ret = ret.Insert(ret.Count - 2, "の") & "に失敗しました"
                End If
            End If
        Else
            ' With no member (id 0 or less), only the action-power kind has an effect; it restores
            ' company energy.
            If kind = GameLabels.RecoveryKind.HealActionPower Then
                Painter.CompanyState.RestoreEnergy(pro.BuyPrice)
                ret = ret.Insert(ret.Count - 2, "が" & pro.BuyPrice) & "しました"
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 仲間に使用できる作成品一覧を取得する
    ''' </summary>
    Public Function GetCraftOptions(ByVal id As Integer) As ArrayList
        Dim ret As New ArrayList
        Dim mn As PlayerSave = FindCharacter(id)

        For Each lta As StatusFlags In recipeList
            With lta
                ' Only recipes with crafted stock are offered.
                If .Agility > 0 Then
                    Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(.Strength)
                    Dim kind As GameLabels.RecoveryKind = pro.Stock
                    Dim check As Boolean = False
                    ' An item is offered only when it would do something now: the matching ailment
                    ' is active, Turns is below Hp, or fatigue is above 0.
                    Select Case kind
                        Case GameLabels.RecoveryKind.HealPoison
                            If HasStatusEffect(id, GameLabels.StatusAilment.Poisoned) = True Then
                                check = True
                            End If
                        Case GameLabels.RecoveryKind.HealStamina
                            If mn.Turns < mn(0) Then
                                check = True
                            End If
                        Case GameLabels.RecoveryKind.HealFaint
                            If HasStatusEffect(id, GameLabels.StatusAilment.Fainted) = True Then
                                check = True
                            End If
                        Case GameLabels.RecoveryKind.HealDarkness
                            If HasStatusEffect(id, GameLabels.StatusAilment.Blinded) = True Then
                                check = True
                            End If
                        Case GameLabels.RecoveryKind.HealParalysis
                            If HasStatusEffect(id, GameLabels.StatusAilment.Paralyzed) = True Then
                                check = True
                            End If
                        Case GameLabels.RecoveryKind.HealCurse
                            If HasStatusEffect(id, GameLabels.StatusAilment.Cursed) = True Then
                                check = True
                            End If
                        Case GameLabels.RecoveryKind.HealBleeding
                            If HasStatusEffect(id, GameLabels.StatusAilment.Bleeding) = True Then
                                check = True
                            End If
                        Case GameLabels.RecoveryKind.HealFatigue
                            If mn.Experience > 0 Then
                                check = True
                            End If
                        Case GameLabels.RecoveryKind.HealBurn
                            If HasStatusEffect(id, GameLabels.StatusAilment.Burned) = True Then
                                check = True
                            End If
                    End Select

                    If check = True Then
                        Dim add As New Row(4)
                        add.SetText(0, 0)
                        add.SetText(1, pro.ShopName)
                        add.SetText(2, .Agility)
                        add.SetText(3, GetEffectText(.Strength))
                        add.SetText(4, .Strength)
                        ret.Add(add)
                    End If
                End If
            End With
        Next

        Return ret
    End Function

    Private Function GetEffectText(ByVal id As Integer) As String
        Dim ret As String = ""
        Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(id)
        Dim kind As GameLabels.RecoveryKind = pro.Stock

        ret = Painter.Labels.RecoveryKindLabel(kind)
        ' Flat amounts for the three restore kinds; every other kind is a cure chance and gets a
        ' "%" suffix.
        Select Case kind
            Case GameLabels.RecoveryKind.HealActionPower
                ret &= pro.BuyPrice
            Case GameLabels.RecoveryKind.HealStamina
                ret &= pro.BuyPrice
            Case GameLabels.RecoveryKind.HealFatigue
                ret &= pro.BuyPrice
            Case Else
                ret = ret & pro.BuyPrice & "%"
        End Select

        Return ret
    End Function

    ''' <summary>
    ''' 料理の一覧を取得する
    ''' </summary>
    Public Function GetCookingOptions() As ArrayList
        Dim ret As New ArrayList

        For Each lta As StatusFlags In recipeList
            With lta
                If .Agility > 0 Then
                    Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(.Strength)
                    Dim kind As GameLabels.RecoveryKind = pro.Stock
                    ' Only action-power items appear in the cooking list.
                    If kind = GameLabels.RecoveryKind.HealActionPower Then
                        Dim add As New Row(4)
                        add.SetText(0, 0)
                        add.SetText(1, pro.ShopName)
                        add.SetText(2, .Agility)
                        add.SetText(3, GetEffectText(.Strength))
                        add.SetText(4, .Strength)
                        ret.Add(add)
                    End If
                End If
            End With
        Next

        Return ret
    End Function

    Public Sub UnlockRecipe(ByVal id As Integer)
        Dim ret As Boolean = False
        For Each lta As StatusFlags In recipeList
            With lta
                If .Strength = id Then
                    ret = True
                    ' Marks an existing entry craftable, or creates one that is craftable with no
                    ' stock.
                    .IsShielded = True
                    Exit For
                End If
            End With
        Next
        '無かったら新規追加
        If ret = False Then
            Dim add As New StatusFlags("王国見聞録Ⅲ")
            With add
                .Strength = id
                .Agility = 0
                .IsShielded = True
            End With
            recipeList.Add(add, "ID" & id)
        End If
    End Sub

    Public Sub AddCraftedStock(ByVal id As Integer, Optional ByVal num As Integer = 1)
        Dim ret As Boolean = False
        For Each lta As StatusFlags In recipeList
            With lta
                If .Strength = id Then
                    .AddAgility(num)
                    ret = True
                    Exit For
                End If
            End With
        Next
        '無かったら新規追加
        If ret = False Then
            Dim add As New StatusFlags("王国見聞録Ⅲ")
            With add
                .Strength = id
                .Agility = num
                ' A recipe entry first created by crafted stock starts locked; only UnlockRecipe
                ' makes it craftable.
                .IsShielded = False
            End With
            recipeList.Add(add, "ID" & id)
        End If
    End Sub

    Public Sub ReduceCraftStock(ByVal id As Integer, Optional ByVal num As Integer = 1)
        For Each lta As StatusFlags In recipeList
            With lta
                If .Strength = id Then
                    ' Subtracts from crafted stock; an id with no entry changes nothing.
                    .SubtractAgility(num)
                    Exit For
                End If
            End With
        Next
    End Sub

    Public Function GetCraftStock(ByVal id As Integer) As Integer
        Dim ret As Integer = 0

        For Each lta As StatusFlags In recipeList
            With lta
                If .Strength = id Then
                    ' Crafted stock; a recipe with no entry gives 0.
                    ret = .Agility
                    Exit For
                End If
            End With
        Next

        Return ret
    End Function

    Public Function GetRecipeName(ByVal id As Integer) As String
        Dim ret As String = ""

        ' Catalog failures give "" instead of an error, as in GetItemName.
        Try
            Dim pro As ShopRecord = Painter.IslandCatalog.FindCutscene(id)
            ret = pro.ShopName
        Catch ex As Exception
            Dim trace As New System.Diagnostics.StackTrace
        End Try

        Return ret
    End Function

    Public Function GetPersonName(ByVal id As Integer) As String
        Dim ret As String = ""

        Try
            Dim pro As IntStringIntSetRecord = Painter.IslandCatalog.FindWeather(id)
            ret = pro.Label
        Catch ex As Exception
            Dim trace As New System.Diagnostics.StackTrace
        End Try

        Return ret
    End Function

#End Region

#Region "一覧"

    ''' <summary>
    ''' 仲間が装備できる品物一覧を取得する
    ''' </summary>
    Public Function GetEquipmentOptions(ByVal id As Integer) As ArrayList
        Dim ret As New ArrayList

        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(id)
        Dim mn As PlayerSave = FindCharacter(id)

        ' When the first slot is filled, the list starts with a blank row whose id cell 5 is 0,
        ' which the caller can use to unequip.
        If mn.Level > 0 Then
            Dim add As New Row(5)
            add.SetText(0, 0)
            add.SetText(1, "")
            add.SetText(2, "")
            add.SetText(3, "")
            add.SetText(5, 0)
            ret.Add(add)
        End If

        For Each lta As VitalStats In itemList
            With lta
                If .Energy > 0 Then
                    Dim it As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                    ' Only items in stock whose kind equals the member's main equipment category
                    ' (Stat17) are offered.
                    If pro.Stat17 = it.Stage Then
                        Dim add As New Row(5)
                        add.SetText(0, 0)
                        add.SetText(1, it.QuestTitle)
                        ' The currently equipped item is marked through an alternate text on its
                        ' name cell.
                        If .Hp = mn.Level Then
                            add.SetAltText(1, "")
                        End If
                        add.SetText(2, it.Reward)
                        add.SetText(3, Painter.Labels.EquipmentKindLabel(it.Stage))
                        add.SetText(4, .Energy)
                        add.SetText(5, it.QuestId)
                        ret.Add(add)
                    End If
                End If
            End With
        Next

        If ret.Count > 0 Then
            Dim lsg As New ColumnSortState
            ' Both ToggleSortColumn calls on column 2 (Reward) set the sort state before sorting.
            lsg.ToggleSortColumn(2)
            lsg.ToggleSortColumn(2)
            CommonUtils.SortArrayList(ret, lsg)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 仲間が装備できる副品物一覧を取得する
    ''' </summary>
    Public Function GetAccessoryOptions(ByVal id As Integer) As ArrayList
        Dim ret As New ArrayList

        Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(id)
        Dim mn As PlayerSave = FindCharacter(id)

        If mn.Rank > 0 Then
            Dim add As New Row(5)
            add.SetText(0, 0)
            add.SetText(1, "")
            add.SetText(2, "")
            add.SetText(3, "")
            add.SetText(5, 0)
            ret.Add(add)
        End If

        For Each lta As VitalStats In itemList
            With lta
                If .Energy > 0 Then
                    Dim it As QuestRecord = Painter.IslandCatalog.FindBoss(.Hp)
                    ' Same as GetEquipmentOptions, but against the second slot (Rank) and the
                    ' member's second category (Stat18).
                    If pro.Stat18 = it.Stage Then
                        Dim add As New Row(5)
                        add.SetText(0, 0)
                        add.SetText(1, it.QuestTitle)
                        If .Hp = mn.Rank Then
                            add.SetAltText(1, "")
                        End If
                        add.SetText(2, it.Reward)
                        add.SetText(3, Painter.Labels.EquipmentKindLabel(it.Stage))
                        add.SetText(4, .Energy)
                        add.SetText(5, it.QuestId)
                        ret.Add(add)
                    End If
                End If
            End With
        Next

        If ret.Count > 0 Then
            Dim lsg As New ColumnSortState
            lsg.ToggleSortColumn(2)
            lsg.ToggleSortColumn(2)
            CommonUtils.SortArrayList(ret, lsg)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' 品物の状況一覧を取得する
    ''' </summary>
    Public Function GetStatusRows() As ArrayList
        Dim ret As New ArrayList
        Dim lsg As ColumnSortState
        Dim list As Collection = Painter.IslandCatalog.BossList

        ' One row for every catalog item, owned or not; NextText fills cells in order, so the
        ' sequence of assignments fixes the column layout.
        For Each pro As QuestRecord In list
            Dim add As New Row(10)
            Dim tp As GameLabels.EquipmentKind = pro.Stage
            ' Cell 0 is always Difficulty, which is also the final sort key.
            add.NextText = pro.Difficulty
            For Each lta As VitalStats In itemList
                If lta.Hp = pro.QuestId Then
                    add.NextText = pro.QuestTitle
                    add.NextText = Painter.Labels.EquipmentKindLabel(tp)
                    add.NextText = pro.Duration + 1
                    ' Materials get an empty Reward cell.
                    If tp <> GameLabels.EquipmentKind.Material Then
                        add.NextText = pro.Reward
                    Else
                        add.NextText = ""
                    End If
                    add.NextText = lta.Energy
                    add.NextText = lta.Morale
                    add.NextText = lta.Fatigue
                    ' Items without a discovered recipe are marked red with the not-allowed text.
                    If lta.IsAlive = False Then
                        add.AltText = "ff0000"
                        add.NextText = "不可"
                    Else
                        add.NextText = "可"
                    End If
                    add.NextText = Painter.Labels.ResourceGradeLabel(pro.Duration) & pro.TimeLimit
                    add.NextText = pro.QuestId
                    Exit For
                End If
            Next
            ' The last column of the "ghアイテム" group is set to 0 when an item is not owned, so each
            ' row still carries a value there.
            If add.GetText(Painter.LocalText.CountGroup("ghアイテム") - 1) = "" Then
                add.SetText(Painter.LocalText.CountGroup("ghアイテム") - 1, 0)
            End If
            ret.Add(add)
        Next

        lsg = New ColumnSortState
        lsg.ToggleSortColumn(0)
        CommonUtils.SortArrayList(ret, lsg)

        Return ret
    End Function

    ''' <summary>
    ''' レシピの状況一覧を取得する
    ''' </summary>
    Public Function GetRecipeRows() As ArrayList
        Dim ret As New ArrayList
        Dim list As Collection = Painter.IslandCatalog.CutsceneList

        For Each pro As ShopRecord In list
            Dim add As New Row(20)
            Dim kind As GameLabels.RecoveryKind = pro.Stock
            ' Every catalog recipe gets a row with its id in cell 0 and 0 in cell 9; the remaining
            ' cells are filled only when the recipe has an entry.
            add.SetText(0, pro.ShopId)
            add.SetText(9, 0)
            For Each lta As StatusFlags In recipeList
                If lta.Strength = pro.ShopId Then
                    add.SetText(1, pro.ShopName)
                    add.SetText(2, lta.Agility)
                    Select Case kind
                        Case GameLabels.RecoveryKind.HealStamina, GameLabels.RecoveryKind.HealFatigue, GameLabels.RecoveryKind.HealActionPower
                            add.SetText(3, Painter.Labels.RecoveryKindLabel(kind) & pro.BuyPrice)
                        Case Else
                            add.SetText(3, Painter.Labels.RecoveryKindLabel(kind) & pro.BuyPrice & "％")
                    End Select
                    ' Locked recipes show red and leave the ingredient cells empty. For unlocked
                    ' recipes, each nonzero ingredient with no stock turns red.
                    If lta.IsShielded = False Then
                        add.SetText(4, "不可")
                        add.SetAltText(4, "ff0000")
                    Else
                        add.SetText(4, "可")
                        add.SetText(5, GetItemName(pro.Discount))
                        If pro.Discount > 0 AndAlso GetStock(pro.Discount) = 0 Then
                            add.SetAltText(5, "ff0000")
                        End If
                        add.SetText(6, GetItemName(pro.MinLevel))
                        If pro.MinLevel > 0 AndAlso GetStock(pro.MinLevel) = 0 Then
                            add.SetAltText(6, "ff0000")
                        End If
                        add.SetText(7, GetItemName(pro.MaxLevel))
                        If pro.MaxLevel > 0 AndAlso GetStock(pro.MaxLevel) = 0 Then
                            add.SetAltText(7, "ff0000")
                        End If
                    End If
                    add.SetText(8, Painter.Labels.ResourceGradeLabel(pro.TaxRate) & pro.VendorLevel)
                    add.SetText(9, pro.ShopId)
                    Exit For
                End If
            Next
            ret.Add(add)
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 出会った仲間の一覧を取得する
    ''' </summary>
    Public Function GetVisitorRows() As ArrayList
        Dim ret As New ArrayList
        Dim list As Collection = Painter.IslandCatalog.DialogList

        For Each pro As CharacterRecord In list
            Dim add As New Row(20)
            ' Stat0 in the catalog record is used as the member id here.
            Dim mn As PlayerSave = FindCharacter(pro.Stat0)
            With mn
                ' Lists members who have joined or have been met; others stay hidden.
                If .IsUnlocked OrElse .IsHardcore Then
                    add.SetText(0, pro.Label)
                    ' Members not yet joined also show where they wait, through Stat20.
                    If .IsUnlocked = False Then
                        add.SetText(1, Painter.WorldState.GetUnitName(pro.Stat20))
                    End If
                    add.SetText(2, .Health)
                    ret.Add(add)
                End If
            End With
        Next

        Return ret
    End Function

    ''' <summary>
    ''' 初期データを作成する
    ''' </summary>
    Public Sub InitializeWorld()
        ClearAll()

        ' Creates twelve members with ids 1 to 12; only ids 1 and 2 start met and joined.
        For i As Integer = 1 To 12
            Dim pro As CharacterRecord = Painter.IslandCatalog.FindDialog(i)
            Dim mn As New PlayerSave("王国見聞録Ⅲ")
            With mn
                .Health = i
                If i <= 2 Then
                    .IsHardcore = True
                    .IsUnlocked = True
                End If
                ' The member is added before its stats are rolled, because RollStatGains finds it
                ' through FindCharacter.
                memberList.Add(mn, "ID" & mn.Health)
                For j As Integer = 0 To 11
                    Dim p_n As GameLabels.SkillKind = j
                    Dim value As Integer = 0
                    ' Base stats come from Stat3. Example: Stat3 30 gives Hp 40, WorkPoints 15 and
                    ' 4 for every other stat.
                    If p_n = GameLabels.SkillKind.Hp Then
                        value = 30 + pro.Stat3 \ 3
                    ElseIf p_n = GameLabels.SkillKind.WorkPoints Then
                        value = 10 + pro.Stat3 \ 6
                    Else
                        value = 1 + pro.Stat3 \ 10
                    End If
                    mn(j) = value
                Next
                ' Stat4 is a number of level-ups applied at once, which gives later members a head
                ' start.
                If pro.Stat4 > 0 Then
                    RollStatGains(.Health, pro.Stat4)
                End If
                ' Turns is set after the level-ups, so each member starts with Turns equal to the
                ' final Hp.
                .Turns = mn(0)
            End With
        Next

        ' Routes 3 to 12 are created disabled.
        For i As Integer = 3 To 12
            Dim add As New Route("王国見聞録Ⅲ")
            With add
                .Primary = i
                .IsEnabled = False
            End With
            routeList.Add(add, "ID" & i)
        Next
    End Sub

#End Region

End Class
