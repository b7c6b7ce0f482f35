' Runs the game's tile screen. Redraw paints the current island's tiles, ship cards and menu
' buttons into the Disp picture box. Moving the mouse over a tile builds that tile's action icons
' and an info panel, and clicking an icon or a menu button hands control to one of the sub-screen
' fields. Each sub-screen reports back through its events: opening and closing events are
' re-raised as this class's Refreshed and Closed events, and finishing events call Redraw, which
' also resets the shared flags bDragDropPhase, bMerchantDialog and bKILLQUEST. ShowConfirm is a
' blocking yes/no popup that pumps the message loop until the dialog's Confirmed event clears
' fMOVIE. Ship cards can be reordered by drag and drop, and the dragged card's order is kept in
' cSelectedFacility from MouseDown until DragDrop.
Partial Public Class MapView
    ''' <summary>
    ''' The surface that everything is painted into. Its Image is the backing bitmap that icons and
    ''' panels copy their background from, and it is disabled while ShowConfirm's popup owns input.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ''' <summary>
    ''' Created fresh on each ShowConfirm call and set back to Nothing afterwards. Its Confirmed
    ''' event is the only thing that ends ShowConfirm's wait loop.
    ''' </summary>
    Private WithEvents cMSG As GraphicsHelpers.PopupDialog
    ''' <summary>
    ''' True while ShowConfirm is waiting for an answer. It is cleared only by mA出現終息, the Confirmed
    ''' handler.
    ''' </summary>
    Private fMOVIE As Boolean
    Private fCLOSING As Boolean
    Private WithEvents fSaveLoad As SaveLoadMenu
    Private WithEvents fNegotiate As CaptainCabinFirst
    Private WithEvents fManagement As CaptainCabinSecond
    Private WithEvents fStarting As VoyageMapView
    Private WithEvents fVoyage As VoyageSimulator
    Private WithEvents fMarket As MarketForm
    Private WithEvents fPreparationLine As FormationPanel
    Private WithEvents fMaze As DungeonScreen
    Private WithEvents fConstruct As CaptainRoomScreen
    Private WithEvents fFormation As FormationScreen
    Private WithEvents fLab As ResearchPanel
    Private WithEvents fChangeTradeitem As CaptainRoomPanel
    Private WithEvents fShipyard As ShipyardScreen
    Private WithEvents fBlacksmith As SmithyScreen
    Private WithEvents fBank As BankPanel
    Private WithEvents fAntiqueshop As AntiqueShopPanel
    Private WithEvents fGovernment As GovernmentOffice
    Private WithEvents fScene As StoryPlayer
    Private WithEvents fPub As Tavern
    Private WithEvents fRecieve As HarborPanel
    Private WithEvents fResult As MouseClickPanel
    Private WithEvents fAgent As ProxyGatherPanel
    Private WithEvents fArena As ArenaPanel
    Private WithEvents fInfomation As CaptainRoom
    Private WithEvents fDirection As PortProduction
    Private WithEvents fQuestList As PortRequests
    Private WithEvents fSetting As CaptainRoom2
    Private WithEvents fDestruction As ShopPanel
    ''' <summary>
    ''' Ship card boxes. Each box's Tag is its array index, and index n shows the vessel at fleet
    ''' order n+1.
    ''' </summary>
    Private pcMAP() As PictureBox
    ''' <summary>
    ''' Menu buttons. mA港画面_メニュークリック dispatches on the Caption of the clicked button, so a caption
    ''' change must be matched there.
    ''' </summary>
    Private pHexes() As OverlayPictureBox
    ''' <summary>
    ''' 40x40 action icon boxes for the tile under the mouse. Each box's Tag is its index into
    ''' bHavItem.
    ''' </summary>
    Private cbDragSource() As PictureBox
    ''' <summary>
    ''' Action code for each icon box, filled by mA港画面_アイテム描画. On click it is read as
    ''' GameLabels.ActionKind, and for drawing it is formatted as two digits to name the icon
    ''' bitmap.
    ''' </summary>
    Private bHavItem() As Integer
    ''' <summary>
    ''' A single floating panel shared by the ship-card hover and the tile-info hover. Its Image is
    ''' repainted each time it is shown.
    ''' </summary>
    Private cbDragSourceHidden As PictureBox
    ''' <summary>
    ''' The 1-based number of the tile under the mouse, or 0 for none. Item clicks use it as the
    ''' slot number and pass it to sub-screens.
    ''' </summary>
    Private bSelectedShip As Integer
    ''' <summary>
    ''' Top-left corner of each tile. Tile n (1-based) is cpFleet(n - 1), and its hover area is
    ''' 130x130 pixels from that point.
    ''' </summary>
    Private cpFleet() As Point
    Private cbLOCATION As OverlayPictureBox
    ''' <summary>
    ''' The 1-based fleet order of the ship card being dragged. MouseDown sets it, and DragDrop and
    ''' GiveFeedback read it.
    ''' </summary>
    Private cSelectedFacility As Integer
    ''' <summary>
    ''' bMerchantDialog and bKILLQUEST decide where Disp_MouseWheel sends wheel input, to the market
    ''' or to the discard screen. Redraw clears both.
    ''' </summary>
    Private bMerchantDialog As Boolean
    Private bKILLQUEST As Boolean
    ''' <summary>
    ''' When False, Disp.MouseMove skips its hit test, so the tile icons and info panel stay fixed
    ''' while an action or sub-screen is in progress.
    ''' </summary>
    Private bDragDropPhase As Boolean
    ''' <summary>
    ''' bZEROPT and bZEROPY are the drawing origin passed to DrawIslandPanel in Redraw.
    ''' </summary>
    Private Const bZEROPT As Integer = 20
    Private Const bZEROPY As Integer = 55

    Public Event Refreshed As RefreshHandler
    Public Event Closed As ClosedHandler
    Public Event MessageRaised As MessageHandler
    Public Event Cancelled As CancelHandler
    Public Event Saved As SaveHandler
    Public Event Exited As ExitHandler

    Public Sub HandleKeyDown(e As KeyEventArgs)
        ' Key input goes only to the story player, not to the tile screen.
        Me.fScene.OnKeyDown(e)
    End Sub

#Region "画面 共通コマンド"
    ''' <summary>
    ''' Blocks the caller until the user answers and returns the dialog's IsConfirmed result. While
    ''' waiting, the rest of the UI still processes events. mCANCEL is passed straight to
    ''' ShowPrompt. pWIDTH and pHEIGHT size the box, which is centred on Disp.
    ''' </summary>
    Protected Function ShowConfirm(mMSG As String, mCANCEL As Boolean, Optional pWIDTH As Integer = 800, Optional pHEIGHT As Integer = 450) As Boolean
        Me.Disp.Enabled = False
        Dim cA As Bitmap
        Dim cP As Point
        Dim cS As Size
        Dim bResult As Boolean

        RaiseEvent Refreshed()

        cS = New Size(pWIDTH, pHEIGHT)
        ' The box is centred with integer division. Example: a 1280x720 Disp with the default
        ' 800x450 box gives a top-left of (240, 135).
        cP = New Point((Me.Disp.Width - cS.Width) \ 2, (Me.Disp.Height - cS.Height) \ 2)
        ' The current screen is captured once and darkened inside the box area with black at
        ' strength 50, then given a 1-pixel gold border. The popup draws over this frozen
        ' backdrop.
        cA = GraphicsHelpers.CaptureControlsImage(Me.Disp)
        CommonUtils.OverlayColorRectangle(cA, cP, cS, Color.Black, 50)
        CommonUtils.DrawBitmapBorder(cA, cP, cS, Color.Gold, 1)

        ' fMOVIE must be set before the popup is shown, so that a Confirmed event raised during
        ' the following DoEvents calls cannot be overwritten.
        fMOVIE = True

        cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, cP, cS, cA, "はい", "いいえ")
        cMSG.ShowPrompt(mMSG, mCANCEL, False, 10, "")

        Application.DoEvents()

        ' Sleeps 100 ms between message pumps until mA出現終息 clears fMOVIE. Other handlers of this
        ' class can run inside this loop and change the shared flags.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While fMOVIE

        Application.DoEvents()

        ' The answer is read before the popup's background is disposed and the reference is
        ' released.
        bResult = cMSG.IsConfirmed()
        cA.Dispose()
        Me.Disp.BringToFront()
        cMSG.DisposeBackground()
        cMSG = Nothing

        ' Closed and the re-enabled Disp mirror the Refreshed and disabled Disp at the start, so
        ' every ShowConfirm call raises the two events as a pair.
        RaiseEvent Closed()
        Me.Disp.Enabled = True
        Return bResult
    End Function

    ''' <summary>
    ''' Ends the wait loop in ShowConfirm.
    ''' </summary>
    Private Sub mA出現終息() Handles cMSG.Confirmed
        fMOVIE = False
    End Sub
#End Region

    '港画面-アイテム
    Private Sub mA港画面_アイテム拡大時霧挿入(sender As Object, e As EventArgs)
        Dim bNO As Integer
        Dim cb As PictureBox
        Dim cg As Graphics

        bNO = CInt(CType(sender, PictureBox).Tag)
        cb = cbDragSource(bNO)
        cg = Graphics.FromImage(cb.Image)
        Try
            ' First copies the 40x40 patch of Disp.Image under the box, so the icon sits on the
            ' screen's own background. Then it draws the "tcmove" variant of the icon. Example:
            ' code 7 gives "tcmove07".
            cg.DrawImage(Me.Disp.Image, 0, 0, New Rectangle(cb.Left, cb.Top, 40, 40), GraphicsUnit.Pixel)
            cg.DrawImage(Painter.ImageStore.GetBitmap("tcmove" & bHavItem(bNO).ToString("00")), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
        Finally
            If Not cg Is Nothing Then CType(cg, IDisposable).Dispose()
        End Try
        cb.Refresh()
        cb = Nothing
    End Sub
    ''' <summary>
    ''' Same as the previous handler, but it restores the resting icon, whose name is "tc" plus the
    ''' two-digit code (code 7 gives "tc07").
    ''' </summary>
    Private Sub mA港画面_アイテム縮小時霧挿入(sender As Object, e As EventArgs)
        Dim bNO As Integer
        Dim cb As PictureBox
        Dim cg As Graphics

        bNO = CInt(CType(sender, PictureBox).Tag)
        cb = cbDragSource(bNO)
        cg = Graphics.FromImage(cb.Image)
        Try
            cg.DrawImage(Me.Disp.Image, 0, 0, New Rectangle(cb.Left, cb.Top, 40, 40), GraphicsUnit.Pixel)
            cg.DrawImage(Painter.ImageStore.GetBitmap("tc" & bHavItem(bNO).ToString("00")), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
        Finally
            If Not cg Is Nothing Then CType(cg, IDisposable).Dispose()
        End Try
        cb.Refresh()
        cb = Nothing
    End Sub
    ''' <summary>
    ''' Carries out the action of the clicked icon on the slot of tile bSelectedShip. Depending on
    ''' the action and the slot's facility, it opens a sub-screen, asks through ShowConfirm and
    ''' changes world state, or shows a notice. iP marks the outcome "nothing opened, go back to
    ''' hovering" and triggers the restore block at the end. When a sub-screen opens instead, its
    ''' Dismissed or Ready event later calls Redraw.
    ''' </summary>
    Private Sub mA港画面_アイテムクリック(sender As Object, e As MouseEventArgs)
        '港画面.港=>アイテムクリック
        Dim cPORT As ExtendedCounters
        Dim bNO As Integer
        Dim cPRO As GameLabels.ActionKind

        bNO = CInt(CType(sender, PictureBox).Tag)
        cPRO = CType(bHavItem(bNO), GameLabels.ActionKind)
        ' The slot record for the hovered tile on the current island. Value1 is passed on as the
        ' slot id, Value4 is read as the terrain, and Value5 is the facility stage id.
        cPORT = Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(Painter.CompanyState.CurrentIsland, bSelectedShip))

        '後始末
        Dim iP As Boolean = False
        ' Hover is stopped and the icons are hidden before any dispatch, so the icons cannot
        ' rebuild under an open sub-screen or confirm popup.
        bDragDropPhase = False
        mA港画面_霧解除()

        Select Case cPRO
            Case GameLabels.ActionKind.Manage
                fManagement.SwitchCabin(bSelectedShip)
            Case GameLabels.ActionKind.Negotiate
                fNegotiate.ChangeCabin(bSelectedShip)
            Case GameLabels.ActionKind.Depart
                ' Departure goes straight to the departure screen only when no two buildings
                ' produce the same good and no shipment is blocking. A duplicate route is a hard
                ' stop. A missing product only asks for confirmation.
                If Painter.WorldState.HasDuplicateRoute(Painter.CompanyState.CurrentIsland) = False AndAlso Painter.WorldState.HasNoBlockingShipment(Painter.CompanyState.CurrentIsland) = True Then
                    fStarting.Redraw()
                Else
                    If Painter.WorldState.HasDuplicateRoute(Painter.CompanyState.CurrentIsland) = True Then
                        ShowConfirm("島で同じ交易品が生産されています" & ControlChars.CrLf & _
                                            "どちらかを変更してください", False)
                    Else
                        If ShowConfirm("生産物が設定されていない建物がありますが、出航しますか？", True) Then
                            fStarting.Redraw()
                        Else
                            iP = True
                        End If
                    End If
                End If
            Case GameLabels.ActionKind.Discard
                fDestruction.Reload()
                ' Lets the mouse wheel adjust the discard count while the discard screen is open.
                bKILLQUEST = True
            Case GameLabels.ActionKind.Purchase
                ' A Value5 of zero means the tile holds no facility, so Purchase acts on the bare tile.
                ' Otherwise the facility type decides which screen opens.
                If cPORT.Value5 = 0 Then
                    Dim io As Integer
                    io = Painter.WorldState.CalculateValue(Painter.CompanyState.CurrentIsland, CType(cPORT.Value4, GameLabels.TerrainType))
                    ' Buying needs the price to be at most the gold held. Example: with 500 gold,
                    ' a tile priced 500 can be bought and one priced 501 cannot.
                    If io <= Painter.CompanyState.Gold Then
                        If ShowConfirm("このタイルを購入しますか？" & ControlChars.CrLf & _
                                        "購入金額" & io & "J", True) Then
                            ' The charge recomputes CalculateValue for the same island and terrain
                            ' instead of reusing io.
                            Painter.CompanyState.RemoveGold(Painter.WorldState.CalculateValue(Painter.CompanyState.CurrentIsland, CType(cPORT.Value4, GameLabels.TerrainType)), True)
                            Painter.WorldState.Activate(cPORT.Value1)
                            Me.Redraw(False)
                        Else
                            iP = True
                        End If
                    Else
                        ShowConfirm("お金が足りません" & ControlChars.CrLf & "購入金額" & io & "J", False)
                        iP = True
                    End If
                Else
                    Dim cFAC As GameLabels.FacilityType
                    ' The facility type comes from the stage record's Level. The same lookup is
                    ' repeated in the Sell, Repair, Change, Exchange, Request and Permit cases.
                    Dim cREC As CharacterRecord2 = Painter.IslandCatalog.FindStage(cPORT.Value5)
                    cFAC = CType(cREC.Level, GameLabels.FacilityType)
                    If cFAC = GameLabels.FacilityType.Market Then
                        ' Routes wheel input to the market until fMarket_Closed clears the flag.
                        bMerchantDialog = True
                        fMarket.Open(True)
                    ElseIf cFAC = GameLabels.FacilityType.Smithy Then
                        fBlacksmith.Open(cPRO, cPORT.Value1)
                    ElseIf cFAC = GameLabels.FacilityType.AntiqueShop Then
                        fAntiqueshop.EnterMode(cPRO, bSelectedShip)
                    ElseIf cFAC = GameLabels.FacilityType.Shipyard Then
                        fShipyard.BeginMode(cPRO, cPORT.Value1)
                    ElseIf Not cPORT.Flag1 Then
                        Dim io As Integer
                        Dim cMSG As String
                        ' The build cost comes from the slot's total, and the purchase goes
                        ' through only when gold is at least that total. Example: cost 300 with
                        ' 300 gold proceeds.
                        io = Painter.WorldState.GetSlotTotalCost(cPORT.Value1)
                        cMSG = "購入には" & io & "Jかかります"
                        If Painter.CompanyState.Gold >= io Then
                            If ShowConfirm(cMSG & ControlChars.CrLf _
                                            & "購入しますか?", True) Then
                                Painter.WorldState.TryFinishSlotBuild(cPORT.Value1)
                                Me.Redraw(False)
                            Else
                                iP = True
                            End If
                        Else
                            ShowConfirm(cMSG & ControlChars.CrLf & _
                                            "お金が足りません", False)
                            iP = True
                        End If
                    End If
                End If
            Case GameLabels.ActionKind.Sell
                ' Selling a bare tile pays the same amount CalculateValue gives for buying it, for
                ' this island and terrain.
                If cPORT.Value5 = 0 Then
                    Dim s As Integer
                    s = Painter.WorldState.CalculateValue(Painter.CompanyState.CurrentIsland, CType(cPORT.Value4, GameLabels.TerrainType))
                    If ShowConfirm("このタイルを売却しますか？" & ControlChars.CrLf & _
                                        "売却金額" & s & "J", True) Then
                        Painter.CompanyState.AddGold(Painter.WorldState.CalculateValue(Painter.CompanyState.CurrentIsland, CType(cPORT.Value4, GameLabels.TerrainType)), True)
                        Painter.WorldState.Deactivate(cPORT.Value1)
                        Me.Redraw(False)
                    Else
                        iP = True
                    End If
                Else
                    Dim cFAC As GameLabels.FacilityType
                    Dim cREC As CharacterRecord2 = Painter.IslandCatalog.FindStage(cPORT.Value5)
                    cFAC = CType(cREC.Level, GameLabels.FacilityType)
                    If cFAC = GameLabels.FacilityType.Market Then
                        bMerchantDialog = True
                        fMarket.Open(False)
                    ElseIf cFAC = GameLabels.FacilityType.Smithy Then
                        fBlacksmith.Open(cPRO, cPORT.Value1)
                    ElseIf cFAC = GameLabels.FacilityType.Shipyard Then
                        fShipyard.BeginMode(cPRO, 0)
                    ElseIf cFAC = GameLabels.FacilityType.AntiqueShop Then
                        fAntiqueshop.EnterMode(cPRO, bSelectedShip)
                    End If
                End If
            Case GameLabels.ActionKind.Explore
                ' The same formation panel serves Explore and Register, and the action code tells
                ' it which mode to use.
                fPreparationLine.Open(cPORT.Value1, cPRO)
            Case GameLabels.ActionKind.Build, GameLabels.ActionKind.Renovate
                fConstruct.Open(bSelectedShip, cPRO)
            Case GameLabels.ActionKind.Repair
                Dim cFAC As GameLabels.FacilityType
                Dim cREC As CharacterRecord2 = Painter.IslandCatalog.FindStage(cPORT.Value5)
                cFAC = CType(cREC.Level, GameLabels.FacilityType)
                If cFAC = GameLabels.FacilityType.Smithy Then
                    fBlacksmith.Open(cPRO, cPORT.Value1)
                ElseIf cFAC = GameLabels.FacilityType.Shipyard Then
                    fShipyard.BeginMode(cPRO, 0)
                Else
                    fConstruct.Open(bSelectedShip, cPRO)
                End If
            Case GameLabels.ActionKind.Demolish
                Dim cREC As CharacterRecord2 = Painter.IslandCatalog.FindStage(cPORT.Value5)
                If ShowConfirm(cREC.Label & "を解体しますか？", True) Then
                    Painter.WorldState.ResetSlot(cPORT.Value1)
                    Me.Redraw(False)
                Else
                    iP = True
                End If
            ' Locked (Lottery) actions only show the trial-edition notice.
            Case GameLabels.ActionKind.Lottery
                ShowConfirm("体験版では実行できません", False)
                iP = True
            Case GameLabels.ActionKind.Change
                Dim cFAC As GameLabels.FacilityType
                Dim cREC As CharacterRecord2 = Painter.IslandCatalog.FindStage(cPORT.Value5)
                cFAC = CType(cREC.Level, GameLabels.FacilityType)
                If cFAC = GameLabels.FacilityType.Shipyard Then
                    fShipyard.BeginMode(cPRO, 0)
                Else
                    fChangeTradeitem.SetTrade(bSelectedShip)
                End If
            Case GameLabels.ActionKind.Borrow
                fBank.SetMode(cPRO)
            Case GameLabels.ActionKind.Repay
                fBank.SetMode(cPRO)
            Case GameLabels.ActionKind.Exchange
                Dim cFAC As GameLabels.FacilityType
                Dim cREC As CharacterRecord2 = Painter.IslandCatalog.FindStage(cPORT.Value5)
                cFAC = CType(cREC.Level, GameLabels.FacilityType)
                If cFAC = GameLabels.FacilityType.Bank Then
                    fBank.SetMode(cPRO)
                ElseIf cFAC = GameLabels.FacilityType.AntiqueShop Then
                    fAntiqueshop.EnterMode(cPRO, bSelectedShip)
                End If
            Case GameLabels.ActionKind.Create
                fBlacksmith.Open(cPRO, cPORT.Value1)
            Case GameLabels.ActionKind.Register
                fPreparationLine.Open(cPORT.Value1, cPRO)
            Case GameLabels.ActionKind.Request
                Dim cFAC As GameLabels.FacilityType
                Dim cREC As CharacterRecord2 = Painter.IslandCatalog.FindStage(cPORT.Value5)
                cFAC = CType(cREC.Level, GameLabels.FacilityType)
                If cFAC = GameLabels.FacilityType.Harbor Then
                    fRecieve.ShowPort(cPRO, bSelectedShip)
                ElseIf cFAC = GameLabels.FacilityType.Tavern Then
                    fPub.Show(cPRO, bSelectedShip)
                ElseIf cFAC = GameLabels.FacilityType.AgencyOffice Then
                    fAgent.BeginProxyRequest(cPORT.Value1)
                End If
            Case GameLabels.ActionKind.BuyBack
                fAntiqueshop.EnterMode(cPRO, bSelectedShip)
            Case GameLabels.ActionKind.Permit
                Dim cFAC As GameLabels.FacilityType
                Dim cREC As CharacterRecord2 = Painter.IslandCatalog.FindStage(cPORT.Value5)
                cFAC = CType(cREC.Level, GameLabels.FacilityType)
                If cFAC = GameLabels.FacilityType.Government Then
                    fGovernment.SetMode(cPRO)
                ElseIf cFAC = GameLabels.FacilityType.Labyrinth Then
                    ShowConfirm("体験版では実行できません", False)
                    iP = True
                End If
            Case GameLabels.ActionKind.Invest
                fGovernment.SetMode(cPRO)
            Case GameLabels.ActionKind.Command
                fDirection.ReloadPort()
        End Select

        ' Undoes the setup done at the start of this handler without repainting: input and focus
        ' return to Disp, icons and the info panel are hidden, hover resumes, and wheel routing is
        ' cleared.
        If iP = True Then
            Me.Disp.Enabled = True
            Me.Disp.Focus()
            mA港画面_霧解除()
            Me.cbDragSourceHidden.Visible = False
            bDragDropPhase = True
            fCLOSING = True
            bMerchantDialog = False
            bKILLQUEST = False
        End If

    End Sub
    Private Sub mA港画面_アイテムダブルクリック(sender As Object, e As EventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
    End Sub
    Private Sub mA港画面_アイテムホバー(sender As Object, e As EventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
    End Sub
    ''' <summary>
    ''' Dispatches on the clicked button's caption. Hover is stopped first. It is turned back on
    ''' here only when the chosen screen refuses to open. Otherwise the opened screen's closing
    ''' event calls Redraw, which turns it back on.
    ''' </summary>
    Private Sub mA港画面_メニュークリック(sender As Object, e As MouseEventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
        Dim iP As Boolean = False
        bDragDropPhase = False
        Select Case pHexes(bNO).Caption
            Case "編成"
                fFormation.ClearSelection()
            Case "研究"
                ' The lab is allowed only while the fleet's summed module bonus is strictly above
                ' the company's fame. Example: bonus 5 with fame 5 is refused, and bonus 6 is
                ' allowed. The same test guards the second lab mode below.
                If Painter.FleetState.SumModuleBonus() > Painter.CompanyState.Fame Then
                    fLab.SetMode(True)
                Else
                    ShowConfirm("研究室の使用回数の上限に達しています", False)
                    iP = True
                End If
            Case "依頼"
                ' The request list opens only when at least one request has been taken.
                If Painter.WorldState.GetRequestCount() > 0 Then
                    fQuestList.ShowRequests()
                Else
                    ShowConfirm("依頼を一件も請けていません", False)
                    iP = True
                End If
            Case "情報"
                fInfomation.ResetToBasicInfo()
            Case "薬作成"
                If Painter.FleetState.SumModuleBonus() > Painter.CompanyState.Fame Then
                    fLab.SetMode(False)
                Else
                    ShowConfirm("研究室の使用回数の上限に達しています", False)
                    iP = True
                End If
            Case "設定"
                fSetting.LoadSettings()
            Case "ロード"
                fSaveLoad.Show("load")
            Case "セーブ"
                fSaveLoad.Show("save")
        End Select
        If iP Then
            bDragDropPhase = True
        End If
    End Sub
    Private Sub mA港画面_メニュードラッグエンター(sender As Object, e As DragEventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
        ' Menu buttons never accept a drop, so the cursor shows "no drop" over them.
        e.Effect = DragDropEffects.None
    End Sub
    ''' <summary>
    ''' Shows the hovered ship's card in the floating panel, to the right of the card box and 150
    ''' pixels above its bottom edge.
    ''' </summary>
    Private Sub mA港画面_船マウスエンター(sender As Object, e As EventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
        ' The panel is hidden before the screen capture, so its old contents are not copied into
        ' its own backdrop.
        cbDragSourceHidden.Visible = False
        With cbDragSourceHidden
            ' Example: a card box at (100, 400) with size 120x200 puts the panel at (240, 450).
            .Location = New Point(pcMAP(bNO).Left + pcMAP(bNO).Width + 20, pcMAP(bNO).Top + pcMAP(bNO).Height - 150)
        End With
        Using cGRA As Graphics = Graphics.FromImage(cbDragSourceHidden.Image)
            Dim cACT As Bitmap
            cACT = GraphicsHelpers.CaptureControlsImage(Me.Disp)
            With cbDragSourceHidden
                '//出力元
                cGRA.DrawImage(cACT, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                cACT.Dispose()
                ' Tag n maps to fleet order n + 1, matching the layout of pcMAP.
                Painter.DrawShipCard(cGRA, Painter.FleetState.GetVesselIdAtOrder(bNO + 1), 0, 0, 0, "", Nothing, 0, Nothing)
            End With
        End Using
        With cbDragSourceHidden
            .Refresh()
            .Visible = True
            .BringToFront()
        End With
    End Sub
    Private Sub mA港画面_船マウスリーブ(sender As Object, e As EventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
        cbDragSourceHidden.Visible = False
    End Sub
    Private Sub mA港画面_船マウスクリック(sender As Object, e As MouseEventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
    End Sub
    ''' <summary>
    ''' Swaps the dragged ship (order cSelectedFacility) with the ship at this box's order. The
    ''' payload is only checked for a string, and the order itself is taken from cSelectedFacility.
    ''' The cards are then repainted to show the new order.
    ''' </summary>
    Private Sub mA港画面_船ドラッグドロップ(sender As Object, e As DragEventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim cDATA As String = CStr(e.Data.GetData(GetType(String)))
            Painter.FleetState.SwapVesselOrder(Painter.FleetState.GetVesselIdAtOrder(bNO + 1), Painter.FleetState.GetVesselIdAtOrder(cSelectedFacility))
            Painter.RefreshShipCards(pcMAP, Me.Disp, Nothing)
        End If
    End Sub
    Private Sub mA港画面_船ドラッグオーバー(sender As Object, e As DragEventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
        If e.Data.GetDataPresent(GetType(String)) Then
            Dim cDATA As String = CStr(e.Data.GetData(GetType(String)))
            ' Drag payloads have the form "移動:" followed by the source order, as built in
            ' mA港画面_アイテムマウスダウン.
            If cDATA.StartsWith("移動:") Then
                Dim cPART() As String
                cPART = cDATA.Split(":"c)
                ' A move is offered only onto a different card. Example: dragging order 2 over Tag
                ' 1 (order 2) gives None, and over Tag 0 (order 1) gives Move.
                If IsNumeric(cPART(1)) AndAlso bNO + 1 <> CInt(cPART(1)) Then
                    e.Effect = DragDropEffects.Move
                Else
                    e.Effect = DragDropEffects.None
                End If
            Else
                e.Effect = DragDropEffects.None
            End If
        End If
    End Sub
    ''' <summary>
    ''' Replaces the drag cursor with one built from the dragged vessel's image. The second argument
    ''' to CreateIconFromBitmap is 0 for Copy, 1 for Move and 2 for None or any other effect.
    ''' </summary>
    Private Sub mA港画面_アイテムドラッグイメージ生成(sender As Object, e As GiveFeedbackEventArgs)
        Dim cPRO As CounterBlock
        Dim cPICB As Cursor
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)

        e.UseDefaultCursors = False

        ' The vessel's Attack value is used as the map record key whose RecordName names the
        ' bitmap.
        cPRO = Painter.FleetState.GetVessel(Painter.FleetState.GetVesselIdAtOrder(cSelectedFacility))
        Dim cPICo As Icon
        With Painter.IslandCatalog.FindMap(cPRO.Attack)
            If e.Effect = DragDropEffects.Copy Then
                cPICo = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(.RecordName), 0, 50, False, False)
            ElseIf e.Effect = DragDropEffects.Move Then
                cPICo = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(.RecordName), 1, 50, False, False)
            ElseIf e.Effect = DragDropEffects.None Then
                cPICo = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(.RecordName), 2, 50, False, False)
            Else
                cPICo = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(.RecordName), 2, 50, False, False)
            End If

            ' The icon handle is destroyed right after the Cursor is built from it.
            cPICB = New Cursor(cPICo.Handle)
            Cursor.Current = cPICB
            GraphicsHelpers.DestroyIcon(cPICo.Handle)
        End With
    End Sub
    ''' <summary>
    ''' Starts a reorder drag from a ship card on left-button press. Other buttons are ignored.
    ''' </summary>
    Private Sub mA港画面_アイテムマウスダウン(sender As Object, e As MouseEventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Stores the source order before DoDragDrop, because the DragOver and DragDrop
            ' handlers on the target cards read it while the drag is running.
            cSelectedFacility = bNO + 1
            Dim cPRO As CounterBlock
            Dim cPICB As Cursor
            ' DoDragDrop does not return until the drag ends. Drop, drag-over and give-feedback
            ' handlers all run inside this call.
            Dim dde As DragDropEffects = pcMAP(bNO).DoDragDrop("移動:" & cSelectedFacility, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link Or DragDropEffects.Scroll)
            ' After the drag ends, the cursor is set to the vessel image's variant 2.
            cPRO = Painter.FleetState.GetVessel(Painter.FleetState.GetVesselIdAtOrder(cSelectedFacility))
            Dim cPICo As Icon
            With Painter.IslandCatalog.FindMap(cPRO.Attack)
                cPICo = GraphicsHelpers.CreateIconFromBitmap(Painter.ImageStore.GetBitmap(.RecordName), 2, 50, False, False)
                cPICB = New Cursor(cPICo.Handle)
                Cursor.Current = cPICB
                GraphicsHelpers.DestroyIcon(cPICo.Handle)
            End With
        Else
            Return
        End If
    End Sub
    Private Sub mA港画面_アイテムマウスアップ(sender As Object, e As MouseEventArgs)
        Dim bNO As Integer
        bNO = CInt(CType(sender, PictureBox).Tag)
    End Sub
    ''' <summary>
    ''' Hides every action icon box. It is used whenever the hovered tile changes or an action
    ''' starts or is abandoned.
    ''' </summary>
    Private Sub mA港画面_霧解除()
        Dim bLOOP As Integer

        For bLOOP = 0 To Me.cbDragSource.Count - 1
            Me.cbDragSource(bLOOP).Visible = False
        Next
    End Sub
    ''' <summary>
    ''' Lays out one icon per row of pITEM around tile bNO (1-based), three per row. Code is read
    ''' from column 1 of each row into bHavItem. The collection must not hold more rows than there
    ''' are icon boxes.
    ''' </summary>
    Private Sub mA港画面_アイテム描画(pITEM As Collection, bNO As Integer)
        Dim bLOOP As Integer = 0
        Dim cPO As Point
        Dim cPRO As Row
        Dim cGRA As Graphics
        Dim PB As PictureBox
        For Each cPRO In pITEM
            With cPRO
                bHavItem(bLOOP) = CInt(.GetText(1))
            End With

            PB = cbDragSource(bLOOP)
            With PB
                ' Spacing is 45 pixels across and 50 down, starting 10 below the tile's top.
                ' Example: the fifth icon (index 4) is in column 1, row 1, at (X + 45, Y + 60).
                cPO = New Point(Me.cpFleet(bNO - 1).X + (bLOOP Mod 3) * 45, Me.cpFleet(bNO - 1).Y + 10 + (bLOOP \ 3) * 50)
                .Location = cPO
                cGRA = Graphics.FromImage(.Image)
                Try
                    cGRA.DrawImage(Me.Disp.Image, 0, 0, New Rectangle(.Left, .Top, 40, 40), GraphicsUnit.Pixel)
                    cGRA.DrawImage(Painter.ImageStore.GetBitmap("tc" & bHavItem(bLOOP).ToString("00")), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)
                Finally
                    If Not cGRA Is Nothing Then CType(cGRA, IDisposable).Dispose()
                End Try
                .Refresh()
                .Visible = True
                .BringToFront()
            End With
            PB = Nothing
            bLOOP += 1
        Next
    End Sub

#Region "画面 本編"
    '初期化
    Public Sub ResetGame()
        ' Company, world, expedition, fleet and finance state are reset in this order, then the
        ' screen is painted before opening scene 1, so the scene plays over an up-to-date
        ' backdrop.
        Painter.CompanyState.StartNewGame()
        Painter.WorldState.LoadWorldState()
        Painter.Expedition.InitializeSave()
        Painter.FleetState.InitializeFleets()
        Painter.Finance.InitializeWorld()
        Me.Redraw(False)
        Me.fScene.PlayScene(1)
    End Sub

    '港画面
    Public Sub Redraw(Optional p出撃前処理 As Boolean = False)
        Dim bLOOP As Integer
        ' Paints the layers back to front: wharf background, status bar, tiles, then the island
        ' panel at the bZEROPT, bZEROPY origin. The ship cards and overlay buttons are separate
        ' controls refreshed afterwards.
        Using cGRA As Graphics = Graphics.FromImage(Me.Disp.Image)
            With cGRA
                .DrawImage(Painter.ImageStore.GetBitmap("埠頭"), 0, 0, New Rectangle(0, 0, Me.Disp.Width, Me.Disp.Height), GraphicsUnit.Pixel)
                Painter.DrawStatusBar(cGRA, "")
                Me.mB港画面_描画_区画(cGRA)
                Painter.DrawIslandPanel(cGRA, Painter.CompanyState.CurrentIsland, bZEROPT, bZEROPY, "")
            End With
        End Using

        Painter.RefreshShipCards(Me.pcMAP, Me.Disp, Nothing)

        For bLOOP = 0 To Me.pHexes.Count - 1
            Me.pHexes(bLOOP).RedrawOverlay()
        Next
        ' Returns every shared flag to the plain hovering state. This is why each sub-screen's
        ' closing handler only needs to call Redraw.
        Me.cbDragSourceHidden.Visible = False
        Me.mA港画面_霧解除()
        bDragDropPhase = True
        fCLOSING = True
        bMerchantDialog = False
        bKILLQUEST = False

        Me.Disp.Refresh()
        Me.Disp.Enabled = True
        Me.Disp.BringToFront()
        Me.Disp.Focus()
    End Sub
    ''' <summary>
    ''' Draws only the tiles that have a slot on the current island. Tile numbers are 1-based,
    ''' matching cpFleet(n - 1).
    ''' </summary>
    Private Sub mB港画面_描画_区画(ByRef cg As Drawing.Graphics)
        Dim bLOOP As Integer
        For bLOOP = 0 To Me.cpFleet.Count - 1
            If Painter.WorldState.HasSlot(Painter.CompanyState.CurrentIsland, bLOOP + 1) Then
                Painter.DrawTile(cg, Painter.CompanyState.CurrentIsland, bLOOP + 1, Me.cpFleet(bLOOP), "埠頭", 0)
            End If
        Next
    End Sub

    Public Sub ShowTitle()
        Me.Disp.Enabled = True
        Me.Disp.BringToFront()
        ' The title is shown through the save/load screen's "title" mode. Its TitleReturned event
        ' raises Cancelled.
        Me.fSaveLoad.Show("title")
    End Sub

    '港画面情報
    Private Sub mA港画面_区画マウスオーバー(sender As Object, e As MouseEventArgs) Handles Disp.MouseMove
        ' Hit testing is switched off while an action or sub-screen is in progress. See
        ' bDragDropPhase.
        If bDragDropPhase = False Then Return

        Dim i As Integer = 0
        Dim bLOOP As Integer
        Dim cbi As Collection

        ' A point hits a tile when it lies within 130 pixels of the tile's corner, with the far
        ' edges excluded. The first match wins. Example: for a tile at (100, 200), (229, 329) hits
        ' and (230, 329) does not.
        For bLOOP = 0 To Me.cpFleet.Count - 1
            With Me.cpFleet(bLOOP)
                If e.X >= .X AndAlso _
                    e.X < (.X + 130) AndAlso _
                    e.Y >= .Y AndAlso _
                    e.Y < (.Y + 130) Then
                    i = bLOOP + 1
                    Exit For
                End If
            End With
        Next

        If i > 0 Then
            ' Work is done only when the mouse enters a different tile. A tile with no slot leaves
            ' the previous selection and its icons unchanged.
            If bSelectedShip <> i Then
                If Painter.WorldState.HasSlot(Painter.CompanyState.CurrentIsland, i) = True Then
                    '//消去して
                    Me.mA港画面_霧解除()
                    '//借りて
                    cbi = Painter.WorldState.BuildAvailableActions(Painter.CompanyState.CurrentIsland, i)
                    '//描画
                    If cbi.Count > 0 Then
                        mA港画面_アイテム描画(cbi, i)
                    End If
                    bSelectedShip = i
                    With Me.cbDragSourceHidden
                        ' The info panel is placed 220 pixels left of the tile and 10 pixels above
                        ' it. Example: a tile at (300, 200) gives (80, 190).
                        .Location = New Point(Me.cpFleet(bSelectedShip - 1).X - 200 - 20, Me.cpFleet(bSelectedShip - 1).Y - 10)
                        .Visible = False
                        Using cGRA As Graphics = Graphics.FromImage(.Image)
                            Dim cACT As Bitmap
                            cACT = GraphicsHelpers.CaptureControlsImage(Me.Disp)
                            '//出力元
                            cGRA.DrawImage(cACT, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                            cACT.Dispose()
                            Painter.DrawTileInfo(cGRA, Painter.WorldState.GetSlotKey(Painter.CompanyState.CurrentIsland, bSelectedShip), 0, 0)
                        End Using
                        .Refresh()
                        .Visible = True
                    End With
                End If
            End If

        ElseIf i = 0 AndAlso bSelectedShip > 0 Then

            ' Leaving all tiles clears the selection, so coming back to the same tile rebuilds its
            ' icons.
            Me.bSelectedShip = 0
            mA港画面_霧解除()
            Me.cbDragSourceHidden.Visible = False
        End If
    End Sub

    Private Sub Disp_MouseUp(sender As Object, e As MouseEventArgs) Handles Disp.MouseUp
    End Sub

    Private Sub Disp_MouseWheel(sender As Object, e As MouseEventArgs) Handles Disp.MouseWheel
        ' The market takes precedence when both flags are set.
        If bMerchantDialog Then
            fMarket.HandleMouseWheel(e)
        ElseIf bKILLQUEST Then
            fDestruction.AdjustCountByWheel(e)
        End If
    End Sub
#End Region

#Region "画面 サブ画面イベント"
    ''' <summary>
    ''' The sub-screen handlers below share one pattern. Opening-style events raise Refreshed,
    ''' closing-style events raise Closed, and finishing events (Dismissed, Ready, ReturnToPort,
    ''' Finished) call Redraw to repaint and restore the hovering state.
    ''' </summary>
    Private Sub fSaveLoad_GameReturned() Handles fSaveLoad.GameReturned
        Me.Redraw(False)
    End Sub
    Private Sub fSaveLoad_SlotChosen(bSLOT As Integer) Handles fSaveLoad.SlotChosen
        ' The chosen slot is stored in the session as text under "savelist".
        Painter.Session("savelist") = CStr(bSLOT)
    End Sub
    Private Sub fSaveLoad_LoadCompleted() Handles fSaveLoad.LoadCompleted
        Me.Redraw(False)
    End Sub
    Private Sub fSaveLoad_TitleReturned() Handles fSaveLoad.TitleReturned
        RaiseEvent Cancelled()
    End Sub
    Private Sub fSaveLoad_DialogOpening() Handles fSaveLoad.DialogOpening
        RaiseEvent Refreshed()
    End Sub
    Private Sub fSaveLoad_DialogClosed() Handles fSaveLoad.DialogClosed
        RaiseEvent Closed()
    End Sub

    Private Sub fManagement_Ready() Handles fManagement.Ready
        Me.Redraw(False)
    End Sub
    Private Sub fNegotiate_Ready() Handles fNegotiate.Ready
        Me.Redraw(False)
    End Sub

    Private Sub fStarting_ReturnToPort() Handles fStarting.ReturnToPort
        Me.Redraw(False)
    End Sub
    Private Sub fStarting_IslandSelected(bISLAND As Integer) Handles fStarting.IslandSelected
        ' SuspendPortScreen runs before the voyage starts. The voyage's VoyageCompleted event then
        ' leads to the result panel.
        SuspendPortScreen()
        fVoyage.Sail(bISLAND)
    End Sub
    Private Sub fStarting_Exit() Handles fStarting.Exit
        RaiseEvent Refreshed()
    End Sub
    Private Sub fStarting_Stay() Handles fStarting.Stay
        SuspendPortScreen()
        fResult.ShowResult(Nothing)
    End Sub

    Private Sub fMarket_Closed() Handles fMarket.Closed
        bMerchantDialog = False
        Me.Redraw(False)
    End Sub

    Private Sub fPreparationLine_Ready() Handles fPreparationLine.Ready
        Me.Redraw(False)
    End Sub
    Private Sub fPreparationLine_RankSelected(bNO As Integer, cSTATS As CharacterStats, cMEMBERS As Collection) Handles fPreparationLine.RankSelected
        fArena.RunTournament(bNO, cSTATS, cMEMBERS)
    End Sub
    Private Sub fPreparationLine_MazeSelected(bNO As Integer, cSTATS As CharacterStats, cMEMBERS As Collection) Handles fPreparationLine.MazeSelected
        fMaze.StartExploration(bNO, cSTATS, cMEMBERS)
    End Sub
    Private Sub fPreparationLine_DialogOpening() Handles fPreparationLine.DialogOpening
        RaiseEvent Refreshed()
    End Sub
    Private Sub fPreparationLine_DialogClosing() Handles fPreparationLine.DialogClosing
        RaiseEvent Closed()
    End Sub
    Private Sub fManagement_DialogOpening() Handles fManagement.DialogOpening
        RaiseEvent Refreshed()
    End Sub
    Private Sub fManagement_DialogClosing() Handles fManagement.DialogClosing
        RaiseEvent Closed()
    End Sub
    Private Sub fMarket_DialogOpening() Handles fMarket.DialogOpening
        RaiseEvent Refreshed()
    End Sub
    Private Sub fMarket_DialogClosed() Handles fMarket.DialogClosed
        RaiseEvent Closed()
    End Sub
    Private Sub fNegotiate_DialogOpening() Handles fNegotiate.DialogOpening
        RaiseEvent Refreshed()
    End Sub
    Private Sub fNegotiate_DialogClosing() Handles fNegotiate.DialogClosing
        RaiseEvent Closed()
    End Sub
    Private Sub fStarting_Refresh() Handles fStarting.Refresh
        ' fStarting's Refresh event raises Closed, not Refreshed.
        RaiseEvent Closed()
    End Sub

    Private Sub fVoyage_VoyageCompleted(cSTAT As StatBlock) Handles fVoyage.VoyageCompleted
        fResult.ShowResult(cSTAT)
    End Sub
    Private Sub fVoyage_VoyageStarting() Handles fVoyage.VoyageStarting
        RaiseEvent Refreshed()
    End Sub
    Private Sub fVoyage_VoyageEnding() Handles fVoyage.VoyageEnding
        RaiseEvent Closed()
    End Sub

    Private Sub fMaze_ExploreDone() Handles fMaze.ExploreDone
        Me.Redraw(False)
    End Sub
    Private Sub fMaze_ResultsShown() Handles fMaze.ResultsShown
        RaiseEvent Refreshed()
    End Sub
    Private Sub fMaze_ResultsHidden() Handles fMaze.ResultsHidden
        RaiseEvent Closed()
    End Sub

    Private Sub fConstruct_Ready() Handles fConstruct.Ready
        Me.Redraw(False)
    End Sub
    Private Sub fConstruct_DialogOpening() Handles fConstruct.DialogOpening
        RaiseEvent Refreshed()
    End Sub
    Private Sub fConstruct_DialogClosing() Handles fConstruct.DialogClosing
        RaiseEvent Closed()
    End Sub

    Private Sub fFormation_Ready() Handles fFormation.Ready
        Me.Redraw(False)
    End Sub
    Private Sub fFormation_DialogOpening() Handles fFormation.DialogOpening
        RaiseEvent Refreshed()
    End Sub
    Private Sub fFormation_DialogClosing() Handles fFormation.DialogClosing
        RaiseEvent Closed()
    End Sub

    Private Sub fChangeTradeitem_Dismissed() Handles fChangeTradeitem.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fChangeTradeitem_Opened() Handles fChangeTradeitem.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fChangeTradeitem_Closed() Handles fChangeTradeitem.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fAntiqueshop_Dismissed() Handles fAntiqueshop.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fAntiqueshop_Opened() Handles fAntiqueshop.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fAntiqueshop_Closed() Handles fAntiqueshop.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fBank_Dismissed() Handles fBank.Dismissed
        ' The first time the debt is paid off, IsUnlockedLate is set and scene 2 plays instead of
        ' a redraw. Setting the flag first makes the scene play only once. The scene's Finished
        ' handler does the redraw.
        If Painter.CompanyState.HasPaidOffDebt AndAlso Not Painter.CompanyState.IsUnlockedLate Then
            Painter.CompanyState.IsUnlockedLate = True
            Me.fScene.PlayScene(2)
        Else
            Me.Redraw(False)
        End If
    End Sub
    Private Sub fBank_Opened() Handles fBank.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fBank_Closed() Handles fBank.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fBlacksmith_Dismissed() Handles fBlacksmith.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fBlacksmith_Opened() Handles fBlacksmith.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fBlacksmith_Closed() Handles fBlacksmith.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fShipyard_Dismissed() Handles fShipyard.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fShipyard_Opened() Handles fShipyard.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fShipyard_Closed() Handles fShipyard.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fGovernment_Dismissed() Handles fGovernment.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fGovernment_Opened() Handles fGovernment.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fGovernment_Closed() Handles fGovernment.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fScene_Finished() Handles fScene.Finished
        ' Exited is raised before the redraw, so listeners react before the tile screen is
        ' repainted.
        RaiseEvent Exited()
        Me.Redraw(False)
    End Sub
    Private Sub fScene_Starting() Handles fScene.Starting
        RaiseEvent Saved()
    End Sub
    Private Sub fScene_Skipped() Handles fScene.Skipped
        RaiseEvent Refreshed()
    End Sub
    Private Sub fScene_Paused() Handles fScene.Paused
        RaiseEvent Closed()
    End Sub

    Private Sub fResult_Dismissed() Handles fResult.Dismissed
        ' After the result panel, the screen is suspended, then saved automatically, then redrawn,
        ' in that order.
        SuspendPortScreen()
        AutoSave()
        Me.Redraw(False)
    End Sub

    Private Sub fPub_Dismissed() Handles fPub.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fPub_Opened() Handles fPub.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fPub_Closed() Handles fPub.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fRecieve_Dismissed() Handles fRecieve.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fRecieve_Opened() Handles fRecieve.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fRecieve_Closed() Handles fRecieve.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fAgent_Dismissed() Handles fAgent.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fAgent_Opened() Handles fAgent.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fAgent_Closed() Handles fAgent.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fResult_Pressed() Handles fResult.Pressed
        RaiseEvent Cancelled()
    End Sub
    Private Sub fResult_Released() Handles fResult.Released
        SuspendPortScreen()
        ' The result panel's Released event plays scene 3 instead of returning to the tile screen.
        Me.fScene.PlayScene(3)
    End Sub
    Private Sub fResult_Opened() Handles fResult.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fResult_Closed() Handles fResult.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fArena_Finished() Handles fArena.Finished
        Me.Redraw(False)
        ' Leaving the arena also restarts the island background music.
        Painter.Config.FmodSoundBgmStart("島")
    End Sub
    Private Sub fArena_ResultShowing() Handles fArena.ResultShowing
        RaiseEvent Refreshed()
    End Sub
    Private Sub fArena_ResultClosed() Handles fArena.ResultClosed
        RaiseEvent Closed()
    End Sub

    Private Sub fInfomation_Dismissed() Handles fInfomation.Dismissed
        Me.Redraw(False)
    End Sub

    Private Sub fDirection_Dismissed() Handles fDirection.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fDirection_Opened() Handles fDirection.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fDirection_Closed() Handles fDirection.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub fQuestList_Dismissed() Handles fQuestList.Dismissed
        Me.Redraw(False)
    End Sub

    Private Sub fLab_Ready() Handles fLab.Ready
        Me.Redraw(False)
    End Sub

    Private Sub fSetting_Dismissed() Handles fSetting.Dismissed
        Me.Redraw(False)
    End Sub

    Private Sub fDestruction_Dismissed() Handles fDestruction.Dismissed
        Me.Redraw(False)
    End Sub
    Private Sub fDestruction_Opened() Handles fDestruction.Opened
        RaiseEvent Refreshed()
    End Sub
    Private Sub fDestruction_Closed() Handles fDestruction.Closed
        RaiseEvent Closed()
    End Sub
#End Region

    ''' <summary>
    ''' Signatures of the events this class raises. Only MessageRaised carries a value, a string.
    ''' The others are plain notifications.
    ''' </summary>
    Public Delegate Sub RefreshHandler()
    Public Delegate Sub ClosedHandler()
    Public Delegate Sub MessageHandler(pMSG As String)
    Public Delegate Sub SaveHandler()
    Public Delegate Sub ExitHandler()
    Public Delegate Sub CancelHandler()

End Class
