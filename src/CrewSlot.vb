''' <summary>
''' 交易所の買い付け画面で、空いている船室1つ(GetCargoSlots が作る)。キーは "ID" & Id。
''' ShopIndex 100 は何も載せていない印。Capacity は積める重さ(kg)。
''' </summary>
Public Class CrewSlot
    ''' <summary>
    ''' Each property stores its value in one of these counters and reads it back through GetValue.
    ''' No property keeps a plain copy of its value.
    ''' </summary>
    Private idValue As ProtectedLong
    Private slotNoValue As ProtectedLong
    Private crewIdValue As ProtectedLong
    Private sectionNoValue As ProtectedLong
    Private kindValue As ProtectedLong
    Private shipIdValue As ProtectedLong
    Private upperRowValue As ProtectedLong
    Private capacityValue As ProtectedLong
    Private posXValue As ProtectedLong
    Private posYValue As ProtectedLong
    Private shopIndexValue As ProtectedLong
    Private quantityValue As ProtectedLong
    Private itemCodeValue As ProtectedLong
    Private goodsIdValue As ProtectedLong
    Public Property Id As Integer
        Get
            Return idValue.GetValue
        End Get
        Set(ByVal value As Integer)
            idValue.SetValue(value)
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
    Public Property CrewId As Integer
        Get
            Return crewIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            crewIdValue.SetValue(value)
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
    ''' <summary>
    ''' Kind is stored as a plain number in kindValue and cast to GameLabels.RoomType only when
    ''' read. No check limits it to the enum's defined members, so any number written here reads
    ''' back unchanged.
    ''' </summary>
    Public Property Kind As GameLabels.RoomType
        Get
            Return CType(kindValue.GetValue, GameLabels.RoomType)
        End Get
        Set(ByVal value As GameLabels.RoomType)
            kindValue.SetValue(value)
        End Set
    End Property
    Public Property ShipId As Integer
        Get
            Return shipIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            shipIdValue.SetValue(value)
        End Set
    End Property
    Public Property IsUpperRow As Boolean
        Get
            ' Only a stored 1 reads as True. The setter below writes only 1 or 0.
            If upperRowValue.GetValue = 1 Then Return True Else Return False
        End Get
        Set(ByVal value As Boolean)
            If value = True Then upperRowValue.SetValue(1) Else upperRowValue.SetValue(0)
        End Set
    End Property
    Public Property Capacity As Integer
        Get
            Return capacityValue.GetValue
        End Get
        Set(ByVal value As Integer)
            capacityValue.SetValue(value)
        End Set
    End Property
    Public Property PosX As Integer
        Get
            Return posXValue.GetValue
        End Get
        Set(ByVal value As Integer)
            posXValue.SetValue(value)
        End Set
    End Property
    Public Property PosY As Integer
        Get
            Return posYValue.GetValue
        End Get
        Set(ByVal value As Integer)
            posYValue.SetValue(value)
        End Set
    End Property
    Public Property ShopIndex As Integer
        Get
            Return shopIndexValue.GetValue
        End Get
        Set(ByVal value As Integer)
            shopIndexValue.SetValue(value)
        End Set
    End Property
    Public Property Quantity As Integer
        Get
            Return quantityValue.GetValue
        End Get
        Set(ByVal value As Integer)
            quantityValue.SetValue(value)
        End Set
    End Property
    Public Property ItemCode As Integer
        Get
            Return itemCodeValue.GetValue
        End Get
        Set(ByVal value As Integer)
            itemCodeValue.SetValue(value)
        End Set
    End Property
    Public Property GoodsId As Integer
        Get
            Return goodsIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            goodsIdValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Every counter must exist before any property is used. Otherwise GetValue or SetValue would
    ''' run on Nothing and throw NullReferenceException. All fourteen counters get the same key.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        idValue = New ProtectedLong(key, 0, "")
        slotNoValue = New ProtectedLong(key, 0, "")
        crewIdValue = New ProtectedLong(key, 0, "")
        sectionNoValue = New ProtectedLong(key, 0, "")
        kindValue = New ProtectedLong(key, 0, "")
        shipIdValue = New ProtectedLong(key, 0, "")
        upperRowValue = New ProtectedLong(key, 0, "")
        capacityValue = New ProtectedLong(key, 0, "")
        posXValue = New ProtectedLong(key, 0, "")
        posYValue = New ProtectedLong(key, 0, "")
        ' This is the only field that does not start at 0. A new slot starts at 100, so it reads
        ' as carrying nothing until ShopIndex is set.
        shopIndexValue = New ProtectedLong(key, 100, "")
        quantityValue = New ProtectedLong(key, 0, "")
        itemCodeValue = New ProtectedLong(key, 0, "")
        goodsIdValue = New ProtectedLong(key, 0, "")
    End Sub
    ''' <summary>
    ''' The key is only passed on to InitializeFields. The constructor sets no other state, so every
    ''' other property starts at 0.
    ''' </summary>
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
End Class
