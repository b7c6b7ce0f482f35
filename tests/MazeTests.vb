Imports Game

' GameSave: the mazes' exploration cost and the arena's tournaments.
Public Class MazeTests
    <Fact>
    Public Sub ExplorationCostsFiveHundredTimesTheSquareOfTheMazesTier()
        TestGame.NewGame()
        ' Catalog entry 1's Value2 is asserted to be 1, the tier that the cost rule squares.
        Assert.Equal(1, Painter.IslandCatalog.FindCharacter(1).Value2)
        ' Worked: 500 × 1² = 500.
        Assert.Equal(500, Painter.Expedition.CalcUpgradeCost(1))
    End Sub

    <Fact>
    Public Sub TournamentsOpenFromTheFourthTurnOfASeasonRankFiveFirst()
        TestGame.NewGame()
        Dim company As EconomyState = Painter.CompanyState
        ' Turns 2 keeps tournaments locked and Turns 3 unlocks them, so the boundary lies between
        ' those two values.
        company.Turns = 2
        Assert.False(Painter.Expedition.IsRankUnlocked())
        company.Turns = 3
        Assert.True(Painter.Expedition.IsRankUnlocked())
        ' Turns 3 gives row 5 and Turns 7 gives row 1; the arena test's Turns = 8 − size gives row
        ' size within that span.
        Assert.Equal(5, Painter.Expedition.MirrorRow(company.GetTurnOfYear()))
        company.Turns = 7
        Assert.Equal(1, Painter.Expedition.MirrorRow(company.GetTurnOfYear()))
    End Sub

    ' A falling-rocks trap, small or big, drawn over the member it hits at each step of its fall.
    <Fact>
    Public Sub FallingRocksAreDrawnAtEveryStepOfTheirFall()
        ' Only the data is loaded, with no new game; the member is built by hand from the first
        ' skill row.
        TestGame.LoadData()
        Dim slot As FiveFieldRow = CType(Painter.IslandCatalog.SkillList(1), FiveFieldRow)
        Dim stats As New CharacterStats("k") With {.Health = slot.Second}
        Dim member As New UnitRecord("k") With {.Level = 1, .MaxLevel = slot.Third, .Experience = 1}
        Dim members As New Collection
        members.Add(member, "ID1")
        ' No result is asserted, so the test passes when no drawing call throws for either trap at
        ' steps 1 to 6.
        Using screen As New Bitmap(1120, 630), g As Graphics = Graphics.FromImage(screen)
            For Each trap As GameLabels.TrapKind In {GameLabels.TrapKind.Rockfall, GameLabels.TrapKind.BigRockfall}
                For stepIndex As Integer = 1 To 6
                    Painter.DrawSkillEffects(g, members, stats, 6, 0, Painter.DrawMode.Skill, 1, trap, stepIndex)
                Next
            Next
        End Using
    End Sub
End Class
