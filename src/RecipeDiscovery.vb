''' <summary>
''' 研究によるレシピ発見の条件。列0がID(キー)、列1が発見する施設ID、
''' 列2・3・4が条件となる研究ID(0は条件なし)。必要な進み具合は順に40・30・20。
''' </summary>
Public Class RecipeDiscovery
    Private _id As ProtectedLong
    Private _iss As ProtectedLong
    Private _ist As ProtectedLong
    Private _isu As ProtectedLong
    Private _isv As ProtectedLong
    ''' <summary>
    ''' 該当IDが無いときFind側が返す空のレコードも、全項目0として読めるようにする
    ''' </summary>
    Public Sub New()
        Initialize(Painter.GameTitle)
    End Sub
    ''' <summary>
    ''' 研究IDの並びは GameWorld.CheckRecipeDiscovery の判定順と同じ。
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize(Painter.GameTitle)
        parts = line.Split(","c)
        _id.SetValue(CInt(parts(0)))
        _iss.SetValue(CInt(parts(1)))
        _ist.SetValue(CInt(parts(2)))
        _isu.SetValue(CInt(parts(3)))
        _isv.SetValue(CInt(parts(4)))
    End Sub
    Public ReadOnly Property Id As Integer
        Get
            Return CInt(_id.GetValue())
        End Get
    End Property
    Public ReadOnly Property iss As Integer
        Get
            Return CInt(_iss.GetValue())
        End Get
    End Property
    Public ReadOnly Property ist As Integer
        Get
            Return CInt(_ist.GetValue())
        End Get
    End Property
    Public ReadOnly Property isu As Integer
        Get
            Return CInt(_isu.GetValue())
        End Get
    End Property
    Public ReadOnly Property isv As Integer
        Get
            Return CInt(_isv.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _id = New ProtectedLong(name, 0, "")
        _iss = New ProtectedLong(name, 0, "")
        _ist = New ProtectedLong(name, 0, "")
        _isu = New ProtectedLong(name, 0, "")
        _isv = New ProtectedLong(name, 0, "")
    End Sub
End Class
