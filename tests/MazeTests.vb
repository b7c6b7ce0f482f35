Imports Game

' GameSave: the mazes' exploration cost and the arena's tournaments.
Public Class MazeTests
    <Fact>
    Public Sub ExplorationCostsFiveHundredTimesTheSquareOfTheMazesTier()
        TestGame.NewGame()
        Assert.Equal(1, Painter.IslandCatalog.FindCharacter(1).Value2)
        Assert.Equal(500, Painter.Expedition.CalcUpgradeCost(1))
    End Sub

    <Fact>
    Public Sub TournamentsOpenFromTheFourthTurnOfASeasonRankFiveFirst()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        company.Turns = 2
        Assert.False(Painter.Expedition.IsRankUnlocked())
        company.Turns = 3
        Assert.True(Painter.Expedition.IsRankUnlocked())
        Assert.Equal(5, Painter.Expedition.MirrorRow(company.GetTurnOfYear()))
        company.Turns = 7
        Assert.Equal(1, Painter.Expedition.MirrorRow(company.GetTurnOfYear()))
    End Sub
End Class
