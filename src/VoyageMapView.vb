''' <summary>
''' Voyage-planning overlay drawn onto a PictureBox that covers the main picture: the constructor
''' builds the hidden display, two menu labels, a 500x300 chart box and an off-screen hit-test
''' bitmap, and Redraw must be called to paint and show it. Moving the mouse over the chart samples
''' the hit-test bitmap, matches the pixel colour to an island record and, for a new destination,
''' draws the route in red, sums its length, estimates travel turns from fleet speed and wind, and
''' paints an info box with previews. The field slctedi carries the hovered destination between
''' handlers: mouse moves set it, leaving the chart, a black pixel or an over-long route clear it,
''' and MouseUp commits it by running production and raising IslandSelected. The menu labels hide
''' the overlay and raise ReturnToPort or Stay.
''' </summary>
Public Class VoyageMapView
    ''' <summary>
    ''' Root overlay; its Image is the canvas for everything except the chart, and it stays hidden
    ''' and disabled until Redraw.
    ''' </summary>
    Private WithEvents Disp As PictureBox

    Private scr As PictureBox
    ''' <summary>
    ''' Child of Disp at (400,55), 500x300, with its own bitmap, so chart drawing never touches
    ''' Disp's canvas.
    ''' </summary>
    Private WithEvents pbMap As PictureBox

    ''' <summary>
    ''' Hit-test bitmap that is never shown; each pixel's colour, as six hex digits, is compared
    ''' with island ClassName values, and its size matches pbMap so mouse coordinates index it
    ''' directly.
    ''' </summary>
    Private mapi As Bitmap
    ''' <summary>
    ''' Two labels, indices 0 and 1, matching the Tag values the label handlers read back.
    ''' </summary>
    Private menu(1) As Label

    ''' <summary>
    ''' Island id currently offered as destination; 0 means none, and the current island is never
    ''' stored here.
    ''' </summary>
    Private slctedi As Integer

    Public Event ReturnToPort As ReturnToPortHandler
    Public Event [Exit] As ExitHandler
    Public Event Refresh As RefreshHandler
    Public Event IslandSelected As IslandSelectedHandler
    Public Event Stay As StayHandler

    ''' <summary>
    ''' Paints two strips at y=325 and y=385: each first restores the background patch (the source
    ''' rectangle sits at the destination coordinates, so the patch lines up), then adds one 60px
    ''' slot per item; with isid of 0 or less both strips are only cleared.
    ''' </summary>
    Private Sub DrawShip(ByRef g As Graphics, isid As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim w As Integer
        Dim rct As Rectangle

        ' Despite the names, w is the top edge of the first strip and y is the horizontal step
        ' between slots, so the first strip spans 5 slots (300px) and the second 13 (780px).
        w = 325
        x = 20
        y = 60

        rct = New Rectangle(x, w, y * 5, 50)
        g.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), x, w, rct, GraphicsUnit.Pixel)

        rct = New Rectangle(x, w + 60, y * 13, 56)
        g.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), x, w + 60, rct, GraphicsUnit.Pixel)

        If isid > 0 Then
            Dim clm As Collection
            Dim sccl As Collection
            Dim i As Integer
            Dim atr As CounterGroup
            Dim tx As Integer, ty As Integer

            clm = Painter.WorldState.GetRankedTargets(isid)
            i = 0
            ' i is a zero-based slot index here; the third ranked target lands at x = 20 + 60*2 =
            ' 140.
            For Each sc As PairStats In clm
                g.DrawImage(Painter.ImageStore.GetBitmap("h" & sc.LeftValue), x + y * i, w, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                i += 1
            Next

            sccl = Painter.WorldState.BuildActiveOffers(isid, True)
            '船表示
            If sccl.Count > 0 Then
                ' The offer collection is indexed from 1, hence the (i - 1) in the slot position;
                ' a 56px frame is drawn first and the 50px icon is inset 3px inside it.
                For i = 1 To sccl.Count
                    atr = sccl(i)

                    tx = x + (i - 1) * y
                    ty = w + 60
                    g.DrawImage(Painter.ImageStore.GetBitmap("枠特産品"), tx, ty, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    g.DrawImage(Painter.ImageStore.GetBitmap(Painter.WorldState.FormatTurnCode(atr.Value3)), tx + 3, ty + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                Next i
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clears the chart bitmap by copying the background region that lies under pbMap, then lays
    ''' the chart over it; MouseMove repeats these two steps inline before drawing routes.
    ''' </summary>
    Private Sub DrawMap()

        Using pg As Graphics = Graphics.FromImage(pbMap.Image)
            pg.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), 0, 0, New Rectangle(pbMap.Left, pbMap.Top, 500, 300), GraphicsUnit.Pixel)
            pg.DrawImage(Painter.ImageStore.GetBitmap("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
        End Using
    End Sub

    ''' <summary>
    ''' Repaints the island panel at (20,55) for the hovered destination, falling back to the
    ''' current island when nothing is selected.
    ''' </summary>
    Private Sub HighlightShipOnMap()
        Dim i As Integer
        i = Painter.CompanyState.CurrentIsland
        If slctedi > 0 Then
            i = slctedi
        End If

        Using pg As Graphics = Graphics.FromImage(Disp.Image)
            Painter.DrawIslandPanel(pg, i, 20, 55, "埠頭")
        End Using

        Disp.Refresh()
    End Sub

    ''' <summary>
    ''' One card per vessel, 210px apart from (40,450), in the order FleetState reports; isid goes
    ''' to each card so it reflects the island being previewed.
    ''' </summary>
    Private Sub DrawFleetCards(ByRef g As Graphics, isid As Integer)
        Dim x As Integer = 40
        Dim y As Integer = 450

        If Painter.FleetState.GetVesselCount() > 0 Then
            Dim i As Integer
            For i = 1 To Painter.FleetState.GetVesselCount()
                Painter.DrawShipCard(g, Painter.FleetState.GetVesselIdAtOrder(i), x + 210 * (i - 1), y, 0, "埠頭", Nothing, isid, Nothing)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lists request summaries to the right of the chart: with pbMap at (400,55) and 500 wide, x =
    ''' 920, y = 205 and w = 1120 - 920 - 20 = 180.
    ''' </summary>
    Private Sub DrawEventList(ByRef g As Graphics)
        Dim lst As ArrayList
        Dim h As Integer
        Dim x As Integer = pbMap.Left + pbMap.Width + 20
        Dim y As Integer = pbMap.Top + 140 + 10
        Dim w As Integer = 1120 - x - 20
        h = 24

        lst = Painter.WorldState.BuildRequestSummaries()
        If lst.Count > 0 Then
            Dim cnt As Integer = lst.Count
            ' Seven rows of 30px from y=205 end at 415, above the fleet cards at 450.
            If cnt > 7 Then
                cnt = 7
            End If
            Dim rw As Row
            Dim i As Integer
            For i = 1 To cnt
                rw = lst(i - 1)
                ' Each row gets a 24px darkened band; the first two texts take its upper and lower
                ' 12px halves.
                CommonUtils.OverlayColorOnGraphics(g, New Point(x, y + (i - 1) * 30), New Size(w, h), Color.Black, 50)

                Dim txt As String
                txt = rw.GetText(0)
                CommonUtils.DrawText(g, txt, Painter.SmallFont, New RectangleF(x, y + (i - 1) * 30, w, 12), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                rw.SetText(0, txt)

                txt = rw.GetText(1)
                CommonUtils.DrawText(g, txt, Painter.SmallFont, New RectangleF(x, y + (i - 1) * 30 + 12, w, 12), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                rw.SetText(1, txt)

                ' The third column shares the second line's band but is right-aligned, with a
                ' "turn" suffix.
                txt = rw.GetText(2) & "turn"
                CommonUtils.DrawText(g, txt, Painter.SmallFont, New RectangleF(x, y + (i - 1) * 30 + 12, w, 12), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Full repaint: the background goes first because it wipes the canvas, panels follow, the
    ''' chart is drawn into its own bitmap, and only then is the overlay shown and enabled.
    ''' </summary>
    Public Sub Redraw()
        Using pg As Graphics = Graphics.FromImage(Disp.Image)
            pg.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
            Painter.DrawStatusBar(pg, "")
            Painter.DrawIslandPanel(pg, Painter.CompanyState.CurrentIsland, 20, 55, "")
            Me.DrawFleetCards(pg, Painter.CompanyState.CurrentIsland)
            Me.DrawEventList(pg)
        End Using

        DrawMap()

        With Disp
            .Refresh()
            .BringToFront()
            .Enabled = True
            .Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Disp takes mainPic's size and is filled with a placeholder bitmap, then added as mainPic's
    ''' child; it stays hidden until Redraw.
    ''' </summary>
    Public Sub New(ByRef mainPic As PictureBox)
        Disp = New PictureBox()

        Dim bmp As Bitmap
        bmp = CommonUtils.CreateBitmap(mainPic.Width, mainPic.Height)
        Using pg As Graphics = Graphics.FromImage(bmp)
            pg.DrawImage(Painter.ImageStore.GetBitmap("編成"), 0, 0, New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)

        End Using

        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(mainPic.Width, mainPic.Height)

            .Image = bmp

            .Enabled = False
            .Visible = False
        End With
        mainPic.Controls.Add(Disp)


        ' Label 0 sits at (20,600) and label 1 at (1000,600); mx and s are parallel to the menu
        ' array, and Tag keeps the index for the handlers.
        Dim my As Integer = 600
        With menu
            Dim mx() As Integer = {20, 1000}
            Dim cw As Integer = 100
            Dim s() As String = {"港に戻る", "滞在する"}
            For ir As Integer = 0 To .Count - 1
                menu(ir) = New Label
                With menu(ir)
                    .Location = New Point(mx(ir), my)
                    .Size = New Size(cw, 28)
                    .TextAlign = ContentAlignment.MiddleCenter
                    .ForeColor = Color.White
                    .BackColor = Color.Transparent
                    .Font = Painter.BoldTitleFont
                    .Text = s(ir)
                    .Tag = ir
                    AddHandler .MouseEnter, AddressOf 上に
                    AddHandler .MouseLeave, AddressOf 降
                    AddHandler .MouseClick, AddressOf 選択
                End With
                Disp.Controls.Add(menu(ir))
            Next
        End With

        Dim tbmp As Bitmap

        pbMap = New PictureBox
        With pbMap
            .Location = New Point(400, 55)
            .Size = New Size(500, 300)
            tbmp = New Bitmap(.Width, .Height)
            tbmp.SetResolution(96.012, 96.012)
            .Image = tbmp
            .Visible = True
            .Enabled = True
        End With
        Disp.Controls.Add(pbMap)

        ' Built once; later hovers only read pixels from it.
        mapi = New Bitmap(500, 300)
        Using g As Graphics = Graphics.FromImage(mapi)
            g.DrawImage(Painter.ImageStore.GetBitmap("海図判定用"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
        End Using

    End Sub

    Private Sub 上に(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim i As Integer
        ' Tag holds the boxed index set in the constructor, converted back to Integer.
        i = DirectCast(sender, Label).Tag
        menu(i).ForeColor = Color.Gold
    End Sub
    Private Sub 降(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim i As Integer
        i = DirectCast(sender, Label).Tag
        menu(i).ForeColor = Color.White
    End Sub
    ''' <summary>
    ''' Hides the overlay before raising, so handlers can show another screen; tags other than 0 and
    ''' 1 do nothing but hide it.
    ''' </summary>
    Private Sub 選択(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim i As Integer
        i = DirectCast(sender, Label).Tag
        Disp.Visible = False
        Select Case i
            Case 0
                RaiseEvent ReturnToPort()
            Case 1
                RaiseEvent Stay()
        End Select


    End Sub

    Private Sub pbMap_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbMap.MouseEnter
        pbMap.Focus()
    End Sub
    ''' <summary>
    ''' Leaving the chart drops the pending destination so it is not carried over.
    ''' </summary>
    Private Sub pbMap_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbMap.MouseLeave
        slctedi = 0
    End Sub

    Private Sub pbMap_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pbMap.MouseMove
        Dim bsh As System.Drawing.Color
        ' GetPixel throws for coordinates outside the bitmap, so those positions just clear the
        ' selection.
        If e.X < 0 OrElse e.Y < 0 OrElse e.X >= mapi.Width OrElse e.Y >= mapi.Height Then
            slctedi = 0
            Exit Sub
        End If
        bsh = mapi.GetPixel(e.X, e.Y)

        Dim COLL As Collection = Painter.IslandCatalog.WeaponList()
        Dim colo As String

        ' Example: R=255, G=128, B=0 gives "FF8000", matched as a string against ClassName.
        colo = String.Format("{0:X2}{1:X2}{2:X2}", bsh.R, bsh.G, bsh.B)

        Dim GetSea As Boolean
        GetSea = False

        Dim rct As Rectangle
        ' Info box, 180x140, right of the chart at (920,55).
        Dim plcn As New Point(pbMap.Left + pbMap.Width + 20, pbMap.Top)
        rct.Location = plcn
        rct.Size = New Size(180, 140)
        ' The first matching record wins. A new island other than the current one is selected and
        ' triggers a repaint; re-hovering the already selected island leaves GetSea False, so
        ' nothing is redrawn; the current island clears the selection. An unmatched non-black
        ' colour changes nothing.
        For Each adon As UnitRecord2 In COLL
            If adon.ClassName = colo Then '海の色判定
                If slctedi <> adon.UnitId AndAlso adon.UnitId <> Painter.CompanyState.CurrentIsland Then
                    slctedi = adon.UnitId
                    GetSea = True
                ElseIf adon.UnitId = Painter.CompanyState.CurrentIsland Then
                    slctedi = 0 '選択解除
                End If
                Exit For
            End If
        Next

        If GetSea Then
            Dim tempsltedi As Integer = slctedi
            Dim nowislnd As Integer = Painter.CompanyState.CurrentIsland
            ' Route records are matched with the lower id in First: with current 5 and hover 8 the
            ' pair becomes (5,8), while hover 3 keeps (3,5).
            If tempsltedi > nowislnd Then '入れ替え
                tempsltedi = Painter.CompanyState.CurrentIsland
                nowislnd = slctedi
            End If

            Dim 航路一覧 As Collection = Painter.IslandCatalog.TextList()
            Dim starti As Point = New Point(-1, -1)
            Dim endi As Point = New Point(0, 0)
            Dim distance As Integer = 0
            Dim patrpoi As Point

            Using pg As Graphics = Graphics.FromImage(pbMap.Image)
                pg.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), 0, 0, New Rectangle(pbMap.Left, pbMap.Top, 500, 300), GraphicsUnit.Pixel)
                pg.DrawImage(Painter.ImageStore.GetBitmap("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
                ' Matching points are taken in collection order; the first sets the start, each
                ' later one adds its straight-line length in world units (rounded to Integer at
                ' each addition) and draws a red segment in chart pixels via (X-200)\10,
                ' (Y-100)\10, so (1200,700) maps to (100,60).
                For Each sbp As FiveFieldRecord In 航路一覧
                    If sbp.First = tempsltedi AndAlso sbp.Second = nowislnd Then
                        If starti.X >= 0 Then
                            distance += Math.Sqrt((Math.Pow(Math.Abs(patrpoi.X - sbp.Fourth), 2)) + (Math.Pow(Math.Abs(patrpoi.Y - sbp.Fifth), 2)))
                            patrpoi.X = sbp.Fourth
                            patrpoi.Y = sbp.Fifth
                            endi.X = (sbp.Fourth - 200) \ 10
                            endi.Y = (sbp.Fifth - 100) \ 10

                            pg.DrawLine(Pens.Red, starti, endi)
                            starti = endi
                        Else
                            starti.X = (sbp.Fourth - 200) \ 10
                            starti.Y = (sbp.Fifth - 100) \ 10
                            patrpoi.X = sbp.Fourth
                            patrpoi.Y = sbp.Fifth
                        End If
                    End If
                Next
                ' The info marker position goes through a chain of lookups from Gold; the same
                ' world-to-chart conversion is shifted by (-20,-40) so the 40px icon is centred
                ' horizontally and sits above the point.
                If Painter.WorldState.Gold > 0 Then '情報マークの描画
                    Dim buf As EventRecord
                    Dim bufsat As ExtendedCounters
                    Dim bufpoi As UnitRecord2
                    Dim x As Integer, y As Integer
                    buf = Painter.IslandCatalog.FindMount(Painter.WorldState.Gold)
                    bufsat = Painter.WorldState.FindSlot(buf.StartDay)
                    bufpoi = Painter.IslandCatalog.FindWeapon(bufsat.Value2)
                    x = (bufpoi.Strength - 200) \ 10 - 20
                    y = (bufpoi.Intellect - 100) \ 10 - 40

                    pg.DrawImage(Painter.ImageStore.GetBitmap("info"), x, y, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
                End If

            End Using


            pbMap.Refresh()
            HighlightShipOnMap()


            Dim spead As Integer
            Dim buftusn As ProfileCounters
            Dim wind As GameLabels.WindKind

            ' Fleet speed is the slowest vessel's level, adjusted by the destination's wind read
            ' from its counters.
            spead = Painter.FleetState.GetLowestVesselLevel()

            buftusn = Painter.WorldState.GetCounters(slctedi)
            wind = CType(buftusn.Value6, GameLabels.WindKind)

            spead = Painter.FleetState.AdjustByDirection(spead, wind)

            Dim tim As Integer
            ' Rounds up: distance 250 at speed 12 gives 20 remainder 10, so 21 turns, and days =
            ' Ceiling(21/12) = 2.
            tim = distance \ spead
            If distance Mod spead > 0 Then
                tim += 1
            End If

            Dim hizu As Integer
            hizu = Math.Ceiling(tim / 12)

            Dim buso As Integer

            buso = slctedi

            Dim txtSet As Collection
            txtSet = New Collection()
            Painter.AddTextItem(txtSet, "航行距離 " & distance, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
            Painter.AddTextItem(txtSet, "船団速度 " & spead & "ノット", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
            Painter.AddTextItem(txtSet, "航行日数 " & hizu & "日", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
            Painter.AddTextItem(txtSet, Painter.Labels.WindKindLabel(wind), -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)

            Dim tmpatr As New GraphicsHelpers.TextLine
            With tmpatr
                .Template = "波　valuem"
                .NumericValue = buftusn.Value7
                ' Waves above 4 are red, 3–4 orange and 1–2 green; 0 or less leaves the colour
                ' unset.
                If .NumericValue > 4 Then
                    .ValueColorHex = "ff0000"
                ElseIf .NumericValue > 2 Then
                    .ValueColorHex = "ffa500"
                ElseIf .NumericValue > 0 Then
                    .ValueColorHex = "00ff00"
                End If
            End With
            txtSet.Add(tmpatr)

            ' Thresholds on turns: 80 or fewer shows no colour, then green up to 90, orange up to
            ' 110 and red up to 130; beyond that the route is impossible and the selection is
            ' cleared so MouseUp cannot commit it.
            Select Case tim
                Case Is <= 80
                    Painter.AddTextItem(txtSet, "到着予想　確実", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                Case Is <= 90
                    Painter.AddTextItem(txtSet, "到着予想　小遅延", -10000, "00ff00", "", 0, 0, 300, 20, StringAlignment.Near)
                Case Is <= 110
                    Painter.AddTextItem(txtSet, "到着予想　中遅延", -10000, "ffa500", "", 0, 0, 300, 20, StringAlignment.Near)
                Case Is <= 130
                    Painter.AddTextItem(txtSet, "到着予想　大遅延", -10000, "ff0000", "", 0, 0, 300, 20, StringAlignment.Near)
                Case Else
                    Painter.AddTextItem(txtSet, "航行不可", -10000, "ff0000", "", 0, 0, 300, 20, StringAlignment.Near)
                    slctedi = 0 '選択解除
            End Select
            ' Only a warning line; the selection stays set even with no vessels.
            If Painter.FleetState.GetVesselCount() = 0 Then
                Painter.AddTextItem(txtSet, "船がありません", -10000, "ff0000", "", 0, 0, 300, 20, StringAlignment.Near)
            End If

            ' At most seven lines (four fixed, wave, arrival, optional no-ship) at 20px each make
            ' 140px, exactly the box height.
            Using pg As Graphics = Graphics.FromImage(Disp.Image)
                pg.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), rct.Left, rct.Top, rct, GraphicsUnit.Pixel)

                Call CommonUtils.OverlayColorOnGraphics(pg, rct.Location, rct.Size, Color.Black, 30)

                Dim cnt As Integer = 0
                For Each stt As GraphicsHelpers.TextLine In txtSet
                    With stt
                        GraphicsHelpers.DrawRichText(pg, .GetDisplayText(), Painter.MediumFont, .GetBoundsAt(rct.Left + 2, rct.Top + 2 + cnt * 20), .GetColor(), StringAlignment.Near, True)
                    End With
                    cnt += 1
                Next


                ' buso was captured before the Select Case could clear slctedi, so an impossible
                ' destination is still previewed.
                DrawFleetCards(pg, buso)

                DrawShip(pg, buso)

                Call CommonUtils.DrawBorder(pg, rct, 1, Color.Gold)
            End Using
            Disp.Refresh()
        ElseIf Not GetSea AndAlso colo = "000000" Then '範囲外だった場合
            Using pg As Graphics = Graphics.FromImage(pbMap.Image)
                pg.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), 0, 0, New Rectangle(pbMap.Left, pbMap.Top, 500, 300), GraphicsUnit.Pixel)
                pg.DrawImage(Painter.ImageStore.GetBitmap("海図"), 0, 0, New Rectangle(0, 0, 500, 300), GraphicsUnit.Pixel)
                If Painter.WorldState.Gold > 0 Then '情報マークの描画
                    Dim buf As EventRecord
                    Dim bufsat As ExtendedCounters
                    Dim bufpoi As UnitRecord2
                    Dim x As Integer, y As Integer
                    buf = Painter.IslandCatalog.FindMount(Painter.WorldState.Gold)
                    bufsat = Painter.WorldState.FindSlot(buf.StartDay)
                    bufpoi = Painter.IslandCatalog.FindWeapon(bufsat.Value2)
                    x = (bufpoi.Strength - 200) \ 10 - 20
                    y = (bufpoi.Intellect - 100) \ 10 - 40

                    pg.DrawImage(Painter.ImageStore.GetBitmap("info"), x, y, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
                End If
            End Using
            Using pg As Graphics = Graphics.FromImage(Disp.Image)
                pg.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), rct.Left, rct.Top, rct, GraphicsUnit.Pixel)

                DrawFleetCards(pg, Painter.CompanyState.CurrentIsland)

                DrawShip(pg, Painter.CompanyState.CurrentIsland)

            End Using

            Disp.Refresh()
            slctedi = 0 '選択解除
            pbMap.Refresh()

            HighlightShipOnMap()
            Disp.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Bound to MouseUp; it commits only while a destination is held, and since slctedi never holds
    ''' the current island, the island passed on always differs from it.
    ''' </summary>
    Private Sub pbMap_Click(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pbMap.MouseUp
        If slctedi > 0 Then
            Dim Islnd As Boolean = True
            Dim sbp As Integer = slctedi
            If Islnd Then
                Disp.Visible = False
                Disp.Enabled = False
                Painter.FleetState.RunProduction(sbp)
                RaiseEvent IslandSelected(sbp)
            End If
        End If
    End Sub

    Public Delegate Sub ReturnToPortHandler()
    Public Delegate Sub ExitHandler()
    Public Delegate Sub RefreshHandler()
    Public Delegate Sub StayHandler()
    ''' <summary>
    ''' Receives the chosen destination island id.
    ''' </summary>
    Public Delegate Sub IslandSelectedHandler(NextIsland As Integer)

End Class
