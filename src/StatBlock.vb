''' <summary>
''' Holds nine integer values, each exposed as a property and stored in its own ProtectedLong,
''' through which every read and write goes. The constructor must run first: it builds every store
''' with the same key and a starting value of 0L, and until then the fields are Nothing. The
''' seventh, eighth and ninth values also get Add and Remove methods that call Increase and Decrease
''' on the store rather than going through the property.
''' </summary>
Public Class StatBlock

    Private heroIdValue As ProtectedLong '主人公ID
    Private countryValue As ProtectedLong '国
    Private lordIdValue As ProtectedLong '太守ID
    Private parentIdValue As ProtectedLong '親ID
    Private escapeTimeValue As ProtectedLong '脱出時間
    Private escapeCountryValue As ProtectedLong '脱出国
    Private storyFlagValue As ProtectedLong 'ストーリーフラグ
    Private abilityFlagValue As ProtectedLong 'アビリティフラグ
    Private miniMapValue As ProtectedLong 'ミニマップ情報

    ''' <summary>
    ''' Each of the nine properties reads and writes only its own store, so setting one never
    ''' changes another.
    ''' </summary>
    Public Property FirstStat As Integer
        Get
            Return heroIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            heroIdValue.SetValue(value)
        End Set
    End Property

    Public Property SecondStat As Integer
        Get
            Return countryValue.GetValue
        End Get
        Set(ByVal value As Integer)
            countryValue.SetValue(value)
        End Set
    End Property

    Public Property ThirdStat As Integer
        Get
            Return lordIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            lordIdValue.SetValue(value)
        End Set
    End Property

    Public Property FourthStat As Integer
        Get
            Return parentIdValue.GetValue
        End Get
        Set(ByVal value As Integer)
            parentIdValue.SetValue(value)
        End Set
    End Property

    Public Property FifthStat As Integer
        Get
            Return escapeTimeValue.GetValue
        End Get
        Set(ByVal value As Integer)
            escapeTimeValue.SetValue(value)
        End Set
    End Property

    Public Property SixthStat As Integer
        Get
            Return escapeCountryValue.GetValue
        End Get
        Set(ByVal value As Integer)
            escapeCountryValue.SetValue(value)
        End Set
    End Property

    Public Property SeventhStat As Integer
        Get
            Return storyFlagValue.GetValue
        End Get
        Set(ByVal value As Integer)
            storyFlagValue.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Changes the store through ProtectedLong itself instead of reading SeventhStat and setting it
    ''' again.
    ''' </summary>
    Public Sub AddSeventhStat(ByVal amount As Integer)
        storyFlagValue.Increase(amount)
    End Sub

    ''' <summary>
    ''' Mirror of AddSeventhStat, applying the change through Decrease on the same store.
    ''' </summary>
    Public Sub RemoveSeventhStat(ByVal amount As Integer)
        storyFlagValue.Decrease(amount)
    End Sub

    Public Property EighthStat As Integer
        Get
            Return abilityFlagValue.GetValue
        End Get
        Set(ByVal value As Integer)
            abilityFlagValue.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the seventh value: the change is applied by the ProtectedLong itself, not by
    ''' a get then set.
    ''' </summary>
    Public Sub AddEighthStat(ByVal amount As Integer)
        abilityFlagValue.Increase(amount)
    End Sub

    Public Sub RemoveEighthStat(ByVal amount As Integer)
        abilityFlagValue.Decrease(amount)
    End Sub

    Public Property NinthStat As Integer
        Get
            Return miniMapValue.GetValue
        End Get
        Set(ByVal value As Integer)
            miniMapValue.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Same Increase and Decrease pair for the ninth value's store.
    ''' </summary>
    Public Sub AddNinthStat(ByVal amount As Integer)
        miniMapValue.Increase(amount)
    End Sub

    Public Sub RemoveNinthStat(ByVal amount As Integer)
        miniMapValue.Decrease(amount)
    End Sub

    ''' <summary>
    ''' Every field gets its own ProtectedLong built from the same key, with 0L and an empty third
    ''' argument.
    ''' </summary>
    Private Sub Initialize(ByRef key As String)
        heroIdValue = New ProtectedLong(key, 0L, "")
        countryValue = New ProtectedLong(key, 0L, "")
        lordIdValue = New ProtectedLong(key, 0L, "")
        parentIdValue = New ProtectedLong(key, 0L, "")
        escapeTimeValue = New ProtectedLong(key, 0L, "")
        escapeCountryValue = New ProtectedLong(key, 0L, "")
        storyFlagValue = New ProtectedLong(key, 0L, "")
        abilityFlagValue = New ProtectedLong(key, 0L, "")
        miniMapValue = New ProtectedLong(key, 0L, "")
    End Sub

    ''' <summary>
    ''' key is ByRef here and in Initialize, but neither reassigns it, so the caller's string is
    ''' left as passed.
    ''' </summary>
    Public Sub New(ByRef key As String)
        Initialize(key)
    End Sub
End Class
