''' <summary>
''' Runs the port market screen on a PictureBox laid over the owner, in one of two modes chosen by
''' Open: buying offers into ship cargo slots, or selling goods the fleet carries. Every change is
''' painted straight into Display.Image by the CallDisp and Disp helpers and then shown with
''' Refresh, so apart from four labels the screen is one picture. In buy mode the mouse drags an
''' offer onto a slot, the wheel adjusts a slot's count and a click empties it, while each offer's
''' Value6 tracks the units reserved. In sell mode clicks and the wheel set each entry's SellCount.
''' The command label commits through ExecuteBuy or CallCurrentSell, which report in a modal popup
''' that waits in a DoEvents loop until Confirmed fires, and then raises Closed.
''' </summary>
Public Class MarketForm

    ''' <summary>
    ''' Full-size canvas added to the owner's controls; all drawing goes into its Image, and its
    ''' mouse events drive the hit testing and selection.
    ''' </summary>
    Protected WithEvents Display As PictureBox
    ''' <summary>
    ''' Raised when the screen is left by the back label or after a commit, just before the canvas
    ''' is hidden.
    ''' </summary>
    Public Event Closed As ClosedHandler
    ''' <summary>
    ''' DialogOpening and DialogClosed bracket every popup shown by ShowResults and ShowConfirm.
    ''' </summary>
    Public Event DialogOpening As DialogOpeningHandler
    Public Event DialogClosed As DialogClosedHandler
    Protected WithEvents CommandLabel As Label
    Protected WithEvents CancelLabel As Label
    Protected WithEvents InitLabel As Label
    Private WithEvents lbAllSell As Label

    ''' <summary>
    ''' Popup created anew by each ShowResults or ShowConfirm call and set back to Nothing
    ''' afterwards; its Confirmed event ends the wait loop.
    ''' </summary>
    Private WithEvents cMSG As GraphicsHelpers.PopupDialog
    ''' <summary>
    ''' Set True before a popup opens; the wait loops in ShowResults and ShowConfirm keep spinning
    ''' until cMSG_BtnClick clears it.
    ''' </summary>
    Private waitClick As Boolean
    ''' <summary>
    ''' True for buying, False for selling, set only by Open from its parameter named SELL, so
    ''' Open(True) opens the buy screen.
    ''' </summary>
    Private buyMode As Boolean

    '売却用
    Private persons As Collection
    ''' <summary>
    ''' Top-left corners of the 40 sell cells, 8 columns by 5 rows; cell i shows the entry keyed
    ''' "ID" &amp; i in persons.
    ''' </summary>
    Private MemberImg() As Point
    Private ShipPoint() As Point
    ''' <summary>
    ''' Hover target: -1 for none; in sell mode a persons key from 0 to 39; in buy mode 0 to 99 is a
    ''' shop cell and 100 or more is a cargo slot Id + 100, so the slot with Id 3 is 103.
    ''' </summary>
    Private selectBox As Integer
    Private Const PERSON_CELL_W As Integer = 100
    Private Const PERSON_CELL_H As Integer = 100
    Private Const PERSON_IMG_W As Integer = 240
    Private Const PERSON_IMG_H As Integer = 55
    Private Const PERSON_MARGIN_X As Integer = 10
    Private Const PERSON_MARGIN_Y As Integer = 10
    Private Const PERSON_COLUMNS As Integer = 8
    Private Const STATUS_X_DIV As Integer = 20
    Private Const STATUS_BUTTON_SIZE As Integer = 150
    ''' <summary>
    ''' True while an offer is being dragged from a shop cell; MouseMove then tracks slots instead
    ''' of changing selectBox, and MouseUp clears it at the end of every drag.
    ''' </summary>
    Private ShopPictureClick As Boolean

    '購入用
    Private Const GOODS_IMG_W As Integer = 240
    Private Const GOODS_IMG_H As Integer = 55
    Private Const GOODS_CELL_W As Integer = 100
    Private Const GOODS_CELL_H As Integer = 100
    Private Const GOODS_MARGIN_X As Integer = 10
    Private Const GOODS_MARGIN_Y As Integer = 10
    Private Const GOODS_COLUMNS As Integer = 8
    ''' <summary>
    ''' Offers keyed "ID" &amp; Value1, where Value1 is also the shop cell index. Value3 is the item
    ''' code, Value2 the goods id copied into slots, Value4 the units offered, Value6 the units
    ''' reserved, Value5 the unit price and Value7 the unit weight.
    ''' </summary>
    Private shopGoods As Collection
    ''' <summary>
    ''' Top-left corners of the 40 buy cells, indexed by an offer's Value1.
    ''' </summary>
    Private GoodsPoint() As Point
    ''' <summary>
    ''' Cargo slots keyed "ID" &amp; Id. A ShopIndex of 100 marks a slot as empty; below 100 it is
    ''' the key of the offer loaded into it, with Quantity units reserved.
    ''' </summary>
    Private GoodsPopImg As Collection

    Private Const BOXICON_Y As Integer = 430
    ''' <summary>
    ''' Id of the cargo slot under the pointer during a drag, or -1 when there is none; MouseUp
    ''' loads the offer into this slot.
    ''' </summary>
    Private selectPos As Integer
    ''' <summary>
    ''' RecordId of the goods being dragged, used to build the drag cursor image.
    ''' </summary>
    Private selectGoods As Integer
    Private Const PERSON_CELL_H_GOODS As Integer = 20
    Private Const IMG_H_GOODS As Integer = 55
    Private Const IMG_W_GOODS As Integer = 200
    Private Const IMG_Y As Integer = 60

    ''' <summary>
    ''' Builds the hidden market screen on owner: the cell grids for both modes and the four
    ''' labels. Open shows it.
    ''' </summary>
    Public Sub New(ByVal owner As PictureBox)
        ' The canvas gets its own bitmap the size of the owner. This bitmap is the surface every
        ' helper paints on, and the grids and labels below are placed in its coordinates.
        Me.Display = New PictureBox
        With Me.Display
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = CommonUtils.CreateBitmap(owner.Width, owner.Height)
            .Visible = False
        End With
        owner.Controls.Add(Me.Display)

        ' Both grids are eight cells across from (240, 55), 110 px apart, five rows deep.
        ReDim MemberImg(PERSON_COLUMNS * 5 - 1)
        ReDim GoodsPoint(GOODS_COLUMNS * 5 - 1)
        ' One loop fills both arrays because they have the same length (8 × 5 = 40 cells).
        For i As Integer = 0 To MemberImg.Count - 1
            ' Worked example: cell 9 is in column 1 of row 1, so X = 240 + 1 × 110 = 350 and Y =
            ' 55 + 1 × 110 = 165.
            MemberImg(i) = New Point(PERSON_IMG_W + (i Mod PERSON_COLUMNS) * (PERSON_CELL_W + PERSON_MARGIN_X), PERSON_IMG_H + (i \ PERSON_COLUMNS) * (PERSON_CELL_H + PERSON_MARGIN_Y))
            GoodsPoint(i) = New Point(GOODS_IMG_W + (i Mod GOODS_COLUMNS) * (GOODS_CELL_W + GOODS_MARGIN_X), GOODS_IMG_H + (i \ GOODS_COLUMNS) * (GOODS_CELL_H + GOODS_MARGIN_Y))
        Next

        ' Back and command sit at the bottom corners as on the other screens; reset and sell-all
        ' go under the total panel.
        Dim labels() As Label = {New Label, New Label, New Label, New Label}
        Dim texts() As String = {"港に戻る", "実行する", "リセット", "一括"}
        Dim points() As Point = {New Point(20, 600), New Point(1000, 600), New Point(STATUS_X_DIV, 150), New Point(STATUS_X_DIV, 125)}
        For i As Integer = 0 To labels.Count - 1
            With labels(i)
                .Location = points(i)
                ' The back and command labels are 120 px wide; reset and sell-all use
                ' STATUS_BUTTON_SIZE, which is 150.
                .Size = New Size(If(i < 2, 120, STATUS_BUTTON_SIZE), 25)
                .TextAlign = ContentAlignment.MiddleCenter
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                .Font = Painter.BoldTitleFont
                .Text = texts(i)
            End With
            Me.Display.Controls.Add(labels(i))
        Next
        ' The array order decides which handler each label is wired to: index 0 is back, 1
        ' command, 2 reset and 3 sell-all.
        CancelLabel = labels(0)
        CommandLabel = labels(1)
        InitLabel = labels(2)
        lbAllSell = labels(3)
    End Sub

    ''' <summary>
    ''' Changes the hovered item by one unit per wheel event. The Display's own MouseWheel handler
    ''' is empty, so this public method is how wheel input reaches the screen. In buy mode it acts
    ''' only on a hovered cargo slot that holds goods; in sell mode it acts on a hovered stock cell.
    ''' </summary>
    Public Sub HandleMouseWheel(ByVal e As MouseEventArgs)
        If buyMode = True Then
            If selectBox >= 100 Then
                Dim gb1 As CrewSlot
                Dim fd1 As CounterGroup

                Try

                    ' selectBox - 100 recovers the slot Id from the hover code that MouseMove
                    ' stored.
                    gb1 = CType(GoodsPopImg("ID" & CType(selectBox - 100, String)), CrewSlot)

                    With gb1

                        ' An empty slot (ShopIndex 100) has no offer to adjust, so the wheel does
                        ' nothing over it.
                        If .ShopIndex < 100 Then
                            fd1 = CType(shopGoods("ID" & CType(.ShopIndex, String)), CounterGroup)
                            If e.Delta > 0 Then
                                ' Wheel up adds a unit only while the offer has unreserved units
                                ' (Value4 - Value6) and the next unit still fits by weight. With
                                ' Capacity 100 and Value7 30, going from 3 units to 4 needs 120
                                ' kg, so it is refused.
                                If (fd1.Value4 - fd1.Value6) > 0 Then
                                    If (.Quantity + 1) * fd1.Value7 <= .Capacity Then
                                        fd1.Value6 += 1
                                        .Quantity += 1
                                    End If
                                End If
                            Else
                                ' Wheel down has no lower check of its own. A loaded slot holds at
                                ' least one unit, and reaching 0 releases the slot on the next
                                ' line, so the ShopIndex test above skips it afterwards.
                                fd1.Value6 -= 1
                                .Quantity -= 1
                            End If

                            ' Resetting ShopIndex to 100 marks the slot empty again, so the totals
                            ' and redraws skip it.
                            If .Quantity = 0 Then .ShopIndex = 100 : .GoodsId = 0
                            ' The redraw order is: the offer cell with its new remaining count,
                            ' then the ship's slots, then the total. The total step also decides
                            ' again whether the command is enabled.
                            Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                                '===================================画像のリフレッシュ
                                Call CallDispBuyShop(gr, fd1.Value1)
                                Call CallDispCargoSlots(gr, gb1.ShipId)
                                Call CurrentDispBuy(gr)
                                '=================================================
                            End Using
                            Me.Display.Refresh()
                        End If
                    End With

                Catch ex As Exception

                End Try
            End If

        Else
            If selectBox >= 0 Then
                ' persons is looked up by the cell number that MouseMove chose.
                Dim fg4 As StockEntry = CType(persons("ID" & CType(selectBox, String)), StockEntry)
                Dim sell As Boolean = False
                ' Wheel up lowers the count to sell and wheel down raises it, which keeps
                ' SellCount within 0 to HeldCount. At either end sell stays False and nothing is
                ' redrawn.
                If e.Delta > 0 Then
                    If fg4.SellCount > 0 Then
                        fg4.SellCount -= 1

                        sell = True
                    End If
                Else
                    If fg4.SellCount < fg4.HeldCount Then
                        fg4.SellCount += 1
                        sell = True
                    End If
                End If

                If sell = True Then

                    ' The hovered cell is redrawn with its focus border kept, followed by the
                    ' weight and total panel and then the ship card.
                    Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                        '===================================画像のリフレッシュ
                        CallDispSHIPSTOCK(gr, selectBox, True)
                        CallDispALLSell(gr)
                        Call DispShipCard(gr, selectBox)
                        '=================================================
                    End Using
                    Me.Display.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads every filled slot and charges the total in one call after the loop. For example, 3
    ''' units at 120J plus 2 at 50J costs 460J. The command is only enabled when this total does
    ''' not exceed Gold.
    ''' </summary>
    Private Sub ExecuteBuy()
        Dim Money As Integer = 0
        Dim gb1 As CrewSlot
        Dim fd1 As CounterGroup

        ' Only slots with ShopIndex below 100 are loaded. Their Quantity was already capped by
        ' capacity and by remaining stock while units were reserved.
        For Each gb1 In GoodsPopImg
            With gb1
                If .ShopIndex < 100 Then
                    fd1 = CType(shopGoods("ID" & CType(.ShopIndex, String)), CounterGroup)
                    Money = Money + .Quantity * fd1.Value5
                    ' Each slot is loaded at the current island before the world stock of its
                    ' GoodsId is reduced by the same count.
                    Painter.FleetState.AssignCrew(.ShipId, .SlotNo, .ItemCode, .Quantity, Painter.CompanyState.CurrentIsland, 0)
                    Painter.WorldState.SubtractSlotValue(.GoodsId, .Quantity)
                End If
            End With
        Next

        ' Gold is removed once, after the loop. The popup that follows only reports the amount,
        ' and ExecuteBuy does not use its return value.
        Painter.CompanyState.RemoveGold(Money, True)
        ShowConfirm("購入金額は" & CType(Money, String) & "Jでした", False)
    End Sub

    ''' <summary>
    ''' Redraws the total-price panel and enables the command only when something is reserved
    ''' and the total fits within Gold.
    ''' </summary>
    Private Sub CurrentDispBuy(ByRef gr As Graphics)
        Dim Money As Integer = 0
        Dim ItemCount As Integer
        Dim AnyEnabled As Boolean = False

        Money = 0 : ItemCount = 0


        Dim gb1 As CrewSlot
        Dim fd1 As CounterGroup

        '現在表示している個数
        For Each gb1 In GoodsPopImg

            With gb1

                ' Empty slots add nothing to the cost or the count.
                If .ShopIndex >= 100 Then Continue For

                fd1 = CType(shopGoods("ID" & CType(.ShopIndex, String)), CounterGroup)
                ' The cost uses the offer's Value5 price per unit, the same figure that ExecuteBuy
                ' charges.
                Money += .Quantity * fd1.Value5
                ItemCount += .Quantity
            End With
        Next

        If Money <= Painter.CompanyState.Gold Then
            ' With Gold of 400 and reserved slots costing 460 in total, the command stays disabled
            ' even though items are reserved.
            If Money > 0 OrElse ItemCount > 0 Then AnyEnabled = True
        End If

        ' The panel is repainted from the background and darkened before the text is written, so
        ' the previous total does not show through. CallDispALLSell uses the same 200×60 area in
        ' sell mode.
        gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 20, 55, New Rectangle(20, 55, 200, 60), GraphicsUnit.Pixel)
        Call CommonUtils.OverlayColorOnGraphics(gr, New Point(20, 55), New Size(200, 60), Color.Black, 50)

        CommonUtils.DrawText(gr, "合計金額　" & CType(Money, String) & "J", Painter.MediumFont, New Rectangle(21, 56, 198, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        Me.CommandLabel.Enabled = AnyEnabled

    End Sub

    ''' <summary>
    ''' Sells every entry whose SellCount is above zero. For each such entry it adds up count,
    ''' weight and value and unloads the cargo; it then tries the price bonus, builds the report
    ''' lines, and finally credits gold and records statistics from the final Money. For example, 4
    ''' units at 150J and 2 at 300J give 1200J, or 1440J if the bonus fires.
    ''' </summary>
    Private Sub CallCurrentSell()
        Dim PersonListSelect As Collection : Dim PersonListCantSell As Collection
        Dim Settle As Collection : Dim Honin As Collection
        Dim fg1 As TextLine
        Dim Money As Integer : Dim ItemCount As Integer
        Dim WeightSum As Integer = 0

        Money = 0
        ItemCount = 0
        PersonListSelect = New Collection
        PersonListCantSell = New Collection

        Dim pc As StockEntry
        Dim pers As ProfileRecord
        Dim fg2 As TextLine
        Dim fg3 As Tally
        Dim fg4 As TextLine
        Dim kind As GameLabels.TagKind
        Dim txt As String

        For Each pc In persons

            With pc

                If .SellCount > 0 Then

                    ' The weight per unit is the record's Wisdom, the same figure the cell shows
                    ' as kg.
                    pers = Painter.IslandCatalog.FindEnemy(.ItemCode)
                    ItemCount = ItemCount + .SellCount
                    WeightSum = WeightSum + pers.Wisdom * .SellCount
                    Money = Money + .SellPrice * .SellCount

                    ' Sold cargo is unloaded before any money is added. ApplyRankRewards fills
                    ' PersonListSelect with level gains and PersonListCantSell with entries
                    ' for the report.
                    Painter.FleetState.ReleaseCrewCount(.ShipId, .SlotNo, .SellCount)
                    Painter.WorldState.ApplyRankRewards(.ItemCode, .SellCount, PersonListSelect, PersonListCantSell)

                End If
            End With
        Next

        Settle = New Collection
        ' The bonus is tried only while IsActive is clear, the ailment is absent, and the
        ' seeded roll from 1 to 100 is 15 or less.
        If Not Painter.WorldState.IsActive AndAlso Not Painter.Finance.HasStatusEffect(1, GameLabels.StatusAilment.Bleeding) AndAlso CommonUtils.NextSeededRandom(1, 100, Painter.CompanyState.GetSeedTotal()) <= 15 Then
            ' CInt rounds the scaled amount; for example, 1005J becomes 1206J.
            Money = CInt(Money * 1.2)
            fg2 = New TextLine("ワスカルの吹っかけ名人が発動した 売値*1.2", 0, 0, 300, 20)
            Settle.Add(fg2)
        End If

        fg1 = New TextLine("売却金額" & CType(Money, String) & "J", 0, 0, 300, 20)
        ' Inserting before index 1 puts the sale total above the bonus line in the report's left
        ' column.
        Settle.Add(fg1, , 1)
        ' IsActive is set after the check whether or not the bonus fired, so later sales skip the
        ' bonus for as long as it stays set.
        Painter.WorldState.IsActive = True

        ' Each Tally in PersonListSelect is one gain: FirstTotal holds the TagKind and SecondTotal
        ' the increase shown in brackets.
        If PersonListSelect.Count > 0 Then
            For Each fg3 In PersonListSelect
                With fg3
                    kind = CType(.FirstTotal, GameLabels.TagKind)
                    txt = ""
                    Select Case kind
                        Case GameLabels.TagKind.ActionPower
                            ' Levels are read after ApplyRankRewards, so the text shows the level
                            ' reached. 名声 is shown as a plain value and every other kind with
                            ' "Lv".
                            txt = Painter.Labels.TagKindLabel(kind) & "が" & CType(Painter.CompanyState.GetCapacity(kind), String) & "になった(+" & CType(.SecondTotal, String) & ")"
                        Case Else
                            txt = Painter.Labels.TagKindLabel(kind) & "がLv" & CType(Painter.CompanyState.GetCapacity(kind), String) & "になった(+" & CType(.SecondTotal, String) & ")"
                    End Select
                    fg4 = New TextLine(txt, 0, 0, 300, 20)
                    Settle.Add(fg4)
                End With
            Next
        End If

        ' Gold and every money statistic receive Money after the bonus, while the weight figures
        ' use WeightSum from the loop.
        Painter.CompanyState.AddGold(Money, True)
        Painter.WorldState.SetFacilityLevel(Painter.CompanyState.CurrentIsland, WeightSum)
        Painter.CompanyState.SetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSales, Money)
        Painter.CompanyState.SetSeasonRecordBySeason(GameLabels.ReportMetric.Sales, Money)
        Painter.CompanyState.SetSeasonRecordBySeason(GameLabels.ReportMetric.TradeGoodsSoldWeight, WeightSum)
        Painter.CompanyState.SetSeasonRecordBySeason(GameLabels.ReportMetric.TradeGoodsSoldQuantity, ItemCount)
        ' The fleet table is rebuilt once, after all cargo has been released.
        Painter.FleetState.BuildFleetTable()

        Honin = New Collection
        ' The right-hand column of the popup comes from the entries ApplyRankRewards could not
        ' apply.
        Painter.WorldState.AddUnlockMessages(PersonListCantSell, Honin)

        ' ShowResults blocks until the popup is confirmed, so the command handler closes the
        ' screen only after that.
        ShowResults(Settle, Honin)

    End Sub

    ''' <summary>
    ''' Adds up the sell weight and value over the whole list, then redraws the summary panel. The
    ''' command is enabled only when the weight is above 0 and within the island's Value4 limit. For
    ''' example, 3 units of 20 kg make 60 kg; against a 50 kg limit that weight gets the alert
    ''' colour and the command stays disabled.
    ''' </summary>
    Private Sub CallDispALLSell(ByRef gr As Graphics)

        ' With no stock the panel is not drawn, and the command keeps the disabled state that Open
        ' gave it.
        If persons.Count = 0 Then Exit Sub

        Dim fg2 As ProfileCounters
        Dim fg1 As TextLine
        Dim Enable As Boolean
        Dim MoneySum As Integer
        Dim WeightSum As Integer = 0

        MoneySum = 0
        '今回のアイテム売却重量
        fg2 = Painter.WorldState.GetCounters(Painter.CompanyState.CurrentIsland)

        Dim pc As StockEntry
        Dim pers As ProfileRecord

        For Each pc In persons

            With pc
                If .SellCount > 0 Then

                    pers = Painter.IslandCatalog.FindEnemy(.ItemCode)


                    WeightSum = WeightSum + pers.Wisdom * .SellCount

                    MoneySum = MoneySum + .SellPrice * .SellCount

                End If
            End With
        Next


        Enable = False

        ' The weight limit is Value4 of the counters for the current island.
        If WeightSum <= fg2.Value4 Then
            If WeightSum > 0 Then
                Enable = True

            End If
        End If

        gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 20, 55, New Rectangle(20, 55, 200, 60), GraphicsUnit.Pixel)
        Call CommonUtils.OverlayColorOnGraphics(gr, New Point(20, 55), New Size(200, 60), Color.Black, 50)
        ' The weight goes in as the line's numeric value rather than being formatted into the
        ' text, so the next line can compare it with the limit.
        fg1 = New TextLine("売却重量　value/" & CType(fg2.Value4, String) & "kg", WeightSum, 21, 56, 198, 20)

        If fg1.NumericValue > fg2.Value4 Then fg1.ValueColorHex = "ff0000"
        With fg1
            GraphicsHelpers.DrawRichText(gr, .GetDisplayText(), Painter.MediumFont, .GetBounds(), Color.White, StringAlignment.Near, True)
        End With


        ' The money row sits 20 px below the weight row, inside the same panel.
        CommonUtils.DrawText(gr, "合計金額　" & CType(MoneySum, String) & "J", Painter.MediumFont, New Rectangle(21, 76, 198, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)
        Me.CommandLabel.Enabled = Enable

    End Sub

    ''' <summary>
    ''' Paints the offer keyed "ID" &amp; No into GoodsPoint(No): the background, the item frame and
    ''' image, four right-aligned 15 px rows, the item name and its shelf life. Select adds an aqua
    ''' border. A missing key throws before anything is drawn, and the exception is ignored.
    ''' </summary>
    Private Sub CallDispBuyShop(ByRef gr As Graphics, ByVal No As Integer, Optional ByVal [Select] As Boolean = False)

        Try
            Dim fg1 As CounterGroup = CType(shopGoods("ID" & CType(No, String)), CounterGroup)
            Dim Ward As New Collection
            Dim pers As ProfileRecord = Painter.IslandCatalog.FindEnemy(fg1.Value3)

            Call Painter.AddMenuEntry(Ward, CType(fg1.Value5, String) & "J", "")
            ' The rows are price, remaining units (Value4 - Value6), unit weight, and stock count
            ' from WorldState. The remaining count changes with every reservation, so this cell is
            ' redrawn after each change.
            Call Painter.AddMenuEntry(Ward, CType(fg1.Value4 - fg1.Value6, String) & "C", "")
            Call Painter.AddMenuEntry(Ward, CType(fg1.Value7, String) & "kg", "")
            Call Painter.AddMenuEntry(Ward, CType(Painter.WorldState.GetStockCount(fg1.Value3), String) & "S", "")

            ' cnt shifts the rows down one pixel, so row k starts at Y + 2 + 15k.
            Dim cnt As Integer = 1 : Dim ypos As Integer = 0
            gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), GoodsPoint(No).X, GoodsPoint(No).Y, New Rectangle(GoodsPoint(No).X, GoodsPoint(No).Y, 100, 100), GraphicsUnit.Pixel)
            Call CommonUtils.OverlayColorOnGraphics(gr, New Point(GoodsPoint(No).X, GoodsPoint(No).Y), New Size(100, 100), Color.Black, 50)
            gr.DrawImage(Painter.ImageStore.GetBitmap("枠特産品"), GoodsPoint(No).X, GoodsPoint(No).Y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            gr.DrawImage(Painter.ImageStore.GetBitmap(Painter.WorldState.FormatTurnCode(pers.RecordId)), GoodsPoint(No).X + 3, GoodsPoint(No).Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
            Dim fg As LabelHolder

            For Each fg In Ward
                CommonUtils.DrawText(gr, fg.Label, Painter.BodyFont, New RectangleF(GoodsPoint(No).X + 1, GoodsPoint(No).Y + 1 + cnt + ypos * 15, 98, 15), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                ypos = ypos + 1

            Next

            CommonUtils.DrawText(gr, pers.Label, Painter.SmallFont, New RectangleF(GoodsPoint(No).X + 0 - 1, GoodsPoint(No).Y + 60, 105, 20), Color.White, StringAlignment.Near, StringAlignment.Center, True)
            Dim Txt As String = "賞味期限"
            ' A Morale of 100 is shown as no expiry; MouseUp uses the same value to keep these
            ' goods out of Fridge slots.
            If pers.Morale = 100 Then
                Txt = Txt & "なし"
            Else
                Txt = Txt & CType(pers.Morale, String) & "turn"
            End If
            CommonUtils.DrawText(gr, Txt, Painter.BodyFont, New RectangleF(GoodsPoint(No).X + 1, GoodsPoint(No).Y + 80, 98, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            If [Select] = True Then CommonUtils.DrawBorder(gr, New Rectangle(GoodsPoint(No).X, GoodsPoint(No).Y, 100, 100), 1, Color.Aqua)
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Paints the stock entry "ID" &amp; NUM into MemberImg(NUM): unit price, unit weight and held
    ''' count, then the sale value and the count/weight row, both in aqua once SellCount is above 0.
    ''' The shelf life is shown when Life is between 0 and 99, in yellow at 1 or below. FocusFnc
    ''' adds the hover border; errors are ignored.
    ''' </summary>
    Private Sub CallDispSHIPSTOCK(ByRef gr As Graphics, ByVal NUM As Integer, Optional ByVal FocusFnc As Boolean = False)
        Try
            Dim fg1 As StockEntry
            Dim pers As ProfileRecord

            fg1 = CType(persons("ID" & CType(NUM, String)), StockEntry)

            pers = Painter.IslandCatalog.FindEnemy(fg1.ItemCode)


            gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), MemberImg(NUM).X, MemberImg(NUM).Y, New Rectangle(MemberImg(NUM).X, MemberImg(NUM).Y, 100, 100), GraphicsUnit.Pixel)

            Call CommonUtils.OverlayColorOnGraphics(gr, New Point(MemberImg(NUM).X, MemberImg(NUM).Y), New Size(100, 100), Color.Black, 50)

            gr.DrawImage(Painter.ImageStore.GetBitmap("枠特産品"), MemberImg(NUM).X, MemberImg(NUM).Y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            gr.DrawImage(Painter.ImageStore.GetBitmap(Painter.WorldState.FormatTurnCode(pers.RecordId)), MemberImg(NUM).X + 3, MemberImg(NUM).Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)


            CommonUtils.DrawText(gr, CType(fg1.SellPrice, String) & "J", Painter.BodyFont, New RectangleF(MemberImg(NUM).X + 3, MemberImg(NUM).Y + 1, 96, 15), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            CommonUtils.DrawText(gr, CType(pers.Wisdom, String) & "Kg", Painter.BodyFont, New RectangleF(MemberImg(NUM).X + 3, MemberImg(NUM).Y + 16, 96, 15), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            CommonUtils.DrawText(gr, CType(fg1.HeldCount, String) & "C", Painter.BodyFont, New RectangleF(MemberImg(NUM).X + 3, MemberImg(NUM).Y + 31, 96, 15), Color.White, StringAlignment.Far, StringAlignment.Center, False)

            ' At a SellCount of 0 both sale rows read zero in white; once anything is marked for
            ' sale they switch to aqua.
            If fg1.SellCount = 0 Then
                CommonUtils.DrawText(gr, CType(fg1.SellCount, String) & "C/" & CType(fg1.SellCount * pers.Wisdom, String) & "kg", Painter.BodyFont, New RectangleF(MemberImg(NUM).X + 3, MemberImg(NUM).Y + 61, 96, 15), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                CommonUtils.DrawText(gr, CType(fg1.SellPrice * fg1.SellCount, String) & "J", Painter.BodyFont, New RectangleF(MemberImg(NUM).X + 3, MemberImg(NUM).Y + 46, 96, 15), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Else
                CommonUtils.DrawText(gr, CType(fg1.SellCount, String) & "C/" & CType(fg1.SellCount * pers.Wisdom, String) & "kg", Painter.BodyFont, New RectangleF(MemberImg(NUM).X + 3, MemberImg(NUM).Y + 61, 96, 15), Color.Aqua, StringAlignment.Far, StringAlignment.Center, False)
                CommonUtils.DrawText(gr, CType(fg1.SellPrice * fg1.SellCount, String) & "J", Painter.BodyFont, New RectangleF(MemberImg(NUM).X + 3, MemberImg(NUM).Y + 46, 96, 15), Color.Aqua, StringAlignment.Far, StringAlignment.Center, False)
            End If

            If fg1.Life < 100 AndAlso fg1.Life >= 0 Then


                If fg1.Life > 1 Then
                    CommonUtils.DrawText(gr, "賞味期限" & CType(fg1.Life, String) & "Turn", Painter.BodyFont, New RectangleF(MemberImg(NUM).X, MemberImg(NUM).Y + 76, 100, 15), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                Else
                    CommonUtils.DrawText(gr, "賞味期限" & CType(fg1.Life, String) & "Turn", Painter.BodyFont, New RectangleF(MemberImg(NUM).X, MemberImg(NUM).Y + 76, 100, 15), Color.Yellow, StringAlignment.Far, StringAlignment.Center, False)
                End If
            End If

            If FocusFnc = True Then
                CommonUtils.DrawBorder(gr, New Rectangle(MemberImg(NUM).X, MemberImg(NUM).Y, 100, 100), 1, Color.Aqua)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clears the 220×150 area at (0, 150) to the background. For NUM of 0 or more it then draws
    ''' the card of the ship carrying entry NUM, with that entry's slot; NUM -1 only clears. A
    ''' missing entry or vessel is ignored.
    ''' </summary>
    Private Sub DispShipCard(ByRef gr As Graphics, Optional ByVal NUM As Integer = -1)

        Dim Top As Integer = 20

        ' Starting 20 px left of the card also clears the strip down to X 0.
        gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 20 - Top, 150, New Rectangle(20 - Top, 150, 200 + Top, 150), GraphicsUnit.Pixel)

        If NUM >= 0 Then

            Try

                Dim fg2 As StockEntry = CType(persons("ID" & CType(NUM, String)), StockEntry)

                Try

                    Dim fg1 As CounterBlock = Painter.FleetState.GetVessel(fg2.ShipId)

                    Painter.DrawShipCard(gr, fg2.ShipId, 20, 150, fg2.SlotNo, "", Nothing, 0, Nothing)

                Catch ex As Exception
                End Try


            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Redraws one ship's card in the bottom row and labels its slots. NUM is the ship id, and the
    ''' card's X comes from the ship's order: order 1 sits at 40, order 3 at 40 + 2 × 210 = 460.
    ''' </summary>
    Private Sub CallDispCargoSlots(ByRef gr As Graphics, ByVal NUM As Integer)

        Dim TopPosition As Integer
        TopPosition = Painter.FleetState.GetVesselOrder(NUM)
        Dim Xpos As Integer = 40 + (210 * (TopPosition - 1))

        gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), Xpos, 430, New Rectangle(Xpos, 430, 200, 150), GraphicsUnit.Pixel)

        ' The slot collection is passed so the card can draw the slots; the loop below then writes
        ' text over this ship's slots only.
        Painter.DrawShipCard(gr, NUM, Xpos, 430, 0, "", GoodsPopImg, 0, Nothing)

        For Each gb1 As CrewSlot In GoodsPopImg

            With gb1

                ' A loaded slot shows capacity, quantity and loaded weight (Quantity × Value7) in
                ' three 15 px rows, coloured by item. An empty slot of this ship shows only its
                ' capacity.
                If .ShipId = NUM AndAlso .ShopIndex < 100 Then


                    Try

                        Dim fg2 As CounterGroup = CType(shopGoods("ID" & CType(.ShopIndex, String)), CounterGroup)
                        Dim fg3 As Collection = New Collection

                        Call Painter.AddMenuEntry(fg3, CType(.Capacity, String) & "kg", "")
                        Call Painter.AddMenuEntry(fg3, CType(.Quantity, String) & "", "")
                        Call Painter.AddMenuEntry(fg3, CType(.Quantity * fg2.Value7, String) & "kg", "")
                        Dim ypos As Integer = 0
                        Dim fg As LabelHolder

                        For Each fg In fg3
                            CommonUtils.DrawText(gr, fg.Label, Painter.SmallFont, New RectangleF(CType(.PosX, Single), CType(.PosY + ypos * 15, Single), CType(50, Single), CType(15, Single)), Painter.GetStatusColor(.ItemCode), StringAlignment.Far, StringAlignment.Center, True)
                            ypos = ypos + 1
                        Next
                        fg3 = Nothing
                    Catch ex As Exception

                    End Try


                ElseIf .ShipId = NUM Then

                    CommonUtils.DrawText(gr, CType(.Capacity, String) & "kg", Painter.SmallFont, New RectangleF(CType(.PosX, Single), CType(.PosY, Single), CType(50, Single), CType(15, Single)), Color.White, StringAlignment.Far, StringAlignment.Center, True)

                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the lists from game state on every call, so reservations or sell counts from an
    ''' earlier visit are dropped. It then repaints the whole screen and shows it. The command
    ''' starts disabled, and the total panel enables it once a valid selection exists.
    ''' </summary>
    Public Sub Open(Optional ByVal SELL As Boolean = False)
        buyMode = SELL
        selectBox = -1

        Me.CommandLabel.Enabled = False

        ' Only the chosen mode's collections are rebuilt; the handlers check buyMode before using
        ' either set.
        If buyMode = True Then
            GoodsPopImg = Painter.FleetState.BuildRecruitmentOffers(430)
            shopGoods = Painter.WorldState.BuildCurrentOffers()
            ' Sell-all applies only to selling, so it is hidden in buy mode.
            Me.lbAllSell.Visible = False
        Else
            persons = Painter.FleetState.CollectCrewEntries()
            Me.lbAllSell.Visible = True

        End If


        Using gr As Graphics = Graphics.FromImage(Me.Display.Image)

            gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 0, 0, New Rectangle(0, 0, Me.Display.Width, Me.Display.Height), GraphicsUnit.Pixel)


            Call Painter.DrawStatusBar(gr, "")

            If buyMode = True Then


                Dim gb1 As Collection

                gb1 = Painter.FleetState.GetVessels()

                Dim gb2 As CounterBlock

                For Each gb2 In gb1
                    ' Each vessel's HitPoints is passed as the ship id that CallDispCargoSlots
                    ' uses to position the card and to match slots.
                    Call CallDispCargoSlots(gr, gb2.HitPoints)
                Next

                For Each fg2 As CounterGroup In shopGoods
                    Call CallDispBuyShop(gr, fg2.Value1)
                Next
                CurrentDispBuy(gr)
            Else

                Dim gb1 As StockEntry

                For Each gb1 In persons
                    ' Each entry is drawn at its own Index, which is the same number MouseMove
                    ' uses as the lookup key, so Index has to match the entry's key and stay below
                    ' 40.
                    CallDispSHIPSTOCK(gr, gb1.Index)
                Next

                CallDispALLSell(gr)
            End If

        End Using

        With Me.Display
            ' The canvas is refreshed, focused and brought to the front, so the new image shows
            ' above the owner's other controls.
            .Refresh()         '//画像を更新
            .Focus()
            .Visible = True
            .BringToFront()
        End With
    End Sub

    ''' <summary>
    ''' 売却イベントメッセージボックス
    ''' </summary>
    Protected Sub ShowResults(ByVal Honin As Collection, ByVal Honin2 As Collection)

        ' The screen is disabled for the whole popup, so its mouse handlers cannot run while the
        ' wait loop below pumps messages. It is enabled again only after DialogClosed.
        Me.Display.Enabled = False

        Dim MemoryImage As Bitmap
        Dim pt As Point
        Dim boxSize As Size
        Dim i As Integer

        RaiseEvent DialogOpening()

        boxSize = New Size(800, 450)

        ' The 800×450 box is centred; on a 1280×720 display it starts at (240, 135).
        pt = New Point((Me.Display.Width - boxSize.Width) \ 2, (Me.Display.Height - boxSize.Height) \ 2)

        ' The popup background is a snapshot of the canvas and its labels, darkened and bordered,
        ' with the report drawn on top of it.
        MemoryImage = GraphicsHelpers.CaptureControlsImage(Me.Display)

        CommonUtils.OverlayColorRectangle(MemoryImage, pt, boxSize, Color.Black, 50)
        Using gr As Graphics = Graphics.FromImage(MemoryImage)
            i = 0

            If Honin.Count > 0 Then
                Dim fg As TextLine
                ' The left column lists the first collection from x + 20, 20 px per line.
                For Each fg In Honin

                    With fg

                        GraphicsHelpers.DrawRichText(gr, .GetDisplayText(), Painter.MediumFont, .GetBoundsAt(pt.X + 20, pt.Y + i * 20 + 20), .GetColor(), StringAlignment.Near, True)
                        i = i + 1
                    End With
                Next
            End If

            i = 0
            If Honin2.Count > 0 Then
                Dim fg9 As TextLine
                For Each fg9 In Honin2
                    With fg9

                        ' The right column lists the second collection from x + 400 at the same
                        ' line spacing.
                        GraphicsHelpers.DrawRichText(gr, .GetDisplayText(), Painter.MediumFont, .GetBoundsAt(pt.X + 400, pt.Y + 20 + i * 20), .GetColor(), StringAlignment.Near, True)
                        i = i + 1

                    End With
                Next
            End If
        End Using

        CommonUtils.DrawBitmapBorder(MemoryImage, pt, boxSize, Color.Gold, 1)

        ' waitClick is set before the popup opens, so a Confirmed event raised during ShowPrompt
        ' still ends the loop.
        waitClick = True

        Me.cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, pt, boxSize, MemoryImage, "はい", "いいえ")
        Me.cMSG.ShowPrompt("", False, False, 10, "")

        Application.DoEvents()

        ' Polls every 100 ms while pumping messages, so the popup can raise Confirmed on this
        ' thread; the method returns only after that happens.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitClick

        Application.DoEvents()

        ' The snapshot is disposed only after the loop, once the popup has been confirmed.
        MemoryImage.Dispose()
        Me.Display.BringToFront()

        Me.cMSG.DisposeBackground()
        cMSG = Nothing

        RaiseEvent DialogClosed()
        Me.Display.Enabled = True

    End Sub

    ''' <summary>
    ''' Shows the same modal overlay as ShowResults, but with a text prompt instead of drawn lines.
    ''' 是否 is passed unchanged to ShowPrompt, and the result is whatever the popup's IsConfirmed
    ''' reports after the click.
    ''' </summary>
    Protected Function ShowConfirm(ByVal Honin As String, ByVal 是否 As Boolean) As Boolean

        Me.Display.Enabled = False

        Dim MemoryImage As Bitmap
        Dim pt As Point
        Dim boxSize As Size
        Dim result As Boolean

        RaiseEvent DialogOpening()

        boxSize = New Size(800, 450)

        pt = New Point((Me.Display.Width - boxSize.Width) \ 2, (Me.Display.Height - boxSize.Height) \ 2)

        MemoryImage = GraphicsHelpers.CaptureControlsImage(Me.Display)

        CommonUtils.OverlayColorRectangle(MemoryImage, pt, boxSize, Color.Black, 50)

        CommonUtils.DrawBitmapBorder(MemoryImage, pt, boxSize, Color.Gold, 1)

        waitClick = True

        Me.cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, pt, boxSize, MemoryImage, "はい", "いいえ")
        Me.cMSG.ShowPrompt(Honin, 是否, False, 10, "")

        Application.DoEvents()

        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitClick

        Application.DoEvents()

        ' The answer is read before the popup is released and the field is cleared.
        result = Me.cMSG.IsConfirmed()

        MemoryImage.Dispose()
        Me.Display.BringToFront()

        Me.cMSG.DisposeBackground()
        cMSG = Nothing

        RaiseEvent DialogClosed()

        Me.Display.Enabled = True

        Return result

    End Function

    ''' <summary>
    ''' Ends the wait loop in ShowResults or ShowConfirm, whichever is running.
    ''' </summary>
    Private Sub cMSG_BtnClick() Handles cMSG.Confirmed
        waitClick = False
    End Sub

    ''' <summary>
    ''' Leaves without calling ExecuteBuy or CallCurrentSell; Closed is raised before the screen is
    ''' hidden.
    ''' </summary>
    Private Sub lblCancel_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles CancelLabel.MouseClick
        RaiseEvent Closed()
        Me.Display.Visible = False
    End Sub

    ''' <summary>
    ''' Hovering turns a label gold and leaving restores white; every label has the same pair of
    ''' handlers.
    ''' </summary>
    Private Sub lblCancel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelLabel.MouseEnter
        Me.CancelLabel.ForeColor = Color.Gold
    End Sub

    Private Sub lblCancel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelLabel.MouseLeave
        Me.CancelLabel.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' Runs the commit for the current mode. Both commits show a popup that blocks, so Closed is
    ''' raised and the screen hidden only after the popup is confirmed. Only CurrentDispBuy and
    ''' CallDispALLSell enable this label.
    ''' </summary>
    Private Sub lblCMD_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles CommandLabel.MouseClick
        If buyMode = True Then
            Call ExecuteBuy()
        Else
            Call CallCurrentSell()
        End If

        RaiseEvent Closed()
        Me.Display.Visible = False
    End Sub

    Private Sub lblCMD_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles CommandLabel.MouseEnter
        Me.CommandLabel.ForeColor = Color.Gold
    End Sub

    Private Sub lblCMD_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles CommandLabel.MouseLeave
        Me.CommandLabel.ForeColor = Color.White
    End Sub

    '表示クリック処理
    Private Sub DispSelect_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseClick
        ' In buy mode a click empties the hovered slot and returns its units to the offer. During
        ' a drag selectBox still names the shop cell, so the click that ends a drag does nothing
        ' here.
        If buyMode = True Then
            If selectBox >= 100 Then
                Dim gb1 As CrewSlot
                Dim fd1 As CounterGroup

                Try

                    gb1 = CType(GoodsPopImg("ID" & CType(selectBox - 100, String)), CrewSlot)

                    With gb1

                        If .ShopIndex < 100 Then
                            fd1 = CType(shopGoods("ID" & CType(.ShopIndex, String)), CounterGroup)
                            ' Value6 drops by the slot's full quantity, which restores the offer's
                            ' remaining count before the slot is marked empty.
                            fd1.Value6 -= .Quantity
                            .Quantity = 0
                            .ShopIndex = 100
                            .GoodsId = 0
                            .ItemCode = 0
                            Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                                Call CallDispBuyShop(gr, fd1.Value1)
                                Call CallDispCargoSlots(gr, gb1.ShipId)
                                Call CurrentDispBuy(gr)
                            End Using
                            Me.Display.Refresh()
                        End If
                    End With

                Catch ex As Exception

                End Try
            End If

        Else
            If selectBox >= 0 Then
                Dim fg4 As StockEntry = CType(persons("ID" & CType(selectBox, String)), StockEntry)
                ' A click toggles between selling nothing and selling all. With HeldCount 7, a
                ' SellCount of 0 becomes 7 and any other value becomes 0, so a partial count set
                ' with the wheel is cleared first.
                If fg4.SellCount = 0 Then
                    fg4.SellCount = fg4.HeldCount
                Else
                    fg4.SellCount = 0
                End If

                Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                    CallDispSHIPSTOCK(gr, selectBox, True)
                    CallDispALLSell(gr)
                    Call DispShipCard(gr, selectBox)
                End Using
                Me.Display.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a drag only with the left button, over a shop cell whose offer still has unreserved
    ''' units. It records the goods, sets ShopPictureClick and swaps the cursor for the goods image.
    ''' </summary>
    Private Sub DispSelect_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseDown

        If Me.buyMode = True AndAlso e.Button = MouseButtons.Left Then
            If Me.selectBox >= 0 AndAlso Me.selectBox < 100 Then
                Dim fd3 As CounterGroup = CType(Me.shopGoods("ID" & CType(Me.selectBox, String)), CounterGroup)
                If (fd3.Value4 - fd3.Value6) > 0 Then

                    Dim gc As Cursor
                    Dim ic As Icon
                    Dim gv As ProfileRecord = Painter.IslandCatalog.FindEnemy(fd3.Value3)

                    selectGoods = gv.RecordId
                    ShopPictureClick = True
                    Me.selectPos = -1

                    ic = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(Painter.WorldState.FormatTurnCode(selectGoods)), 2, 48, False, False)

                    gc = New Cursor(ic.Handle)

                    Cursor.Current = gc

                    GraphicsHelpers.DestroyIcon(ic.Handle)

                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Does the hit testing for both modes. Outside a drag it finds the hovered cell or slot, moves
    ''' the highlight, and updates selectBox only when the target changes. During a drag it only
    ''' tracks the slot under the pointer and picks the cursor.
    ''' </summary>
    Private Sub DispSelect_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseMove

        Dim SelectWindowNo As Integer = -1
        Dim i As Integer

        If Me.buyMode = True Then
            Dim gs1 As CrewSlot
            '買い物
            If ShopPictureClick = False Then
                ' Cells are tested only up to index shopGoods.Count - 1, so with 5 offers only
                ' cells 0 to 4 respond.
                For i = 0 To GoodsPoint.Count() - 1
                    With GoodsPoint(i)
                        If .X <= e.X AndAlso e.X <= .X + 100 AndAlso .Y <= e.Y AndAlso e.Y <= .Y + 100 Then
                            SelectWindowNo = i
                            Exit For
                        Else
                            If i >= shopGoods.Count - 1 Then Exit For
                        End If
                    End With
                Next
                ' Slots are tested only when no shop cell was hit; a hit inside a slot's 50×50
                ' area gives the code Id + 100.
                If SelectWindowNo = -1 Then
                    For Each gs1 In GoodsPopImg
                        With gs1
                            If .PosX <= e.X AndAlso e.X <= .PosX + 50 AndAlso .PosY <= e.Y AndAlso e.Y <= .PosY + 50 Then

                                SelectWindowNo = .Id + 100
                                Exit For
                            End If
                        End With
                    Next
                End If

                If SelectWindowNo >= 0 AndAlso Me.selectBox <> SelectWindowNo Then
                    Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                        ' Only shop cells carry a highlight; moving onto a slot only records its
                        ' code.
                        If SelectWindowNo < 100 Then
                            '通常
                            If Me.selectBox >= 0 AndAlso Me.selectBox < 100 Then Call CallDispBuyShop(gr, Me.selectBox, False)
                            Call CallDispBuyShop(gr, SelectWindowNo, True)
                        End If
                    End Using
                    Me.Display.Refresh()
                    Me.selectBox = SelectWindowNo

                ElseIf SelectWindowNo = -1 AndAlso Me.selectBox >= 0 Then
                    ' Moving off every target removes the highlight and resets selectBox to -1.
                    Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                        If Me.selectBox < 100 Then
                            Call CallDispBuyShop(gr, Me.selectBox, False)
                        End If
                    End Using
                    Me.Display.Refresh()
                    Me.selectBox = -1
                End If
            Else
                ' During a drag selectBox stays on the source cell, and MouseUp reads it as the
                ' offer to load.
                selectPos = -1
                For Each gs1 In GoodsPopImg
                    With gs1
                        If .PosX <= e.X AndAlso e.X <= .PosX + 50 AndAlso .PosY <= e.Y AndAlso e.Y <= .PosY + 50 Then
                            selectPos = .Id
                            Exit For
                        End If
                    End With
                Next

                Dim txt As String = Painter.WorldState.FormatTurnCode(selectGoods)
                Dim fg2 As CounterGroup = CType(shopGoods("ID" & CType(Me.selectBox, String)), CounterGroup)
                Dim pers As ProfileRecord = Painter.IslandCatalog.FindEnemy(fg2.Value3)

                Dim cr As Cursor

                Dim ic As Icon

                ' The cursor image uses argument 1 over a slot that can take the goods and 2
                ' otherwise. A Fridge slot accepts only goods with Morale below 100, other slots
                ' accept any goods, and no slot under the pointer gives 2. This matches the Fridge
                ' test in MouseUp.
                If selectPos >= 0 AndAlso selectPos < 100 Then
                    Dim gb2 As CrewSlot = CType(Me.GoodsPopImg("ID" & CType(selectPos, String)), CrewSlot)

                    Dim fg5 As GameLabels.RoomType = CType(gb2.Kind, GameLabels.RoomType)
                    If fg5 = GameLabels.RoomType.Fridge Then
                        If pers.Morale < 100 Then
                            ic = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(txt), 1, 48, False, False)

                        Else
                            ic = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(txt), 2, 48, False, False)

                        End If
                    Else
                        ic = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(txt), 1, 48, False, False)

                    End If
                Else
                    ic = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(txt), 2, 48, False, False)
                End If

                cr = New Cursor(ic.Handle)

                Cursor.Current = cr

                GraphicsHelpers.DestroyIcon(ic.Handle)

            End If

        Else


            ' Sell cells are tested only up to persons.Count - 1, matching the entries that Open
            ' drew.
            If Me.persons.Count > 0 Then

                For i = 0 To MemberImg.Count() - 1

                    With MemberImg(i)

                        If .X <= e.X AndAlso e.X <= .X + 100 AndAlso .Y <= e.Y AndAlso e.Y <= .Y + 100 Then
                            SelectWindowNo = i
                            Exit For
                        Else
                            If i >= persons.Count - 1 Then Exit For
                        End If
                    End With

                Next
                ' Changing target removes the focus from the old cell, focuses the new one, and
                ' shows the ship card for the new entry.
                If SelectWindowNo >= 0 AndAlso Me.selectBox <> SelectWindowNo Then
                    Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                        If Me.selectBox >= 0 Then CallDispSHIPSTOCK(gr, Me.selectBox, False)
                        CallDispSHIPSTOCK(gr, SelectWindowNo, True)
                        CallDispALLSell(gr)
                        DispShipCard(gr, SelectWindowNo)
                    End Using
                    Me.Display.Refresh()
                    Me.selectBox = SelectWindowNo
                ElseIf SelectWindowNo = -1 AndAlso Me.selectBox >= 0 Then
                    ' Leaving every cell clears the focus and the ship card.
                    Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                        CallDispSHIPSTOCK(gr, Me.selectBox, False)
                        CallDispALLSell(gr)
                        DispShipCard(gr, -1)
                    End Using
                    Me.Display.Refresh()
                    Me.selectBox = -1
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Finishes a drag in buy mode. When the drag ends over a slot, the offer under selectBox
    ''' replaces whatever the slot held and fills it with as many units as fit. Dropping anywhere
    ''' else only ends the drag.
    ''' </summary>
    Private Sub DispSelect_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseUp

        If Me.buyMode = True Then

            If Me.selectPos >= 0 Then

                Dim totalnum As Integer
                Dim gb2 As CrewSlot
                Dim fg2 As CounterGroup
                Dim fg5 As GameLabels.RoomType
                Dim pers As ProfileRecord
                Dim fd3 As CounterGroup
                Dim StockNum As Integer

                Try

                    fg2 = CType(Me.shopGoods("ID" & CType(Me.selectBox, String)), CounterGroup)

                    gb2 = CType(Me.GoodsPopImg("ID" & CType(Me.selectPos, String)), CrewSlot)

                    fg5 = CType(gb2.Kind, GameLabels.RoomType)
                    pers = Painter.IslandCatalog.FindEnemy(fg2.Value3)

                    ' Fridge slots refuse goods with Morale 100; the drag ends and the slot is
                    ' left untouched.
                    If fg5 = GameLabels.RoomType.Fridge AndAlso pers.Morale = 100 Then
                        ShopPictureClick = False
                        Me.selectPos = -1
                        Me.Display.Cursor = Cursors.Default
                        Exit Sub

                    End If

                    totalnum = -1

                    ' The slot's current contents go back to their offer first, and totalnum keeps
                    ' that offer's key so its cell can be redrawn. If the slot already held the
                    ' same offer, those units count as remaining again for the refill.
                    If gb2.ShopIndex < 100 Then
                        fd3 = CType(shopGoods("ID" & CType(gb2.ShopIndex, String)), CounterGroup)
                        With fd3
                            .Value6 -= gb2.Quantity
                            gb2.ItemCode = 0
                            gb2.Quantity = 0
                            totalnum = gb2.ShopIndex
                            gb2.ShopIndex = 100
                        End With
                    End If

                    With gb2
                        ' StockNum starts as the number of units that fit by weight and is then
                        ' cut to the unreserved count. Capacity 500 with Value7 30 fits 16 units;
                        ' with 10 remaining, the slot gets 10.
                        StockNum = .Capacity \ fg2.Value7

                        If StockNum > fg2.Value4 - fg2.Value6 AndAlso .Capacity >= (fg2.Value4 - fg2.Value6) * fg2.Value7 Then
                            StockNum = fg2.Value4 - fg2.Value6
                        End If

                        ' When nothing fits or nothing remains, the slot stays empty after the
                        ' release above.
                        If StockNum > 0 Then
                            .ItemCode = fg2.Value3
                            .GoodsId = fg2.Value2
                            .Quantity = StockNum
                            fg2.Value6 += StockNum
                            .ShopIndex = fg2.Value1
                        End If
                    End With

                    ' Both the previous offer's cell and the dragged offer's cell are redrawn,
                    ' because both remaining counts changed.
                    Using gr As Graphics = Graphics.FromImage(Me.Display.Image)
                        If totalnum >= 0 Then
                            Call CallDispBuyShop(gr, totalnum)
                        End If
                        Call CallDispBuyShop(gr, fg2.Value1)
                        Call CallDispCargoSlots(gr, gb2.ShipId)
                        Call CurrentDispBuy(gr)
                    End Using
                    Me.Display.Refresh()         '//画像を更新
                Catch ex As Exception


                End Try
            End If


            ' These lines run whether or not the drop loaded anything, so every drag ends here;
            ' the Fridge refusal resets the same three values before it leaves.
            Me.ShopPictureClick = False
            Me.selectPos = -1
            Me.Display.Cursor = Cursors.Default

        End If
    End Sub

    ''' <summary>
    ''' Left empty; wheel input arrives through HandleMouseWheel.
    ''' </summary>
    Private Sub DispSelect_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseWheel

    End Sub

    ''' <summary>
    ''' Reset: repaints the whole screen from the background and clears every choice in the current
    ''' mode. In buy mode every slot is emptied and every offer's Value6 is set to 0; in sell mode
    ''' every SellCount is set to 0.
    ''' </summary>
    Private Sub ExitClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles InitLabel.MouseClick
        Using gr As Graphics = Graphics.FromImage(Me.Display.Image)

            gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 0, 0, New Rectangle(0, 0, Me.Display.Width, Me.Display.Height), GraphicsUnit.Pixel)

            Call Painter.DrawStatusBar(gr, "")

            If buyMode = True Then

                For Each gb1 As CrewSlot In GoodsPopImg
                    With gb1
                        ' Slots are emptied before the ship cards are drawn, so the cards show
                        ' them empty.
                        .Quantity = 0
                        .ShopIndex = 100
                        .ItemCode = 0
                    End With
                Next

                Dim gb3 As Collection
                gb3 = Painter.FleetState.GetVessels()

                For Each gb2 As CounterBlock In gb3
                    Call CallDispCargoSlots(gr, gb2.HitPoints)
                Next

                For Each fg2 As CounterGroup In shopGoods
                    ' Value6 is zeroed directly instead of per slot, which matches because every
                    ' slot was just emptied.
                    fg2.Value6 = 0
                    Call CallDispBuyShop(gr, fg2.Value1)
                Next
                CurrentDispBuy(gr)
            Else
                For Each fg4 As StockEntry In persons
                    fg4.SellCount = 0
                    CallDispSHIPSTOCK(gr, fg4.Index)
                Next

                CallDispALLSell(gr)
            End If

        End Using

        With Me.Display
            .Refresh()
        End With
    End Sub

    Private Sub ExitMouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles InitLabel.MouseEnter
        Me.InitLabel.ForeColor = Color.Gold
    End Sub

    Private Sub ExitMouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles InitLabel.MouseLeave
        Me.InitLabel.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' Marks every entry to sell its full HeldCount and repaints; the summary panel then decides
    ''' whether the total weight is within the island limit.
    ''' </summary>
    Private Sub lbALLSELL_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lbAllSell.MouseClick
        Using gr As Graphics = Graphics.FromImage(Me.Display.Image)

            gr.DrawImage(Painter.ImageStore.GetBitmap("商店街"), 0, 0, New Rectangle(0, 0, Me.Display.Width, Me.Display.Height), GraphicsUnit.Pixel)

            Call Painter.DrawStatusBar(gr, "")

            ' The label is hidden in buy mode, and this check leaves the buy collections untouched
            ' there as well.
            If Not buyMode Then
                For Each fg4 As StockEntry In persons
                    fg4.SellCount = fg4.HeldCount
                    CallDispSHIPSTOCK(gr, fg4.Index)
                Next

                CallDispALLSell(gr)
            End If

        End Using

        With Me.Display
            .Refresh()
        End With
    End Sub

    Private Sub lbAllsell_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles lbAllSell.MouseEnter
        Me.lbAllSell.ForeColor = Color.Gold
    End Sub

    Private Sub lbAllsell_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lbAllSell.MouseLeave
        Me.lbAllSell.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' Parameterless handler types for Closed and for the two events that bracket popups.
    ''' </summary>
    Public Delegate Sub ClosedHandler()
    Public Delegate Sub DialogOpeningHandler()
    Public Delegate Sub DialogClosedHandler()

End Class
