''' <summary>
''' Runs the antique shop overlay in one of four modes (Purchase, Exchange, BuyBack, Sell) chosen by
''' EnterMode, which stores the mode and shop key, fills the grid or the eight exchange buttons
''' through RefreshList, then builds the summary through ShowSummary. Grid events change the per-row
''' counts held in the grid's own cells and re-run ShowSummary, so the grid text is the only record
''' of what the player has picked. The ChoiceSelected handler later reads those same cells to commit
''' purchases, buy-backs or sales through the game state, then closes the overlay. Exchange buttons
''' act straight away on click, with the confirm button hidden. EnterMode must run first, since
''' every handler branches on currentMode.
''' </summary>
Public Class AntiqueShopPanel
    Inherits ChoiceOverlay
    ''' <summary>
    ''' Mode set by EnterMode; RefreshList, ShowSummary and every grid and confirm handler branch on
    ''' it.
    ''' </summary>
    Private currentMode As GameLabels.ActionKind
    ''' <summary>
    ''' Slot key from WorldState.GetSlotKey for the current island; only the Purchase listing reads
    ''' it.
    ''' </summary>
    Private shopId As Integer
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind RowLeave, MouseRowChanged and
    ''' RowSelected to this grid.
    ''' </summary>
    Private WithEvents cList As GraphicalGrid

    ''' <summary>
    ''' Eight exchange buttons; each Tag holds its array index, which the click handler also passes
    ''' as the workshop index.
    ''' </summary>
    Private exchangeItems As HoverPictureBox()

    ''' <summary>
    ''' Hides the grid and shows confirm, then shows only what the current mode needs. When a source
    ''' list is empty the grid stays hidden, and ShowSummary then exits early for that mode.
    ''' </summary>
    Private Sub RefreshList()
        Me.cList.Visible = False
        Me.SetConfirmVisible(True)

        ' Colour and hover are reset here because the Exchange branch only ever marks buttons red
        ' and disabled and never restores them.
        For itemIndex = 0 To Me.exchangeItems.Count - 1
            Me.exchangeItems(itemIndex).Visible = False
            Me.exchangeItems(itemIndex).TextColor = Color.White
            Me.exchangeItems(itemIndex).HoverEnabled = True
        Next
        Select Case Me.currentMode
            Case GameLabels.ActionKind.Purchase
                Me.SetConfirmButtonText("購入する")
                Dim stock As ArrayList = Painter.WorldState.GetItemRows(Me.shopId)

                ' With no stock the grid stays hidden and nothing is listed.
                If stock.Count > 0 Then
                    Me.cList.LoadGrid(Painter.LocalText.GetGroupHeaders("骨董品リスト"), stock, True)
                    Me.cList.Visible = True
                End If

            Case GameLabels.ActionKind.Exchange
                Me.SetConfirmButtonText("交換する")
                ' Confirm is hidden because each exchange button completes its action on click.
                Me.SetConfirmVisible(False)
                Dim fee As Integer = 0

                ' Buttons 0-3 need GetWorkshopLevel(i) of at least 100, and buttons 4-7 need
                ' GetWorkshopLevel(i - 3) of at least 20, so button 4 checks index 1 and button 7
                ' checks index 4. Either failed check or Gold below the fee turns the button red
                ' and disables it. For example, level 150 with 500 gold and a fee of 600 disables
                ' it.
                For i = 0 To exchangeItems.Count - 1
                    fee = Painter.CompanyState.GetWorkshopCost(i)
                    If i < 4 Then
                        If Painter.CompanyState.GetWorkshopLevel(i) < 100 OrElse Painter.CompanyState.Gold < fee Then
                            exchangeItems(i).TextColor = Color.Red
                            exchangeItems(i).HoverEnabled = False
                        End If
                    Else
                        If Painter.CompanyState.GetWorkshopLevel(i - 3) < 20 OrElse Painter.CompanyState.Gold < fee Then
                            exchangeItems(i).TextColor = Color.Red
                            exchangeItems(i).HoverEnabled = False
                        End If
                    End If
                    ' Redraws each button after its colour or hover state changes, before showing
                    ' it.
                    Me.exchangeItems(i).RenderOverlay()
                    Me.exchangeItems(i).Visible = True
                Next

            Case GameLabels.ActionKind.BuyBack
                Me.SetConfirmButtonText("売却する")

                Dim items As ArrayList = Painter.Finance.GetItemList()

                If items.Count > 0 Then
                    Me.cList.LoadGrid(Painter.LocalText.GetGroupHeaders("買取リスト"), items, True)

                    Me.cList.Visible = True
                End If

            Case GameLabels.ActionKind.Sell
                Me.SetConfirmButtonText("売却する")

                ' Sell lists ship stockpile rows rather than the finance item list used by
                ' BuyBack.
                Dim items As ArrayList = Painter.FleetState.BuildStockpileRows()

                If items.Count > 0 Then
                    Me.cList.LoadGrid(Painter.LocalText.GetGroupHeaders("船アイテム売却リスト"), items, True)

                    Me.cList.Visible = True
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Draws up to two detail lines in the 260x40 area at (20,175). An itemId of 0, as sent by
    ''' RowLeave, or a record with Stage 1 or lower leaves the collection empty, so RedrawItems just
    ''' clears that area.
    ''' </summary>
    Private Sub ShowItemDetail(ByVal itemId As Integer)
        Dim lines As Collection
        Dim baseX As Integer = 20
        Dim baseY As Integer = 175
        Dim area As New Rectangle(baseX, baseY, 260, 40)
        lines = New Collection

        If itemId > 0 Then
            Dim record As QuestRecord = Painter.IslandCatalog.FindBoss(itemId)

            If record.Stage > 1 Then
                Painter.AddTextItem(lines, Painter.Labels.EquipmentKindLabel(record.Stage) & " 威力 " & record.Reward, _
                     -10000, "", "", baseX, baseY, 300, 20, StringAlignment.Near)

                If Painter.Finance.IsResearched(itemId) Then
                    Painter.AddTextItem(lines, "作成 可", -10000, "", "", baseX, baseY + 20, 300, 20, StringAlignment.Near)
                Else
                    Painter.AddTextItem(lines, "作成 不可", -10000, "", "", baseX, baseY + 20, 300, 20, StringAlignment.Near)
                End If
            End If
        End If
        Me.RedrawItems(area, lines)
    End Sub
    ''' <summary>
    ''' Rebuilds the summary in the 260x100 area at (20,55) from the grid cells, and enables confirm
    ''' only for a positive result. In the grid modes a hidden grid makes it exit before
    ''' RedrawItems, so the confirm state is left as it was.
    ''' </summary>
    Public Sub ShowSummary()
        Dim lines As Collection
        Dim canConfirm As Boolean
        Dim baseX As Integer = 20
        Dim baseY As Integer = 55
        Dim area As New Rectangle(baseX, baseY, 260, 100)
        lines = New Collection
        canConfirm = False

        Select Case Me.currentMode
            Case GameLabels.ActionKind.Purchase
                If Me.cList.Visible = False Then Exit Sub

                Dim total As Integer = 0

                ' Sums the 値段 column of checked rows. For example, rows at 300 and 450 give 750;
                ' with 700 gold the value turns red and confirm stays off, and a total of 0 also
                ' leaves it off.
                For rowIndex = 0 To Me.cList.MaxRowIndex
                    If Me.cList.IsRowChecked(rowIndex) Then
                        total += CInt(Me.cList.GetCellTextByHeader(rowIndex, "値段"))
                    End If
                Next
                Dim totalLine As New GraphicsHelpers.TextLine("合計金額 valueJ", total, _
                                baseX, baseY, 260, 20)

                If total > Painter.CompanyState.Gold Then
                    totalLine.ValueColorHex = "ff0000"
                ElseIf total > 0 Then
                    canConfirm = True
                End If
                lines.Add(totalLine)

            Case GameLabels.ActionKind.Exchange
                Dim noteLine As New GraphicsHelpers.TextLine("資源は即時交換です", baseX, baseY, 260, 20)
                lines.Add(noteLine)

            Case GameLabels.ActionKind.BuyBack
                If Me.cList.Visible = False Then Exit Sub

                ' Totals per resource grade 0-4, indexed by the record's Duration (or TaxRate for
                ' medicine). Column 10 holds the count chosen for sale and column 11 the item
                ' condition.
                Dim gains(4) As Integer

                Dim i As Integer, kind As GameLabels.ItemCondition, itemId As Integer, count As Integer

                For i = 0 To Me.cList.MaxRowIndex
                    count = CInt(Me.cList.GetCellText(i, 10))

                    If count > 0 Then
                        kind = CType(CInt(Me.cList.GetCellText(i, 11)), GameLabels.ItemCondition)

                        itemId = CInt(Me.cList.GetCellTextByHeader(i, "ID"))

                        Select Case kind
                            Case GameLabels.ItemCondition.BrokenItem
                                Dim record As QuestRecord = Painter.IslandCatalog.FindBoss(itemId)
                                ' Broken items give half of TimeLimit by integer division:
                                ' TimeLimit 7 and count 3 give 3*3 = 9, against 21 for an intact
                                ' item.
                                gains(record.Duration) += (record.TimeLimit \ 2) * count

                            Case GameLabels.ItemCondition.Item
                                Dim record As QuestRecord = Painter.IslandCatalog.FindBoss(itemId)
                                gains(record.Duration) += record.TimeLimit * count

                            Case GameLabels.ItemCondition.Medicine
                                Dim record As ShopRecord = Painter.IslandCatalog.FindCutscene(itemId)
                                gains(record.TaxRate) += record.VendorLevel * count
                        End Select
                    End If
                Next

                ' Only grades with a positive gain get a line, stacked 20 pixels apart, so
                ' lineCount doubles as the row offset.
                Dim lineCount As Integer = 0
                For i = 0 To 4
                    If gains(i) > 0 Then
                        Dim gainLine As New GraphicsHelpers.TextLine(Painter.Labels.ResourceGradeLabel(i) & " value個", gains(i), baseX, _
                                            baseY + lineCount * 20, 260, 20)
                        lines.Add(gainLine)
                        lineCount += 1
                    End If
                Next
                If lineCount > 0 Then
                    canConfirm = True
                End If

            Case GameLabels.ActionKind.Sell
                If Me.cList.Visible = False Then Exit Sub

                ' Sums column 2 price times column 7 count for every row. For example, price 120
                ' and count 3 add 360.
                Dim total As Integer = 0, price As Integer, count As Integer

                For i = 0 To Me.cList.MaxRowIndex
                    count = CInt(Me.cList.GetCellText(i, 7))
                    price = CInt(Me.cList.GetCellText(i, 2))

                    total = total + price * count
                Next

                Painter.AddTextItem(lines, "売却合計 " & total & "J", -10000, "", "", baseX, baseY, 300, 20, StringAlignment.Near)

                If total > 0 Then canConfirm = True
        End Select
        Me.RedrawItems(area, lines)
        Me.SetConfirmEnabled(canConfirm)
    End Sub
    ''' <summary>
    ''' Entry point for the panel. The mode and shop key must be set before RefreshList, and the
    ''' grid must be filled before ShowSummary reads it.
    ''' </summary>
    Public Sub EnterMode(ByVal mode As GameLabels.ActionKind, ByVal shopIndex As Integer)
        Me.ShowBackdrop(True)
        Me.currentMode = mode

        Me.shopId = Painter.WorldState.GetSlotKey(Painter.CompanyState.CurrentIsland, shopIndex)
        Me.RefreshList()
        Me.ShowSummary()
    End Sub
    ''' <summary>
    ''' Builds the eight buttons 30 pixels apart at x=300 from y=55, and the grid at the same
    ''' origin; both stay hidden until RefreshList. The fee in each caption is read once here, while
    ''' RefreshList reads GetWorkshopCost again only for the enable check.
    ''' </summary>
    Public Sub New(ByVal box As PictureBox)
        MyBase.New(box, "骨董屋", True, "変更する", False)

        Dim fee As Integer
        Dim itemX As Integer = 300
        Dim top As Integer = 55
        Dim itemHeight As Integer = 22
        Dim itemWidth As Integer = 600

        Dim spacing As Integer = 30

        Me.exchangeItems = New HoverPictureBox(7) {}
        Dim captions(7) As String
        captions(0) = "D資源100個をC資源20個に交換する"
        captions(1) = "C資源100個をB資源20個に交換する"
        captions(2) = "B資源100個をA資源20個に交換する"
        captions(3) = "A資源100個をS資源20個に交換する"
        captions(4) = "C資源20個をD資源100個に交換する"
        captions(5) = "B資源20個をC資源100個に交換する"
        captions(6) = "A資源20個をB資源100個に交換する"
        captions(7) = "S資源20個をA資源100個に交換する"

        fee = 0


        For itemIndex = 0 To Me.exchangeItems.Count - 1
            ' Each button draws onto the overlay's DisplayBox.
            Me.exchangeItems(itemIndex) = New HoverPictureBox(Me.DisplayBox)
            fee = Painter.CompanyState.GetWorkshopCost(itemIndex)

            With Me.exchangeItems(itemIndex)
                .Location = New Point(itemX, top + itemIndex * spacing)
                .ImageSize = New Size(itemWidth, itemHeight)
                .TextFont = Painter.MediumFont
                .TextColor = Color.White
                .BorderColor = Color.White
                .Text = captions(itemIndex) & " 手数料" & fee & "J"
                .HoverColor = Color.Gold
                .TextAlignment = StringAlignment.Near
                .Visible = False

                ' The click handler reads this Tag back to find the button's index.
                .Tag = itemIndex

                AddHandler .MouseClick, AddressOf Me.ExchangeItem_MouseClick
            End With
        Next

        ' The grid draws on the DisplayBox image and shows 21 rows of 21 pixels, with its scroll
        ' back image loaded from ImageStore.
        Me.cList = New GraphicalGrid(New Point(itemX, top), Me.DisplayBox.Image, False)
        With Me.cList
            .IsLocked = True
            .LiveUpdate = False
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
            .Visible = False
        End With
        Me.DisplayBox.Controls.Add(Me.cList)
    End Sub

    ''' <summary>
    ''' Clicks on disabled buttons are ignored. UpgradeWorkshop runs before the prompt. Yes redraws
    ''' the list against the updated state; no closes the overlay.
    ''' </summary>
    Private Sub ExchangeItem_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)

        If exchangeItems(index).HoverEnabled Then
            Painter.CompanyState.UpgradeWorkshop(index)

            If Me.PromptYesNo("", True) Then
                Me.ShowBackdrop(True)
                Me.RefreshList()
            Else
                Me.HideOverlay()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears the detail area when the pointer leaves a row, in BuyBack only.
    ''' </summary>
    Private Sub cList_RowLeave() Handles cList.RowLeave
        If Me.currentMode = GameLabels.ActionKind.BuyBack Then
            Me.ShowItemDetail(0)
        End If
    End Sub

    ''' <summary>
    ''' Hovering a BuyBack row shows the detail for that row's ID.
    ''' </summary>
    Private Sub cList_MouseRowChanged(ByVal rowIndex As Integer, ByVal column As Integer) Handles cList.MouseRowChanged
        If Me.currentMode = GameLabels.ActionKind.BuyBack Then
            Dim itemId As Integer = CInt(cList.GetCellTextByHeader(rowIndex, "ID"))
            Me.ShowItemDetail(itemId)
        End If
    End Sub

    ''' <summary>
    ''' Purchase only refreshes the total, since row checking is left to the grid. The other modes
    ''' move units between an owned column and a selling column by a step chosen from the clicked
    ''' column.
    ''' </summary>
    Private Sub cList_RowSelected(ByVal rowIndex As Integer, ByVal column As Integer) Handles cList.RowSelected
        Select Case Me.currentMode
            Case GameLabels.ActionKind.Purchase
                Me.ShowSummary()

            Case GameLabels.ActionKind.BuyBack
                Dim owned, selling, value As Integer
                ' Columns 4-9 map to -10, -5, -1, +1, +5 and +10. Any other column gives 0 and
                ' changes nothing.
                Select Case column
                    Case 4
                        value = -10
                    Case 5
                        value = -5
                    Case 6
                        value = -1

                    Case 7
                        value = 1

                    Case 8
                        value = 5
                    Case 9
                        value = 10
                    Case Else
                        value = 0
                End Select
                owned = CInt(cList.GetCellText(rowIndex, 2))
                selling = CInt(cList.GetCellText(rowIndex, 10))
                ' The step is clamped to what is available. With 3 owned, a +5 click moves 3; with
                ' 0 selling, a -10 click moves 0.
                If value > 0 Then
                    If owned < value Then
                        value = owned
                    End If

                    cList.SetCellText(rowIndex, 2, CStr(owned - value))
                    cList.SetCellText(rowIndex, 10, CStr(selling + value))

                ElseIf value < 0 Then
                    value = value * -1
                    If selling < value Then
                        value = selling
                    End If

                    cList.SetCellText(rowIndex, 2, CStr(owned + value))
                    cList.SetCellText(rowIndex, 10, CStr(selling - value))
                End If

                ' The summary is only rebuilt when units actually moved.
                If value > 0 Then Me.ShowSummary()
            Case GameLabels.ActionKind.Sell
                Dim owned, selling, value As Integer
                ' Sell has only -1 and +1 steps, on columns 5 and 6, moving units between owned
                ' column 4 and selling column 7.
                Select Case column
                    Case 5
                        value = -1

                    Case 6
                        value = 1

                    Case Else
                        value = 0
                End Select
                owned = CInt(cList.GetCellText(rowIndex, 4))
                selling = CInt(cList.GetCellText(rowIndex, 7))
                If value > 0 Then
                    If owned < value Then
                        value = owned
                    End If

                    cList.SetCellText(rowIndex, 4, CStr(owned - value))
                    cList.SetCellText(rowIndex, 7, CStr(selling + value))

                ElseIf value < 0 Then
                    value = value * -1
                    If selling < value Then
                        value = selling
                    End If

                    cList.SetCellText(rowIndex, 4, CStr(owned + value))
                    cList.SetCellText(rowIndex, 7, CStr(selling - value))
                End If

                If value > 0 Then
                    Me.ShowSummary()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Commits the grid selections and then closes. Purchase sums what WorldState.UseItem returns
    ''' for checked rows, BuyBack passes each row's condition, ID and count to Finance.UseItem, and
    ''' Sell sums ConsumeStockpile results.
    ''' </summary>
    Private Sub Overlay_ChoiceSelected() Handles MyBase.ChoiceSelected
        Dim message As String = ""
        Select Case Me.currentMode
            Case GameLabels.ActionKind.Purchase
                Dim paid As Integer = 0
                Dim itemId As Integer

                For rowIndex = 0 To Me.cList.MaxRowIndex
                    If Me.cList.IsRowChecked(rowIndex) Then
                        itemId = CInt(cList.GetCellTextByHeader(rowIndex, "ID"))

                        paid = paid + Painter.WorldState.UseItem(itemId)
                    End If
                Next
                message = paid & "J支払いました"

            ' Nothing is committed here, and the message stays empty; confirm is hidden in this
            ' mode anyway.
            Case GameLabels.ActionKind.Exchange


            Case GameLabels.ActionKind.BuyBack
                Dim count As Integer
                Dim kind As GameLabels.ItemCondition
                Dim itemId As Integer

                For rowIndex = 0 To Me.cList.MaxRowIndex
                    count = CInt(cList.GetCellText(rowIndex, 10))
                    If count > 0 Then
                        kind = CType(CInt(cList.GetCellText(rowIndex, 11)), GameLabels.ItemCondition)
                        itemId = CInt(cList.GetCellTextByHeader(rowIndex, "ID"))

                        Painter.Finance.UseItem(kind, itemId, count)
                    End If
                Next
                message = "買い取って貰いました"

            Case GameLabels.ActionKind.Sell
                Dim earned As Integer = 0

                Dim count As Integer
                Dim itemId As Integer
                For rowIndex = 0 To Me.cList.MaxRowIndex
                    count = CInt(cList.GetCellText(rowIndex, 7))

                    If count > 0 Then
                        itemId = CInt(cList.GetCellTextByHeader(rowIndex, "ID"))
                        earned = earned + Painter.FleetState.ConsumeStockpile(itemId, count)
                    End If
                Next

                ' The money sound plays only when something was sold.
                If earned > 0 Then Painter.Config.PlaySound("お金")
                message = earned & "Jで売却しました"
        End Select
        Me.PromptYesNo(message, False)
        Me.HideOverlay()
    End Sub
End Class
