Imports System.Windows.Forms
Imports Game

' The player's jobs at the port, each driven through the screen that MapView opens for it.
Public Class JobTests
    ' Buying goods at the market: a shop cell dragged onto a cargo slot, then the command.
    <Fact>
    Public Sub GoodsDraggedOntoACargoSlotAreBoughtAndLoaded()
        TestGame.NewGame()
        Dim market As New MarketForm(Display())
        market.Open(True)
        Dim goods As CounterGroup = CType(CType(TestGame.Field(market, "shopGoods"), Collection)(1), CounterGroup)
        Dim slot As CrewSlot = CType(CType(TestGame.Field(market, "GoodsPopImg"), Collection)(1), CrewSlot)
        Dim cell As Point = CType(TestGame.Field(market, "GoodsPoint"), Point())(goods.Value1)
        Dim gold As Integer = Painter.CompanyState.Gold
        TestGame.Invoke(market, "DispSelect_MouseMove", market, Mouse(cell.X + 50, cell.Y + 50, MouseButtons.None))
        TestGame.Invoke(market, "DispSelect_MouseDown", market, Mouse(cell.X + 50, cell.Y + 50))
        TestGame.Invoke(market, "DispSelect_MouseMove", market, Mouse(slot.PosX + 25, slot.PosY + 25))
        TestGame.Invoke(market, "DispSelect_MouseUp", market, Mouse(slot.PosX + 25, slot.PosY + 25))
        Assert.True(slot.Quantity > 0)
        Dim bought As Integer = slot.Quantity
        Using TestGame.AnswerYes(market, GetType(MarketForm))
            TestGame.Invoke(market, "lblCMD_MouseClick", market, Mouse(0, 0))
        End Using
        Assert.Equal(gold - bought * goods.Value5, Painter.CompanyState.Gold)
        Assert.Equal(bought, Painter.FleetState.SumCrewAssigned(goods.Value3))
    End Sub

    ' Selling goods at the market: a click on a stock card selects all of it, then the command.
    <Fact>
    Public Sub CargoClickedOnTheSellScreenIsSoldForItsPrice()
        TestGame.NewGame()
        Dim slot As CrewSlot = CType(Painter.FleetState.BuildRecruitmentOffers(430)(1), CrewSlot)
        Painter.FleetState.AssignCrew(slot.ShipId, slot.SlotNo, 1, 4, 14, 0)   ' bought on island 14
        Painter.WorldState.IsActive = True   ' the one-off price bonus has been tried already
        Dim market As New MarketForm(Display())
        market.Open(False)
        Dim cell As Point = CType(TestGame.Field(market, "MemberImg"), Point())(0)
        TestGame.Invoke(market, "DispSelect_MouseMove", market, Mouse(cell.X + 50, cell.Y + 50, MouseButtons.None))
        TestGame.Invoke(market, "DispSelect_MouseClick", market, Mouse(cell.X + 50, cell.Y + 50))
        Dim entry As StockEntry = CType(CType(TestGame.Field(market, "persons"), Collection)(1), StockEntry)
        Assert.Equal(4, entry.SellCount)
        Assert.True(entry.SellPrice > 0)
        Dim gold As Integer = Painter.CompanyState.Gold
        Using TestGame.AnswerYes(market, GetType(MarketForm))
            TestGame.Invoke(market, "lblCMD_MouseClick", market, Mouse(0, 0))
        End Using
        Assert.Equal(gold + 4 * entry.SellPrice, Painter.CompanyState.Gold)
        Assert.Equal(0, Painter.FleetState.SumCrewAssigned(1))
    End Sub

    ' A voyage: island 14 picked on the departure chart, then sailed as MapView hands it on.
    <Fact>
    Public Sub AVoyageChosenOnTheChartEndsAtTheChosenIsland()
        TestGame.NewGame()
        Dim box As PictureBox = Display()
        Dim chart As New VoyageMapView(box)
        Dim voyage As New VoyageSimulator(box)
        Dim completed As Integer = 0
        AddHandler chart.IslandSelected, Sub(island) voyage.Sail(island)
        AddHandler voyage.VoyageCompleted, Sub(result) completed += 1
        chart.Redraw()
        ' Island 14 on the shipped chart, where its colour marks it on the hit-test image
        Dim spot As New Point(80, 50)
        TestGame.Invoke(chart, "pbMap_MouseMove", chart, Mouse(spot.X, spot.Y, MouseButtons.None))
        TestGame.Invoke(chart, "pbMap_Click", chart, Mouse(spot.X, spot.Y))
        Assert.Equal(1, completed)
        Assert.Equal(14, Painter.CompanyState.CurrentIsland)
    End Sub

    ' The departure chart: the mouse pressed on island 14, dragged off the chart and released there.
    <Fact>
    Public Sub ADragOffTheDepartureChartSailsNowhere()
        TestGame.NewGame()
        Dim chart As New VoyageMapView(Display())
        Dim chosen As Integer = 0
        AddHandler chart.IslandSelected, Sub(island) chosen = island
        chart.Redraw()
        TestGame.Invoke(chart, "pbMap_MouseMove", chart, Mouse(80, 50, MouseButtons.None))
        TestGame.Invoke(chart, "pbMap_MouseMove", chart, Mouse(-5, 600, MouseButtons.Left))
        TestGame.Invoke(chart, "pbMap_Click", chart, Mouse(-5, 600))
        Assert.Equal(0, chosen)
    End Sub

    ' The departure chart: island 14 pointed at, then the fleet's own island 13 clicked.
    <Fact>
    Public Sub AClickOnTheCurrentIslandAfterPointingAtAnotherSailsNowhere()
        TestGame.NewGame()
        Dim chart As New VoyageMapView(Display())
        Dim chosen As Integer = 0
        AddHandler chart.IslandSelected, Sub(island) chosen = island
        chart.Redraw()
        TestGame.Invoke(chart, "pbMap_MouseMove", chart, Mouse(80, 50, MouseButtons.None))
        TestGame.Invoke(chart, "pbMap_MouseMove", chart, Mouse(10, 10, MouseButtons.None))
        TestGame.Invoke(chart, "pbMap_Click", chart, Mouse(10, 10))
        Assert.Equal(0, chosen)
    End Sub

    ' The shipyard: a ship's row checked in the purchase list, then 購入する.
    <Fact>
    Public Sub AShipCheckedInTheShipyardListIsBought()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        Painter.CompanyState.Lumber = 1000
        Dim grade As Integer = 0
        Dim count As Integer = 0
        Painter.CompanyState.ComputeLevelBonus(grade, count)
        Painter.CompanyState.AddUpgradeLevel(grade, count)
        Painter.CompanyState.ApplyLevelBonus()   ' the fleet-size permit that a second ship needs
        Dim yard As New ShipyardScreen(Display())
        yard.BeginMode(GameLabels.ActionKind.Purchase, Painter.WorldState.GetSlotKey(13, 2))
        Dim list As GraphicalGrid = CType(TestGame.Field(yard, "_cList"), GraphicalGrid)
        Assert.True(list.MaxRowIndex >= 0)
        TestGame.Invoke(list, "CustomGrid_MouseMove", list, Mouse(10, list.RowHeight + 5, MouseButtons.None))
        TestGame.Invoke(list, "CustomGrid_Click", list, EventArgs.Empty)
        Assert.Equal(0, list.CheckedRowIndex)
        Dim price As Integer = CInt(list.GetCellText(0, 12))
        Dim ships As Integer = Painter.FleetState.GetVesselCount()
        Using TestGame.AnswerYes(yard, GetType(ChoiceOverlay))
            Confirm(yard)
        End Using
        Assert.Equal(ships + 1, Painter.FleetState.GetVesselCount())
        Assert.Equal(100000 - price, Painter.CompanyState.Gold)
    End Sub

    ' The antique shop: an item checked in the shop's list, then 購入する.
    <Fact>
    Public Sub AnAntiqueCheckedInTheListIsBought()
        TestGame.NewGame()
        Dim shop As New AntiqueShopPanel(Display())
        shop.EnterMode(GameLabels.ActionKind.Purchase, 14)
        Dim list As GraphicalGrid = CType(TestGame.Field(shop, "_cList"), GraphicalGrid)
        Assert.True(list.MaxRowIndex >= 0)
        Dim stock As Integer = list.MaxRowIndex + 1
        TestGame.Invoke(list, "CustomGrid_MouseMove", list, Mouse(10, list.RowHeight + 5, MouseButtons.None))
        TestGame.Invoke(list, "CustomGrid_Click", list, EventArgs.Empty)
        Assert.True(list.IsRowChecked(0))
        Dim price As Integer = CInt(list.GetCellText(0, 2))
        Assert.True(price > 0)
        Painter.CompanyState.Gold = price   ' the shop's stock is random; exactly its price is enough
        Using TestGame.AnswerYes(shop, GetType(ChoiceOverlay))
            Confirm(shop)
        End Using
        Assert.Equal(0, Painter.CompanyState.Gold)
        Assert.Equal(stock - 1, Painter.WorldState.GetItemRows(Painter.WorldState.GetSlotKey(13, 14)).Count)
    End Sub

    ' Discarding cargo: two units picked with the wheel over a stock card, then 破棄する.
    <Fact>
    Public Sub CargoPickedWithTheWheelIsDiscardedForItsFee()
        TestGame.NewGame()
        Dim slot As CrewSlot = CType(Painter.FleetState.BuildRecruitmentOffers(430)(1), CrewSlot)
        Painter.FleetState.AssignCrew(slot.ShipId, slot.SlotNo, 1, 4, 14, 0)   ' bought on island 14
        Dim panel As New ShopPanel(Display())
        panel.Reload()
        Dim cell As Point = CType(TestGame.Field(panel, "positions"), Point())(0)
        TestGame.Invoke(panel, "DisplayBox_MouseMove", panel, Mouse(cell.X + 50, cell.Y + 50, MouseButtons.None))
        panel.AdjustCountByWheel(New MouseEventArgs(MouseButtons.None, 0, cell.X + 50, cell.Y + 50, -120))
        panel.AdjustCountByWheel(New MouseEventArgs(MouseButtons.None, 0, cell.X + 50, cell.Y + 50, -120))
        Dim gold As Integer = Painter.CompanyState.Gold
        Using TestGame.AnswerYes(panel, GetType(ChoiceOverlay))
            Confirm(panel)
        End Using
        Assert.Equal(2, Painter.FleetState.SumCrewAssigned(1))
        Assert.Equal(gold - 2 * Painter.IslandCatalog.FindEnemy(1).Wisdom * 10, Painter.CompanyState.Gold)
    End Sub

    ' The harbor: the last offer's panel (an ordinary offer; accepting a request row's offer drops all of them) clicked and the request accepted.
    <Fact>
    Public Sub AnOfferClickedAtTheHarborIsAccepted()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        Dim harbor As New HarborPanel(Display())
        harbor.ShowPort(GameLabels.ActionKind.Request, 10)
        Dim deliveries As Integer = CInt(TestGame.Field(harbor, "mDeliveries"))
        Dim offers As Integer = Painter.WorldState.GetOffers().Count
        Assert.True(offers > 0)
        Dim panels() As PictureBox = CType(TestGame.Field(harbor, "mPanels"), PictureBox())
        Using TestGame.AnswerYes(harbor, GetType(ChoiceOverlay))
            TestGame.Invoke(harbor, "Panel_MouseClick", panels(deliveries + offers - 1), Mouse(0, 0))
        End Using
        Assert.Equal(1, Painter.WorldState.GetRequestCount())
        Assert.Equal(offers - 1, Painter.WorldState.GetOffers().Count)
    End Sub

    ' The formation screen: a member's tile clicked, then 武器, and a weapon picked from the list.
    <Fact>
    Public Sub AWeaponPickedOnTheFormationScreenIsEquipped()
        TestGame.NewGame()
        Dim formation As New FormationScreen(Display())
        formation.ClearSelection()
        Dim member As Integer = CType(TestGame.Field(formation, "_slotIds"), Integer())(0)
        Assert.True(member > 0)
        Dim weapon As Integer = 0
        For Each item As QuestRecord In Painter.IslandCatalog.BossList()
            If weapon = 0 AndAlso item.Stage = Painter.IslandCatalog.FindDialog(member).Stat17 Then weapon = item.QuestId
        Next
        Assert.True(weapon > 0)
        Painter.Finance.AddFacility(weapon)
        Assert.NotEqual(weapon, Painter.Finance.FindCharacter(member).Level)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim tiles() As PictureBox = CType(GetType(FleetPanel).GetField("SlotPictures", flags).GetValue(formation), PictureBox())
        GetType(FleetPanel).GetMethod("SlotPicture_MouseClick", flags).Invoke(formation, {tiles(0), Mouse(0, 0)})
        Using PickFirstRow(formation, GetType(FleetPanel))
            TestGame.Invoke(formation, "lbWeapon_MouseClick", formation, Mouse(0, 0))
        End Using
        Assert.Equal(weapon, Painter.Finance.FindCharacter(member).Level)
    End Sub

    ' The maze entry check: a formation picked from the list, its command off while a position is
    ' empty, and on once members fill every position.
    <Fact>
    Public Sub TheMazeEntryIsRefusedUntilEveryPositionHoldsAMember()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        Dim actions As New List(Of String)
        For Each r As Row In Painter.WorldState.BuildAvailableActions(13, 6)
            actions.Add(r.GetText(1))
        Next
        Assert.Contains(CStr(CInt(GameLabels.ActionKind.Explore)), actions)
        Dim panel As New FormationPanel(Display())
        panel.Open(Painter.WorldState.GetSlotKey(13, 6), GameLabels.ActionKind.Explore)
        TestGame.Invoke(panel, "lblSelectLine_Click", panel, Mouse(0, 0))
        Dim lines As Object = TestGame.Field(panel, "_fSelectLine")
        Dim list As GraphicalGrid = CType(TestGame.Field(lines, "_List"), GraphicalGrid)
        TestGame.Invoke(list, "CustomGrid_MouseMove", list, Mouse(10, list.RowHeight + 5, MouseButtons.None))
        TestGame.Invoke(list, "CustomGrid_Click", list, EventArgs.Empty)
        TestGame.Invoke(lines, "Controls_Click", CType(TestGame.Field(lines, "Controls"), Label())(1), Mouse(0, 0))
        Dim positions As Integer = Painter.Expedition.GetLocationTier(CInt(TestGame.Field(panel, "iExpeditionID")))
        Assert.True(positions > 0)

        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim command As Label = CType(GetType(FleetPanel).GetField("BT_Button", flags).GetValue(panel), Label())(1)
        Assert.False(command.Enabled)
        Dim tiles() As PictureBox = CType(GetType(FleetPanel).GetField("SlotPictures", flags).GetValue(panel), PictureBox())
        For i As Integer = 0 To positions - 1
            GetType(FleetPanel).GetMethod("SlotPicture_MouseClick", flags).Invoke(panel, {tiles(i), Mouse(0, 0)})
        Next
        Assert.True(command.Enabled)
    End Sub

    ' The smithy: a researched sword checked in the forge list (the island's weapon group), then 作成する.
    <Fact>
    Public Sub AResearchedSwordCheckedAtTheSmithyIsForged()
        TestGame.NewGame()
        Painter.Finance.UnlockFacility(2)
        Painter.CompanyState.Gold = 100000
        Painter.CompanyState.AddWorkshopLevel(0, 40)
        Dim smithy As New SmithyScreen(Display())
        smithy.Open(GameLabels.ActionKind.Create, Painter.WorldState.GetSlotKey(13, 13))
        Dim list As GraphicalGrid = CType(TestGame.Field(smithy, "_cList"), GraphicalGrid)
        Assert.Equal(0, list.MaxRowIndex)
        TestGame.Invoke(list, "CustomGrid_MouseMove", list, Mouse(10, list.RowHeight + 5, MouseButtons.None))
        TestGame.Invoke(list, "CustomGrid_Click", list, EventArgs.Empty)
        Dim cost As Integer = Painter.Finance.GetCost(GameLabels.ActionKind.Renovate, 2)
        Using TestGame.AnswerYes(smithy, GetType(ChoiceOverlay))
            Confirm(smithy)
        End Using
        Assert.Equal(1, Painter.Finance.GetStock(2))
        Assert.Equal(0, Painter.CompanyState.GetWorkshopLevel(0))
        Assert.Equal(100000 - cost, Painter.CompanyState.Gold)
    End Sub

    ' The formation screen's 行動力回復: a dish picked from the list gives back action points.
    <Fact>
    Public Sub ADishPickedForActionPointsRestoresThem()
        TestGame.NewGame()
        Painter.Finance.AddCraftedStock(2, 1)
        Dim full As Integer = Painter.CompanyState.Energy
        Painter.CompanyState.SpendEnergy(7)
        Dim formation As New FormationScreen(Display())
        formation.ClearSelection()
        Using PickFirstRow(formation, GetType(FleetPanel))
            TestGame.Invoke(formation, "lbAPrecover_MouseClick", formation, Mouse(0, 0))
        End Using
        Assert.Equal(full, Painter.CompanyState.Energy)
        Assert.Equal(0, Painter.Finance.GetCraftStock(2))
    End Sub

    ' The lab as MapView opens it for 研究 (True) or 薬作成 (False): the first row of its list
    ' picked, then the first members checked and 実行する.
    Private Shared Sub RunLab(lab As ResearchPanel, research As Boolean, members As Integer)
        lab.SetMode(research)
        Using PickFirstRow(lab, GetType(FleetPanel))
            TestGame.Invoke(lab, "selectItem", lab, Mouse(0, 0))
        End Using
        RunWithMembers(lab, members)
    End Sub

    ' 薬作成: the two starting members research the herbs of a 修復 request's reward, one run a
    ' turn, to a hundred in four turns; 傷薬 is then made of three herbs.
    <Fact>
    Public Sub HerbsResearchedByTheStartingPairAreMadeIntoASalve()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        Painter.Finance.AddFacility(1, 10)
        Dim lab As New ResearchPanel(Display())
        Dim turnEnd As New MouseClickPanel(Display())
        For run As Integer = 1 To 4
            RunLab(lab, True, 2)
            Using TestGame.AnswerYes(turnEnd, GetType(ChoiceOverlay))
                turnEnd.ShowResult(Nothing)
            End Using
        Next
        Assert.Equal(100, Painter.Finance.GetResearchProgress(1))
        Assert.Equal(6, Painter.Finance.GetStock(1))
        RunLab(lab, False, 1)
        Assert.True(Painter.Finance.GetCraftStock(1) > 0)
        Assert.Equal(3, Painter.Finance.GetStock(1))
    End Sub

    ' 薬を使う on the formation screen: a member hurt (as a maze fight leaves one) checked, then 傷薬
    ' picked from the list; it gives back 20 HP.
    <Fact>
    Public Sub ASalvePickedForAHurtMemberHealsThem()
        TestGame.NewGame()
        Painter.Finance.AddCraftedStock(1, 1)
        Dim formation As New FormationScreen(Display())
        formation.ClearSelection()
        Dim member As PlayerSave = Painter.Finance.FindCharacter(CType(TestGame.Field(formation, "_slotIds"), Integer())(0))
        member.Turns = 5
        ClickMember(formation, 0)
        Using PickFirstRow(formation, GetType(FleetPanel))
            TestGame.Invoke(formation, "lbMedicine_MouseClick", formation, Mouse(0, 0))
        End Using
        Assert.Equal(25, member.Turns)
        Assert.Equal(0, Painter.Finance.GetCraftStock(1))
    End Sub
End Class
