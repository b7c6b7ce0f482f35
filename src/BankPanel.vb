''' <summary>
''' Runs the bank overlay in Borrow, Repay or Exchange mode, with up to eight hover buttons and the
''' confirm button hidden, so every action happens on a button click. SetMode stores the mode and
''' calls RefreshItems, which fills button texts and marks unaffordable ones red and disabled.
''' MenuItem_MouseClick maps a button's Tag to a loan grade, an entry in the loans collection filled
''' during Repay refresh, or a facility index. After Repay or Exchange the player can continue,
''' which refreshes the buttons in place.
''' </summary>
Public Class BankPanel
    Inherits ChoiceOverlay
    Private currentMode As GameLabels.ActionKind
    ''' <summary>
    ''' Eight buttons, indexes 0-7, each tagged with its index.
    ''' </summary>
    Private menuItems(7) As HoverPictureBox
    ''' <summary>
    ''' One-based collection from GetLoanOptions; button i maps to item i + 1. It is only filled by
    ''' a Repay refresh, which the Repay click relies on.
    ''' </summary>
    Private loans As Collection

    Private Sub RefreshItems()
        Dim index, grade As Integer
        Dim loan As Row
        ' Hides all buttons and restores colour and hover before the mode decides which to show.
        For index = 0 To Me.menuItems.Count - 1
            With menuItems(index)
                .HoverEnabled = True
                .TextColor = Color.White
                .Visible = False
                .RenderOverlay()
            End With
        Next

        Select Case Me.currentMode
            Case GameLabels.ActionKind.Borrow
                ' Grades 1-5 use buttons 0-4. The loan is Level*2000*grade, repaid in grade+1
                ' payments with 10% interest per grade. For example, Level 3 and grade 2 borrow
                ' 12000 and show 12000*1.2/3 = 4800 per season over 3 payments.
                For grade = 1 To 5
                    With menuItems(grade - 1)
                        .Text = Painter.CompanyState.Level * 2000 * grade & "Jを借りる　季節ごとに" & (Painter.CompanyState.Level * 2000 * grade * (1 + (grade * 10 / 100)) / (grade + 1)) & "Jを" & grade + 1 & "回払い"
                    End With
                    menuItems(grade - 1).Visible = True
                    menuItems(grade - 1).RenderOverlay()
                Next
                For grade = 5 To Me.menuItems.Count - 1
                    Me.menuItems(grade).Visible = False
                Next

            Case GameLabels.ActionKind.Repay
                Me.loans = Painter.CompanyState.GetLoanOptions()

                ' Loan column 0 is the caption, column 2 is compared with Gold, and column 1 is
                ' the key later passed to RepayLoan.
                If Me.loans.Count > 0 Then
                    For i = 1 To Me.loans.Count
                        loan = CType(Me.loans.Item(i), Row)
                        Me.menuItems(i - 1).Text = loan.GetText(0)

                        If CInt(loan.GetText(2)) > Painter.CompanyState.Gold Then
                            Me.menuItems(i - 1).HoverEnabled = False
                            Me.menuItems(i - 1).TextColor = Color.Red
                        End If

                        Me.menuItems(i - 1).Visible = True
                        Me.menuItems(i - 1).RenderOverlay()
                    Next
                End If

            ' Buttons 0-3 trade 3 tickets of grade i for 1 of grade i+1 and need CompanyState(i)
            ' of at least 3. Buttons 4-7 trade 1 ticket of grade i-3 for 3 of grade i-4, so button
            ' 5 trades grade 2 for grade 1, and need at least 1.
            Case GameLabels.ActionKind.Exchange
                Dim manyCount As Integer = 3
                Dim oneCount As Integer = 1

                For i = 0 To Me.menuItems.Count - 1
                    Dim fee As Integer = Painter.CompanyState.GetFacilityCost(i)

                    If i < 4 Then
                        menuItems(i).Text = Painter.Labels.TicketGradeLabel(i) & manyCount & "枚を" & Painter.Labels.TicketGradeLabel(i + 1) & oneCount & "枚に交換する　手数料" & fee & "J"

                        If Painter.CompanyState(i) < 3 OrElse fee > Painter.CompanyState.Gold Then
                            Me.menuItems(i).TextColor = Color.Red
                            Me.menuItems(i).HoverEnabled = False
                        End If
                    Else
                        menuItems(i).Text = Painter.Labels.TicketGradeLabel(i - 3) & oneCount & "枚を" & Painter.Labels.TicketGradeLabel(i - 4) & manyCount & "枚に交換する　手数料" & fee & "J"

                        If Painter.CompanyState(i - 3) < 1 OrElse fee > Painter.CompanyState.Gold Then
                            Me.menuItems(i).TextColor = Color.Red
                            Me.menuItems(i).HoverEnabled = False
                        End If
                    End If
                    menuItems(i).RenderOverlay()
                    Me.menuItems(i).Visible = True
                Next

        End Select
    End Sub
    ''' <summary>
    ''' Must be called before any click, since the click handler and RefreshItems both branch on
    ''' currentMode.
    ''' </summary>
    Public Sub SetMode(ByVal mode As GameLabels.ActionKind)
        Me.ShowBackdrop(True)
        Me.currentMode = mode
        Me.RefreshItems()
    End Sub
    ''' <summary>
    ''' Builds the eight buttons 30 pixels apart at (300,55) and hides confirm, since actions run on
    ''' click.
    ''' </summary>
    Public Sub New(ByVal box As PictureBox)
        MyBase.New(box, "銀行", True, "変更する", False)

        Dim spacing, itemHeight, itemWidth, top As Integer
        itemWidth = 600
        top = 55
        itemHeight = 22
        spacing = 30

        Me.SetConfirmVisible(False)

        For itemIndex = 0 To menuItems.Count - 1
            Me.menuItems(itemIndex) = New HoverPictureBox(Me.DisplayBox)
            With menuItems(itemIndex)
                .Location = New Point(300, top + itemIndex * spacing)
                .ImageSize = New Size(itemWidth, itemHeight)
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
        Dim amount As Integer

        If menuItems(index).HoverEnabled Then
            Select Case Me.currentMode
                Case GameLabels.ActionKind.Borrow
                    ' Index + 1 is the grade, so this matches the amount shown by RefreshItems;
                    ' AddLoan receives the button index, which is grade minus one.
                    amount = Painter.CompanyState.Level * 2000 * (index + 1)
                    If Me.PromptYesNo(amount & "Jを借りますか?", True) = False Then Exit Sub

                    Painter.CompanyState.AddLoan(index)
                    Me.HideOverlay()

                Case GameLabels.ActionKind.Repay
                    Dim loan As Row = CType(loans.Item(index + 1), Row)
                    Dim repaid As Integer = Painter.CompanyState.RepayLoan(CInt(loan.GetText(1)))

                    ' Closes once no loans remain and HasPaidOffDebt is set; otherwise the player
                    ' may repay more, which refreshes the list and the loans collection.
                    If Painter.CompanyState.GetLoanCount() = 0 AndAlso Painter.CompanyState.HasPaidOffDebt Then
                        Me.PromptYesNo(repaid & "Jを返済しました", False)
                        Me.HideOverlay()
                    Else
                        If Me.PromptYesNo(repaid & "Jを返済しました" & vbNewLine & _
                                  "さらに返済しますか?", True) Then

                            Me.ShowBackdrop(True)
                            Me.RefreshItems()
                        Else
                            Me.HideOverlay()
                        End If
                    End If

                Case GameLabels.ActionKind.Exchange
                    ' UpgradeFacility runs before the prompt; yes redraws the buttons against the
                    ' new state, and no closes the overlay.
                    Painter.CompanyState.UpgradeFacility(index)

                    If Me.PromptYesNo("", True) Then
                        Me.ShowBackdrop(True)
                        Me.RefreshItems()
                    Else
                        Me.HideOverlay()
                    End If

            End Select
        End If
    End Sub
End Class
