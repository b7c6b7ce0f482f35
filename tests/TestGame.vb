Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Game

' The game's own start, without the windows: the shipped data file loaded once, and a new game
' made as MainForm_Load and MapView.ResetGame make it.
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
            Painter.Session = New XmlSettingsStore
            Assert.True(New MarkdownDocument().DirectGraphInstall())
            BaseViews.LayoutInit()
            DataSeeder.SeedGameData()
            loaded = True
        End If
    End Sub

    Public Sub NewGame()
        LoadData()
        Painter.Labels = New GameLabels
        Painter.CompanyState = New EconomyState
        Painter.WorldState = New BountyBoard
        Painter.Finance = New GameWorld
        Painter.FleetState = New FleetManager
        Painter.Expedition = New GameSave
        Painter.CompanyState.StartNewGame()
        Painter.WorldState.LoadWorldState()
        Painter.Expedition.InitializeSave()
        Painter.FleetState.InitializeFleets()
        Painter.Finance.InitializeWorld()
    End Sub
    ' Answers the yes/no prompts that a screen shows through its PopupDialog (the WithEvents
    ' field cMSG of the declaring class) with 「はい」, as a click on the dialog's OK label would:
    ' from a timer, while the screen waits for the answer.
    Public Function AnswerYes(screen As Object, declaring As Type) As System.Windows.Forms.Timer
        Dim field As FieldInfo = declaring.GetField("_cMSG", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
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
