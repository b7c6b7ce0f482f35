''' <summary>
''' 鍛冶屋
''' </summary>
Partial Public Class SmithyScreen
    Inherits ChoiceOverlay

#Region "フィールドとプロパティ"

    ''' <summary>現在行われている契約状態</summary>
    Private currentAction As GameLabels.ActionKind
    ''' <summary>修理、生産メニューを行う手駒のID</summary>
    Private workerId As Integer
    ''' <summary>炉一覧系</summary>
    Private WithEvents cList As GraphicalGrid

#End Region


#Region "変数の初期化"
    ''' <summary>変数の初期化</summary>
    Private Sub InitializeList()
        '初期化
        cList.Visible = False
        ' The grid is reloaded on every open: Repair lists GetBuildMenu and Create lists
        ' GetUpgradeMenu for the same worker. An empty list leaves the grid hidden.
        Select Case currentAction
            Case GameLabels.ActionKind.Repair
                SetConfirmButtonText("修理する")

                Dim uList As ArrayList = Painter.Finance.GetBuildMenu(workerId)


                If uList.Count > 0 Then
                    cList.LoadGrid(Painter.LocalText.GetGroupHeaders("アイテム修理リスト"), uList, True)
                    cList.Visible = True
                End If


            Case GameLabels.ActionKind.Create
                SetConfirmButtonText("作成する")

                Dim uList As ArrayList = Painter.Finance.GetUpgradeMenu(workerId)


                If uList.Count > 0 Then
                    cList.LoadGrid(Painter.LocalText.GetGroupHeaders("アイテム作成リスト"), uList, True)
                    cList.Visible = True
                End If

        End Select


    End Sub
#End Region


#Region "初期化処理"

    ''' <summary>初期化</summary>
    Public Sub Open(ByVal action As GameLabels.ActionKind, ByVal workerId As Integer)
        ' Mode and worker are set before InitializeList because it reads both.
        ShowBackdrop(True)
        currentAction = action
        Me.workerId = workerId
        InitializeList()
    End Sub

    ''' <summary>初期化</summary>
    Public Sub New(ByVal pct As PictureBox)
        MyBase.New(pct, "鍛冶屋", True, "変更する", False)

        Dim pcWidth As Integer = 170
        Dim pcHeight As Integer = 400
        Dim marginTop As Integer = 55

        ' The grid sits at (20, 55) on the shared DisplayBox image and stays hidden until
        ' InitializeList finds rows.
        cList = New GraphicalGrid(New Point(20, marginTop), DisplayBox.Image, False)
        With cList
            .IsLocked = False
            .LiveUpdate = False
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
            .Visible = False
        End With
        DisplayBox.Controls.Add(cList)

    End Sub

#End Region


#Region "インターフェイスに内包したコントロールに対する処理"

    ''' <summary>選択処理</summary>
    Private Sub OnChoiceSelected() Handles MyBase.ChoiceSelected
        Dim message As String = ""
        ' Acts on the checked row's ID: Repair calls BuildFacility and Create calls
        ' UpgradeFacility. It relies on OnRowSelected having enabled confirm only when CanBuild or
        ' CanUpgrade allowed it.
        Painter.Config.PlaySound("作成")
        Select Case currentAction
            Case GameLabels.ActionKind.Repair
                Dim i As Integer = cList.GetCellTextByHeader(cList.CheckedRowIndex, "ID")
                Painter.Finance.BuildFacility(i)
                message = Painter.Finance.GetItemName(i) & "を修理してもらいました"
                message &= vbCrLf & "引き続き修理しますか?"
            Case GameLabels.ActionKind.Create
                Dim i As Integer = cList.GetCellTextByHeader(cList.CheckedRowIndex, "ID")
                Painter.Finance.UpgradeFacility(i)
                message = Painter.Finance.GetItemName(i) & "を作成してもらいました"
                message &= vbCrLf & "引き続き作成しますか?"
        End Select

        '同じ動作を引き続き続けるかどうかを問い合わせる

        If PromptYesNo(message, True) Then
            ' On yes, the list is rebuilt, since the last action may have changed what is
            ' affordable; on no, the overlay closes.
            ShowBackdrop(True)
            InitializeList()
        Else
            HideOverlay()
        End If

    End Sub

    ''' <summary>チェックした品物の資源とお金が足りるときだけ実行できる</summary>
    Private Sub OnRowSelected(ByVal SelectRow As Integer, ByVal DataCols As Integer) Handles cList.RowSelected
        ' Confirm stays off unless the selected row is checked and passes CanBuild in Repair or
        ' CanUpgrade otherwise; unchecking a row disables it again.
        Dim canExecute As Boolean = False
        If cList.IsRowChecked(SelectRow) Then
            Dim i As Integer = cList.GetCellTextByHeader(SelectRow, "ID")
            If currentAction = GameLabels.ActionKind.Repair Then
                canExecute = Painter.Finance.CanBuild(i)
            Else
                canExecute = Painter.Finance.CanUpgrade(i)
            End If
        End If
        SetConfirmEnabled(canExecute)
    End Sub
#End Region


End Class
