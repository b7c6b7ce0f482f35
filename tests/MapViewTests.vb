Imports System.Windows.Forms
Imports Game

' MapView: the port, its tiles, their action icons and the ship cards, as MainForm builds it.
Public Class MapViewTests
    <Fact>
    Public Sub AnEmptyPlotIsBoughtThroughItsTileIcon()
        TestGame.NewGame()
        Dim map As MapView = TestGame.Map
        Dim squares() As Point = CType(TestGame.Field(map, "cpFleet"), Point())
        TestGame.Invoke(map, "mA港画面_区画マウスオーバー", map, New MouseEventArgs(MouseButtons.None, 0, squares(7).X + 60, squares(7).Y + 60, 0))
        Assert.Equal(CInt(GameLabels.ActionKind.Purchase), CType(TestGame.Field(map, "bHavItem"), Integer())(0))

        Dim icon As PictureBox = CType(TestGame.Field(map, "cbDragSource"), PictureBox())(0)
        Using TestGame.AnswerYes(map, GetType(MapView))
            TestGame.Invoke(map, "mA港画面_アイテムクリック", icon, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        End Using
        Assert.Equal(500, Painter.CompanyState.Gold)
        Assert.True(Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(13, 8)).Flag1)
    End Sub
End Class
