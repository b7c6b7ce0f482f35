Imports System.Reflection
Imports Game

' SaveLoadMenu: Save\krpe3_<slot>.sav beside the exe, a plain header and the five state texts.
Public Class SaveLoadTests
    ''' <summary>
    ''' A whole-game snapshot of the world, finance, fleet and expedition texts, compared as arrays
    ''' before and after a load.
    ''' </summary>
    Private Shared Function States() As String()
        Return {Painter.WorldState.Serialize(), Painter.Finance.Serialize(), Painter.FleetState.SerializeState(), Painter.Expedition.Serialize()}
    End Function

    ''' <summary>
    ''' The menu's private load method is reached by reflection and given the slot name.
    ''' </summary>
    Private Shared Sub Load(menu As SaveLoadMenu, slot As String)
        GetType(SaveLoadMenu).GetMethod("データ読み込み", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(menu, {slot})
    End Sub

    Private Shared Function SlotPath(slot As String) As String
        Return Path.Combine(System.Windows.Forms.Application.StartupPath, "Save", "krpe3_" & slot & ".sav")
    End Function

    <Fact>
    Public Sub ASavedGameLoadsBackAndADamagedFileIsRefused()
        TestGame.NewGame()
        Dim menu As New SaveLoadMenu(New System.Windows.Forms.PictureBox With {.Size = New Size(1120, 630)})
        Painter.CompanyState.Gold = 1234
        Painter.CompanyState.Turns = 5
        Painter.Finance.AddFacility(1, 3)
        Painter.FleetState.DeployVessel(1, Painter.FleetState.PickUnassignedHarborId())
        Dim saved() As String = States()
        ' Open with a slot name writes the slot file that the rest of the test reads back.
        menu.Open("test1")

        TestGame.NewGame()
        Assert.NotEqual(saved, States())
        Load(menu, "test1")
        Assert.Equal(saved, States())
        ' Gold comes back as 934, not 1234, because 300 was taken between setting the gold and
        ' saving.
        Assert.Equal(1234 - 300, Painter.CompanyState.Gold)
        Assert.Equal(5, Painter.CompanyState.Turns)

        ' The first half of the body still decrypts, but into fewer than five parts.
        Dim data() As Byte = File.ReadAllBytes(SlotPath("test1"))
        ' This keeps the 150-byte header and (body \ 4) × 2 body bytes, an even count of at most
        ' half the body; for example, a 1150-byte file gives 150 + 250 × 2 = 650.
        Dim cut As Integer = 150 + ((data.Length - 150) \ 4) * 2
        File.WriteAllBytes(SlotPath("test2"), data.Take(cut).ToArray())
        TestGame.NewGame()
        Dim fresh() As String = States()
        Load(menu, "test2")
        ' A refused load leaves the fresh game untouched, including its 1000 gold.
        Assert.Equal(fresh, States())
        Assert.Equal(1000, Painter.CompanyState.Gold)
        File.Delete(SlotPath("test1"))
        File.Delete(SlotPath("test2"))
    End Sub
End Class
