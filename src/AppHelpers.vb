' Small shared helpers that keep no state: formatting the executing assembly's version as text,
' listing the files in one folder, building a Pen from a hex color code, and telling files from
' directories by their attributes.
Imports System.Reflection
Imports System.IO
Imports System.Drawing

Module AppHelpers
    '* バージョン情報を取得する
    Public Function GetVersionText(Optional withRevision As Boolean = False, Optional withPrefix As Boolean = True) As String
        Dim versionText As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim asmVersion As Version = asm.GetName().Version
        If (withPrefix) Then
            versionText = " Ver" & asmVersion.Major & "." & asmVersion.Minor.ToString("00")
        Else
            versionText = asmVersion.Major & "." & asmVersion.Minor.ToString("00")
        End If
        If (withRevision) Then
            versionText = versionText & "." & asmVersion.Revision.ToString("0000")
        End If
        Return versionText
    End Function

    Public Function GetFiles(folder As String, Optional pattern As String = "*") As String()
        Dim files As String() = Directory.GetFiles(folder, pattern)
        Return files
    End Function

    Public Function CreatePen(colorCode As String, Optional width As Integer = 1) As Pen
        ' The caller passes the hex digits without a prefix, because "0x" is added here before
        ' ColorTranslator.FromHtml reads the text.
        Dim Colors As Color = ColorTranslator.FromHtml("0x" & colorCode)
        Dim p As Pen = New Pen(Colors, width)
        Return p
    End Function

    Public Function IsFile(path As String) As Boolean
        Dim SearchAttribute As FileAttributes '{File属性参照Enum作成}
        Dim ret As Boolean = True

        ' File.GetAttributes throws when the path does not exist, so this answers only for
        ' existing paths, and anything that is not a directory counts as a file.
        SearchAttribute = File.GetAttributes(path)

        '{Fileか?}
        If (SearchAttribute And FileAttributes.Directory) = FileAttributes.Directory Then
            ret = False '{Ret:Directory}
        Else
            '{Ret:File}
        End If
        Return ret
    End Function
End Module
