Imports System.Windows.Forms
Imports Game

' MapView: the port, its tiles, their action icons and the ship cards, as MainForm builds it.
Public Class MapViewTests
    <Fact>
    Public Sub AnEmptyPlotIsBoughtThroughItsTileIcon()
        ' NewGame resets the shared state reached through TestGame and Painter; a new game holds
        ' 1000 gold.
        TestGame.NewGame()
        Dim map As MapView = TestGame.Map
        ' The pointer goes 60 px right and down from the point at index 7 of cpFleet, onto the
        ' plot that is checked at the end as slot (13, 8).
        Dim squares() As Point = CType(TestGame.Field(map, "cpFleet"), Point())
        TestGame.Invoke(map, "mA港画面_区画マウスオーバー", map, New MouseEventArgs(MouseButtons.None, 0, squares(7).X + 60, squares(7).Y + 60, 0))
        ' Hovering records the plot's actions in bHavItem; for an empty plot the first one is
        ' Purchase.
        Assert.Equal(CInt(GameLabels.ActionKind.Purchase), CType(TestGame.Field(map, "bHavItem"), Integer())(0))

        Dim icon As PictureBox = CType(TestGame.Field(map, "cbDragSource"), PictureBox())(0)
        Using TestGame.AnswerYes(map, GetType(MapView))
            TestGame.Invoke(map, "mA港画面_アイテムクリック", icon, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        End Using
        ' From 1000 gold, 500 is left, so the plot cost 500; Flag1 on slot (13, 8) is the test's
        ' proof of the purchase.
        Assert.Equal(500, Painter.CompanyState.Gold)
        Assert.True(Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(13, 8)).Flag1)
    End Sub

    ' Reordering the fleet: a ship card pressed, dragged over another card and dropped on it.
    <Fact>
    Public Sub AShipCardDroppedOnAnotherSwapsTheirPlacesInTheFleet()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        Painter.CompanyState.Lumber = 1000
        ' A second vessel goes into an unassigned harbor id, so orders 1 and 2 both hold ids,
        ' which are kept to check the swap.
        Painter.FleetState.DeployVessel(2, Painter.FleetState.PickUnassignedHarborId())
        Dim first As Integer = Painter.FleetState.GetVesselIdAtOrder(1)
        Dim second As Integer = Painter.FleetState.GetVesselIdAtOrder(2)
        Dim map As MapView = TestGame.Map
        map.Redraw(False)
        Dim cards() As PictureBox = CType(TestGame.Field(map, "pcMAP"), PictureBox())
        TestGame.Invoke(map, "mA港画面_アイテムマウスダウン", cards(1), Mouse(10, 10))
        ' The allowed effect is Move and the current effect is None, so the Move asserted next can
        ' only come from the drag-over handler.
        Dim drag As New DragEventArgs(New DataObject("移動:2"), 0, 0, 0, DragDropEffects.Move, DragDropEffects.None)
        TestGame.Invoke(map, "mA港画面_船ドラッグオーバー", cards(0), drag)
        Assert.Equal(DragDropEffects.Move, drag.Effect)
        TestGame.Invoke(map, "mA港画面_船ドラッグドロップ", cards(0), drag)
        Assert.Equal(second, Painter.FleetState.GetVesselIdAtOrder(1))
        Assert.Equal(first, Painter.FleetState.GetVesselIdAtOrder(2))
    End Sub

    ' A trial-locked action: the market's Lottery icon shows the trial notice, and nothing is
    ' bought, paid or opened; the port takes the pointer again.
    <Fact>
    Public Sub ALockedActionShowsOnlyTheTrialNotice()
        TestGame.NewGame()
        Dim map As MapView = TestGame.Map
        Dim notices As Integer = 0
        ' A Windows Forms Timer ticks only while the thread pumps messages, so these ticks fall
        ' inside the click's handling; each tick finds the _cMSG dialog, counts it and closes it
        ' with its OK handler.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As Object = TestGame.Field(map, "_cMSG")
                                   If dialog Is Nothing Then Return
                                   notices += 1
                                   TestGame.Invoke(dialog, "lblOK_Click", dialog, EventArgs.Empty)
                               End Sub
        ' A snapshot of the world and fleet texts, compared whole after the click.
        Dim saved As String = Painter.WorldState.Serialize() & Painter.FleetState.SerializeState()
        timer.Start()
        TestGame.ClickTileAction(1, GameLabels.ActionKind.Lottery)
        timer.Dispose()
        Assert.Equal(1, notices)
        Assert.Equal(1000, Painter.CompanyState.Gold)
        Assert.Equal(saved, Painter.WorldState.Serialize() & Painter.FleetState.SerializeState())
        Assert.True(CBool(TestGame.Field(map, "bDragDropPhase")))
    End Sub
End Class
