''' <summary>
''' Keeps three in-memory lists: NameEntry items (HList), LabelEntry items (DList) and Placement
''' items (VList). The Add methods append without checking for duplicates. Every lookup scans its
''' list in insertion order and returns the first match, so the earliest duplicate wins. A miss
''' gives an empty string, or a new Placement with zero IDs, instead of Nothing. CountPlacements
''' counts the Placement items that share a line ID.
''' </summary>
Public Class RecordStore
    ''' <summary>
    ''' Placements are matched on the pair LineId and ValueID.
    ''' </summary>
    Private VList As New Collection

    Private HList As New Collection

    ''' <summary>
    ''' A LabelEntry's Key is stored but never used for lookup; only LabelId is compared.
    ''' </summary>
    Private DList As New Collection

    ''' <summary>
    ''' 名称参照
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEntryName(key As Integer) As String
        ' A missing ID and a stored empty name both return "", so callers cannot tell them apart.
        Dim result As String = ""

        For Each item As NameEntry In HList
            With item
                If .ID = key Then
                    result = .Name
                    Exit For
                End If
            End With
        Next

        Return result
    End Function


    ''' <summary>
    ''' 説明参照
    ''' </summary>
    ''' <param name="key"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEntryDescription(key As Integer) As String
        Dim result As String = ""

        For Each item As NameEntry In HList
            With item
                If .ID = key Then
                    result = .Description
                    Exit For
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' 配置参照
    ''' </summary>
    ''' <param name="LineID"></param>
    ''' <param name="ValueID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindPlacement(LineID As Integer, ValueID As Integer) As Placement
        ' On a miss this default Placement is returned with LineId and ValueID 0 and Label
        ' Nothing, so a caller must check LineId to detect the miss.
        Dim result As New Placement

        For Each item As Placement In VList

            With item
                If .LineId = LineID AndAlso .ValueID = ValueID Then
                    result = item
                    Exit For
                End If
            End With

        Next


        Return result

    End Function

    ''' <summary>ラベル文字列参照</summary>
    ''' <param name="ID">ID</param>
    ''' <returns>ラベル文字列</returns>
    ''' <remarks></remarks>
    Public Function GetLabelText(ID As Integer) As String
        Dim result As String = ""

        For Each item As LabelEntry In DList

            With item
                If .LabelId = ID Then
                    result = .Text
                    Exit For
                End If
            End With

        Next

        Return result
    End Function


    ''' <summary>配置数</summary>
    ''' <param name="LineID">ID</param>
    ''' <returns>配置数</returns>
    ''' <remarks></remarks>
    Public Function CountPlacements(LineID As Integer) As Integer
        ' Every Placement with the line ID is counted, including ones that repeat a ValueID.
        Dim result As Integer = 0
        For Each item As Placement In VList
            With item
                If .LineId = LineID Then
                    result = result + 1
                End If
            End With
        Next

        Return result
    End Function


    ''' <summary>
    ''' 名称データ追加
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <param name="Name"></param>
    ''' <param name="Description"></param>
    ''' <remarks></remarks>
    Public Sub AddEntry(ID As Integer, Name As String, Description As String)

        Dim temp As New NameEntry

        With temp
            .ID = ID
            .Name = Name
            .Description = Description
        End With

        ' Adding an existing ID leaves the first entry as the one lookups return.
        HList.Add(temp)
    End Sub

    ''' <summary>
    ''' ラベルデータ追加
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <param name="Key"></param>
    ''' <param name="Text"></param>
    ''' <remarks></remarks>
    Public Sub AddLabel(ID As Integer, Key As String, Text As String)

        Dim temp As New LabelEntry

        With temp
            .LabelId = ID
            .Key = Key
            .Text = Text
        End With

        DList.Add(temp)
    End Sub


    ''' <summary>
    ''' 配置データを追加します
    ''' </summary>
    ''' <param name="LineID"></param>
    ''' <param name="Slot"></param>
    ''' <param name="Label"></param>
    ''' <param name="ValueID"></param>
    ''' <remarks></remarks>
    Public Sub AddPlacement(LineID As Integer, Slot As Integer, Label As String, ValueID As Integer)
        Dim temp As New Placement

        With temp
            .LineId = LineID
            .Slot = Slot
            .Label = Label
            .ValueID = ValueID
        End With

        ' Placements keep insertion order, which decides which of two duplicates FindPlacement
        ' returns.
        VList.Add(temp)

    End Sub

End Class

''' <summary>配置</summary>
Public Class Placement

#Region "プロパティ"

    ''' <summary>
    ''' LineId groups placements for CountPlacements and, together with ValueID, for FindPlacement.
    ''' </summary>
    Public Property LineId() As Integer

    Public Property Slot() As Integer

    Public Property Label() As String

    ''' <summary>値ID</summary>
    Public Property ValueID() As Integer

#End Region

End Class

Public Class NameEntry

    ''' <summary>ID</summary>
    Public Property ID() As Integer

    Public Property Name() As String

    Public Property Description() As String

End Class

Public Class LabelEntry

#Region "プロパティ"

    ''' <summary>
    ''' LabelId is the only field GetLabelText compares.
    ''' </summary>
    Public Property LabelId() As Integer

    Public Property Key() As String

    Public Property Text() As String

#End Region

End Class


Public Class Stats

#Region "プロパティ"

    Public Property Level() As Integer

    Public Property Rank() As Integer

    Public Property Ratio() As Double

#End Region
End Class
