Imports Game

' The turn's end: the season's bill and the ending's condition.
Public Class TurnTests
    <Fact>
    Public Sub TheSeasonsBillFallsDueOnItsEighthTurn()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        company.Energy = 0
        company.Turns = 6
        Dim early As SextetStats = company.BuildReport()
        Assert.Equal(0, early.Second + early.Third + early.Fourth + early.Fifth + early.Sixth)

        company.Turns = 7
        Dim bill As SextetStats = company.BuildReport()
        Assert.Equal(100, bill.Second)
        Assert.Equal(company.CalculateScore(), bill.Second + bill.Third + bill.Fourth + bill.Fifth + bill.Sixth)

        company.HasPaidOffDebt = True
        Assert.Equal(0, company.BuildReport().Second)
    End Sub

    <Fact>
    Public Sub TheEndingNeedsTheDebtPaidABestSeasonOfSalesAndATopTournament()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        Assert.False(company.CanUnlockEnding())

        company.IsUnlockedLate = True
        company.SetSeasonRecordBySeason(GameLabels.ReportMetric.Sales, 4000000)
        company.SettleSeason(New Collection, New Collection)
        Assert.False(company.CanUnlockEnding())

        ' A win in the rank-5 tournament, held from the fourth turn of a season.
        company.Turns = 3
        Painter.Expedition.HarvestPrize(4)
        Assert.False(company.CanUnlockEnding())
        Painter.Expedition.HarvestPrize(5)
        Assert.True(company.CanUnlockEnding())

        company.IsEnded = True
        Assert.False(company.CanUnlockEnding())
    End Sub
End Class
