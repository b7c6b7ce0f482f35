''' <summary>
''' 仲間クエストの段階。列0がID(キー、段階番号)、列1がキャラID、列2が条件の種類(AchievementStat)、
''' 列3が条件の対象(品物ID・金額など)、列4がそのキャラの何回目か(1から)。
''' </summary>
Public Class VisitorQuota
    Private _id As ProtectedLong
    Private _iso As ProtectedLong
    Private _isp As ProtectedLong
    Private _isq As ProtectedLong
    Private _isr As ProtectedLong
    ''' <summary>
    ''' 該当IDが無いときFind側が返す空のレコードも、全項目0として読めるようにする
    ''' </summary>
    Public Sub New()
        Initialize(Painter.GameTitle)
    End Sub
    ''' <summary>
    ''' IDは全キャラを通して重複できない。
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        Initialize(Painter.GameTitle)
        parts = line.Split(","c)
        _id.SetValue(CInt(parts(0)))
        _iso.SetValue(CInt(parts(1)))
        _isp.SetValue(CInt(parts(2)))
        _isq.SetValue(CInt(parts(3)))
        _isr.SetValue(CInt(parts(4)))
    End Sub
    Public ReadOnly Property Id As Integer
        Get
            Return CInt(_id.GetValue())
        End Get
    End Property
    Public ReadOnly Property iso As Integer
        Get
            Return CInt(_iso.GetValue())
        End Get
    End Property
    Public ReadOnly Property isp As Integer
        Get
            Return CInt(_isp.GetValue())
        End Get
    End Property
    Public ReadOnly Property isq As Integer
        Get
            Return CInt(_isq.GetValue())
        End Get
    End Property
    Public ReadOnly Property isr As Integer
        Get
            Return CInt(_isr.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _id = New ProtectedLong(name, 0, "")
        _iso = New ProtectedLong(name, 0, "")
        _isp = New ProtectedLong(name, 0, "")
        _isq = New ProtectedLong(name, 0, "")
        _isr = New ProtectedLong(name, 0, "")
    End Sub
End Class
