Imports Game

' BountyBoard: the island tiles and their action icons, and the markets.
Public Class WorldTests
    Private Shared Function Actions(island As Integer, tile As Integer) As List(Of GameLabels.ActionKind)
        Dim result As New List(Of GameLabels.ActionKind)
        For Each r As Row In Painter.WorldState.BuildAvailableActions(island, tile)
            result.Add(CType(CInt(r.GetText(1)), GameLabels.ActionKind))
        Next
        Return result
    End Function

    <Fact>
    Public Sub AnEmptyPlotOffersPurchaseAndAnOwnedOneSellOrBuild()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        Dim key As Integer = world.GetSlotKey(13, 8)
        Assert.Equal(New List(Of GameLabels.ActionKind) From {GameLabels.ActionKind.Purchase}, Actions(13, 8))
        world.Activate(key)
        Assert.Equal(New List(Of GameLabels.ActionKind) From {GameLabels.ActionKind.Sell, GameLabels.ActionKind.Build}, Actions(13, 8))
        world.Deactivate(key)
        Assert.Equal(New List(Of GameLabels.ActionKind) From {GameLabels.ActionKind.Purchase}, Actions(13, 8))
    End Sub

    <Fact>
    Public Sub SellingLowersTheMarketsWeightCap()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        Dim cap As Integer = world.GetCounters(13).Value4
        world.SetFacilityLevel(13, 10)
        Assert.Equal(cap - 10, world.GetCounters(13).Value4)
    End Sub
End Class
