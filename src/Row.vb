''' <summary>
''' Holds one row of a list as three parallel arrays of size + 1 cells: texts, integer numbers and
''' alternate texts. Cells can be written by index, or one after another through the Position
''' cursor, which NextText advances. Out-of-range indexes are ignored on write and give "" or 0 on
''' read. RowComparer sorts rows by their texts and breaks ties with their numbers.
''' </summary>
Public Class Row
    '{クラス変数定義場}
    Private texts() As String
    Private numbers() As Integer
    Private upperBound As Integer
    Private altTexts() As String
    Private currentPosition As Integer

    '{property定義域}
    Public Property Position() As Integer
        Get
            Return currentPosition
        End Get
        Set(ByVal Value As Integer)
            currentPosition = Value
        End Set
    End Property


    ''' <summary>
    ''' Writes at the cursor and then advances it; once the cursor passes the last cell, further
    ''' values are dropped.
    ''' </summary>
    Public WriteOnly Property NextText() As Object
        '{登録}
        Set(ByVal Value As Object)
            If currentPosition <= UBound(texts) Then
                texts(currentPosition) = CStr(Value)
                currentPosition += 1
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes at the cursor without advancing it, so it must be set before NextText for the same
    ''' cell, or it lands on the next cell.
    ''' </summary>
    Public WriteOnly Property AltText() As Object
        '{登録}
        Set(ByVal Value As Object)
            If currentPosition <= UBound(altTexts) Then
                altTexts(currentPosition) = CStr(Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like AltText, this does not move the cursor, and CInt throws on non-numeric values.
    ''' </summary>
    Public WriteOnly Property NextNumber() As Object
        '{登録}
        Set(ByVal Value As Object)
            If currentPosition <= UBound(numbers) Then
                numbers(currentPosition) = CInt(Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins every text cell, including unset ones, which hold empty strings; with size 2 and only
    ''' "a" written, the result is "a;;".
    ''' </summary>
    Public Function Join(Optional ByVal separator As String = ";") As String
        Dim strRes As String = String.Join(separator, texts)
        Return strRes
    End Function

    ''' <summary>
    ''' size is the upper bound, so size 2 gives three cells; alternate texts start as "0", texts as
    ''' "" and numbers as 0.
    ''' </summary>
    Public Sub New(ByVal size As Integer)
        Dim i As Integer

        currentPosition = 0

        ReDim texts(size)
        ReDim numbers(size)
        ReDim altTexts(size)

        upperBound = size

        For i = 0 To upperBound
            texts(i) = ""
            numbers(i) = 0
            altTexts(i) = "0"
        Next
    End Sub

    ''' <summary>
    ''' This is the default property, so row(i) reads or writes the number cell at i.
    ''' </summary>
    Default Public Property Number(ByVal index As Integer) As Integer
        Get
            If 0 <= index And index <= upperBound Then
                Return numbers(index)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)
            If 0 <= index And index <= upperBound Then
                numbers(index) = Value
            End If
        End Set
    End Property

    Public Function GetText(ByVal index As Integer) As String
        If 0 <= index And index <= upperBound Then
            Return texts(index)
        Else
            Return ""
        End If
    End Function

    Public Sub SetText(ByVal index As Integer, ByVal value As String)
        If 0 <= index And index <= upperBound Then
            texts(index) = value
        End If
    End Sub

    Public Function GetAltText(ByVal index As Integer) As String
        If 0 <= index And index <= upperBound Then
            Return altTexts(index)
        Else
            Return ""
        End If
    End Function

    Public Sub SetAltText(ByVal index As Integer, ByVal value As String)
        If 0 <= index And index <= upperBound Then
            altTexts(index) = value
        End If
    End Sub
End Class
