''' <summary>コレクション表示拡張クラス</summary>
Partial Public Class ShopPanel
    Inherits ChoiceOverlay

    ''' <summary>ピクチャID別の特産品</summary>
    Private entries As Collection
    ''' <summary>位置座標</summary>
    Private positions As Point()
    ''' <summary>ホバー処理中のインデックス</summary>
    Private hoverIndex As Integer
    ''' <summary>売却一括ボタン</summary>
    Private WithEvents lbAllSell As Label
    Private Const CellWidth As Integer = 100
    Private Const CellHeight As Integer = 100
    ''' <summary>
    ''' The grid starts at x 240, to the right of the summary column, which is 200 px wide from x
    ''' 20.
    ''' </summary>
    Private Const GridLeft As Integer = 120 + 120

    ''' <summary>
    ''' This top is shared by the summary box and the first grid row. DrawWeightSummary uses the
    ''' literal box 20, 55, 200, 60 for the same area.
    ''' </summary>
    Private Const SummaryTop As Integer = 55
    Private Const GridMarginX As Integer = 10
    Private Const GridMarginY As Integer = 10
    Private Const GridColumns As Integer = 8
    Private Const SummaryLeft As Integer = 20
    ''' <summary>
    ''' DrawDetail uses the literal 300 for this same top.
    ''' </summary>
    Private Const DetailTop As Integer = 300
    Private Const RowHeight As Integer = 20
    Private Const ButtonTop As Integer = 55
    Private Const SummaryWidth As Integer = 200
    Private Const SummaryHeight As Integer = 60

    ''' <summary>コンストラクタ</summary>
    ''' <param name="owner">追加するピクチャボックス</param>
    Public Sub New(ByVal owner As PictureBox)
        MyBase.New(owner, "商店街", True, "破棄する", False)
        Me.entries = New Collection
        ' A value of -1 means no tile is hovered; every path that looks up hoverIndex first checks
        ' that it is at least 0.
        Me.hoverIndex = -1
        ' Five rows of eight 100 px cells from (240, 55), 10 px apart, so the last row ends at y 595.
        ReDim Me.positions(GridColumns * 5 - 1)
        For i As Integer = 0 To Me.positions.Count - 1
            ' Index i maps to column i Mod 8 and row i \ 8. For example, i = 9 gives column 1, row
            ' 1, at (240 + 110, 55 + 110) = (350, 165).
            Me.positions(i) = New Point(GridLeft + (i Mod GridColumns) * (CellWidth + GridMarginX), SummaryTop + (i \ GridColumns) * (CellHeight + GridMarginY))
        Next
        ' 一括ボタンは合計欄の下
        Me.lbAllSell = New Label
        With Me.lbAllSell
            ' y = 55 + 60 + 10 = 125, so the button sits 10 px under the summary box, which ends
            ' at 115.
            .Location = New Point(SummaryLeft, ButtonTop + SummaryHeight + 10)
            .Size = New Size(SummaryWidth, 25)
            .TextAlign = ContentAlignment.MiddleCenter
            .ForeColor = Color.White
            .BackColor = Color.Transparent
            .Font = Painter.BoldTitleFont
            .Text = "一括"
            ' The button stays hidden until Reload loads entries and shows it.
            .Visible = False
        End With
        Me.DisplayBox.Controls.Add(Me.lbAllSell)
    End Sub

    ''' <summary>商店街マウスホイール照合</summary>
    ''' <param name="e">伝達マウスイベント引数</param>
    Public Sub AdjustCountByWheel(e As MouseEventArgs)
        ' This acts only on the hovered tile. Entries are looked up by "ID" plus the grid index,
        ' so each entry's key must match the Index it was drawn at.
        If Me.hoverIndex >= 0 Then
            Dim view As StockEntry = Me.entries("ID" & Me.hoverIndex)
            Dim changed As Boolean = False
            Dim g As Graphics
            With view
                ' A positive Delta (wheel forward) lowers the disposal count, and any other delta
                ' raises it. The count is kept between 0 and HeldCount, and at either limit
                ' nothing is redrawn.
                If e.Delta > 0 Then
                    ' 減らす
                    If .SellCount > 0 Then
                        .SellCount -= 1
                        changed = True
                    End If
                Else
                    ' 増やす
                    If .SellCount < .HeldCount Then
                        .SellCount += 1
                        changed = True
                    End If
                End If
            End With
            If changed Then
                ' Redraws only the changed tile (still hovered), the totals and the detail panel
                ' on the shared canvas, then refreshes once.
                g = Graphics.FromImage(Me.DisplayBox.Image)
                Try
                    Me.DrawEntry(g, Me.hoverIndex, True)
                    Me.DrawWeightSummary(g)
                    Me.DrawDetail(g, Me.hoverIndex)
                Finally
                    If g IsNot Nothing Then
                        g.Dispose()
                    End If
                End Try
                Me.DisplayBox.Refresh()
            End If
        End If
    End Sub
    ''' <summary>所持品総重量表示</summary>
    ''' <param name="g">参照グラフィックデータ</param>
    Private Sub DrawWeightSummary(ByRef g As Graphics)
        ' With no entries, the box and the confirm state are left untouched.
        If Me.entries.Count = 0 Then
            Exit Sub
        End If
        ' 総重量を取得
        Dim sumKg% = 0, sumPrice% = 0
        Dim counters As ProfileCounters = Painter.WorldState.GetCounters(Painter.CompanyState.CurrentIsland)
        For Each tem As StockEntry In Me.entries
            With tem
                ' Only marked entries count. For example, 3 marked items with unit weight 2 add 6
                ' kg and 3 × SellPrice to the totals.
                If .SellCount > 0 Then ' 処分する場合
                    Dim que As ProfileRecord = Painter.IslandCatalog.FindEnemy(.ItemCode)
                    ' 総重量に追加
                    sumKg += que.Wisdom * .SellCount
                    ' 総額
                    sumPrice += .SellPrice * .SellCount
                End If
            End With
        Next

        ' 質量あり
        Dim flg As Boolean = False
        ' Confirm is enabled only when the marked weight is positive, so marking only 0 kg items
        ' leaves it disabled.
        If sumKg > 0 AndAlso sumKg * 10 <> 0 Then
            flg = True
        End If

        ' 表示
        g.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 20, 55, New Rectangle(20, 55, 200, 60), GraphicsUnit.Pixel)
        ' 枠表示
        CommonUtils.OverlayColorOnGraphics(g, New Point(20, 55), New Size(200, 60), Color.Black, 50)

        ' メッセージ一覧
        Dim mss As New Collection
        ' 破棄予定重量
        Painter.AddTextItem(mss, "破棄重量　" & sumKg & "kg", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
        ' 変換
        Dim mes As New GraphicsHelpers.TextLine
        With mes
            .Template = "破棄費用　valueJ"
            ' 重量に応じた費用
            .NumericValue = sumKg * 10
            ' The cost is 10 J per kg. For example, 6 kg costs 60 J, and the value turns red if it
            ' exceeds the gold held.
            If .NumericValue > Painter.CompanyState.Gold Then ' 所持金を超えている
                .ValueColorHex = "ff0000"
            End If
        End With
        mss.Add(mes)
        For i As Integer = 1 To mss.Count
            Dim m As GraphicsHelpers.TextLine = mss(i)
            With m
                GraphicsHelpers.DrawRichText(g, .GetDisplayText(), Painter.MediumFont, .GetBoundsOffset(21, 56 + i * 20, 200 - 2, 20), Color.White, StringAlignment.Far, True)
            End With
        Next
        ' 枠表示
        CommonUtils.DrawBorder(g, New Rectangle(New Point(20, 55), New Size(200, 60)), 1, Color.Gold)
        ' The confirm state is refreshed on every summary redraw, so it always follows the current
        ' marked weight.
        Me.SetConfirmEnabled(flg)
    End Sub

    ''' <summary>特産品基礎情報表示</summary>
    ''' <param name="e">参照グラフィックデータ</param>
    ''' <param name="key">ピクチャID参照番号</param>
    ''' <param name="hov">ホバー中か否か</param>
    Private Sub DrawEntry(ByRef e As Graphics, key%, Optional ByVal hov As Boolean = False)
        Try
            ' Any exception in this method, such as a key missing from entries, is caught and
            ' ignored, leaving the tile partly drawn.
            Dim view As StockEntry = Me.entries("ID" & key)
            Dim que As ProfileRecord = Painter.IslandCatalog.FindEnemy(view.ItemCode)
            With Me.positions(key)
                ' The tile is restored from the same region of the background before drawing, so
                ' repeated redraws never stack text. The black overlay at 50 then darkens it.
                e.DrawImage(Painter.ImageStore.GetBitmap("商店街"), .X, .Y, New Rectangle(.X, .Y, 100, 100), GraphicsUnit.Pixel)
                CommonUtils.OverlayColorOnGraphics(e, New Point(.X, .Y), New Size(100, 100), Color.Black, 50)
                e.DrawImage(Painter.ImageStore.GetBitmap("枠特産品"), .X, .Y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                ' 特産品画像
                e.DrawImage(Painter.ImageStore.GetBitmap(Painter.WorldState.FormatTurnCode(que.RecordId)), .X + 3, .Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                ' 基礎情報記入
                ' 価格
                CommonUtils.DrawText(e, view.SellPrice & "J", Painter.BodyFont, New RectangleF(.X + 3, .Y + 1, 100 - 4, 16 - 1), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                ' 単位重量
                CommonUtils.DrawText(e, que.Wisdom & "Kg", Painter.BodyFont, New RectangleF(.X + 3, .Y + 16, 100 - 4, 16 - 1), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                ' 所持数
                CommonUtils.DrawText(e, view.HeldCount & "C", Painter.BodyFont, New RectangleF(.X + 3, .Y + 31, 100 - 4, 16 - 1), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                ' 処分数と重量
                CommonUtils.DrawText(e, view.SellCount & "C/" & (view.SellCount * que.Wisdom) & "kg", Painter.BodyFont, New RectangleF(.X + 3, .Y + 61, 100 - 4, 16 - 1), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                ' 賞味期限処理
                If view.Life < 100 AndAlso view.Life >= 0 Then
                    ' The expiry line appears only when Life is 0 to 99; any other value prints
                    ' nothing.
                    CommonUtils.DrawText(e, "賞味期限" & view.Life & "Turn", Painter.BodyFont, New RectangleF(.X, .Y + 76, 100, 16 - 1), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                End If
                ' ホバー処理ならば
                If hov Then
                    ' An unhovered redraw drops this border, because the tile background is
                    ' restored first.
                    CommonUtils.DrawBorder(e, New Rectangle(New Point(.X, .Y), New Size(100, 100)), 1, Color.Aqua)
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>特産品情報拡大肉付け</summary>
    ''' <param name="e">参照グラフィックデータ</param>
    ''' <param name="key">ピクチャ参照キー</param>
    Private Sub DrawDetail(ByRef e As Graphics, Optional ByVal key% = -1)
        ' The 200 × 150 panel at (20, 300) is always cleared first, so a key of -1 just empties
        ' it.
        e.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 20, 300, New Rectangle(20, 300, 200, 150), GraphicsUnit.Pixel)
        ' ホバー中の場合のみ
        If key >= 0 Then
            ' Lookup and card-drawing failures are both swallowed, leaving the panel blank.
            Try
                Dim view As StockEntry = Me.entries("ID" & key)
                Try
                    Dim vdata As CounterBlock = Painter.FleetState.GetVessel(view.ShipId)
                    ' 文書の挿入
                    Painter.DrawShipCard(e, view.ShipId, 20, 300, view.SlotNo, "", Nothing, 0, Nothing)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>表示情報再読込</summary>
    Public Sub Reload()
        MyBase.ShowBackdrop(True)

        ' The whole collection is replaced. Each entry's Index picks both its grid cell and,
        ' through "ID" plus Index, its lookup key.
        Me.entries = Painter.FleetState.CollectCrewEntries
        Me.lbAllSell.Visible = True

        Using g = Graphics.FromImage(Me.DisplayBox.Image)
            ' The whole canvas is repainted from the background, which erases any earlier hover
            ' border and detail panel.
            g.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 0, 0, New Rectangle(0, 0, Me.DisplayBox.Width, Me.DisplayBox.Height), GraphicsUnit.Pixel)

            Painter.DrawStatusBar(g, "")

            ' 特産品
            For Each b As StockEntry In Me.entries
                Me.DrawEntry(g, b.Index, False)
            Next

            ' 重量計算値
            Me.DrawWeightSummary(g)
        End Using

        With Me.DisplayBox
            .Refresh()
            .Focus()
            .Visible = True
            .BringToFront()
        End With
    End Sub

    ''' <summary>ピクチャー上のマウス移動でホバー表示</summary>
    ''' <param name="sender">イベント参照先オブジェクト</param>
    ''' <param name="e">伝達マウスイベント引数</param>
    Private Sub DisplayBox_MouseMove(sender As Object, e As MouseEventArgs) Handles DisplayBox.MouseMove
        Dim col% = -1

        If Me.entries.Count > 0 Then
            ' The scan tests at most entries.Count cells, so empty cells past the last entry never
            ' count as hovered. For example, with 3 entries only cells 0–2 are tested.
            For i As Integer = 0 To Me.positions.Count - 1
                With Me.positions(i)
                    ' The edges are inclusive; the 10 px gaps between cells lie outside every
                    ' cell.
                    If .X <= e.X AndAlso e.X <= .X + 100 AndAlso .Y <= e.Y AndAlso e.Y <= .Y + 100 Then
                        col = i
                        Exit For
                    End If
                End With

                If i >= Me.entries.Count - 1 Then
                    Exit For
                End If
            Next

            ' ホバー位置があるかどうか
            If col >= 0 Then
                ' Redrawing happens only when the hover moves to a different cell. The previously
                ' hovered tile is redrawn plain before the new one is highlighted.
                If Me.hoverIndex <> col Then
                    Using g = Graphics.FromImage(Me.DisplayBox.Image)
                        If Me.hoverIndex >= 0 Then Me.DrawEntry(g, Me.hoverIndex, False)
                        Me.DrawEntry(g, col, True)
                        Me.DrawWeightSummary(g)
                        Me.DrawDetail(g, col)
                    End Using
                    Me.DisplayBox.Refresh()
                    ' hoverIndex is updated only after drawing, so during the redraw it still
                    ' names the tile to un-highlight.
                    Me.hoverIndex = col
                End If
            Else ' 範囲外へ移動した場合
                ' Moving off every cell clears the highlight and the detail panel, then resets the
                ' hover state.
                If col = -1 AndAlso Me.hoverIndex >= 0 Then
                    Using g = Graphics.FromImage(Me.DisplayBox.Image)
                        Me.DrawEntry(g, Me.hoverIndex, False)
                        Me.DrawWeightSummary(g)
                        Me.DrawDetail(g, -1)
                    End Using
                    Me.DisplayBox.Refresh()
                    Me.hoverIndex = -1
                End If
            End If
        End If
    End Sub
    ''' <summary>破棄の実行</summary>
    Private Sub ExecuteDisposal() Handles MyBase.ChoiceSelected
        ' 数量
        Dim scount% = 0
        Dim mes As New Collection
        Dim mes2 As New Collection
        For Each cview As StockEntry In Me.entries
            With cview
                If .SellCount > 0 Then
                    Dim que As ProfileRecord = Painter.IslandCatalog.FindEnemy(.ItemCode)
                    ' 商店街の引き払いメッセージ
                    Painter.AddTextItem(mes, que.Label & "を" & .SellCount & "個破棄しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    ' Each entry adds count × unit weight × 10, the same 10 J per kg shown by
                    ' DrawWeightSummary. For example, 3 items of 2 kg add 60.
                    scount += .SellCount * que.Wisdom * 10
                    ' 実際の土着特産品と更新
                    Painter.FleetState.ReleaseCrewCount(.ShipId, .SlotNo, .SellCount)
                End If
            End With
        Next
        ' 手放した場合の値段
        Painter.AddTextItem(mes, "破棄費用" & scount & "Jを払いました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
        ' The total charged equals the cost shown in the summary for the same selection.
        Painter.CompanyState.RemoveGold(scount, True)
        Me.ShowItemList(mes, mes2)

        ' The panel closes after the result list is shown; a new Reload is needed to show it
        ' again.
        MyBase.HideOverlay()
    End Sub
    ''' <summary>一括ボタンをクリックした時点</summary>
    ''' <param name="sender">イベント参照先オブジェクト</param>
    ''' <param name="e">伝達マウスイベント引数</param>
    Private Sub lbAllSell_MouseClick(sender As Object, e As MouseEventArgs) Handles lbAllSell.MouseClick
        ' コレクション内全て
        Using g = Graphics.FromImage(Me.DisplayBox.Image)
            g.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 0, 0, New Rectangle(0, 0, Me.DisplayBox.Width, Me.DisplayBox.Height), GraphicsUnit.Pixel)

            Painter.DrawStatusBar(g, "")

            ' 特産品一覧を全て最大化
            For Each e2 As StockEntry In Me.entries
                ' Every count goes to its maximum, and each tile is drawn unhovered. hoverIndex is
                ' kept, and the detail panel is not redrawn.
                e2.SellCount = e2.HeldCount
                Me.DrawEntry(g, e2.Index, False)
            Next

            ' 重量計算値
            Me.DrawWeightSummary(g)
        End Using
        ' 最新情報
        Me.DisplayBox.Refresh()
    End Sub
    ''' <summary>マウスを入れた時点</summary>
    ''' <param name="sender">イベント参照先オブジェクト</param>
    ''' <param name="e">伝達イベント引数</param>
    Private Sub lbAllSell_MouseEnter(sender As Object, e As EventArgs) Handles lbAllSell.MouseEnter
        ' The label turns gold while hovered and goes back to white on leave, matching its initial
        ' colour.
        Me.lbAllSell.ForeColor = Color.Gold
    End Sub
    ''' <summary>マウスを離した時点</summary>
    ''' <param name="sender">イベント参照先オブジェクト</param>
    ''' <param name="e">伝達イベント引数</param>
    Private Sub lbAllSell_MouseLeave(sender As Object, e As EventArgs) Handles lbAllSell.MouseLeave
        Me.lbAllSell.ForeColor = Color.White
    End Sub
End Class
