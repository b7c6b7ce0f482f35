' Builds and queries the bounty offers kept in _offers, drawing on per-site plot records in
' _plots, claim records in RequestEntries and event records from Painter.IslandCatalog.
' RegenerateOffers runs in two gated stages. While _calendar is 0, it picks up to three catalog
' events that GetEligibleSites lets through. While _restockSchedule is 0, it generates a seeded
' count of 3 to 6 random offers, whose fields depend on a drawn reward type, and drops any
' TradeGoods offer that finds no target. _calendar holds the event id of the running mission;
' SetProgress writes it and IsCurrentTarget reads it back. The other methods scan _plots,
' _decorations or RequestEntries, or use FindSlot's keyed lookup, and return 0, False or an empty
' result when nothing matches.
Partial Public Class BountyBoard
    ''' <summary>
    '''任務クエストを生成する
    ''' </summary>
    Public Sub RegenerateOffers()
        Dim slMission As Collection

        ' Both stages below fill _offers from empty, so an offer survives a call only if it is
        ' regenerated. When both gates are nonzero, the list stays empty.
        _offers.Clear()

        ' A nonzero _calendar means a mission is already running, since IsCurrentTarget reads it
        ' as an event id, so no new mission offers are drawn.
        If _calendar.GetValue() = 0 Then
            slMission = GetEligibleSites()
            If slMission.Count > 0 Then
                ' At most three mission offers are made. Any lnMissionID slot that is never filled
                ' stays 0 and is skipped when the offers are built.
                Dim lgNum As Integer = 3

                '新任務ID抽出
                Dim lnMissionID(lgNum - 1) As Integer
                ' With more than three candidates, three positions in 1 to Count are sampled with
                ' seed 0. Each position becomes an event id by walking the collection and counting
                ' from 1, and a position never matched leaves its slot at 0. Example: 5 candidates
                ' and a sample of 2, 5, 1 take the second, fifth and first events.
                If slMission.Count > lgNum Then
                    '候補が多い場合はランダムに選択
                    Dim lnRand() As Integer = CommonUtils.CreateRandomSample(lgNum, 1, slMission.Count, 0)

                    Dim n As Integer
                    Dim lcListPoint As EventRecord
                    For i As Integer = 0 To lgNum - 1
                        n = 1
                        For Each lcListPoint In slMission
                            If n = lnRand(i) Then
                                lnMissionID(i) = lcListPoint.EventId
                                Exit For
                            End If
                            n += 1
                        Next
                    Next i
                Else
                    '必定の場合
                    Dim lcListPoint As EventRecord
                    ' Three or fewer candidates are all taken in catalog order. Collection.Item is
                    ' 1-based, hence i - 1 for the array index.
                    For i As Integer = 1 To slMission.Count
                        lcListPoint = slMission.Item(i)
                        lnMissionID(i - 1) = lcListPoint.EventId
                    Next i
                End If

                '新任務データのID化
                Dim lgQuest As ExtendedCounters
                Dim lcNewQuest As AttributeStats = Nothing
                Dim lcData As EventRecord
                For i As Integer = 0 To lgNum - 1
                    ' Offer IDs follow the slot index, 1 to 3, so an empty slot leaves a gap in
                    ' the numbering.
                    If lnMissionID(i) > 0 Then
                        lcData = Painter.IslandCatalog.FindMount(lnMissionID(i))

                        lcNewQuest = New AttributeStats("王国見聞録Ⅲ")
                        ' The plot for the event's site (StartDay) supplies Attribute05. If the
                        ' site has no plot, FindSlot hands back a fresh ExtendedCounters instead.
                        lgQuest = FindSlot(lcData.StartDay)
                        With lcNewQuest
                            .Attribute01 = i + 1                'ID
                            .Attribute02 = lcData.EventId       'ミッションID
                            .Attribute03 = lcData.TriggerX      'タイプ
                            .Attribute06 = lcData.RepeatCount
                            .Attribute05 = lgQuest.Value2
                            .Attribute07 = lcData.Radius
                            .Attribute08 = lcData.RewardMin
                            .Attribute09 = lcData.RewardMax
                            .Attribute10 = lcData.TriggerY
                        End With
                        ' Keys are "ID" plus Attribute01, and Collection.Add throws if that key
                        ' already exists.
                        _offers.Add(lcNewQuest, "ID" & lcNewQuest.Attribute01)
                    End If
                Next i
            End If
        End If

        '配置済み任務データの作成
        If _restockSchedule.GetValue() = 0 Then
            'スロット数の作成
            Dim lnSlot As Integer = CommonUtils.NextSeededRandom(3, 6, Painter.CompanyState.Seed)

            '報酬データを半ランダム生成
            '乱数生成(1～10万まで)
            Dim lnPayData() As Integer = CommonUtils.CreateRandomSample(lnSlot, 1, 100000, Painter.CompanyState.Seed)

            ' Random offer IDs start at Count + 2, because Attribute01 is lnID + i with i starting
            ' at 1. Example: three mission offers give lnID 4 and random IDs 5, 6, 7 and so on.
            Dim lnID As Integer = _offers.Count + 1
            Dim i As Integer
            Dim bl As Boolean
            Dim lcNewQuest As AttributeStats
            ' Each random offer is built in full before bl decides whether it is stored. bl only
            ' turns False in the TradeGoods branch.
            For i = 1 To lnSlot
                lcNewQuest = New AttributeStats("王国見聞録Ⅲ")
                bl = True

                With lcNewQuest
                    '基本データ入力
                    .Attribute01 = lnID + i                                                     'ID
                    ' Attribute02 is 0 for random offers, where mission offers hold the event id.
                    .Attribute02 = 0
                    ' Mod 7 + 1 maps each sampled pay value onto a type in 1 to 7. Example: 100000
                    ' Mod 7 is 5, giving type 6.
                    .Attribute03 = lnPayData(i - 1) Mod 7 + 1                                   'タイプ
                    ' The target site is drawn with the same pay value as its seed.
                    .Attribute05 = CommonUtils.NextSeededRandom(1, 20, lnPayData(i - 1))
                    ' The target site must differ from Painter.CompanyState.CurrentIsland. A clash moves it
                    ' up by one, and 20 wraps to 1, so the result stays in 1 to 20 and always
                    ' differs.
                    If .Attribute05 = Painter.CompanyState.CurrentIsland Then
                        '同じだった場合一つずらす
                        .Attribute05 += 1
                        If .Attribute05 > 20 Then .Attribute05 = 1
                    End If

                    ' Distance from the current island to the target. Only the Letter type reads
                    ' it.
                    Dim lnExisting As Integer = GetDistance(Painter.CompanyState.CurrentIsland, .Attribute05)

                    'タイプごとのイニシャライズ
                    Select Case CType(.Attribute03, GameLabels.RewardItem)
                        ' Attribute11 grows by 500 per level. The requirement pairs the zero-based
                        ' grade in Attribute08 with an amount of 25 per drawn step in Attribute09.
                        Case GameLabels.RewardItem.Ticket
                            '坂・段
                            .Attribute11 = Painter.CompanyState.Level * 500
                            ' (Level - 1) \ 5 is the grade and (Level - 1) Mod 5 + 1 is the step
                            ' within it. Example: Level 13 gives grade 2 and step 3, so Attribute10
                            ' is drawn up to 3 and Attribute09 is 25 times it.
                            .Attribute06 = (Painter.CompanyState.Level - 1) \ 5
                            .Attribute10 = CommonUtils.NextRandom(1, (Painter.CompanyState.Level - 1) Mod 5 + 1)

                            'ミッション
                            .Attribute07 = GameLabels.InventoryKind.Resource
                            .Attribute08 = .Attribute06
                            .Attribute09 = 25 * .Attribute10

                        Case GameLabels.RewardItem.TradeGoods
                            .Attribute11 = Painter.CompanyState.Level * 200

                            '達成対象を検索(現在の関係値)
                            Dim llCheck As New Collection

                            Dim lcData As ExtendedCounters
                            ' Tallies, by Value8 kind, every plot that has a kind set and lies on
                            ' a site other than the target. These kinds are the candidates for
                            ' this offer.
                            For Each lcData In _plots
                                If 0 < lcData.Value8 AndAlso lcData.Value2 <> .Attribute05 Then
                                    GraphicsHelpers.AddOrAccumulate(llCheck, lcData.Value8, 1)
                                End If
                            Next
                            If llCheck.Count > 0 Then
                                '対象が一つ以上ある場合は未達成を抽出
                                Dim lnTagetID As Integer
                                Dim lnKeyID As Integer = 0
                                ' Each candidate kind already present on the target site has its
                                ' first text zeroed and is counted in lnKeyID, so the nonzero
                                ' entries are the kinds the target lacks. Example: kinds 4, 7, 9,
                                ' with 7 already on the target, leave 4 and 9, and lnKeyID is 1.
                                For Each lcData2 As Row In llCheck
                                    lnTagetID = lcData2.GetText(0)
                                    For Each lcData In _plots
                                        If lcData.Value2 = .Attribute05 AndAlso lcData.Value8 = lnTagetID Then
                                            lcData2.SetText(0, 0)
                                            lnKeyID += 1
                                            Exit For
                                        End If
                                    Next
                                Next

                                If lnKeyID < llCheck.Count Then
                                    ' This is a zero-based pick among the remaining kinds. The
                                    ' loop below counts only nonzero entries, so with 4 and 9
                                    ' left, a draw of 0 takes 4 and a draw of 1 takes 9.
                                    Dim lnRand As Integer = CommonUtils.NextRandom(1, llCheck.Count - lnKeyID) - 1
                                    Dim liCountPoint As Integer = 0
                                    For Each lcData2 As Row In llCheck
                                        If CInt(lcData2.GetText(0)) > 0 AndAlso lnRand = liCountPoint Then
                                            .Attribute06 = lcData2.GetText(0)
                                            Exit For
                                        End If
                                        If CInt(lcData2.GetText(0)) > 0 Then liCountPoint += 1
                                    Next
                                    ' Attribute06 is only set when a pick landed; otherwise the
                                    ' offer is dropped.
                                    If 0 < .Attribute06 Then
                                        .Attribute10 = 10
                                        Dim lcHumanAbility As ProfileRecord = Painter.IslandCatalog.FindEnemy(.Attribute06)
                                        'ミッション
                                        .Attribute07 = GameLabels.InventoryKind.Ticket
                                        ' The required amount is the profile's Luck less one, or a
                                        ' third of Luck by integer division when its Rank is 1.
                                        ' Example: Luck 9 gives 8, or 3 at Rank 1.
                                        .Attribute08 = lcHumanAbility.Luck - 1
                                        If lcHumanAbility.Rank = 1 Then .Attribute08 = lcHumanAbility.Luck \ 3
                                        .Attribute09 = 1
                                    Else
                                        bl = False
                                    End If
                                Else
                                    '抽出なし
                                    bl = False
                                End If
                            Else
                                '対象なし
                                bl = False
                            End If

                        Case GameLabels.RewardItem.Resource
                            Dim llMission As Integer
                            .Attribute11 = Painter.CompanyState.Level * 300
                            .Attribute06 = (Painter.CompanyState.Level - 1) \ 5
                            ' An even draw from 1 to 100 chooses the Item requirement, and an odd
                            ' draw chooses the Lumber requirement.
                            llMission = CommonUtils.NextRandom(1, 100)
                            If llMission Mod 2 = 0 Then
                                '柵
                                .Attribute07 = GameLabels.InventoryKind.Item             'ミッション
                                ' Step within the grade, 1 to 5. Attribute10 is 20 per drawn step,
                                ' and Attribute09 carries the drawn step itself.
                                Dim lnPer As Integer = (Painter.CompanyState.Level - 1) Mod 5 + 1
                                Dim lnRand As Integer = CommonUtils.NextRandom(1, lnPer)
                                .Attribute10 = lnRand * 20
                                ' Example: Level 13 gives 2 + 31 = 33.
                                .Attribute08 = (Painter.CompanyState.Level - 1) \ 5 + 31
                                .Attribute09 = lnRand               '高さ
                            Else
                                '壁レンガ
                                .Attribute07 = GameLabels.InventoryKind.Lumber     'ミッション
                                .Attribute10 = 25
                                ' Grows with the cube of the one-based grade while Attribute10
                                ' stays at 25. Example: Level 13 gives grade 2, so 3^3 * 20 = 540.
                                .Attribute09 = ((.Attribute06 + 1) ^ 3) * 20
                            End If

                        Case GameLabels.RewardItem.Letter
                            .Attribute11 = 10
                            .Attribute07 = GameLabels.InventoryKind.Money
                            ' Pays 100 for each started 500 of distance. Example: distance 1200
                            ' gives (2 + 1) * 100 = 300, and anything under 500 gives 100.
                            .Attribute09 = (lnExisting \ 500 + 1) * 100

                        Case GameLabels.RewardItem.Money
                            '高台・平地
                            Dim lnLabo As Integer = (Painter.CompanyState.Level - 1) \ 5 + 1          '等級
                            Dim lnPer As Integer = CommonUtils.NextRandom(1, (Painter.CompanyState.Level - 1) Mod 5 + 1)            '加算等級
                            .Attribute11 = lnLabo * 400
                            ' Half the storage limit for that grade, times the drawn step.
                            ' Example: a limit of 6000 and step 2 give 6000.
                            .Attribute10 = (GetStorageLimit(CType(lnLabo - 1, GameLabels.TicketGrade)) \ 2) * lnPer

                            ' Remainders 0 and 1 of 3 pick the Ticket requirement, about two draws
                            ' in three; remainder 2 picks Hammer.
                            If CommonUtils.NextRandom(1, 100) Mod 3 <= 1 Then
                                .Attribute07 = GameLabels.InventoryKind.Ticket     'ミッション
                                .Attribute08 = lnLabo - 1       '対象等級以下
                                ' The grade requirement is capped at 4, so Level 26 and above
                                ' still ask for grade 4.
                                If 4 < .Attribute08 Then .Attribute08 = 4
                                .Attribute09 = lnPer            '追加数
                            Else
                                .Attribute07 = GameLabels.InventoryKind.Hammer     'ミッション
                                ' The count is Attribute10 in whole 3000s, so an Attribute10 under
                                ' 3000 gives 0.
                                .Attribute09 = .Attribute10 \ 3000
                            End If

                        Case GameLabels.RewardItem.Lumber
                            '桟橋
                            .Attribute11 = Painter.CompanyState.Level * 100
                            ' Level ^ 2 is a Double, but it is a whole number, so \ divides cleanly.
                            ' Example: Level 10 gives (100\4+1)*20 = 520.
                            .Attribute10 = Fix(((Painter.CompanyState.Level ^ 2) \ 4 + 1) * 20)
                            .Attribute07 = GameLabels.InventoryKind.Hammer     'ミッション
                            .Attribute09 = Painter.CompanyState.Level

                        Case GameLabels.RewardItem.Hammer

                            '火事
                            .Attribute11 = Painter.CompanyState.Level * 150
                            Dim lnLabo As Integer = (Painter.CompanyState.Level - 1) \ 5          '等級
                            ' Example: Level 13 gives lnLabo 2, so 4^2*2 = 32, plus 2*2^2.4 (about
                            ' 10.56), plus 13, about 55.6. For igo 1 to 5, lnLabo is 0, so only
                            ' igo remains.
                            .Attribute10 = ((lnLabo + 2) ^ 2) * lnLabo + ((Painter.CompanyState.Level - 1) Mod 5) * ((lnLabo) ^ 2.4) + Painter.CompanyState.Level

                            ' An even draw asks for Resource at the zero-based grade, with 20 per
                            ' step. An odd draw asks for Item at grade + 31 with the step itself,
                            ' the same form as the Item requirement of the Resource type.
                            If CommonUtils.NextRandom(1, 100) Mod 2 = 0 Then
                                '人
                                .Attribute07 = GameLabels.InventoryKind.Resource     'ミッション
                                .Attribute08 = lnLabo
                                .Attribute09 = 20 * ((Painter.CompanyState.Level - 1) Mod 5 + 1)
                            Else
                                '草
                                .Attribute07 = GameLabels.InventoryKind.Item     'ミッション
                                .Attribute08 = lnLabo + 31
                                .Attribute09 = 1 + (Painter.CompanyState.Level - 1) Mod 5
                            End If
                    End Select

                    ' Every generated offer gets Attribute04 from 3 to 6, including ones dropped
                    ' below.
                    .Attribute04 = CommonUtils.NextRandom(3, 6)
                End With

                ' TradeGoods offers that found no target are never stored, so their ID is skipped.
                If bl Then _offers.Add(lcNewQuest, "ID" & lcNewQuest.Attribute01)
            Next
        End If
    End Sub
    ''' <summary>
    '''リスト完了
    ''' </summary>
    Public Sub SetProgress(ByVal value As Integer)
        ' Writing a nonzero event id here stops RegenerateOffers from drawing mission offers and
        ' makes IsCurrentTarget check against that event. Writing 0 reopens mission drawing.
        _calendar.SetValue(value)
    End Sub
    ''' <summary>調査・受領されているか</summary>
    Public Function IsClaimed(ByVal id As Integer) As Boolean
        Dim ldRet As Boolean = False

        Dim lgResource As StatusStats
        ' Any failure, including a missing "ID" key or an entry that is not a StatusStats, counts
        ' as unclaimed.
        Try
            lgResource = DirectCast(RequestEntries.Item("ID" & id), StatusStats)
            ldRet = lgResource.SecondState
        Catch ex As Exception
            '未設定
        End Try

        Return ldRet
    End Function
    ''' <summary>
    '''未認証リストの生成
    ''' </summary>
    Private Function GetEligibleSites() As Collection
        Dim llRet As New Collection
        Dim llMission As Collection = Painter.IslandCatalog.MountList()

        For Each lcSample As EventRecord In llMission
            With lcSample
                ' Looks up the plot for the event's site; a site with no plot yields a fresh
                ' record from FindSlot.
                Dim lgQuest As ExtendedCounters = FindSlot(.StartDay)

                ' An event qualifies only if its site is not activated and the event itself is
                ' unclaimed. Its Flags prerequisite must also be 0 or claimed, and
                ' MeetsRequirement must pass with Priority as the stat, RepeatCount as the target
                ' and Cooldown as the threshold.
                If Not lgQuest.Flag1 AndAlso Not IsClaimed(.EventId) Then
                    If .Flags = 0 OrElse IsClaimed(.Flags) Then
                        If MeetsRequirement(CType(.Priority, GameLabels.FleetStat), .RepeatCount, .Cooldown) Then
                            llRet.Add(lcSample)
                        End If
                    End If
                End If
            End With
        Next

        Return llRet
    End Function
    ''' <summary>
    '''クエスト開放条件確認
    ''' </summary>
    Public Function MeetsRequirement(ByVal stat As GameLabels.FleetStat, ByVal target As Integer, ByVal threshold As Integer) As Boolean
        Dim ldRet As Boolean = False

        ' Each stat compares one current figure against threshold with >=. target is read only by
        ' RecipeCount, as a WeaponGroup, and by SubGroupLevel, as the capacity argument. A stat
        ' with no case returns False. Example: FleetCost with threshold 10 passes once Level
        ' reaches 10.
        Select Case stat
            Case GameLabels.FleetStat.FleetCost       '国民数
                If Painter.CompanyState.Level >= threshold Then ldRet = True
            Case GameLabels.FleetStat.Hammer       '農地数
                If Painter.CompanyState.Hammers >= threshold Then ldRet = True
            Case GameLabels.FleetStat.PassengerCount       '漁港数
                If Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalPassengers) >= threshold Then ldRet = True
            Case GameLabels.FleetStat.TotalSoldWeight
                If GetTotalValue() >= threshold Then ldRet = True
            Case GameLabels.FleetStat.ShipItemCount       '外貨チェック
                If Painter.FleetState.CountStockpileTotal() >= threshold Then ldRet = True

            Case GameLabels.FleetStat.RecipeCount
                If Painter.Finance.CountByKind(CType(target, GameLabels.WeaponGroup)) >= threshold Then ldRet = True
            Case GameLabels.FleetStat.RandomRequestsCompleted       '運搬船数
                If Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.RandomRequestsDone) >= threshold Then ldRet = True
            Case GameLabels.FleetStat.SubGroupLevel       '施設L合計チェック
                If Painter.CompanyState.GetCapacity(target) >= threshold Then ldRet = True
            Case GameLabels.FleetStat.TradeGoodsSoldCount
                If GetTotalQuantity() >= threshold Then ldRet = True
            Case GameLabels.FleetStat.Cash       '桟橋数
                If Painter.CompanyState.Gold >= threshold Then ldRet = True
            Case GameLabels.FleetStat.Sales       '船数
                If Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSales) >= threshold Then ldRet = True
            Case GameLabels.FleetStat.TradeGoodsHandledCount
                If CountStockedItems() >= threshold Then ldRet = True
        End Select

        Return ldRet
    End Function
    ''' <summary>
    '''地名・任務難易度から任務区分を検索する
    ''' </summary>
    Public Function FindSiteId(ByVal site As Integer, ByVal level As Integer) As Integer
        Dim liRet As Integer = 0                                    '戻り値

        ' The first event whose StartDay and EndDay match site and level wins; 0 is returned when
        ' none matches.
        For Each lcSample As EventRecord In Painter.IslandCatalog.MountList()
            With lcSample
                If .StartDay = site AndAlso .EndDay = level Then
                    liRet = .EventId
                    Exit For
                End If
            End With
        Next

        Return liRet
    End Function
    ''' <summary>
    '''現在の任務の対象かを確認する
    ''' </summary>
    Public Function IsCurrentTarget(ByVal site As Integer, ByVal action As GameLabels.ActionKind) As Boolean
        Dim ldRet As Boolean = False                                    '戻り値

        ' A _calendar of 0 means there is no current mission, so nothing is a target.
        If _calendar.GetValue() > 0 Then
            Dim lcData As EventRecord = Painter.IslandCatalog.FindMount(_calendar.GetValue())          '任務区分データ
            If lcData.StartDay = site Then
                ' The mission's TriggerX picks which action counts: Renovation needs Renovate, and
                ' Management needs Manage. Any other value gives False.
                Select Case CType(lcData.TriggerX, GameLabels.FacilityAction)      '対象届出区分チェック
                    Case GameLabels.FacilityAction.Renovation
                        If action = GameLabels.ActionKind.Renovate Then ldRet = True
                    Case GameLabels.FacilityAction.Management
                        If action = GameLabels.ActionKind.Manage Then ldRet = True
                End Select
            End If
        End If

        Return ldRet
    End Function
    ''' <summary>条件となっている項目が達成されているかを確認</summary>
    Public Function IsClaimedByKey(ByVal key As Integer) As Boolean
        Dim ldRet As Boolean = False                                    '戻り値

        ' Scans for the first entry whose FirstState equals key, unlike IsClaimed, which looks up
        ' the collection key "ID" & id. No match gives False.
        For Each lcSample As StatusStats In RequestEntries
            With lcSample
                If .FirstState = key Then
                    ldRet = .SecondState
                    Exit For
                End If
            End With
        Next

        Return ldRet
    End Function
    ''' <summary>受領済み化</summary>
    Public Sub MarkClaimed(ByVal key As Integer)
        Dim lcData As StatusStats

        ' Only the first entry with that FirstState is marked. With no match, nothing changes and
        ' no entry is created.
        For Each lcData In RequestEntries
            With lcData
                If .FirstState = key Then
                    .SecondState = True
                    Exit For
                End If
            End With
        Next

    End Sub
    ''' <summary>
    '''配置済みクエスト取得ID検索
    ''' </summary>
    Public Function GetOfferLevel(ByVal id As Integer) As Integer
        Dim liRet As Integer = 0

        ' Searches _decorations, not _offers, by Attribute01 and returns Attribute05, or 0 when
        ' the id is absent.
        For Each lcSample As AttributeStats In _decorations
            With lcSample
                If .Attribute01 = id Then
                    liRet = .Attribute05
                    Exit For
                End If
            End With
        Next

        Return liRet
    End Function
    ''' <summary>
    '''配置済みクエストの完了ラインを取得する
    ''' </summary>
    Public Function GetOfferCost(ByVal id As Integer) As Integer
        Dim ligRet As Integer = 0                                    '戻り値

        ' Same search as GetOfferLevel over _decorations, but returns Attribute06, or 0 when the
        ' id is absent.
        For Each lcSample As AttributeStats In _decorations
            With lcSample
                If .Attribute01 = id Then
                    ligRet = .Attribute06
                    Exit For
                End If
            End With
        Next

        Return ligRet
    End Function
    ''' <summary>
    '''対象が置いてある場所を検索する
    ''' </summary>
    Public Function GetSlotsByKind(ByVal kind As Integer) As Collection
        Dim lcRet As New Collection                                    '戻り値

        ' Returns the site (Value2) of each plot holding that kind. A site appears once per
        ' matching plot, so duplicates are possible.
        For Each lcSample As ExtendedCounters In _plots
            With lcSample
                If .Value8 = kind Then
                    lcRet.Add(.Value2)
                End If
            End With
        Next

        Return lcRet
    End Function
    ''' <summary>達成済みクエスト数を返す</summary>
    Public Function CountActive() As Integer
        Dim lnRet As Integer = 0

        ' Counts plots whose Flag1 is set, the flag that Activate and Deactivate toggle.
        For Each lcSample As ExtendedCounters In _plots
            With lcSample
                If .Flag1 Then lnRet += 1
            End With
        Next

        Return lnRet
    End Function
    ''' <summary>名称変換</summary>
    Public Function GetTerrainName(ByVal terrain As GameLabels.TerrainType, Optional ByVal itemId As Integer = 0) As String
        Dim lsRet As String = ""

        ' Without an item, the plain terrain name is returned; with one, the stage label gets a
        ' suffix for the terrain. An unlisted terrain gives an empty string, or the bare label.
        If itemId = 0 Then
            'チェックリスト
            Select Case terrain
                Case GameLabels.TerrainType.Coast
                    lsRet = "海岸"
                Case GameLabels.TerrainType.Mountain
                    lsRet = "山"
                Case GameLabels.TerrainType.Plain
                    lsRet = "平地"
            End Select
        Else
            Dim lcData As CharacterRecord2 = Painter.IslandCatalog.FindStage(itemId)
            Dim lsAdd As String = ""

            Select Case terrain
                Case GameLabels.TerrainType.Coast
                    lsAdd = "_c"
                Case GameLabels.TerrainType.Mountain
                    lsAdd = "_m"
                Case GameLabels.TerrainType.Plain
                    lsAdd = "_p"
            End Select

            lsRet = lcData.Label & lsAdd
        End If

        Return lsRet
    End Function
    ''' <summary>里所属獲得スコア</summary>
    Public Function SumMaterialYield() As Integer
        Dim lnRet As Integer = 0                                    '戻り値
        Dim llHouse As Collection = Painter.IslandCatalog.TowerList()

        For Each lcSample As ExtendedCounters In _plots
            With lcSample
                ' Only activated plots with both Value5 and Value7 set count. Every tower record
                ' matching both values adds its Value5, so several matches each add.
                If .Flag1 AndAlso 0 < .Value5 AndAlso 0 < .Value7 Then
                    '達成クエスト
                    For Each lcData As SevenIntRecord In llHouse
                        If lcData.Value2 = .Value5 AndAlso lcData.Value3 = .Value7 Then
                            lnRet += lcData.Value5
                        End If
                    Next
                End If
            End With
        Next

        Return lnRet
    End Function
    ''' <summary>人口依存獲得スコア</summary>
    Public Function SumValue() As Integer
        Dim lnRet As Integer = 0                                    '戻り値

        For Each lcSample As ExtendedCounters In _plots
            With lcSample
                If .Flag1 Then
                    'クエスト完了
                    lnRet += CalculateValue(.Value2, CType(.Value4, GameLabels.TerrainType)) \ 10
                End If
            End With
        Next

        Return lnRet
    End Function
    ''' <summary>対象の地名に設置されている施設一覧を返す</summary>
    Public Function BuildActiveOffers(ByVal site As Integer, Optional ByVal ignoreOverride As Boolean = False) As Collection
        Dim llRet As New Collection      '戻り値

        For Each lcSample As ExtendedCounters In _plots
            With lcSample
                ' An entry is produced only for plots on the site that have a building in Value5
                ' whose stage Level is one of the listed facility types, and a kind in Value8.
                If .Value2 = site AndAlso 0 < .Value5 Then
                    '手付き施設
                    Dim lcV As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
                    Select Case CType(lcV.Level, GameLabels.FacilityType)
                        Case GameLabels.FacilityType.Mine, GameLabels.FacilityType.Farm, GameLabels.FacilityType.Orchard, GameLabels.FacilityType.Ranch, GameLabels.FacilityType.GatheringHut, GameLabels.FacilityType.Factory, GameLabels.FacilityType.ProcessingPlant, GameLabels.FacilityType.Workshop
                            '対象施設
                            If 0 < .Value8 Then
                                Dim lcKaryoku As ProfileRecord
                                ' Value16 replaces Value8 as the profile id unless ignoreOverride
                                ' is set.
                                If 0 < .Value16 AndAlso Not ignoreOverride Then
                                    lcKaryoku = Painter.IslandCatalog.FindEnemy(.Value16)
                                Else
                                    lcKaryoku = Painter.IslandCatalog.FindEnemy(.Value8)
                                End If
                                Dim lcData As New CounterGroup("王国見聞録Ⅲ")
                                lcData.Value2 = .Value1
                                lcData.Value3 = lcKaryoku.RecordId
                                lcData.Value4 = 0
                                lcData.Value7 = lcKaryoku.Wisdom
                                lcData.Value4 = .Value14
                                ' Vitality is filled in only while the plot is not activated;
                                ' otherwise Value5 is left unset.
                                If Not .Flag1 Then
                                    lcData.Value5 = lcKaryoku.Vitality
                                End If
                                ' Entries are added without keys, in _plots order.
                                llRet.Add(lcData)
                            End If
                    End Select
                End If
            End With
        Next

        Return llRet
    End Function
    ''' <summary>首都に設置されている施設一覧を返す</summary>
    Public Function BuildCurrentOffers() As Collection
        Dim llRet As New Collection      '戻り値

        Dim lnCounter As Integer = 0
        For Each lcSample As ExtendedCounters In _plots
            With lcSample
                ' Same filter as BuildActiveOffers, applied to the current island, but the Value16
                ' override always applies here.
                If .Value2 = Painter.CompanyState.CurrentIsland AndAlso 0 < .Value5 Then
                    '手付き施設
                    Dim lcV As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
                    Select Case CType(lcV.Level, GameLabels.FacilityType)
                        Case GameLabels.FacilityType.Mine, GameLabels.FacilityType.Farm, GameLabels.FacilityType.Orchard, GameLabels.FacilityType.Ranch, GameLabels.FacilityType.GatheringHut, GameLabels.FacilityType.Factory, GameLabels.FacilityType.ProcessingPlant, GameLabels.FacilityType.Workshop
                            '対象施設
                            If 0 < .Value8 Then
                                Dim lcKaryoku As ProfileRecord
                                If 0 < .Value16 Then
                                    lcKaryoku = Painter.IslandCatalog.FindEnemy(.Value16)
                                Else
                                    lcKaryoku = Painter.IslandCatalog.FindEnemy(.Value8)
                                End If
                                Dim lcData As New CounterGroup("王国見聞録Ⅲ")
                                lcData.Value2 = .Value1
                                lcData.Value3 = lcKaryoku.RecordId
                                lcData.Value4 = 0
                                ' Value1 and the key "ID" & lnCounter share a counter that rises
                                ' only when an entry is added, so keys run ID0, ID1 and so on
                                ' without gaps.
                                lcData.Value1 = lnCounter
                                lcData.Value7 = lcKaryoku.Wisdom
                                lcData.Value4 = .Value14
                                If Not .Flag1 Then
                                    lcData.Value5 = lcKaryoku.Vitality
                                End If
                                llRet.Add(lcData, "ID" & lnCounter)
                                lnCounter += 1
                            End If
                    End Select
                End If
            End With
        Next

        Return llRet
    End Function
    Public Function CalculateValue(ByVal site As Integer, ByVal terrain As GameLabels.TerrainType) As Integer
        Dim lcData As UnitRecord2 = Painter.IslandCatalog.FindWeapon(site)

        ' Coast scales by 0.8 and Mountain by 0.6; any other terrain keeps 1.0.
        Dim lfPer As Double = 1.0
        Select Case terrain
            Case GameLabels.TerrainType.Coast
                lfPer = 0.8
            Case GameLabels.TerrainType.Mountain
                lfPer = 0.6
        End Select

        ' Fix truncates toward zero. Example: Perception 205, a multiplier of 1.0 and Coast give
        ' 164.
        Return CInt(Fix(lcData.Perception * Painter.CompanyState.GetMoodMultiplier() * lfPer))
    End Function
    ''' <summary>クエストの達成を表に反映する</summary>
    Public Sub Activate(ByVal id As Integer)
        ' If the id has no plot, FindSlot returns a new record outside _plots, so the flag change
        ' is not kept.
        Dim lgQuest As ExtendedCounters = FindSlot(id)
        lgQuest.Flag1 = True
    End Sub
    ''' <summary>クエストの達成を表から消去する</summary>
    Public Sub Deactivate(ByVal id As Integer)
        ' As in Activate, an id with no plot leaves _plots unchanged.
        Dim lgQuest As ExtendedCounters = FindSlot(id)
        lgQuest.Flag1 = False
    End Sub
    ''' <summary>地名に一致するクエストが存在するかを確認する</summary>
    Public Function HasSlot(ByVal site As Integer, ByVal slot As Integer) As Boolean
        Dim ldRet As Boolean = False

        For Each lcSample As ExtendedCounters In _plots
            With lcSample
                ' Matches on both the site (Value2) and the slot (Value3).
                If .Value2 = site AndAlso .Value3 = slot Then
                    ldRet = True
                    Exit For
                End If
            End With
        Next

        Return ldRet
    End Function
    ''' <summary>地名に一致するクエストのメンバーIDを返す</summary>
    Public Function GetSlotKey(ByVal site As Integer, ByVal slot As Integer) As Integer
        Dim liRet As Integer = 0

        For Each lcSample As ExtendedCounters In _plots
            With lcSample
                ' Returns the plot's Value1 for the site and slot pair, or 0 when none matches.
                If .Value2 = site AndAlso .Value3 = slot Then
                    liRet = .Value1
                    Exit For
                End If
            End With
        Next

        Return liRet
    End Function
    ''' <summary>建設値を返す</summary>
    Public Function GetRewardData(ByVal id As Integer) As Object
        Dim lcReturn As Object = 0                                    '戻り値
        Dim lgQuest As ExtendedCounters = FindSlot(id)

        ' Returns a boxed Integer 0 when no building is set, otherwise the stage's Level, so
        ' callers get an Object either way.
        If 0 < lgQuest.Value5 Then
            '建設建造物がある
            Dim lcData As CharacterRecord2 = Painter.IslandCatalog.FindStage(lgQuest.Value5)
            lcReturn = lcData.Level
        End If

        Return lcReturn
    End Function
    ''' <summary>
    '''フェイズデータを取得する
    ''' </summary>
    Public Function FindSlot(ByVal id As Integer) As ExtendedCounters
        Dim lgResource As ExtendedCounters
        Try
            ' Any failure, such as a missing key, yields a new ExtendedCounters that is not added
            ' to _plots. Callers always get an object, but writes to it are not stored.
            lgResource = DirectCast(_plots.Item("ID" & id), ExtendedCounters)
        Catch ex As Exception
            lgResource = New ExtendedCounters("王国見聞録Ⅲ")
        End Try

        Return lgResource
    End Function
    Private Sub AppendEntry(ByRef list As Collection, ByVal kind As GameLabels.ActionKind)     '請求要素
        Dim lcResource As New Row(1)
        ' The first text is the list's count before the add, which gives each entry its zero-based
        ' position. The second text is the action kind.
        lcResource.SetText(0, list.Count)
        lcResource.SetText(1, kind)

        list.Add(lcResource)
    End Sub
End Class
