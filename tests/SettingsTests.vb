Imports Game

' setting.xml: MainForm writes it on close and reads it back at the next start.
Public Class SettingsTests
    <Fact>
    Public Sub SavedSettingsAreReadBackAndMissingFileReportsFalse()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "setting_" & Guid.NewGuid().ToString("N") & ".xml")
        Dim store As New XmlSettingsStore
        Assert.False(store.Load(path))
        store("bgm") = "30"
        store("left") = "120"
        store.Save()

        Dim again As New XmlSettingsStore
        Assert.True(again.Load(path))
        Assert.Equal("30", again("bgm"))
        Assert.Equal("120", again("left"))
        Assert.Equal("", again("top"))
        File.Delete(path)
    End Sub
End Class
