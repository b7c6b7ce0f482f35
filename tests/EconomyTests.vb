Imports Game

' EconomyState: gold, the calendar and the debt.
Public Class EconomyTests
    ' Island 13's resource has quality records for spring and the islands after it have none: they
    ' get the plain spring quality under any seed, nothing carried over from 13.
    <Fact>
    Public Sub AResourceWithNoSeasonRecordTakesNothingFromTheOneBeforeIt()
        TestGame.NewGame()
        Assert.Equal(CInt(GameLabels.Season.Spring), Painter.CompanyState.GetSeasonIndex())
        ' DetermineQuality is rerun for each of ten seeds, and the check covers every island from
        ' 14 to 20 after each run, so no seed may change their values.
        For seed As Integer = 1 To 10
            Painter.WorldState.DetermineQuality(seed)
            For island As Integer = 14 To 20
                Assert.Equal(5, Painter.WorldState.GetCounters(island).Value5)
                Assert.Equal(1, Painter.WorldState.GetCounters(island).Value2)
            Next
        Next
    End Sub

    ' The antique shop's loot draws come from CreateRandomArray, whose bounds both count, as in
    ' the other random helpers.
    <Fact>
    Public Sub ARandomArrayReachesItsUpperBound()
        ' Fifty draws between 1 and 2 must include 2, which fails if the upper bound were
        ' exclusive and only 1s could come out.
        Assert.Contains(2, CommonUtils.CreateRandomArray(50, 1, 2, 7))
    End Sub

    <Fact>
    Public Sub SpendingMoreGoldThanHeldLeavesZero()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        Assert.Equal(1000, company.Gold)
        company.RemoveGold(400, False)
        Assert.Equal(600, company.Gold)
        ' RemoveGold stops at zero: 600 minus 1500 leaves 0, not -900.
        company.RemoveGold(1500, False)
        Assert.Equal(0, company.Gold)
    End Sub

    <Fact>
    Public Sub TurnEndRollsOverSeasonAndYear()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        ' The calendar follows Turns. Going from 7 to 8 gives GetTurnOfYear 1, season index 2 and
        ' year 1, and going from 31 to 32 moves to year 2 and season index 1.
        company.Turns = 7
        company.ProcessTurn(0)
        Assert.Equal(8, company.Turns)
        Assert.Equal(1, company.GetTurnOfYear())
        Assert.Equal(2, company.GetSeasonIndex())
        Assert.Equal(1, company.GetYear())

        company.Turns = 31
        company.ProcessTurn(0)
        Assert.Equal(2, company.GetYear())
        Assert.Equal(1, company.GetSeasonIndex())
    End Sub

    <Fact>
    Public Sub RepayingTheDebtNeedsTheWholeMillion()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        company.Gold = 999999
        ' The debt is repaid all or nothing. With 999999 gold RepayLoan pays 0 and the debt stays,
        ' while 1000005 pays exactly 1000000 and keeps 5.
        Assert.Equal(0, company.RepayLoan(100))
        Assert.False(company.HasPaidOffDebt)

        company.Gold = 1000005
        Assert.Equal(1000000, company.RepayLoan(100))
        Assert.Equal(5, company.Gold)
        Assert.True(company.HasPaidOffDebt)
    End Sub

    <Fact>
    Public Sub ALoanIsLentByTheCompanysLevelAndRepaidWithTenPercent()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        ' At the starting level AddLoan(0) lends 2000, so 1000 gold becomes 3000. RepayLoan(1)
        ' then takes 2200, the loan plus 10%, which leaves 800 and no loans.
        company.AddLoan(0)
        Assert.Equal(3000, company.Gold)
        Assert.Equal(1, company.GetLoanCount())
        Assert.Equal(2200, company.RepayLoan(1))
        Assert.Equal(800, company.Gold)
        Assert.Equal(0, company.GetLoanCount())
    End Sub

    <Fact>
    Public Sub ThreeTicketsOfAGradeAreExchangedForOneOfTheNext()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        ' Two grade-0 tickets stay at two after UpgradeFacility because three are needed. A third
        ' ticket makes the exchange, leaving grade 0 at 0 and grade 1 at 1, and gold reads 0
        ' afterwards from the starting 1000.
        company.AddUpgradeLevel(0, 2)
        company.UpgradeFacility(0)
        Assert.Equal(2, company(0))
        company.AddUpgradeLevel(0, 1)
        company.UpgradeFacility(0)
        Assert.Equal(0, company(0))
        Assert.Equal(1, company(1))
        Assert.Equal(0, company.Gold)
    End Sub
End Class
