Imports System.Windows.Forms
Imports Game

' Port screens driven through their own handlers: remote production, the ship sale, the harbor's
' offer fee, the agency's ticket and the antique shop's buy-back list; and an accepted request's
' last turn.
Public Class PortDefectTests
    ' The first row of a grid under the pointer, then clicked.
    Private Shared Sub CheckFirstRow(list As GraphicalGrid)
        TestGame.Invoke(list, "CustomGrid_MouseMove", list, Mouse(10, list.RowHeight + 5, MouseButtons.None))
        TestGame.Invoke(list, "CustomGrid_Click", list, EventArgs.Empty)
    End Sub

    ' A new game with a farm built on island 13 with no product yet, seen from island 14; its key.
    Private Shared Function BuildRemoteFarm() As Integer
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        Dim key As Integer = world.GetSlotKey(13, 8)
        world.Activate(key)
        world.SetSlotBuilding(key, 2, 1)
        Assert.True(world.TryCompleteLevelUp(key, 10))
        world.CollectUnlockedItems(New Collection)   ' the goods known, as a sale's rank reward finds them
        Painter.CompanyState.CurrentIsland = 14
        Return key
    End Function

    ' Remote production: a farm built on island 13 with no product yet, seen from island 14. The
    ' pointer on its row shows it, and a product is then ordered for it.
    <Fact>
    Public Sub AFarmWithNoProductShowsInRemoteProductionAndTakesAnOrder()
        Dim key As Integer = BuildRemoteFarm()
        Dim world As BountyBoard = Painter.WorldState
        Dim port As New PortProduction(Display())
        port.ReloadPort()
        Dim list As GraphicalGrid = CType(TestGame.Field(port, "_cList"), GraphicalGrid)
        Assert.Equal(0, list.MaxRowIndex)
        TestGame.Invoke(list, "CustomGrid_MouseMove", list, Mouse(10, list.RowHeight + 5, MouseButtons.None))
        Dim trade As HoverPictureBox = CType(TestGame.Field(port, "_lbTrade"), HoverPictureBox)
        Assert.Equal("生産交易品　", trade.Text)

        TestGame.Invoke(list, "CustomGrid_Click", list, EventArgs.Empty)
        Dim gold As Integer = Painter.CompanyState.Gold
        Using PickFirstRow(port, GetType(ChoiceOverlay))
            TestGame.Invoke(port, "SelectTrade", trade, Mouse(0, 0))
        End Using
        Assert.True(world.FindSlot(key).Value8 > 0)
        Assert.Equal(gold - world.GetFeeEstimate(14, 13), Painter.CompanyState.Gold)
    End Sub

    ' The same farm's row checked, then clicked again to clear it: its labels go, and a click on
    ' 生産交易品 orders nothing.
    <Fact>
    Public Sub AFarmUncheckedInRemoteProductionTakesNoOrder()
        Dim key As Integer = BuildRemoteFarm()
        Dim world As BountyBoard = Painter.WorldState
        Dim port As New PortProduction(Display())
        Painter.MainForm.Show()
        port.ReloadPort()
        Dim list As GraphicalGrid = CType(TestGame.Field(port, "_cList"), GraphicalGrid)
        Dim trade As HoverPictureBox = CType(TestGame.Field(port, "_lbTrade"), HoverPictureBox)
        CheckFirstRow(list)
        Assert.True(trade.Visible)
        CheckFirstRow(list)
        Assert.False(list.IsRowChecked(0))
        Assert.False(trade.Visible)
        Dim gold As Integer = Painter.CompanyState.Gold
        Using PickFirstRow(port, GetType(ChoiceOverlay))
            TestGame.Invoke(port, "SelectTrade", trade, Mouse(0, 0))
        End Using
        Assert.Equal(gold, Painter.CompanyState.Gold)
        Assert.Equal(0, world.FindSlot(key).Value8)
    End Sub

    ' A farm that sends its goods to another as a material: a new product for either one ends the
    ' shipment on both sides.
    <Fact>
    Public Sub ANewProductEndsAShipmentOnBothSides()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        Dim source As ExtendedCounters = world.FindSlot(world.GetSlotKey(13, 8))
        Dim target As ExtendedCounters = world.FindSlot(world.GetSlotKey(13, 7))
        Assert.True(source.Value1 > 0 AndAlso target.Value1 > 0)
        world.AssignSlot(target.Value1, 0, source.Value1)
        Assert.Equal(source.Value1, target(0))
        Assert.Equal(target.Value1, source.Value15)
        world.ChangeShipmentProduct(target.Value1, 1)
        Assert.Equal(0, target(0))
        Assert.Equal(0, source.Value15)

        world.AssignSlot(target.Value1, 0, source.Value1)
        world.ChangeShipmentProduct(source.Value1, 1)
        Assert.Equal(0, source.Value15)
        Assert.Equal(0, target(0))
    End Sub

    ' The shipyard's sale: the first ship's card clicked, then 売却する; it pays half its price.
    <Fact>
    Public Sub AShipSoldAtTheShipyardPaysHalfItsPrice()
        TestGame.NewGame()
        Dim yard As New ShipyardScreen(Display())
        yard.BeginMode(GameLabels.ActionKind.Sell)
        Dim ship As CounterBlock = Painter.FleetState.GetVesselByOrder(1)
        Dim price As Integer = Painter.IslandCatalog.FindMap(ship.Attack).MagicPoints
        Dim cards() As PictureBox = CType(TestGame.Field(yard, "shipButtons"), PictureBox())
        TestGame.Invoke(yard, "ShipButton_MouseClick", cards(0), Mouse(0, 0))
        Dim gold As Integer = Painter.CompanyState.Gold
        Using PickFirstRow(yard, GetType(ChoiceOverlay))
            TestGame.Invoke(yard, "ExecuteAction")
        End Using
        Assert.Equal(0, Painter.FleetState.GetVesselCount())
        Assert.True(price \ 2 > 0)
        Assert.Equal(gold + price \ 2, Painter.CompanyState.Gold)
    End Sub

    ' The shipyard's cabin change: a room chosen for a lower-deck cabin, then the ship's card
    ' clicked again and the question answered 「いいえ」: the chosen room is kept.
    <Fact>
    Public Sub AChosenCabinRoomIsKeptWhenTheShipSwitchIsRefused()
        TestGame.NewGame()
        Dim yard As New ShipyardScreen(Display())
        yard.BeginMode(GameLabels.ActionKind.Change)
        Dim cards() As PictureBox = CType(TestGame.Field(yard, "shipButtons"), PictureBox())
        TestGame.Invoke(yard, "ShipButton_MouseClick", cards(0), Mouse(0, 0))
        Dim cabins As Collection = CType(TestGame.Field(yard, "cabinEntries"), Collection)
        Dim cabin As CabinEntry = CType(cabins(cabins.Count), CabinEntry)   ' a lower-deck cabin
        Assert.False(cabin.IsUpperRow)
        TestGame.Invoke(yard, "Disp2_MouseMove", Nothing, Mouse(cabin.X + 10, cabin.Y + 10, MouseButtons.None))
        Using PickFirstRow(yard, GetType(ChoiceOverlay))
            TestGame.Invoke(yard, "Disp2_MouseClick", Nothing, Mouse(cabin.X + 10, cabin.Y + 10))
        End Using
        Assert.True(cabin.NewWork > 0)
        Dim field As Reflection.FieldInfo = GetType(ChoiceOverlay).GetField("_cMSG", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim asked As Integer = 0
        Using no As New Timer With {.Interval = 100}
            AddHandler no.Tick, Sub()
                                    Dim dialog As Object = field.GetValue(yard)
                                    If dialog Is Nothing Then Return
                                    asked += 1
                                    TestGame.Invoke(dialog, "lblCancel_Click", Nothing, EventArgs.Empty)
                                End Sub
            no.Start()
            TestGame.Invoke(yard, "ShipButton_MouseClick", cards(0), Mouse(0, 0))
        End Using
        Assert.Equal(1, asked)
        Assert.Same(cabins, TestGame.Field(yard, "cabinEntries"))
    End Sub

    ' The harbor: an offer whose fee is more than the money held is refused and costs nothing.
    <Fact>
    Public Sub AnOfferWhoseFeeIsNotHeldIsRefused()
        TestGame.NewGame()
        Dim harbor As New HarborPanel(Display())
        harbor.ShowPort(GameLabels.ActionKind.Request, 10)
        Dim deliveries As Integer = CInt(TestGame.Field(harbor, "mDeliveries"))
        Dim i As Integer = 1
        Do Until CType(Painter.WorldState.GetOffers()(i), AttributeStats).Attribute11 > 0
            i += 1
        Loop
        Dim offer As AttributeStats = CType(Painter.WorldState.GetOffers()(i), AttributeStats)
        Painter.CompanyState.Gold = offer.Attribute11 - 1
        Dim panels() As PictureBox = CType(TestGame.Field(harbor, "mPanels"), PictureBox())
        Using PickFirstRow(harbor, GetType(ChoiceOverlay))
            TestGame.Invoke(harbor, "Panel_MouseClick", panels(deliveries + i - 1), Mouse(0, 0))
        End Using
        Assert.Equal(offer.Attribute11 - 1, Painter.CompanyState.Gold)
        Assert.Equal(0, Painter.WorldState.GetRequestCount())
    End Sub

    ' The agency: 依頼する stays off for a row whose ticket is not held; with the ticket the order
    ' is placed and the ticket taken.
    <Fact>
    Public Sub TheAgencyTakesAnOrderOnlyForATicketHeld()
        TestGame.NewGame()
        Painter.Expedition.AddMemberTrait(1, 1)   ' an item found in the first maze
        Dim agency As New ProxyGatherPanel(Display())
        agency.BeginProxyRequest(1)
        Dim list As GraphicalGrid = CType(TestGame.Field(agency, "_cList"), GraphicalGrid)
        Assert.True(list.MaxRowIndex >= 0)
        Dim grade As Integer = Painter.IslandCatalog.FindBoss(CInt(list.GetCellTextByHeader(0, "ID"))).Duration
        Assert.Equal(0, Painter.CompanyState(grade))
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim buttons() As HoverLabel = CType(GetType(ChoiceOverlay).GetField("menuButtons", flags).GetValue(agency), HoverLabel())
        CheckFirstRow(list)
        Assert.False(buttons(1).Enabled)

        Painter.CompanyState.AddUpgradeLevel(grade, 1)
        CheckFirstRow(list)   ' unchecked
        CheckFirstRow(list)   ' checked again, the ticket held
        Assert.True(buttons(1).Enabled)
        Using PickFirstRow(agency, GetType(ChoiceOverlay))
            GetType(ChoiceOverlay).GetMethod("MenuButton_MouseClick", flags).Invoke(agency, {buttons(1), Mouse(0, 0)})
        End Using
        Assert.Equal(0, Painter.CompanyState(grade))
        Assert.False(Painter.Finance.IsProxyFree(1))
    End Sub

    ' An accepted request at its last turn (0 left) is dropped at the turn's end, and counted.
    <Fact>
    Public Sub ARequestAtItsLastTurnIsDroppedAndCountedAtTheTurnsEnd()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        Painter.CompanyState.Gold = 100000
        Dim i As Integer = 1
        Do Until CType(world.GetOffers()(i), AttributeStats).Attribute02 = 0
            i += 1
        Loop
        Dim destination As Integer = CType(world.GetOffers()(i), AttributeStats).Attribute05
        world.ResolveOffer(i - 1)
        CType(world.GetRequestsByRegion(destination)(1), AttributeStats).Attribute04 = 0
        Assert.Equal(1, world.ProcessTurn().Kills)
        Assert.Equal(0, world.GetRequestCount())
    End Sub

    ' The antique shop's 買取 list drawn with a crafted item held, whose row has an empty colour.
    <Fact>
    Public Sub TheBuyBackListShowsACraftedItemHeld()
        TestGame.NewGame()
        Painter.Finance.AddCraftedStock(2, 1)
        Dim shop As New AntiqueShopPanel(Display())
        shop.EnterMode(GameLabels.ActionKind.BuyBack, 14)
        Dim list As GraphicalGrid = CType(TestGame.Field(shop, "_cList"), GraphicalGrid)
        Assert.Equal(0, list.MaxRowIndex)
    End Sub
End Class
