Partial Public Class MapView

#Region "画面 構築"
    ''' <summary>
    ''' Builds the port screen on the form: the 1120x630 display, the tile squares, the ship cards,
    ''' the menu, the action icons, the info card and every sub-screen, all placed on the display.
    ''' Nothing is drawn until Redraw.
    ''' </summary>
    Public Sub New(owner As MainForm)
        Dim bLOOP As Integer

        Me.Disp = New PictureBox
        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(1120, 630)
            .Image = CommonUtils.CreateBitmap(1120, 630)
        End With
        owner.Controls.Add(Me.Disp)

        ' Tile squares, 1-based tile i at cpFleet(i - 1): five columns right of the island panel and
        ' four rows from its top, so the last row ends at y 590.
        ReDim Me.cpFleet(19)
        For bLOOP = 0 To Me.cpFleet.Count - 1
            Me.cpFleet(bLOOP) = New Point(400 + (bLOOP Mod 5) * 140, bZEROPY + (bLOOP \ 5) * 135)
        Next

        ' Ship cards, one per fleet order (five ships at most), under the island panel.
        ReDim Me.pcMAP(4)
        For bLOOP = 0 To Me.pcMAP.Count - 1
            Me.pcMAP(bLOOP) = New PictureBox
            With Me.pcMAP(bLOOP)
                .Location = New Point(bZEROPT, 330 + bLOOP * 55)
                .Size = New Size(160, 50)
                .Image = CommonUtils.CreateBitmap(160, 50)
                .Tag = bLOOP
                .AllowDrop = True
                .Visible = False
                AddHandler .MouseEnter, AddressOf mA港画面_船マウスエンター
                AddHandler .MouseLeave, AddressOf mA港画面_船マウスリーブ
                AddHandler .MouseClick, AddressOf mA港画面_船マウスクリック
                AddHandler .MouseDown, AddressOf mA港画面_アイテムマウスダウン
                AddHandler .MouseUp, AddressOf mA港画面_アイテムマウスアップ
                AddHandler .GiveFeedback, AddressOf mA港画面_アイテムドラッグイメージ生成
                AddHandler .DragOver, AddressOf mA港画面_船ドラッグオーバー
                AddHandler .DragDrop, AddressOf mA港画面_船ドラッグドロップ
            End With
            Me.Disp.Controls.Add(Me.pcMAP(bLOOP))
        Next

        ' Menu buttons along the bottom under the tiles; the click handler reads the caption.
        Dim cCAPTION() As String = {"セーブ", "ロード", "設定", "情報", "依頼", "編成", "研究", "薬作成"}
        ReDim Me.pHexes(cCAPTION.Count - 1)
        For bLOOP = 0 To Me.pHexes.Count - 1
            Me.pHexes(bLOOP) = New OverlayPictureBox(Me.Disp)
            With Me.pHexes(bLOOP)
                .Location = New Point(400 + bLOOP * 90, 600)
                .CanvasSize = New Size(80, 25)
                .Caption = cCAPTION(bLOOP)
                .SetMainImage(mB港画面_メニュー画像(cCAPTION(bLOOP), Color.White))
                .SetHoverImage(mB港画面_メニュー画像(cCAPTION(bLOOP), Color.Gold))
                .Tag = bLOOP
                .AllowDrop = True
                AddHandler .MouseClick, AddressOf mA港画面_メニュークリック
                AddHandler .DragEnter, AddressOf mA港画面_メニュードラッグエンター
            End With
        Next

        ' Action icons, 40x40, placed over the hovered tile in rows of three by mA港画面_アイテム描画.
        ReDim Me.cbDragSource(8)
        ReDim Me.bHavItem(8)
        For bLOOP = 0 To Me.cbDragSource.Count - 1
            Me.cbDragSource(bLOOP) = New PictureBox
            With Me.cbDragSource(bLOOP)
                .Size = New Size(40, 40)
                .Image = CommonUtils.CreateBitmap(40, 40)
                .Tag = bLOOP
                .Visible = False
                AddHandler .MouseEnter, AddressOf mA港画面_アイテム拡大時霧挿入
                AddHandler .MouseLeave, AddressOf mA港画面_アイテム縮小時霧挿入
                AddHandler .MouseClick, AddressOf mA港画面_アイテムクリック
                AddHandler .DoubleClick, AddressOf mA港画面_アイテムダブルクリック
                AddHandler .MouseHover, AddressOf mA港画面_アイテムホバー
            End With
            Me.Disp.Controls.Add(Me.cbDragSource(bLOOP))
        Next

        ' The 200x150 card that shows the hovered tile's info or the hovered ship.
        Me.cbDragSourceHidden = New PictureBox
        With Me.cbDragSourceHidden
            .Size = New Size(200, 150)
            .Image = CommonUtils.CreateBitmap(200, 150)
            .Visible = False
        End With
        Me.Disp.Controls.Add(Me.cbDragSourceHidden)

        ' Sub-screens. The save menu opens on the page last chosen.
        Me.fSaveLoad = New SaveLoadMenu(Me.Disp, CInt(Val(Painter.Session("savelist"))))
        Me.fNegotiate = New CaptainCabinFirst(Me.Disp)
        Me.fManagement = New CaptainCabinSecond(Me.Disp)
        Me.fStarting = New VoyageMapView(Me.Disp)
        Me.fVoyage = New VoyageSimulator(Me.Disp)
        Me.fMarket = New MarketForm(Me.Disp)
        Me.fPreparationLine = New FormationPanel(Me.Disp)
        Me.fMaze = New DungeonScreen(Me.Disp)
        Me.fConstruct = New CaptainRoomScreen(Me.Disp)
        Me.fFormation = New FormationScreen(Me.Disp)
        Me.fLab = New ResearchPanel(Me.Disp)
        Me.fChangeTradeitem = New CaptainRoomPanel(Me.Disp)
        Me.fShipyard = New ShipyardScreen(Me.Disp)
        Me.fBlacksmith = New SmithyScreen(Me.Disp)
        Me.fBank = New BankPanel(Me.Disp)
        Me.fAntiqueshop = New AntiqueShopPanel(Me.Disp)
        Me.fGovernment = New GovernmentOffice(Me.Disp)
        Me.fScene = New StoryPlayer(Me.Disp)
        Me.fPub = New Tavern(Me.Disp)
        Me.fRecieve = New HarborPanel(Me.Disp)
        Me.fResult = New MouseClickPanel(Me.Disp)
        Me.fAgent = New ProxyGatherPanel(Me.Disp)
        Me.fArena = New ArenaPanel(Me.Disp)
        Me.fInfomation = New CaptainRoom(Me.Disp)
        Me.fDirection = New PortProduction(Me.Disp)
        Me.fQuestList = New PortRequests(Me.Disp)
        Me.fSetting = New CaptainRoom2(Me.Disp)
        Me.fDestruction = New ShopPanel(Me.Disp)
    End Sub

    ''' <summary>
    ''' An 80x25 menu face: the caption over a dark box, in the given colour.
    ''' </summary>
    Private Function mB港画面_メニュー画像(pCAPTION As String, pCOLOR As Color) As Bitmap
        Dim cB As Bitmap = CommonUtils.CreateBitmap(80, 25)
        Using cGRA As Graphics = Graphics.FromImage(cB)
            CommonUtils.OverlayColorOnGraphics(cGRA, New Point(0, 0), New Size(80, 25), Color.Black, 50)
            CommonUtils.DrawText(cGRA, pCAPTION, Painter.MediumFont, New RectangleF(0, 0, 80, 25), pCOLOR, StringAlignment.Center, StringAlignment.Center, False)
            CommonUtils.DrawBorder(cGRA, New Rectangle(0, 0, 80, 25), 1, pCOLOR)
        End Using
        Return cB
    End Function

    ''' <summary>
    ''' Leaves the port screen for a voyage, a turn result or a story scene: hover, the action icons
    ''' and the info card stop until the next Redraw.
    ''' </summary>
    Private Sub SuspendPortScreen()
        bDragDropPhase = False
        bSelectedShip = 0
        Me.mA港画面_霧解除()
        Me.cbDragSourceHidden.Visible = False
    End Sub

    ''' <summary>
    ''' With Session("autosave") on, saves the game as each turn begins, in turn into the slots "0",
    ''' "00" and "000" that the load list offers.
    ''' </summary>
    Private Sub AutoSave()
        If Painter.Session("autosave") = CStr(True) Then
            Dim bSLOT As Integer = CInt(Val(Painter.Session("autosaveswitch"))) Mod 3
            Me.fSaveLoad.Open(New String("0"c, bSLOT + 1))
            Painter.Session("autosaveswitch") = CStr((bSLOT + 1) Mod 3)
        End If
    End Sub
#End Region

End Class
