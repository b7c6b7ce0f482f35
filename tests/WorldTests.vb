Imports Game

' BountyBoard: the island tiles and their action icons, and the markets.
Public Class WorldTests
    ''' <summary>
    ''' Turns the rows of BuildAvailableActions into their action kinds. Column 1 of each row holds
    ''' the kind's number as text, so it is parsed with CInt and cast to ActionKind, keeping the
    ''' rows' order.
    ''' </summary>
    Private Shared Function Actions(island As Integer, tile As Integer) As List(Of GameLabels.ActionKind)
        Dim result As New List(Of GameLabels.ActionKind)
        For Each r As Row In Painter.WorldState.BuildAvailableActions(island, tile)
            result.Add(CType(CInt(r.GetText(1)), GameLabels.ActionKind))
        Next
        Return result
    End Function

    <Fact>
    Public Sub SellingLowersTheMarketsWeightCap()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        ' The cap of island 13's market is read before the change, so the test can expect it to
        ' fall by exactly the level given to SetFacilityLevel: 10 here.
        Dim cap As Integer = world.GetCounters(13).Value4
        world.SetFacilityLevel(13, 10)
        Assert.Equal(cap - 10, world.GetCounters(13).Value4)
    End Sub

    <Fact>
    Public Sub AnAcceptedLetterIsDeliveredForItsReward()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        Painter.CompanyState.Seed = 2
        world.RegenerateOffers()
        Dim index As Integer = -1
        ' GetOffers is a Collection counted from 1. The loop keeps a 0-based index for
        ' ResolveOffer, and the offer is fetched again at index + 1.
        For i As Integer = 1 To world.GetOffers().Count
            Dim offer As AttributeStats = CType(world.GetOffers()(i), AttributeStats)
            If offer.Attribute02 = 0 AndAlso offer.Attribute03 = GameLabels.RewardItem.Letter Then
                index = i - 1
                Exit For
            End If
        Next
        Assert.True(index >= 0)

        ' The expected reward is 100J for each started 500 of distance from island 13 to the
        ' offer's island. For a distance of 1200: 1200 \ 500 = 2, plus 1 is 3, so the reward is
        ' 300J.
        Dim reward As Integer = (world.GetDistance(13, CType(world.GetOffers()(index + 1), AttributeStats).Attribute05) \ 500 + 1) * 100
        world.ResolveOffer(index)
        Assert.Equal(990, Painter.CompanyState.Gold)
        Assert.Equal(1, world.GetRequestCount())
        ' CompleteRequest returns the message text and pays the reward. After it the company's
        ' gold grows by the reward and the request count falls back to 0.
        Assert.Equal("手紙を渡しました" & vbNewLine & "報酬として" & reward & "J貰いました", world.CompleteRequest(1))
        Assert.Equal(990 + reward, Painter.CompanyState.Gold)
        Assert.Equal(0, world.GetRequestCount())
    End Sub

    <Fact>
    Public Sub EachOfferAsksForTheThingItsTypeNames()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        ' Thirty seeds give thirty regenerated offer sets, so each reward type is likely to be
        ' checked more than once.
        For seed As Integer = 1 To 30
            Painter.CompanyState.Seed = seed
            world.RegenerateOffers()
            For Each offer As AttributeStats In world.GetOffers()
                ' Only offers whose Attribute02 is 0 are checked, the same filter as in the other
                ' offer tests.
                If offer.Attribute02 > 0 Then Continue For
                Select Case CType(offer.Attribute03, GameLabels.RewardItem)
                    Case GameLabels.RewardItem.Resource
                        Assert.InRange(offer.Attribute10, 20, 100)
                    Case GameLabels.RewardItem.Ticket
                        Assert.InRange(offer.Attribute10, 1, 5)
                    Case GameLabels.RewardItem.Money
                        Assert.True(offer.Attribute10 >= 1000)
                End Select
            Next
        Next
    End Sub

    <Fact>
    Public Sub ABuiltFarmIsDemolishedBackToOwnedLandAndTheLandSoldBackToAPlot()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        Dim key As Integer = world.GetSlotKey(13, 8)
        world.Activate(key)
        world.SetSlotBuilding(key, 2, 1)
        Assert.True(world.TryCompleteLevelUp(key, 10))
        ' List equality depends on order, so the actions must come in this order as well as in
        ' this set.
        Assert.Equal(New List(Of GameLabels.ActionKind) From {GameLabels.ActionKind.Manage, GameLabels.ActionKind.Change, GameLabels.ActionKind.Demolish}, Actions(13, 8))
        ' ResetSlot takes away the building but leaves the land active. Deactivate then turns it
        ' back into a plot whose only action is Purchase.
        world.ResetSlot(key)
        Assert.Equal(New List(Of GameLabels.ActionKind) From {GameLabels.ActionKind.Sell, GameLabels.ActionKind.Build}, Actions(13, 8))
        ' Land sold (MapView's 売却) is a plot for sale again.
        world.Deactivate(key)
        Assert.Equal(New List(Of GameLabels.ActionKind) From {GameLabels.ActionKind.Purchase}, Actions(13, 8))
    End Sub

    ' Island 14's farm switched to wheat, which island 13's farm makes; a second farm on island 13
    ' makes fish. A goods offer for island 14 asks for the fish.
    <Fact>
    Public Sub AGoodsOfferAsksForAKindThatItsIslandLacks()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        Dim farm As Integer = world.GetSlotKey(13, 8)
        world.Activate(farm)
        world.SetSlotBuilding(farm, 2, 1)
        Assert.True(world.TryCompleteLevelUp(farm, 10))
        ' The farm on island 13, tile 8 gets kind 3, and island 14's farm at tile 2 gets kind 1.
        ' Kind 3 is the value the goods offer must ask for.
        world.ReassignShipment(farm, 3, {0, 0, 0}, 0)
        world.ReassignShipment(world.GetSlotKey(14, 2), 1, {0, 0, 0}, 0)
        Painter.CompanyState.Seed = 5   ' its offers include one goods offer, for island 14
        world.RegenerateOffers()
        Dim asked As New List(Of Integer)
        For Each offer As AttributeStats In world.GetOffers()
            If offer.Attribute02 = 0 AndAlso offer.Attribute03 = GameLabels.RewardItem.TradeGoods Then asked.Add(offer.Attribute06)
        Next
        ' The expected list has one entry, so seed 5 must give exactly one goods offer with
        ' Attribute02 of 0.
        Assert.Equal(New List(Of Integer) From {3}, asked)
    End Sub
End Class
