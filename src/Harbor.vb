''' <summary>
''' 船の名前の候補。列0が名前ID(キー、船のWisdomに入る)、列1が名前(「号」は付けない)。
''' </summary>
Public Class Harbor
    Private _harborId As ProtectedLong
    Private _name As String
    ''' <summary>
    ''' 該当IDが無いときFind側が返す空のレコードも、全項目0として読めるようにする
    ''' </summary>
    Public Sub New()
        Initialize(Painter.GameTitle)
    End Sub
    ''' <summary>
    ''' 名前の列にカンマは使えない。
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        ' Resetting first clears any earlier line's values. A line without a comma throws
        ' IndexOutOfRangeException at parts(1). Columns past the second are ignored, so a name
        ' containing a comma is cut at its first comma.
        Initialize(Painter.GameTitle)
        parts = line.Split(","c)
        _harborId.SetValue(CInt(parts(0)))
        _name = parts(1)
    End Sub
    Public ReadOnly Property HarborId As Integer
        Get
            Return CInt(_harborId.GetValue())
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _harborId = New ProtectedLong(name, 0, "")
        _name = ""
    End Sub
End Class
