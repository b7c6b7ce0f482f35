Imports System.Reflection
Imports System.Windows.Forms
Imports Game

' The story player, the tavern, the government office and the in-game settings, the maze and the
' arena, on the port's display as MapView creates them.
Public Class ScreenTests
    ' The title's 始めから and 続きから: the menu takes no click while their handlers run.
    <Fact>
    Public Sub TheTitleMenuIsClosedWhileStartOrContinueRuns()
        TestGame.LoadData()
        Dim title As New TitleScreen
        Assert.True(title.LoadTitleScreen(New Form, False, True))
        title.ShowMenu()
        Dim disp As PictureBox = CType(TestGame.Field(title, "_Disp"), PictureBox)
        Dim open As New List(Of Boolean)
        AddHandler title.Started, Sub() open.Add(disp.Enabled)
        AddHandler title.ContinueRequested, Sub() open.Add(disp.Enabled)
        TestGame.Invoke(title, "lblStart_Click", Nothing, EventArgs.Empty)
        title.ShowMenu()
        TestGame.Invoke(title, "lblContinue_Click", Nothing, EventArgs.Empty)
        Assert.Equal({False, False}, open)
    End Sub

    ' A slider made with the plain constructor, as a form's designer makes it, draws an image.
    <Fact>
    Public Sub ASliderFromThePlainConstructorDrawsAnImage()
        Dim slider As New GraphicalSlider
        slider.LoadImage(CommonUtils.CreateBitmap(150, 20))
        Assert.True(slider.IsActive)
    End Sub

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

    ' The in-game settings (設定 on the port's menu): the investment slider raised two steps with
    ' the wheel; the government office then invests that many levels at once.
    <Fact>
    Public Sub TheInvestmentStepSetInTheSettingsIsWhatTheOfficeInvests()
        TestGame.NewGame()
        TestGame.Invoke(Map, "mA港画面_メニュークリック", CType(TestGame.Field(Map, "pHexes"), OverlayPictureBox())(2), Mouse(0, 0))
        Dim settings As CaptainRoom2 = CType(TestGame.Field(Map, "_fSetting"), CaptainRoom2)
        Dim slider As GraphicalSlider = CType(TestGame.Field(settings, "_cInvestment"), GraphicalSlider)
        TestGame.Invoke(slider, "Disp_MouseMove", slider, Mouse(125, 10, MouseButtons.None))
        For i As Integer = 1 To 2
            TestGame.Invoke(slider, "Disp_MouseWheel", slider, New MouseEventArgs(MouseButtons.None, 0, 125, 10, 120))
        Next
        Assert.Equal("3", CStr(Painter.Session("investment")))
        Confirm(settings, 0)   ' 港に戻る

        Painter.CompanyState.Gold = 100000
        Dim level As Integer = Painter.WorldState.GetCounters(13).Value3
        TestGame.ClickTileAction(12, GameLabels.ActionKind.Invest)
        Dim office As Object = TestGame.Field(Map, "_fGovernment")
        Using TestGame.AnswerYes(office, GetType(ChoiceOverlay))
            TestGame.Invoke(office, "MenuItem_MouseClick", CType(TestGame.Field(office, "menuItems"), HoverPictureBox())(0), Mouse(0, 0))
        End Using
        Assert.Equal(level + 3, Painter.WorldState.GetCounters(13).Value3)
    End Sub

    ' The formation screen that the port opened for the maze or the arena: a formation picked from
    ' the list, its positions filled with the first members, then 実行する. The results that the
    ' screen shows are dismissed with its menu button.
    Private Shared Sub SendFormation(screen As Object)
        Dim panel As FormationPanel = CType(TestGame.Field(Map, "_fPreparationLine"), FormationPanel)
        TestGame.Invoke(panel, "lblSelectLine_Click", panel, Mouse(0, 0))
        Dim lines As Object = TestGame.Field(panel, "_fSelectLine")
        Dim list As GraphicalGrid = CType(TestGame.Field(lines, "_List"), GraphicalGrid)
        TestGame.Invoke(list, "CustomGrid_MouseMove", list, Mouse(10, list.RowHeight + 5, MouseButtons.None))
        TestGame.Invoke(list, "CustomGrid_Click", list, EventArgs.Empty)
        TestGame.Invoke(lines, "Controls_Click", CType(TestGame.Field(lines, "Controls"), Label())(1), Mouse(0, 0))
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim tiles() As PictureBox = CType(GetType(FleetPanel).GetField("SlotPictures", flags).GetValue(panel), PictureBox())
        For i As Integer = 0 To Painter.Expedition.GetLocationTier(CInt(TestGame.Field(panel, "iExpeditionID"))) - 1
            GetType(FleetPanel).GetMethod("SlotPicture_MouseClick", flags).Invoke(panel, {tiles(i), Mouse(0, 0)})
        Next
        Dim command As Label = CType(GetType(FleetPanel).GetField("BT_Button", flags).GetValue(panel), Label())(1)
        Assert.True(command.Enabled)
        Using dismiss As New Timer With {.Interval = 100}
            AddHandler dismiss.Tick, Sub() TestGame.Invoke(screen, "cmdMenu_Click", screen, EventArgs.Empty)
            dismiss.Start()
            GetType(FleetPanel).GetMethod("CommandLabel_MouseClick", flags).Invoke(panel, {command, Mouse(0, 0)})
        End Using
    End Sub

    ' A maze floor explored through DungeonScreen: the maze tile's 探索 icon, the formation sent,
    ' the floor walked to the run's end and its results dismissed.
    <Fact>
    Public Sub AFormationSentIntoTheMazeExploresAFloorAndReturns()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        Dim maze As DungeonScreen = CType(TestGame.Field(Map, "_fMaze"), DungeonScreen)
        Dim done As Integer = 0
        AddHandler maze.ExploreDone, Sub() done += 1
        Dim mazeId As Integer = Painter.Expedition.FindEquipmentId(Painter.WorldState.GetSlotKey(13, 6))
        Dim visits As Integer = Painter.Expedition.GetExplorer(mazeId).Cooldown
        TestGame.ClickTileAction(6, GameLabels.ActionKind.Explore)
        SendFormation(maze)
        Assert.Equal(1, done)
        Assert.Equal(100000 - Painter.Expedition.CalcUpgradeCost(mazeId), Painter.CompanyState.Gold)
        Assert.Equal(visits + 1, Painter.Expedition.GetExplorer(mazeId).Cooldown)
    End Sub

    ' An arena fight through ArenaPanel: the arena's 登録 icon while a tournament is open, the
    ' formation sent, its bouts fought and the results dismissed.
    <Fact>
    Public Sub AFormationEnteredInTheArenaFightsItsTournament()
        TestGame.NewGame()
        Painter.CompanyState.Gold = 100000
        ' The turn whose tournament is for the class of a formation that a new game has
        Dim size As Integer = 1
        Do While Painter.Expedition.BuildCharacterRows(size, 0, True).Count = 0
            size += 1
        Loop
        Painter.CompanyState.Turns = 8 - size
        Assert.Equal(size, Painter.Expedition.MirrorRow(Painter.CompanyState.GetTurnOfYear()))
        Dim arena As ArenaPanel = CType(TestGame.Field(Map, "_fArena"), ArenaPanel)
        Dim finished As Integer = 0
        AddHandler arena.Finished, Sub() finished += 1
        Dim rank As Integer = Painter.WorldState.FindSlot(Painter.WorldState.GetSlotKey(13, 5)).Value7
        TestGame.ClickTileAction(5, GameLabels.ActionKind.Register)
        SendFormation(arena)
        Assert.Equal(1, finished)
        Assert.Equal(100000 - Painter.Expedition.GetPriceTier(rank), Painter.CompanyState.Gold)
        Assert.Empty(Painter.WorldState.BuildAvailableActions(13, 5))   ' one entry a tournament
    End Sub

    ' A list of 100 rows, 20 shown: its thumb dragged down, the wheel turned a step over the list,
    ' then the thumb dragged back to where it was shows the same rows again.
    <Fact>
    Public Sub AListDraggedBackAfterTheWheelShowsTheRowsItShowedThere()
        TestGame.LoadData()
        Using form As New Form
            Dim list As New GraphicalGrid(Point.Empty, Painter.ImageStore.GetBitmap("海"), False)
            form.Controls.Add(list)
            form.Show()
            Dim headers As New Collection
            headers.Add(New ColumnDefinition With {.Kind = ColumnDefinition.ColumnKind.Header, .Width = 100}, "header1")
            Dim rows As New ArrayList
            For i As Integer = 0 To 99
                rows.Add(New Row(0) With {.NextText = i})
            Next
            list.LoadGrid(headers, rows)
            Dim y As Integer = list.ScrollBarBox.Top + 20
            Dim dragThumb As Action = Sub()
                                          TestGame.Invoke(list, "Pic_MouseDown", list.ScrollBarBox, Mouse(0, 0))
                                          Cursor.Position = list.DisplayBox.PointToScreen(New Point(list.ScrollBarBox.Left, y))
                                          TestGame.Invoke(list, "Pic_MouseMove", list.ScrollBarBox, Mouse(0, 0))
                                          TestGame.Invoke(list, "Pic_MouseUp", list.ScrollBarBox, Mouse(0, 0))
                                      End Sub
            Dim shown As Func(Of Byte()) = Function() CType(New ImageConverter().ConvertTo(list.DisplayBox.Image, GetType(Byte())), Byte())
            dragThumb()
            Dim firstRows As Byte() = shown()
            TestGame.Invoke(list, "CustomGrid_MouseMove", list.DisplayBox, Mouse(10, 30, MouseButtons.None))
            TestGame.Invoke(list, "CustomGrid_MouseWheel", list.DisplayBox, New MouseEventArgs(MouseButtons.None, 0, 10, 30, -120))
            TestGame.Invoke(list, "CustomGrid_MouseLeave", list.DisplayBox, EventArgs.Empty)
            dragThumb()
            Assert.Equal(firstRows, shown())
        End Using
    End Sub
End Class
