Imports Game

' FleetManager: ships, repair and speed.
Public Class FleetTests
    <Fact>
    Public Sub TheFleetSailsAtTheSpeedOfItsSlowestShip()
        TestGame.NewGame()
        Dim fleet As FleetManager = Painter.FleetState
        Dim first As Integer = fleet.GetVesselIdAtOrder(1)
        ' Fleet speed is the lowest vessel level. The starting ship gives 10, a deployed type-2
        ' ship keeps it at 10, and removing the first ship leaves the new ship's 12.
        Assert.Equal(10, fleet.GetLowestVesselLevel())

        Painter.CompanyState.Gold = 100000
        Painter.CompanyState.Lumber = 1000
        fleet.DeployVessel(2, fleet.PickUnassignedHarborId())
        Assert.Equal(2, fleet.GetVesselCount())
        Assert.Equal(10, fleet.GetLowestVesselLevel())

        fleet.RemoveVessel(first, False)
        Assert.Equal(12, fleet.GetLowestVesselLevel())
    End Sub

    <Fact>
    Public Sub RepairCostsFiftyAPointAndRestoresTheHull()
        TestGame.NewGame()
        Dim fleet As FleetManager = Painter.FleetState
        Dim ship As CounterBlock = fleet.GetVesselByOrder(1)
        Dim hull As Integer = Painter.IslandCatalog.FindMap(ship.Attack).Evade
        ship.Score = hull - 30
        ' Repair is priced at 50 a point, so the 30 points the hull is missing cost 1500.
        Assert.Equal(1500, fleet.ToCapacityUnits(hull - ship.Score))
        ' ResetVesselCargo is keyed by the ship's HitPoints value and brings Score back to the
        ' full hull, which comes from the map record's Evade.
        fleet.ResetVesselCargo(ship.HitPoints)
        Assert.Equal(hull, fleet.GetVesselByOrder(1).Score)
    End Sub
End Class
