' Keeps string settings in a dictionary and saves them as an XML file of Setting/List entries,
' each with a Key element and a Value element. Load remembers the path and reads the file if it
' exists. Save writes the whole dictionary back to that remembered path, so Load must be called
' first.
Imports System.IO
Imports System.Xml

Public Class XmlSettingsStore
    Private items As New Dictionary(Of String, String)
    Private filePath As String

    Public Function Load(path As String) As Boolean
        '* 初期化
        filePath = path

        ' The path is kept even when the file is missing, so a later Save creates the file; in
        ' that case the existing items are not cleared.
        If (File.Exists(path)) Then
            '* ファイルがあった
            Dim xmlDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            ' Setting XmlResolver to Nothing stops the loader from fetching external resources
            ' that the file refers to.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(path)
            items.Clear()

            Dim root As XmlElement = xmlDoc.DocumentElement
            ' The root element must be named Setting. Key and value come from the first two child
            ' nodes by position, not by name, and a repeated key makes Dictionary.Add throw.
            Dim itemXml As XmlNodeList = xmlDoc.SelectNodes("Setting/List")
            For Each valueNode As XmlNode In itemXml
                Dim key As String = valueNode.ChildNodes.Item(0).InnerText
                Dim value As String = valueNode.ChildNodes.Item(1).InnerText
                items.Add(key, value)
            Next
            Return True
        End If

        '* ファイルがなかった
        Return False
    End Function

    Public Sub Save()
        ' Nothing is written until Load has supplied a path.
        If filePath = "" Then
            Exit Sub
        End If

        '* xmlファイルに書き込む
        Dim document As XmlDocument = New XmlDocument()
        Dim xmlDecl As XmlDeclaration = document.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        document.AppendChild(xmlDecl)

        Dim root As XmlElement = document.CreateElement("Setting")
        For Each key As String In items.Keys
            Dim listXml As XmlElement = document.CreateElement("List")
            Dim value As String = items.Item(key)

            '{結果}
            Dim keyXml As XmlElement = document.CreateElement("Key")
            keyXml.InnerText = key
            Dim valueXml As XmlElement = document.CreateElement("Value")
            valueXml.InnerText = value
            listXml.AppendChild(keyXml)
            listXml.AppendChild(valueXml)
            root.AppendChild(listXml)
        Next
        document.AppendChild(root)
        ' Only XmlException is caught and ignored; file-system errors from Save still reach the
        ' caller.
        Try
            document.Save(filePath)
        Catch ex As XmlException

        End Try

    End Sub

    ''' <summary>
    ''' Reading a missing key gives an empty string instead of throwing, and writing either adds the
    ''' key or replaces its value.
    ''' </summary>
    Default Public Property Item(key As String) As String
        Get
            If (items.ContainsKey(key)) Then
                Return items.Item(key)
            End If
            Return ""
        End Get
        Set(value As String)
            If (items.ContainsKey(key)) Then
                items.Item(key) = value
            Else
                items.Add(key, value)
            End If
        End Set
    End Property
End Class
