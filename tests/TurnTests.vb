Imports Game

' The ending's condition.
Public Class TurnTests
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
