''' <summary>
''' 船の船室1つと、そこに積んだ交易品(FleetManager の crewList、セーブ対象)。
''' ProjectNo = 交易品ID(0 = 空き)、WorkAmount = 個数、Durability = 賞味期限(100 以上は期限なし)、
''' SortType = 仕入れた島。
''' </summary>
Public Class Crew
    ''' <summary>
    ''' Each value lives in a ProtectedLong that the constructors create through InitializeFields,
    ''' so every property below fails until one of the constructors has run.
    ''' </summary>
    Private crewIdValue As ProtectedLong
    Private vesselIdValue As ProtectedLong
    Private slotNoValue As ProtectedLong
    Private sectionNoValue As ProtectedLong
    Private upperRowValue As ProtectedLong
    Private workValue As ProtectedLong
    Private projectNoValue As ProtectedLong
    Private workAmountValue As ProtectedLong
    Private durabilityValue As ProtectedLong
    Private sortTypeValue As ProtectedLong
    Public Property CrewId As Integer
        Get
            Return crewIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            crewIdValue.SetValue(value)
        End Set
    End Property
    Public Property VesselId As Integer
        Get
            Return vesselIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            vesselIdValue.SetValue(value)
        End Set
    End Property
    Public Property SlotNo As Integer
        Get
            Return slotNoValue.GetValue
        End Get
        Set(ByVal value As Integer)
            slotNoValue.SetValue(value)
        End Set
    End Property
    Public Property SectionNo As Integer
        Get
            Return sectionNoValue.GetValue
        End Get
        Set(ByVal value As Integer)
            sectionNoValue.SetValue(value)
        End Set
    End Property
    Public Property IsUpperRow As Boolean
        Get
            ' Only a stored 1 reads as True. The setter writes only 1 or 0.
            If upperRowValue.GetValue = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then upperRowValue.SetValue(1) Else upperRowValue.SetValue(0)
        End Set
    End Property
    Public Property Work As GameLabels.RoomType
        Get
            ' The enum is stored as its integer value and cast back, and the cast does not check
            ' that a matching RoomType member exists.
            Return CType(workValue.GetValue, GameLabels.RoomType)
        End Get
        Set(ByVal value As GameLabels.RoomType)
            workValue.SetValue(value)
        End Set
    End Property
    Public Property ProjectNo As Integer
        Get
            Return projectNoValue.GetValue
        End Get
        Set(ByVal value As Integer)
            projectNoValue.SetValue(value)
        End Set
    End Property
    Public Property WorkAmount As Integer
        Get
            Return workAmountValue.GetValue
        End Get
        Set(ByVal value As Integer)
            workAmountValue.SetValue(value)
        End Set
    End Property
    Public Property Durability As Integer
        Get
            Return durabilityValue.GetValue
        End Get
        Set(ByVal value As Integer)
            durabilityValue.SetValue(value)
        End Set
    End Property
    Public Property SortType As Integer
        Get
            Return sortTypeValue.GetValue
        End Get
        Set(ByVal value As Integer)
            sortTypeValue.SetValue(value)
        End Set
    End Property
    Private Sub InitializeFields(ByRef key As String)
        crewIdValue = New ProtectedLong(key, 0, "")
        vesselIdValue = New ProtectedLong(key, 0, "")
        slotNoValue = New ProtectedLong(key, 0, "")
        sectionNoValue = New ProtectedLong(key, 0, "")
        upperRowValue = New ProtectedLong(key, 0, "")
        workValue = New ProtectedLong(key, 0, "")
        projectNoValue = New ProtectedLong(key, 0, "")
        workAmountValue = New ProtectedLong(key, 0, "")
        durabilityValue = New ProtectedLong(key, 0, "")
        ' 期限切れは -1 まで下がる(AdvanceTurn が 0 未満で破棄を判定する)
        durabilityValue.Minimum = -1
        sortTypeValue = New ProtectedLong(key, 0, "")
    End Sub
    ''' <summary>
    ''' Every value starts at 0, and all ten fields share the one key.
    ''' </summary>
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
    ''' <summary>
    ''' 項目を宣言順に「;」でつなぐ。データ付きのコンストラクタが同じ順で読み戻す。
    ''' </summary>
    Public Function Serialize() As String
        ' The ten entries must keep the same index order as the data constructor. A new field
        ' belongs at a new index in both places, so that older strings still load.
        Dim parts(9) As String, result As String
        ' Each number is converted implicitly to its decimal text when it is assigned to the
        ' String slot.
        parts(0) = crewIdValue.GetValue
        parts(1) = vesselIdValue.GetValue
        parts(2) = slotNoValue.GetValue
        parts(3) = sectionNoValue.GetValue
        parts(4) = upperRowValue.GetValue
        parts(5) = workValue.GetValue
        parts(6) = projectNoValue.GetValue
        parts(7) = workAmountValue.GetValue
        parts(8) = durabilityValue.GetValue
        parts(9) = sortTypeValue.GetValue
        ' For example, ProjectNo 5, WorkAmount 2 and Durability -1, with everything else 0, give
        ' "0;0;0;0;0;0;5;2;-1;0".
        result = Join(parts, ";")
        Return result
    End Function
    Sub New(ByRef key As String, data As String)
        Dim parts() As String
        ' This must run before any SetValue below, because every ProtectedLong field is Nothing
        ' until InitializeFields creates it.
        InitializeFields(key)
        ' An empty string still splits into one empty entry, and CInt on that entry throws
        ' InvalidCastException.
        parts = data.Split(";")
        ' Each UBound check lets a shorter string load, and the missing trailing fields keep their
        ' 0 from InitializeFields. For example, "4;2;1" sets CrewId 4, VesselId 2 and SlotNo 1.
        ' Entries after the tenth are ignored, and non-numeric text throws InvalidCastException.
        If UBound(parts) >= 0 Then crewIdValue.SetValue(CInt(parts(0)))
        If UBound(parts) >= 1 Then vesselIdValue.SetValue(CInt(parts(1)))
        If UBound(parts) >= 2 Then slotNoValue.SetValue(CInt(parts(2)))
        If UBound(parts) >= 3 Then sectionNoValue.SetValue(CInt(parts(3)))
        ' Any number is stored here as it stands, but only 1 reads back as IsUpperRow True.
        If UBound(parts) >= 4 Then upperRowValue.SetValue(CInt(parts(4)))
        If UBound(parts) >= 5 Then workValue.SetValue(CInt(parts(5)))
        If UBound(parts) >= 6 Then projectNoValue.SetValue(CInt(parts(6)))
        If UBound(parts) >= 7 Then workAmountValue.SetValue(CInt(parts(7)))
        ' The value goes into the ProtectedLong whose Minimum was set to -1 in InitializeFields,
        ' so a serialized -1 can be read back here.
        If UBound(parts) >= 8 Then durabilityValue.SetValue(CInt(parts(8)))
        If UBound(parts) >= 9 Then sortTypeValue.SetValue(CInt(parts(9)))
    End Sub
End Class
