''' <summary>
''' 船に積んでいて売却・破棄できる交易品1件(GetSellableStock が作る)。キーは "ID" & Index。
''' </summary>
Public Class StockEntry
    ''' <summary>
    ''' Each property converts between Integer and its ProtectedLong on get and set, so callers
    ''' never touch these fields directly.
    ''' </summary>
    Private indexValue As ProtectedLong
    Private shipIdValue As ProtectedLong
    Private slotNoValue As ProtectedLong
    Private itemCodeValue As ProtectedLong
    Private heldCountValue As ProtectedLong
    Private sellCountValue As ProtectedLong
    Private sellPriceValue As ProtectedLong
    Private lifeValue As ProtectedLong
    Public Property Index As Integer
        Get
            Return indexValue.GetValue
        End Get
        Set(ByVal value As Integer)
            indexValue.SetValue(value)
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
    Public Property SlotNo As Integer
        Get
            Return slotNoValue.GetValue
        End Get
        Set(ByVal value As Integer)
            slotNoValue.SetValue(value)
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
    Public Property HeldCount As Integer
        Get
            Return heldCountValue.GetValue
        End Get
        Set(ByVal value As Integer)
            heldCountValue.SetValue(value)
        End Set
    End Property
    Public Property SellCount As Integer
        Get
            Return sellCountValue.GetValue
        End Get
        Set(ByVal value As Integer)
            sellCountValue.SetValue(value)
        End Set
    End Property
    Public Property SellPrice As Integer
        Get
            Return sellPriceValue.GetValue
        End Get
        Set(ByVal value As Integer)
            sellPriceValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Life is the only field that gets a Minimum in InitializeFields, where it is set to -1, so it
    ''' is the one value here meant to go below 0.
    ''' </summary>
    Public Property Life As Integer
        Get
            Return lifeValue.GetValue
        End Get
        Set(ByVal value As Integer)
            lifeValue.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Every setter depends on these objects existing, so this must run before any property is
    ''' used; the constructor calls it first. All eight fields start at 0 and are built from the
    ''' same key.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        indexValue = New ProtectedLong(key, 0, "")
        shipIdValue = New ProtectedLong(key, 0, "")
        slotNoValue = New ProtectedLong(key, 0, "")
        itemCodeValue = New ProtectedLong(key, 0, "")
        heldCountValue = New ProtectedLong(key, 0, "")
        sellCountValue = New ProtectedLong(key, 0, "")
        sellPriceValue = New ProtectedLong(key, 0, "")
        lifeValue = New ProtectedLong(key, 0, "")
        ' Crew.Durability の -1(期限切れ)もそのまま写す
        lifeValue.Minimum = -1
    End Sub
    ''' <summary>
    ''' The key only goes to the ProtectedLong fields. Index still starts at 0, so the caller must
    ''' set it even when the key already contains the same number.
    ''' </summary>
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
End Class
