Imports System.Text
Imports Game

' GameDataStore.LoadGameData: Data\trialkrpe3gamedata.yrt beside the exe, 40 tables.
Public Class DataFileTests
    ''' <summary>
    ''' The path sits beside the test executable, so LoadFrom overwrites the shipped file in place;
    ''' tests run one at a time, so no other test reads it while it is replaced.
    ''' </summary>
    Private Shared ReadOnly DataPath As String = Path.Combine(System.Windows.Forms.Application.StartupPath, "Data", "trialkrpe3gamedata.yrt")

    ' Puts a data file made from text in place of the shipped one while the loader runs, and
    ' answers the loader's message box.
    Private Shared Function LoadFrom(text As String, store As GameDataStore) As Boolean
        ' The shipped bytes are read before anything is written, so the Finally block can put them
        ' back even when the load throws.
        Dim shipped() As Byte = File.ReadAllBytes(DataPath)
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    ' OpenForms is copied with ToList before any form is closed,
                                    ' because closing a form changes the collection being
                                    ' enumerated.
                                    For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                        f.Close()
                                    Next
                                End Sub
        Try
            ' The text is stored as UTF-16 bytes and encrypted with the same key that LoadGameData
            ' receives, so only the tables differ from the shipped file.
            File.WriteAllBytes(DataPath, CommonUtils.EncryptBytes(Encoding.Unicode.GetBytes(text), TestGame.GameDataKey()))
            closer.Start()
            Return store.LoadGameData(TestGame.GameDataKey())
        Finally
            closer.Dispose()
            File.WriteAllBytes(DataPath, shipped)
        End Try
    End Function

    <Fact>
    Public Sub ShippedFileLoadsAllTables()
        Dim store As New GameDataStore
        Assert.True(store.LoadGameData(TestGame.GameDataKey()))
        Assert.Equal(13, store.FindWeapon(13).UnitId)
        Assert.Equal(14, store.FindWeapon(14).UnitId)
    End Sub

    <Fact>
    Public Sub FileWithWrongTableCountIsRefused()
        Dim store As New GameDataStore
        ' New String(38) {} has 39 empty elements, which join into 39 tables, one short of 40.
        ' After the refusal, a lookup returns the all-zero empty record.
        Assert.False(LoadFrom(String.Join(";", New String(38) {}), store))
        Assert.Equal(0, store.FindArmor(1).ShipClass)
    End Sub

    <Fact>
    Public Sub RowsAreFoundByIdAndAMissingIdGivesAnEmptyRow()
        ' tables(39) gives 40 elements and only table 5 holds rows. FindArmor reads column 1 as
        ' BuildingLevel, so id 2 gives 20, and column 2 as RepairLevel, so id 1 gives 5.
        Dim tables(39) As String
        tables(5) = "1,10,5,0,0,3,0,0" & vbCrLf & "2,20,6,0,0,4,0,0" & vbCrLf
        Dim store As New GameDataStore
        Assert.True(LoadFrom(String.Join(";", tables), store))
        Assert.Equal(20, store.FindArmor(2).BuildingLevel)
        Assert.Equal(5, store.FindArmor(1).RepairLevel)
        ' Id 7 has no row, so the lookup returns a record whose fields read 0 rather than Nothing,
        ' and reading them does not throw.
        Assert.Equal(0, store.FindArmor(7).ShipClass)
        Assert.Equal(0, store.FindArmor(7).BuildingLevel)
    End Sub
End Class
