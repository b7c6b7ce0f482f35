' Port screen that lists requests in a grid and shows a minimap beside it. Moving over a row
' redraws the minimap with the current island plus a location taken from that request. Leaving the
' row redraws it with the current island only. ShowRequests is the entry point: it shows the
' backdrop and loads the grid.
Partial Public Class PortRequests : Inherits ChoiceOverlay
    '依頼
    Private WithEvents cList As GraphicalGrid

    Private Sub SetImage()

        Me.cList.Visible = False

        'スクロール処理
        Dim ar As ArrayList = Painter.WorldState.BuildRequestRows()
        ' The grid stays hidden when BuildRequestRows returns no rows.
        If 0 < ar.Count Then
            Me.cList.LoadGrid(Painter.LocalText.GetGroupHeaders("依頼リスト"), ar, True)
            Me.cList.Visible = True
        End If
    End Sub

    Public Sub ShowRequests()
        Call ShowBackdrop(True)
        Call SetImage()
    End Sub

    Public Sub New(ByVal area As PictureBox)
        Call MyBase.New(area, "埠頭", False, "", False)
        Me.cList = New GraphicalGrid(New Point(20, 55), Me.DisplayBox.Image, False)
        With Me.cList
            .IsLocked = False
            .LiveUpdate = False
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
            .Visible = False
        End With
        Me.DisplayBox.Controls.Add(Me.cList)
        AddHandler Me.cList.RowLeave, AddressOf OnRowLeave
    End Sub

    ''' <summary>
    ''' 行から離れた時、ミニマップを現在地だけに戻す
    ''' </summary>
    Private Sub OnRowLeave()
        Using g As Graphics = Graphics.FromImage(Me.DisplayBox.Image)
            ' The minimap's x position is the same as in OnMouseRowChanged, 60 past the header
            ' width, so both draws cover the same spot. Here 0 is passed for both the second
            ' location and the margin.
            Call Painter.DrawMiniMap(g, Painter.LocalText.SumWidth("依頼リスト") + 60, 55, Painter.CompanyState.CurrentIsland, 0, "埠頭", 0)
        End Using
        Call Me.DisplayBox.Refresh()
    End Sub

    ''' <summary>
    ''' スクロール  選択が変わった時
    ''' </summary>
    Private Sub OnMouseRowChanged(ByVal item As Integer, ByVal index As Integer) Handles cList.MouseRowChanged
        Dim id As Integer = CInt(Me.cList.GetCellTextByHeader(item, "ID"))
        Dim desireMaterial As Integer = 0
        Dim margin As Integer = 0
        ' When IsFix is 1, the location is the Value2 of the slot named by the record's StartDay.
        ' For other rows, WorldState supplies the offer's level and cost, and the cost is passed
        ' as the margin.
        If CInt(Me.cList.GetCellTextByHeader(item, "IsFix")) = 1 Then
            Dim fa As EventRecord = Painter.IslandCatalog.FindMount(id)
            Dim f2 As ExtendedCounters = Painter.WorldState.FindSlot(fa.StartDay)
            desireMaterial = f2.Value2
        Else
            desireMaterial = Painter.WorldState.GetOfferLevel(id)
            margin = Painter.WorldState.GetOfferCost(id)
        End If
        Using g As Graphics = Graphics.FromImage(Me.DisplayBox.Image)
            Call Painter.DrawMiniMap(g, Painter.LocalText.SumWidth("依頼リスト") + 60, 55, Painter.CompanyState.CurrentIsland, desireMaterial, "埠頭", margin)
        End Using
        Call Me.DisplayBox.Refresh()
    End Sub

End Class
