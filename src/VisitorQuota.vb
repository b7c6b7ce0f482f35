''' <summary>
''' 仲間クエストの段階。列0がID(キー、段階番号)、列1がキャラID、列2が条件の種類(AchievementStat)、
''' 列3が条件の対象(品物ID・金額など)、列4がそのキャラの何回目か(1から)。
''' </summary>
Public Class VisitorQuota
    Private _id As ProtectedLong
    Private _charaId As ProtectedLong
    Private _conditionKind As ProtectedLong
    Private _conditionTarget As ProtectedLong
    Private _stageNo As ProtectedLong
    ''' <summary>
    ''' 該当IDが無いときFind側が返す空のレコードも、全項目0として読めるようにする
    ''' </summary>
    Public Sub New()
        ' Every field starts at 0 under Painter.GameTitle, so a record built here without Parse
        ' reads 0 from all five properties.
        Initialize(Painter.GameTitle)
    End Sub
    ''' <summary>
    ''' IDは全キャラを通して重複できない。
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        ' Initialize runs before the split, so each Parse starts from five fresh zero counters; if
        ' a column fails to convert, the columns after it stay at 0.
        Initialize(Painter.GameTitle)
        ' The split has no trimming and no column count check, so fewer than five columns fails at
        ' the missing index, and extra columns are ignored. For example, "1,7,3,200,2" gives Id 1,
        ' CharaId 7, ConditionKind 3, ConditionTarget 200 and StageNo 2.
        parts = line.Split(","c)
        _id.SetValue(CInt(parts(0)))
        _charaId.SetValue(CInt(parts(1)))
        _conditionKind.SetValue(CInt(parts(2)))
        _conditionTarget.SetValue(CInt(parts(3)))
        _stageNo.SetValue(CInt(parts(4)))
    End Sub
    Public ReadOnly Property Id As Integer
        Get
            Return CInt(_id.GetValue())
        End Get
    End Property
    Public ReadOnly Property CharaId As Integer
        Get
            Return CInt(_charaId.GetValue())
        End Get
    End Property
    Public ReadOnly Property ConditionKind As Integer
        Get
            Return CInt(_conditionKind.GetValue())
        End Get
    End Property
    Public ReadOnly Property ConditionTarget As Integer
        Get
            Return CInt(_conditionTarget.GetValue())
        End Get
    End Property
    Public ReadOnly Property StageNo As Integer
        Get
            Return CInt(_stageNo.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _id = New ProtectedLong(name, 0, "")
        _charaId = New ProtectedLong(name, 0, "")
        _conditionKind = New ProtectedLong(name, 0, "")
        _conditionTarget = New ProtectedLong(name, 0, "")
        _stageNo = New ProtectedLong(name, 0, "")
    End Sub
End Class
