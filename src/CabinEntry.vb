''' <summary>
''' 造船所の船室変更画面で、船室1つ(BuildVesselSlots が作る)。NewWork は変更先の船室。
''' </summary>
Public Class CabinEntry
    ''' <summary>
    ''' Each of the ten values lives in its own ProtectedLong and is reached only through the
    ''' matching property below, so the Boolean and enum properties are stored as plain numbers.
    ''' </summary>
    Private workValue As ProtectedLong
    Private newWorkValue As ProtectedLong
    Private projectNoValue As ProtectedLong
    Private sectionNoValue As ProtectedLong
    Private slotNoValue As ProtectedLong
    Private upperRowValue As ProtectedLong
    Private durabilityValue As ProtectedLong
    Private workAmountValue As ProtectedLong
    Private xValue As ProtectedLong
    Private yValue As ProtectedLong
    ''' <summary>
    ''' The getter turns whatever number is stored back into a RoomType with CType, so a number
    ''' outside the enum still comes back without an error.
    ''' </summary>
    Public Property Work As GameLabels.RoomType
        Get
            Return CType(workValue.GetValue, GameLabels.RoomType)
        End Get
        Set(ByVal value As GameLabels.RoomType)
            workValue.SetValue(value)
        End Set
    End Property
    Public Property NewWork As GameLabels.RoomType
        Get
            Return CType(newWorkValue.GetValue, GameLabels.RoomType)
        End Get
        Set(ByVal value As GameLabels.RoomType)
            newWorkValue.SetValue(value)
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
    Public Property SectionNo As Integer
        Get
            Return sectionNoValue.GetValue
        End Get
        Set(ByVal value As Integer)
            sectionNoValue.SetValue(value)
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
    ''' <summary>
    ''' True is stored as 1 and False as 0; on reading, only a stored 1 counts as True, so any other
    ''' number reads back as False.
    ''' </summary>
    Public Property IsUpperRow As Boolean
        Get
            If upperRowValue.GetValue = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then upperRowValue.SetValue(1) Else upperRowValue.SetValue(0)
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
    Public Property WorkAmount As Integer
        Get
            Return workAmountValue.GetValue
        End Get
        Set(ByVal value As Integer)
            workAmountValue.SetValue(value)
        End Set
    End Property
    Public Property X As Integer
        Get
            Return xValue.GetValue
        End Get
        Set(ByVal value As Integer)
            xValue.SetValue(value)
        End Set
    End Property
    Public Property Y As Integer
        Get
            Return yValue.GetValue
        End Get
        Set(ByVal value As Integer)
            yValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Every field is built with the same key and a starting value of 0, so a new entry reads 0 for
    ''' every number, False for IsUpperRow, and the RoomType with value 0 for both Work and NewWork.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        workValue = New ProtectedLong(key, 0, "")
        newWorkValue = New ProtectedLong(key, 0, "")
        projectNoValue = New ProtectedLong(key, 0, "")
        sectionNoValue = New ProtectedLong(key, 0, "")
        slotNoValue = New ProtectedLong(key, 0, "")
        upperRowValue = New ProtectedLong(key, 0, "")
        durabilityValue = New ProtectedLong(key, 0, "")
        workAmountValue = New ProtectedLong(key, 0, "")
        xValue = New ProtectedLong(key, 0, "")
        yValue = New ProtectedLong(key, 0, "")
    End Sub
    ''' <summary>
    ''' The fields stay Nothing until InitializeFields runs, and every property calls into them, so
    ''' this call must come before any property is read or set.
    ''' </summary>
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
End Class
