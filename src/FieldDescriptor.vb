' Describes one field by a kind, a label and a comma-separated data string. For fields whose kind
' is "image" in any letter case, the getters parse size and offsets out of the data string, and
' they choose field positions by how many fields the string has. Every other kind gives 0 for each
' measure.
Partial Public Class FieldDescriptor
    '{クラス変数定義域}
    Private kindText As String
    Private labelText As String
    Private dataText As String

    '{property定義域}
    Public Property Kind() As String
        Get
            Return kindText
        End Get
        Set(ByVal Value As String)
            kindText = Value
        End Set
    End Property

    Public Property Label() As String
        Get
            Return labelText
        End Get
        Set(ByVal Value As String)
            labelText = Value
        End Set
    End Property

    Public Property Data() As String
        Get
            Return dataText
        End Get
        Set(ByVal Value As String)
            dataText = Value
        End Set
    End Property

    '{method定義域}
    ''' <summary>
    ''' The image mode is the number of Data fields: "a" is 1 (as is), "a,w" 2, "a,w,h" 3,
    ''' "a,x,y,w" 4 and "a,x,y,w,h" 5.
    ''' </summary>
    Public Function GetImageMode() As Integer
        ' An empty data string still splits into one field, so it counts as mode 1.
        Return dataText.Split(",").Count
    End Function

    ''' <summary>
    ''' index is 0-based, and positions past the end give an empty string instead of throwing.
    ''' </summary>
    Public Function GetDataField(ByVal index As Integer) As String
        Dim fields() As String = dataText.Split(",")
        If fields.Count > index Then
            Return fields(index)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' With data "pic,10,20,64,48" (mode 5) the width is field 3, which is 64; mode 1 and counts
    ''' above 5 give 0. CInt throws if the chosen field is not numeric.
    ''' </summary>
    Public Function GetWidth() As Integer
        Dim res As Integer = 0
        If Not (Kind.ToLower() = "image") Then
            Return res
        End If
        Select Case GetImageMode()
            Case 2, 3
                res = CInt(GetDataField(1))
            Case 4, 5
                res = CInt(GetDataField(3))
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Modes 2 and 4 reuse the width field, so the image is square; "pic,64,48" (mode 3) gives
    ''' height 48, and "pic,10,20,64,48" gives 48 from field 4.
    ''' </summary>
    Public Function GetHeight() As Integer
        Dim res As Integer = 0
        If Not (Kind.ToLower() = "image") Then
            Return res
        End If
        Select Case GetImageMode()
            Case 2
                res = CInt(GetDataField(1))
            Case 3
                res = CInt(GetDataField(2))
            Case 4
                res = CInt(GetDataField(3))
            Case 5
                res = CInt(GetDataField(4))
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Offsets exist only in modes 4 and 5; "pic,10,20,64" gives X 10 and Y 20, and every other
    ''' mode gives 0.
    ''' </summary>
    Public Function GetOffsetX() As Integer
        Dim res As Integer = 0
        If Not (Kind.ToLower() = "image") Then
            Return res
        End If
        Select Case GetImageMode()
            Case 4, 5
                res = CInt(GetDataField(1))
        End Select
        Return res
    End Function

    Public Function GetOffsetY() As Integer
        Dim res As Integer = 0
        If Not (Kind.ToLower() = "image") Then
            Return res
        End If
        Select Case GetImageMode()
            Case 4, 5
                res = CInt(GetDataField(2))
        End Select
        Return res
    End Function

End Class
