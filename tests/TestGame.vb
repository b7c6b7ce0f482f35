Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Game

' The game's own start: the shipped data file loaded once, and a new game started through the
' program's own reset, with the helpers that drive its screens.
Public Module TestGame
    Private loaded As Boolean = False

    ' The key is the literal that MainForm passes to LoadGameData, read from the source.
    Public Function GameDataKey() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "src", "MainForm.vb"))
            dir = dir.Parent
        Loop
        Dim text As String = File.ReadAllText(Path.Combine(dir.FullName, "src", "MainForm.vb"))
        Return Regex.Match(text, "IslandCatalog\.LoadGameData\(""([^""]*)""\)").Groups(1).Value
    End Function

    Public Sub LoadData()
        If Not loaded Then
            Assert.True(Painter.IslandCatalog.LoadGameData(GameDataKey()))
            ' The settings that MainForm_Load writes when there is no setting.xml
            Painter.Session = New XmlSettingsStore
            Painter.Session("bgm") = 50
            Painter.Session("se") = 50
            Painter.Session("investment") = 1
            Assert.True(New MarkdownDocument().DirectGraphInstall())
            BaseViews.LayoutInit()
            DataSeeder.SeedGameData()
            loaded = True
        End If
    End Sub

    ' The port screen of the game that NewGame started, built on a MainForm as MainForm_Load builds it.
    Public Map As MapView

    ' The state objects as MainForm_Load makes them, then the game's own new-game reset
    ' (MapView.ResetGame, which MainForm runs when the title's 始めから is clicked). ResetGame ends
    ' by playing the opening scene; Escape asks to skip it and 「はい」 ends it, as a player skips it.
    Public Sub NewGame()
        LoadData()
        Painter.Labels = New GameLabels
        Painter.CompanyState = New EconomyState
        Painter.WorldState = New BountyBoard
        Painter.Finance = New GameWorld
        Painter.FleetState = New FleetManager
        Painter.Expedition = New GameSave
        Dim form As New MainForm
        Painter.MainForm = form
        Map = New MapView(form)
        Map.ResetGame()
        Using AnswerYes(Field(Map, "_fScene"), GetType(StoryPlayer))
            Map.HandleKeyDown(New KeyEventArgs(Keys.Escape))
        End Using
    End Sub

    ' A display for a screen, on a form of its own, as MapView hands its display to each screen.
    Public Function Display() As PictureBox
        Painter.MainForm = New Form
        Dim box As New PictureBox With {.Size = New Size(1120, 630), .Image = CommonUtils.CreateBitmap(1120, 630)}
        Painter.MainForm.Controls.Add(box)
        Return box
    End Function

    Public Function Mouse(x As Integer, y As Integer, Optional button As MouseButtons = MouseButtons.Left) As MouseEventArgs
        Return New MouseEventArgs(button, 1, x, y, 0)
    End Function

    ' The 「実行する」 button (or 0, 「港に戻る」) of a ChoiceOverlay screen, clicked.
    Public Sub Confirm(screen As ChoiceOverlay, Optional button As Integer = 1)
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim buttons() As HoverLabel = CType(GetType(ChoiceOverlay).GetField("menuButtons", flags).GetValue(screen), HoverLabel())
        GetType(ChoiceOverlay).GetMethod("MenuButton_MouseClick", flags).Invoke(screen, {buttons(button), Mouse(0, 0)})
    End Sub

    ' Answers a list prompt (PopupDialog.ShowListPicker) from a timer: the list's first row (or the
    ' row given) clicked, then OK, as the player would; a message shown after it gets OK.
    Public Function PickFirstRow(screen As Object, declaring As Type, Optional row As Integer = 0) As Timer
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As Object = declaring.GetField("_cMSG", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(screen)
                                   If dialog Is Nothing Then Return
                                   Dim list As GraphicalGrid = CType(Field(dialog, "_cList"), GraphicalGrid)
                                   If list IsNot Nothing Then
                                       Invoke(list, "CustomGrid_MouseMove", list, Mouse(10, list.RowHeight * (row + 1) + 5, MouseButtons.None))
                                       Invoke(list, "CustomGrid_Click", list, EventArgs.Empty)
                                   End If
                                   Invoke(dialog, "lblOK_Click", dialog, EventArgs.Empty)
                               End Sub
        timer.Start()
        Return timer
    End Function

    ' A member tile of a FleetPanel screen clicked: checked, or unchecked if it was.
    Public Sub ClickMember(panel As FleetPanel, index As Integer)
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim tiles() As PictureBox = CType(GetType(FleetPanel).GetField("SlotPictures", flags).GetValue(panel), PictureBox())
        GetType(FleetPanel).GetMethod("SlotPicture_MouseClick", flags).Invoke(panel, {tiles(index), Mouse(0, 0)})
    End Sub

    ' The first member tiles of a FleetPanel screen checked, then 実行する, and its report answered.
    Public Sub RunWithMembers(panel As FleetPanel, members As Integer)
        For i As Integer = 0 To members - 1
            ClickMember(panel, i)
        Next
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim command As Label = CType(GetType(FleetPanel).GetField("BT_Button", flags).GetValue(panel), Label())(1)
        Assert.True(command.Enabled)
        Using AnswerYes(panel, GetType(FleetPanel))
            GetType(FleetPanel).GetMethod("CommandLabel_MouseClick", flags).Invoke(panel, {command, Mouse(0, 0)})
        End Using
    End Sub

    ' A tile of the port pointed at, and the icon of one of its actions clicked.
    Public Sub ClickTileAction(tile As Integer, action As GameLabels.ActionKind)
        Dim squares() As Point = CType(Field(Map, "cpFleet"), Point())
        Invoke(Map, "mA港画面_区画マウスオーバー", Map, Mouse(squares(tile - 1).X + 60, squares(tile - 1).Y + 60, MouseButtons.None))
        Dim icon As Integer = Array.IndexOf(CType(Field(Map, "bHavItem"), Integer()), CInt(action))
        Assert.True(icon >= 0)
        Invoke(Map, "mA港画面_アイテムクリック", CType(Field(Map, "cbDragSource"), PictureBox())(icon), Mouse(0, 0))
    End Sub

    ' Answers the yes/no prompts that a screen shows through its PopupDialog (the WithEvents
    ' field cMSG of the declaring class) with 「はい」, as a click on the dialog's OK label would:
    ' from a timer, while the screen waits for the answer.
    Public Function AnswerYes(screen As Object, declaring As Type) As Timer
        Dim field As FieldInfo = declaring.GetField("_cMSG", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As Object = field.GetValue(screen)
                                   If dialog IsNot Nothing Then
                                       dialog.GetType().GetMethod("lblOK_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, {Nothing, EventArgs.Empty})
                                   End If
                               End Sub
        timer.Start()
        Return timer
    End Function

    Public Function Invoke(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Function

    Public Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(target)
    End Function
End Module
