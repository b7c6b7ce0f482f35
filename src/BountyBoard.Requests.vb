Partial Public Class BountyBoard


    Public Function ProcessTurn() As PlayerStats2
        Dim 繰り返し As Boolean

        Dim 出力変数 As New PlayerStats2("王国見聞録Ⅲ")

        Call DetermineQuality(Painter.CompanyState.GetSeedTotal)
        Call UpdateLevelGaps()
        ' On the first turn of the year, ResetLoot runs here before production and runs a second
        ' time after the disaster step further down, under the same condition.
        If Painter.CompanyState.GetTurnOfYear = 1 Then
            Call ResetLoot()
        End If


        For Each 末端 As ProfileCounters In Me.ResourceEntries
            With 末端
                ' With Value3 = 6 this adds 2 plus NextRandom(1, 6). The result is then capped at
                ' GetOffset(Value3).
                .Value4 += Math.Ceiling(.Value3 / 3) + CommonUtils.NextRandom(1, 3 + (.Value3 \ 2))
                If .Value4 > Me.GetOffset(.Value3) Then
                    .Value4 = Me.GetOffset(.Value3)
                End If
            End With
        Next

        '生産ラインの生産量計算
        For Each i As ExtendedCounters In Me._plots
            With i
                ' Lines with Flag1 False have no input chain. They produce in this single pass,
                ' before the chained loop below.
                If .Flag1 = False AndAlso .Value5 > 0 AndAlso .Value8 > 0 Then
                    ' Unchained lines store the raw efficiency as Value14, with no ingenuity,
                    ' discontent or paving factors. They neither set Flag2 nor pay for inputs.
                    .Value14 = CalculateProductionEfficiency(.Value2, .Value8, .Value7)
                    ' RecordResult receives the line id (Value1) and the amount just stored in
                    ' Value14.
                    Call RecordResult(.Value1, .Value14)
                End If
            End With
        Next

        '生産実行
        繰り返し = False
        ' Repeats full passes while any eligible line was deferred. Flag2 is set after a line
        ' produces, so each line produces at most once per turn.
        Do
            繰り返し = False
            For Each 現在ライン As ExtendedCounters In Me._plots
                If 現在ライン.Flag1 AndAlso 現在ライン.Value5 > 0 AndAlso 現在ライン.Value7 > 0 AndAlso 現在ライン.Value8 > 0 _
                AndAlso 現在ライン.Flag2 = False Then

                    ' The product record is fetched once for each producing line. Its RecordId is
                    ' used below to ask the recipe which ingredient sits at each input index.
                    Dim 生産物情報 As ProfileRecord = Painter.IslandCatalog.FindEnemy(現在ライン.Value8)

                    ' 一旦保留 starts True and becomes False as soon as any nonzero input slot reports
                    ' IsLocked False. So the line produces only when every linked input is locked,
                    ' or when it has no inputs. Otherwise it is deferred to another pass.
                    Dim 一旦保留 As Boolean = True

                    '材料不足してたら一旦保留
                    For 材料 As Integer = 0 To 2
                        ' Indexing the line by 0 to 2 yields the id of the line feeding that input
                        ' slot. A value of 0 means the slot is empty, and it is not checked.
                        If 現在ライン(材料) > 0 Then
                            If IsLocked(現在ライン(材料)) = False Then
                                一旦保留 = False
                                Exit For
                            End If
                        End If
                    Next

                    If 一旦保留 Then
                        ' Base output comes from the same efficiency call the unchained lines use.
                        ' The bonus and penalty factors are applied to it afterwards.
                        Dim 生産量 As Integer = CalculateProductionEfficiency(現在ライン.Value2, 現在ライン.Value8, 現在ライン.Value7)
                        '工夫補正
                        Dim 工夫補正 As Double = 1
                        ' The ingenuity bonus is 1 + Value13/100, capped at 2. Value13 = 40 gives
                        ' 1.4, and anything at 100 or more gives 2.
                        If 現在ライン.Value13 > 0 Then
                            工夫補正 += (現在ライン.Value13 / 100)
                            If 工夫補正 > 2 Then 工夫補正 = 2
                        End If
                        '不満補正
                        Dim 不満補正 As Double = 1
                        ' Each of discontent and paving can take off up to half, relative to its
                        ' own cap. Value9 at half its cap gives 1 - 0.25 = 0.75. The combined
                        ' factor never drops below 0.1.
                        If 現在ライン.Value9 > 0 Then
                            ' The discontent cap comes from GetLevelExpReward for the line's
                            ' Value5 and level. This is the same figure GetImprovementEffect
                            ' returns for ComplaintResolution.
                            Dim 不満上限 As Integer = GetLevelExpReward(現在ライン.Value5, 現在ライン.Value7)
                            Dim 不満rate As Double = (現在ライン.Value9 / 不満上限) / 2
                            不満補正 -= 不満rate
                        End If
                        '舗装補正
                        If 現在ライン.Value12 > 0 Then
                            ' The paving cap is GetBuildCost, the figure GetImprovementEffect
                            ' returns for Renovation and Restoration. It is subtracted from the
                            ' same factor as discontent.
                            Dim 舗装上限 As Integer = GetBuildCost(現在ライン.Value5, 現在ライン.Value7)
                            Dim 舗装rate As Double = (現在ライン.Value12 / 舗装上限) / 2
                            不満補正 -= 舗装rate
                        End If
                        ' With Value9 and Value12 each at their full cap, the factor is 1 - 0.5 -
                        ' 0.5 = 0, which this raises to 0.1. Output then keeps a tenth of its
                        ' base.
                        If 不満補正 < 0.1 Then 不満補正 = 0.1
                        ' Ingenuity and experience grow only on a turn with no discontent and no
                        ' paving. Otherwise ingenuity falls by 1, but never below 0.
                        If 現在ライン.Value9 = 0 AndAlso 現在ライン.Value12 = 0 Then
                            現在ライン.AddToValue13(1)
                            現在ライン.AddToValue10(CommonUtils.NextRandom(1, 現在ライン.Value7 * 2))
                            ' Experience gain is NextRandom(1, Value7 * 2), plus
                            ' NextRandom(Value7, Value7 * 3) when Value15 is positive. At level 3
                            ' that is 1 to 6, plus 3 to 9.
                            If 現在ライン.Value15 > 0 Then 現在ライン.AddToValue10(CommonUtils.NextRandom(現在ライン.Value7, 現在ライン.Value7 * 3))
                            ' Experience is then capped at GetLevelExpThreshold, the figure
                            ' GetImprovementEffect returns for Management.
                            If GetLevelExpThreshold(現在ライン.Value5, 現在ライン.Value7) < 現在ライン.Value10 Then 現在ライン.Value10 = GetLevelExpThreshold(現在ライン.Value5, 現在ライン.Value7)
                        Else
                            If 現在ライン.Value13 > 0 Then
                                現在ライン.SubtractFromValue13(1)
                            End If
                        End If
                        現在ライン.Value14 = Fix(生産量 * (工夫補正 * 不満補正))
                        ' Output is Fix(生産量 * 工夫補正 * 不満補正). So 10 * 1.4 * 0.75 = 10.5 becomes 10,
                        ' and anything that truncates to 0 is raised to 1.
                        If 現在ライン.Value14 < 1 Then 現在ライン.Value14 = 1
                        ' The recorded amount is the final, adjusted Value14, which is also the
                        ' amount the input payments below are measured against.
                        Call RecordResult(現在ライン.Value1, 現在ライン.Value14)
                        現在ライン.Flag2 = True

                        '賃金払います
                        For 材料 As Integer = 0 To 2
                            ' 現在賃金 holds the shortfall for this input slot: the units the supplier
                            ' could not cover, which are later bought at the ingredient's item
                            ' price.
                            Dim 現在賃金 As Integer = 0
                            If 現在ライン(材料) > 0 Then
                                ' FindSlot resolves the supplying line by its id. Its stock in
                                ' Value14 is drawn down by one unit for each unit produced here.
                                Dim 現在商品ライン As ExtendedCounters = Me.FindSlot(現在ライン(材料))
                                ' Transport cost is added whether or not the supplier covered the
                                ' full amount.
                                If 現在商品ライン.Value14 >= 現在ライン.Value14 Then
                                    ' A supplier holding 12 against an output of 10 keeps 2. A
                                    ' supplier holding 8 is zeroed below and leaves a shortfall of
                                    ' 2.
                                    Call 現在商品ライン.SubtractFromValue14(現在ライン.Value14)
                                Else
                                    現在賃金 = 現在ライン.Value14 - 現在商品ライン.Value14
                                    現在商品ライン.Value14 = 0
                                End If
                                出力変数.AddToMana(Me.GetTransportCost(現在ライン.Value2, 現在商品ライン.Value2))
                            Else
                                ' An empty slot whose recipe still lists an ingredient at this
                                ' index is treated as fully short. The whole output amount is
                                ' bought at item price.
                                If Me.GetIngredientAt(生産物情報.RecordId, 材料) > 0 Then
                                    現在賃金 = 現在ライン.Value14
                                End If
                            End If
                            ' Shortfall cost is added to Health as item price * shortfall, so
                            ' price 5 with a shortfall of 2 adds 10. Slots with no shortfall add
                            ' nothing.
                            If 現在賃金 > 0 Then
                                出力変数.AddToHealth(Me.GetItemPrice(Me.GetIngredientAt(生産物情報.RecordId, 材料)) * 現在賃金)
                            End If
                        Next
                    Else
                        繰り返し = True
                    End If
                End If
            Next
        Loop While 繰り返し = True

        ' The first turn of the year runs building decay, a possible disaster and the second
        ' ResetLoot, in that order.
        If Painter.CompanyState.GetTurnOfYear = 1 Then
            '罹患進行
            Dim 罹患進行人数 As Integer = 0
            For Each 商品ライン As ExtendedCounters In Me._plots
                With 商品ライン
                    ' The decay rolls cover only chained lines with Value5 and Value7 positive.
                    ' Unchained lines are never decayed here.
                    If .Flag1 AndAlso .Value5 > 0 AndAlso .Value7 > 0 Then
                        ' A paved line that fails the 40% roll still gets the separate 4% roll in
                        ' the ElseIf, with the heavier 20–50 decay.
                        If .Value12 > 0 AndAlso CommonUtils.NextRandom(1, 100) <= 40 Then
                            ' A decay of 8 to 15 goes to the line id. 罹患進行人数 counts the lines hit
                            ' by either roll and becomes the Stamina of the result.
                            Call ApplyBuildingDecay(.Value1, CommonUtils.NextRandom(8, 15))
                            罹患進行人数 += 1
                        ElseIf CommonUtils.NextRandom(1, 100) <= 4 Then
                            Call ApplyBuildingDecay(.Value1, CommonUtils.NextRandom(20, 50))
                            罹患進行人数 += 1
                        End If
                    End If
                End With
            Next
            出力変数.Stamina = 罹患進行人数

            '新発生罹患
            If CommonUtils.NextSeededRandom(1, 100, Painter.CompanyState.GetSeedTotal) <= 20 Then
                ' The 20% trigger and each draw below pass GetSeedTotal plus its own offset, from
                ' +0 to +4, so no two of these draws share a seed value.
                Dim 病名 As GameLabels.DisasterKind = 0
                ' In the fourth season (GetSeasonIndex 4) the disease is always HeavySnow, whatever the seeded roll.
                If Painter.CompanyState.GetSeasonIndex = 4 Then
                    病名 = GameLabels.DisasterKind.HeavySnow
                Else
                    病名 = CommonUtils.NextSeededRandom(1, 4, Painter.CompanyState.GetSeedTotal + 1)
                End If
                ' Severity bounds and habitat stay 0 unless the kind matches a case below. A
                ' habitat of 0 later matches every line.
                Dim 重度下限 As Integer = 0
                Dim 重度上限 As Integer = 0
                Dim 罹患居住性 As GameLabels.TerrainType = 0

                Dim 罹患都市 As Integer()
                Select Case 病名
                    Case GameLabels.DisasterKind.Eruption
                        ' ワーカー熱 always hits exactly one city. Other diseases hit a sample of 1 to
                        ' 5 cities drawn from 1..20.
                        ReDim 罹患都市(0)
                        罹患都市(0) = CommonUtils.NextSeededRandom(1, 20, Painter.CompanyState.GetSeedTotal + 2)
                    ' CreateRandomSample is given a count from 1 to 5 and the range 1 to 20, from
                    ' which the city ids are drawn.
                    Case Else
                        罹患都市 = CommonUtils.CreateRandomSample(CommonUtils.NextSeededRandom(1, 5, Painter.CompanyState.GetSeedTotal + 3), 1, 20, Painter.CompanyState.GetSeedTotal + 4)
                End Select

                ' Eruption and HeavySnow set no habitat, so they reach every active line in the
                ' chosen cities. Tsunami, StrongWind and Landslide reach only lines whose Value4
                ' is Coast, Plain or Mountain.
                Select Case 病名
                    Case GameLabels.DisasterKind.Eruption
                        重度下限 = 30
                        重度上限 = 90
                    Case GameLabels.DisasterKind.Tsunami
                        罹患居住性 = GameLabels.TerrainType.Coast
                        重度下限 = 50
                        重度上限 = 90
                    Case GameLabels.DisasterKind.HeavySnow
                        重度下限 = 20
                        重度上限 = 50
                    Case GameLabels.DisasterKind.StrongWind
                        罹患居住性 = GameLabels.TerrainType.Plain
                        重度下限 = 25
                        重度上限 = 75
                    Case GameLabels.DisasterKind.Landslide
                        罹患居住性 = GameLabels.TerrainType.Mountain
                        重度下限 = 10
                        重度上限 = 40
                End Select
                出力変数.Experience = 病名

                ' 発生個所 counts the affected lines across all chosen cities and becomes the Gold of
                ' the result.
                Dim 発生個所 As Integer = 0
                ' Each chosen city id is also written into the result by index, so result slot 0
                ' holds the first city.
                For 都市 As Integer = 0 To 罹患都市.Count - 1
                    出力変数(都市) = 罹患都市(都市)
                    For Each 商品ライン As ExtendedCounters In Me._plots
                        With 商品ライン
                            If .Flag1 AndAlso .Value5 > 0 AndAlso .Value7 > 0 Then
                                ' Value2 holds the line's city id, the same value the efficiency
                                ' call and the transport cost receive.
                                If .Value2 = 罹患都市(都市) Then
                                    ' A habitat of 0 means every active line in the city is
                                    ' affected. Otherwise only lines whose Value4 matches are
                                    ' affected.
                                    If 罹患居住性 = 0 OrElse .Value4 = 罹患居住性 Then
                                        発生個所 += 1
                                        ' Each affected line takes its own wear roll within the
                                        ' kind's bounds, for example 50 to 90 for Tsunami.
                                        Call ApplyBuildingWear(.Value1, CommonUtils.NextRandom(重度下限, 重度上限))
                                    End If
                                End If
                            End If
                        End With
                    Next
                Next
                出力変数.Gold = 発生個所
            End If

            Call ResetLoot()
        End If

        ' Stamina drops by 1 each turn while it is positive and the current island has a Harbor
        ' facility.
        If Me.Stamina > 0 AndAlso HasBuildingOfCategory(Painter.CompanyState.CurrentIsland, GameLabels.FacilityType.Harbor) = True Then
            Call DrainStamina(1)
        End If

        If Me._decorations.Count > 0 Then
            Dim 一般度増分 As Integer = 0
            ' Iterates backwards so removing by index does not skip the following entry.
            For 補給器 As Integer = Me._decorations.Count To 1 Step -1
                ' Collection items are indexed from 1, which matches the loop bounds of Count down
                ' to 1.
                Dim 現在補給器 As AttributeStats = Me._decorations(補給器)
                With 現在補給器
                    ' Attribute04 counts down once per turn. An entry is removed only once it goes
                    ' below zero, so an entry at 0 survives one more turn.
                    .Attribute04 -= 1
                    If .Attribute04 < 0 Then
                        出力変数.AddToKills(1)
                        一般度増分 += 1
                        ' Each expiring request adds one to the result's Kills and restores 3 to 6
                        ' stamina.
                        Call RestoreStamina(CommonUtils.NextRandom(3, 6))
                        Me._decorations.Remove(補給器)
                    End If
                End With
            Next
        End If


        ' Each active tourist site adds its goods to the result, and only after the whole tally
        ' are the totals moved into the company state.
        If Painter.CompanyState.GetTurnOfYear = 1 Then
            '資源消滅
            For Each 商品ライン As ExtendedCounters In Me._plots
                With 商品ライン
                    If .Flag1 AndAlso .Value5 > 0 AndAlso .Value7 > 0 Then
                        ' FindStage(Value5) gives the facility category in Level, the goods kind
                        ' in Score and the per-level amount in Cost.
                        Dim 商品情報 As CharacterRecord2 = Painter.IslandCatalog.FindStage(商品ライン.Value5)
                        Dim 商品種別 As GameLabels.FacilityType = 商品情報.Level
                        Select Case 商品種別
                            Case GameLabels.FacilityType.TouristSite
                                ' Hammer and Lumber yield Cost * level (Value7), so Cost 4 at
                                ' level 3 gives 12. Ticket adds Cost to rank slot Value7 - 1, so a
                                ' level-3 site feeds slot 2. ResourceD, C and B go to skill slots
                                ' 0, 1 and 2.
                                Select Case CType(商品情報.Score, GameLabels.ShopGoods)
                                    Case GameLabels.ShopGoods.Hammer
                                        出力変数.AddToWins(商品ライン.Value7 * 商品情報.Cost)
                                    Case GameLabels.ShopGoods.Lumber
                                        出力変数.AddToLosses(商品ライン.Value7 * 商品情報.Cost)
                                    Case GameLabels.ShopGoods.Ticket
                                        出力変数.AddToRankSlot(商品ライン.Value7 - 1, 商品情報.Cost)
                                    Case GameLabels.ShopGoods.ResourceD
                                        出力変数.AddToSkillSlot(0, 商品情報.Cost * 商品ライン.Value7)
                                    Case GameLabels.ShopGoods.ResourceC
                                        出力変数.AddToSkillSlot(1, 商品情報.Cost * 商品ライン.Value7)
                                    Case GameLabels.ShopGoods.ResourceB
                                        出力変数.AddToSkillSlot(2, 商品情報.Cost * 商品ライン.Value7)
                                End Select
                        End Select
                    End If
                End With
            Next

            Painter.CompanyState.AddHammers(出力変数.Wins)
            Painter.CompanyState.AddLumber(出力変数.Losses)
            ' Rank and skill slots 0 to 4 are each passed on, including slots nothing was added to
            ' this year.
            For 民族 As Integer = 0 To 4
                Painter.CompanyState.AddUpgradeLevel(民族, 出力変数.GetRankSlot(民族))
                Painter.CompanyState.AddWorkshopLevel(民族, 出力変数.GetSkillSlot(民族))
            Next

            '復興報酬を出すか判断

            If Me.Health > 0 Then
                ' Two sampled values from 1 to 100000, seeded by CompanyState.Seed, serve as the
                ' seeds for the two draws that follow.
                Dim 当選結果 As Integer() = CommonUtils.CreateRandomSample(2, 1, 100000, Painter.CompanyState.Seed)
                ' The chance falls with Morale. Morale 2 with a roll of 10 gives 90 - 20 = 70.
                If CommonUtils.NextSeededRandom(1, 100, 当選結果(0)) <= (90 - CommonUtils.NextSeededRandom(5, 20, 当選結果(1)) * Me.Morale) Then
                    出力変数.Deaths = Me.Health + 1000
                    ' Deaths becomes Health + 1000 on a payout, while the other branch sets it
                    ' between 1 and 14, so the two outcomes fall in separate ranges. Health and
                    ' Morale then restart from 0.
                    Me.Health = 0
                    Me.Morale = 0
                Else
                    ' A missed payout raises Morale, so next year's chance drops by another 5 to
                    ' 20 points.
                    Call ChangeMorale(1)
                End If
            Else
                Dim 当選結果 As Integer() = CommonUtils.CreateRandomSample(2, 1, 100000, Painter.CompanyState.Seed)
                ' With Health at 0, a 15% roll sets a new Health from 1 to 14 and reports it in
                ' Deaths.
                If CommonUtils.NextSeededRandom(1, 100, 当選結果(0)) <= 15 Then
                    Me.Health = CommonUtils.NextSeededRandom(1, 14, 当選結果(1))
                    出力変数.Deaths = Me.Health
                End If
            End If
        End If

        ' Runs last so new offers see the end-of-turn state.
        Call RegenerateOffers()

        Return 出力変数
    End Function

    ''' <summary>
    ''' 改修 and 修復 share the build-cost cap. Any other action returns 0.
    ''' </summary>
    Public Function GetImprovementEffect(ByVal 商品ID As Integer, ByVal 数 As Integer, ByVal 生産タイプ As GameLabels.FacilityAction) As Integer
        Dim 出力値 As Integer = 0

        Dim 商品情報 As CharacterRecord2 = Painter.IslandCatalog.FindStage(商品ID)
        Dim 商品種別 As GameLabels.FacilityType = 商品情報.Level

        Select Case 生産タイプ
            ' ComplaintResolution returns the cap ProcessTurn divides discontent (Value9) by, and
            ' Management returns the cap placed on experience (Value10).
            Case GameLabels.FacilityAction.ComplaintResolution
                出力値 = Me.GetLevelExpReward(商品ID, 数)
            Case GameLabels.FacilityAction.Management
                出力値 = Me.GetLevelExpThreshold(商品ID, 数)
            Case GameLabels.FacilityAction.Renovation, GameLabels.FacilityAction.Restoration
                出力値 = Me.GetBuildCost(商品ID, 数)
        End Select

        Return 出力値

    End Function

    ''' <summary>
    ''' Returns the board's own collection rather than a copy, so removals made by the caller change
    ''' the offers.
    ''' </summary>
    Public Function GetOffers() As Collection
        Return Me._offers
    End Function
    ''' <summary>
    ''' Builds a new, unkeyed Collection of the accepted requests whose Attribute05 equals the given
    ''' id. When nothing matches, the collection is empty.
    ''' </summary>
    Public Function GetRequestsByRegion(ByVal 手紙受取者ID As Integer) As Collection
        Dim 出力Col As New Collection
        For Each A As AttributeStats In Me._decorations
            With A
                If .Attribute05 = 手紙受取者ID Then
                    出力Col.Add(A)
                End If
            End With
        Next
        Return 出力Col
    End Function

    ''' <summary>
    ''' Hands over what an accepted request asks for, if the company holds enough. On success it
    ''' grants the reward and closes the request. The returned text reports the outcome either way.
    ''' </summary>
    Public Function CompleteRequest(ByVal 捜査対象ID As Integer) As String
        Dim 出力対象 As AttributeStats

        Dim 出力文 As String = ""
        出力対象 = Me._decorations("ID" & 捜査対象ID)

        ' Attribute03 picks what is delivered, Attribute06 picks which grade or item, and
        ' Attribute10 gives how many.
        Dim 手紙輸送可否 As GameLabels.RewardItem = 出力対象.Attribute03
        Dim 手紙達成判定 As Boolean = False

        With 出力対象
            Select Case 手紙輸送可否
                Case GameLabels.RewardItem.Letter
                    出力文 = "手紙を渡しました"
                    手紙達成判定 = True
                    Exit Select
                Case GameLabels.RewardItem.Resource
                    ' Resources, money and tickets are all-or-nothing: when the holding is short,
                    ' nothing is removed and the request stays open.
                    If Painter.CompanyState.GetWorkshopLevel(.Attribute06) >= .Attribute10 Then
                        Painter.CompanyState.RemoveWorkshopLevel(.Attribute06, .Attribute10)
                        出力文 = Painter.Labels.ResourceGradeLabel(.Attribute06) & "を" & .Attribute10 & "個渡しました"
                        手紙達成判定 = True
                    Else
                        出力文 = Painter.Labels.ResourceGradeLabel(.Attribute06) & "を" & .Attribute10 & "個がありません"
                    End If
                    Exit Select
                Case GameLabels.RewardItem.Money
                    If Painter.CompanyState.Gold >= .Attribute10 Then
                        Painter.CompanyState.RemoveGold(.Attribute10, True)
                        出力文 = "お金" & .Attribute10 & "Jを渡しました"
                        手紙達成判定 = True
                    Else
                        出力文 = "お金" & .Attribute10 & "Jがありません"
                    End If
                    Exit Select
                Case GameLabels.RewardItem.Ticket
                    ' The company state's default indexed property is read as the held ticket
                    ' count for grade Attribute06.
                    If Painter.CompanyState(.Attribute06) >= .Attribute10 Then
                        Painter.CompanyState.RemoveUpgradeLevel(.Attribute06, .Attribute10)
                        出力文 = Painter.Labels.TicketGradeLabel(.Attribute06) & .Attribute10 & "枚を渡しました"
                        手紙達成判定 = True
                    Else
                        出力文 = Painter.Labels.TicketGradeLabel(.Attribute06) & .Attribute10 & "枚がありません"
                    End If
                    Exit Select
                Case GameLabels.RewardItem.TradeGoods
                    Dim 納品商品 As ProfileRecord = Painter.IslandCatalog.FindEnemy(.Attribute06)
                    ' The held trade goods are the crew assigned to that item, summed by
                    ' FleetState.
                    Dim 所持量 As Integer = Painter.FleetState.SumCrewAssigned(.Attribute06)

                    ' Holding 6 of 10 delivers 6 and leaves Attribute10 at 4. Holding 12 delivers
                    ' exactly 10 and completes the request.
                    If 所持量 >= .Attribute10 Then
                        Painter.FleetState.UnassignCrew(.Attribute06, .Attribute10)
                        出力文 = 納品商品.Label & "を" & .Attribute10 & "個納品しました"
                        手紙達成判定 = True
                    Else
                        ' Partial delivery hands over everything held and lowers Attribute10. The
                        ' request stays open, and Attribute12 keeps the original amount for the
                        ' progress display.
                        If 所持量 > 0 Then
                            Painter.FleetState.UnassignCrew(.Attribute06, 所持量)
                            Dim 残量 As Integer = .Attribute10 - 所持量
                            出力文 = 納品商品.Label & "を" & 所持量 & "個納品しました(残り" & 残量 & "個)"
                            .Attribute10 -= 所持量
                        Else
                            出力文 = 納品商品.Label & "がありません"
                        End If
                    End If
                Case GameLabels.RewardItem.Lumber
                    ' Lumber and Hammer compare against the company totals and remove exactly
                    ' Attribute10 on success.
                    If Painter.CompanyState.Lumber >= .Attribute10 Then
                        Painter.CompanyState.RemoveLumber(.Attribute10)
                        出力文 = "木材" & .Attribute10 & "を渡しました"
                        手紙達成判定 = True
                    Else
                        出力文 = "木材" & .Attribute10 & "がありません"
                    End If
                Case GameLabels.RewardItem.Hammer
                    If Painter.CompanyState.Hammers >= .Attribute10 Then
                        Painter.CompanyState.RemoveHammers(.Attribute10)
                        出力文 = "ハンマー" & .Attribute10 & "個を渡しました"
                        手紙達成判定 = True
                    Else
                        出力文 = "ハンマー" & .Attribute10 & "個がありません"
                    End If

            End Select

            ' Only a full delivery completes the request. The reward is granted through
            ' DescribeReward, which changes state, then the entry keyed by Attribute01 is removed
            ' and the lifetime count rises by 1.
            If 手紙達成判定 = True Then
                出力文 &= vbNewLine & Me.DescribeReward(.Attribute07, .Attribute08, .Attribute09)
                Me._decorations.Remove("ID" & 出力対象.Attribute01)
                Painter.CompanyState.SetRegionRecordByRegion(GameLabels.LifetimeStat.RandomRequestsDone, 1)
            End If
        End With

        Return 出力文
    End Function

    ''' <summary>
    ''' Every branch changes game state. Use DescribeRewardAmount when only text is needed.
    ''' </summary>
    Public Function DescribeReward(ByVal 報酬種 As GameLabels.InventoryKind, ByVal 報酬対象 As Integer, ByVal 数 As Integer) As String

        Dim 出力文 As String = ""
        ' Unlisted kinds change nothing and return an empty string.
        Select Case 報酬種
            Case GameLabels.InventoryKind.Hammer
                Painter.CompanyState.AddHammers(数)
                出力文 = "報酬としてハンマー" & 数 & "個貰いました"
            ' Item names come from FindBoss here and Medicine names from FindCutscene.
            ' DescribeRewardAmount names the same kinds through Finance.GetItemName and
            ' GetRecipeName.
            Case GameLabels.InventoryKind.Item
                Painter.Finance.AddFacility(報酬対象, 数)
                Dim 報酬施設名称 As String = Painter.IslandCatalog.FindBoss(報酬対象).QuestTitle
                出力文 = "報酬として" & 報酬施設名称 & "を" & 数 & "個貰いました"
            Case GameLabels.InventoryKind.Resource
                Painter.CompanyState.AddWorkshopLevel(報酬対象, 数)
                出力文 = "報酬として" & Painter.Labels.ResourceGradeLabel(報酬対象) & 数 & "個を貰いました"
            Case GameLabels.InventoryKind.Medicine
                Painter.Finance.AddCraftedStock(報酬対象, 数)
                Dim 報酬工芸品名称 As String = Painter.IslandCatalog.FindCutscene(報酬対象).ShopName
                出力文 = "報酬として" & 報酬工芸品名称 & "を" & 数 & "個貰いました"
            Case GameLabels.InventoryKind.Money
                Painter.CompanyState.AddGold(数, True)
                出力文 = "報酬として" & 数 & "J貰いました"
            Case GameLabels.InventoryKind.Ticket
                Painter.CompanyState.AddUpgradeLevel(報酬対象, 数)
                出力文 = "報酬として" & Painter.Labels.TicketGradeLabel(報酬対象) & 数 & "枚貰いました"
            Case GameLabels.InventoryKind.Lumber
                Painter.CompanyState.AddLumber(数)
                出力文 = "報酬として木材" & 数 & "を貰いました"

        End Select

        Return 出力文
    End Function

    ''' <summary>
    ''' Text only, with no state change. Unlisted kinds return an empty string.
    ''' </summary>
    Public Function DescribeRequest(ByVal 手紙内容 As GameLabels.RewardItem, ByVal 対象物ID As Integer, ByVal 個数 As Integer) As String
        Dim 出力文 As String = ""
        Select Case 手紙内容
            Case GameLabels.RewardItem.Letter
                出力文 = "手紙の配達"
            ' TradeGoods is named via WorldState.GetItemName. The other kinds use fixed words or
            ' grade labels.
            Case GameLabels.RewardItem.TradeGoods
                出力文 = Painter.WorldState.GetItemName(対象物ID) & 個数 & "個の配達"
            Case GameLabels.RewardItem.Money
                出力文 = "資金" & 個数 & "Jの融通"
            Case GameLabels.RewardItem.Resource
                出力文 = Painter.Labels.ResourceGradeLabel(対象物ID) & 個数 & "個の融通"
            Case GameLabels.RewardItem.Ticket
                出力文 = Painter.Labels.TicketGradeLabel(対象物ID) & 個数 & "枚の融通"
            Case GameLabels.RewardItem.Lumber
                出力文 = "木材" & 個数 & "の融通"
            Case GameLabels.RewardItem.Hammer
                出力文 = "ハンマー" & 個数 & "個の融通"
        End Select
        Return 出力文
    End Function

    ''' <summary>
    ''' Builds the short reward text shown in the request lists, without changing state. Unlisted
    ''' kinds give an empty string.
    ''' </summary>
    Public Function DescribeRewardAmount(ByVal 報酬内容 As GameLabels.InventoryKind, ByVal 対象物ID As Integer, ByVal 数 As Integer) As String
        Dim 出力文 As String = ""
        Select Case 報酬内容
            Case GameLabels.InventoryKind.Hammer
                出力文 = "ハンマー" & 数 & "個"
            Case GameLabels.InventoryKind.Item
                出力文 = Painter.Finance.GetItemName(対象物ID) & 数 & "個"
            Case GameLabels.InventoryKind.Resource
                出力文 = Painter.Labels.ResourceGradeLabel(対象物ID) & 数 & "個"
            Case GameLabels.InventoryKind.Medicine
                出力文 = Painter.Finance.GetRecipeName(対象物ID) & 数 & "個"
            Case GameLabels.InventoryKind.Money
                出力文 = "お金" & 数 & "J"
            Case GameLabels.InventoryKind.Ticket
                出力文 = Painter.Labels.TicketGradeLabel(対象物ID) & 数 & "枚"
            Case GameLabels.InventoryKind.Lumber
                出力文 = "木材" & 数
        End Select
        Return 出力文
    End Function


    ''' <summary>
    ''' Turns a shown offer into state. An event offer sets the calendar and applies its effect at
    ''' once, while an ordinary offer becomes an accepted request.
    ''' </summary>
    Public Sub ResolveOffer(ByVal 選択番号 As Integer)
        ' 選択番号 is zero-based, while Collection indexes start at 1.
        Dim 報酬者 As AttributeStats = Me._offers(選択番号 + 1)
        ' A nonzero Attribute02 marks an event offer whose id is stored into _calendar. A zero
        ' value marks an ordinary request to be accepted.
        If 報酬者.Attribute02 > 0 Then
            '貰ったらキャラを解除する。
            Me._calendar.SetValue(報酬者.Attribute02)
            '関連依頼を全部削除
            For 削除検索 As Integer = Me._offers.Count To 1 Step -1
                ' Every event offer is removed, not only the chosen one, while ordinary offers
                ' stay. Iterating backward keeps the remaining indexes valid.
                Dim 関連検索者 As AttributeStats = Me._offers(削除検索)
                If 関連検索者.Attribute02 > 0 Then
                    Me._offers.Remove(削除検索)
                End If
            Next

            '関連する商品系統にポイント付与
            Dim 依頼結果 As EventRecord = Painter.IslandCatalog.FindMount(CInt(Me._calendar.GetValue()))
            ' The event record's StartDay is used as the slot id of the affected line.
            Dim 関連対象 As ExtendedCounters = Me.FindSlot(依頼結果.StartDay)
            Dim 関連名 As String = Painter.WorldState.GetSlotDisplayName(関連対象.Value1)
            Dim 推定必要度 As Integer = 関連対象.Value7

            With 依頼結果
                Dim 関連LV種 As GameLabels.FacilityAction = .TriggerX
                ' 改修 is priced at the next level, so the slot's level + 1.
                If 関連LV種 = GameLabels.FacilityAction.Renovation Then 推定必要度 += 1
                ' The effect is GetImprovementEffect scaled by TriggerY percent and truncated, so
                ' 200 at a TriggerY of 25 gives 50.
                Dim 報酬額 As Integer = Painter.WorldState.GetImprovementEffect(関連対象.Value5, 推定必要度, 関連LV種)
                報酬額 = CType(Fix((報酬額 / 100) * .TriggerY), Integer)
                ' Only ComplaintResolution and Restoration change the line here, by adding to
                ' Value9 and Value12. Management and Renovation have no case.
                Select Case 関連LV種
                    Case GameLabels.FacilityAction.ComplaintResolution
                        関連対象.AddToValue9(報酬額)
                    Case GameLabels.FacilityAction.Restoration
                        関連対象.AddToValue12(報酬額)
                End Select
            End With

        Else
            'まだ貰ってない
            '貰う前の状態にして、割り込む。
            Dim 別ID As Integer = 0

            Dim 仮No As Integer = 1
            Dim 検索者 As AttributeStats
            Dim ID採用済 As Boolean
            ' Picks the lowest id from 1 to 100 not used in _decorations. If all are taken, 別ID
            ' stays 0.
            For 仮No = 1 To 100
                ID採用済 = False
                For Each 検索者 In Me._decorations
                    If 検索者.Attribute01 = 仮No Then
                        ID採用済 = True
                        Exit For
                    End If
                Next
                If ID採用済 = False Then
                    別ID = 仮No
                    Exit For
                End If
            Next
            ' The accepted request copies the offer's fields but takes the newly chosen id as
            ' Attribute01.
            Dim 内容者 As New AttributeStats("王国見聞録Ⅲ")
            With 内容者
                .Attribute01 = 別ID
                .Attribute03 = 報酬者.Attribute03
                .Attribute04 = 報酬者.Attribute04
                .Attribute05 = 報酬者.Attribute05
                .Attribute06 = 報酬者.Attribute06
                .Attribute07 = 報酬者.Attribute07
                .Attribute08 = 報酬者.Attribute08
                .Attribute09 = 報酬者.Attribute09
                .Attribute10 = 報酬者.Attribute10
                ' Must follow the Attribute10 assignment, since it records the original amount
                ' that partial deliveries count against.
                .Attribute12 = 内容者.Attribute10
                .Attribute11 = 報酬者.Attribute11
                ' This is the same call CompleteRequest uses to hand over money, applied here with
                ' Attribute11.
                Painter.CompanyState.RemoveGold(報酬者.Attribute11, True)
            End With
            ' The key must match Attribute01 so that CompleteRequest and its removal find the
            ' entry.
            Me._decorations.Add(内容者, "ID" & CType(別ID, String))
            ' The offer collection must be keyed as "ID" plus Attribute01 for this removal.
            Me._offers.Remove("ID" & 報酬者.Attribute01)
        End If

    End Sub

    ''' <summary>
    ''' Counts the rows that BuildRequestRows returns.
    ''' </summary>
    Public Function GetRequestCount() As Integer
        Dim 総数 As Integer = Me._decorations.Count
        ' A positive Gold adds the active event request as one extra row, matching
        ' BuildRequestRows.
        If Me.Gold > 0 Then 総数 += 1
        Return 総数
    End Function

    ''' <summary>
    ''' Builds display rows: first the active event row when Gold is positive, then one row for each
    ''' accepted request. Every row gets seven columns.
    ''' </summary>
    Public Function BuildRequestRows() As ArrayList
        Dim 出力値 As New ArrayList
        If Me.Gold > 0 Then
            ' The event id comes from _calendar, which ResolveOffer sets when an event offer is
            ' taken.
            Dim 依頼者 As EventRecord = Painter.IslandCatalog.FindMount(CInt(Me._calendar.GetValue()))
            Dim 関連対象 As ExtendedCounters = Me.FindSlot(依頼者.StartDay)
            Dim 関連名 As String = Painter.WorldState.GetSlotDisplayName(関連対象.Value1)
            Dim 推定必要度 As Integer = 関連対象.Value7

            With 依頼者
                Dim 関連LV種 As GameLabels.FacilityAction = .TriggerX
                If 関連LV種 = GameLabels.FacilityAction.Renovation Then 推定必要度 += 1
                ' The target is computed as in ResolveOffer: a Renovation level is raised by 1,
                ' and the effect is scaled by TriggerY percent.
                Dim 報酬額 As Integer = Painter.WorldState.GetImprovementEffect(関連対象.Value5, 推定必要度, 関連LV種)
                報酬額 = CType(Fix((報酬額 / 100) * .TriggerY), Integer)


                ' Columns are title, progress, region, time, reward, id and a flag. The flag is
                ' "1" for the event row and "0" for ordinary requests.
                Dim 出力 As New Row(10)
                出力.NextText = 関連名 & "の" & Painter.Labels.FacilityActionLabel(関連LV種)
                ' 工夫 and 改修 show current against target. 不満 and 修復 show only the raw value.
                Select Case 関連LV種
                    Case GameLabels.FacilityAction.ComplaintResolution
                        出力.NextText = 関連対象.Value9
                    Case GameLabels.FacilityAction.Management
                        出力.NextText = CType(関連対象.Value10, String) & " / " & 報酬額
                    Case GameLabels.FacilityAction.Renovation
                        出力.NextText = CType(関連対象.Value11, String) & " / " & 報酬額
                    Case GameLabels.FacilityAction.Restoration
                        出力.NextText = 関連対象.Value12
                End Select
                出力.NextText = GetUnitName(関連対象.Value2)
                出力.NextText = "なし"
                出力.NextText = Me.DescribeRewardAmount(.Radius, .RewardMin, .RewardMax)
                出力.NextText = .EventId
                出力.NextText = "1"
                出力値.Add(出力)
            End With
        End If

        For Each A As AttributeStats In Me._decorations
            With A
                Dim 出力 As New Row(10)
                出力.NextText = Me.DescribeRequest(.Attribute03, .Attribute06, .Attribute10)
                ' TradeGoods progress shows delivered against original: an Attribute12 of 10 with
                ' 4 left shows "6 / 10". Other kinds leave this column blank.
                Select Case .Attribute03
                    Case GameLabels.RewardItem.TradeGoods
                        出力.NextText = CType(.Attribute12 - .Attribute10, String) & " / " & .Attribute12
                    Case Else
                        出力.NextText = ""
                End Select
                出力.NextText = GetUnitName(.Attribute05)
                出力.NextText = .Attribute04
                出力.NextText = Me.DescribeRewardAmount(.Attribute07, .Attribute08, .Attribute09)
                出力.NextText = .Attribute01
                出力.NextText = "0"
                出力値.Add(出力)
            End With
        Next

        Return 出力値
    End Function

    ''' <summary>
    ''' Covers accepted requests only, with three columns: request text, region name and the
    ''' Attribute04 countdown.
    ''' </summary>
    Public Function BuildRequestSummaries() As ArrayList
        Dim 出力値 As New ArrayList

        For Each A As AttributeStats In Me._decorations
            With A
                ' Only columns 0 to 2 of each ten-column Row are filled.
                Dim 出力 As New Row(10)
                出力.SetText(0, Me.DescribeRequest(.Attribute03, .Attribute06, .Attribute10))
                出力.SetText(1, GetUnitName(.Attribute05))
                出力.SetText(2, .Attribute04)
                出力値.Add(出力)
            End With
        Next

        ' Sorted on column 2, which holds the Attribute04 countdown.
        CommonUtils.SortArrayListByKey(出力値, 2, False)

        Return 出力値
    End Function

    ''' <summary>
    ''' Returns the one-line text for an offer without changing any game state.
    ''' </summary>
    Public Function DescribeOffer(ByRef 手紙受取者 As AttributeStats) As String
        Dim 出力値 As String = ""

        With 手紙受取者
            ' Attribute02 = 0 is a plain request described by its fields. Otherwise Attribute02 is
            ' an event id looked up through FindMount.
            If .Attribute02 = 0 Then
                Dim 手紙対象 As GameLabels.RewardItem = .Attribute03
                Dim 手紙内容 As String = Me.DescribeRequest(手紙対象, .Attribute06, .Attribute10)
                出力値 = 手紙内容
            Else
                Dim 手紙関連者 As EventRecord = Painter.IslandCatalog.FindMount(.Attribute02)
                Dim 関連対象 As ExtendedCounters = Painter.WorldState.FindSlot(手紙関連者.StartDay)
                Dim 手紙種類 As GameLabels.FacilityAction = 手紙関連者.TriggerX
                Dim 関連国名 As String = Painter.WorldState.GetSlotDisplayName(関連対象.Value1)
                Dim 関連LV種 As GameLabels.FacilityAction = 手紙関連者.TriggerX
                Dim 推定必要度 As Integer = 関連対象.Value7
                If 関連LV種 = GameLabels.FacilityAction.Renovation Then 推定必要度 += 1
                ' The effect is scaled by the offer's own Attribute10 percent, where ResolveOffer
                ' and BuildRequestRows use the event's TriggerY.
                Dim 報酬額 As Integer = Painter.WorldState.GetImprovementEffect(関連対象.Value5, 推定必要度, 関連LV種)
                報酬額 = CType(Fix((報酬額 / 100) * .Attribute10), Integer)
                ' Each action appends its label and the computed amount in parentheses to the
                ' region name. Any other action leaves the name alone.
                Select Case 手紙種類
                    Case GameLabels.FacilityAction.ComplaintResolution
                        関連国名 &= "の不満解消(" & 報酬額 & ")"
                    Case GameLabels.FacilityAction.Management
                        関連国名 &= "の経営(" & 報酬額 & ")"
                    Case GameLabels.FacilityAction.Renovation
                        関連国名 &= "の改修(" & 報酬額 & ")"
                    Case GameLabels.FacilityAction.Restoration
                        関連国名 &= "の修復(" & 報酬額 & ")"
                End Select

                出力値 = 関連国名
            End If
        End With
        Return 出力値
    End Function

End Class
