Imports System.Windows.Forms
Imports Game

' The story player, the tavern and the government office, on the port's display as MapView
' creates them.
Public Class ScreenTests
    <Fact>
    Public Sub TheOpeningSceneAdvancesLineByLineToItsEnd()
        TestGame.NewGame()
        Dim player As New StoryPlayer(Display())
        Dim started As Integer = 0
        Dim finished As Integer = 0
        AddHandler player.Starting, Sub() started += 1
        AddHandler player.Finished, Sub() finished += 1
        player.PlayScene(1)
        Assert.Equal(1, started)
        Dim presses As Integer = 0
        Do While finished = 0 AndAlso presses < 500
            player.OnKeyDown(New KeyEventArgs(Keys.Enter))
            presses += 1
        Loop
        Assert.Equal(1, finished)
        Assert.True(presses > 10)
    End Sub

    <Fact>
    Public Sub AVisitorAtTheTavernJoinsWhenTheRequestIsMet()
        TestGame.NewGame()
        Dim tavern As New Tavern(Display())
        Painter.CompanyState.Gold = 5000
        Using TestGame.AnswerYes(tavern, GetType(ChoiceOverlay))
            tavern.Show(GameLabels.ActionKind.Request, 3)
            Dim visitors As Collection = CType(TestGame.Field(tavern, "mVisitors"), Collection)
            Dim card As Integer = -1
            For i As Integer = 1 To visitors.Count
                If CType(visitors(i), Row).GetText(0) = "4" Then card = i - 1
            Next
            Assert.True(card >= 0)
            Dim panels() As PictureBox = CType(TestGame.Field(tavern, "mPanels"), PictureBox())
            TestGame.Invoke(tavern, "Panel_MouseClick", panels(card), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        End Using
        Assert.Equal(4500, Painter.CompanyState.Gold)
        Assert.True(Painter.Finance.FindCharacter(4).IsUnlocked)
    End Sub

    <Fact>
    Public Sub TheGovernmentOfficeTakesAnInvestmentAndGrantsAPermit()
        TestGame.NewGame()
        Dim office As New GovernmentOffice(Display())
        Dim company As EconomyState = Painter.CompanyState
        company.Gold = 100000
        Dim investLevel As Integer = Painter.WorldState.GetCounters(13).Value3
        Dim cost As Integer = Painter.WorldState.GetMonthlyInvestment(13)
        Dim items() As HoverPictureBox = CType(TestGame.Field(office, "menuItems"), HoverPictureBox())
        Using TestGame.AnswerYes(office, GetType(ChoiceOverlay))
            office.SetMode(GameLabels.ActionKind.Invest)
            TestGame.Invoke(office, "MenuItem_MouseClick", items(0), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Assert.Equal(investLevel + Painter.WorldState.GetInvestmentCount, Painter.WorldState.GetCounters(13).Value3)
            Assert.Equal(100000 - cost, company.Gold)

            Dim grade As Integer = 0
            Dim count As Integer = 0
            company.ComputeQuestCell(company.GetQuestProgress(1), grade, count)
            company.AddUpgradeLevel(grade, count)
            Dim permit As Integer = company.GetCapacity(1)
            office.SetMode(GameLabels.ActionKind.Permit)
            TestGame.Invoke(office, "MenuItem_MouseClick", items(0), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Assert.Equal(permit + 1, company.GetCapacity(1))
            Assert.Equal(0, company(grade))

            ' The fleet's size, which a second ship needs
            Dim level As Integer = company.Level
            company.ComputeLevelBonus(grade, count)
            company.AddUpgradeLevel(grade, count)
            office.SetMode(GameLabels.ActionKind.Permit)
            TestGame.Invoke(office, "MenuItem_MouseClick", items(14), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Assert.Equal(level + 1, company.Level)
        End Using
    End Sub
End Class
