' Lets the player change what one slot produces, where each of its up to three ingredients comes
' from and where the output goes, then saves those choices. SetTrade loads the slot's counters
' into ftSlot. selectClear copies the stored product, ingredient sources and destination into the
' working fields and calls display, which rebuilds the labels and enables confirm only once a
' product is chosen. The product, ingredient and destination labels each open a selection list,
' and picking a new product resets the ingredients and destination to zero. display also repaints
' a side preview of sale counts and fourteen capacity levels, and confirming runs execute, which
' hands the working values to ReassignShipment and hides the overlay.
Partial Public Class CaptainRoomPanel
    Inherits ChoiceOverlay

    ''' <summary>
    ''' Counter record of the highlighted slot, assigned in SetTrade before anything else reads it:
    ''' Value8 holds the stored product, the indexer 0-2 the stored ingredient sources, Value15 the
    ''' stored destination, and Value1 and Value2 are passed to every candidate lookup.
    ''' </summary>
    Private ftSlot As ExtendedCounters
    ''' <summary>
    ''' Zero means no product chosen; display then hides the ingredient and destination labels and
    ''' disables confirm.
    ''' </summary>
    Private intTrade As Integer     '選択したアイテム（生産）

    ''' <summary>
    ''' Index matches the ingredient position passed to GetIngredientAt.
    ''' </summary>
    Private intPd(2) As Integer         '原料の入荷先（0-市場で調達）
    Private intSendTradeCategory As Integer     '選択した送る先（0-市場で売却）

    Private WithEvents lbTrade As HoverPictureBox
    ''' <summary>
    ''' Created in the constructor; each Tag holds its index so the one shared selectPd handler
    ''' knows which ingredient was clicked.
    ''' </summary>
    Private vcLbPd(2) As HoverPictureBox
    Private WithEvents lbSend As HoverPictureBox

    '表示
    Private Sub display()
        Dim gsMyTrade As ProfileRecord
        If intTrade > 0 Then
            gsMyTrade = Painter.IslandCatalog.FindEnemy(intTrade)
            lbTrade.Text = "生産交易品　" & gsMyTrade.Label
            With gsMyTrade
                lbSend.Visible = True
                If intSendTradeCategory > 0 Then
                    lbSend.Text = "輸送 " & Painter.WorldState.GetSlotDisplayName(intSendTradeCategory)
                Else
                    lbSend.Text = "市場で売却"
                End If

                Dim intPoznan As Integer
                For i As Integer = 0 To 2
                    ' A result of 0 means the product has no ingredient at that position, so that
                    ' label is hidden; a product with two ingredients shows only vcLbPd(0) and
                    ' vcLbPd(1).
                    intPoznan = Painter.WorldState.GetIngredientAt(.RecordId, i)
                    If intPoznan > 0 Then
                        vcLbPd(i).Visible = True
                        vcLbPd(i).Text = "原料" & i + 1 & " " & Painter.WorldState.GetItemName(intPoznan)
                        If intPd(i) > 0 Then
                            vcLbPd(i).Text = vcLbPd(i).Text & " " & Painter.WorldState.GetSlotDisplayName(intPd(i))
                        Else
                            vcLbPd(i).Text = vcLbPd(i).Text & " 市場で調達"
                        End If
                    Else
                        vcLbPd(i).Visible = False
                    End If
                Next

                ' Confirm opens as soon as a product exists, because zero ingredient sources and a
                ' zero destination are valid choices.
                Call SetConfirmEnabled(True)
            End With
        Else
            lbTrade.Text = "生産交易品　選択してください"
            For i As Integer = 0 To 2
                vcLbPd(i).Visible = False
            Next
            lbSend.Visible = False
            Call SetConfirmEnabled(False)
        End If

        ' Runs on both branches, so the preview always matches the current selection.
        Call createCountPreview()
    End Sub

    Private Sub createCountPreview()
        Dim np As New Drawing.Rectangle(700, 50, 300, 300)
        Using gr As Graphics = Graphics.FromImage(DisplayBox.Image)
            ' Copies the same rectangle of the background onto itself, which erases the previous
            ' preview before redrawing.
            gr.DrawImage(Painter.ImageStore.GetBitmap(_backgroundKey), np.Left, np.Top, np, GraphicsUnit.Pixel)

            Dim intSell As Integer
            Dim hajime As Integer
            Dim hajimeTrade As ProfileRecord
            Dim topicTrade As ProfileRecord
            Dim i As Integer

            If intTrade > 0 Then
                hajimeTrade = Painter.IslandCatalog.FindEnemy(intTrade)
                intSell = Painter.WorldState.GetStockCount(intTrade)
                ' A 56x56 frame with the 50x50 item icon inset by 3 px.
                gr.DrawImage(Painter.ImageStore.GetBitmap("枠特産品"), np.Left, np.Top, New Drawing.Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                gr.DrawImage(Painter.ImageStore.GetBitmap(Painter.WorldState.FormatTurnCode(intTrade)), np.Left + 3, np.Top + 3, New Drawing.Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                CommonUtils.DrawText(gr, "売却数 " & intSell & "C", Painter.MediumFont, New Drawing.Rectangle(np.Left + 60, np.Top, np.Width - 60, 20), Color.White, Drawing.StringAlignment.Near, Drawing.StringAlignment.Center, False)
                If intSell > 0 Then
                    CommonUtils.DrawText(gr, "売却効果 " & Painter.WorldState.GetLevelUpLabel(intTrade), Painter.MediumFont, New Drawing.Rectangle(np.Left + 60, np.Top + 20, np.Width - 60, 20), Color.White, Drawing.StringAlignment.Near, Drawing.StringAlignment.Center, False)
                End If

            End If

            ' A second row, 80 px lower, shows the slot's stored product only when a different
            ' product is now chosen, so both can be compared.
            If ftSlot.Value8 > 0 Then
                If intTrade > 0 Then
                    If ftSlot.Value8 <> intTrade Then
                        topicTrade = Painter.IslandCatalog.FindEnemy(ftSlot.Value8)
                        hajime = Painter.WorldState.GetStockCount(ftSlot.Value8)

                        gr.DrawImage(Painter.ImageStore.GetBitmap("枠特産品"), np.Left, np.Top + 80, New Drawing.Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        gr.DrawImage(Painter.ImageStore.GetBitmap(Painter.WorldState.FormatTurnCode(ftSlot.Value8)), np.Left + 3, np.Top + 3 + 80, New Drawing.Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        CommonUtils.DrawText(gr, "売却数 " & hajime & "C", Painter.MediumFont, New Drawing.Rectangle(np.Left + 60, np.Top + 80, np.Width - 60, 20), Color.White, Drawing.StringAlignment.Near, Drawing.StringAlignment.Center, False)
                        If hajime > 0 Then
                            CommonUtils.DrawText(gr, "売却効果 " & Painter.WorldState.GetLevelUpLabel(ftSlot.Value8), Painter.MediumFont, New Drawing.Rectangle(np.Left + 60, np.Top + 20 + 80, np.Width - 60, 20), Color.White, Drawing.StringAlignment.Near, Drawing.StringAlignment.Center, False)
                        End If

                    End If
                End If
            End If

            ' Fourteen entries in two columns of seven: i = 9 gives x = (8 \ 7) * 140 = 140 and y
            ' = (8 Mod 7) * 20 + 140 = 160.
            For i = 1 To 14
                Dim x, y As Integer
                x = ((i - 1) \ 7) * 140
                y = ((i - 1) Mod 7) * 20 + 140
                CommonUtils.DrawText(gr, Painter.Labels.TagKindLabel(CType(i, GameLabels.TagKind)) & " Lv" & Painter.CompanyState.GetCapacity(i), Painter.MediumFont, New Drawing.RectangleF(CSng(np.Left + x), CSng(np.Top + y), 140, 20), Color.White, Drawing.StringAlignment.Near, Drawing.StringAlignment.Center, False)
            Next

        End Using
        ' Drawing into the Image does not repaint the box by itself.
        DisplayBox.Refresh()
    End Sub

    ''' <summary>
    ''' Clears the hover overlays and working fields, then reloads them from ftSlot so the dialog
    ''' opens on the stored settings; a stored Value8 of 0 leaves the product unselected.
    ''' </summary>
    Private Sub selectClear()
        lbTrade.RenderOverlay()
        lbSend.RenderOverlay()
        intTrade = 0
        intSendTradeCategory = 0
        For i As Integer = 0 To 2
            intPd(i) = 0
            With vcLbPd(i)
                .RenderOverlay()
                .Visible = False
            End With
        Next

        With ftSlot
            If .Value8 > 0 Then
                intTrade = .Value8
            End If
            '原料
            For i As Integer = 0 To 2
                intPd(i) = ftSlot(i)
            Next
            intSendTradeCategory = .Value15
        End With

        Call display()
    End Sub

    ''' <summary>
    ''' Entry point: highlights row intIndex of the current island and looks up that slot's
    ''' counters. ftSlot must be assigned before selectClear, which reads it.
    ''' </summary>
    Public Sub SetTrade(ByVal intIndex As Integer)
        ShowBackdrop(True)
        _highlightIndex = intIndex
        DrawHighlightRow()
        ftSlot = Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(Painter.CompanyState.CurrentIsland, _highlightIndex))
        selectClear()
    End Sub

    'コンストラクタ
    Public Sub New(ByVal pcbImage As PictureBox)
        MyBase.New(pcbImage, "船長室", True, "変更する", False)

        Dim intBaseLeft As Integer = 170
        Dim intWidth As Integer = 400
        Dim intHeight As Integer = 55
        Dim intStrHeight As Integer = 22
        ' Rows are 30 px apart from y = 55: product 55, destination 85, ingredients 115, 145 and
        ' 175, indented 20 px.
        Dim sth As Integer = 30

        '生産交易品
        lbTrade = New HoverPictureBox(DisplayBox)
        With lbTrade
            .Location = New Point(intBaseLeft, intHeight + (sth * 0))
            .ImageSize = New Size(intWidth, intStrHeight)
            .TextFont = Painter.MediumFont
            .TextColor = Color.White
            .BorderColor = Color.White
            .Text = "生産交易品"
            .HoverColor = Color.Gold
            .TextAlignment = StringAlignment.Near
        End With

        '輸送
        lbSend = New HoverPictureBox(DisplayBox)
        With lbSend
            .Location = New Point(intBaseLeft, intHeight + (sth * 1))
            .ImageSize = New Size(intWidth, intStrHeight)
            .TextFont = Painter.MediumFont
            .TextColor = Color.White
            .BorderColor = Color.White
            .Text = "輸送"
            .HoverColor = Color.Gold
            .TextAlignment = StringAlignment.Near
        End With

        For i As Integer = 0 To 2
            vcLbPd(i) = New HoverPictureBox(DisplayBox)
            With vcLbPd(i)
                .Location = New Point(intBaseLeft + 20, intHeight + (sth * (i + 2)))
                .ImageSize = New Size(intWidth, intStrHeight)
                .TextFont = Painter.MediumFont
                .TextColor = Color.White
                .BorderColor = Color.White
                .Text = "原料" & i + 1
                .HoverColor = Color.Gold
                .TextAlignment = StringAlignment.Near
                .Tag = i
                ' Array elements cannot be declared WithEvents, so their handler is attached here.
                AddHandler .MouseClick, AddressOf selectPd
            End With
        Next
    End Sub

    'イベント
    Private Sub selectPd(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim i As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Candidates for ingredient i of the chosen product, given its current source and the
        ' slot's values.
        Dim col As ArrayList = Painter.WorldState.GetIngredientSourceRows(intTrade, i, intPd(i), ftSlot.Value2, 0, ftSlot.Value1)
        If col.Count > 0 Then
            Dim def As Integer = 0
            ' def is used only when the prompt returns True; cancelling leaves the source
            ' unchanged.
            If PromptSelection("輸送してもらう自社物件を選択してください", col, "原料輸送", def, Nothing, "") = True Then
                intPd(i) = def
                Call display()
            End If
        Else
            ' With no candidates, a prompt is shown instead of the list.
            Call PromptYesNo("", False)
        End If
    End Sub

    ''' <summary>
    ''' A new product makes the old ingredient sources and destination meaningless, so they are
    ''' reset to 0 after a successful pick.
    ''' </summary>
    Private Sub change(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lbTrade.MouseClick
        '生産交易品を取得
        Dim col As ArrayList = Painter.WorldState.GetCandidateRows(ftSlot.Value1, Painter.CompanyState.CurrentIsland)
        If col.Count > 0 Then
            Dim def As Integer = 0
            Dim np As New ProductionContext
            np.Market = Painter.WorldState
            ' ProductionContext forwards each highlighted entry and its list callback to
            ' BuildItemDetails.
            Dim nl As New GraphicsHelpers.ValueCallback(AddressOf np.OnSelected)
            If PromptSelection("生産する交易品を選択してください", col, "生産交易品", def, nl, CStr(ftSlot.Value1)) = True Then

                intTrade = def

                '原料をクリア
                For i As Integer = 0 To 2
                    intPd(i) = 0
                Next
                '輸送もクリア
                intSendTradeCategory = 0

                Call display()
            End If
        Else
            Call PromptYesNo("", False)
        End If
    End Sub

    Private Sub execute() Handles MyBase.ChoiceSelected
        ' Passes the intPd array itself together with the chosen product and destination.
        Painter.WorldState.ReassignShipment(ftSlot.Value1, intTrade, intPd, intSendTradeCategory)
        HideOverlay()
    End Sub

    Partial Friend Class ProductionContext
        Public Market As BountyBoard
        Public Sub OnSelected(ByVal str As String, ByVal nf As System.Delegate)
            Market.BuildItemDetails(str, CType(nf, GraphicsHelpers.ListCallback))
        End Sub
    End Class

    ''' <summary>
    ''' Only reachable while a product is chosen, because display hides lbSend when intTrade is 0.
    ''' </summary>
    Private Sub sendExecute(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lbSend.MouseClick
        Dim col As ArrayList
        col = Painter.WorldState.GetTransportRows(intTrade, ftSlot.Value1, ftSlot.Value2, 0)
        If col.Count > 0 Then
            Dim def As Integer = 0
            Dim np As New TransportContext
            np.Market = Painter.WorldState
            Dim nl As New GraphicsHelpers.ValueCallback(AddressOf np.OnSelected)
            If PromptSelection("輸送する建物を選択してください", col, "輸送交易品", def, nl, CStr(intTrade)) = True Then
                intSendTradeCategory = def
                Call display()
            End If
        Else
            Call PromptYesNo("", False)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as ProductionContext, but forwards to BuildProductInfo.
    ''' </summary>
    Friend Class TransportContext
        Public Market As BountyBoard
        Public Sub OnSelected(ByVal str As String, ByVal nf As System.Delegate)
            Market.BuildProductInfo(str, CType(nf, GraphicsHelpers.ListCallback))
        End Sub
    End Class

End Class
