Imports System.Windows.Forms
Imports Game

' MouseClickPanel.ShowResult: staying in port ends the turn (MapView's 滞在する).
Public Class TurnResultTests
    <Fact>
    Public Sub StayingInPortEndsTheTurnAndGoesBackToTheMap()
        TestGame.NewGame()
        Painter.MainForm = New Form
        Dim box As New PictureBox With {.Size = New Size(1120, 630), .Image = CommonUtils.CreateBitmap(1120, 630)}
        Painter.MainForm.Controls.Add(box)
        Dim result As New MouseClickPanel(box)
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
    End Sub
End Class
