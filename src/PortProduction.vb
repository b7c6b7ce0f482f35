''' <summary>
''' Port screen that lists shipment rows for the current island in a grid, next to a detail panel
''' for one facility: its product, its transport target and up to three ingredient sources. Hovering
''' over a row shows that facility's details. Checking a row stores its ID in selectedItem, which
''' the product, transport and ingredient click handlers all require. Each click handler gets its
''' choices from WorldState, prompts the user, checks Gold against a cost, applies the change and
''' deducts any cost. It then rebuilds the screen through SetImage. ReloadPort is the entry point,
''' and it clears the selection.
''' </summary>
Public Class PortProduction : Inherits ChoiceOverlay
    '生産あるいは輸送
    Private WithEvents cList As GraphicalGrid
    Private WithEvents lbTrade As HoverPictureBox        '生産交易品
    Private WithEvents lbSend As HoverPictureBox         'アイテムを送る
    Private lbMaterial(2) As HoverPictureBox             '素材
    Private WithEvents fSelectTrade As SelectableScrollList

    ''' <summary>
    ''' Fills the detail panel from the slot with this id, or hides every detail label when id is 0
    ''' or less. The slot's Value8 is the product record id, and that product's ingredients decide
    ''' which material rows appear.
    ''' </summary>
    Private Sub SetFacilityInfo(ByVal id As Integer)
        If 0 < id Then
            Dim fa As ExtendedCounters = Painter.WorldState.FindSlot(id)
            With fa
                Dim tr As ProfileRecord = Painter.IslandCatalog.FindEnemy(.Value8)
                Me.lbTrade.Text = "生産交易品　" & tr.Label
                Me.lbTrade.Visible = True
                For i1 As Integer = 0 To 2
                    ' An ingredient id of 0 or less hides its row. For example, a product whose
                    ' third ingredient id is 0 shows only two material rows.
                    Dim id2 As Integer = Painter.WorldState.GetIngredientAt(tr.RecordId, i1)
                    If 0 < id2 Then
                        Me.lbMaterial(i1).Visible = True
                        Dim s As String = "原料" & CStr(i1 + 1) & " " & Painter.WorldState.GetItemName(id2)
                        ' fa(i1) is the slot that supplies this ingredient. A value of 0 or less
                        ' means none is assigned, and the market text is shown instead.
                        If 0 < fa(i1) Then
                            s &= Painter.WorldState.GetSlotDisplayName(fa(i1))
                        Else
                            s &= " 市場で調達"
                        End If
                        ' When the indexed flag is set the row turns aqua; when it is false the
                        ' row stays white.
                        If fa.GetIndexedFlag(i1) = False Then
                            Me.lbMaterial(i1).TextColor = Color.White
                        Else
                            Me.lbMaterial(i1).TextColor = Color.Aqua
                        End If
                        Me.lbMaterial(i1).Text = s
                    Else
                        Me.lbMaterial(i1).Visible = False
                    End If
                Next
                Me.lbSend.Visible = True
                ' Value15 is the transport target slot, shown by name when above 0. Flag3 colours
                ' this row the same way the indexed flags colour the ingredient rows.
                If 0 < .Value15 Then
                    Me.lbSend.Text = "輸送 " & Painter.WorldState.GetSlotDisplayName(.Value15)
                Else
                    Me.lbSend.Text = "輸送 なし"
                End If
                If .Flag3 = False Then
                    Me.lbSend.TextColor = Color.White
                Else
                    Me.lbSend.TextColor = Color.Aqua
                End If
            End With
        Else
            Me.lbTrade.Visible = False
            Me.lbSend.Visible = False
            For i1 As Integer = 0 To 2
                Me.lbMaterial(i1).Visible = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resets the panel and rebuilds the grid. control goes to GetShipmentRows together with the
    ''' current island, and the click handlers pass selectedItem here. The detail labels are hidden
    ''' first and come back only through SetFacilityInfo when selectedItem is above 0.
    ''' </summary>
    Private Sub SetImage(Optional ByVal control As Integer = 0)

        Call Me.lbTrade.RenderOverlay()
        Call Me.lbSend.RenderOverlay()
        For i1 As Integer = 0 To 2
            With Me.lbMaterial(i1)
                Call .RenderOverlay()
                .Visible = False
            End With
        Next
        Me.cList.Visible = False

        'スクロール処理
        Dim ar As ArrayList = Painter.WorldState.GetShipmentRows(Painter.CompanyState.CurrentIsland, control)
        ' When no rows come back, the grid stays hidden instead of loading empty.
        If 0 < ar.Count Then
            Me.cList.LoadGrid(Painter.LocalText.GetGroupHeaders("変更命令"), ar, True)
            Me.cList.Visible = True
        End If

        Call SetFacilityInfo(selectedItem)

    End Sub

    ''' <summary>
    ''' ID of the checked grid row, or 0 when no row is checked. Every click handler exits early on
    ''' 0.
    ''' </summary>
    Private selectedItem As Integer

    Public Sub ReloadPort()
        Call ShowBackdrop(True)
        ' Clearing the selection before SetImage keeps the detail panel hidden until a row is
        ' chosen.
        selectedItem = 0
        Call SetImage()                'スクロール処理
    End Sub

    Public Sub New(ByVal area As PictureBox)
        Call MyBase.New(area, "埠頭", False, "", False)
        Me.cList = New GraphicalGrid(New Point(20, 55), Me.DisplayBox.Image, False)
        Me.fSelectTrade = New SelectableScrollList(Me.DisplayBox, _backgroundKey, False, "", False)
        With Me.cList
            .IsLocked = False
            .LiveUpdate = False
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
            .Visible = False
        End With
        Me.DisplayBox.Controls.Add(Me.cList)

        ' labelHeight is used as an x coordinate: 60 plus the width SumWidth gives for the grid's
        ' headers. This places the detail panel to the right of the list.
        Dim labelHeight As Integer = 60 + Painter.LocalText.SumWidth("変更命令")
        Dim itemX As Integer = 400
        Dim itemY As Integer = 55
        ' w is the label height (22), h is the row pitch (30) and itemX is the label width. Rows
        ' start at y=55: product at 55, transport at 85, and ingredients at 115, 145 and 175.
        Dim w As Integer = 22
        Dim h As Integer = 30

        '生産交易品
        Me.lbTrade = New HoverPictureBox(Me.DisplayBox)
        With Me.lbTrade
            .Location = New Point(labelHeight, itemY + h * 0)
            .ImageSize = New Size(itemX, w)
            .TextFont = Painter.MediumFont
            .TextColor = Color.White
            .BorderColor = Color.White
            .Text = "生産交易品"
            .HoverColor = Color.Gold
            .TextAlignment = StringAlignment.Near
        End With

        '輸送
        Me.lbSend = New HoverPictureBox(Me.DisplayBox)
        With Me.lbSend
            .Location = New Point(labelHeight, itemY + h * 1)
            .ImageSize = New Size(itemX, w)
            .TextFont = Painter.MediumFont
            .TextColor = Color.White
            .BorderColor = Color.White
            .Text = "輸送"
            .HoverColor = Color.Gold
            .TextAlignment = StringAlignment.Near
        End With

        '原料x3
        For i1 As Integer = 0 To 2
            Me.lbMaterial(i1) = New HoverPictureBox(Me.DisplayBox)
            With Me.lbMaterial(i1)
                ' Ingredient rows are indented by 20 and start two row pitches down, below the
                ' product and transport rows.
                .Location = New Point(labelHeight + 20, itemY + h * (i1 + 2))
                .ImageSize = New Size(itemX, w)
                .TextFont = Painter.MediumFont
                .TextColor = Color.White
                .BorderColor = Color.White
                .Text = "原料" & CStr(i1 + 1)
                .HoverColor = Color.Gold
                .TextAlignment = StringAlignment.Near
                ' Tag holds the ingredient index 0..2, so the shared SelectMaterial handler can
                ' tell which ingredient was clicked.
                .Tag = i1
                AddHandler .MouseClick, AddressOf SelectMaterial
            End With
        Next

    End Sub

    ''' <summary>
    ''' 原料を選択する
    ''' </summary>
    Private Sub SelectMaterial(sender As Object, e As MouseEventArgs)
        If selectedItem = 0 Then Exit Sub
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)
        Dim trade As ExtendedCounters = Painter.WorldState.FindSlot(selectedItem)
        ' The list of source choices depends on the product, the ingredient index, its current
        ' source, the facility's Value2 and the current island.
        Dim ar As ArrayList = Painter.WorldState.GetIngredientSourceRows(trade.Value8, index, trade(index), trade.Value2, Painter.CompanyState.CurrentIsland, 0)
        If 0 < ar.Count Then
            Dim selected As Integer = 0
            If PromptSelection("輸送してもらう自社物件を選択してください", ar, "原料輸送", selected, Nothing, "") = True Then
                Dim money As Integer = 0
                ' The cost is 0 when the chosen id is 0, or when the chosen slot's Value2 equals
                ' the current island. Otherwise GetTransportCost is used between the two Value2
                ' values.
                If selected <> "0" Then
                    Dim fa As ExtendedCounters = Painter.WorldState.FindSlot(selected)
                    money = Painter.WorldState.GetTransportCost(trade.Value2, fa.Value2)
                    If fa.Value2 = Painter.CompanyState.CurrentIsland Then money = 0
                End If
                ' If Gold is 100 and the cost is 150, nothing is assigned and only the prompt
                ' appears.
                If Painter.CompanyState.Gold >= money Then
                    ' The slot is assigned before Gold is removed. SetImage then rebuilds the
                    ' screen so the new source is shown.
                    Call Painter.WorldState.AssignSlot(selectedItem, index, selected)
                    If money > 0 Then
                        Painter.CompanyState.RemoveGold(money, True)
                    End If
                    Call PromptYesNo("", False)
                    Call SetImage(selectedItem)
                Else
                    Call PromptYesNo("", False)
                End If
            Else
                Call PromptYesNo("", False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 生産品を選択する
    ''' </summary>
    Private Sub SelectTrade(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lbTrade.MouseClick
        If selectedItem = 0 Then Exit Sub
        Dim fa As ExtendedCounters = Painter.WorldState.FindSlot(selectedItem)
        ' The fee is worked out from the current island and the facility's Value2 and checked
        ' before candidates are listed. It is charged only after a product is chosen, so
        ' cancelling the prompt charges nothing.
        Dim money As Integer = Painter.WorldState.GetFeeEstimate(Painter.CompanyState.CurrentIsland, fa.Value2)
        If Painter.CompanyState.Gold >= money Then
            Dim ar As ArrayList = Painter.WorldState.GetCandidateRows(selectedItem, Painter.CompanyState.CurrentIsland)
            If 0 < ar.Count Then
                Dim selected As Integer = 0
                If PromptSelection("生産する交易品を選択してください", ar, "生産交易品", selected, Nothing, "") = True Then
                    Call Painter.WorldState.ChangeShipmentProduct(selectedItem, selected)
                    ' This fee is deducted even when it is 0, whereas the transport handlers skip
                    ' a zero cost.
                    Call Painter.CompanyState.RemoveGold(money, True)
                    Call PromptYesNo("", False)
                    Call SetImage(selectedItem)
                End If
            Else
                Call PromptYesNo("", False)
            End If
        Else
            Call PromptYesNo("", False)
        End If
    End Sub


    ''' <summary>
    ''' スクロール 項目をクリックしたとき
    ''' </summary>
    Private Sub OnMouseRowChanged(ByVal item As Integer, ByVal index As Integer) Handles cList.MouseRowChanged
        ' Hovering shows a row's facility details without changing selectedItem. A row whose ID is
        ' 0 or less leaves the panel unchanged.
        Dim id As Integer = CInt(Me.cList.GetCellTextByHeader(item, "ID"))
        If 0 < id Then
            Call SetFacilityInfo(id)
        End If
    End Sub

    ''' <summary>
    ''' スクロール 選択が変わった時
    ''' </summary>
    Private Sub OnRowSelected(ByVal item As Integer, ByVal index As Integer) Handles cList.RowSelected
        ' Checking a row only stores its ID, because hovering has already shown its details.
        ' Unchecking clears the selection and hides the panel.
        If Me.cList.IsRowChecked(item) = True Then
            selectedItem = CInt(Me.cList.GetCellTextByHeader(item, "ID"))
        Else
            selectedItem = 0
            Call SetFacilityInfo(selectedItem)
        End If
    End Sub

    ''' <summary>
    ''' アイテムを送る
    ''' </summary>
    Private Sub SendTrade(sender As Object, e As MouseEventArgs) Handles lbSend.MouseClick
        If selectedItem = 0 Then Exit Sub
        ' Follows the same flow as SelectMaterial but sets the facility's transport target, with
        ' the same cost rule. A cancelled prompt shows no message.
        Dim trade As ExtendedCounters = Painter.WorldState.FindSlot(selectedItem)
        Dim ar As ArrayList = Painter.WorldState.GetTransportRows(trade.Value8, selectedItem, trade.Value2, Painter.CompanyState.CurrentIsland)
        If 0 < ar.Count Then
            Dim selected As Integer = 0
            If PromptSelection("輸送する建物を選択してください", ar, "輸送交易品", selected, Nothing, "") = True Then
                Dim money As Integer = 0
                If selected <> "0" Then
                    Dim fa As ExtendedCounters = Painter.WorldState.FindSlot(selected)
                    money = Painter.WorldState.GetTransportCost(trade.Value2, fa.Value2)
                    If fa.Value2 = Painter.CompanyState.CurrentIsland Then money = 0
                End If
                If Painter.CompanyState.Gold >= money Then
                    Call Painter.WorldState.SetShipmentTarget(selectedItem, selected)
                    If money > 0 Then
                        Painter.CompanyState.RemoveGold(money, True)
                    End If
                    Call PromptYesNo("", False)
                    Call SetImage(selectedItem)
                Else
                    Call PromptYesNo("", False)
                End If
            End If
        Else
            Call PromptYesNo("", False)
        End If
    End Sub

End Class
