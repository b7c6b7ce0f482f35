' Keeps the player's vessels, crew slots, equipment slots and part stockpile, plus the rival
' fleets, in five keyed Collections, and turns lookups on Painter's catalog and world state into
' screen rows, sale candidates, event entries and turn results. AddVessel creates a vessel
' together with its QuadStats equipment slots and Crew slots, all linked by the vessel's HitPoints
' value, and RemoveVessel deletes them together and closes the gap in the Luck display order. Crew
' slots carry cargo state (ProjectNo, WorkAmount, SortType, Durability), which AssignCrew fills
' and which ReleaseCrewCount, UnassignCrew, AdvanceTurn and the Collect* methods drain.
' UpdateFleets and AdvanceTurn move rival fleets' points and ranks once per turn. SerializeState
' and DeserializeState round-trip all five lists as one string whose section order must stay the
' same in both.
Partial Public Class FleetManager
    ''' <summary>
    ''' Player vessels as CounterBlock, keyed "ID" &amp; HitPoints. Other lists refer to a vessel by
    ''' its HitPoints value, Luck holds its 1-based display order, and Attack holds the catalog
    ''' record id passed to FindMap.
    ''' </summary>
    Private vesselList As New Collection()
    ''' <summary>
    ''' Part stockpile as PairStats2: First is the part number and key ("ID" &amp; First), Second is
    ''' the count held. Entries stay in the list when their count drops to zero.
    ''' </summary>
    Private stockList As New Collection()
    ''' <summary>
    ''' Equipment slots as QuadStats: First is a unique slot id and key, Second the owning vessel's
    ''' HitPoints, Third the fitted part number (0 when empty), Fourth the 1-based position on that
    ''' vessel.
    ''' </summary>
    Private slotList As New Collection()
    ''' <summary>
    ''' Crew slots, keyed "ID" &amp; CrewId. Each belongs to a vessel through VesselId and is
    ''' addressed either by its running SlotNo or by IsUpperRow together with SectionNo.
    ''' </summary>
    Private crewList As New Collection()
    ''' <summary>
    ''' Rival fleets, keyed "ID" &amp; FleetId and built from the catalog's spell list in
    ''' InitializeFleets.
    ''' </summary>
    Private fleetList As New Collection()

    ''' <summary>
    ''' Advances every rival fleet by one turn. Each fleet gains base points. A fleet with a
    ''' destination whose new roll differs from its previous one also earns a travel payout and is
    ''' sent to a new random destination.
    ''' </summary>
    Public Sub UpdateFleets()
        Dim fleetItem As Fleet
        Dim roll As Integer

        For Each fleetItem In fleetList
            With fleetItem
                ' The roll is drawn once per fleet and kept in LastRoll at the end of the
                ' iteration, so the next call compares against it.
                roll = CommonUtils.NextRandom(1, 20)
                Dim fleetInfo As FleetData = Painter.IslandCatalog.FindSpell(.FleetId)

                ' Base income is ShipClass × 10 × a fresh NextRandom(1, 20) draw. For example,
                ' ShipClass 2 with a draw of 7 adds 140 points. This draw is separate from roll.
                .AddPoints(fleetInfo.ShipClass * 10 * CommonUtils.NextRandom(1, 20))

                ' The payout needs a previous roll above 0, a changed roll and a destination above
                ' 0. A fleet whose LastRoll is 0 only collects base points this turn and then
                ' stores its roll.
                If .LastRoll > 0 AndAlso .LastRoll <> roll AndAlso .DestinationId > 0 Then
                    Dim travel As Integer
                    Dim moduleStat As Integer
                    Dim profile As ProfileRecord

                    ' The two rolls go into the positions where AddWorkingCrew passes the current
                    ' island and the cargo's SortType, and the destination goes where it passes
                    ' the item code. The payout therefore depends on which pair of rolls the fleet
                    ' drew.
                    travel = Painter.WorldState.CalculateSalePrice(.DestinationId, roll, .LastRoll)
                    profile = Painter.IslandCatalog.FindEnemy(.DestinationId)

                    ' moduleStat is the Cabin stat of the fleet's ship class. A stat above 20 is
                    ' replaced by a random draw between 20 and the stat, while 20 or less is used
                    ' unchanged.
                    moduleStat = GetModuleStat(fleetInfo.ShipClass, GameLabels.RoomType.Cabin)
                    If moduleStat > 20 Then
                        moduleStat = CommonUtils.NextRandom(20, moduleStat)
                    End If

                    ' Integer division by the destination profile's Wisdom, which must be nonzero.
                    ' For example, travel 30, Factor 2, moduleStat 25 and Wisdom 10 add 30*2*25\10
                    ' = 150 points.
                    .AddPoints(travel * fleetInfo.Factor * moduleStat \ profile.Wisdom)

                    ' A fleet that was paid always moves on to a new destination drawn from
                    ' NextRandom(1, 350).
                    .DestinationId = CommonUtils.NextRandom(1, 350)
                End If
                ' Gives a destination to fleets that still have DestinationId 0, so the payout
                ' test above can pass on a later turn.
                If .DestinationId = 0 Then
                    .DestinationId = CommonUtils.NextRandom(1, 350)
                End If
                ' Stored for every fleet, paid or not, so the next turn's comparison is always
                ' against this turn's roll.
                .LastRoll = roll

            End With
        Next
    End Sub
    ''' <summary>
    ''' Builds the turn report. It ranks the player and fleets first, ages loaded crew cargo, and on
    ''' the first turn of a year archives fleet ranks and points and resets the points.
    ''' </summary>
    Public Function AdvanceTurn() As TurnReport
        Dim report As TurnReport
        Dim crewItem As Crew

        report = New TurnReport("王国見聞録Ⅲ")

        ' BuildFleetTable writes Rank into every fleet and returns the player's position. Because
        ' it runs before the yearly reset below, the archived ranks match the archived points.
        report.PlayerRank = BuildFleetTable()

        For Each crewItem In crewList
            With crewItem
                ' Only slots holding cargo (ProjectNo > 0) with Durability under 100 decay, by 1
                ' per turn. A Durability of 100 or more is never changed here.
                If .ProjectNo > 0 AndAlso .Durability < 100 Then
                    .Durability -= 1
                    ' Cargo is dropped only once Durability goes below zero, so 0 survives one
                    ' more turn. For example, 1 becomes 0 and stays; on the next turn it becomes
                    ' -1, the slot is emptied, clamped back to 0 and counted as retired.
                    If .Durability < 0 Then
                        report.AddRetired(1)
                        .Durability = 0
                        .ProjectNo = 0
                        .WorkAmount = 0
                    End If
                End If
            End With
        Next

        ' When GetTurnOfYear returns 1, each fleet's Rank and Points move into LastRank and
        ' LastPoints and Points restart at zero.
        If Painter.CompanyState.GetTurnOfYear() = 1 Then
            Dim fleetItem As Fleet
            For Each fleetItem In fleetList
                With fleetItem
                    .LastRank = .Rank
                    .LastPoints = .Points
                    .Points = 0
                End With
            Next
        End If

        Return report
    End Function
    ''' <summary>
    ''' Ranks the player against all rival fleets by score, writes each fleet's Rank and returns the
    ''' player's 1-based rank.
    ''' </summary>
    Public Function BuildFleetTable() As Integer
        Dim order As Integer
        Dim result As Integer = 0
        Dim threshold As Integer

        Dim rows As New Collections.ArrayList()
        Dim sortState As ColumnSortState
        Dim playerRow As Row

        ' The player's score is this season's Sales record plus its Fare record.
        ' CountOverloadedFleets computes the same threshold.
        threshold = Painter.CompanyState.GetSeasonRecordBySeason(GameLabels.ReportMetric.Sales) + Painter.CompanyState.GetSeasonRecordBySeason(GameLabels.ReportMetric.Fare)

        ' The player row uses id 0 in column 0; the ranking loop uses that id to tell it apart
        ' from fleet rows.
        playerRow = New Row(2)
        With playerRow
            .SetText(0, 0)
            .SetText(1, threshold)
        End With
        rows.Add(playerRow)

        ' Each fleet adds one row holding FleetId and current Points, so the table has fleet count
        ' + 1 rows.
        For Each fleetItem As Fleet In fleetList
            With fleetItem
                Dim fleetRow As New Row(2)
                With fleetRow
                    .SetText(0, fleetItem.FleetId)
                    .SetText(1, fleetItem.Points)
                End With
                rows.Add(fleetRow)
            End With
        Next

        sortState = New ColumnSortState()
        ' Column 1 is toggled twice before sorting. Rows are ranked in the order SortArrayList
        ' leaves them, so the direction these toggles set decides whether rank 1 goes to the
        ' highest or the lowest score.
        sortState.ToggleSortColumn(1)
        sortState.ToggleSortColumn(1)

        CommonUtils.SortArrayList(rows, sortState)

        ' order counts table positions from 1. The player row stores its position in result, and
        ' each fleet row writes its position into the matching fleet's Rank.
        order = 1
        For Each entry As Row In rows
            ' Column 0 was set from an Integer and is read back with CInt, so id 0 can only come
            ' from the player row.
            If CInt(entry.GetText(0)) = 0 Then
                result = order
                order += 1
            Else
                ' Every non-player row came from fleetList, so each finds its fleet, and order
                ' advances exactly once per row.
                For Each other As Fleet In fleetList
                    With other
                        If .FleetId = CInt(entry.GetText(0)) Then
                            .Rank = order
                            order += 1
                            Exit For
                        End If
                    End With
                Next
            End If

        Next

        Return result
    End Function
    ''' <summary>
    ''' Returns the player's position as 1 plus the number of fleets whose Points strictly exceed
    ''' the player's Sales+Fare total. No Rank is written, and tied fleets do not count. For
    ''' example, fleets at 500, 300 and 200 against a player at 300 give 2.
    ''' </summary>
    Public Function CountOverloadedFleets() As Integer
        Dim result As Integer = 1
        Dim threshold As Integer
        threshold = Painter.CompanyState.GetSeasonRecordBySeason(GameLabels.ReportMetric.Sales) + Painter.CompanyState.GetSeasonRecordBySeason(GameLabels.ReportMetric.Fare)
        For Each fleetItem As Fleet In fleetList
            With fleetItem
                If .Points > threshold Then
                    result += 1
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' For each vessel, totals the catalog record's Luck plus, for each crew slot on that vessel,
    ''' the Value of every bonus entry whose ShipClass equals the record's Rank and whose Work
    ''' equals the slot's Work.
    ''' </summary>
    Public Function SumVesselValues() As Integer
        Dim total As Integer = 0
        Dim bonuses As Collection
        Dim vessel As CounterBlock
        Dim record As RecordEntry
        Dim crewItem As Crew

        ' The bonus list is fetched once and reused for every vessel and slot.
        bonuses = Painter.IslandCatalog.TreasureList()

        For Each vessel In vesselList
            With vessel
                record = Painter.IslandCatalog.FindMap(.Attack)
                ' Luck is added once per vessel, whether or not it has crew.
                total += record.Luck

                For Each crewItem In crewList
                    ' Crew are matched to the vessel by VesselId = HitPoints, the link AddVessel
                    ' sets up.
                    If crewItem.VesselId = .HitPoints Then
                        ' キャラが配置されている
                        Dim bonusItem As Bonus
                        For Each bonusItem In bonuses
                            ' When several bonus entries share the same class and work, each one
                            ' adds its Value.
                            If bonusItem.ShipClass = record.Rank Then
                                If bonusItem.Work = crewItem.Work Then
                                    ' キャラが船団の作業と一致している
                                    total += bonusItem.Value
                                End If
                            End If
                        Next
                    End If
                Next
            End With
        Next

        Return total
    End Function
    ''' <summary>
    ''' Sums a size cost per vessel from its record Rank: 1, 3 or 5 for ranks 1, 2 and 3, and
    ''' nothing for any other rank. For example, two rank-1 ships and one rank-3 ship cost 7.
    ''' HasSpareCapacity, CanDeployVessel and BuildVesselRows compare this with CompanyState.Level.
    ''' </summary>
    Public Function CalculateFleetPoints() As Integer
        Dim result As Integer = 0
        Dim record As RecordEntry
        For Each vessel As CounterBlock In vesselList
            With vessel
                record = Painter.IslandCatalog.FindMap(.Attack)
                Select Case record.Rank
                    Case 1
                        result += 1
                    Case 2
                        result += 3
                    Case 3
                        result += 5
                End Select
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Uses the same 1/3/5 table, but every value other than 1 or 2 costs 5, including 0 and
    ''' out-of-range numbers, where GetRequiredPoints returns 0.
    ''' </summary>
    Public Function GetPointsForClass(ByVal no As Integer) As Integer
        Dim result As Integer
        Select Case no
            Case 1
                result = 1
            Case 2
                result = 3
            Case Else
                result = 5
        End Select
        Return result
    End Function

    Public Function HasSpareCapacity() As Boolean
        Dim result As Boolean = False

        ' True only while the points in use are strictly below Level, so at exactly Level there is
        ' no spare capacity.
        If CalculateFleetPoints() < Painter.CompanyState.Level Then
            result = True
        End If

        Return result
    End Function
    ''' <summary>
    ''' Changes the Work of the first crew slot matching vessel fun_no and SlotNo ch_no, then
    ''' returns. Cargo fields are left as they are, and nothing happens when no slot matches.
    ''' </summary>
    Public Sub SetCrewAssignment(ByVal fun_no As Integer, ByVal ch_no As Integer, ByVal work As GameLabels.RoomType)
        For Each crewItem As Crew In crewList
            With crewItem
                If .VesselId = fun_no AndAlso .SlotNo = ch_no Then
                    .Work = work
                    Exit Sub
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Builds CabinEntry items for the empty crew slots of one vessel, placed relative to the
    ''' origin (mox, moy).
    ''' </summary>
    Public Function BuildVesselSlots(ByVal panel_no As Integer, ByVal mox As Integer, ByVal moy As Integer) As Collection
        Dim entries As New Collection
        Dim vessel As CounterBlock

        vessel = GetVessel(panel_no)
        Dim record As RecordEntry
        record = Painter.IslandCatalog.FindMap(vessel.Attack)
        ' Slot numbers run from 1 to Attack+Defense because AddVessel numbers the upper row first
        ' and continues SlotNo through the lower row.
        For i As Integer = 1 To (record.Attack + record.Defense)
            ' HasCrew guards the call because FindCrew returns a new, unlinked Crew when nothing
            ' matches.
            If HasCrew(vessel.HitPoints, i) = True Then
                Dim crewItem As Crew
                crewItem = FindCrew(vessel.HitPoints, i)

                Dim cabin As CabinEntry
                cabin = New CabinEntry("王国見聞録Ⅲ")
                With cabin
                    ' Only slots with no cargo (ProjectNo and WorkAmount both 0) are listed, so
                    ' those two copied fields are always zero.
                    If crewItem.ProjectNo = 0 AndAlso crewItem.WorkAmount = 0 Then
                        .ProjectNo = crewItem.ProjectNo
                        .SectionNo = crewItem.SectionNo
                        .Work = crewItem.Work
                        .IsUpperRow = crewItem.IsUpperRow
                        .SlotNo = crewItem.SlotNo
                        .Durability = crewItem.Durability
                        .WorkAmount = crewItem.WorkAmount
                        ' The upper row sits at moy+50 and the lower row at moy+100. X
                        ' right-aligns each row within four 50-unit columns. For example, with
                        ' Attack 2, section 1 is placed at (4-2+0)*50 = 100 past mox and section 2
                        ' at 150.
                        If .IsUpperRow = True Then
                            .Y = moy + 50
                            .X = ((4 - record.Attack) + crewItem.SectionNo - 1) * 50 + mox
                        Else
                            .Y = moy + 100
                            .X = ((4 - record.Defense) + crewItem.SectionNo - 1) * 50 + mox
                        End If
                        entries.Add(cabin)
                    End If
                End With
            End If

        Next i

        Return entries
    End Function
    ''' <summary>
    ''' Lists the room types a crew slot on vessel panel_no may switch to, using bonus entries for
    ''' the vessel's class and filtering by the slot's row. Each allowed type becomes one Row.
    ''' </summary>
    Public Function BuildModuleChoices(ByVal panel_no As Integer, ByVal new_c_work As GameLabels.RoomType, ByVal now_c_work As GameLabels.RoomType, ByVal by As Integer) As System.Collections.ArrayList
        Dim choices As New System.Collections.ArrayList
        Dim crewItem As Crew
        Dim bonuses As Collection
        Dim vessel As CounterBlock
        Dim record As RecordEntry
        Dim armor As ArmorRecord

        vessel = GetVessel(panel_no)
        record = Painter.IslandCatalog.FindMap(vessel.Attack)
        armor = Painter.IslandCatalog.FindArmor(record.Rank)

        bonuses = Painter.IslandCatalog.TreasureList()

        ' by is used as the slot's SlotNo. Its IsUpperRow decides which row-restricted types are
        ' allowed below.
        crewItem = FindCrew(panel_no, by)

        For Each bonusItem As Bonus In bonuses
            With bonusItem
                If .ShipClass = record.Rank Then
                    ' The type passed as new_c_work is never offered.
                    If .Work <> new_c_work Then
                        Dim kind As GameLabels.RoomType = .Work
                        Dim allowed As Boolean = False
                        ' Cabin and SecondClassRoom fit either row. Fridge, Safe and Laboratory
                        ' fit only the lower row (IsUpperRow False), and FirstClassRoom and
                        ' SuiteRoom only the upper row. Any other type is never offered.
                        Select Case kind
                            Case GameLabels.RoomType.Cabin, GameLabels.RoomType.SecondClassRoom
                                allowed = True
                            Case GameLabels.RoomType.Fridge, GameLabels.RoomType.Safe, GameLabels.RoomType.Laboratory
                                If crewItem.IsUpperRow = False Then
                                    allowed = True
                                End If
                            Case GameLabels.RoomType.FirstClassRoom, GameLabels.RoomType.SuiteRoom
                                If crewItem.IsUpperRow = True Then
                                    allowed = True
                                End If
                        End Select
                        If allowed = True Then
                            Dim choiceRow As New Row(5)
                            With choiceRow
                                .SetText(0, 0)
                                .SetText(1, Painter.Labels.RoomTypeLabel(bonusItem.Work))
                                .SetText(2, bonusItem.Level)
                                .SetText(3, bonusItem.Value)
                                ' Column 4 shows the class stat for that type followed by the unit
                                ' from GetUnitSuffix.
                                .SetText(4, GetModuleStat(bonusItem.ShipClass, bonusItem.Work) & GetUnitSuffix(bonusItem.Work))
                                ' Column 5 carries the room type to apply when this row is chosen.
                                .SetText(5, bonusItem.Work)
                            End With
                            ' The slot's current type gets a suffix on its label and 0 in column
                            ' 5, so choosing it yields 0 instead of a room type.
                            If bonusItem.Work = now_c_work Then
                                choiceRow.SetText(1, choiceRow.GetText(1) & "をはずす")
                                choiceRow.SetText(5, 0)
                            End If
                            choices.Add(choiceRow)
                        End If

                    End If
                End If
            End With
        Next

        Return choices
    End Function

    ''' <summary>
    ''' For each crew slot working as Laboratory, adds the TrainingLevel of every armor record whose
    ''' ShipClass equals that vessel's record Rank. Two Laboratory slots on one ship count twice.
    ''' </summary>
    Public Function SumModuleBonus() As Integer
        Dim result As Integer = 0

        For Each crewItem As Crew In crewList
            With crewItem
                Dim wk As GameLabels.RoomType
                wk = .Work
                If wk = GameLabels.RoomType.Laboratory Then
                    Dim vessel As CounterBlock
                    ' The vessel is found by the slot's VesselId. GetVessel returns a blank
                    ' CounterBlock if that number is not in vesselList.
                    vessel = GetVessel(.VesselId)
                    Dim record As RecordEntry
                    record = Painter.IslandCatalog.FindMap(vessel.Attack)
                    Dim armors As Collection
                    armors = Painter.IslandCatalog.ArmorList()
                    For Each armor As ArmorRecord In armors
                        If armor.ShipClass = record.Rank Then
                            result += armor.TrainingLevel
                        End If
                    Next
                End If
            End With
        Next

        Return result
    End Function

    Public Function GetUnitSuffix(ByVal wk As GameLabels.RoomType) As String
        Dim result As String = ""
        ' Cabin, Fridge and Safe share the "Kg" suffix, Laboratory has its own, and every other
        ' type, including the passenger rooms, falls to the Case Else suffix.
        Select Case wk
            Case GameLabels.RoomType.Cabin, GameLabels.RoomType.Fridge, GameLabels.RoomType.Safe
                result = "Kg"
            Case GameLabels.RoomType.Laboratory
                result = "回"
            Case Else
                result = "人"
        End Select

        Return result
    End Function
    ''' <summary>
    ''' Maps a room type to the matching level field of the armor record for class chs_no; unlisted
    ''' types give 0. GetModuleStatForType returns the same fields but scans ArmorList itself.
    ''' </summary>
    Public Function GetModuleStat(ByVal chs_no As Integer, ByVal wk As GameLabels.RoomType) As Integer
        Dim result As Integer = 0
        Dim armor As ArmorRecord
        armor = Painter.IslandCatalog.FindArmor(chs_no)
        Select Case wk
            Case GameLabels.RoomType.Cabin
                result = armor.BuildingLevel
            Case GameLabels.RoomType.FirstClassRoom
                result = armor.RepairLevel
            Case GameLabels.RoomType.Fridge
                result = armor.EscortLevel
            Case GameLabels.RoomType.Laboratory
                result = armor.TrainingLevel
            Case GameLabels.RoomType.SecondClassRoom
                result = armor.FightingLevel
            Case GameLabels.RoomType.SuiteRoom
                result = armor.MiningLevel
            Case GameLabels.RoomType.Safe
                result = armor.PioneerLevel
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Lowers the vessel's Score through SubtractScore. GetVessel returns a new CounterBlock for an
    ''' unknown number, and that object is not in vesselList.
    ''' </summary>
    Public Sub ReduceVesselStock(ByVal panel_no As Integer, ByVal ch_no As Integer)
        Dim vessel As CounterBlock
        vessel = GetVessel(panel_no)
        vessel.SubtractScore(ch_no)
    End Sub
    ''' <summary>
    ''' Restores Score to the record's Evade, the starting value AddVessel gives. Score/Evade is the
    ''' percentage read by RunProduction and CollectAutoTransfers.
    ''' </summary>
    Public Sub ResetVesselCargo(ByVal panel_no As Integer)
        Dim vessel As CounterBlock
        Dim record As RecordEntry
        vessel = GetVessel(panel_no)
        record = Painter.IslandCatalog.FindMap(vessel.Attack)
        vessel.Score = record.Evade
    End Sub
    Public Function ToCapacityUnits(ByVal value As Integer) As Integer
        Dim result As Integer
        ' One unit is 50, so 3 becomes 150.
        result = value * 50
        Return result
    End Function
    ''' <summary>
    ''' Returns half the record's MagicPoints plus half of each positive bonus Level for the Work of
    ''' every crew slot on the vessel, using integer division throughout. For example, MagicPoints 9
    ''' and two slots with Level 5 give 4 + 2 + 2 = 8.
    ''' </summary>
    Public Function CalculateCargoCapacity(ByVal panel_no As Integer) As Integer
        Dim result As Integer
        Dim vessel As CounterBlock
        Dim record As RecordEntry
        Dim ch_work_lv As Integer
        vessel = GetVessel(panel_no)
        record = Painter.IslandCatalog.FindMap(vessel.Attack)
        result = record.MagicPoints \ 2
        For Each crewItem As Crew In crewList
            With crewItem
                If .VesselId = panel_no Then
                    ch_work_lv = FindModuleBonus(record.Rank, .Work)
                    If ch_work_lv > 0 Then
                        result += ch_work_lv \ 2
                    End If
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the Level of the first bonus entry matching ship class and work, or 0 when none
    ''' matches.
    ''' </summary>
    Public Function FindModuleBonus(ByVal type As Integer, ByVal work As GameLabels.RoomType) As Integer
        Dim result As Integer = 0
        Dim bonuses As Collection
        bonuses = Painter.IslandCatalog.TreasureList()
        For Each bonusItem As Bonus In bonuses
            With bonusItem
                If .ShipClass = type AndAlso .Work = work Then
                    result = .Level
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Same search as FindModuleBonus but returns the entry's Value, or 0 when nothing matches.
    ''' </summary>
    Public Function FindModuleCost(ByVal type As Integer, ByVal work As GameLabels.RoomType) As Integer
        Dim result As Integer = 0
        Dim bonuses As Collection
        bonuses = Painter.IslandCatalog.TreasureList()
        For Each bonusItem As Bonus In bonuses
            With bonusItem
                If .ShipClass = type AndAlso .Work = work Then
                    result = .Value
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the Work of the first slot matching vessel, row and SlotNo; the parameter named
    ''' section_no is compared with SlotNo here. When nothing matches it returns 1, not 0.
    ''' </summary>
    Public Function GetCrewAssignment(ByVal panel_no As Integer, ByVal buyload_flag As Boolean, ByVal section_no As Integer) As Integer
        Dim result As Integer = 1
        For Each crewItem As Crew In crewList
            With crewItem
                If .VesselId = panel_no AndAlso .IsUpperRow = buyload_flag AndAlso .SlotNo = section_no Then
                    result = .Work
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Matches by SectionNo without the row. On a ship with both rows, the first slot with that
    ''' section number in crewList order wins, and AddVessel adds upper-row slots first.
    ''' </summary>
    Public Function GetCrewAssignment(ByVal panel_no As Integer, ByVal section_no As Integer) As Integer
        Dim result As Integer = 1
        Dim crewItem As Crew
        For Each crewItem In crewList
            With crewItem
                If .VesselId = panel_no AndAlso .SectionNo = section_no Then
                    result = .Work
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the ProjectNo, meaning the cargo item code, of the slot matched by vessel, row and
    ''' SlotNo, or 0 when the slot is empty or missing.
    ''' </summary>
    Public Function GetCrewCount(ByVal panel_no As Integer, ByVal buyload_flag As Boolean, ByVal section_no As Integer) As Integer
        Dim result As Integer = 0

        For Each crewItem As Crew In crewList
            With crewItem
                If .VesselId = panel_no AndAlso .IsUpperRow = buyload_flag AndAlso .SlotNo = section_no Then
                    result = .ProjectNo
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Only the first crew slot matching vessel, row and SectionNo is examined, because Exit For
    ''' runs whether or not that slot qualified.
    ''' </summary>
    Private Sub CollectWorkingCrew(ByRef rc As Collection, ByVal fun_no As Integer, ByVal buyload_flag As Boolean, ByVal section_no As Integer)
        For Each crewItem As Crew In crewList
            If crewItem.VesselId = fun_no AndAlso crewItem.IsUpperRow = buyload_flag AndAlso crewItem.SectionNo = section_no Then
                With crewItem
                    ' The slot qualifies when it holds a positive amount of cargo whose SortType
                    ' differs from the current island. AddWorkingCrew passes rc.Count as the
                    ' index, so indexes run 0, 1, 2 and keys stay unique.
                    If .ProjectNo > 0 AndAlso .WorkAmount > 0 _
                                    AndAlso .SortType <> Painter.CompanyState.CurrentIsland Then
                        ' 作業中ならば
                        Call AddWorkingCrew(rc, crewItem, fun_no, rc.Count)
                    End If
                End With
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Lists the empty Cabin, Fridge and Safe slots of every vessel in display order as CrewSlot
    ''' offers, keyed "ID0", "ID1" and so on.
    ''' </summary>
    Public Function BuildRecruitmentOffers(ByVal panel_x As Integer) As Collection
        Dim offers As New Collection
        Dim buf As Integer = 0

        For i As Integer = 1 To vesselList.Count
            Dim vessel As CounterBlock
            ' Looking vessels up by position i relies on Luck running 1..Count without gaps, which
            ' AddVessel, RemoveVessel and SwapVesselOrder keep.
            vessel = GetVesselByOrder(i)
            Dim record As RecordEntry
            record = Painter.IslandCatalog.FindMap(vessel.Attack)
            For j As Integer = 1 To (record.Attack + record.Defense)
                If HasCrew(vessel.HitPoints, j) = True Then
                    Dim crewItem As Crew
                    crewItem = FindCrew(vessel.HitPoints, j)

                    ' The empty Case branches let the three storage types continue below, and
                    ' every other type skips to the next j.
                    Select Case crewItem.Work
                        Case GameLabels.RoomType.Cabin
                        Case GameLabels.RoomType.Fridge
                        Case GameLabels.RoomType.Safe
                        Case Else
                            Continue For
                    End Select


                    ' Only slots with no cargo item are offered.
                    If crewItem.ProjectNo = 0 Then
                        Dim slot As CrewSlot
                        slot = New CrewSlot("王国見聞録Ⅲ")

                        With slot
                            .Id = buf
                            .SlotNo = crewItem.SlotNo
                            .CrewId = crewItem.CrewId
                            .SectionNo = crewItem.SectionNo
                            .Kind = crewItem.Work
                            .ShipId = vessel.HitPoints
                            .IsUpperRow = crewItem.IsUpperRow
                            ' Capacity is the storage stat of the vessel's class for this slot's
                            ' type.
                            .Capacity = GetModuleStatForType(record.Rank, crewItem.Work)

                            .ShopIndex = 100
                            ' Uses the same row layout as BuildVesselSlots, plus 40 and a 210-unit
                            ' shift per display position. For example, vessel 2's upper-row
                            ' section 1 with Attack 3 sits at (1+0)*50+40+210 = 300.
                            If .IsUpperRow = True Then
                                .PosY = panel_x + 50
                                .PosX = (((4 - record.Attack) + crewItem.SectionNo - 1) * 50) + 40 + (210 * (i - 1))
                            Else
                                .PosY = panel_x + 100
                                .PosX = (((4 - record.Defense) + crewItem.SectionNo - 1) * 50) + 40 + (210 * (i - 1))
                            End If
                            offers.Add(slot, "ID" & .Id)
                            ' buf counts only the offers actually added, so ids stay consecutive.
                            buf += 1
                        End With
                    End If
                End If
            Next j
        Next i

        Return offers
    End Function
    ''' <summary>
    ''' Stops at the first armor record of class chs_type, and returns 0 for an unknown class or an
    ''' unlisted type.
    ''' </summary>
    Public Function GetModuleStatForType(ByVal chs_type As Integer, ByVal wk As GameLabels.RoomType) As Integer
        Dim armors As Collection
        armors = Painter.IslandCatalog.ArmorList()

        Dim result As Integer = 0

        For Each armor As ArmorRecord In armors
            With armor
                If .ShipClass = chs_type Then
                    Select Case wk
                        Case GameLabels.RoomType.Cabin
                            result = .BuildingLevel
                        Case GameLabels.RoomType.Fridge
                            result = .EscortLevel
                        Case GameLabels.RoomType.Safe
                            result = .PioneerLevel
                        Case GameLabels.RoomType.FirstClassRoom
                            result = .RepairLevel
                        Case GameLabels.RoomType.SecondClassRoom
                            result = .FightingLevel
                        Case GameLabels.RoomType.SuiteRoom
                            result = .MiningLevel
                        Case GameLabels.RoomType.Laboratory
                            result = .TrainingLevel
                    End Select
                    Exit For
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Collects sale candidates across all vessels in display order, taking each vessel's upper-row
    ''' sections before its lower-row sections. Entries get consecutive indexes through
    ''' CollectWorkingCrew.
    ''' </summary>
    Public Function CollectCrewEntries() As Collection
        Dim entries As New Collection
        Dim buf As Integer = 0
        For no As Integer = 1 To vesselList.Count
            Dim vessel As CounterBlock
            ' For display position no, scans for the vessel whose Luck equals it and stops after
            ' handling that one.
            For Each vessel In vesselList
                With vessel
                    If .Luck = no Then
                        Dim record As RecordEntry
                        record = Painter.IslandCatalog.FindMap(.Attack)

                        If record.Attack > 0 Then
                            Dim k As Integer

                            ' Upper-row sections are numbered 1 to record.Attack, the numbering
                            ' AddVessel gives them.
                            For k = 1 To record.Attack
                                Call CollectWorkingCrew(entries, .HitPoints, True, k)
                            Next
                        End If
                        If record.Defense > 0 Then
                            Dim k As Integer
                            For k = 1 To record.Defense
                                Call CollectWorkingCrew(entries, .HitPoints, False, k)
                            Next
                        Else
                            ' A vessel with no lower-row sections leaves the scan here, the same
                            ' effect as the Exit For below.
                            Exit For

                        End If
                        Exit For
                    End If
                End With
            Next
        Next

        Return entries
    End Function
    Private Sub AddWorkingCrew(ByRef rc As Collection, ByVal crewItem As Crew, ByVal fun_no As Integer, ByVal idx As Integer)
        ' 積荷1件を売却候補にする(売値は今いる島で、仕入れた島との関係から決まる)
        Dim entry As New StockEntry(Painter.GameTitle)
        ' Index must match the "ID" & idx key added below; both come from the same idx.
        With entry
            .Index = idx
            .ShipId = fun_no
            .SlotNo = crewItem.SlotNo
            .ItemCode = crewItem.ProjectNo
            .HeldCount = crewItem.WorkAmount
            ' Priced by item code, current island and the SortType stored when the cargo was
            ' loaded.
            .SellPrice = Painter.WorldState.CalculateSalePrice(crewItem.ProjectNo, Painter.CompanyState.CurrentIsland, crewItem.SortType)
            .Life = crewItem.Durability
        End With
        ' The key is unique because idx equals rc.Count before this Add.
        rc.Add(entry, "ID" & idx)
    End Sub
    ''' <summary>
    ''' Loads cargo ep_no into slot ch_no of vessel fun_no only when that slot is empty. An occupied
    ''' slot is left unchanged, and the call still stops at the first match.
    ''' </summary>
    Public Sub AssignCrew(ByVal fun_no As Integer, ByVal ch_no As Integer, ByVal ep_no As Integer, ByVal work_limit As Integer, ByVal sort_type As Integer, ByVal n_day As Integer)
        Dim crewItem As Crew

        For Each crewItem In crewList
            With crewItem
                If .VesselId = fun_no AndAlso .SlotNo = ch_no Then
                    If .ProjectNo = 0 Then
                        Dim profile As ProfileRecord
                        profile = Painter.IslandCatalog.FindEnemy(ep_no)
                        .ProjectNo = ep_no
                        .WorkAmount = work_limit
                        .SortType = sort_type
                        ' Durability starts at the cargo profile's Morale. In a Fridge slot, a
                        ' value under 100 is doubled; for example 30 becomes 60, and 70 becomes
                        ' 140, which AdvanceTurn never decrements.
                        .Durability = profile.Morale
                        If .Durability < 100 AndAlso .Work = GameLabels.RoomType.Fridge Then
                            .Durability = .Durability * 2
                        End If
                    End If
                    Exit Sub
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Subtracts w_day from every matching loaded slot, since there is no Exit For. ProjectNo is
    ''' cleared only when the amount lands exactly on 0; a result below zero keeps the cargo code.
    ''' </summary>
    Public Sub ReleaseCrewCount(ByVal fun_no As Integer, ByVal ch_no As Integer, ByVal w_day As Integer)
        Dim crewItem As Crew
        For Each crewItem In crewList
            With crewItem
                If .VesselId = fun_no _
                            AndAlso .SlotNo = ch_no _
                            AndAlso .ProjectNo > 0 Then
                    .WorkAmount -= w_day
                    If .WorkAmount = 0 Then
                        .ProjectNo = 0
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' True when any slot on the vessel has that SlotNo.
    ''' </summary>
    Public Function HasCrew(ByVal fun_no As Integer, ByVal ch_no As Integer) As Boolean
        Dim result As Boolean = False
        For Each crewItem As Crew In crewList
            With crewItem
                If .VesselId = fun_no _
                            AndAlso .SlotNo = ch_no Then
                    result = True
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the matching slot object itself, so callers change crewList in place. When nothing
    ''' matches, the new Crew created here is returned, and changes to it reach no list.
    ''' </summary>
    Public Function FindCrew(ByVal fun_no As Integer, ByVal ch_no As Integer) As Crew
        Dim result As New Crew("王国見聞録Ⅲ")
        For Each crewItem As Crew In crewList
            With crewItem
                If .VesselId = fun_no _
                            AndAlso .SlotNo = ch_no Then
                    result = crewItem
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Works like the two-argument FindCrew but matches by row and SectionNo.
    ''' </summary>
    Public Function FindCrew(ByVal fun_no As Integer, ByVal buyload_flag As Boolean, ByVal section_no As Integer) As Crew
        Dim result As New Crew("王国見聞録Ⅲ")
        For Each crewItem As Crew In crewList
            With crewItem
                If .VesselId = fun_no AndAlso .IsUpperRow = buyload_flag AndAlso .SectionNo = section_no Then
                    result = crewItem
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Totals WorkAmount of item ep_no over every slot that holds it.
    ''' </summary>
    Public Function SumCrewAssigned(ByVal ep_no As Integer) As Integer
        Dim result As Integer = 0
        For Each crewItem As Crew In crewList
            With crewItem
                If .ProjectNo = ep_no Then
                    result += .WorkAmount
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Removes deposit units of item ep_no, drawing from slots in crewList order. For example,
    ''' slots holding 3 and 5 with deposit 4: the first is emptied and 1 is carried over, and the
    ''' second drops to 4.
    ''' </summary>
    Public Sub UnassignCrew(ByVal ep_no As Integer, Optional ByVal deposit As Integer = 1)
        Dim crewItem As Crew
        For Each crewItem In crewList
            With crewItem
                If .ProjectNo = ep_no Then
                    ' A slot that can cover the rest pays it and ends the loop. If all matching
                    ' slots together hold less than deposit, each is emptied and the shortfall is
                    ' dropped.
                    If .WorkAmount >= deposit Then
                        ' 今の作業の工場から、全てを引き落とせる
                        .WorkAmount -= deposit
                        If .WorkAmount = 0 Then
                            .ProjectNo = 0
                        End If
                        Exit For
                    Else
                        ' 今の工場から、一部を引き落とした後、他へも引き落とす
                        deposit -= .WorkAmount
                        .WorkAmount = 0
                        .ProjectNo = 0
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' panel_no is a catalog record id here, not a vessel number. Deployment needs enough Lumber
    ''' and Gold, free points at least equal to the class cost, and fewer than 5 vessels.
    ''' </summary>
    Public Function CanDeployVessel(ByVal panel_no As Integer) As Boolean
        Dim result As Boolean = False
        Dim record As RecordEntry
        record = Painter.IslandCatalog.FindMap(panel_no)
        With record
            ' For example, Level 8 with one rank-3 ship (5 used) leaves 3 points, enough for a
            ' rank-2 ship but not for another rank-3 ship.
            If .HitPoints <= Painter.CompanyState.Lumber _
                        AndAlso .MagicPoints <= Painter.CompanyState.Gold _
                        AndAlso Painter.CompanyState.Level - CalculateFleetPoints() >= GetRequiredPoints(record.Rank) _
                        AndAlso GetVesselCount() < 5 Then
                ' 労働力と、最大工、特殊性格が足りている
                ' 最大船団数に余裕がある
                result = True
            End If
        End With

        Return result
    End Function
    ''' <summary>
    ''' Returns 0 for an unknown class, so such a ship never fails the points test.
    ''' </summary>
    Private Function GetRequiredPoints(ByVal type As Integer) As Integer
        Dim result As Integer = 0
        Select Case type
            Case 1
                result = 1
            Case 2
                result = 3
            Case 3
                result = 5
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Returns an empty label for ranks other than 1 to 3.
    ''' </summary>
    Private Function GetSizeLabel(ByVal type As Integer) As String
        Dim result As String = ""
        Select Case type
            Case 1
                result = "小型船"
            Case 2
                result = "中型船"
            Case 3
                result = "大型船"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' An id of 0 or less returns an empty string without a catalog lookup; otherwise the harbor
    ''' Name gets a fixed suffix.
    ''' </summary>
    Public Function GetHarborLabel(ByVal id As Integer) As String
        Dim label As String = ""
        Dim harborItem As Harbor

        If id > 0 Then
            harborItem = Painter.IslandCatalog.FindRank(id)
            label = harborItem.Name & "号"
        End If

        Return label
    End Function

    ''' <summary>
    ''' Checks only gold and lumber, not the points and vessel-count limits that CanDeployVessel
    ''' also tests, then adds the vessel and deducts its costs.
    ''' </summary>
    Public Sub DeployVessel(ByVal type As Integer, ByVal chos_x As Integer)
        Dim record As RecordEntry

        record = Painter.IslandCatalog.FindMap(type)
        With record
            If .MagicPoints <= Painter.CompanyState.Gold AndAlso .HitPoints <= Painter.CompanyState.Lumber Then
                AddVessel(type, chos_x)
                Painter.CompanyState.RemoveGold(.MagicPoints)
                Painter.CompanyState.RemoveLumber(.HitPoints)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Draws random harbors until it finds one that no vessel's Wisdom refers to. The loop has no
    ''' other exit, and a harbor whose HarborId is 0 also keeps it running.
    ''' </summary>
    Public Function PickUnassignedHarborId() As Integer
        Dim result As Integer = 0
        Dim harbors As Collection
        harbors = Painter.IslandCatalog.RankList()

        Do
            Dim used As Boolean
            Dim harborItem As Harbor
            ' harbors is a VB Collection, indexed from 1.
            harborItem = harbors(CommonUtils.NextRandom(1, harbors.Count))
            used = False
            For Each vessel As CounterBlock In vesselList

                With vessel
                    If .Wisdom = harborItem.HarborId Then
                        ' すでに配置されている船がある
                        used = True
                        Exit For
                    End If
                End With

            Next
            If used = False Then
                result = harborItem.HarborId
            End If

        Loop While result = 0
        Return result
    End Function

    ''' <summary>
    ''' Lists ship types that shipyard ep_no can build: key entries whose Value2 equals the yard's
    ''' Value1 and whose Value3 is at most its Value7. Each produces a 15-column row for the record
    ''' named by Value4.
    ''' </summary>
    Public Function BuildVesselRows(ByVal ep_no As Integer) As System.Collections.ArrayList
        Dim result As New System.Collections.ArrayList
        Dim records As Collection
        Dim record As RecordEntry
        records = Painter.IslandCatalog.KeyList()

        Dim counters As ExtendedCounters
        counters = Painter.WorldState.FindSlot(ep_no)

        For Each yard As FourIntRecord In records
            With yard
                If .Value2 = counters.Value1 AndAlso .Value3 <= counters.Value7 Then
                    record = Painter.IslandCatalog.FindMap(.Value4)
                    Dim vesselRow As New Row(14)
                    With vesselRow
                        .SetText(0, 0)
                        .SetText(1, record.RecordName)
                        .SetText(2, GetSizeLabel(record.Rank))
                        ' The size column is flagged when free points are short or 5 vessels are
                        ' already owned, the same limits CanDeployVessel applies.
                        If Painter.CompanyState.Level - CalculateFleetPoints() < GetRequiredPoints(record.Rank) OrElse _
                            GetVesselCount() = 5 Then
                            .SetAltText(2, "ff0000")
                        End If
                        .SetText(3, record.Level)
                        .SetText(4, record.Gold)
                        .SetText(5, record.Speed)
                        .SetText(6, record.Magic)
                        .SetText(7, record.Attack)
                        .SetText(8, record.Defense)
                        .SetText(9, record.Experience)
                        .SetText(10, record.Evade)
                        .SetText(12, record.MagicPoints)
                        ' Gold and lumber columns are flagged individually when the company cannot
                        ' cover that cost.
                        If record.MagicPoints > Painter.CompanyState.Gold Then
                            .SetAltText(12, "ff0000")
                        End If
                        .SetText(11, record.HitPoints)
                        If record.HitPoints > Painter.CompanyState.Lumber Then
                            .SetAltText(11, "ff0000")
                        End If
                        .SetText(13, record.Luck)
                        ' Column 14 holds the record id to pass to CanDeployVessel and
                        ' DeployVessel.
                        .SetText(14, yard.Value4)
                    End With

                    result.Add(vesselRow)
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Creates a vessel of catalog type type at harbor chos_x, with its equipment slots and crew
    ''' slots, and appends it at the end of the display order.
    ''' </summary>
    Public Sub AddVessel(ByVal type As Integer, ByVal chos_x As Integer)
        Dim record As RecordEntry
        record = Painter.IslandCatalog.FindMap(type)

        Dim vessel As New CounterBlock("王国見聞録Ⅲ")
        Dim no As Integer = 0

        ' The vessel number is the smallest unused HitPoints in 1..100; for example, with vessels
        ' 1 and 3 present the new one gets 2. If all 100 are taken, no stays 0.
        For i As Integer = 1 To 100
            Dim found As Boolean
            found = False
            For Each other As CounterBlock In vesselList
                With other
                    If .HitPoints = i Then
                        found = True
                        Exit For
                    End If
                End With
            Next
            If found = False Then
                no = i
                Exit For
            End If
        Next
        ' Attack keeps the record id for later FindMap calls. Defense, Score, Stamina, Agility and
        ' Speed start from the record's Level, Evade, Speed, Magic and Gold.
        With vessel
            .HitPoints = no
            .Attack = record.RecordId
            .Wisdom = chos_x

            .Defense = record.Level
            .Score = record.Evade
            .Stamina = record.Speed
            .Agility = record.Magic
            .Speed = record.Gold

            ' Count + 1 is taken before the vessel is added, placing it last in display order.
            .Luck = vesselList.Count + 1
        End With

        ' Creates one equipment slot per Experience point, each with the smallest free slot id in
        ' 1..1000, the vessel in Second and position i in Fourth.
        If record.Experience > 0 Then
            For i As Integer = 1 To record.Experience
                Dim slotId As Integer

                slotId = 0

                For k As Integer = 1 To 1000
                    Dim found As Boolean

                    found = False
                    For Each existing As QuadStats In slotList
                        With existing
                            If .First = k Then
                                found = True
                                Exit For
                            End If
                        End With
                    Next
                    If found = False Then
                        slotId = k
                        Exit For
                    End If
                Next


                Dim slot As QuadStats
                slot = New QuadStats("王国見聞録Ⅲ")
                slot.First = slotId
                slot.Second = vessel.HitPoints
                slot.Fourth = i
                slotList.Add(slot, "ID" & slot.First)
            Next

        End If
        ' work_no numbers slots across both rows: the upper row gets 1..Attack, the lower row
        ' continues from there. For example, with Attack 2 and Defense 3, upper SlotNo values are
        ' 1 and 2 and lower SlotNo values are 3, 4 and 5, each row's sections starting at 1.
        Dim work_no As Integer = 1

        If record.Attack > 0 Then
            For i As Integer = 1 To record.Attack
                Dim crewItem As Crew
                crewItem = New Crew("王国見聞録Ⅲ")
                ' Each slot is added to crewList before the next NextCrewId call, so consecutive
                ' ids never repeat.
                crewItem.CrewId = NextCrewId()
                crewItem.VesselId = vessel.HitPoints
                crewItem.IsUpperRow = True
                crewItem.Work = GameLabels.RoomType.Cabin
                crewItem.SectionNo = i
                crewItem.SlotNo = work_no
                crewList.Add(crewItem, "ID" & crewItem.CrewId)
                work_no += 1
            Next
        End If

        If record.Defense > 0 Then
            For i As Integer = 1 To record.Defense
                Dim crewItem As Crew
                crewItem = New Crew("王国見聞録Ⅲ")
                crewItem.CrewId = NextCrewId()
                crewItem.VesselId = vessel.HitPoints
                crewItem.IsUpperRow = False
                crewItem.SectionNo = i
                crewItem.Work = GameLabels.RoomType.Cabin
                crewItem.SlotNo = work_no
                crewList.Add(crewItem, "ID" & crewItem.CrewId)
                work_no += 1
            Next
        End If

        record = Nothing
        ' Added last, after its slots, under key "ID" & HitPoints.
        vesselList.Add(vessel, "ID" & vessel.HitPoints)
    End Sub
    ''' <summary>
    ''' Returns the smallest CrewId in 1..1000 not used by any slot, or 0 when all are taken.
    ''' </summary>
    Private Function NextCrewId() As Integer
        Dim result As Integer = 0
        For i As Integer = 1 To 1000
            Dim crewItem As Crew
            Dim found As Boolean
            found = False
            For Each crewItem In crewList
                With crewItem
                    If .CrewId = i Then
                        found = True
                        Exit For
                    End If
                End With
            Next
            If found = False Then
                result = i
                Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' type is the vessel number (HitPoints). Deletes the vessel's equipment slots, returning
    ''' fitted parts to the stockpile when become_history is True, deletes its crew slots, then
    ''' closes the gap in display order.
    ''' </summary>
    Public Sub RemoveVessel(ByVal type As Integer, Optional ByVal become_history As Boolean = True)
        ' Iterates backward by index so each Remove(i) does not shift items not yet visited.
        For i As Integer = slotList.Count To 1 Step -1
            Dim slot As QuadStats
            slot = slotList(i)

            If slot.Second = type Then
                If slot.Third > 0 Then
                    If become_history = True Then
                        AddStockpile(slot.Third)
                    End If
                End If
                slotList.Remove(i)
            End If

        Next
        ' Crew slots go with the vessel regardless of any cargo they hold.
        For i As Integer = crewList.Count To 1 Step -1
            Dim crewItem As Crew
            crewItem = crewList(i)
            With crewItem
                If .VesselId = type Then
                    crewList.Remove(i)
                End If
            End With
        Next
        ' The order is read before the vessel is removed, and every vessel behind it moves up one.
        ' For example, orders 1, 2, 3 with 2 removed become 1, 2.
        Dim removedOrder As Integer = GetVesselOrder(type)
        For Each vessel As CounterBlock In vesselList
            With vessel
                If .Luck > removedOrder Then
                    .Luck -= 1
                End If
            End With
        Next
        vesselList.Remove("ID" & type)
    End Sub
    ''' <summary>
    ''' Exchanges the Luck display positions of vessels type1 and type2.
    ''' </summary>
    Public Sub SwapVesselOrder(ByVal type1 As Integer, ByVal type2 As Integer)
        Dim n1 As Integer = GetVesselOrder(type1)
        Dim n2 As Integer = GetVesselOrder(type2)
        Dim vesselA As CounterBlock
        Dim vesselB As CounterBlock
        Dim no As Integer

        no = n1
        n1 = n2
        n2 = no

        vesselA = GetVessel(type1)
        vesselA.Luck = n1

        vesselB = GetVessel(type2)
        vesselB.Luck = n2
    End Sub
    ''' <summary>
    ''' Resets every list and gives the player a starter vessel of type 1 at harbor 1, which gets
    ''' vessel number 1 because the lists are empty. It then adds one Fleet per catalog FleetData
    ''' with that entry's initial roll and destination.
    ''' </summary>
    Public Sub InitializeFleets()
        Call ClearAll()
        AddVessel(1, 1)

        Dim fleetInfos As Collection
        fleetInfos = Painter.IslandCatalog.SpellList()

        For Each fleetInfo As FleetData In fleetInfos
            With fleetInfo
                Dim newFleet As Fleet
                newFleet = New Fleet("王国見聞録Ⅲ")
                newFleet.FleetId = .FleetId
                newFleet.LastRoll = .InitialRoll
                newFleet.DestinationId = .InitialDestination

                fleetList.Add(newFleet, "ID" & newFleet.FleetId)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns a new, unlinked CounterBlock when no vessel has that display order.
    ''' </summary>
    Public Function GetVesselByOrder(ByVal no As Integer) As CounterBlock
        Dim result As New CounterBlock("王国見聞録Ⅲ")
        For Each vessel As CounterBlock In vesselList
            With vessel
                If .Luck = no Then
                    result = vessel
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' A missing key makes the Collection lookup throw, and the handler returns a new CounterBlock
    ''' that is not in vesselList.
    ''' </summary>
    Public Function GetVessel(ByVal panel_no As Integer) As CounterBlock
        Dim result As CounterBlock
        Try
            result = vesselList("ID" & panel_no)
        Catch ex As Exception
            Dim trace As StackTrace
            result = New CounterBlock("王国見聞録Ⅲ")
            trace = New StackTrace
        End Try

        Return result
    End Function
    ''' <summary>
    ''' True when some vessel holds display order no.
    ''' </summary>
    Public Function HasVesselAtOrder(ByVal no As Integer) As Boolean
        Dim result As Boolean = False
        For Each vessel As CounterBlock In vesselList
            With vessel
                If .Luck = no Then
                    result = True
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the vessel number at that display order, or 0.
    ''' </summary>
    Public Function GetVesselIdAtOrder(ByVal no As Integer) As Integer
        Dim result As Integer = 0
        For Each vessel As CounterBlock In vesselList
            With vessel
                If .Luck = no Then
                    result = .HitPoints
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    Public Function GetVesselCount() As Integer
        Dim result As Integer = 0
        result = vesselList.Count
        Return result
    End Function

    ''' <summary>
    ''' Returns the smallest Defense, or 0 with no vessels. Because result 0 also means nothing has
    ''' been found yet, a vessel with Defense 0 can be replaced by a later vessel's value.
    ''' </summary>
    Public Function GetLowestVesselLevel() As Integer
        Dim result As Integer = 0

        For Each vessel As CounterBlock In vesselList
            With vessel
                If result = 0 OrElse .Defense < result Then
                    result = .Defense
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' HeadWind subtracts 2, TailWind adds 1, Calm subtracts 1 and FairWind adds 2; other kinds
    ''' leave no unchanged. The result is floored at 1, so 2 with HeadWind becomes 1.
    ''' </summary>
    Public Function AdjustByDirection(ByVal no As Integer, ByVal command As GameLabels.WindKind) As Integer
        Dim result As Integer
        Select Case command
            Case GameLabels.WindKind.HeadWind
                no -= 2
            Case GameLabels.WindKind.TailWind
                no += 1
            Case GameLabels.WindKind.Calm
                no -= 1
            Case GameLabels.WindKind.FairWind
                no += 2
        End Select
        result = no
        If result < 1 Then
            result = 1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the vessel's Luck, or 0 when the vessel number is unknown.
    ''' </summary>
    Public Function GetVesselOrder(ByVal type As Integer) As Integer
        Dim result As Integer = 0

        For Each vessel As CounterBlock In vesselList
            With vessel
                If .HitPoints = type Then
                    result = .Luck
                    Exit For
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Uses the harbor id AddVessel stored in Wisdom. Unlike GetHarborLabel, it does not check for
    ''' an id of 0 before the lookup.
    ''' </summary>
    Public Function GetVesselHarborLabel(ByVal type As Integer) As String
        Dim vessel As CounterBlock
        Dim harborItem As Harbor
        Dim result As String

        vessel = GetVessel(type)

        harborItem = Painter.IslandCatalog.FindRank(vessel.Wisdom)
        result = harborItem.Name & "号"

        Return result
    End Function
    ''' <summary>
    ''' type is a catalog record id here, not a vessel number.
    ''' </summary>
    Public Function GetVesselName(ByVal type As Integer) As String
        Dim record As RecordEntry
        Dim result As String

        record = Painter.IslandCatalog.FindMap(type)

        result = record.RecordName

        Return result
    End Function

    ''' <summary>
    ''' Returns the field itself, not a copy, so changes made by callers affect this manager.
    ''' </summary>
    Public Function GetVessels() As Collection
        Dim result As Collection
        result = vesselList
        Return result
    End Function
    ''' <summary>
    ''' For MainSail and YardSail parts, one of two fixed names is picked by whether Value1 is even.
    ''' Other parts build the name from Value1, so 7 gives "se7".
    ''' </summary>
    Public Function GetSoundEffectName(ByVal type As Integer) As String
        Dim kind As GameLabels.ShipPart
        Dim part As LabeledSixRecord
        Dim result As String


        part = Painter.IslandCatalog.FindParty(type)
        kind = part.Value2

        Select Case kind
            Case GameLabels.ShipPart.MainSail
                If part.Value1 Mod 2 = 0 Then
                    result = "se31"
                Else
                    result = "se32"
                End If
            Case GameLabels.ShipPart.YardSail
                If part.Value1 Mod 2 = 0 Then
                    result = "se41"
                Else
                    result = "se42"
                End If
            Case Else
                result = "se" & part.Value1
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Returns the part fitted at position section_no of vessel type, or 0 when the slot is empty
    ''' or absent.
    ''' </summary>
    Public Function GetModuleEquipped(ByVal type As Integer, ByVal section_no As Integer) As Integer
        Dim result As Integer = 0

        For Each slot As QuadStats In slotList
            With slot
                If .Second = type Then
                    If .Fourth = section_no Then
                        result = .Third
                        Exit For
                    End If
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' The old part goes back to the stockpile before the new one is taken out. A sp_type_no of 0
    ''' only empties the slot.
    ''' </summary>
    Public Sub SetModuleEquipped(ByVal type As Integer, ByVal section_no As Integer, ByVal sp_type_no As Integer)
        Dim slot As QuadStats
        For Each slot In slotList
            With slot
                If .Second = type Then
                    If .Fourth = section_no Then
                        If .Third > 0 Then
                            AddStockpile(.Third)
                        End If
                        .Third = sp_type_no
                        If sp_type_no > 0 Then
                            ReduceStockpile(sp_type_no)
                        End If
                        Exit Sub
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Returns any fitted part to the stockpile and empties the slot.
    ''' </summary>
    Public Sub ClearModuleEquipped(ByVal type As Integer, ByVal section_no As Integer)
        For Each slot As QuadStats In slotList
            With slot
                If .Second = type Then
                    If .Fourth = section_no Then
                        If .Third > 0 Then
                            AddStockpile(.Third)
                        End If
                        .Third = 0
                        Exit Sub
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' True when any stock entry has a positive count.
    ''' </summary>
    Public Function HasStockpile() As Boolean
        Dim result As Boolean
        result = False
        For Each stock As PairStats2 In stockList
            With stock
                If .Second > 0 Then
                    result = True
                    Exit For
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Counts every owned part, stored or fitted. For example, 3 in stock plus 2 fitted gives 5.
    ''' </summary>
    Public Function CountStockpileTotal() As Integer
        Dim result As Integer = 0
        For Each stock As PairStats2 In stockList
            With stock
                result += .Second
            End With
        Next
        For Each slot As QuadStats In slotList
            With slot
                If .Third > 0 Then
                    result += 1
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' One row per part with a positive count. NextText fills columns in sequence: label, type
    ''' label, Value5, bonus label, count, two fixed strings, "0" and finally the part number.
    ''' </summary>
    Public Function BuildStockpileRows() As Collections.ArrayList
        Dim result As Collections.ArrayList = New Collections.ArrayList()
        Dim stock As PairStats2
        Dim stockRow As Row

        For Each stock In stockList
            With stock
                If .Second > 0 Then
                    stockRow = New Row(10)
                    Dim part As LabeledSixRecord
                    Dim kind As GameLabels.ShipPart
                    part = Painter.IslandCatalog.FindParty(.First)
                    kind = part.Value2
                    stockRow.NextText = part.Label
                    stockRow.NextText = Painter.Labels.ShipPartLabel(kind)
                    stockRow.NextText = part.Value5
                    stockRow.NextText = GetBonusLabel(.First)
                    stockRow.NextText = .Second
                    stockRow.NextText = "<<"
                    stockRow.NextText = ">>"
                    stockRow.NextText = "0"
                    stockRow.NextText = .First
                    result.Add(stockRow)
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Sells get_n units of part perk_no only when at least that many are held. Gold rises by
    ''' Value5 × get_n; for example, 3 units at Value5 40 give 120. Otherwise nothing changes and 0
    ''' is returned.
    ''' </summary>
    Public Function ConsumeStockpile(ByVal perk_no As Integer, ByVal get_n As Integer) As Integer
        Dim result As Integer = 0
        For Each stock As PairStats2 In stockList
            With stock
                If .First = perk_no Then
                    If .Second >= get_n Then
                        .DecreaseSecond(get_n)

                        Dim part As LabeledSixRecord
                        part = Painter.IslandCatalog.FindParty(.First)
                        result = part.Value5 * get_n

                    End If
                    Exit For
                End If
            End With
        Next

        ' Gold is credited only for positive proceeds, so a part with Value5 0 is removed without
        ' payment.
        If result > 0 Then
            Painter.CompanyState.AddGold(result, False)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Increments the existing count or creates an entry with count 1, keyed by part number.
    ''' </summary>
    Public Sub AddStockpile(ByVal perk_no As Integer)
        Dim stock As PairStats2

        Dim it_sw As Boolean
        it_sw = False
        For Each stock In stockList
            With stock
                If .First = perk_no Then
                    .IncreaseSecond(1)
                    it_sw = True
                    Exit For
                End If
            End With
        Next
        If it_sw = False Then
            Dim newStock As PairStats2
            newStock = New PairStats2("王国見聞録Ⅲ")
            With newStock
                .First = perk_no
                .Second = 1
            End With
            stockList.Add(newStock, "ID" & newStock.First)
        End If
    End Sub
    ''' <summary>
    ''' Decrements the first entry for the part; an unknown part number is ignored.
    ''' </summary>
    Public Sub ReduceStockpile(ByVal perk_no As Integer)
        Dim stock As PairStats2
        For Each stock In stockList
            With stock
                If .First = perk_no Then
                    .DecreaseSecond(1)
                    Exit Sub
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' True unless a position other than n on vessel perk_type_no already holds a part of the same
    ''' ShipPart type. Excluding n lets the part at that position be replaced by one of its own
    ''' type. The default 0 matches no position, because AddVessel numbers positions from 1.
    ''' </summary>
    Private Function IsPartTypeFree(ByVal perk_type_no As Integer, ByVal work_type As GameLabels.ShipPart, Optional ByVal n As Integer = 0) As Boolean
        Dim result As Boolean = True
        For Each slot As QuadStats In slotList
            With slot
                If .Second = perk_type_no AndAlso .Fourth <> n AndAlso .Third > 0 Then
                    Dim part As LabeledSixRecord
                    part = Painter.IslandCatalog.FindParty(.Third)
                    Dim wk As GameLabels.ShipPart = part.Value2
                    If wk = work_type Then
                        result = False
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns the stat label for the part's type followed by "+" and Value3. An unlisted type gets
    ''' only the "+" and value.
    ''' </summary>
    Public Function GetBonusLabel(ByVal perk_no As Integer) As String
        Dim result As String = ""
        Dim part As LabeledSixRecord
        Dim wk As GameLabels.ShipPart
        part = Painter.IslandCatalog.FindParty(perk_no)
        wk = part.Value2
        Select Case wk
            Case GameLabels.ShipPart.Figurehead
                result = "信頼"
            Case GameLabels.ShipPart.Plank
                result = "人気"
            Case GameLabels.ShipPart.Crest
                result = "運"
            Case GameLabels.ShipPart.MainSail
                result = "速度"
            Case GameLabels.ShipPart.YardSail
                result = "安定"
        End Select
        result &= "+" & part.Value3
        Return result
    End Function
    ''' <summary>
    ''' Builds the choices for position work_n of vessel perk_type_no. If a part is already fitted,
    ''' a first row with part number 0 lets it be taken off. Each stocked part whose type is free at
    ''' that position follows.
    ''' </summary>
    Public Function BuildModuleRows(ByVal perk_type_no As Integer, ByVal work_n As Integer) As System.Collections.ArrayList
        Dim result As New System.Collections.ArrayList
        Dim moduleRow As Row
        If GetModuleEquipped(perk_type_no, work_n) > 0 Then
            moduleRow = New Row(6)
            moduleRow.SetText(0, 0)
            moduleRow.SetText(1, "")
            moduleRow.SetText(6, 0)
            result.Add(moduleRow)
        End If
        For Each stock As PairStats2 In stockList
            With stock
                If .Second > 0 Then
                    Dim part As LabeledSixRecord
                    Dim work_type As GameLabels.ShipPart
                    Dim free As Boolean
                    part = Painter.IslandCatalog.FindParty(.First)
                    work_type = part.Value2

                    free = IsPartTypeFree(perk_type_no, work_type, work_n)

                    If free = True Then
                        moduleRow = New Row(6)
                        moduleRow.SetText(0, 0)
                        moduleRow.SetText(1, part.Label)
                        moduleRow.SetText(2, Painter.Labels.ShipPartLabel(work_type))
                        moduleRow.SetText(3, .Second)
                        moduleRow.SetText(4, GetBonusLabel(.First))
                        moduleRow.SetText(5, part.Value5)
                        moduleRow.SetText(6, .First)

                        result.Add(moduleRow)

                    End If
                End If
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Reads both positions first and writes both afterwards, so the parts are exchanged without a
    ''' temporary slot. A missing position reads as 0, which leaves the other position empty. The
    ''' stockpile does not change.
    ''' </summary>
    Public Sub SwapModuleSlots(ByVal type As Integer, ByVal sect1 As Integer, ByVal sect2 As Integer)
        Dim workid_1 As Integer
        Dim workid_2 As Integer

        For Each slot As QuadStats In slotList
            With slot
                If .Second = type AndAlso .Fourth = sect1 Then
                    workid_1 = .Third
                ElseIf .Second = type AndAlso .Fourth = sect2 Then
                    workid_2 = .Third
                End If
            End With
        Next

        For Each slot As QuadStats In slotList
            With slot
                If .Second = type AndAlso .Fourth = sect1 Then
                    .Third = workid_2
                ElseIf .Second = type AndAlso .Fourth = sect2 Then
                    .Third = workid_1
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the vessel's stats from record base values plus the Value3 of each fitted part by
    ''' type: Figurehead adds to Agility, Plank to Stamina, Crest to Charisma, MainSail to Defense
    ''' and YardSail to Speed. Score is not touched.
    ''' </summary>
    Public Sub RecalculateVesselStats(ByVal panel_no As Integer)
        For Each vessel As CounterBlock In vesselList
            With vessel
                If .HitPoints = panel_no Then
                    Dim record As RecordEntry
                    record = Painter.IslandCatalog.FindMap(.Attack)
                    .Defense = record.Level
                    .Speed = record.Gold
                    .Stamina = record.Speed
                    .Agility = record.Magic
                    ' Charisma has no record base and comes only from Crest parts.
                    .Charisma = 0

                    For Each slot As QuadStats In slotList
                        With slot
                            If .Second = panel_no AndAlso .Third > 0 Then
                                Dim part As LabeledSixRecord
                                Dim kind As GameLabels.ShipPart
                                part = Painter.IslandCatalog.FindParty(.Third)
                                kind = part.Value2

                                Select Case kind
                                    Case GameLabels.ShipPart.Figurehead
                                        ' The vessel variable is named explicitly because the
                                        ' inner With refers to slot.
                                        vessel.Agility += part.Value3
                                    Case GameLabels.ShipPart.Plank
                                        vessel.Stamina += part.Value3
                                    Case GameLabels.ShipPart.Crest
                                        vessel.Charisma += part.Value3
                                    Case GameLabels.ShipPart.MainSail
                                        vessel.Defense += part.Value3
                                    Case GameLabels.ShipPart.YardSail
                                        vessel.Speed += part.Value3
                                End Select
                            End If
                        End With
                    Next

                    Exit For
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Only the three passenger room types have a stat here; every other type gives 0, so
    ''' RunProduction produces nothing for those slots.
    ''' </summary>
    Public Function GetModuleStatByKind(ByVal chs_type As Integer, ByVal work As GameLabels.RoomType) As Integer
        Dim result As Integer = 0
        Dim armor As ArmorRecord

        armor = Painter.IslandCatalog.FindArmor(chs_type)

        With armor
            Select Case work
                Case GameLabels.RoomType.SecondClassRoom
                    result = .FightingLevel
                Case GameLabels.RoomType.FirstClassRoom
                    result = .RepairLevel
                Case GameLabels.RoomType.SuiteRoom
                    result = .MiningLevel
            End Select
        End With

        Return result
    End Function
    ''' <summary>
    ''' For each vessel and crew slot, turns the class stat for a passenger room into a WorkAmount
    ''' through random trials, scaled down by how much of the vessel's Score remains.
    ''' </summary>
    Public Sub RunProduction(ByVal ep_no As Integer)
        Dim counters As ProfileCounters
        counters = Painter.WorldState.GetCounters(ep_no)

        For i As Integer = 1 To vesselList.Count
            Dim vessel As CounterBlock
            Dim record As RecordEntry
            Dim bonusItem As Bonus
            Dim crewItem As Crew

            Dim work As GameLabels.RoomType

            ' GetVessels()(i) indexes the collection in insertion order, not display order.
            vessel = GetVessels()(i)
            record = Painter.IslandCatalog.FindMap(vessel.Attack)
            bonusItem = Painter.IslandCatalog.FindTreasure(record.Rank)

            With vessel
                Dim succeed_percent As Integer
                ' Score as a truncated percentage of Evade; for example, Score 7 of Evade 20 gives
                ' 35.
                succeed_percent = Fix((.Score / record.Evade) * 100)

                For k As Integer = 1 To (record.Attack + record.Defense)
                    ' k is used as the SlotNo, running over both rows.
                    crewItem = FindCrew(.HitPoints, k)
                    work = crewItem.Work

                    Dim succeed As Boolean = False
                    Dim pl_count As Integer = 0
                    Dim chs_count As Integer

                    chs_count = GetModuleStatByKind(record.Rank, work)

                    ' At 20% or less the stat is divided by 3, at 40% or less halved, at 60% or
                    ' less becomes \5*3, at 80% or less \5*4, and above 80% it stays unchanged.
                    ' For example, stat 12 at 55% gives 12\5 = 2, then 6.
                    Select Case succeed_percent
                        Case Is <= 20
                            chs_count \= 3
                        Case Is <= 40
                            chs_count \= 2
                        Case Is <= 60
                            chs_count = chs_count \ 5 * 3
                        Case Is <= 80
                            chs_count = chs_count \ 5 * 4
                    End Select

                    Select Case work
                        Case GameLabels.RoomType.SecondClassRoom
                            If chs_count > 0 Then
                                For i2 As Integer = 1 To chs_count
                                    ' A SecondClassRoom trial succeeds when the draw is at least
                                    ' Value7 × 8; with Value7 5, draws of 40 or more count.
                                    If CommonUtils.NextRandom(1, 100) >= counters.Value7 * 8 Then
                                        pl_count += 1
                                    End If
                                Next
                            End If

                            succeed = True
                        Case GameLabels.RoomType.FirstClassRoom
                            succeed = True

                            If chs_count > 0 Then
                                For i2 As Integer = 1 To chs_count
                                    ' A FirstClassRoom trial succeeds when the draw is at most
                                    ' (Stamina − i2) × 8, so each later trial is harder. With
                                    ' Stamina 5, trial 1 needs 32 or less.
                                    If CommonUtils.NextRandom(1, 100) <= (.Stamina - i2) * 8 Then
                                        pl_count += 1
                                    End If
                                Next
                            End If
                        Case GameLabels.RoomType.SuiteRoom
                            succeed = True

                            If chs_count > 0 Then
                                For i2 As Integer = 1 To chs_count
                                    ' A SuiteRoom trial needs two separate draws, one under the
                                    ' Stamina limit and one under the Agility limit, at 4 per
                                    ' point.
                                    If CommonUtils.NextRandom(1, 100) <= (.Stamina - i2) * 4 _
                                                    AndAlso CommonUtils.NextRandom(1, 100) <= (.Agility - i2) * 4 Then
                                        pl_count += 1
                                    End If
                                Next
                            End If

                    End Select
                    ' Only the three passenger types set succeed, so cargo slots keep their
                    ' WorkAmount. A passenger slot's amount is replaced, not added to.
                    If succeed = True Then
                        crewItem.WorkAmount = pl_count
                    End If
                Next
            End With
        Next
    End Sub
    ''' <summary>
    ''' Fare for a single passenger of type wk between two places: 4, 16 or 64 times the distance
    ''' factor, truncated. It returns 0 for the same place, for chs_no 0 or for other room types.
    ''' </summary>
    Public Function CalculateSupply(ByVal chs_no As Integer, ByVal placeB_no As Integer, ByVal wk As GameLabels.RoomType) As Integer
        Dim result As Integer = 0
        If chs_no = placeB_no OrElse chs_no = 0 Then
            Return result
        End If
        Dim factor As Double
        Dim dis As Integer = Painter.WorldState.GetDistance(chs_no, placeB_no)

        factor = DistanceFactor(dis)
        Select Case wk
            Case GameLabels.RoomType.SecondClassRoom
                result = Fix(4 * factor)
            Case GameLabels.RoomType.FirstClassRoom
                result = Fix(16 * factor)
            Case GameLabels.RoomType.SuiteRoom
                result = Fix(64 * factor)
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Counts whole 70-unit steps, each worth 1/3.2. For example, distance 150 gives 2 steps and
    ''' 1.625, so a suite fare is Fix(64*1.625) = 104.
    ''' </summary>
    Private Function DistanceFactor(ByVal x As Integer) As Double
        Dim result As Double
        result = 1 + (x \ 70) / 3.2
        Return result
    End Function

    ''' <summary>
    ''' Pays out all passengers on every vessel into sets. Counts go to FifthStat, FourthStat and
    ''' SixthStat, fares are added through the Add*Stat calls, and each paid slot's WorkAmount is
    ''' zeroed so no passenger is paid twice.
    ''' </summary>
    Public Sub CalculateSupply(ByVal chs_no As Integer, ByVal placeB_no As Integer, ByRef sets As StatBlock)
        Dim result As Integer = 0
        Dim dis As Integer
        Dim factor As Double

        dis = Painter.WorldState.GetDistance(chs_no, placeB_no)

        factor = DistanceFactor(dis)
        ' Factor is floored at 1. Unlike the function overload, this one has no same-place or
        ' zero-place check.
        If factor < 1 Then
            factor = 1
        End If

        Dim fighting As Integer
        Dim repair As Integer
        Dim mining As Integer

        fighting = 0
        repair = 0
        mining = 0

        For i As Integer = 1 To vesselList.Count
            Dim vessel As CounterBlock
            vessel = GetVessels()(i)
            For Each crewItem As Crew In crewList
                With crewItem
                    If .VesselId = vessel.HitPoints Then
                        Select Case .Work
                            Case GameLabels.RoomType.SecondClassRoom
                                If .WorkAmount > 0 Then
                                    fighting += .WorkAmount
                                    sets.AddSeventhStat(Fix(.WorkAmount * 4 * factor))
                                    .WorkAmount = 0
                                End If
                            Case GameLabels.RoomType.FirstClassRoom
                                If .WorkAmount > 0 Then
                                    repair += .WorkAmount
                                    sets.AddEighthStat(Fix(.WorkAmount * 16 * factor))
                                    .WorkAmount = 0
                                End If
                            Case GameLabels.RoomType.SuiteRoom
                                If .WorkAmount > 0 Then
                                    mining += .WorkAmount
                                    sets.AddNinthStat(Fix(.WorkAmount * 64 * factor))
                                    .WorkAmount = 0
                                End If
                        End Select

                    End If
                End With
            Next
        Next

        ' The count fields are overwritten, but ThirdStat sums Seventh, Eighth and Ninth, which
        ' also keep whatever sets held before this call.
        With sets
            .FifthStat = fighting
            .FourthStat = repair
            .SixthStat = mining
            .ThirdStat = .SeventhStat + .EighthStat + .NinthStat
        End With
    End Sub
    ''' <summary>
    ''' For each vessel in display order, a low remaining Score percentage gives a chance that
    ''' loaded Cabin and Fridge slots lose cargo. Each loss is recorded as (vessel, SlotNo, amount).
    ''' </summary>
    Public Sub CollectAutoTransfers(ByRef entries As Collection)
        For i As Integer = 1 To vesselList.Count
            Dim vessel As CounterBlock
            vessel = GetVesselByOrder(i)

            Dim record As RecordEntry
            record = Painter.IslandCatalog.FindMap(vessel.Attack)

            Dim percent As Integer
            percent = Fix((vessel.Score / record.Evade) * 100)
            Dim chance As Integer
            chance = 0
            Dim denom As Integer
            denom = 1
            ' At 10% or less the chance is 70 with losses up to 5, at 25% 50 and 4, at 40% 35 and
            ' 3, at 55% 20 and 2, at 75% 10 and 1, and above 75% there is no loss.
            Select Case percent
                Case Is <= 10
                    chance = 70
                    denom = 5
                Case Is <= 25
                    chance = 50
                    denom = 4
                Case Is <= 40
                    chance = 35
                    denom = 3
                Case Is <= 55
                    chance = 20
                    denom = 2
                Case Is <= 75
                    chance = 10
                    denom = 1
            End Select
            If chance > 0 Then
                ' One roll per vessel; when it succeeds, every qualifying slot on that vessel
                ' loses cargo.
                If CommonUtils.NextRandom(1, 100) <= chance Then
                    For Each crewItem As Crew In crewList
                        With crewItem
                            If .VesselId = vessel.HitPoints Then
                                If .ProjectNo > 0 Then
                                    Dim wk As GameLabels.RoomType
                                    wk = .Work
                                    Select Case wk
                                        Case GameLabels.RoomType.Cabin, GameLabels.RoomType.Fridge
                                        Case Else
                                            Continue For
                                    End Select
                                    Dim amount As Integer
                                    ' The loss is capped at what the slot holds, and the cargo
                                    ' code is cleared when it reaches 0.
                                    amount = CommonUtils.NextRandom(1, denom)
                                    If amount > .WorkAmount Then
                                        amount = .WorkAmount
                                    End If
                                    .WorkAmount -= amount
                                    If .WorkAmount = 0 Then
                                        .ProjectNo = 0
                                    End If

                                    Dim transfer As TripleStats
                                    transfer = New TripleStats("王国見聞録Ⅲ")
                                    transfer.First = vessel.HitPoints
                                    transfer.Second = .SlotNo
                                    transfer.Third = amount
                                    entries.Add(transfer)

                                End If
                            End If
                        End With
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each vessel with Score above 0 may lose Score. The loss is recorded with Second 0 rather
    ''' than a slot number.
    ''' </summary>
    Public Sub CollectPortLosses(ByRef entries As Collection, ByVal set_no As Integer)
        For i As Integer = 1 To vesselList.Count
            Dim vessel As CounterBlock
            Dim record As RecordEntry
            Dim amount As Integer
            vessel = GetVessels()(i)

            With vessel
                record = Painter.IslandCatalog.FindMap(.Attack)
                ' A loss happens when a draw up to 50 + 10 × Rank beats a draw from 0 to 20 plus
                ' Speed and Charisma, so larger ships are harder to protect.
                If (CommonUtils.NextRandom(1, 50 + 10 * record.Rank)) > ((CommonUtils.NextRandom(0, 20)) + .Speed + .Charisma) _
                                AndAlso .Score > 0 Then
                    amount = 0
                    ' For ranks outside 1 to 3, amount stays 0 and nothing is lost.
                    Select Case record.Rank
                        Case 1
                            amount = CommonUtils.NextRandom(1, 3)
                        Case 2
                            amount = CommonUtils.NextRandom(2, 10)
                        Case 3
                            amount = CommonUtils.NextRandom(4, 24)
                    End Select
                    If CommonUtils.NextRandom(1, 30) > record.Gold Then
                        ' CInt rounds halves to even, so 3 becomes 2 and 5 becomes 2. A result of
                        ' 0 is raised to 1 only on this halving path.
                        amount = CInt(amount / 2)
                        If amount < 1 Then
                            amount = 1
                        End If
                    End If
                    ' The loss is capped at the remaining Score.
                    If .Score < amount Then
                        amount = .Score
                    End If
                    If amount > 0 Then
                        .SubtractScore(amount)
                        Dim loss As TripleStats
                        loss = New TripleStats("王国見聞録Ⅲ")
                        loss.First = .HitPoints
                        loss.Second = 0
                        loss.Third = amount
                        entries.Add(loss)
                    End If
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Vessels that fail a check against a random threshold lose Score and Cabin cargo. Entries use
    ''' Second 0 for Score losses and the SlotNo for cargo losses.
    ''' </summary>
    Public Sub CollectSalvage(ByRef entries As Collection, ByVal ep_no As Integer)
        Dim counters As ProfileCounters
        counters = Painter.WorldState.GetCounters(ep_no)
        Dim n_min As Integer
        Dim n_max As Integer
        Dim cu_max As Integer
        Dim amount_max As Integer
        Dim amount As Integer
        Dim ch_work As GameLabels.RoomType
        Dim salvage As TripleStats
        amount_max = 0
        n_min = 0
        n_max = 0
        ' Value7 from 0 to 6 sets the range the threshold is drawn from; other values leave both
        ' bounds at 0.
        Select Case counters.Value7
            Case 0
                n_min = 0
                n_max = 15
            Case 1
                n_min = 5
                n_max = 20
            Case 2
                n_min = 10
                n_max = 30
            Case 3
                n_min = 20
                n_max = 40
            Case 4
                n_min = 30
                n_max = 55
            Case 5
                n_min = 40
                n_max = 75
            Case 6
                n_min = 60
                n_max = 100
        End Select
        amount_max = CommonUtils.NextRandom(n_min, n_max)

        cu_max = 0
        For i As Integer = 1 To vesselList.Count
            Dim vessel As CounterBlock
            vessel = GetVessels()(i)

            With vessel
                ' A vessel is hit when Speed + Charisma + a 0–20 draw falls below the threshold.
                If (.Speed + .Charisma + CommonUtils.NextRandom(0, 20)) < amount_max Then
                    Dim record As RecordEntry
                    record = Painter.IslandCatalog.FindMap(.Attack)
                    amount = 0
                    ' cu_max caps each cargo loss below. For a rank outside 1 to 3 it keeps the
                    ' value from an earlier vessel, or 0.
                    Select Case record.Rank
                        Case 1
                            amount = CommonUtils.NextRandom(1, 4)
                            cu_max = 3
                        Case 2
                            amount = CommonUtils.NextRandom(3, 10)
                            cu_max = 7
                        Case 3
                            amount = CommonUtils.NextRandom(8, 36)
                            cu_max = 20
                    End Select
                    If CommonUtils.NextRandom(1, 30) > record.Gold Then
                        amount = CInt(amount / 2)
                    End If
                    ' Unlike CollectPortLosses, the minimum of 1 applies on every path, including
                    ' unknown ranks; it is then capped at Score.
                    If amount < 1 Then
                        amount = 1
                    End If
                    If .Score < amount Then
                        amount = .Score
                    End If
                    If amount > 0 Then
                        .SubtractScore(amount)
                        salvage = New TripleStats("王国見聞録Ⅲ")
                        salvage.First = .HitPoints
                        salvage.Second = 0
                        salvage.Third = amount
                        entries.Add(salvage)
                    End If


                    For Each crewItem As Crew In crewList
                        With crewItem
                            If .VesselId = vessel.HitPoints Then
                                If .ProjectNo > 0 Then
                                    ch_work = .Work
                                    ' Only loaded Cabin slots lose cargo here.
                                    Select Case ch_work
                                        Case GameLabels.RoomType.Cabin
                                        Case Else
                                            Continue For
                                    End Select

                                    Dim pd As Integer
                                    ' Each slot loses a separate draw from 1 to cu_max, capped at
                                    ' what it holds.
                                    pd = CommonUtils.NextRandom(1, cu_max)
                                    If .WorkAmount < pd Then
                                        pd = .WorkAmount
                                    End If
                                    .WorkAmount -= pd
                                    If .WorkAmount = 0 Then
                                        .ProjectNo = 0
                                    End If
                                    salvage = New TripleStats("王国見聞録Ⅲ")
                                    salvage.First = vessel.HitPoints
                                    salvage.Second = .SlotNo
                                    salvage.Third = pd
                                    entries.Add(salvage)
                                End If
                            End If
                        End With
                    Next
                End If

            End With
        Next
    End Sub
    ''' <summary>
    ''' Runs only when the counters' Value5 reaches 15 plus a 0–10 draw. Then each loaded Cabin or
    ''' Safe slot with Durability under 100 loses exactly 1 Durability, recorded as (vessel, SlotNo,
    ''' 1).
    ''' </summary>
    Public Sub CollectReturnPayments(ByRef entries As Collection, ByVal ep_no As Integer)

        Dim counters As ProfileCounters
        Dim vessel As CounterBlock
        Dim record As RecordEntry
        Dim profile As ProfileRecord
        Dim tag As GameLabels.TagKind
        Dim payable As Boolean
        Dim amount As Integer
        Dim payment As TripleStats


        counters = Painter.WorldState.GetCounters(ep_no)
        If counters.Value5 < 15 + CommonUtils.NextRandom(0, 10) Then
            Exit Sub
        End If
        For Each crewItem As Crew In crewList
            With crewItem
                If .ProjectNo > 0 Then
                    vessel = GetVessel(.VesselId)
                    record = Painter.IslandCatalog.FindMap(vessel.Attack)
                    profile = Painter.IslandCatalog.FindEnemy(.ProjectNo)
                    tag = profile.Speed
                    payable = False

                    Dim wk As GameLabels.RoomType
                    wk = crewItem.Work
                    If .Durability < 100 Then
                        ' Fridge slots are not included here, although AssignCrew doubles their
                        ' starting Durability.
                        If wk = GameLabels.RoomType.Cabin OrElse wk = GameLabels.RoomType.Safe Then
                            payable = True
                        End If
                    End If

                    If payable = True Then
                        amount = 1

                        crewItem.Durability -= amount
                        payment = New TripleStats("王国見聞録Ⅲ")
                        payment.First = .VesselId
                        payment.Second = .SlotNo
                        payment.Third = amount
                        entries.Add(payment)
                    End If
                End If

            End With
        Next
    End Sub
    ''' <summary>
    ''' One row per fleet holding name, rank, points, last rank and last points, sorted on column 1
    ''' after a single toggle, where BuildFleetTable toggles twice.
    ''' </summary>
    Public Function BuildFleetSummaryRows() As System.Collections.ArrayList
        Dim result As New System.Collections.ArrayList

        For Each fleetItem As Fleet In fleetList
            With fleetItem
                Dim summaryRow As Row
                summaryRow = New Row(10)

                Dim fleetInfo As FleetData
                fleetInfo = Painter.IslandCatalog.FindSpell(.FleetId)
                summaryRow.NextText = fleetInfo.Name
                summaryRow.NextText = .Rank
                summaryRow.NextText = .Points
                summaryRow.NextText = .LastRank
                summaryRow.NextText = .LastPoints

                result.Add(summaryRow)

            End With
        Next

        Dim sortState As ColumnSortState
        sortState = New ColumnSortState()
        sortState.ToggleSortColumn(1)
        CommonUtils.SortArrayList(result, sortState)

        Return result
    End Function
    ''' <summary>
    ''' One row per catalog part with its part number in column 0. Details follow only when a stock
    ''' entry exists for the part, even one with count 0.
    ''' </summary>
    Public Function BuildStockpileSummaryRows() As System.Collections.ArrayList
        Dim result As New System.Collections.ArrayList

        Dim parts As Collection
        parts = Painter.IslandCatalog.PartyList()

        For Each part As LabeledSixRecord In parts
            With part
                Dim summaryRow As Row
                summaryRow = New Row(10)

                summaryRow.NextText = .Value1

                For Each stock As PairStats2 In stockList
                    If stock.First = .Value1 Then
                        summaryRow.NextText = .Label
                        summaryRow.NextText = Painter.Labels.ShipPartLabel(.Value2)
                        summaryRow.NextText = GetBonusLabel(.Value1)
                        summaryRow.NextText = .Value5
                        summaryRow.NextText = stock.Second
                        summaryRow.NextText = .Value1
                    End If
                Next

                ' Parts never stocked have only column 0, so the last column counted from the
                ' local text group is filled with "0".
                If summaryRow.GetText(Painter.LocalText.CountGroup("gh船アイテム") - 1) = "" Then
                    summaryRow.SetText(Painter.LocalText.CountGroup("gh船アイテム") - 1, "0")
                End If

                result.Add(summaryRow)
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' One row per catalog ship record with its id first. Details are added only when a key entry
    ''' names a yard type for it and that yard's Value7 reaches the key's minimum level.
    ''' </summary>
    Public Function BuildShipyardRows() As System.Collections.ArrayList
        Dim result As New System.Collections.ArrayList
        Dim records As Collection
        Dim yards As Collection

        records = Painter.IslandCatalog.MapList()
        yards = Painter.IslandCatalog.KeyList()

        For Each record As RecordEntry In records
            With record
                Dim yardRow As Row
                yardRow = New Row(20)
                yardRow.NextText = .RecordId
                Dim yardType As Integer = 0
                Dim minLevel As Integer = 0
                ' 造船所のタイプと最低Lvをセットする
                For Each yard As FourIntRecord In yards
                    ' Only the first key entry naming the record is used.
                    If yard.Value4 = .RecordId Then
                        yardType = yard.Value2
                        minLevel = yard.Value3
                        Exit For
                    End If
                Next
                If yardType > 0 Then
                    ' 造船所が作られているならば
                    Dim counters As ExtendedCounters
                    ' The yard's counters also supply the unit name in the yard label column.
                    counters = Painter.WorldState.FindSlot(yardType)
                    ' レベルが足りているか？
                    If counters.Value7 >= minLevel Then
                        ' Detail columns continue from column 1 in the order NextText appends
                        ' them, ending with the yard label and the record id.
                        yardRow.NextText = .RecordName
                        yardRow.NextText = GetSizeLabel(.Rank)
                        yardRow.NextText = .Level
                        yardRow.NextText = .Gold
                        yardRow.NextText = .Speed
                        yardRow.NextText = .Magic
                        yardRow.NextText = .Attack
                        yardRow.NextText = .Defense
                        yardRow.NextText = .Experience
                        yardRow.NextText = .Evade
                        yardRow.NextText = .HitPoints
                        yardRow.NextText = .MagicPoints
                        yardRow.NextText = .Luck

                        yardRow.NextText = Painter.WorldState.GetUnitName(counters.Value2) & "の造船所"
                        yardRow.NextText = .RecordId
                    End If
                End If
                ' Rows without details get "0" in the last column, matching the padding in
                ' BuildStockpileSummaryRows.
                If yardRow.GetText(Painter.LocalText.CountGroup("gh船") - 1) = "" Then
                    yardRow.SetText(Painter.LocalText.CountGroup("gh船") - 1, "0")
                End If

                result.Add(yardRow)
            End With
        Next

        Return result
    End Function
    ''' <summary>
    ''' Empties all five lists; InitializeFleets and DeserializeState both start from this.
    ''' </summary>
    Private Sub ClearAll()
        vesselList.Clear()
        stockList.Clear()
        slotList.Clear()
        crewList.Clear()
        fleetList.Clear()
    End Sub
    ''' <summary>
    ''' Each list becomes its items' Serialize output joined by ":", and the five lists are joined
    ''' by "/" in the order vessels, stock, equipment slots, crew, fleets. DeserializeState splits
    ''' on the same characters in the same order, so item output must contain neither.
    ''' </summary>
    Public Function SerializeState() As String
        Dim parts(4) As String
        Dim result As String

        For Each vessel As CounterBlock In vesselList
            With vessel
                parts(0) = parts(0) & .Serialize() & ":"
            End With
        Next
        ' Removes the trailing ":" left after the last item.
        parts(0) = CommonUtils.TrimLastChar(parts(0))

        For Each stock As PairStats2 In stockList
            With stock
                parts(1) = parts(1) & .Serialize() & ":"
            End With
        Next
        parts(1) = CommonUtils.TrimLastChar(parts(1))

        For Each slot As QuadStats In slotList
            With slot
                parts(2) = parts(2) & .Serialize() & ":"
            End With
        Next
        parts(2) = CommonUtils.TrimLastChar(parts(2))

        For Each crewItem As Crew In crewList
            With crewItem
                parts(3) = parts(3) & .Serialize() & ":"
            End With
        Next
        parts(3) = CommonUtils.TrimLastChar(parts(3))

        For Each fleetItem As Fleet In fleetList
            With fleetItem
                parts(4) = parts(4) & .Serialize() & ":"
            End With
        Next
        parts(4) = CommonUtils.TrimLastChar(parts(4))

        result = Join(parts, "/")
        Return result
    End Function
    ''' <summary>
    ''' Clears every list, then rebuilds each one from its section, re-keying items just as when
    ''' they were first added. A missing or empty section leaves that list empty, and duplicate ids
    ''' in the data make Collection.Add raise an error.
    ''' </summary>
    Public Sub DeserializeState(ByVal data As String)
        Dim sections() As String
        sections = data.Split("/"c)
        Call ClearAll()

        ' UBound checks allow strings with fewer than five sections.
        If UBound(sections) >= 0 AndAlso sections(0) <> "" Then
            Dim items() As String = sections(0).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim vessel As CounterBlock
                vessel = New CounterBlock("王国見聞録Ⅲ", items(i))
                vesselList.Add(vessel, "ID" & vessel.HitPoints)
            Next
        End If
        If UBound(sections) >= 1 AndAlso sections(1) <> "" Then
            Dim items() As String = sections(1).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim stock As PairStats2
                stock = New PairStats2("王国見聞録Ⅲ", items(i))
                stockList.Add(stock, "ID" & stock.First)
            Next
        End If
        If UBound(sections) >= 2 AndAlso sections(2) <> "" Then
            Dim items() As String = sections(2).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim slot As QuadStats
                slot = New QuadStats("王国見聞録Ⅲ", items(i))
                slotList.Add(slot, "ID" & slot.First)
            Next
        End If
        If UBound(sections) >= 3 AndAlso sections(3) <> "" Then
            Dim items() As String = sections(3).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim crewItem As Crew
                crewItem = New Crew("王国見聞録Ⅲ", items(i))
                crewList.Add(crewItem, "ID" & crewItem.CrewId)
            Next
        End If
        If UBound(sections) >= 4 AndAlso sections(4) <> "" Then
            Dim items() As String = sections(4).Split(":"c)
            For i As Integer = 0 To items.Length - 1
                Dim fleetItem As Fleet
                fleetItem = New Fleet("王国見聞録Ⅲ", items(i))
                fleetList.Add(fleetItem, "ID" & fleetItem.FleetId)
            Next
        End If
    End Sub
End Class
