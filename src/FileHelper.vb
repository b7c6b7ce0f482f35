' Wraps file system calls for text, byte and bitmap access. Text is written, appended and read as
' Shift_JIS, so AppendText and WriteText output reads back through ReadAllText. LoadBitmap reads
' the whole file through ReadAllBytes and returns an independent copy, so no file or stream stays
' open afterwards.
Imports System.IO
Imports System.Text
Public Class FileHelper

    Public Sub AppendText(ByVal path As String, ByVal text As String)

        ' An existing file gets a CRLF before the new text, so each append starts on a fresh line;
        ' a missing file is created by WriteText with no leading line break.
        If File.Exists(path) Then
            Dim sw As New StreamWriter(path, True, Encoding.GetEncoding("shift_jis"))
            sw.Write(vbCrLf & text)
            sw.Close()
        Else
            WriteText(path, text)
        End If

    End Sub

    Public Sub WriteText(ByVal path As String, ByVal text As String)

        ' Passing False for append means any existing content is replaced.
        Dim sw As New StreamWriter(path, False, Encoding.GetEncoding("shift_jis"))
        sw.Write(text)
        sw.Close()

    End Sub

    Public Sub DeleteFile(ByVal path As String)

        File.Delete(path)

    End Sub

    Public Function FileExists(ByVal path As String) As Boolean

        Dim exists As Boolean = File.Exists(path)
        Return exists

    End Function

    Public Function DirectoryExists(ByVal path As String) As Boolean

        Dim exists As Boolean = Directory.Exists(path)
        Return exists

    End Function

    Public Sub CreateDirectory(ByVal path As String)

        Dim di As DirectoryInfo = Directory.CreateDirectory(path)
        ' The directory's attributes are reset to Normal right after creation.
        di.Attributes = FileAttributes.Normal

    End Sub

    Public Function GetFileSize(ByVal path As String) As Long

        Dim fi As New FileInfo(path)
        Dim size As Long = fi.Length
        Return size

    End Function

    Public Function ReadBytes(ByVal path As String, ByVal size As Long) As Byte()

        Dim fs As New FileStream(path, FileMode.Open, FileAccess.Read)
        ' VB array bounds are upper indexes, so size - 1 gives a buffer of exactly size bytes; a
        ' size of 0 gives an empty array.
        Dim buf(CInt(size - 1)) As Byte
        fs.Read(buf, 0, CInt(size))
        fs.Close()
        Return buf

    End Function

    Public Function ReadAllBytes(ByVal path As String) As Byte()

        Dim fs As New FileStream(path, FileMode.Open, FileAccess.Read)
        Dim buf(CInt(fs.Length - 1)) As Byte
        fs.Read(buf, 0, CInt(fs.Length))
        fs.Close()
        Return buf

    End Function

    Public Sub WriteAllBytes(ByVal path As String, ByVal data As Byte())

        Dim fs As New FileStream(path, FileMode.Create, FileAccess.Write)
        fs.Write(data, 0, data.Length)
        fs.Close()

    End Sub

    Public Function GetCreationTime(ByVal path As String) As DateTime

        Dim dt As DateTime = File.GetCreationTime(path)
        Return dt

    End Function

    Public Function GetLastWriteTime(ByVal path As String) As DateTime

        Dim dt As DateTime = File.GetLastWriteTime(path)
        Return dt

    End Function

    Public Function GetLastAccessTime(ByVal path As String) As DateTime

        Dim dt As DateTime = File.GetLastAccessTime(path)
        Return dt

    End Function

    Public Function LoadBitmap(ByVal path As String) As Bitmap

        Dim data As Byte() = ReadAllBytes(path)
        Dim bmp As Bitmap
        Dim ms As New MemoryStream(data)
        Dim src As New Bitmap(ms)
        ' The copy lets the source bitmap and memory stream be disposed, since a Bitmap built from
        ' a stream needs that stream for its whole lifetime.
        bmp = New Bitmap(src)
        ' The source DPI is carried over to the copy, which ImageCache.Add can check against 95.
        bmp.SetResolution(src.HorizontalResolution, src.VerticalResolution)
        src.Dispose()
        ms.Close()
        ms.Dispose()
        Return bmp

    End Function

    Public Function ReadAllText(ByVal path As String) As String

        Dim result As String = ""
        ' Reads with Shift_JIS, the same encoding the writers use.
        Using sr As New StreamReader(path, Encoding.GetEncoding("shift_jis"))
            Do While Not sr.EndOfStream
                Dim line As String = sr.ReadLine()
                ' Lines are joined with CRLF, but no separator is added while the result is still
                ' empty, so leading empty lines and the final line terminator leave no trace.
                If result = "" Then
                    result &= line
                Else
                    result = result & vbCrLf & line
                End If
            Loop
        End Using
        Return result

    End Function

End Class
