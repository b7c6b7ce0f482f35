''' <summary>
''' 行政府。Invest は島への投資(BountyBoard.ApplyInvestment、1回の Lv は設定の「一度に投資するLv」)、
''' Permit はチケットで交易品の種類ごとの Lv を上げてもらう許可(EconomyState.CompleteQuest)と、
''' 船団の規模(会社の Lv、EconomyState.ApplyLevelBonus)を上げてもらう許可。
''' 迷宮の探索許可は迷宮タイルの Permit で、体験版では実行できない(MapView)。
''' </summary>
Public Class GovernmentOffice
    Inherits ChoiceOverlay
    ''' <summary>
    ''' SetMode sets this mode, and both RefreshItems and the click handler branch on it. Any mode
    ''' other than Invest or Permit leaves every item hidden.
    ''' </summary>
    Private currentMode As GameLabels.ActionKind
    ''' <summary>
    ''' Item 0 is the investment in Invest mode. In Permit mode item i is goods category i + 1
    ''' (GameLabels.TagKind 1 to 14), and item 14 is the fleet's size (the company level).
    ''' </summary>
    Private menuItems(14) As HoverPictureBox

    Private Sub RefreshItems()
        ' Every item is first reset to hidden, white and hoverable. This stops red, disabled or
        ' visible states left from the previous mode or a previous refresh from carrying over.
        For index = 0 To Me.menuItems.Count - 1
            With menuItems(index)
                .HoverEnabled = True
                .TextColor = Color.White
                .Visible = False
            End With
        Next

        Select Case Me.currentMode
            Case GameLabels.ActionKind.Invest
                Dim island As Integer = Painter.CompanyState.CurrentIsland
                Dim counters As ProfileCounters = Painter.WorldState.GetCounters(island)
                Dim cost As Integer = Painter.WorldState.GetMonthlyInvestment(island)

                With menuItems(0)
                    .Text = "投資する　投資Lv" & counters.Value3 & "(+" & Painter.WorldState.GetInvestmentCount & ")　最大売却量" & Painter.WorldState.GetOffset(counters.Value3) & "kg　費用" & cost & "J"
                    ' An unaffordable item is also made unhoverable. The click handler treats
                    ' HoverEnabled = False as "do nothing", so turning the item red is what blocks
                    ' the purchase.
                    If cost > Painter.CompanyState.Gold Then
                        .TextColor = Color.Red
                        .HoverEnabled = False
                    End If
                    .Visible = True
                    .RenderOverlay()
                End With

            Case GameLabels.ActionKind.Permit
                For category As Integer = 1 To 14
                    Dim grade As Integer = 0
                    Dim count As Integer = 0
                    ' ComputeQuestCell fills grade and count ByRef from the category's quest
                    ' progress. The grade then picks which ticket stock,
                    ' Painter.CompanyState(grade), is compared with count.
                    Painter.CompanyState.ComputeQuestCell(Painter.CompanyState.GetQuestProgress(category), grade, count)

                    ' Category 1 goes to item 0 and category 14 to item 13, which leaves item 14
                    ' for the fleet size.
                    With menuItems(category - 1)
                        .Text = Painter.Labels.TagKindLabel(CType(category, GameLabels.TagKind)) & " Lv" & Painter.CompanyState.GetCapacity(category) & "　" & Painter.Labels.TicketGradeLabel(CType(grade, GameLabels.TicketGrade)) & count & "枚で許可"
                        If Painter.CompanyState(grade) < count Then
                            .TextColor = Color.Red
                            .HoverEnabled = False
                        End If
                        .Visible = True
                        .RenderOverlay()
                    End With
                Next

                Dim levelGrade As Integer = 0
                Dim levelCount As Integer = 0
                ' The fleet-size cost comes from ComputeLevelBonus rather than quest progress, and
                ' the same red and unhoverable rule then applies.
                Painter.CompanyState.ComputeLevelBonus(levelGrade, levelCount)
                With menuItems(14)
                    .Text = "船団規模 Lv" & Painter.CompanyState.Level & "　" & Painter.Labels.TicketGradeLabel(CType(levelGrade, GameLabels.TicketGrade)) & levelCount & "枚で許可"
                    If Painter.CompanyState(levelGrade) < levelCount Then
                        .TextColor = Color.Red
                        .HoverEnabled = False
                    End If
                    .Visible = True
                    .RenderOverlay()
                End With

        End Select
    End Sub
    ''' <summary>
    ''' The mode must be set before RefreshItems, because RefreshItems chooses which items to show
    ''' from currentMode.
    ''' </summary>
    Public Sub SetMode(ByVal mode As GameLabels.ActionKind)
        Me.ShowBackdrop(True)
        Me.currentMode = mode
        Me.RefreshItems()
    End Sub
    Public Sub New(ByVal box As PictureBox)
        MyBase.New(box, "行政府", False, "", False)

        For itemIndex = 0 To menuItems.Count - 1
            Me.menuItems(itemIndex) = New HoverPictureBox(Me.DisplayBox)
            With menuItems(itemIndex)
                ' Items are stacked 30 px apart from y 55, so item 14 sits at y 475. Each item is
                ' 22 px high, which leaves an 8 px gap.
                .Location = New Point(300, 55 + itemIndex * 30)
                .ImageSize = New Size(600, 22)
                .TextFont = Painter.MediumFont
                .TextColor = Color.White
                .BorderColor = Color.White
                .Text = ""
                .HoverColor = Color.Gold
                .TextAlignment = StringAlignment.Near
                .Visible = False

                ' The click handler reads this index back from Tag to find which item was clicked.
                .Tag = itemIndex

                AddHandler .MouseClick, AddressOf MenuItem_MouseClick
            End With
        Next
    End Sub

    Private Sub MenuItem_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Items that RefreshItems turned red and unhoverable ignore clicks here.
        If menuItems(index).HoverEnabled = False Then Exit Sub

        Select Case Me.currentMode
            Case GameLabels.ActionKind.Invest
                Dim island As Integer = Painter.CompanyState.CurrentIsland
                ' Cancelling the confirmation exits before anything changes and also skips the
                ' refresh at the end.
                If Me.PromptYesNo(Painter.WorldState.GetMonthlyInvestment(island) & "Jを投資しますか?", True) = False Then Exit Sub

                ' The text that ApplyInvestment returns is shown as the result message.
                Me.PromptYesNo(Painter.WorldState.ApplyInvestment(island), False)

            Case GameLabels.ActionKind.Permit
                ' Item 14, the fleet size, is handled before the category mapping. Exit Select
                ' jumps straight to the refresh below.
                If index = 14 Then
                    If Me.PromptYesNo("船団の規模を上げてもらいますか?", True) = False Then Exit Sub
                    Painter.CompanyState.ApplyLevelBonus()
                    Me.PromptYesNo("船団規模がLv" & Painter.CompanyState.Level & "になりました", False)
                    Exit Select
                End If
                Dim category As Integer = index + 1
                Dim label As String = Painter.Labels.TagKindLabel(CType(category, GameLabels.TagKind))
                Dim grade As Integer = 0
                Dim count As Integer = 0
                ' The grade and count are worked out again at click time from the current
                ' progress, so the prompt matches the state at the moment of the click.
                Painter.CompanyState.ComputeQuestCell(Painter.CompanyState.GetQuestProgress(category), grade, count)
                If Me.PromptYesNo(Painter.Labels.TicketGradeLabel(CType(grade, GameLabels.TicketGrade)) & count & "枚で" & label & "のLvを上げてもらいますか?", True) = False Then Exit Sub

                Painter.CompanyState.CompleteQuest(category)
                ' The capacity is read after CompleteQuest, so the message shows the new level.
                Me.PromptYesNo(label & "のLvが" & Painter.CompanyState.GetCapacity(category) & "になりました", False)
        End Select

        ' After a completed action the backdrop is redrawn and the items are rebuilt. This makes
        ' costs, levels and red states reflect the new gold and ticket counts.
        Me.ShowBackdrop(True)
        Me.RefreshItems()
    End Sub
End Class
