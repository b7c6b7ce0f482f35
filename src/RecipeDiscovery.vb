''' <summary>
''' 研究によるレシピ発見の条件。列0がID(キー)、列1が発見する施設ID、
''' 列2・3・4が条件となる研究ID(0は条件なし)。必要な進み具合は順に40・30・20。
''' </summary>
Public Class RecipeDiscovery
    ''' <summary>
    ''' All five values are kept in ProtectedLong fields and converted back with CInt when read, so
    ''' each property returns the stored number as an Integer.
    ''' </summary>
    Private _id As ProtectedLong
    Private _facilityId As ProtectedLong
    Private _firstResearchId As ProtectedLong
    Private _secondResearchId As ProtectedLong
    Private _thirdResearchId As ProtectedLong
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
        ' Initialize runs again before the columns are read, so a reused instance starts from
        ' zeroed fields and keeps nothing from an earlier line.
        Initialize(Painter.GameTitle)
        ' The line needs at least five comma-separated numeric columns: fewer throw
        ' IndexOutOfRangeException, and non-numeric text makes CInt throw with some fields already
        ' set. Extra columns are ignored. For example, "12,3,5,0,0" gives Id 12, FacilityId 3,
        ' FirstResearchId 5 and no second or third condition.
        parts = line.Split(","c)
        _id.SetValue(CInt(parts(0)))
        _facilityId.SetValue(CInt(parts(1)))
        _firstResearchId.SetValue(CInt(parts(2)))
        _secondResearchId.SetValue(CInt(parts(3)))
        _thirdResearchId.SetValue(CInt(parts(4)))
    End Sub
    Public ReadOnly Property Id As Integer
        Get
            Return CInt(_id.GetValue())
        End Get
    End Property
    Public ReadOnly Property FacilityId As Integer
        Get
            Return CInt(_facilityId.GetValue())
        End Get
    End Property
    Public ReadOnly Property FirstResearchId As Integer
        Get
            Return CInt(_firstResearchId.GetValue())
        End Get
    End Property
    Public ReadOnly Property SecondResearchId As Integer
        Get
            Return CInt(_secondResearchId.GetValue())
        End Get
    End Property
    Public ReadOnly Property ThirdResearchId As Integer
        Get
            Return CInt(_thirdResearchId.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _id = New ProtectedLong(name, 0, "")
        _facilityId = New ProtectedLong(name, 0, "")
        _firstResearchId = New ProtectedLong(name, 0, "")
        _secondResearchId = New ProtectedLong(name, 0, "")
        _thirdResearchId = New ProtectedLong(name, 0, "")
    End Sub
End Class
