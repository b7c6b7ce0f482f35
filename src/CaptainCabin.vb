' Two FleetPanel subclasses run a crew project at the current island's port. One handles the
' Negotiate kind and one the Manage kind. ChangeCabin or SwitchCabin stores the port code, loads
' that port's counters and redraws the crew summary, which each selection change redraws again. On
' Executed the panel charges energy and gold and sums the selected members' ability. A perk may
' raise that sum, the Negotiate panel adds a capacity bonus, and the world state receives the
' result. Every selected member then gains experience and fatigue before both message lists are
' shown.
Partial Public Class CaptainCabinFirst
    Inherits FleetPanel

    ''' <summary>
    ''' Counters for the current island and port, reloaded on every cabin change. Value1 goes to the
    ''' world state with the result, and Value5 and Value7 feed the crew cost and reward formulas.
    ''' </summary>
    Private _counters As ExtendedCounters

    ''' <summary>
    ''' _portCode must be set before GetSlotKey uses it. The counters must be loaded before
    ''' RefreshCabin.
    ''' </summary>
    Public Sub ChangeCabin(ByVal ID As Integer)
        _portCode = ID
        ResetView()
        ' The slot key combines the current island with the port code, so the same port code on
        ' another island reads different counters.
        _counters = Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(Painter.CompanyState.CurrentIsland, _portCode))
        RefreshCabin()
    End Sub

    Public Sub New(ByVal Disp As PictureBox)
        ' Fixes the panel to the Negotiate project kind, which every cost, roll and reward call
        ' below also passes.
        MyBase.New(Disp, GameLabels.ProjectKind.Negotiate, "船長室", False, True)
    End Sub
    ''' <summary>
    ''' 参加人数(1～5人)、必要行動力、合計能力、必要金額を表示し、足りなければ実行できなくする。
    ''' </summary>
    Private Sub RefreshCabin()
        DrawCrewInfo(_portCode, "合計交渉能力")
    End Sub
    Private Sub CaptainCabinFirst_Executed() Handles MyBase.Executed
        ' Energy and gold are both sized by the number of selected members. They are taken first,
        ' so the seed for the perk roll below already sees the reduced energy.
        Painter.CompanyState.SpendEnergy(Painter.Finance.GetSlotBonus(CountSelected()))
        Painter.CompanyState.RemoveGold(Painter.Finance.CalcTradeValue(Painter.CompanyState.CurrentIsland, _portCode, CountSelected(), GameLabels.ProjectKind.Negotiate), True)
        Dim messages, rewards As Microsoft.VisualBasic.Collection
        Dim bonus, cost As Integer
        ' The starting value is the sum the base class reports for the selected slots.
        Dim total As Integer = TotalSelectedValue()
        cost = Painter.Finance.RollOutput(GameLabels.ProjectKind.Negotiate, _counters.Value7, 1)
        messages = New Microsoft.VisualBasic.Collection
        Dim i As Integer
        Dim perk As GameLabels.Perk
        Dim member As CharacterRecord
        Dim line As GraphicsHelpers.TextLine
        ' Scans all twelve base-class slots; _slotSelected and _slotIds share the same index.
        For i = 0 To 11
            If _slotSelected(i) Then
                member = Painter.IslandCatalog.FindDialog(_slotIds(i))
                perk = CType(member.Stat19, GameLabels.Perk)
                ' Only the first selected Debater in slot order is checked. Both outcomes leave
                ' the loop.
                If perk = GameLabels.Perk.Debater Then
                    ' The roll is seeded from the company's seed total plus its current energy.
                    ' Any value above 15 skips the perk.
                    If CommonUtils.NextSeededRandom(1, 100, Painter.CompanyState.GetSeedTotal() + Painter.CompanyState.Energy) > 15 Then
                        Exit For
                    End If
                    ' For example, a total of 151 becomes CInt(181.2) = 181.
                    total = CInt(total * 1.2)
                    line = New GraphicsHelpers.TextLine(member.Label & "の" & Painter.Labels.PerkLabel(CType(member.Stat19, GameLabels.Perk)) & "が発動", 0, 0, 300, 20)
                    messages.Add(line)
                    Exit For
                End If
            End If
        Next
        ' Each point of capacity 20 adds 6 percent. With a total of 200 and capacity 2, Fix(200 /
        ' 100 * 12) = 24 gives 224. Zero or less leaves the total unchanged.
        bonus = Painter.CompanyState.GetCapacity(20)
        If bonus > 0 Then
            total = CInt(total + Fix(total / 100 * (bonus * 6)))
        End If
        ' Receives port counter Value1, the final total and the message list, which may gain lines
        ' of its own before being shown.
        Painter.WorldState.ApplyWorkerSatisfaction(_counters.Value1, total, messages)
        rewards = New Microsoft.VisualBasic.Collection
        Dim j As Integer
        ' A second pass over the same twelve slots. The amounts use CountSelected, so each
        ' member's experience and fatigue depend on crew size.
        For j = 0 To 11
            If _slotSelected(j) Then
                Dim crew As PlayerSave = Painter.Finance.FindCharacter(_slotIds(j))
                ' The value from CalcUpgradeCost is the experience granted. Its messages go into
                ' rewards, kept apart from the project messages.
                Painter.Finance.GainExperience(crew.Health, Painter.Finance.CalcUpgradeCost(GameLabels.ProjectKind.Negotiate, _counters.Value5, _counters.Value7, CountSelected()), True, rewards)
                Painter.Finance.AddFatigue(crew.Health, Painter.Finance.RollOutput(GameLabels.ProjectKind.Negotiate, _counters.Value7, CountSelected()), rewards)
            End If
        Next
        ' Both lists are shown before EndExecution closes the run.
        PromptCollections(messages, rewards)
        EndExecution()
    End Sub
    Private Sub CaptainCabinFirst_SelectionChanging(ByVal argIndex As Integer, ByVal argSelecting As Boolean, ByRef argCancel As Boolean, ByRef argHandled As Boolean) Handles MyBase.SelectionChanging
        ' The count is taken before the change, so with five already selected a sixth is refused.
        ' Deselecting is never blocked.
        If CountSelected() > 4 Then
            If argSelecting Then
                argCancel = True
            End If
        End If
    End Sub
    Private Sub CaptainCabinFirst_SelectionChanged(ByVal argIndex As Integer) Handles MyBase.SelectionChanged
        RefreshCabin()
    End Sub

End Class
Partial Public Class CaptainCabinSecond
    Inherits FleetPanel

    ''' <summary>
    ''' Per-port counters, reloaded on each cabin switch as in the Negotiate panel.
    ''' </summary>
    Private _counters As ExtendedCounters

    ''' <summary>
    ''' Manage counterpart of ChangeCabin, in the same order: port code, view reset, counters, then
    ''' redraw.
    ''' </summary>
    Public Sub SwitchCabin(ByVal ID As Integer)
        _portCode = ID
        ResetView()
        _counters = Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(Painter.CompanyState.CurrentIsland, _portCode))
        RefreshCabin()
    End Sub

    Public Sub New(ByVal Disp As PictureBox)
        MyBase.New(Disp, GameLabels.ProjectKind.Manage, "船長室", False, True)
    End Sub
    ''' <summary>
    ''' 参加人数(1～5人)、必要行動力、合計能力、必要金額を表示し、足りなければ実行できなくする。
    ''' </summary>
    Private Sub RefreshCabin()
        DrawCrewInfo(_portCode, "合計経営能力")
    End Sub
    Private Sub CaptainCabinSecond_Executed() Handles MyBase.Executed
        ' Charges energy and gold the same way as the Negotiate panel, passing the Manage kind to
        ' the gold calculation.
        Painter.CompanyState.SpendEnergy(Painter.Finance.GetSlotBonus(CountSelected()))
        Painter.CompanyState.RemoveGold(Painter.Finance.CalcTradeValue(Painter.CompanyState.CurrentIsland, _portCode, CountSelected(), GameLabels.ProjectKind.Manage), True)
        Dim messages, rewards As Microsoft.VisualBasic.Collection
        Dim cost As Integer
        Dim total As Integer = TotalSelectedValue()
        cost = Painter.Finance.RollOutput(GameLabels.ProjectKind.Manage, _counters.Value7, 1)
        messages = New Microsoft.VisualBasic.Collection
        Dim i As Integer
        Dim perk As GameLabels.Perk
        Dim member As CharacterRecord
        Dim line As GraphicsHelpers.TextLine
        For i = 0 To 11
            If _slotSelected(i) Then
                member = Painter.IslandCatalog.FindDialog(_slotIds(i))
                perk = CType(member.Stat19, GameLabels.Perk)
                ' Only the first selected CostCutter is rolled for. A roll of 15 or less raises the
                ' total by a fifth.
                If perk = GameLabels.Perk.CostCutter Then
                    If CommonUtils.NextSeededRandom(1, 100, Painter.CompanyState.GetSeedTotal() + Painter.CompanyState.Energy) > 15 Then
                        Exit For
                    End If
                    total = CInt(total * 1.2)
                    line = New GraphicsHelpers.TextLine(member.Label & "の" & Painter.Labels.PerkLabel(CType(member.Stat19, GameLabels.Perk)) & "が発動", 0, 0, 300, 20)
                    messages.Add(line)
                    Exit For
                End If
            End If
        Next
        ' Unlike the Negotiate panel, no capacity bonus is added before the total is passed on.
        Painter.WorldState.ReportExperienceGain(_counters.Value1, total, messages)
        rewards = New Microsoft.VisualBasic.Collection
        Dim j As Integer
        For j = 0 To 11
            If _slotSelected(j) Then
                Dim crew As PlayerSave = Painter.Finance.FindCharacter(_slotIds(j))
                Painter.Finance.GainExperience(crew.Health, Painter.Finance.CalcUpgradeCost(GameLabels.ProjectKind.Manage, _counters.Value5, _counters.Value7, CountSelected()), True, rewards)
                Painter.Finance.AddFatigue(crew.Health, Painter.Finance.RollOutput(GameLabels.ProjectKind.Manage, _counters.Value7, CountSelected()), rewards)
            End If
        Next
        PromptCollections(messages, rewards)
        EndExecution()
    End Sub
    Private Sub CaptainCabinSecond_SelectionChanging(ByVal argIndex As Integer, ByVal argSelecting As Boolean, ByRef argCancel As Boolean, ByRef argHandled As Boolean) Handles MyBase.SelectionChanging
        ' Caps the crew at five, as in the Negotiate panel.
        If CountSelected() > 4 Then
            If argSelecting Then
                argCancel = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Redraws the crew summary so the cost and total follow each selection change.
    ''' </summary>
    Private Sub CaptainCabinSecond_SelectionChanged(ByVal argIndex As Integer) Handles MyBase.SelectionChanged
        RefreshCabin()
    End Sub

End Class
