Partial Public Class BountyBoard

    ' キー "ID" + ID

    Public Function GetItemRows(ByVal ownerId As Integer) As ArrayList

        ' Returns one display row for each item entry owned by ownerId (SecondStat) whose Flag is
        ' still False, so entries already bought through UseItem drop out of the list. Column 2
        ' holds ThirdStat, which UseItem charges as the gold price, and column 3 holds FirstStat,
        ' the id that UseItem expects back. Column 0 is always written as "0".
        Dim result As New ArrayList
        Dim item As PlayerStats

        For Each item In Me.ItemEntries

            With item

                If .SecondStat = ownerId Then
                    If .Flag = False Then

                        Dim cells As New Row(3)
                        cells.SetText(0, CStr(0))

                        ' FourthStat selects the description in column 1, and FifthStat supplies
                        ' the quantity. A kind that is not listed in the Select leaves column 1
                        ' unwritten. ShipItem text has no count, and Lumber text has no unit
                        ' suffix.
                        Dim kind As GameLabels.LootKind = .FourthStat
                        Select Case kind
                            Case GameLabels.LootKind.BrokenItem
                                ' For broken items, SixthStat is looked up as a quest record. The
                                ' text shows its title, the label for its Stage as an equipment
                                ' kind, and Reward as the power value.
                                Dim quest As QuestRecord = Painter.IslandCatalog.FindBoss(.SixthStat)
                                cells.SetText(1, "壊れた" & quest.QuestTitle & "(" & Painter.Labels.EquipmentKindLabel(quest.Stage) & " 威力" & quest.Reward & ")" & .FifthStat & "個")
                            Case GameLabels.LootKind.Hammer
                                cells.SetText(1, "ハンマー" & .FifthStat & "個")
                            Case GameLabels.LootKind.Item
                                Dim material As QuestRecord = Painter.IslandCatalog.FindBoss(.SixthStat)
                                cells.SetText(1, material.QuestTitle & .FifthStat & "個")
                            Case GameLabels.LootKind.Resource
                                cells.SetText(1, Painter.Labels.ResourceGradeLabel(.SixthStat) & .FifthStat & "個")
                            Case GameLabels.LootKind.ShipItem
                                ' For ship items, SixthStat names a party record. Value2 is
                                ' rendered as a ship part and Value1 as a fleet bonus label.
                                Dim recruit As LabeledSixRecord = Painter.IslandCatalog.FindParty(.SixthStat)
                                cells.SetText(1, recruit.Label & "(" & Painter.Labels.ShipPartLabel(recruit.Value2) & " " & Painter.FleetState.GetBonusLabel(recruit.Value1) & ")")
                            Case GameLabels.LootKind.Ticket
                                cells.SetText(1, Painter.Labels.TicketGradeLabel(.SixthStat) & .FifthStat & "枚")
                            Case GameLabels.LootKind.Lumber
                                cells.SetText(1, "木材" & .FifthStat)
                        End Select
                        cells.SetText(2, .ThirdStat)
                        cells.SetText(3, .FirstStat)
                        result.Add(cells)
                    End If
                End If

            End With

        Next

        Return result

    End Function

    ''' <summary>
    ''' Buys the first entry whose FirstStat equals itemId and returns the gold spent. The result is
    ''' 0 when no entry matches or when gold is short. The loop stops at the first id match even if
    ''' the purchase is refused, so later entries with the same id are never tried.
    ''' </summary>
    Public Function UseItem(ByVal itemId As Integer) As Integer

        Dim cost As Integer = 0
        Dim item As PlayerStats

        For Each item In Me.ItemEntries
            With item
                If .FirstStat = itemId Then
                    If Painter.CompanyState.Gold >= .ThirdStat Then

                        cost = .ThirdStat
                        ' The flag is set before the gold is taken. Setting Flag True is what
                        ' hides the entry from GetItemRows afterwards.
                        .Flag = True
                        Painter.CompanyState.RemoveGold(.ThirdStat, True)

                        ' The reward kind comes from FourthStat, matching the column 1 text built
                        ' in GetItemRows. Most kinds pass SixthStat as the target and FifthStat as
                        ' the amount. ShipItem passes only SixthStat, so a single stockpile entry
                        ' is added whatever FifthStat holds.
                        Select Case CType(.FourthStat, GameLabels.LootKind)
                            Case GameLabels.LootKind.BrokenItem
                                Painter.Finance.AddBrokenItem(.SixthStat, .FifthStat)
                            Case GameLabels.LootKind.Hammer
                                Painter.CompanyState.AddHammers(.FifthStat)
                            Case GameLabels.LootKind.Item
                                Painter.Finance.AddFacility(.SixthStat, .FifthStat)
                            Case GameLabels.LootKind.Resource
                                Painter.CompanyState.AddWorkshopLevel(.SixthStat, .FifthStat)
                            Case GameLabels.LootKind.ShipItem
                                Painter.FleetState.AddStockpile(.SixthStat)
                            Case GameLabels.LootKind.Ticket
                                Painter.CompanyState.AddUpgradeLevel(.SixthStat, .FifthStat)
                            Case GameLabels.LootKind.Lumber
                                Painter.CompanyState.AddLumber(.FifthStat)
                        End Select

                    End If
                    Exit For
                End If
            End With

        Next
        Return cost

    End Function

    ''' <summary>
    ''' Builds one row per unit from WeaponList. The order of NextText assignments sets the column
    ''' layout: name, five counter values, grade letters for columns 1 to 14, an optional profile
    ''' label, and the unit id last.
    ''' </summary>
    Public Function GetRankedRows() As ArrayList

        Dim result As New ArrayList

        Dim units As Collection = Painter.IslandCatalog.WeaponList()
        Dim ranks As Collection = Painter.IslandCatalog.GuildList()

        For Each unit As UnitRecord2 In units

            Dim cells As New Row(22)

            cells.NextText = unit.UnitName

            With GetCounters(unit.UnitId)
                cells.NextText = .Value8
                cells.NextText = unit.Perception
                cells.NextText = .Value3
                cells.NextText = .Value4
                ' The offset is derived from Value3 of the same counters record, the same
                ' GetOffset(Value3) pairing that LoadWorldState uses when it seeds entries.
                cells.NextText = GetOffset(.Value3)
            End With

            Dim column As Integer

            For column = 1 To 14

                ' For each column, the first guild record matching both unit and column supplies
                ' the grade. Value4 values 1 to 5 map to E to A. Exit For leaves only this inner
                ' loop. When no record matches, or Value4 is outside 1 to 5, nothing is written
                ' for that column.
                For Each rank As FourIntSetRecord In ranks
                    With rank
                        If .Value2 = unit.UnitId AndAlso .Value3 = column Then
                            Select Case .Value4
                                Case 1
                                    cells.NextText = "E"
                                Case 2
                                    cells.NextText = "D"
                                Case 3
                                    cells.NextText = "C"
                                Case 4
                                    cells.NextText = "B"
                                Case 5
                                    cells.NextText = "A"
                            End Select

                            Exit For
                        End If
                    End With
                Next

            Next

            If unit.Endurance > 0 Then

                ' Endurance is used as a profile id. The label is shown only when the company's
                ' capacity for the profile's Speed tag has reached its Defense value. Otherwise,
                ' and when Endurance is not positive, an empty cell keeps the unit id in the last
                ' position.
                Dim profile As ProfileRecord = Painter.IslandCatalog.FindEnemy(unit.Endurance)

                If Painter.CompanyState.GetCapacity(profile.Speed) >= profile.Defense Then
                    cells.NextText = profile.Label
                Else
                    cells.NextText = ""
                End If

            Else
                cells.NextText = ""
            End If

            cells.NextText = unit.UnitId

            result.Add(cells)

        Next

        Return result

    End Function

    ''' <summary>
    ''' Lists plots whose Flag1 is set and whose Value5 facility id is positive. Column 8 is the
    ''' level requirement computed from the facility id and the Value7 level. Column 10 holds the
    ''' plot id Value1, so callers can map a row back to its slot.
    ''' </summary>
    Public Function GetCompletedFacilityRows() As ArrayList

        Dim result As New ArrayList

        For Each slot As ExtendedCounters In Me._plots

            With slot
                If .Flag1 Then
                    If .Value5 > 0 Then

                        Dim character As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
                        Dim facility As GameLabels.FacilityType = character.Level

                        Dim cells As New Row(14)

                        cells.SetText(0, GetSlotDisplayName(.Value1))
                        cells.SetText(1, GetUnitName(.Value2))
                        cells.SetText(2, .Value7)
                        cells.SetText(3, .Value10)
                        cells.SetText(4, .Value11)
                        cells.SetText(5, .Value9)
                        cells.SetText(6, .Value12)
                        cells.SetText(7, .Value13)
                        cells.SetText(8, GetLevelRequirement(.Value5, .Value7))

                        ' The item name is written only for a positive Value8. Otherwise column 9
                        ' stays unwritten.
                        If .Value8 > 0 Then
                            cells.SetText(9, GetItemName(.Value8))
                        End If

                        cells.SetText(10, .Value1)

                        result.Add(cells)

                    End If

                End If
            End With

        Next

        Return result

    End Function

    ''' <summary>
    ''' Lists unflagged plots with a facility where CanPlace(..., False) is False, leaving out
    ''' Government facilities. Column 9 carries the plot id.
    ''' </summary>
    Public Function GetAvailableFacilityRows() As ArrayList

        Dim result As New ArrayList

        For Each slot As ExtendedCounters In Me._plots

            With slot

                If .Flag1 = False Then
                    If .Value5 > 0 Then

                        Dim character As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
                        Dim facility As GameLabels.FacilityType = character.Level

                        If CanPlace(.Value5, False) = False _
                            AndAlso facility <> GameLabels.FacilityType.Government Then

                            Dim cells As New Row(12)

                            cells.SetText(0, GetSlotDisplayName(.Value1))
                            cells.SetText(1, GetUnitName(.Value2))
                            cells.SetText(2, .Value7)
                            cells.SetText(3, .Value10)
                            cells.SetText(4, .Value11)
                            cells.SetText(5, .Value9)
                            cells.SetText(6, .Value12)

                            If .Value8 > 0 Then

                                cells.SetText(7, GetItemName(.Value8))

                                ' The site is looked up by plot id with 1 as the second argument
                                ' before the claim state is checked.
                                Dim siteId As Integer = Painter.WorldState.FindSiteId(.Value1, 1)

                                If Painter.WorldState.IsClaimed(siteId) Then
                                    '発動中
                                    cells.SetText(8, "")
                                Else
                                    cells.SetText(8, "")
                                End If

                            Else
                                cells.SetText(8, "")
                            End If

                            cells.SetText(9, .Value1)
                            result.Add(cells)

                        End If
                    End If
                End If

            End With

        Next

        Return result

    End Function

    ''' <summary>
    ''' The suffix depends on the profile's Attack tag. ActionPower gets "アップ", the six listed
    ''' experience or activity tags get no suffix, and every other tag gets "Lv+1".
    ''' </summary>
    Public Function GetLevelUpLabel(ByVal profileId As Integer) As String

        Dim label As String = ""
        Dim profile As ProfileRecord = Painter.IslandCatalog.FindEnemy(profileId)

        Dim kind As GameLabels.TagKind = profile.Attack

        Select Case kind
            Case GameLabels.TagKind.ActionPower
                label = Painter.Labels.TagKindLabel(profile.Attack) & "アップ"
            Case GameLabels.TagKind.AllyExpUp, GameLabels.TagKind.FormationExpUp, GameLabels.TagKind.ExplorationUp, GameLabels.TagKind.ConstructionUp, GameLabels.TagKind.NegotiationUp, GameLabels.TagKind.ResearchUp
                label = Painter.Labels.TagKindLabel(profile.Attack)
            Case Else
                label = Painter.Labels.TagKindLabel(profile.Attack) & "Lv+1"
        End Select
        Return label

    End Function

    ''' <summary>
    ''' Builds one row per profile in EnemyList and sorts the rows by column 0, which holds Magic.
    ''' Full details appear when the capacity for the Speed tag reaches Defense, or when the profile
    ''' has stock. Other profiles get only their sort key and a "0" in the last column.
    ''' </summary>
    Public Function GetStockpileRows() As ArrayList

        Dim result As New ArrayList

        Dim profiles As Collection = Painter.IslandCatalog.EnemyList()

        For Each profile As ProfileRecord In profiles

            Dim cells As New Row(20)

            With profile

                cells.NextText = .Magic

                If Painter.CompanyState.GetCapacity(.Speed) >= .Defense OrElse GetStockAmount(.RecordId) > 0 Then

                    cells.NextText = .Label
                    cells.NextText = Painter.Labels.TagKindLabel(.Speed)
                    cells.NextText = .Luck
                    cells.NextText = .Vitality
                    cells.NextText = .Wisdom
                    ' A Morale below 100 is shown as a number, and 100 or more is shown as "なし".
                    If .Morale < 100 Then
                        cells.NextText = .Morale
                    Else
                        cells.NextText = "なし"
                    End If
                    cells.NextText = GetStockAmount(.RecordId)
                    Dim character As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Charm)
                    cells.NextText = Painter.Labels.FacilityTypeLabel(CType(character.Level, GameLabels.FacilityType))
                    ' Rows reach here with capacity below Defense only because stock is held, and
                    ' those rows are marked red.
                    If Painter.CompanyState.GetCapacity(.Speed) < .Defense Then
                        cells.AltText = "ff0000"
                    End If
                    cells.NextText = Painter.Labels.TagKindLabel(CType(.Speed, GameLabels.TagKind)) & "Lv" & .Defense

                    ' GetStockCount, not GetStockAmount, decides whether the level-up label
                    ' appears.
                    If GetStockCount(.RecordId) > 0 Then
                        cells.NextText = GetLevelUpLabel(.RecordId)
                    Else
                        cells.NextText = ""
                    End If
                    cells.NextText = .RecordId

                Else
                    '不明 初期化
                    cells.SetText(Painter.LocalText.CountGroup("gh交易品") - 1, "0")
                End If

            End With

            result.Add(cells)

        Next

        Dim sortState As New ColumnSortState
        ' A fresh sort state is toggled once on column 0 before sorting. The direction is whatever
        ' one toggle produces in ColumnSortState.
        sortState.ToggleSortColumn(0)

        CommonUtils.SortArrayList(result, sortState)

        Return result

    End Function

    ''' <summary>
    ''' Lists only stages whose IsCleared is set. Three permission flags show as 可 or 不可, and any 不可
    ''' sets the row's alternate colour to red. The last cell holds the stage Number.
    ''' </summary>
    Public Function GetIslandRequirementRows() As ArrayList

        Dim result As New ArrayList

        Dim characters As Collection = Painter.IslandCatalog.StageList()

        For Each character As CharacterRecord2 In characters

            Dim facility As GameLabels.FacilityType = character.Level

            With character

                If .IsCleared Then

                    Dim cells As New Row(10)

                    cells.NextText = CStr(.Label)
                    cells.NextText = .Rank

                    If .IsVisited Then
                        cells.NextText = "可"
                    Else
                        cells.AltText = "ff0000"
                        cells.NextText = "不可"
                    End If

                    If .IsRecruited Then
                        cells.NextText = "可"
                    Else
                        cells.AltText = "ff0000"
                        cells.NextText = "不可"
                    End If

                    If .IsMarked Then
                        cells.NextText = "可"
                    Else
                        cells.AltText = "ff0000"
                        cells.NextText = "不可"
                    End If

                    ' Unlocked stages are limited to one per island, and HasBuildingOfType reports
                    ' whether that one is already built. For other stages, Number 1 carries the
                    ' buried-mineral note and every other number is shown as unrestricted.
                    If .IsUnlocked Then
                        If HasBuildingOfType(.Number) Then
                            cells.NextText = "一ヶ所のみ　設置済み"
                        Else
                            cells.NextText = "一ヶ所のみ　未設置"
                        End If
                    Else

                        If .Number = 1 Then
                            cells.NextText = "島に一ヶ所、埋蔵鉱物がある"
                        Else
                            cells.NextText = "制限なし"
                        End If

                    End If

                    cells.NextText = .Number

                    result.Add(cells)

                End If

            End With

        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns the name of the first unflagged Arena plot whose Value7 level equals arenaLevel,
    ''' formed from the unit name for Value2. Returns an empty string when no plot matches.
    ''' </summary>
    Public Function GetArenaName(ByVal arenaLevel As Integer) As String

        Dim arenaName As String = ""

        For Each slot As ExtendedCounters In Me._plots

            With slot

                If .Value5 > 0 Then

                    If .Flag1 = False Then

                        Dim character As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
                        Dim facility As GameLabels.FacilityType = character.Level

                        If facility = GameLabels.FacilityType.Arena AndAlso .Value7 = arenaLevel Then

                            arenaName = GetUnitName(.Value2) & "の闘技場"
                            Exit For
                        End If
                    End If

                End If

            End With

        Next

        Return arenaName

    End Function

    ''' <summary>
    ''' Sums Value2 across StockEntries. Negative values reduce the total.
    ''' </summary>
    Public Function GetTotalQuantity() As Integer

        Dim total As Integer = 0

        Dim counter As FlagCounters

        For Each counter In Me.StockEntries
            With counter
                total += .Value2
            End With
        Next

        Return total

    End Function

    '自国の交易品の合計値段
    Public Function GetTotalValue() As Integer

        ' Each entry's Value2 quantity is multiplied by the Wisdom of the profile found by Value1.
        ' For example, 3 units at Wisdom 120 plus 2 at 50 give 460.
        Dim total As Integer = 0
        Dim counter As FlagCounters
        Dim profile As ProfileRecord

        For Each counter In Me.StockEntries
            With counter

                profile = Painter.IslandCatalog.FindEnemy(.Value1)
                total += .Value2 * profile.Wisdom

            End With
        Next

        Return total

    End Function

    ''' <summary>
    ''' Returns the limit for each listed grade. Any grade outside the four named, including an
    ''' unknown value, gets the top limit of 1,400,000.
    ''' </summary>
    Public Function GetStorageLimit(ByVal grade As GameLabels.TicketGrade) As Integer

        Select Case grade

            Case GameLabels.TicketGrade.PinkTicket
                Return 8000

            Case GameLabels.TicketGrade.GreenTicket
                Return 30000

            Case GameLabels.TicketGrade.BlueTicket
                Return 100000

            Case GameLabels.TicketGrade.SilverTicket
                Return 400000

            Case Else
                Return 1400000

        End Select

    End Function

    ''' <summary>
    ''' Counts entries holding a positive Value2, so zero and negative quantities are not counted.
    ''' </summary>
    Public Function CountStockedItems() As Integer
        Dim count As Integer = 0
        Dim counter As FlagCounters

        For Each counter In Me.StockEntries
            With counter
                If .Value2 > 0 Then
                    count += 1
                End If
            End With
        Next

        Return count

    End Function

    ''' <summary>
    ''' Rebuilds all state from the catalog. Reset runs first, so the keyed Collection adds below do
    ''' not hit an existing key; a duplicate key makes Collection.Add throw ArgumentException.
    ''' Units, then plots, then requests are created, and RegenerateOffers runs last, after the
    ''' request entries exist.
    ''' </summary>
    Public Sub LoadWorldState()

        Call Me.Reset()

        Dim units As Collection = Painter.IslandCatalog.WeaponList()

        For Each unit As UnitRecord2 In units
            Dim entry As ProfileCounters
            With unit
                entry = New ProfileCounters("王国見聞録Ⅲ")
                entry.Value1 = .UnitId
                entry.Value3 = 0
                ' Value3 is 0 here, so every unit starts with the offset for 0.
                entry.Value4 = GetOffset(entry.Value3)
                Me.ResourceEntries.Add(entry, "ID" & entry.Value1)
            End With
        Next

        Dim sites As Collection = Painter.IslandCatalog.BattleList()

        For Each site As SixIntRecord In sites
            Dim slot As ExtendedCounters
            With site
                slot = New ExtendedCounters("王国見聞録Ⅲ")
                slot.Value1 = .Value1
                slot.Value2 = .Value2
                slot.Value3 = .Value3
                slot.Value4 = .Value4
                Me._plots.Add(slot, "ID" & slot.Value1)

                ' A site with a facility id starts at level 0 when CanPlace allows it and at level
                ' 1 otherwise. A site with only a Value6 takes its facility, level, Value6 and
                ' item from the ability record.
                If .Value5 > 0 Then
                    '統治立地
                    slot.Value5 = .Value5

                    If CanPlace(.Value5, False) Then
                        slot.Value7 = 0
                    Else
                        slot.Value7 = 1
                    End If

                ElseIf .Value6 > 0 Then
                    'クリーチャーハウス
                    Dim detail As FiveIntRecord = Painter.IslandCatalog.FindAbility(.Value6)

                    With detail
                        slot.Value5 = .Value2
                        slot.Value7 = .Value4
                        slot.Value6 = .Value3
                        slot.Value8 = .Value5
                    End With

                    If slot.Value8 > 0 Then
                        ' After the inner With ends, .Value2 and .Value1 refer to the site again.
                        ' Efficiency is therefore computed from the site's island id, the slot
                        ' item and the slot level, and it is recorded under the site id.
                        slot.Value14 = CalculateProductionEfficiency(.Value2, slot.Value8, slot.Value7)
                        Call RecordResult(.Value1, slot.Value14)
                    End If

                End If
            End With
        Next

        ' These three calls run after all plots exist, in this order.
        Call Me.DetermineQuality(1)
        Call Me.UpdateLevelGaps()
        Call Me.ResetLoot()

        Dim fixedSlots As Collection = Painter.IslandCatalog.CharacterList()

        For Each fixedSlot As TenFieldRecord In fixedSlots
            ' Every slot named by a fixed character record gets facility id 30. GetMaxSlotCount
            ' leaves facility 30 out of its counts.
            With Me.FindSlot(fixedSlot.Value5)
                .Value5 = 30
            End With

        Next

        Dim events As Collection = Painter.IslandCatalog.MountList()
        Dim request As StatusStats
        Dim pending As New ArrayList

        For Each record As EventRecord In events
            With record
                request = New StatusStats("王国見聞録Ⅲ")
                request.FirstState = .EventId
                ' Each request starts with SecondState False and is keyed "ID" plus the event id.
                request.SecondState = False
                Me.RequestEntries.Add(request, "ID" & request.FirstState)
            End With
        Next

        Call Me.RegenerateOffers()

    End Sub

    ' 研究曲線
    Private Sub ComputeExperienceTable()

        ' Groups levels into tiers of five: levels 1 to 5 are tier 0, levels 6 to 10 are tier 1,
        ' and so on. Level 1 gives 0 + 0 + 1 = 1. Level 7 gives 9*1 + 1*1 + 7 = 17. Level 12 gives
        ' 16*2 + 1*2^2.4 (about 5.28) + 12 = 49.28, which becomes 49 when the Double is converted
        ' to Integer.
        Dim tier As Integer
        For level As Integer = 1 To 25
            tier = (level - 1) \ 5
            Dim points As Integer = (((tier + 2) ^ 2) * (tier + 0) + (((level - 1) Mod 5) * (tier ^ 2.4)) + level)

        Next

    End Sub

    ' 商人人員補充間隔
    Private Sub ComputeCostTable()

        Dim baseCost As Integer = 2000

        For stage As Integer = 0 To 4
            ' The cost grows roughly threefold per stage: stage 0 gives (3 + 0)*2000 = 6000, stage
            ' 1 gives (9 + 1)*2000 = 20000, and stage 4 gives (243 + 16)*2000 = 518000.
            Dim cost As Integer = (3 ^ (stage + 1) + stage ^ 2) * baseCost
        Next

    End Sub

    ' 訓練人員補充間隔
    Private Sub ComputeGrowthTable()

        For level As Integer = 0 To 100
            ' Integer division halves the level, and Ceiling rounds the bonus up. For example,
            ' level 7 gives capacity 3 + 3 = 6 and bonus Ceiling(2.33) = 3.
            Dim capacity As Integer = 3 + level \ 2
            Dim minimum As Integer = 1
            Dim bonus As Integer = CInt(Math.Ceiling(level / 3))

        Next

    End Sub

    Private Sub GetMaxSlotCount()
        ' 立地数
        Dim siteCounts(20) As Integer
        ' Counts usable sites per island, indexed by Value2. Island ids must lie between 0 and 20,
        ' since other values fall outside the array.
        Dim slot As ExtendedCounters
        For Each slot In Me._plots
            With slot

                If .Value5 > 0 Then
                    ' A facility plot counts only when CanPlace(..., True) is False and it is not
                    ' one of the fixed slots set to 30. A plot without a facility always counts.
                    If CanPlace(.Value5, True) = False AndAlso .Value5 <> 30 Then
                        siteCounts(.Value2) += 1
                    End If
                Else
                    siteCounts(.Value2) += 1
                End If

            End With
        Next

        Dim maxCount As Integer = 0

        ' The maximum is taken over islands 1 to 20, so index 0 never affects the result.
        For island As Integer = 1 To 20
            If maxCount < siteCounts(island) Then
                maxCount = siteCounts(island)
            End If

        Next
    End Sub

    ' 交易品属性のタウンの依頼内容リスト書き込み
    Private Sub BuildRequestReport()

        ' Builds a text block for each event from MountList: ids, the island and slot name from
        ' the StartDay slot, the trigger condition, the requested action with its level and cost,
        ' and the reward range. Each block ends with an extra line break.
        Dim events As Collection = Painter.IslandCatalog.MountList()

        Dim report As String = ""
        Dim cost As Integer
        Dim condition As GameLabels.FleetStat
        Dim slot As ExtendedCounters
        Dim action As GameLabels.FacilityAction
        Dim facility As GameLabels.FacilityType
        Dim level As Integer
        Dim entry As String
        Dim character As CharacterRecord2

        For Each record As EventRecord In events
            With record

                entry = "ID = " & .EventId & " Index = " & .EndDay

                slot = Me.FindSlot(.StartDay)

                entry = CommonUtils.AppendLine(entry, "IslandID = " & slot.Value2)
                entry = CommonUtils.AppendLine(entry, "Name =" & GetSlotDisplayName(slot.Value1))

                condition = CType(.Priority, GameLabels.FleetStat)

                Dim conditionText As String = "発生条件 = " & Painter.Labels.FleetStatLabel(CType(.Priority, GameLabels.FleetStat))

                ' Priority is read as a fleet stat. Recipe counts add a weapon group label,
                ' sub-group levels add a tag label and "Lv", and both then add Cooldown. Any other
                ' stat adds Cooldown alone.
                Select Case condition

                    Case GameLabels.FleetStat.RecipeCount

                        conditionText &= Painter.Labels.WeaponGroupLabel(CType(.RepeatCount, GameLabels.WeaponGroup)) & .Cooldown

                    Case GameLabels.FleetStat.SubGroupLevel

                        conditionText &= Painter.Labels.TagKindLabel(CType(.RepeatCount, GameLabels.TagKind)) & "Lv" & .Cooldown

                    Case Else
                        conditionText &= .Cooldown

                End Select

                entry = CommonUtils.AppendLine(entry, conditionText)

                level = slot.Value7

                character = Painter.IslandCatalog.FindStage(slot.Value5)
                facility = character.Level

                Select Case facility

                    ' Harbor and Labyrinth take their level from EndDay rather than the slot:
                    ' EndDay 1 or 2 gives 1, 3 or 4 gives 2, and 5 gives 3.
                    Case GameLabels.FacilityType.Harbor, GameLabels.FacilityType.Labyrinth
                        level = ((.EndDay - 1) \ 2 + 1)

                End Select

                action = CType(.TriggerX, GameLabels.FacilityAction)

                ' A Renovation request targets the next level, so the level is raised before the
                ' cost is computed.
                If action = GameLabels.FacilityAction.Renovation Then

                    level += 1

                End If

                cost = GetImprovementEffect(slot.Value5, level, action)
                ' TriggerY is a percentage of the improvement effect, and Fix truncates toward
                ' zero. For example, an effect of 333 at TriggerY 50 gives 166.5, which becomes
                ' 166.
                cost = Fix(cost / 100.0# * .TriggerY)

                entry = CommonUtils.AppendLine(entry, "依頼内容 = " & Painter.Labels.FacilityActionLabel(CType(.TriggerX, GameLabels.FacilityAction)) & " Lv = " & level & " Cost = " & cost)

                ' Radius is read as the inventory kind, and RewardMin and RewardMax give the range
                ' described.
                entry = CommonUtils.AppendLine(entry, "報酬 = " & DescribeRewardAmount(CType(.Radius, GameLabels.InventoryKind), .RewardMin, .RewardMax))
                report = CommonUtils.AppendLine(report, entry & vbCrLf)

            End With

        Next

    End Sub

End Class
