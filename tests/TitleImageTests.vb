Imports Game

' The title image (TitleScreen.LoadTitleScreen) and every save go through CommonUtils.MoveMemory,
' a managed copy in place of kernel32's RtlMoveMemory.
Public Class TitleImageTests
    <Fact>
    Public Sub ShippedTitleImageDecodesThroughTheManagedCopy()
        Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "title.yrt")
        Dim data() As Byte = File.ReadAllBytes(path)
        Dim plain() As Byte = CommonUtils.ExtractAdjustedBytes(data, 0, data.Length - 1)
        Using bmp As Bitmap = CommonUtils.BitmapFromBytes(plain)
            Assert.Equal(New Size(1120, 630), bmp.Size)
        End Using

        ' A copy from the middle of one array into another, as SaveLoadMenu does at offset 150.
        Dim body(3) As Byte
        CommonUtils.MoveMemory(body(0), plain(2), 4)
        Assert.Equal(New Byte() {plain(2), plain(3), plain(4), plain(5)}, body)
    End Sub
End Class
