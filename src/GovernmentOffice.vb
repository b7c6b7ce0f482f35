''' <summary>
''' 行政府。Govern は島への投資(BountyBoard.ApplyInvestment、1回の Lv は設定の「一度に投資するLv」)、
''' Petition はチケットでの許可: 迷宮の探索許可(GameSave.TryClaimExplorer)と交易品の種類ごとの
''' Lv(EconomyState.CompleteQuest)。
''' </summary>
Public Class GovernmentOffice
    Inherits ChoiceOverlay
    Private currentMode As GameLabels.ActionKind
    ''' <summary>
    ''' 0 to 19 are the left column (the investment, or one locked maze each), 20 to 33 the right
    ''' column (goods categories 1 to 14).
    ''' </summary>
    Private menuItems(33) As HoverPictureBox
    Private explorerIds(19) As Integer
    Private Const CategoryFirst As Integer = 20

    Private Sub RefreshItems()
        For index = 0 To Me.menuItems.Count - 1
            With menuItems(index)
                .HoverEnabled = True
                .TextColor = Color.White
                .Visible = False
            End With
        Next

        Select Case Me.currentMode
            Case GameLabels.ActionKind.Invest
                Dim island As Integer = Painter.CompanyState.Rank
                Dim counters As ProfileCounters = Painter.WorldState.GetCounters(island)
                Dim cost As Integer = Painter.WorldState.GetMonthlyInvestment(island)

                With menuItems(0)
                    .Text = "投資する　投資Lv" & counters.Value3 & "(+" & Painter.WorldState.GetInvestmentCount & ")　最大売却量" & Painter.WorldState.GetOffset(counters.Value3) & "kg　費用" & cost & "J"
                    If cost > Painter.CompanyState.Gold Then
                        .TextColor = Color.Red
                        .HoverEnabled = False
                    End If
                    .Visible = True
                    .RenderOverlay()
                End With

            Case GameLabels.ActionKind.Permit
                '迷宮の探索許可 (ランク3以上の迷宮はチケットが要る)
                Dim row As Integer = 0
                For Each m As TenFieldRecord In Painter.IslandCatalog.CharacterList
                    If row >= CategoryFirst Then Exit For
                    If m.Value2 > 2 AndAlso Painter.Expedition.IsExplorerFound(m.Value1) = False Then
                        Dim grade As Integer = 0
                        Dim count As Integer = 0
                        Painter.Expedition.ResolveSkillSlot(m.Value1, grade, count)
                        Dim power As Integer = Painter.Expedition.GetExplorerPower(m.Value1)

                        explorerIds(row) = m.Value1
                        With menuItems(row)
                            .Text = Painter.WorldState.GetUnitName(Painter.WorldState.FindSlot(m.Value5).Value2) & " " & m.Label & "　" & Painter.Labels.TicketGradeLabel(CType(grade, GameLabels.TicketGrade)) & count & "枚で許可　必要な合計Lv" & power & "(" & Painter.Finance.SumLevels & ")"
                            If Painter.CompanyState(grade) < count OrElse Painter.Finance.SumLevels < power Then
                                .TextColor = Color.Red
                                .HoverEnabled = False
                            End If
                            .Visible = True
                            .RenderOverlay()
                        End With
                        row += 1
                    End If
                Next

                '交易品の種類ごとのLv
                For category As Integer = 1 To 14
                    Dim grade As Integer = 0
                    Dim count As Integer = 0
                    Painter.CompanyState.ComputeQuestCell(Painter.CompanyState.GetQuestProgress(category), grade, count)

                    With menuItems(CategoryFirst + category - 1)
                        .Text = Painter.Labels.TagKindLabel(CType(category, GameLabels.TagKind)) & " Lv" & Painter.CompanyState.GetCapacity(category) & "　" & Painter.Labels.TicketGradeLabel(CType(grade, GameLabels.TicketGrade)) & count & "枚で許可"
                        If Painter.CompanyState(grade) < count Then
                            .TextColor = Color.Red
                            .HoverEnabled = False
                        End If
                        .Visible = True
                        .RenderOverlay()
                    End With
                Next

        End Select
    End Sub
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
                If itemIndex < CategoryFirst Then
                    .Location = New Point(160, 55 + itemIndex * 26)
                    .ImageSize = New Size(580, 22)
                Else
                    .Location = New Point(760, 55 + (itemIndex - CategoryFirst) * 26)
                    .ImageSize = New Size(340, 22)
                End If
                .TextFont = Painter.MediumFont
                .TextColor = Color.White
                .BorderColor = Color.White
                .Text = ""
                .HoverColor = Color.Gold
                .TextAlignment = StringAlignment.Near
                .Visible = False

                .Tag = itemIndex

                AddHandler .MouseClick, AddressOf MenuItem_MouseClick
            End With
        Next
    End Sub

    Private Sub MenuItem_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)
        If menuItems(index).HoverEnabled = False Then Exit Sub

        Dim grade As Integer = 0
        Dim count As Integer = 0
        Select Case Me.currentMode
            Case GameLabels.ActionKind.Invest
                Dim island As Integer = Painter.CompanyState.Rank
                If Me.PromptYesNo(Painter.WorldState.GetMonthlyInvestment(island) & "Jを投資しますか?", True) = False Then Exit Sub

                Me.PromptYesNo(Painter.WorldState.ApplyInvestment(island), False)

            Case GameLabels.ActionKind.Permit
                If index < CategoryFirst Then
                    Dim id As Integer = explorerIds(index)
                    Dim name As String = Painter.IslandCatalog.FindCharacter(id).Label
                    Painter.Expedition.ResolveSkillSlot(id, grade, count)
                    If Me.PromptYesNo(Painter.Labels.TicketGradeLabel(CType(grade, GameLabels.TicketGrade)) & count & "枚で" & name & "の探索を許可してもらいますか?", True) = False Then Exit Sub

                    Painter.Expedition.TryClaimExplorer(id)
                    If Painter.Expedition.IsExplorerFound(id) Then
                        Me.PromptYesNo(name & "の探索が許可されました", False)
                    End If
                Else
                    Dim category As Integer = index - CategoryFirst + 1
                    Dim label As String = Painter.Labels.TagKindLabel(CType(category, GameLabels.TagKind))
                    Painter.CompanyState.ComputeQuestCell(Painter.CompanyState.GetQuestProgress(category), grade, count)
                    If Me.PromptYesNo(Painter.Labels.TicketGradeLabel(CType(grade, GameLabels.TicketGrade)) & count & "枚で" & label & "のLvを上げてもらいますか?", True) = False Then Exit Sub

                    Painter.CompanyState.CompleteQuest(category)
                    Me.PromptYesNo(label & "のLvが" & Painter.CompanyState.GetCapacity(category) & "になりました", False)
                End If
        End Select

        Me.ShowBackdrop(True)
        Me.RefreshItems()
    End Sub
End Class
