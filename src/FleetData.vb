''' <summary>
''' ライバル船団の初期データ。列0が船団ID(キー)、列1が名前、列2が船種、
''' 列3が係数、列4が最初の出目、列5が最初の行き先(交易品ID)。
''' </summary>
Public Class FleetData
    ''' <summary>
    ''' The five numeric columns live in counters, and the name is kept as a plain string.
    ''' </summary>
    Private _fleetId As ProtectedLong
    Private _name As String
    Private _shipClass As ProtectedLong
    Private _factor As ProtectedLong
    Private _initialRoll As ProtectedLong
    Private _initialDestination As ProtectedLong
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
        ' Resetting first clears the values of any earlier line when the object is reused. A line
        ' with fewer than six columns throws IndexOutOfRangeException after the earlier fields are
        ' already set. A non-numeric column throws InvalidCastException. For example,
        ' "4,Alpha,2,15,3,7" gives FleetId 4, ShipClass 2, Factor 15, InitialRoll 3 and
        ' InitialDestination 7. Columns past the sixth are ignored.
        Initialize(Painter.GameTitle)
        parts = line.Split(","c)
        _fleetId.SetValue(CInt(parts(0)))
        _name = parts(1)
        _shipClass.SetValue(CInt(parts(2)))
        _factor.SetValue(CInt(parts(3)))
        _initialRoll.SetValue(CInt(parts(4)))
        _initialDestination.SetValue(CInt(parts(5)))
    End Sub
    Public ReadOnly Property FleetId As Integer
        Get
            Return CInt(_fleetId.GetValue())
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property ShipClass As Integer
        Get
            Return CInt(_shipClass.GetValue())
        End Get
    End Property
    Public ReadOnly Property Factor As Integer
        Get
            Return CInt(_factor.GetValue())
        End Get
    End Property
    Public ReadOnly Property InitialRoll As Integer
        Get
            Return CInt(_initialRoll.GetValue())
        End Get
    End Property
    Public ReadOnly Property InitialDestination As Integer
        Get
            Return CInt(_initialDestination.GetValue())
        End Get
    End Property
    Private Sub Initialize(ByRef name As String)
        _fleetId = New ProtectedLong(name, 0, "")
        _name = ""
        _shipClass = New ProtectedLong(name, 0, "")
        _factor = New ProtectedLong(name, 0, "")
        _initialRoll = New ProtectedLong(name, 0, "")
        _initialDestination = New ProtectedLong(name, 0, "")
    End Sub
End Class
