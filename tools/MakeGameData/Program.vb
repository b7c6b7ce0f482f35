Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' gamedata.txt (UTF-8, 40 tables split by ";") を、ゲーム本体の CommonUtils.EncryptBytes と
''' MainForm が LoadGameData に渡すキーで暗号化して .yrt に書き出す。
''' 使い方: MakeGameData.exe gamedata.txt MainForm.vb 出力.yrt [Game.exe]
''' </summary>
Module Program

    ''' <summary>
    ''' The exit code is 2 for too few arguments, 1 for a wrong table count, a missing key or a
    ''' failed round trip, and 0 after the file is written.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: MakeGameData.exe <gamedata.txt> <MainForm.vb> <out.yrt> [Game.exe]")
            Return 2
        End If
        Dim textPath As String = args(0)
        Dim mainFormPath As String = args(1)
        Dim outPath As String = args(2)
        ' With no fourth argument, Game.exe is looked for next to this tool.
        Dim gamePath As String = If(args.Length > 3, args(3), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Game.exe"))

        ' 行区切りは LoadGameData と同じく CR / CRLF。チェックアウトで LF になっていても CRLF に戻す
        Dim text As String = File.ReadAllText(textPath, Encoding.UTF8)
        ' The order of the steps matters. CRLF becomes LF first, so that a lone CR can then become
        ' LF without doubling CRLF. So "a\r\nb\rc\n" ends as "a\r\nb\r\nc\r\n".
        text = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
        Dim tables As String() = text.Split(";"c)
        ' Forty tables means exactly 39 semicolons. A ";" inside a table's text also changes this
        ' count.
        If tables.Length <> 40 Then
            Console.Error.WriteLine(textPath & ": " & tables.Length & " tables, LoadGameData needs exactly 40")
            Return 1
        End If

        ' キーはソースの LoadGameData("...") の文字列をそのまま使う
        Dim m As Match = Regex.Match(File.ReadAllText(mainFormPath, Encoding.UTF8), "IslandCatalog\.LoadGameData\(""([^""]*)""\)")
        If Not m.Success Then
            Console.Error.WriteLine(mainFormPath & ": no IslandCatalog.LoadGameData(""..."") call found")
            Return 1
        End If
        Dim key As String = m.Groups(1).Value

        ' Passing True makes GetType throw if Game.CommonUtils is not in the assembly.
        Dim utils As Type = Assembly.LoadFrom(gamePath).GetType("Game.CommonUtils", True)
        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static
        ' The text is read as UTF-8 but encrypted as UTF-16 (Encoding.Unicode), and the round-trip
        ' check decodes it the same way.
        Dim plain As Byte() = Encoding.Unicode.GetBytes(text)
        Dim encrypted As Byte() = DirectCast(utils.GetMethod("EncryptBytes", flags).Invoke(Nothing, New Object() {plain, key}), Byte())

        ' 書き出す前に、ゲームと同じ DecryptBytes で元の文字列に戻ることを確かめる
        Dim decrypted As Byte() = DirectCast(utils.GetMethod("DecryptBytes", flags).Invoke(Nothing, New Object() {encrypted, key}), Byte())
        If Encoding.Unicode.GetString(decrypted) <> text Then
            Console.Error.WriteLine("round trip through DecryptBytes failed")
            Return 1
        End If

        Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(outPath))
        ' CreateDirectory does nothing when the folder already exists.
        Directory.CreateDirectory(dir)
        File.WriteAllBytes(outPath, encrypted)
        Console.WriteLine(outPath & ": 40 tables, " & encrypted.Length & " bytes")
        Return 0
    End Function

End Module
