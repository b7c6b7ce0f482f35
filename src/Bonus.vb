''' <summary>
''' 船種と作業の組み合わせごとの作業室。列0がID(キー)、列1が船種、列2が作業(RoomType)、
''' 列3が必要Lv、列4が値。
''' </summary>
Public Class Bonus
    ''' <summary>
    ''' Each column is kept in a ProtectedLong and exposed as an Integer through CInt.
    ''' </summary>
    Private _id As ProtectedLong
    Private _shipClass As ProtectedLong
    Private _work As ProtectedLong
    Private _level As ProtectedLong
    Private _value As ProtectedLong
    ''' <summary>
    ''' 該当IDが無いときFind側が返す空のレコードも、全項目0として読めるようにする
    ''' </summary>
    Public Sub New()
        Initialize(Painter.GameTitle)
    End Sub
    ''' <summary>
    ''' 同じ船種の行が複数あってよい。IDだけは重複できない。
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        ' Every field is reset to 0 before the columns are read. A failing column therefore leaves
        ' the earlier columns parsed and the later ones at 0.
        Initialize(Painter.GameTitle)
        ' At least five columns are needed. With fewer, the first missing index throws, and any
        ' extra columns are ignored.
        parts = line.Split(","c)
        _id.SetValue(CInt(parts(0)))
        _shipClass.SetValue(CInt(parts(1)))
        _work.SetValue(CInt(parts(2)))
        _level.SetValue(CInt(parts(3)))
        _value.SetValue(CInt(parts(4)))
    End Sub
    Public ReadOnly Property Id As Integer
        Get
            Return CInt(_id.GetValue())
        End Get
    End Property
    Public ReadOnly Property ShipClass As Integer
        Get
            Return CInt(_shipClass.GetValue())
        End Get
    End Property
    Public ReadOnly Property Work As Integer
        Get
            Return CInt(_work.GetValue())
        End Get
    End Property
    Public ReadOnly Property Level As Integer
        Get
            Return CInt(_level.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value As Integer
        Get
            Return CInt(_value.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' New and Parse both go through this method, so a new field must be created here as well as
    ''' set in Parse.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _id = New ProtectedLong(name, 0, "")
        _shipClass = New ProtectedLong(name, 0, "")
        _work = New ProtectedLong(name, 0, "")
        _level = New ProtectedLong(name, 0, "")
        _value = New ProtectedLong(name, 0, "")
    End Sub
End Class
