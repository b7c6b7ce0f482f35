''' <summary>
''' Runs a construction panel for one port slot on the current island. Open loads the slot's
''' counters and maps the requested action to a build, renovation or repair project. Every selection
''' change re-runs UpdateInfo, which redraws the requirement lines and decides whether execution is
''' enabled. For an empty build slot the player first picks a building through lbStructure, which
''' also rolls a random name index that lbNameChange can reroll. When the base raises Executed,
''' OnExecute charges energy and gold, derives a work amount from the selected members plus perk and
''' capacity bonuses, applies it to the slot, and gives each member experience and fatigue.
''' _counters, _structureId, _nameIndex and _projectKind are shared by all these steps, so Open must
''' run before any of them.
''' </summary>
Public Class CaptainRoomScreen
    Inherits FleetPanel
    ''' <summary>
    ''' Set only by Open from the action kind; it decides which branch UpdateInfo draws, which cost
    ''' CalcTradeValue returns and how OnExecute applies the work.
    ''' </summary>
    Private _projectKind As GameLabels.ProjectKind
    ''' <summary>
    ''' Counters of the current slot, fetched in Open. Value5 is read as the slot's existing
    ''' building (0 when empty), and Value11 is the first figure of the cost progress. Value7 is
    ''' used as the resource grade, Value12 as the repair cost, and Value1 as the key passed to
    ''' WorldState calls.
    ''' </summary>
    Private _counters As ExtendedCounters
    ''' <summary>
    ''' _structureId is the building to build or the one already in the slot, with 0 meaning none is
    ''' chosen yet; _nameIndex is a randomly rolled slot label id used for the name, with 0 meaning
    ''' none.
    ''' </summary>
    Private _structureId, _nameIndex As Integer
#Region "enum"
#Region "操作 lbStructure"
    ''' <summary>
    ''' Clickable building picker; it is shown only for a build on an empty slot.
    ''' </summary>
    Private WithEvents lbStructure As HoverPictureBox
    Private lbName As Label
    ''' <summary>
    ''' Rerolls _nameIndex; it stays hidden until UpdateShipName has both ids.
    ''' </summary>
    Private WithEvents lbNameChange As HoverLabel
#End Region
#End Region
    ''' <summary>
    ''' Rebuilds the requirement lines from the current selection and slot, stacking them 20 px
    ''' apart from y 205. Enable starts as True, so any one failed check disables execution: member
    ''' count, energy, gold, a missing building or resource rank. Values that fail a check are drawn
    ''' in red.
    ''' </summary>
    Private Sub UpdateInfo()
        Dim sP As GraphicsHelpers.TextLine
        Dim NS As Integer = CountSelected()
        Dim lbTextMercenary As GraphicsHelpers.TextLine
        Dim Enable As Boolean = True
        ' Energy and gold costs use the same calls and arguments OnExecute later charges with, so
        ' the displayed figures match what is deducted.
        Dim CP As Integer = Painter.Finance.GetSlotBonus(NS)
        Dim FCP As Integer = Painter.Finance.CalcTradeValue(Painter.CompanyState.CurrentIsland, _portCode, NS, _projectKind)
        Dim TotalFP As Integer = TotalSelectedValue()
        Dim sX As Integer = 20
        Dim sY As Integer = 205
        Dim SrcPos As New Rectangle(sX, sY, 200, 200)
        Dim Labels As New Collection
        Dim lbText As GraphicsHelpers.TextLine
        lbText = New GraphicsHelpers.TextLine("参加人数 value人", NS, sX, sY, SrcPos.Width, 20)
        ' Between one and five members are required; zero, or six or more, disables the command.
        If NS < 1 OrElse NS > 5 Then
            lbText.ValueColorHex = "ff0000"
            Enable = False
        End If
        Labels.Add(lbText)

        sP = New GraphicsHelpers.TextLine("必要行動力　value", CP, sX, sY + 20, SrcPos.Width, 20)
        If CP > Painter.CompanyState.Energy Then
            sP.ValueColorHex = "ff0000"
            Enable = False
        End If
        Labels.Add(sP)

        sP = New GraphicsHelpers.TextLine("合計建設能力　value", TotalFP, sX, sY + 40, SrcPos.Width, 20)
        Labels.Add(sP)

        sP = New GraphicsHelpers.TextLine("必要金額　valueJ", FCP, sX, sY + 60, SrcPos.Width, 20)
        If FCP > Painter.CompanyState.Gold Then
            sP.ValueColorHex = "ff0000"
            Enable = False
        End If
        Labels.Add(sP)

        ' New build on an empty slot: nothing can run until a building is picked, and the building
        ' details are listed only while Value11 is still 0.
        If _projectKind = GameLabels.ProjectKind.Build AndAlso _counters.Value5 = 0 Then
            If _structureId = 0 Then
                Enable = False
            Else
                If _counters.Value11 = 0 Then

                    Dim BD As CharacterRecord2 = Painter.IslandCatalog.FindStage(_structureId)
                    sP = New GraphicsHelpers.TextLine("建設建物 " & BD.Label, sX, sY + 80, SrcPos.Width, 20)
                    Labels.Add(sP)

                    ' Compares the building's Rank against workshop level 0 and shows both as
                    ' value / level.
                    lbTextMercenary = New GraphicsHelpers.TextLine("必要なD資源 value / " & Painter.CompanyState.GetWorkshopLevel(0), BD.Rank, sX, sY + 100, SrcPos.Width, 20)
                    If BD.Rank > Painter.CompanyState.GetWorkshopLevel(0) Then
                        lbTextMercenary.ValueColorHex = "ff0000"
                        Enable = False
                    End If
                    Labels.Add(lbTextMercenary)

                    sP = New GraphicsHelpers.TextLine("建設コスト " & _counters.Value11 & " / " & Painter.WorldState.GetBuildCost(_structureId, 1), sX, sY + 120, SrcPos.Width, 20)
                    Labels.Add(sP)
                End If
            End If

        ElseIf _projectKind = GameLabels.ProjectKind.Build Then
            Dim BD As CharacterRecord2 = Painter.IslandCatalog.FindStage(_structureId)
            Dim lbText_Use As GraphicsHelpers.TextLine
            sP = New GraphicsHelpers.TextLine("建設建物 " & BD.Label, sX, sY + 80, SrcPos.Width, 20)
            Labels.Add(sP)


            lbText_Use = New GraphicsHelpers.TextLine("建設コスト " & _counters.Value11 & " / " & Painter.WorldState.GetBuildCost(_counters.Value5, 1), sX, sY + 100, SrcPos.Width, 20)
            Labels.Add(lbText_Use)
            '改修計画
        ElseIf _projectKind = GameLabels.ProjectKind.Renovate AndAlso _counters.Value11 = 0 Then
            Dim BD As CharacterRecord2 = Painter.IslandCatalog.FindStage(_counters.Value5)
            Dim lbText_Use As GraphicsHelpers.TextLine

            sP = New GraphicsHelpers.TextLine("改修建物 " & BD.Label, sX, sY + 80, SrcPos.Width, 20)
            Labels.Add(sP)

            lbTextMercenary = New GraphicsHelpers.TextLine("必要な" & Painter.Labels.ResourceGradeLabel(DirectCast(_counters.Value7, GameLabels.ResourceGrade)) & " value / " & Painter.CompanyState.GetWorkshopLevel(_counters.Value7), BD.Rank, sX, sY + 100, SrcPos.Width, 20)
            If BD.Rank > Painter.CompanyState.GetWorkshopLevel(_counters.Value7) Then
                lbTextMercenary.ValueColorHex = "ff0000"
                Enable = False
            End If
            Labels.Add(lbTextMercenary)

            lbText_Use = New GraphicsHelpers.TextLine("改修コスト " & _counters.Value11 & " / " & Painter.WorldState.GetBuildCost(_counters.Value5, _counters.Value7 + 1), sX, sY + 120, SrcPos.Width, 20)
            Labels.Add(lbText_Use)
            '改修継続中
        ElseIf _projectKind = GameLabels.ProjectKind.Renovate Then
            Dim BD As CharacterRecord2 = Painter.IslandCatalog.FindStage(_counters.Value5)
            Dim lbText_Use As GraphicsHelpers.TextLine

            sP = New GraphicsHelpers.TextLine("改修建物 " & BD.Label, sX, sY + 80, SrcPos.Width, 20)
            Labels.Add(sP)

            lbText_Use = New GraphicsHelpers.TextLine("改修コスト " & _counters.Value11 & " / " & Painter.WorldState.GetBuildCost(_counters.Value5, _counters.Value7 + 1), sX, sY + 100, SrcPos.Width, 20)
            Labels.Add(lbText_Use)
        ElseIf _projectKind = GameLabels.ProjectKind.Restore Then
            Dim BD As CharacterRecord2 = Painter.IslandCatalog.FindStage(_counters.Value5)
            Dim lbText_Use As GraphicsHelpers.TextLine

            sP = New GraphicsHelpers.TextLine("修理建物 " & BD.Label, sX, sY + 80, SrcPos.Width, 20)
            Labels.Add(sP)

            lbText_Use = New GraphicsHelpers.TextLine("修理コスト " & _counters.Value12, sX, sY + 100, SrcPos.Width, 20)
            Labels.Add(lbText_Use)
        End If

        ' DrawInfoPanel receives the final Enable together with every collected line.
        DrawInfoPanel(Enable, SrcPos, Labels)
    End Sub
    ''' <summary>
    ''' Does nothing until both a name index and a building are set. The first time they are, it
    ''' reveals the name label and the rename button, then builds the name from the slot label and
    ''' the building name.
    ''' </summary>
    Private Sub UpdateShipName(nameIndex As Integer, structureId As Integer)
        If nameIndex > 0 AndAlso structureId > 0 Then
            If Not lbNameChange.Visible Then
                lbNameChange.Visible = True
                lbNameChange.ForeColor = Color.White
                lbName.Visible = True
            End If
            lbName.Text = Painter.WorldState.GetSlotLabel(nameIndex) & Painter.WorldState.GetBuildingName(structureId)
        End If
    End Sub
    ''' <summary>
    ''' Clears the previous building and name before reading the slot, so an earlier session leaves
    ''' nothing behind. It then hides the name controls and reveals them per action. UpdateInfo runs
    ''' last so the panel reflects the new project kind and counters.
    ''' </summary>
    Public Sub Open(portCode As Integer, action As GameLabels.ActionKind)
        _structureId = 0
        _nameIndex = 0
        _portCode = portCode
        ResetView()
        ' The slot is looked up by a key built from the current island and the port code.
        _counters = Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(Painter.CompanyState.CurrentIsland, _portCode))
        Me.lbStructure.Visible = False
        lbNameChange.Visible = False
        lbName.Visible = False
        Select Case action
            Case GameLabels.ActionKind.Build
                _projectKind = GameLabels.ProjectKind.Build
                ' Empty slot: the picker is shown. If Value11 is already above 0 a name index is
                ' rolled, but _structureId is still 0 here, so UpdateShipName leaves the name
                ' hidden until a building is picked.
                If _counters.Value5 = 0 Then
                    lbStructure.Visible = True
                    lbStructure.Text = "建設する建物"
                    If _counters.Value11 > 0 Then
                        _nameIndex = Painter.WorldState.PickRandomSlotId()
                        UpdateShipName(_nameIndex, _structureId)
                    End If
                Else
                    ' Occupied slot: the existing building becomes the build target and the slot's
                    ' stored name is shown.
                    _structureId = _counters.Value5
                    lbName.Text = Painter.WorldState.GetSlotDisplayName(_counters.Value1)
                End If
            Case GameLabels.ActionKind.Renovate
                _projectKind = GameLabels.ProjectKind.Renovate
                lbName.Text = Painter.WorldState.GetSlotDisplayName(_counters.Value1)
            Case GameLabels.ActionKind.Repair
                _projectKind = GameLabels.ProjectKind.Restore
                lbName.Text = Painter.WorldState.GetSlotDisplayName(_counters.Value1)
        End Select
        UpdateInfo()
    End Sub
    ''' <summary>
    ''' Places lbName 30 px below the picker and lbNameChange another 30 px down, right-aligned to
    ''' lbName's right edge: 170 + 200 - 80 gives x 290 at y 115.
    ''' </summary>
    Public Sub New(display As PictureBox)
        MyBase.New(display, GameLabels.ProjectKind.Build, "船長室", False, True)
        Me.lbStructure = New HoverPictureBox(Me.Display) With {.Location = New Point(170, 55), .ImageSize = New Size(200, 22), .TextFont = Painter.MediumFont}
        lbStructure.Visible = False

        lbName = New Label With {.Location = New Point(lbStructure.Left, lbStructure.Top + 30), .Size = New Size(200, 22), .Font = Painter.MediumFont, .ForeColor = Color.White, .BackColor = Color.Transparent, .Visible = True}
        Me.Display.Controls.Add(lbName)


        lbNameChange = New HoverLabel
        With lbNameChange
            .Size = New Size(80, 22)
            .Location = New Point(lbName.Left + lbName.Width - .Width, lbName.Top + 30)
            .Font = Painter.MediumFont
            .BackColor = Color.Transparent
            .Visible = False
            .Text = "名前変更"
        End With
        Me.Display.Controls.Add(lbNameChange)
    End Sub

    ''' <summary>
    ''' Charges energy and gold first, then derives the work amount NS from the selected members'
    ''' total and bonuses. It applies NS to the slot according to the project kind. Finally it gives
    ''' every selected member experience and fatigue before showing both message lists.
    ''' </summary>
    Private Sub OnExecute() Handles MyBase.Executed
        Painter.CompanyState.SpendEnergy(Painter.Finance.GetSlotBonus(CountSelected()))
        Painter.CompanyState.RemoveGold(Painter.Finance.CalcTradeValue(Painter.CompanyState.CurrentIsland, _portCode, CountSelected(), _projectKind), True)
        Dim NS As Integer = TotalSelectedValue()
        Dim ML As Integer = Painter.Finance.RollOutput(_projectKind, _counters.Value7, 1)
        Dim TextList As New Collection
        ' Scans the twelve slots for the first selected member with the StrongArm perk, who needs
        ' a seeded roll from 1 to 100 of 15 or lower. The loop stops at that member whether the
        ' roll succeeds or not, so at most one bonus applies. For example, a total of 50 becomes
        ' 60, stored back into an Integer.
        For b As Integer = 0 To 11
            If _slotSelected(b) Then
                Dim MS As CharacterRecord = Painter.IslandCatalog.FindDialog(_slotIds(b))
                Dim SK As GameLabels.Perk = MS.Stat19
                If SK = GameLabels.Perk.StrongArm Then
                    If CommonUtils.NextSeededRandom(1, 100, Painter.CompanyState.GetSeedTotal() + Painter.CompanyState.Energy) > 15 Then
                        Exit For
                    End If
                    NS = NS * 1.2
                    Dim lbTextMercenary As New GraphicsHelpers.TextLine(MS.Label & "の" & Painter.Labels.PerkLabel(MS.Stat19) & "が発動", 0, 0, 300, 20)
                    TextList.Add(lbTextMercenary)
                    Exit For
                End If
            End If
        Next

        ' Each point of capacity 19 adds 6 % of NS, truncated: NS 60 with capacity 2 gives 60 +
        ' Fix(7.2) = 67.
        Dim Hedges As Integer = Painter.CompanyState.GetCapacity(19)
        If Hedges > 0 Then
            NS = NS + Fix(NS / 100 * (Hedges * 6))
        End If

        Painter.Config.PlaySound("建設")
        Select Case _projectKind
            Case GameLabels.ProjectKind.Build
                ' Only a build on an empty slot consumes resources and places the chosen building
                ' with its name before the work is applied; an ongoing build goes straight to
                ' TryCompleteLevelUp.
                If _counters.Value5 = 0 Then
                    Dim BD As CharacterRecord2 = Painter.IslandCatalog.FindStage(_structureId)
                    Painter.CompanyState.RemoveWorkshopLevel(_counters.Value7, BD.Rank)
                    Painter.WorldState.SetSlotBuilding(_counters.Value1, _structureId, _nameIndex)
                End If
                Dim Suc As Boolean = Painter.WorldState.TryCompleteLevelUp(_counters.Value1, NS, TextList)

            Case GameLabels.ProjectKind.Renovate
                ' Resources for a renovation are taken only when it starts, matching the check
                ' UpdateInfo makes while Value11 is 0.
                If _counters.Value11 = 0 Then
                    Dim BD As CharacterRecord2 = Painter.IslandCatalog.FindStage(_counters.Value5)
                    Painter.CompanyState.RemoveWorkshopLevel(_counters.Value7, BD.Rank)
                End If
                Dim Suc As Boolean = Painter.WorldState.TryCompleteLevelUp(_counters.Value1, NS, TextList)

            Case GameLabels.ProjectKind.Restore
                Painter.WorldState.ApplyRepair(_counters.Value1, NS, TextList)
        End Select

        Dim SkillTextList As New Collection
        ' Each selected member gains experience and fatigue computed from the project kind,
        ' building, grade and member count. Their messages go to SkillTextList, which is shown
        ' after the project messages.
        For i As Integer = 0 To 11
            If _slotSelected(i) Then
                Dim PC As PlayerSave = Painter.Finance.FindCharacter(_slotIds(i))
                Painter.Finance.GainExperience(PC.Health, Painter.Finance.CalcUpgradeCost(_projectKind, _counters.Value5, _counters.Value7, CountSelected()), True, SkillTextList)
                Painter.Finance.AddFatigue(PC.Health, Painter.Finance.RollOutput(_projectKind, _counters.Value7, CountSelected()), SkillTextList)
            End If
        Next
        PromptCollections(TextList, SkillTextList)
        Me.EndExecution()
    End Sub
    ''' <summary>
    ''' Once five members are selected, an attempt to add another sets ForceEnter for the base to
    ''' act on; UpdateInfo separately flags more than five as invalid.
    ''' </summary>
    Private Sub OnSelectionChanging(CharaIndex As Integer, Enable As Boolean, ByRef ForceEnter As Boolean, ByRef ForceExit As Boolean) Handles MyBase.SelectionChanging
        If CountSelected() > 4 Then
            If Enable Then
                ForceEnter = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Every selection change redraws the requirements so the costs follow the crew size.
    ''' </summary>
    Private Sub OnSelectionChanged(CharaIndex As Integer) Handles MyBase.SelectionChanged
        UpdateInfo()
    End Sub
    ''' <summary>
    ''' Picking a building from the slot's available recipes sets the target, rolls a fresh name,
    ''' redraws the requirements and name, and passes the id to DrawPortInfo. Cancelling the prompt
    ''' leaves everything as it was.
    ''' </summary>
    Private Sub lbStructure_MouseClick(sender As Object, e As MouseEventArgs) Handles lbStructure.MouseClick
        Dim StructureNum As Integer = 0
        Dim sText As String = "どの建物を建設しますか?"
        Dim SelectList As ArrayList = Painter.WorldState.GetAvailableRecipes(_counters.Value1)
        Dim ListTitle As String = "建設可能リスト"
        If PromptChoiceList(sText, SelectList, ListTitle, StructureNum, Nothing, "") Then
            _structureId = StructureNum
            _nameIndex = Painter.WorldState.PickRandomSlotId()
            Me.UpdateInfo()
            UpdateShipName(_nameIndex, _structureId)
            Me.DrawPortInfo(_structureId)
        End If
    End Sub
    ''' <summary>
    ''' Rolls another random name index for the chosen building; with no building picked,
    ''' UpdateShipName ignores it.
    ''' </summary>
    Private Sub lbNameChange_MouseClick(sender As Object, e As MouseEventArgs) Handles lbNameChange.MouseClick
        _nameIndex = Painter.WorldState.PickRandomSlotId()
        Me.UpdateShipName(_nameIndex, _structureId)
    End Sub
End Class
