''' <summary>
''' Keeps CachedImage entries in a Visual Basic Collection keyed by name and looks them up by that
''' key. Failed lookups are swallowed: GetBitmap returns a blank 1x1 bitmap, GetSize an empty size,
''' and MakeTransparent does nothing.
''' </summary>
Public Class ImageCache

    Private images As New Collection

    Public Function Contains(ByVal key As String) As Boolean

        Dim found As Boolean = False
        ' Scans every entry and compares Key instead of using the Collection's own key lookup.
        For Each item As CachedImage In images
            If item.Key = key Then
                found = True
                Exit For
            End If
        Next
        Return found

    End Function

    Public Sub Add(ByVal key As String, ByRef bmp As System.Drawing.Bitmap, Optional ByVal checkResolution As Boolean = False, Optional ByVal note As String = "")

        Dim item As New CachedImage(key, bmp)
        Try
            ' A duplicate key makes Collection.Add throw; the catch below swallows it, so the
            ' first image stays and the resolution check is skipped.
            images.Add(item, key)
            If checkResolution Then
                ' Fix truncates, so 95.9 dpi passes while 94.9 becomes 94 and appends the key
                ' followed by note to ImageErrLog.txt beside the executable.
                If Fix(bmp.VerticalResolution) < 95 OrElse Fix(bmp.HorizontalResolution) < 95 Then
                    Painter.Items.AppendText(Application.StartupPath & "\ImageErrLog.txt", key & note)
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Function GetBitmap(ByVal key As String) As System.Drawing.Bitmap

        Dim bmp As System.Drawing.Bitmap
        Try
            Dim item As CachedImage = CType(images(key), CachedImage)
            bmp = item.Bitmap
        Catch ex As Exception
            bmp = New System.Drawing.Bitmap(1, 1)
        End Try
        Return bmp

    End Function

    Public Sub MakeTransparent(ByVal key As String)

        Try
            Dim item As CachedImage = CType(images(key), CachedImage)
            item.MakeTransparent()
        Catch ex As Exception
        End Try

    End Sub

    Public Sub MakeTransparent(ByVal key As String, ByVal transColor As Color)

        Try
            Dim item As CachedImage = CType(images(key), CachedImage)
            item.MakeTransparent(transColor)
        Catch ex As Exception
        End Try

    End Sub

    Public Function GetSize(ByVal key As String) As Size

        Dim result As Size
        Try
            Dim item As CachedImage = CType(images(key), CachedImage)
            result = item.Bitmap.Size
        Catch ex As Exception
        End Try
        Return result

    End Function

End Class
