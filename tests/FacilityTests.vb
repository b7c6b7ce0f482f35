Imports System.Windows.Forms
Imports Game

' The player's own buildings: the captain's cabins that manage and negotiate for a facility, and
' the change of its product and transport, each opened from the building's icon on the port.
Public Class FacilityTests
    ' A farm bought, built and run on a plot.
    Private Shared Function OwnFarm(island As Integer, tile As Integer) As Integer
        Dim key As Integer = Painter.WorldState.GetSlotKey(island, tile)
        Painter.WorldState.Activate(key)
        Painter.WorldState.SetSlotBuilding(key, 2, 1)
        Assert.True(Painter.WorldState.TryCompleteLevelUp(key, 10))
        Return key
    End Function

    <Fact>
    Public Sub ManagingAFacilityGivesItExperienceForEnergyAndGold()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        Dim key As Integer = OwnFarm(13, 8)
        Dim experience As Integer = Painter.WorldState.FindSlot(key).Value10
        Dim energy As Integer = Painter.CompanyState.Energy
        Dim cost As Integer = Painter.Finance.CalcTradeValue(13, 8, 1, GameLabels.ProjectKind.Manage)
        ClickTileAction(8, GameLabels.ActionKind.Manage)
        RunWithMembers(CType(Field(Map, "_fManagement"), FleetPanel), 1)
        Assert.Equal(energy - Painter.Finance.GetSlotBonus(1), Painter.CompanyState.Energy)
        Assert.Equal(100000 - cost, Painter.CompanyState.Gold)
        Assert.True(Painter.WorldState.FindSlot(key).Value10 > experience)
    End Sub

    <Fact>
    Public Sub NegotiatingLowersAFacilitysUnrestForEnergyAndGold()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        Dim key As Integer = OwnFarm(13, 8)
        Painter.WorldState.ApplyBuildingDecay(key, 50)
        Dim unrest As Integer = Painter.WorldState.FindSlot(key).Value9
        Assert.True(unrest > 0)
        Dim energy As Integer = Painter.CompanyState.Energy
        Dim cost As Integer = Painter.Finance.CalcTradeValue(13, 8, 1, GameLabels.ProjectKind.Negotiate)
        ClickTileAction(8, GameLabels.ActionKind.Negotiate)
        RunWithMembers(CType(Field(Map, "_fNegotiate"), FleetPanel), 1)
        Assert.Equal(energy - Painter.Finance.GetSlotBonus(1), Painter.CompanyState.Energy)
        Assert.Equal(100000 - cost, Painter.CompanyState.Gold)
        Assert.True(Painter.WorldState.FindSlot(key).Value9 < unrest)
    End Sub

    ' CaptainRoomPanel: a farm's product picked from its list, then the workshop that takes it as a
    ' material picked as its transport, then 変更する. The farm is on island 14, where no farm makes
    ' wheat yet; the workshop on island 13 makes bread from wheat.
    <Fact>
    Public Sub AFarmsProductAndItsTransportAreChanged()
        TestGame.NewGame()
        Dim world As BountyBoard = Painter.WorldState
        world.ApplyRankRewards(1, 1, New Collection, New Collection)   ' goods once sold may be made
        Dim farm As Integer = OwnFarm(14, 3)
        Dim workshop As Integer = world.GetSlotKey(13, 9)
        world.Activate(workshop)
        world.SetSlotBuilding(workshop, 8, 1)
        Assert.True(world.TryCompleteLevelUp(workshop, 100000))
        world.ReassignShipment(workshop, 2, {0, 0, 0}, 0)   ' bread, made from wheat (1)
        Painter.CompanyState.CurrentIsland = 14
        ClickTileAction(3, GameLabels.ActionKind.Change)
        Dim panel As CaptainRoomPanel = CType(Field(Map, "_fChangeTradeitem"), CaptainRoomPanel)
        Using PickFirstRow(panel, GetType(ChoiceOverlay))
            Invoke(panel, "change", panel, Mouse(0, 0))
        End Using
        Using PickFirstRow(panel, GetType(ChoiceOverlay), 1)   ' row 0 is 輸送をやめる
            Invoke(panel, "sendExecute", panel, Mouse(0, 0))
        End Using
        Confirm(panel)
        Assert.Equal(1, world.FindSlot(farm).Value8)
        Assert.Equal(workshop, world.FindSlot(farm).Value15)
    End Sub
End Class
