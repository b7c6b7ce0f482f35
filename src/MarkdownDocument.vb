''' <summary>
''' The graphics loader (グラフィックデータ読込み). It fills Painter.ImageStore with every image in
''' Data\image beside the exe, keyed by the file name without its extension (埠頭.png is "埠頭").
''' A key with no file gets the blank 1x1 bitmap of ImageCache.GetBitmap.
''' </summary>
Public Class MarkdownDocument

    ''' <summary>
    ''' Returns False when the Data\image folder is missing.
    ''' </summary>
    Public Function DirectGraphInstall() As Boolean
        Dim folder As String = Application.StartupPath & "\Data\image"
        If Painter.Items.DirectoryExists(folder) = False Then
            Return False
        End If
        For Each path As String In AppHelpers.GetFiles(folder, "*.png")
            Painter.ImageStore.Add(System.IO.Path.GetFileNameWithoutExtension(path), Painter.Items.LoadBitmap(path), True, " " & path)
        Next
        Return True
    End Function
End Class
