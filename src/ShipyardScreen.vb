''' <summary>
''' 造船所
''' </summary>
Partial Public Class ShipyardScreen
    Inherits ChoiceOverlay


#Region "フィールドとプロパティ"

    ''' <summary>修理ボタンのON/OFFフラグ</summary>
    Private shipSelected As Boolean()
    ''' <summary>修理等のセレクトボタン</summary>
    Private shipButtons As PictureBox()
    ''' <summary>船体画像</summary>
    Private hullPictures As PictureBox()

    ''' <summary>船体スクロールの表示中フラグ</summary>
    Private isHullScrollShown As Boolean
    ''' <summary>スクロール表示中の船</summary>
    Private scrollShipIndex As Integer
    ''' <summary>船体画像描画開始座標</summary>
    Private Const HullDrawLeft As Integer = 210
    ''' <summary>船体画像描画開始座標</summary>
    Private Const HullDrawTop As Integer = 55
    ''' <summary>船室の配置情報</summary>
    Private cabinEntries As Collection = Nothing
    ''' <summary>現在選択されている番号</summary>
    Private selectedCabinId As Integer
    ''' <summary>現在の船所属パーティ</summary>
    Private currentPartyId As Integer
    ''' <summary>船一覧系</summary>
    Private WithEvents cList As GraphicalGrid
    ''' <summary>名前変更</summary>
    Private WithEvents lbShipNameChange As HoverLabel
    ''' <summary>現金の表示用</summary>
    Private lbMoney As Label
    ''' <summary>所持金</summary>
    Private money As Integer
    ''' <summary>現在行われている契約状態</summary>
    Private currentAction As GameLabels.ActionKind



    ''' <summary>船の情報をクリック。情報によって処理が大きく分岐する</summary>
    Private WithEvents Disp2 As PictureBox
    ''' <summary>船室の位置に対して現在のパーティ番号を返す</summary>
    Public Default ReadOnly Property CabinParty(ByVal cabinId As Integer) As Integer
        Get
            ' Searches the cabin entries in order and returns the Work value of the first entry
            ' whose SlotNo matches. It returns 0 when no entries have been built yet or when no
            ' slot matches. Because this is the Default property, Me(id) in Disp2_MouseClick reads
            ' through it.
            Dim result As Integer = 0
            If Not IsNothing(cabinEntries) Then
                For Each entry As CabinEntry In cabinEntries
                    With entry
                        If .SlotNo = cabinId Then
                            result = .Work
                            Exit For
                        End If
                    End With
                Next
            End If
            Return result
        End Get
    End Property
    ''' <summary>船の位置に対して変更先パーティ番号を返す</summary>
    Private ReadOnly Property TargetParty(ByVal cabinId As Integer) As Integer
        Get
            ' Uses the same first-match search as CabinParty, but reads NewWork, the pending value
            ' staged by SetTargetParty. It returns 0 when no entries are loaded or no slot
            ' matches, so 0 doubles as "nothing staged".
            Dim result As Integer = 0
            If Not IsNothing(cabinEntries) Then
                For Each entry As CabinEntry In cabinEntries
                    With entry
                        If .SlotNo = cabinId Then
                            result = .NewWork
                            Exit For
                        End If
                    End With
                Next
            End If
            Return result
        End Get
    End Property
    ''' <summary>選択されたパーティ位置に対して、変更先パーティ番号を設定する</summary>
    Private Sub SetTargetParty(ByVal cabinId As Integer, ByVal partyId As Integer)
        ' Stages the new value on the first entry with a matching SlotNo and does nothing when the
        ' entries are missing or no slot matches. Nothing reaches FleetState until the Change
        ' branch of ExecuteAction commits each staged NewWork.
        If Not IsNothing(cabinEntries) Then
            For Each entry As CabinEntry In cabinEntries
                With entry
                    If .SlotNo = cabinId Then
                        .NewWork = partyId
                        Exit For
                    End If
                End With
            Next
        End If
    End Sub


    ''' <summary>画像の読み込み</summary>
    Private Sub RefreshButtons()
        ' Repaints the five ship buttons from shipSelected, so call it after any change to the
        ' flags or the buttons show a stale selection.
        Painter.RefreshShipCards(shipButtons, DisplayBox, shipSelected)
    End Sub
    ''' <summary>変数の初期化、ボタン表示の更新</summary>
    Private Sub ResetState()
        Dim i As Integer
        ' Clears every selection flag and hides all hull pictures, so nothing chosen in the
        ' previous mode carries into the new one.
        For i = 0 To shipSelected.Count - 1
            shipSelected(i) = False
        Next
        For i = 0 To hullPictures.Count - 1
            hullPictures(i).Visible = False
        Next

        ' These controls are used only by Purchase; that branch shows them again only when the
        ' list of purchasable ships is non-empty.
        cList.Visible = False
        lbMoney.Visible = False
        lbShipNameChange.Visible = False

        ' money holds the id returned by PickUnassignedHarborId, which is later passed to
        ' DeployVessel; 0 means no id has been picked.
        money = 0
        Select Case currentAction
            Case GameLabels.ActionKind.Repair
                SetConfirmButtonText("修理する")

                ' Repair preselects each ship whose catalog Evade exceeds its Score, which is
                ' exactly the set with a positive repair cost. Button index i maps to fleet order
                ' i+1. For example, Evade 100 and Score 70 selects the ship at a cost of 30.
                For i = 0 To shipSelected.Count - 1
                    If Painter.FleetState.HasVesselAtOrder(i + 1) Then
                        Dim s As CounterBlock = Painter.FleetState.GetVesselByOrder(i + 1)
                        Dim b As RecordEntry = Painter.IslandCatalog.FindMap(s.Attack)
                        If b.Evade > s.Score Then
                            shipSelected(i) = True
                        End If
                    End If
                Next
            Case GameLabels.ActionKind.Purchase
                SetConfirmButtonText("購入する")

                ' When no rows come back, the grid and both labels stay hidden and money stays 0.
                ' The confirm button is then governed only by the grid's checked-row test in
                ' RedrawScreen.
                Dim sList As ArrayList = Painter.FleetState.BuildVesselRows(currentPartyId)
                If sList.Count > 0 Then
                    cList.LoadGrid(Painter.LocalText.GetGroupHeaders("購入可能船"), sList, True)
                    cList.Visible = True
                    lbMoney.Visible = True
                    lbShipNameChange.Visible = True
                    money = Painter.FleetState.PickUnassignedHarborId()
                    lbMoney.Text = Painter.FleetState.GetHarborLabel(money)
                End If
            Case GameLabels.ActionKind.Sell
                SetConfirmButtonText("売却する")

            Case GameLabels.ActionKind.Change
                SetConfirmButtonText("変更する")

                ' -1 means no ship has been chosen yet. RedrawScreen draws no card and keeps
                ' confirm disabled until a ship button is clicked.
                isHullScrollShown = False
                scrollShipIndex = -1
        End Select
    End Sub
    ''' <summary>修理に必要な費用を計算する</summary>
    Private Function CalcRepairCost() As Integer
        ' Sums Evade minus Score over the selected ships. Repair selection requires Evade > Score,
        ' so each term is positive. For example, two ships with gaps of 30 and 15 give 45.
        Dim price As Integer = 0
        For i As Integer = 0 To shipSelected.Count - 1
            If shipSelected(i) = True Then
                Dim s1 As CounterBlock = Painter.FleetState.GetVesselByOrder(i + 1)
                Dim b1 As RecordEntry = Painter.IslandCatalog.FindMap(s1.Attack)
                price += b1.Evade - s1.Score
            End If
        Next
        Return price

    End Function


    ''' <summary>画面を描き直し、契約状態に応じて金額を表示して確定ボタンを切り替える</summary>
    Private Sub RedrawScreen()
        ' The background is redrawn first to erase text and cards from the previous pass. Each
        ' mode then draws onto DisplayBox.Image and decides whether confirm is allowed.
        RenderBackground()
        Dim canExecute As Boolean = False
        Using g As Graphics = Graphics.FromImage(DisplayBox.Image)
            Select Case currentAction
                Case GameLabels.ActionKind.Repair
                    Dim cost As Integer = CalcRepairCost()
                    ' The raw cost is shown after ToCapacityUnits. ExecuteAction charges the same
                    ' converted amount, so the figure shown matches the gold removed.
                    CommonUtils.DrawText(g, "修理費 " & Painter.FleetState.ToCapacityUnits(cost) & "J", Painter.MediumFont, New RectangleF(HullDrawLeft, HullDrawTop, 400, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    canExecute = cost > 0
                Case GameLabels.ActionKind.Purchase
                    ' Purchase is allowed only while the grid's checked row really is checked.
                    ' cList_RowSelected calls back into this method to re-evaluate it.
                    canExecute = cList.IsRowChecked(cList.CheckedRowIndex)
                Case GameLabels.ActionKind.Sell
                    Dim price As Integer = 0
                    ' Uses the same CalculateCargoCapacity sum as the Sell branch of
                    ' ExecuteAction, so the figure shown equals what is credited. Confirm turns on
                    ' as soon as one ship is selected, even if the total is 0.
                    For i As Integer = 0 To shipSelected.Count - 1
                        If shipSelected(i) Then
                            price += Painter.FleetState.CalculateCargoCapacity(Painter.FleetState.GetVesselIdAtOrder(i + 1))
                            canExecute = True
                        End If
                    Next
                    ' The amount is drawn 160 px below the origin, beneath the 200x150 area where
                    ' ShipButton_MouseEnter draws the hovered ship card in Sell mode.
                    CommonUtils.DrawText(g, "売却額 " & price & "J", Painter.MediumFont, New RectangleF(HullDrawLeft, HullDrawTop + 160, 400, 22), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Case GameLabels.ActionKind.Change
                    If scrollShipIndex >= 0 Then
                        ' Draws the chosen ship's card at the same origin used to build
                        ' cabinEntries, passing selectedCabinId as maintained by Disp2_MouseMove.
                        ' Confirm is enabled once a ship is chosen, even if no cabin has a staged
                        ' change.
                        Painter.DrawShipCard(g, Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1), HullDrawLeft, HullDrawTop, selectedCabinId)
                        canExecute = True
                    End If
            End Select
        End Using
        ' Confirm state is set after the Graphics is disposed; Refresh then pushes the edited
        ' image to the screen.
        SetConfirmEnabled(canExecute)
        DisplayBox.Refresh()
    End Sub

    ''' <summary>処理の初期化</summary>
    ''' <param name="action">契約状態</param>
    ''' <param name="partyId">割り込みがある場合、対象パーティのID</param>
    Public Sub BeginMode(ByVal action As GameLabels.ActionKind, Optional ByVal partyId As Integer = 0)
        ' Order matters here. ResetState branches on currentAction and currentPartyId, so they
        ' must be set first. RefreshButtons needs the flags that ResetState sets, and RedrawScreen
        ' comes last.
        ShowBackdrop(True)
        currentAction = action
        currentPartyId = partyId
        ResetState()
        RefreshButtons()
        RedrawScreen()
    End Sub
#End Region


#Region "初期化処理"

    ''' <summary>初期化</summary>
    Public Sub New(ByVal pct As PictureBox)
        ' Allocates five ship slots, via flag and button arrays with upper bound 4, and four hull
        ' pictures, via an array with upper bound 3.
        MyBase.New(pct, "造船所", True, "変更する", False)
        shipSelected = New Boolean(4) {}
        shipButtons = New PictureBox(4) {}
        hullPictures = New PictureBox(3) {}


        ' With heroLen = 1, i Mod heroLen is always 0, giving a single column at x = 20, and y =
        ' 55 + 60 * i. For example, i = 2 gives (20, 175); the five buttons sit at y 55, 115, 175,
        ' 235 and 295.
        Dim heroLen As Integer = 1
        Dim pcWidth As Integer = 170
        Dim pcHeight As Integer = 50
        Dim pcMargin As Integer = 10
        Dim pcMarginTop As Integer = 20
        Dim pcAdjustHeight As Integer = 55

        ' Each button starts with a plain pink bitmap until RefreshButtons paints the real ship
        ' cards.
        Dim b(shipButtons.Count - 1) As Bitmap
        For i As Integer = 0 To shipButtons.Count - 1
            b(i) = CommonUtils.CreateBitmap(pcWidth, pcHeight)
            Using newCanvas As Graphics = Graphics.FromImage(b(i))
                newCanvas.FillRectangle(Brushes.Pink, New Rectangle(0, 0, pcWidth, pcHeight))
            End Using
            shipButtons(i) = New PictureBox
            With shipButtons(i)
                .Location = New Point(pcMarginTop + (i Mod heroLen) * pcWidth + (i Mod heroLen) * pcMargin, pcAdjustHeight + (pcHeight + pcMargin) * (i \ heroLen))
                .Size = New Size(pcWidth, pcHeight)
                .Image = b(i)
                .Visible = True
                ' The Tag index is what every handler reads to address shipSelected and fleet
                ' order i+1.
                .Tag = i
                AddHandler .MouseEnter, AddressOf ShipButton_MouseEnter
                AddHandler .MouseLeave, AddressOf ShipButton_MouseLeave
                AddHandler .MouseClick, AddressOf ShipButton_MouseClick
            End With
            DisplayBox.Controls.Add(shipButtons(i))

        Next


        ' Hull pictures form one row at y 225 with a 76 px step, i = 56 + 20, so they start at x
        ' 210, 286, 362 and 438.
        Dim forUpgrade_Left As Integer = 210
        Dim forUpgrade_Top As Integer = 225


        Dim picSize As Integer = 56
        Dim marginTop As Integer = 20

        For i As Integer = 0 To hullPictures.Count - 1
            hullPictures(i) = New PictureBox
            With hullPictures(i)
                .Image = CommonUtils.CreateBitmap(picSize, picSize)
                .Location = New Point(forUpgrade_Left + (picSize + marginTop) * i, forUpgrade_Top)
                .Size = New Size(picSize, picSize)
                .Tag = i
                ' They stay hidden until a ship is chosen in Change mode, and
                ' ShipButton_MouseClick then shows only as many as the catalog allows.
                .Visible = False
                AddHandler .MouseEnter, AddressOf HullPicture_MouseEnter
                AddHandler .MouseLeave, AddressOf HullPicture_MouseLeave
                AddHandler .MouseClick, AddressOf HullPicture_MouseClick
            End With
            DisplayBox.Controls.Add(hullPictures(i))
        Next

        ' The grid uses the same origin as the drawn repair text and cards and shares
        ' DisplayBox.Image. It is made visible only in Purchase mode.
        cList = New GraphicalGrid(New Point(HullDrawLeft, HullDrawTop), DisplayBox.Image, False)

        With cList

            .IsLocked = False
            .LiveUpdate = False
            .RowHeight = 21
            .VisibleRows = 21
            .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
            .Visible = False
        End With
        DisplayBox.Controls.Add(cList)

        lbMoney = New Label
        With lbMoney
            .Location = New Point(620, 380)
            .Size = New Size(200, 22)
            .Font = Painter.MediumFont
            .ForeColor = Color.White
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleRight
            .Visible = True
        End With
        DisplayBox.Controls.Add(lbMoney)

        lbShipNameChange = New HoverLabel()
        With lbShipNameChange
            .Size = New Size(80, 22)
            ' Positioned from lbMoney's bounds, 20 px to its right, so moving lbMoney moves this
            ' label too.
            .Location = New Point(lbMoney.Left + lbMoney.Width + 20, lbMoney.Top)
            .Font = Painter.MediumFont
            .BackColor = Color.Transparent
            .Visible = False
            .Text = "名前変更"
        End With
        DisplayBox.Controls.Add(lbShipNameChange)

        ' Disp2 refers to the base DisplayBox so that the Handles clauses below can attach mouse
        ' handlers to it.
        Disp2 = MyBase.DisplayBox


    End Sub

#End Region


#Region "インターフェイスに内包したコントロールに対する処理"


#End Region


#Region "パーティ(船)に対するマウス処理"

    Private Sub HullPicture_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer = DirectCast(sender, PictureBox).Tag
    End Sub
    Private Sub HullPicture_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer = DirectCast(sender, PictureBox).Tag
    End Sub
    Private Sub HullPicture_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Tag index i addresses module slot i+1 of the ship at scrollShipIndex. The pictures are
        ' visible only after a Change-mode ship click has set that index.
        Dim i As Integer = DirectCast(sender, PictureBox).Tag
        Dim sList As ArrayList = Painter.FleetState.BuildModuleRows(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1), i + 1)

        If sList.Count > 0 Then
            'パーティを選択
            Dim j As Integer = 0
            ' When the player picks an item, j is passed as the module to equip in that slot.
            If PromptSelection("装備する船アイテムを選択してください", sList, "船アイテム", j, Nothing, "") Then

                '選択されたパーティをセットする
                Painter.FleetState.SetModuleEquipped(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1), i + 1, j)

                ' Module changes apply immediately, unlike cabin changes, which are only staged.
                ' Stats are recalculated before the redraw so the card reflects the new module.
                Painter.FleetState.RecalculateVesselStats(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1))
                RedrawScreen()
            End If
        Else
            ' With no candidates, an occupied slot (id > 0) can be emptied by confirming, which
            ' sets the slot to 0. An empty slot only gets an informational prompt.
            Dim itemId As Integer = Painter.FleetState.GetModuleEquipped(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1), i + 1)
            If itemId > 0 Then
                If PromptYesNo("", True) Then
                    Painter.FleetState.SetModuleEquipped(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1), i + 1, 0)
                    Painter.FleetState.RecalculateVesselStats(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1))
                    RedrawScreen()
                End If
            Else
                PromptYesNo("", False)
            End If
        End If
    End Sub


#End Region


#Region "カーソルによる処理"

    Private Sub ShipButton_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer = DirectCast(sender, PictureBox).Tag
        ' The hover card is drawn using the vessel's HitPoints as its id: at (400, 380) in
        ' Purchase and at (210, 55) in Sell. Other modes draw nothing.
        Dim s As CounterBlock = Painter.FleetState.GetVesselByOrder(i + 1)
        Using newCanvas As Graphics = Graphics.FromImage(DisplayBox.Image)
            With s
                Select Case currentAction
                    Case GameLabels.ActionKind.Purchase
                        Painter.DrawShipCard(newCanvas, .HitPoints, 400, 380, 0, "造船所", Nothing, 0, Nothing)
                    Case GameLabels.ActionKind.Sell
                        Painter.DrawShipCard(newCanvas, .HitPoints, 210, 55, 0, "造船所", Nothing, 0, Nothing)
                End Select
            End With
        End Using
        DisplayBox.Refresh()
    End Sub
    ''' <summary>
    ''' Erases the hover card by copying the same 200x150 region back from the shipyard background.
    ''' These coordinates must stay in step with ShipButton_MouseEnter.
    ''' </summary>
    Private Sub ShipButton_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer = DirectCast(sender, PictureBox).Tag
        Using newCanvas As Graphics = Graphics.FromImage(DisplayBox.Image)
            Select Case currentAction
                Case GameLabels.ActionKind.Purchase
                    newCanvas.DrawImage(Painter.ImageStore.GetBitmap("造船所"), 400, 380, New Rectangle(400, 380, 200, 150), GraphicsUnit.Pixel)
                Case GameLabels.ActionKind.Sell
                    newCanvas.DrawImage(Painter.ImageStore.GetBitmap("造船所"), 210, 55, New Rectangle(210, 55, 200, 150), GraphicsUnit.Pixel)
            End Select
        End Using
        DisplayBox.Refresh()

    End Sub
    ''' <summary>船に対して各契約状況に応じた処理</summary>
    Private Sub ShipButton_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim i As Integer = DirectCast(sender, PictureBox).Tag
        Select Case currentAction
            Case GameLabels.ActionKind.Repair

                ' Deselecting is always allowed, but selecting uses the same Evade > Score test as
                ' ResetState, so an undamaged ship cannot be added.
                If shipSelected(i) = True Then
                    shipSelected(i) = False
                Else
                    Dim s As CounterBlock = Painter.FleetState.GetVesselByOrder(i + 1)
                    Dim b As RecordEntry = Painter.IslandCatalog.FindMap(s.Attack)
                    If b.Evade > s.Score Then
                        shipSelected(i) = True
                    End If
                End If

                RefreshButtons()
                RedrawScreen()
            ' Ship buttons do nothing in Purchase; a purchase goes through the grid.
            Case GameLabels.ActionKind.Purchase

            Case GameLabels.ActionKind.Sell
                ' In Sell, any ship toggles freely.
                shipSelected(i) = Not shipSelected(i)
                RefreshButtons()
                RedrawScreen()
            Case GameLabels.ActionKind.Change
                ' If a cabin change has been staged (isHullScrollShown), the player must confirm
                ' before switching ships. Otherwise cabinEntries would be rebuilt and the staged
                ' NewWork values lost.
                Dim flg As Boolean = False
                If isHullScrollShown Then
                    If PromptYesNo("", True) Then flg = True
                Else
                    flg = True
                End If

                If flg Then
                    isHullScrollShown = False
                    ' Change mode keeps at most one ship selected, so the previous ship's flag is
                    ' cleared.
                    If scrollShipIndex >= 0 AndAlso i <> scrollShipIndex Then
                        shipSelected(scrollShipIndex) = False
                    End If
                    shipSelected(i) = True
                    ' The entries are built at (210, 55), the HullDrawLeft/HullDrawTop origin
                    ' where RedrawScreen draws the card, so their X and Y line up with the mouse
                    ' coordinates in Disp2_MouseMove.
                    cabinEntries = Painter.FleetState.BuildVesselSlots(Painter.FleetState.GetVesselIdAtOrder(i + 1), 210, 55)
                    scrollShipIndex = i
                    Dim s As CounterBlock = Painter.FleetState.GetVesselByOrder(i + 1)
                    Dim b As RecordEntry = Painter.IslandCatalog.FindMap(s.Attack)
                    ' Shows the first b.Experience hull pictures. For example, Experience 2 shows
                    ' pictures 0 and 1 and hides 2 and 3, and any value of 4 or more shows all
                    ' four.
                    For j As Integer = 0 To hullPictures.Count - 1
                        If j < b.Experience Then
                            hullPictures(j).Visible = True
                        Else
                            hullPictures(j).Visible = False
                        End If
                    Next
                    RefreshButtons()
                    RedrawScreen()

                End If

        End Select
    End Sub


#End Region


#Region "インスタンスのみで処理するロジックの作成"

    ''' <summary>インスタンスに登録した実行データを巡り、それぞれについて処理を行う</summary>
    Private Sub ExecuteAction() Handles MyBase.ChoiceSelected

        Select Case currentAction
            Case GameLabels.ActionKind.Repair

                ' Recomputes the same total that RedrawScreen showed, so the prompt and the charge
                ' agree.
                Dim cTotal As Integer = CalcRepairCost()

                If PromptYesNo("船の修理費" & Painter.FleetState.ToCapacityUnits(cTotal) & "Jを払いますか?" _
                         , True) = True Then

                    ' Gold is removed in the converted units, then each selected ship is reset by
                    ' ResetVesselCargo, keyed by HitPoints. Answering no leaves the overlay open
                    ' and nothing changed.
                    Painter.CompanyState.RemoveGold(Painter.FleetState.ToCapacityUnits(cTotal), True)
                    '部分的に所持を変更する
                    For i As Integer = 0 To shipSelected.Count - 1
                        If shipSelected(i) = True Then
                            Dim s1 As CounterBlock
                            s1 = Painter.FleetState.GetVesselByOrder(i + 1)
                            Painter.FleetState.ResetVesselCargo(s1.HitPoints)
                        End If
                    Next
                    HideOverlay()
                End If

            Case GameLabels.ActionKind.Purchase
                ' The ID cell of the checked row is used. If CanDeployVessel refuses it, nothing
                ' happens and the overlay stays open.
                Dim id As Integer = cList.CheckedRowIndex

                If cList.IsRowChecked(id) = True Then
                    Dim it As Integer = cList.GetCellTextByHeader(id, "ID")
                    If Painter.FleetState.CanDeployVessel(it) Then
                        ' money is the harbor id picked in ResetState or re-picked through
                        ' lbShipNameChange.
                        Painter.FleetState.DeployVessel(it, money)
                        PromptYesNo(Painter.FleetState.GetVesselName(it) & "を購入しました", False)
                        HideOverlay()
                    End If


                End If

            Case GameLabels.ActionKind.Sell

                Dim k As Integer = 0
                Dim i1 As Integer = 0
                ' Walks from the last slot down, so any renumbering of later orders after a
                ' removal cannot touch slots not yet visited.
                For j As Integer = shipSelected.Count - 1 To 0 Step -1
                    If shipSelected(j) = True Then

                        i1 += 1
                        ' The value is read before RemoveVessel while the id still resolves. k
                        ' accumulates gold and i1 counts ships; for example, ships worth 300 and
                        ' 200 yield "2隻を500J".
                        k += Painter.FleetState.CalculateCargoCapacity(Painter.FleetState.GetVesselIdAtOrder(j + 1))
                        Painter.FleetState.RemoveVessel(Painter.FleetState.GetVesselIdAtOrder(j + 1), True)


                    End If
                Next
                Painter.CompanyState.AddGold(k, True)

                PromptYesNo(i1 & "隻を" & k & "Jで売却しました", False)
                HideOverlay()
            Case GameLabels.ActionKind.Change
                ' Commits only entries whose staged NewWork is positive and differs from Work.
                ' Each change adds GetPointsForClass(spec.Rank) hammers and FindModuleBonus gold;
                ' for example, two changed cabins at 3 points each cost 6 hammers.
                If scrollShipIndex >= 0 Then
                    '新しい配置データを作成する
                    Dim k As Integer = 0
                    Dim j As Integer = 0
                    ' Looks the ship up by id, using the same order scrollShipIndex+1 as the rest
                    ' of the screen.
                    Dim ship As CounterBlock = Painter.FleetState.GetVessel(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1))
                    Dim spec As RecordEntry = Painter.IslandCatalog.FindMap(ship.Attack)
                    For Each entry As CabinEntry In cabinEntries
                        With entry
                            If .NewWork > 0 AndAlso .Work <> .NewWork Then
                                j += Painter.FleetState.GetPointsForClass(spec.Rank)
                                k += Painter.FleetState.FindModuleBonus(spec.Rank, .NewWork)
                                Painter.FleetState.SetCrewAssignment(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1), .SlotNo, .NewWork)
                            End If
                        End With
                    Next

                    ' Both totals are charged once after the loop, and the charge is made even
                    ' when they are 0.
                    Painter.CompanyState.RemoveGold(k, True)
                    Painter.CompanyState.RemoveHammers(j)
                    Dim s1 As String = "設置費" & k & "Jとハンマー" & j & "個を払いました"


                    PromptYesNo(s1, False)
                    HideOverlay()
                End If
        End Select
    End Sub

    ''' <summary>選択処理</summary>
    Private Sub Disp2_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Disp2.MouseClick
        ' Acts only while a cabin is hovered with a positive id; Disp2_MouseMove sets -1 when the
        ' pointer is off every cabin.
        If selectedCabinId > 0 Then
            Select Case currentAction
                Case GameLabels.ActionKind.Change
                    'パーティを選択
                    Dim fOK As Boolean = True
                    ' An entry with ProjectNo > 0 cannot be changed; only an informational prompt
                    ' is shown.
                    For Each entry As CabinEntry In cabinEntries
                        With entry
                            If .SlotNo = selectedCabinId Then
                                If .ProjectNo > 0 Then
                                    fOK = False
                                End If
                                Exit For
                            End If
                        End With
                    Next

                    If fOK Then

                        ' The choices are built from the ship id, the cabin's current Work read
                        ' through the Default property, its staged NewWork and the slot id.
                        Dim sList As ArrayList = Painter.FleetState.BuildModuleChoices(Painter.FleetState.GetVesselIdAtOrder(scrollShipIndex + 1), Me(selectedCabinId), TargetParty(selectedCabinId), selectedCabinId)

                        Dim i As Integer = 0
                        If sList.Count > 0 Then

                            ' The choice is only staged as NewWork. isHullScrollShown marks it as
                            ' pending so that switching ships asks first; ExecuteAction commits
                            ' it.
                            If PromptSelection("どの船室にしますか?", sList, "船室選択", i, Nothing, "") Then
                                SetTargetParty(selectedCabinId, i)
                                isHullScrollShown = True
                            End If
                        End If
                    Else
                        PromptYesNo("", False)
                    End If
            End Select
        End If
    End Sub
    ''' <summary>選択されているか否かを判別する</summary>
    Private Sub Disp2_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Disp2.MouseMove
        ' Hit-tests a 50x50 box from each entry's X and Y, inclusive at both ends, and the first
        ' match wins. For example, an entry at (260, 105) catches (300, 150) but not (311, 150).
        If Not IsNothing(cabinEntries) Then
            Select Case currentAction
                Case GameLabels.ActionKind.Change
                    Dim locUkIdAsClick As Integer = -1
                    For Each entry As CabinEntry In cabinEntries
                        With entry
                            If e.X >= .X _
                                AndAlso e.X <= .X + 50 _
                                AndAlso e.Y >= .Y _
                                AndAlso e.Y <= .Y + 50 Then

                                locUkIdAsClick = .SlotNo
                                Exit For
                            End If
                        End With
                    Next

                    ' Redraws only when the hovered slot actually changes, not on every mouse
                    ' move.
                    If locUkIdAsClick >= 0 Then
                        If locUkIdAsClick <> selectedCabinId Then
                            '違うパーティならば選択位置移動
                            selectedCabinId = locUkIdAsClick
                            RedrawScreen()
                        End If
                    Else
                        '選択解除
                        If selectedCabinId >= 0 Then
                            selectedCabinId = -1
                            RedrawScreen()
                        End If
                    End If
            End Select
        End If
    End Sub
    ''' <summary>所持金を新しく表示する</summary>
    Private Sub lbShipNameChange_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lbShipNameChange.MouseClick
        ' Re-picks the harbor id and its label; the new id is what the next purchase passes to
        ' DeployVessel.
        money = Painter.FleetState.PickUnassignedHarborId()
        lbMoney.Text = Painter.FleetState.GetHarborLabel(money)
    End Sub

#End Region


#Region "独立した処理・場所の移動"
    ''' <summary>
    ''' Re-evaluates the confirm button whenever a grid row is chosen.
    ''' </summary>
    Private Sub cList_RowSelected(ByVal y As Integer, ByVal m As Integer) Handles cList.RowSelected
        RedrawScreen()
    End Sub
#End Region


End Class
