' Manages facility slots, the ExtendedCounters held in _plots and fetched through FindSlot. It
' works out which actions a slot may take and updates the slot's counters as building, experience,
' wear and dissatisfaction change. Values per type and level come from IslandCatalog.TowerList
' through small lookup helpers, which return 0 when no row matches. BuildAvailableActions reads
' the slot state (Value5 building, Value7 level, Flag1 set once the cost is paid) and the
' predicate helpers to choose actions. The apply and report methods then change Value9 to Value12
' and, when given an effect collection, add TextLine messages to it. When a slot is the target of
' the active request held in _calendar or Gold, reaching the goal reports the reward, marks the
' request claimed and clears that ID.
Partial Public Class BountyBoard

    ''' <summary>
    ''' 現在の拠点で指定された生産活動/建設にかかわるアクション内容を作成します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <param name="仕事ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BuildAvailableActions(キャラID As Integer, 仕事ID As Integer) As Collection
        ' The result is a Collection of action kinds filled through AppendEntry. The slot's state
        ' decides which group applies: Value5 is the building (stage) ID, and Flag1 is set True by
        ' TryFinishSlotBuild once the cost is paid.
        Dim 戻り値 As New Collection
        ' The slot is found through the key GetSlotKey builds from both IDs, while every other
        ' method here passes a slot ID straight to FindSlot.
        Dim キャラ As ExtendedCounters = FindSlot(GetSlotKey(キャラID, 仕事ID))
        ' This group covers slots with no building: Flag1 False gives only Purchase, and Flag1
        ' True gives Sell and Build. A slot with a building and Flag1 True gets nothing here; the
        ' after-construction block further down supplies its list.
        If キャラ.Flag1 = False And キャラ.Value5 = 0 Then
            '雇用時(まだどこにも所属していない)
            '雇用
            AppendEntry(戻り値, GameLabels.ActionKind.Purchase)
        ElseIf キャラ.Flag1 = True And キャラ.Value5 = 0 Then
            '待機中(所属を解除した（以降で雇用、配属が可能）)
            '配属
            AppendEntry(戻り値, GameLabels.ActionKind.Sell)
            '離職
            AppendEntry(戻り値, GameLabels.ActionKind.Build)
        End If
        ' Here a building is assigned but not yet paid for. The actions depend on the facility
        ' type of its stage record, and the block ends with a jump past the after-construction
        ' checks so that the two lists never mix.
        If キャラ.Value5 > 0 And キャラ.Flag1 = False Then
            '建設中
            Dim 仕事 As CharacterRecord2 = Painter.IslandCatalog.FindStage(キャラ.Value5)
            ' The stage record's Level field holds the facility type.
            Dim 建設種別 As GameLabels.FacilityType = 仕事.Level
            Select Case 建設種別
                Case GameLabels.FacilityType.Market
                    AppendEntry(戻り値, GameLabels.ActionKind.Purchase)
                    AppendEntry(戻り値, GameLabels.ActionKind.Sell)
                    AppendEntry(戻り値, GameLabels.ActionKind.Discard)
                    AppendEntry(戻り値, GameLabels.ActionKind.Lottery)
                Case GameLabels.FacilityType.Labyrinth
                    ' Value1 is used as the slot's own ID throughout, for example when it is
                    ' matched against a request's StartDay. Explore needs an explorer found for
                    ' the equipment tied to that ID; otherwise Permit is offered instead.
                    Dim 船ID As Integer = Painter.Expedition.FindEquipmentId(キャラ.Value1)
                    If Painter.Expedition.IsExplorerFound(船ID) = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Explore)
                    Else
                        AppendEntry(戻り値, GameLabels.ActionKind.Permit)
                    End If
                Case GameLabels.FacilityType.Bank
                    ' Borrow is capped at three loans. With 2 loans both Borrow and Repay appear,
                    ' and with 3 only Repay appears, plus the Exchange that is always added.
                    If Painter.CompanyState.GetLoanCount < 3 Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Borrow)
                    End If
                    ' Repay stays available with no open loans for as long as HasPaidOffDebt is
                    ' False.
                    If Painter.CompanyState.GetLoanCount > 0 Or Painter.CompanyState.HasPaidOffDebt = False Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Repay)
                    End If
                    AppendEntry(戻り値, GameLabels.ActionKind.Exchange)
                Case GameLabels.FacilityType.Shipyard
                    AppendEntry(戻り値, GameLabels.ActionKind.Repair)
                    AppendEntry(戻り値, GameLabels.ActionKind.Change)
                    AppendEntry(戻り値, GameLabels.ActionKind.Purchase)
                    AppendEntry(戻り値, GameLabels.ActionKind.Sell)
                    ' Renovate takes precedence: Manage is offered only when the slot is not the
                    ' current Renovate target.
                    If IsCurrentTarget(キャラ.Value1, GameLabels.ActionKind.Renovate) = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Renovate)
                    ElseIf IsCurrentTarget(キャラ.Value1, GameLabels.ActionKind.Manage) = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Manage)
                    End If
                Case GameLabels.FacilityType.Arena
                    ' When AutoExplore is True no action is added, even if IsRankUnlocked is also True.
                    If Painter.Expedition.AutoExplore = True Then

                    ElseIf Painter.Expedition.IsRankUnlocked = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Register)
                    End If
                Case GameLabels.FacilityType.Smithy
                    ' Repair and Create each depend on their own Finance flag, so a smithy may
                    ' offer none, one or both of them before the Renovate/Manage pair.
                    If Painter.Finance.HasActiveProjects = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Repair)
                    End If
                    If Painter.Finance.HasCompletedResearch = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Create)
                    End If
                    If IsCurrentTarget(キャラ.Value1, GameLabels.ActionKind.Renovate) = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Renovate)
                    ElseIf IsCurrentTarget(キャラ.Value1, GameLabels.ActionKind.Manage) = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Manage)
                    End If
                Case GameLabels.FacilityType.AgencyOffice
                    If Painter.Finance.IsProxyFree(キャラ.Value1) = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Request)
                    End If
                Case GameLabels.FacilityType.AntiqueShop
                    AppendEntry(戻り値, GameLabels.ActionKind.BuyBack)
                    AppendEntry(戻り値, GameLabels.ActionKind.Purchase)
                    AppendEntry(戻り値, GameLabels.ActionKind.Exchange)
                    If Painter.FleetState.HasStockpile = True Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Sell)
                    End If
                Case GameLabels.FacilityType.Government
                    AppendEntry(戻り値, GameLabels.ActionKind.Permit)
                    If Painter.CompanyState.GetPurchaseCount < 3 Then
                        AppendEntry(戻り値, GameLabels.ActionKind.Invest)
                    End If
                Case GameLabels.FacilityType.Harbor
                    ' Depart and Command are always offered, and Request is added at most once.
                    AppendEntry(戻り値, GameLabels.ActionKind.Depart)
                    ' Exit For keeps the request action to a single entry, however many
                    ' decorations match CompanyState.CurrentIsland.
                    For Each e As AttributeStats In _decorations
                        With e
                            If .Attribute05 = Painter.CompanyState.CurrentIsland Then
                                AppendEntry(戻り値, GameLabels.ActionKind.Request)
                                Exit For
                            End If
                        End With
                    Next
                    ' Offers waiting to be accepted are on the same harbor board (HarborPanel).
                    If _offers.Count > 0 AndAlso 戻り値.Count = 1 Then AppendEntry(戻り値, GameLabels.ActionKind.Request)
                    ' Remote production and transport orders (PortProduction) are given at the harbor.
                    AppendEntry(戻り値, GameLabels.ActionKind.Command)
                Case GameLabels.FacilityType.Tavern
                    AppendEntry(戻り値, GameLabels.ActionKind.Request)
                Case Else
                    '依頼をしていた場合
                    If _calendar.GetValue > 0 Then
                        Dim 依頼 As EventRecord = Painter.IslandCatalog.FindMount(CInt(_calendar.GetValue))
                        If 依頼.StartDay = キャラ.Value1 Then
                            '依頼内容(対象）だった場合
                            Select Case 依頼.TriggerX
                                Case GameLabels.FacilityAction.ComplaintResolution
                                    AppendEntry(戻り値, GameLabels.ActionKind.Negotiate)
                                Case GameLabels.FacilityAction.Restoration
                                    AppendEntry(戻り値, GameLabels.ActionKind.Repair)
                            End Select
                        End If
                    End If
                    ' Purchase is also offered when FindSiteId returns a positive site for this
                    ' slot and IsClaimed reports that site as claimed.
                    Dim t5 As Integer = FindSiteId(キャラ.Value1, 1)
                    If t5 > 0 Then
                        If IsClaimed(t5) = True Then
                            AppendEntry(戻り値, GameLabels.ActionKind.Purchase)
                        End If
                    End If
            End Select
            ' Jumping to the end keeps the after-construction actions out of the list for a slot
            ' still under construction.
            GoTo EndProcedure
        End If
        '建設後
        If キャラ.Value5 > 0 Then
            Dim 仕事 As CharacterRecord2 = Painter.IslandCatalog.FindStage(キャラ.Value5)
            Dim 建設種別 As GameLabels.FacilityType = 仕事.Level
            ' Manage needs a built level and experience still below that level's threshold;
            ' HasExpSurplus returns True in exactly that case.
            If キャラ.Value7 > 0 Then
                If HasExpSurplus(キャラ.Value1) = True Then
                    AppendEntry(戻り値, GameLabels.ActionKind.Manage)
                End If
            End If
            ' Value9 is dissatisfaction, raised by ApplyBuildingDecay and lowered by
            ' ApplyWorkerSatisfaction. Value12 is wear, raised by ApplyBuildingWear and lowered by
            ' ApplyRepair.
            If キャラ.Value9 > 0 Then
                AppendEntry(戻り値, GameLabels.ActionKind.Negotiate)
            End If
            If キャラ.Value12 > 0 Then
                AppendEntry(戻り値, GameLabels.ActionKind.Repair)
            End If
            ' Every facility type except a tourist site can be changed.
            If 建設種別 <> GameLabels.FacilityType.TouristSite Then
                AppendEntry(戻り値, GameLabels.ActionKind.Change)
            End If
            If IsUpgradeAffordable(キャラ.Value1) = True Then
                AppendEntry(戻り値, GameLabels.ActionKind.Renovate)
            End If
            ' Demolish needs level 1 or above, while IsBuildAffordable can be True only at level
            ' 0, so Demolish and Build never appear together.
            If キャラ.Value7 > 0 Then
                AppendEntry(戻り値, GameLabels.ActionKind.Demolish)
            End If
            If IsBuildAffordable(キャラ.Value1) = True Then
                AppendEntry(戻り値, GameLabels.ActionKind.Build)
            End If
        End If
EndProcedure:
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャラクターの経験値を加算します(戦闘等に使用)
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <param name="値"></param>
    ''' <remarks></remarks>
    Public Sub ReportExperienceGain(キャラID As Integer, 値 As Integer, Optional ByRef エフェクト As Collection = Nothing)
        ' Experience lives in Value10 and is capped at the threshold for the slot's building
        ' (Value5) and level (Value7). Reaching the threshold does not raise the level here; it
        ' only drives the request message, and IsUpgradeAffordable compares Value10 with the same
        ' threshold.
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            .AddToValue10(値)
            Dim レベルアップ As Boolean = False
            ' Example: threshold 100, Value10 90 and a gain of 20 give 110, which is clamped to
            ' 100 and flagged. With no TowerList row the threshold is 0, so any total of 0 or more
            ' is clamped to 0.
            If GetLevelExpThreshold(.Value5, .Value7) <= .Value10 Then
                'レベルアップした
                .Value10 = GetLevelExpThreshold(.Value5, .Value7)
                レベルアップ = True
            End If
            If IsNothing(エフェクト) = False Then
                ' The progress line is built whenever a collection is passed. Passing Before 1 to
                ' Collection.Add puts it ahead of the entries already there.
                Dim p1 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の経験値 value / " & GetLevelExpThreshold(.Value5, .Value7), .Value10, 0, 0, 300, 20)
                エフェクト.Add(p1, , 1)
                ' The request is reported, claimed and cleared only when the caller passes an
                ' effect collection; without one, a level-up leaves Gold untouched.
                If レベルアップ = True Then
                    '依頼をしていた場合(達成の表記）
                    If Gold > 0 Then
                        Dim 依頼 As EventRecord = Painter.IslandCatalog.FindMount(Gold)
                        If 依頼.StartDay = キャラID Then
                            '依頼内容(対象）だった場合
                            Dim p2 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の依頼を達成しました", 0, 0, 300, 20)
                            エフェクト.Add(p2)
                            Dim 報告 As String = DescribeReward(依頼.Radius, 依頼.RewardMin, 依頼.RewardMax)
                            Dim p3 As New GraphicsHelpers.TextLine(報告, 0, 0, 300, 20)
                            エフェクト.Add(p3)
                            MarkClaimed(依頼.EventId)
                            Gold = 0
                        End If
                    End If
                End If
            End If
        End With
    End Sub
    ''' <summary>
    '''  指定したキャラクターのレベルの値を返します(戦闘等に使用)
    ''' </summary>
    ''' <param name="種類"></param>
    ''' <param name="レベル"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLevelExpThreshold(種類 As Integer, レベル As Integer) As Integer
        ' Integer = Nothing is 0, which is what is returned when TowerList has no row for this type and
        ' level. The first matching row wins. TowerList columns: Value2 type, Value3 level, Value4 build
        ' cost, Value5 requirement, Value6 experience threshold, Value7 dissatisfaction cap.
        Dim 戻り値 As Integer = Nothing
        ' Each call scans the whole catalog list, and ReportExperienceGain may call this up to
        ' three times for a single gain.
        Dim 一覧 As Collection = Painter.IslandCatalog.TowerList
        For Each ch As SevenIntRecord In 一覧
            If ch.Value2 = 種類 Then
                If ch.Value3 = レベル Then
                    戻り値 = ch.Value6
                    Exit For
                End If
            End If
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャラクターの経験値が必要経験値に満たないかをboolで返します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasExpSurplus(キャラID As Integer) As Boolean
        ' A Boolean set to Nothing is False, which is the result for a slot with no building or no
        ' level.
        Dim 戻り値 As Boolean = Nothing
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            If .Value5 > 0 Then
                If .Value7 > 0 Then
                    Dim 必要経験値 As Integer = GetLevelExpThreshold(.Value5, .Value7)
                    ' The result is True when the threshold exceeds Value10, meaning experience
                    ' has not yet reached it. Example: threshold 100 with experience 60 gives
                    ' True, and with 100 gives False. A missing row gives a threshold of 0, which
                    ' experience of 0 or more never falls below.
                    If 必要経験値 > .Value10 Then
                        戻り値 = True
                    End If
                End If
            End If
        End With
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャラクターの建設値を加算し、完成したかを返します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <param name="値"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryCompleteLevelUp(キャラID As Integer, 値 As Integer, Optional ByRef エフェクト As Collection = Nothing) As Boolean
        ' Build progress builds up in Value11 against the cost of the next level (Value7 + 1). The
        ' result is True only when that level is reached during this call.
        Dim 戻り値 As Boolean = Nothing
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            .AddToValue11(値)
            ' Example: at level 1 with a level-2 cost of 50, progress 40 plus 15 gives 55, so the
            ' level becomes 2 and progress resets to 0; the extra 5 is not carried over. A missing
            ' row gives a cost of 0, so the check passes for any progress of 0 or more.
            If GetBuildCost(.Value5, .Value7 + 1) <= .Value11 Then
                'レベルアップした
                .Value7 += 1
                戻り値 = True
                ' Progress and experience both restart at zero for the new level, so for a
                ' non-zero threshold IsUpgradeAffordable stays False until ReportExperienceGain
                ' reaches the new level's threshold again.
                .Value11 = 0
                .Value10 = 0
                If IsNothing(エフェクト) = False Then
                    Dim p1 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "Lv" & .Value7 & "が完成しました", 0, 0, 300, 20)
                    エフェクト.Add(p1)
                    ' Completion runs when the calendar holds a request and the request found
                    ' through Gold starts at this slot. The completion messages, MarkClaimed and
                    ' the unlock notices appear only when an effect collection was passed.
                    If _calendar.GetValue > 0 Then
                        '依頼をしていた場合(達成の表記）
                        Dim 依頼 As EventRecord = Painter.IslandCatalog.FindMount(Gold)
                        If 依頼.StartDay = キャラID Then
                            '依頼内容(対象）だった場合
                            Dim p2 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の依頼を達成しました", 0, 0, 300, 20)
                            エフェクト.Add(p2)
                            Dim 報告 As String = DescribeReward(依頼.Radius, 依頼.RewardMin, 依頼.RewardMax)
                            Dim p3 As New GraphicsHelpers.TextLine(報告, 0, 0, 300, 20)
                            エフェクト.Add(p3)
                            MarkClaimed(依頼.EventId)
                            ' The unlock notices depend on the facility type of the slot's
                            ' building.
                            Dim x As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
                            Dim 建設種別 As GameLabels.FacilityType = x.Level
                            Select Case 建設種別
                                Case GameLabels.FacilityType.Shipyard
                                    Dim 情報 As Collection = Painter.IslandCatalog.KeyList
                                    ' Shipyard: every KeyList row whose Value2 is this slot and
                                    ' whose Value3 equals the new level names a map record
                                    ' (Value4) that can now be built. Several rows can match, and
                                    ' each gets its own line.
                                    For Each s As FourIntRecord In 情報
                                        If s.Value2 = キャラID Then
                                            '固有があれば'
                                            If .Value7 = s.Value3 Then
                                                Dim 獲得 As RecordEntry = Painter.IslandCatalog.FindMap(s.Value4)
                                                Painter.AddTextItem(エフェクト, 獲得.RecordName & "を建造できるようになりました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                                            End If
                                        End If
                                    Next
                                Case GameLabels.FacilityType.Smithy
                                    Dim 情報 As Collection = Painter.IslandCatalog.GateList
                                    ' Smithy: the first GateList row whose Value2 equals the
                                    ' slot's Value2 picks the weapon group. The message uses the
                                    ' new level as the rank, and groups not listed here add no
                                    ' text.
                                    For Each k As ThreeIntRecord In 情報
                                        If k.Value2 = .Value2 Then
                                            Select Case k.Value3
                                                Case GameLabels.WeaponGroup.SwordAndGreatsword
                                                    Painter.AddTextItem(エフェクト, "ランク" & .Value7 & "の剣、長剣を作成できるようになりました(要レシピ)", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                                                Case GameLabels.WeaponGroup.SpearAndLongspear
                                                    Painter.AddTextItem(エフェクト, "ランク" & .Value7 & "の槍、長槍を作成できるようになりました(要レシピ)", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                                                Case GameLabels.WeaponGroup.BowAndCrossbow
                                                    Painter.AddTextItem(エフェクト, "ランク" & .Value7 & "の弓、弩を作成できるようになりました(要レシピ)", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                                                Case GameLabels.WeaponGroup.ClothesAndArmor
                                                    Painter.AddTextItem(エフェクト, "ランク" & .Value7 & "の服、鎧、重鎧を作成できるようになりました(要レシピ)", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                                            End Select
                                            Exit For
                                        End If
                                    Next
                            End Select
                            ' Clearing Gold keeps the same request from being reported again.
                            Gold = 0
                        End If
                    End If
                End If
            Else
                ' Below the cost, the message shows progress against the next level's cost.
                If IsNothing(エフェクト) = False Then
                    Dim p4 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の建設値が value / " & GetBuildCost(.Value5, .Value7 + 1) & "になりました", .Value11, 0, 0, 300, 20)
                    エフェクト.Add(p4)
                End If
            End If
        End With
        Return 戻り値
    End Function
    ''' <summary>
    '''  指定したキャラクターの必要建設値の値を返します
    ''' </summary>
    ''' <param name="職種"></param>
    ''' <param name="レベル"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBuildCost(職種 As Integer, レベル As Integer) As Integer
        ' Returns 0 when TowerList has no row for this type and level.
        Dim 戻り値 As Integer = Nothing
        ' This is the same TowerList scan as GetLevelExpThreshold but reads the Value4 column.
        ' Callers pass Value7 + 1 to get the next level's cost and Value7 to get the current
        ' level's.
        Dim 一覧 As Collection = Painter.IslandCatalog.TowerList
        For Each ch As SevenIntRecord In 一覧
            If ch.Value2 = 職種 Then
                If ch.Value3 = レベル Then
                    戻り値 = ch.Value4
                    Exit For
                End If
            End If
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャラクターが現在修繕可能かをboolで返します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsUpgradeAffordable(キャラID As Integer) As Boolean
        ' The result is True only for a slot with a building at level 1 to 4, no wear, and
        ' experience at or above that level's threshold. Example: level 2, threshold 80, wear 0
        ' and experience 80 give True; the same slot with wear 5, or at level 5, gives False.
        Dim 戻り値 As Boolean = Nothing
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            If .Value5 > 0 Then
                If .Value7 > 0 Then
                    ' Level 5 is the top, so upgrades are offered only from levels 1 to 4.
                    If .Value7 < 5 Then
                        Dim 必要建設 As Integer = GetLevelExpThreshold(.Value5, .Value7)
                        ' Any wear blocks renovation until ApplyRepair brings Value12 back to 0. A
                        ' missing threshold row counts as 0, so any experience of 0 or more passes
                        ' the next check.
                        If .Value12 = 0 Then
                            If .Value10 >= 必要建設 Then
                                戻り値 = True
                            End If
                        End If
                    End If
                End If
            End If
        End With
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャラクターが現在派遣可能かをboolで返します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsBuildAffordable(キャラID As Integer) As Boolean
        ' The result is True while the slot has a building still at level 0 and its progress is
        ' below the level-1 cost, meaning construction is still open.
        Dim 戻り値 As Boolean = Nothing
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            If .Value5 > 0 Then
                If .Value7 = 0 Then
                    Dim 必要建設 As Integer = GetBuildCost(.Value5, .Value7 + 1)
                    ' Example: with a level-1 cost of 100, progress 60 gives True and progress 100
                    ' gives False. With no level-1 row the cost is 0, and the result stays False
                    ' for progress of 0 or more.
                    If 必要建設 > .Value11 Then
                        戻り値 = True
                    End If
                End If
            End If
        End With
        Return 戻り値
    End Function
    ''' <summary>
    ''' キャラクターの損耗度を必要建設値の値％分増やす
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <remarks></remarks>
    Public Sub ApplyBuildingWear(キャラID As Integer, 値 As Integer)
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            If .Value5 > 0 Then
                ' Wear is a percentage of the current level's cost and is capped at that cost. At
                ' level 0 the lookup asks for level 0, which gives 0 unless TowerList has such a
                ' row.
                Dim 必要建設 As Integer = GetBuildCost(.Value5, .Value7)
                ' The division runs in Double and Fix truncates toward zero. Cost 250 with 値 10
                ' gives 2.5 * 10 = 25; cost 30 with 値 5 gives 1.5, truncated to 1.
                Dim t2 As Integer = Fix((必要建設 / 100) * 値)
                .AddToValue12(t2)
                ' The clamp keeps wear no higher than the cost. Example: wear 240 plus 25 with a
                ' cost of 250 stops at 250.
                If .Value12 > 必要建設 Then
                    .Value12 = 必要建設
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' キャラクターの不満度を値％分増やす(最低5)
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <remarks></remarks>
    Public Sub ApplyBuildingDecay(キャラID As Integer, 値 As Integer)
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            If .Value5 > 0 Then
                ' GetLevelExpReward reads TowerList's dissatisfaction column, which serves both as
                ' the base for the percentage and as the cap on Value9.
                Dim 必要建設 As Integer = GetLevelExpReward(.Value5, .Value7)
                Dim t2 As Integer = Fix((必要建設 / 100) * 値)
                ' Each call adds at least 5: a cap of 40 with 値 10 gives 4, which is raised to 5.
                ' With no row the cap is 0, so 5 is added and the clamp then sets Value9 to 0.
                If t2 < 5 Then t2 = 5
                .AddToValue9(t2)
                If .Value9 > 必要建設 Then
                    .Value9 = 必要建設
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' 指定したキャラクターの建造可能の一覧を取得します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAvailableRecipes(キャラID As Integer) As ArrayList
        ' Lists the catalog stages this slot may build, as display rows. Each stage must be
        ' cleared, allowed for the slot's terrain, and pass the mine and tourist-site checks
        ' below.
        Dim 戻り値 As New ArrayList
        Dim 仕事種類取得 As GameLabels.TerrainType
        Dim 一覧 As Collection = Painter.IslandCatalog.StageList
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        仕事種類取得 = CType(キャラ.Value4, GameLabels.TerrainType)
        For Each j As CharacterRecord2 In 一覧
            With j
                If .IsCleared = True Then
                    Dim 建設可能 As Boolean = False
                    Select Case 仕事種類取得
                        Case GameLabels.TerrainType.Coast
                            建設可能 = .IsVisited
                        Case GameLabels.TerrainType.Plain
                            建設可能 = .IsMarked
                        Case GameLabels.TerrainType.Mountain
                            建設可能 = .IsRecruited
                    End Select
                    Dim 種別 As GameLabels.FacilityType = .Level
                    ' A shipbuilding facility is listed only if this slot kind has none yet and
                    ' GetCapacity(Speed) reaches the Defense value from the catalog.
                    If 種別 = GameLabels.FacilityType.Mine Then
                        If 建設可能 = True Then
                            建設可能 = False
                            If HasBuildingOfCategory(キャラ.Value2, 種別) = False Then
                                Dim 船種類 As UnitRecord2 = Painter.IslandCatalog.FindWeapon(キャラ.Value2)
                                If 船種類.Endurance > 0 Then
                                    Dim 建造情報 As ProfileRecord = Painter.IslandCatalog.FindEnemy(船種類.Endurance)
                                    If Painter.CompanyState.GetCapacity(建造情報.Speed) >= 建造情報.Defense Then
                                        建設可能 = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If 建設可能 = True Then
                        ' A tourist site is filtered only when the stage IsUnlocked. It is then
                        ' offered only if no plot already holds that stage ID, because
                        ' HasBuildingOfType matches Value5 exactly.
                        If .IsUnlocked = True Then
                            If 種別 = GameLabels.FacilityType.TouristSite Then
                                建設可能 = False
                                If HasBuildingOfType(.Number) = False Then
                                    建設可能 = True
                                End If
                            End If
                        End If
                    End If
                    If 建設可能 = True Then
                        ' The row's columns are: 0 a fixed 0, 1 the stage label, 2 the facility
                        ' type label, 3 the rank, 4 the level-1 build cost, and 5 the stage
                        ' number.
                        Dim t2 As New Row(5)
                        t2.SetText(0, 0)
                        t2.SetText(1, .Label)
                        t2.SetText(2, Painter.Labels.FacilityTypeLabel(.Level))
                        t2.SetText(3, .Rank)
                        ' A rank above workshop level 0 is marked with the alternate text
                        ' "ff0000", but the stage stays in the list.
                        If .Rank > Painter.CompanyState.GetWorkshopLevel(0) Then
                            t2.SetAltText(3, "ff0000")
                        End If
                        ' TowerList is keyed here by the stage number, the same ID that a slot
                        ' stores in Value5.
                        t2.SetText(4, GetBuildCost(.Number, 1).ToString)
                        t2.SetText(5, .Number)
                        戻り値.Add(t2)
                    End If
                End If
            End With
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャラクターが現在改築に必要な不満度を返します(戦闘等に使用)
    ''' </summary>
    ''' <param name="職種"></param>
    ''' <param name="レベル"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLevelExpReward(職種 As Integer, レベル As Integer) As Integer
        ' Reads the Value7 column, which ApplyBuildingDecay uses as the dissatisfaction cap; the
        ' result is 0 when no row matches.
        Dim 戻り値 As Integer = Nothing
        Dim 一覧 As Collection = Painter.IslandCatalog.TowerList
        For Each ch As SevenIntRecord In 一覧
            If ch.Value2 = 職種 Then
                If ch.Value3 = レベル Then
                    戻り値 = ch.Value7
                    Exit For
                End If
            End If
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャラクターが現在所属している施設の同種類の数を返します
    ''' </summary>
    ''' <param name="キャラ種類"></param>
    ''' <param name="建物情報"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CountMatchingSlots(キャラ種類 As Integer, 建物情報 As Integer) As Integer
        ' Counts plots that hold this building ID, have the given kind in Value2 and are at level
        ' 1 or above. Slots still at level 0 are left out, whatever their Flag1.
        Dim 戻り値 As Integer = 0
        For Each キャラ As ExtendedCounters In _plots
            With キャラ
                If .Value5 = 建物情報 Then
                    If .Value2 = キャラ種類 Then
                        If .Value7 > 0 Then
                            戻り値 += 1
                        End If
                    End If
                End If
            End With
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定した要素のキャラクターがいるかチェックする
    ''' </summary>
    ''' <param name="要素"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasBuildingOfType(要素 As Integer) As Boolean
        ' Any plot whose Value5 equals this ID counts, whatever its level or Flag1.
        Dim 戻り値 As Boolean = False
        For Each キャラ As ExtendedCounters In _plots
            With キャラ
                If .Value5 = 要素 Then
                    戻り値 = True
                    Exit For
                End If
            End With
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定した要素のキャラクターがいるかチェックする
    ''' </summary>
    ''' <param name="要素"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasBuildingOfCategory(要素 As Integer, 仕事種別 As GameLabels.FacilityType) As Boolean
        ' Compares facility types rather than building IDs. A plot counts when it has a building,
        ' its Value2 matches the given value, and its stage's Level equals the type.
        ' GetAvailableRecipes uses this to withhold Mine stages when a plot with the same Value2
        ' already has one.
        Dim 戻り値 As Boolean = False
        For Each キャラ As ExtendedCounters In _plots
            With キャラ
                If .Value5 > 0 Then
                    If .Value2 = 要素 Then
                        Dim i23 As Integer = キャラ.Value5
                        Dim 仕事 As CharacterRecord2 = Painter.IslandCatalog.FindStage(i23)
                        Dim 仕事種別_tmp As GameLabels.FacilityType = 仕事.Level
                        If 仕事種別 = 仕事種別_tmp Then
                            戻り値 = True
                            Exit For
                        End If
                    End If
                End If
            End With
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャ行動をキャンセルする
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <remarks></remarks>
    Public Sub ResetSlot(キャラID As Integer)
        ' Clears the slot's building and all of its progress. Links to other slots are undone
        ' first, while their IDs can still be read.
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            ' The default indexer's three entries hold the IDs of linked slots. Each linked slot's
            ' Value15 points back here and is cleared together with the forward link.
            For i As Integer = 0 To 2
                If キャラ(i) > 0 Then
                    Dim たのしさ = FindSlot(キャラ(i))
                    With たのしさ
                        .Value15 = 0
                    End With
                    キャラ(i) = 0
                End If
            Next
            ' Value15 is this slot's own back-link. The slot it names has this slot's ID removed
            ' from whichever of its three entries holds it.
            If .Value15 > 0 Then
                Dim たのしさ = FindSlot(キャラ.Value15)
                With たのしさ
                    For i As Integer = 0 To 2
                        If たのしさ(i) = キャラ.Value1 Then
                            たのしさ(i) = 0
                        End If
                    Next
                End With
            End If
            ' The building, owner name, level, experience, build progress, wear and
            ' dissatisfaction all return to 0, along with the extra values and indexed flags.
            ' Value1, Value2, Value4 and Flag1 are not touched here.
            .Value8 = 0
            .Value5 = 0
            .Value6 = 0
            .Value10 = 0
            .Value7 = 0
            .Value11 = 0
            .Value12 = 0
            .Value9 = 0
            .Value16 = 0
            .Value14 = 0
            .Value13 = 0
            For i As Integer = 0 To 7
                キャラ.SetExtraValue(i, 0)
            Next
            .Flag2 = False
            .Flag3 = False
            For i As Integer = 0 To 2
                キャラ.SetIndexedFlag(i, 0)
            Next
        End With
    End Sub
    ''' <summary>
    ''' 指定した人名のキャラクターがいるかチェックする
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <remarks></remarks>
    Private Function HasSlotWithOwner(キャラID As Integer) As Boolean
        ' Value6 holds the person-name ID set by SetSlotBuilding. PickRandomSlotId relies on this
        ' check to avoid reusing a name.
        Dim 戻り値 As Boolean = False
        For Each キャラ As ExtendedCounters In _plots
            With キャラ
                If キャラ.Value6 = キャラID Then
                    戻り値 = True
                    Exit For
                End If
            End With
        Next
        Return 戻り値
    End Function

    ''' <summary>
    ''' 指定した建設種別のIDの名前を取得する
    ''' </summary>
    ''' <param name="建設種別"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBuildingName(建設種別 As Integer) As String
        ' For IDs of zero or below, an empty string is returned without a catalog lookup.
        Dim 戻り値 As String = ""
        If 建設種別 > 0 Then
            Dim t1 As CharacterRecord2 = Painter.IslandCatalog.FindStage(建設種別)
            戻り値 = t1.Label
        End If
        Return 戻り値
    End Function
    ''' <summary>
    ''' A TowerList lookup that reads the Value5 requirement column; the first match wins, and the
    ''' result is 0 when no row matches.
    ''' </summary>
    Public Function GetLevelRequirement(職種 As Integer, レベル As Integer) As Integer
        Dim 戻り値 As Integer = Nothing
        Dim 一覧 As Collection = Painter.IslandCatalog.TowerList
        For Each ch As SevenIntRecord In 一覧
            With ch
                If .Value2 = 職種 Then
                    If .Value3 = レベル Then
                        戻り値 = .Value5
                        Exit For
                    End If
                End If
            End With
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' Draws random RecipeList entries until one has a name ID that no plot's Value6 holds. The
    ''' loop has no other exit, so it needs at least one such entry with a non-zero Value; a drawn
    ''' Value of 0 counts as not found.
    ''' </summary>
    Public Function PickRandomSlotId() As Integer
        Dim 戻り値 As Integer = Nothing
        Dim 読み込み As Collection = Painter.IslandCatalog.RecipeList
        Do
            ' The index starts at 1 because Collection items are 1-based.
            Dim t1 As IntStringRecord = 読み込み(CommonUtils.NextRandom(1, 読み込み.Count))
            If HasSlotWithOwner(t1.Value) = False Then
                戻り値 = t1.Value
            End If
        Loop Until 戻り値 <> 0
        Return 戻り値
    End Function
    ''' <summary>
    ''' Looks up the label through FindRecipe; for IDs of zero or below, an empty string is
    ''' returned.
    ''' </summary>
    Public Function GetSlotLabel(仕事種類 As Integer) As String
        Dim 戻り値 As String = ""
        If 仕事種類 > 0 Then
            Dim 仕事種類情報 As IntStringRecord = Painter.IslandCatalog.FindRecipe(仕事種類)
            戻り値 = 仕事種類情報.Label
        End If
        Return 戻り値
    End Function
    Public Function GetSlotDisplayName(キャラID As Integer) As String
        ' Builds the name from two parts. The first is the person name (Value6), or else the unit
        ' name for Value2 followed by "の"; the second is the building label or, with no building,
        ' the terrain label.
        Dim 戻り値 As String = ""
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        If キャラ.Value6 > 0 Then
            '人名
            Dim t1 As IntStringRecord = Painter.IslandCatalog.FindRecipe(キャラ.Value6)
            戻り値 = t1.Label
        Else
            戻り値 = GetUnitName(キャラ.Value2) + "の"
        End If
        If キャラ.Value5 > 0 Then
            'と（状態)
            Dim i23 As Integer = キャラ.Value5
            Dim 仕事 As CharacterRecord2 = Painter.IslandCatalog.FindStage(i23)
            Dim 仕事種別 As GameLabels.FacilityType = 仕事.Level
            ' Labyrinth and Government replace the whole name, and Arena rebuilds it from the unit
            ' name even when a person name is set; every other type appends its label. Example: no
            ' person, unit name "A" and building label "B" give "AのB".
            Select Case 仕事種別
                Case GameLabels.FacilityType.Labyrinth
                    ' The labyrinth name comes from the character record tied to the equipment
                    ' found for this slot.
                    Dim t1 As Integer = Painter.Expedition.FindEquipmentId(キャラID)
                    Dim i1 As TenFieldRecord = Painter.IslandCatalog.FindCharacter(t1)
                    戻り値 = i1.Label
                Case GameLabels.FacilityType.Government
                    戻り値 = 仕事.Label
                Case GameLabels.FacilityType.Arena
                    戻り値 = GetUnitName(キャラ.Value2) + "の" + 仕事.Label
                Case Else
                    戻り値 += 仕事.Label
            End Select
        Else
            '職種
            戻り値 += Painter.Labels.TerrainTypeLabel(キャラ.Value4)
        End If
        Return 戻り値
    End Function
    ''' <summary>
    ''' 指定したキャラクターの損耗度を修復します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <param name="値"></param>
    ''' <remarks></remarks>
    Public Sub ApplyRepair(キャラID As Integer, 値 As Integer, Optional ByRef エフェクト As Collection = Nothing)
        ' Wear (Value12) is lowered by 値. Completion is recognised only when Value12 ends exactly
        ' at 0, and messages and request completion happen only when an effect collection is
        ' passed.
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            .SubtractFromValue12(値)
            If IsNothing(エフェクト) = False Then
                If .Value12 = 0 Then
                    Dim p1 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の修復が終わりました", 0, 0, 300, 20)
                    エフェクト.Add(p1)
                    ' Request completion counts only while Flag1 is False, the same state in which
                    ' BuildAvailableActions offers Repair for a restoration request. The request
                    ' is claimed and the calendar cleared so that it is not reported again.
                    If .Flag1 = False Then
                        If _calendar.GetValue > 0 Then
                            '依頼をしていた場合(達成の表記）
                            Dim 依頼 As EventRecord = Painter.IslandCatalog.FindMount(CInt(_calendar.GetValue))
                            If キャラ.Value1 = 依頼.StartDay Then
                                '依頼内容(対象）だった場合
                                Dim p2 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の依頼を達成しました", 0, 0, 300, 20)
                                エフェクト.Add(p2)
                                Dim 報告 As String = DescribeReward(依頼.Radius, 依頼.RewardMin, 依頼.RewardMax)
                                Dim p3 As New GraphicsHelpers.TextLine(報告, 0, 0, 300, 20)
                                エフェクト.Add(p3)
                                MarkClaimed(依頼.EventId)
                                _calendar.SetValue(0)
                            End If
                        End If
                    End If
                Else
                    ' Otherwise the message shows the remaining wear and passes 値 as the line's
                    ' value.
                    Dim p4 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の修復をしました　残り " & .Value12 & "(+value)", 値, 0, 0, 300, 20)
                    エフェクト.Add(p4)
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' 指定したキャラクターの従業員の不満を解消します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <param name="値"></param>
    ''' <remarks></remarks>
    Public Sub ApplyWorkerSatisfaction(キャラID As Integer, 値 As Integer, Optional ByRef エフェクト As Collection = Nothing)
        ' Follows the same pattern as ApplyRepair, but on dissatisfaction (Value9). Reaching 0
        ' gives the resolved message and, for a slot with Flag1 False that is the current
        ' request's target, claims the request and clears the calendar.
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            .SubtractFromValue9(値)
            If IsNothing(エフェクト) = False Then
                If .Value9 = 0 Then
                    Dim p1 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の従業員の不満が解消されました", 0, 0, 300, 20)
                    エフェクト.Add(p1)
                    If .Flag1 = False Then
                        If _calendar.GetValue > 0 Then
                            '依頼をしていた場合(達成の表記）
                            Dim 依頼 As EventRecord = Painter.IslandCatalog.FindMount(CInt(_calendar.GetValue))
                            If キャラ.Value1 = 依頼.StartDay Then
                                '依頼内容(対象）だった場合
                                Dim p2 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の依頼を達成しました", 0, 0, 300, 20)
                                エフェクト.Add(p2)
                                Dim 報告 As String = DescribeReward(依頼.Radius, 依頼.RewardMin, 依頼.RewardMax)
                                Dim p3 As New GraphicsHelpers.TextLine(報告, 0, 0, 300, 20)
                                エフェクト.Add(p3)
                                MarkClaimed(依頼.EventId)
                                _calendar.SetValue(0)
                            End If
                        End If
                    End If
                Else
                    Dim p4 As New GraphicsHelpers.TextLine(GetSlotDisplayName(キャラID) & "の従業員の不満を解消しています", 0, 0, 300, 20)
                    エフェクト.Add(p4)
                    ' The in-progress text gives the remaining dissatisfaction and the amount just
                    ' removed, for example "残り 12(+8)".
                    Painter.AddTextItem(エフェクト, "残り " & .Value9 & "(+" & 値 & ")", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' 指定したキャラクターに施設と人名を設定します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <param name="施設ID"></param>
    ''' <param name="人名ID"></param>
    ''' <remarks></remarks>
    Public Sub SetSlotBuilding(キャラID As Integer, 施設ID As Integer, 人名ID As Integer)
        ' Only the building ID and owner name change. Level, progress, wear and dissatisfaction
        ' keep their current values, and Flag1 is left as it is.
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            .Value5 = 施設ID
            .Value6 = 人名ID
        End With
    End Sub
    ''' <summary>
    ''' 完成済みの施設のレベルの合計を返します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SumCompletedLevels() As Integer
        ' Sums the levels of plots with Flag1 True and a building, so a paid slot at level 0 adds
        ' nothing.
        Dim 戻り値 As Integer = 0
        For Each キャラ As ExtendedCounters In _plots
            With キャラ
                If .Flag1 = True And .Value5 > 0 Then
                    戻り値 += .Value7
                End If
            End With
        Next
        Return 戻り値
    End Function
    ''' <summary>
    ''' 費用が足りていれば支払って施設を完成済みにします
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <remarks></remarks>
    Public Sub TryFinishSlotBuild(キャラID As Integer)
        ' Pays the full cost and sets Flag1 only when gold covers it; otherwise nothing changes
        ' and the caller gets no signal. Once Flag1 is True, BuildAvailableActions gives the slot
        ' the after-construction list.
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            Dim 費用 As Integer = GetSlotTotalCost(キャラID)
            If Painter.CompanyState.Gold >= 費用 Then
                Painter.CompanyState.RemoveGold(GetSlotTotalCost(キャラID), True)
                .Flag1 = True
            End If
        End With
    End Sub
    ''' <summary>
    ''' 指定したキャラクターの施設の合計費用を返します
    ''' </summary>
    ''' <param name="キャラID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSlotTotalCost(キャラID As Integer) As Integer
        ' The total is the base from CalculateValue on Value2 and Value4, plus 100 times the build
        ' cost of the current level. Example: a base of 300 and a level cost of 5 give 300 + 500 =
        ' 800. At level 0 the second part is 0 unless TowerList has a level-0 row.
        Dim 戻り値 As Integer = 0
        Dim キャラ As ExtendedCounters = FindSlot(キャラID)
        With キャラ
            Dim 基本費用 As Integer = CalculateValue(.Value2, .Value4)
            Dim 仕事 As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
            戻り値 = 基本費用 + GetBuildCost(仕事.Number, .Value7) * 100
        End With
        Return 戻り値
    End Function
End Class
