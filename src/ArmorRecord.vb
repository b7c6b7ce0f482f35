''' <summary>
''' 船の種類ごとの作業室の能力値。1行 = 1種類で、列0が船種(キー)。
''' 列1から順に 建築, 修理, 護衛, 訓練, 戦闘, 採掘, 開拓 の値。
''' </summary>
Public Class ArmorRecord
    ''' <summary>
    ''' Each column is held in a ProtectedLong and read back through CInt, so every property returns
    ''' an Integer although the stored value is a Long.
    ''' </summary>
    Private _shipClass As ProtectedLong
    Private _buildingLevel As ProtectedLong
    Private _repairLevel As ProtectedLong
    Private _escortLevel As ProtectedLong
    Private _trainingLevel As ProtectedLong
    Private _fightingLevel As ProtectedLong
    Private _miningLevel As ProtectedLong
    Private _pioneerLevel As ProtectedLong
    ''' <summary>
    ''' 該当IDが無いときFind側が返す空のレコードも、全項目0として読めるようにする
    ''' </summary>
    Public Sub New()
        Initialize(Painter.GameTitle)
    End Sub
    ''' <summary>
    ''' 例: "1,10,5,0,0,3,0,0" は船種1。数値でない列はCIntで例外になる。
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        Dim parts() As String
        ' Every field is rebuilt before any column is read, so a reused record keeps nothing from
        ' an earlier line. If a later column fails CInt, the columns before it keep their new
        ' values and the rest stay 0.
        Initialize(Painter.GameTitle)
        ' The line needs at least eight comma-separated columns. With fewer, the first missing
        ' index throws, and any columns after the eighth are ignored.
        parts = line.Split(","c)
        _shipClass.SetValue(CInt(parts(0)))
        _buildingLevel.SetValue(CInt(parts(1)))
        _repairLevel.SetValue(CInt(parts(2)))
        _escortLevel.SetValue(CInt(parts(3)))
        _trainingLevel.SetValue(CInt(parts(4)))
        _fightingLevel.SetValue(CInt(parts(5)))
        _miningLevel.SetValue(CInt(parts(6)))
        _pioneerLevel.SetValue(CInt(parts(7)))
    End Sub
    Public ReadOnly Property ShipClass As Integer
        Get
            ' Stored values come only from CInt in Parse or the initial 0, so this CInt cannot
            ' overflow.
            Return CInt(_shipClass.GetValue())
        End Get
    End Property
    Public ReadOnly Property BuildingLevel As Integer
        Get
            Return CInt(_buildingLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property RepairLevel As Integer
        Get
            Return CInt(_repairLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property EscortLevel As Integer
        Get
            Return CInt(_escortLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property TrainingLevel As Integer
        Get
            Return CInt(_trainingLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property FightingLevel As Integer
        Get
            Return CInt(_fightingLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property MiningLevel As Integer
        Get
            Return CInt(_miningLevel.GetValue())
        End Get
    End Property
    Public ReadOnly Property PioneerLevel As Integer
        Get
            Return CInt(_pioneerLevel.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Each call replaces every field with a new ProtectedLong built from name, 0 and an empty
    ''' string, rather than setting the existing instances back to 0.
    ''' </summary>
    Private Sub Initialize(ByRef name As String)
        _shipClass = New ProtectedLong(name, 0, "")
        _buildingLevel = New ProtectedLong(name, 0, "")
        _repairLevel = New ProtectedLong(name, 0, "")
        _escortLevel = New ProtectedLong(name, 0, "")
        _trainingLevel = New ProtectedLong(name, 0, "")
        _fightingLevel = New ProtectedLong(name, 0, "")
        _miningLevel = New ProtectedLong(name, 0, "")
        _pioneerLevel = New ProtectedLong(name, 0, "")
    End Sub
End Class
