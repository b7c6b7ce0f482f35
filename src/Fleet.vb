''' <summary>
''' ライバル商船団1つ(FleetManager の fleetList、セーブ対象)。キーは "ID" & FleetId。
''' </summary>
Public Class Fleet
    ''' <summary>
    ''' The declaration order of these seven counters is the order that Serialize writes and the
    ''' data constructor reads back.
    ''' </summary>
    Private fleetIdValue As ProtectedLong
    Private destinationIdValue As ProtectedLong
    Private pointsValue As ProtectedLong
    Private lastRollValue As ProtectedLong
    Private rankValue As ProtectedLong
    Private lastRankValue As ProtectedLong
    Private lastPointsValue As ProtectedLong
    Public Property FleetId As Integer
        Get
            Return fleetIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            fleetIdValue.SetValue(value)
        End Set
    End Property
    Public Property DestinationId As Integer
        Get
            Return destinationIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            destinationIdValue.SetValue(value)
        End Set
    End Property
    Public Property Points As Integer
        Get
            Return pointsValue.GetValue
        End Get
        Set(ByVal value As Integer)
            pointsValue.SetValue(value)
        End Set
    End Property
    Public Property LastRoll As Integer
        Get
            Return lastRollValue.GetValue
        End Get
        Set(ByVal value As Integer)
            lastRollValue.SetValue(value)
        End Set
    End Property
    Public Property Rank As Integer
        Get
            Return rankValue.GetValue
        End Get
        Set(ByVal value As Integer)
            rankValue.SetValue(value)
        End Set
    End Property
    Public Property LastRank As Integer
        Get
            Return lastRankValue.GetValue
        End Get
        Set(ByVal value As Integer)
            lastRankValue.SetValue(value)
        End Set
    End Property
    Public Property LastPoints As Integer
        Get
            Return lastPointsValue.GetValue
        End Get
        Set(ByVal value As Integer)
            lastPointsValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Points are added through the counter's own Increase rather than by reading Points and
    ''' setting the sum back. Any limit on the result is up to Increase.
    ''' </summary>
    Public Sub AddPoints(ByVal amount As Integer)
        pointsValue.Increase(amount)
    End Sub
    Private Sub InitializeFields(ByRef key As String)
        fleetIdValue = New ProtectedLong(key, 0, "")
        destinationIdValue = New ProtectedLong(key, 0, "")
        pointsValue = New ProtectedLong(key, 0, "")
        lastRollValue = New ProtectedLong(key, 0, "")
        rankValue = New ProtectedLong(key, 0, "")
        lastRankValue = New ProtectedLong(key, 0, "")
        lastPointsValue = New ProtectedLong(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
    ''' <summary>
    ''' 項目を宣言順に「;」でつなぐ。データ付きのコンストラクタが同じ順で読み戻す。
    ''' </summary>
    Public Function Serialize() As String
        ' parts(6) declares seven slots, indices 0 to 6. For example, FleetId 3, destination 12,
        ' points 450, roll 5, rank 2, last rank 4 and last points 300 give "3;12;450;5;2;4;300".
        Dim parts(6) As String, result As String
        parts(0) = fleetIdValue.GetValue
        parts(1) = destinationIdValue.GetValue
        parts(2) = pointsValue.GetValue
        parts(3) = lastRollValue.GetValue
        parts(4) = rankValue.GetValue
        parts(5) = lastRankValue.GetValue
        parts(6) = lastPointsValue.GetValue
        result = Join(parts, ";")
        Return result
    End Function
    ''' <summary>
    ''' InitializeFields runs first, so every counter exists and holds 0 before any part of the text
    ''' is applied.
    ''' </summary>
    Sub New(ByRef key As String, data As String)
        Dim parts() As String
        InitializeFields(key)
        parts = data.Split(";")
        ' Split always returns at least one part, so part 0 is always read, and empty text reaches
        ' CInt("") and throws InvalidCastException. A shorter text such as "3;12;450" sets only
        ' the first three fields, and the rest keep 0. Parts past the seventh are ignored.
        If UBound(parts) >= 0 Then fleetIdValue.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then destinationIdValue.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then pointsValue.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then lastRollValue.SetValue(CInt(parts(3)))
        If UBound(parts) >= 4 Then rankValue.SetValue(CInt(parts(4)))
        If UBound(parts) >= 5 Then lastRankValue.SetValue(CInt(parts(5)))
        If UBound(parts) >= 6 Then lastPointsValue.SetValue(CInt(parts(6)))
    End Sub
End Class
