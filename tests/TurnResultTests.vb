Imports System.Windows.Forms
Imports Game

' MouseClickPanel.ShowResult: staying in port ends the turn (MapView's 滞在する).
Public Class TurnResultTests
    <Fact>
    Public Sub StayingInPortEndsTheTurnAndGoesBackToTheMap()
        TestGame.NewGame()
        Dim result As New MouseClickPanel(Display())
        Dim dismissed As Integer = 0
        Dim over As Integer = 0
        AddHandler result.Dismissed, Sub() dismissed += 1
        AddHandler result.Pressed, Sub() over += 1
        Dim company As EconomyState = Painter.CompanyState
        Dim gold As Integer = company.Gold
        Dim energy As Integer = company.Energy

        Using TestGame.AnswerYes(result, GetType(ChoiceOverlay))
            result.ShowResult(Nothing)
        End Using
        Assert.Equal(1, company.Turns)
        Assert.Equal(1, dismissed)
        Assert.Equal(0, over)
        ' The energy left at the turn's end is paid out, 50J a point, and then refilled.
        Assert.True(company.Gold >= gold + energy * 50 - 1000)
        Assert.Equal(company.GetCapacity(15), company.Energy)
        ' The two rival fleets of the data earned points in the turn's end; no sales yet puts the company third.
        Assert.Equal(3, Painter.FleetState.BuildFleetTable())
    End Sub

    <Fact>
    Public Sub EightTurnsBringTheSeasonsBillAndAnUnpaidBillEndsTheGame()
        TestGame.NewGame()
        Dim result As New MouseClickPanel(Display())
        Dim over As Integer = 0
        AddHandler result.Pressed, Sub() over += 1
        Dim company As EconomyState = Painter.CompanyState

        Using TestGame.AnswerYes(result, GetType(ChoiceOverlay))
            For turn As Integer = 1 To 8
                result.ShowResult(Nothing)
            Next
            Assert.Equal(8, company.Turns)
            Assert.Equal(2, company.GetSeasonIndex())
            Assert.Equal(0, over)

            ' The next bill is due on turn 16, with no gold and no energy left to pay it.
            company.Turns = 15
            company.Gold = 0
            company.Energy = 0
            Assert.True(company.CalculateScore() > 0)
            result.ShowResult(Nothing)
        End Using
        Assert.Equal(1, over)
    End Sub
End Class
