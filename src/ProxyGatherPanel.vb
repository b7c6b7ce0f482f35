' Shows a grid of gather recipes on a ChoiceOverlay and lets the player hand one to a proxy for a
' target chosen beforehand. BeginProxyRequest stores the target and fills the grid, and
' OnRowSelected enables the confirm button. The base class's ChoiceSelected event runs
' RequestSelected, which queues the task under the checked row's ID and closes the overlay.
Partial Public Class ProxyGatherPanel
    Inherits ChoiceOverlay

    Private WithEvents cList As GraphicalGrid
    Private mTargetId As Integer
    Public Sub ShowProxyList()
        Dim slist As ArrayList = Painter.Expedition.BuildMaterialRecipes()
        ' With no recipes, the grid is neither reloaded nor shown.
        If slist.Count > 0 Then
            cList.LoadGrid(Painter.LocalText.GetGroupHeaders("代行リスト"), slist, True)
            cList.Visible = True
        End If
    End Sub

    '依頼
    Public Sub BeginProxyRequest(targetId As Integer)
        ShowBackdrop(True)
        mTargetId = targetId

        ShowProxyList()
    End Sub

    Public Sub New(display As PictureBox)
        MyBase.New(display, "代行屋", True, "依頼する", False)

        ' Drawn over DisplayBox.Image, with 21 rows of 21 pixels visible at once.
        cList = New GraphicalGrid(New Point(300, 55), DisplayBox.Image, False)
        With cList
            .IsLocked = False
            .LiveUpdate = False
            .RowHeight = 21
            .VisibleRows = 21

            .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
            .Visible = False
        End With
        DisplayBox.Controls.Add(cList)
        AddHandler cList.RowSelected, AddressOf OnRowSelected
    End Sub
    ''' <summary>
    ''' チェックした行の代金(チケット1枚)を持っているときだけ「依頼する」を押せるようにする
    ''' </summary>
    Private Sub OnRowSelected(ByVal SelectRow As Integer, ByVal DataCols As Integer)
        SetConfirmEnabled(cList.IsRowChecked(SelectRow) AndAlso Painter.CompanyState(Painter.IslandCatalog.FindBoss(cList.GetCellTextByHeader(SelectRow, "ID")).Duration) > 0)
    End Sub
    Private Sub RequestSelected() Handles MyBase.ChoiceSelected
        Dim id As Integer = cList.GetCellTextByHeader(cList.CheckedRowIndex, "ID")
        Painter.Finance.AddProxyTask(mTargetId, id)

        PromptYesNo(Painter.Finance.GetItemName(id) & "の採取を代行屋に依頼しました", False)
        HideOverlay()
    End Sub
End Class
