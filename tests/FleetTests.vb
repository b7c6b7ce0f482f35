Imports Game

' FleetManager: ships, their cargo rooms, repair and speed.
Public Class FleetTests
    <Fact>
    Public Sub TheFleetSailsAtTheSpeedOfItsSlowestShip()
        TestGame.NewGame()
        Dim fleet As FleetManager = Painter.FleetState
        Dim first As Integer = fleet.GetVesselIdAtOrder(1)
        Assert.Equal(10, fleet.GetLowestVesselLevel())

        Painter.CompanyState.Gold = 100000
        Painter.CompanyState.Reputation = 1000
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
        Assert.Equal(1500, fleet.ToCapacityUnits(hull - ship.Score))
        fleet.ResetVesselCargo(ship.HitPoints)
        Assert.Equal(hull, fleet.GetVesselByOrder(1).Score)
    End Sub

    <Fact>
    Public Sub LoadedGoodsFillACargoRoomUntilTheyAreUnloaded()
        TestGame.NewGame()
        Dim fleet As FleetManager = Painter.FleetState
        Dim empty As Collection = fleet.BuildRecruitmentOffers(430)
        Assert.True(empty.Count > 0)
        Dim slot As CrewSlot = CType(empty(1), CrewSlot)
        Assert.True(slot.Capacity > 0)

        fleet.AssignCrew(slot.ShipId, slot.SlotNo, 1, 4, 13, 0)
        Assert.Equal(empty.Count - 1, fleet.BuildRecruitmentOffers(430).Count)
        Assert.Equal(4, fleet.SumCrewAssigned(1))

        fleet.ReleaseCrewCount(slot.ShipId, slot.SlotNo, 4)
        Assert.Equal(0, fleet.SumCrewAssigned(1))
        Assert.Equal(empty.Count, fleet.BuildRecruitmentOffers(430).Count)
    End Sub
End Class
