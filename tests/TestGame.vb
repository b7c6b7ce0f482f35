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
End Module
