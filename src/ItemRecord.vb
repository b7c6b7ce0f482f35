' Holds one item row read from a comma-separated line. LoadRecord first rebuilds each
' ProtectedLong through InitializeFields, then splits the text. It keeps column 1 as Name and
' stores columns 0 and 2 to 20 in ProtectedLong fields. Most columns come back as Integer through
' the Value properties. Columns 3 and 20 are exposed as Booleans that are True only for a stored
' 1.
Partial Public Class ItemRecord
    ''' <summary>
    ''' Holds column 0. There is no _value1 because column 1 is the text kept in _name.
    ''' </summary>
    Private _value0 As ProtectedLong
    ''' <summary>
    ''' InitializeFields never resets this field. A load that fails before column 1 is assigned
    ''' leaves the previous name in place.
    ''' </summary>
    Private _name As String
    Private _value2 As ProtectedLong
    ''' <summary>
    ''' Holds column 3 as a number and is read back only through IsEnabled3. CInt accepts any
    ''' integer here, not just 0 or 1.
    ''' </summary>
    Private _isEnabled3 As ProtectedLong
    Private _value4 As ProtectedLong
    Private _value5 As ProtectedLong
    Private _value6 As ProtectedLong
    Private _value7 As ProtectedLong
    Private _value8 As ProtectedLong
    Private _value9 As ProtectedLong
    Private _value10 As ProtectedLong
    Private _value11 As ProtectedLong
    Private _value12 As ProtectedLong
    Private _value13 As ProtectedLong
    Private _value14 As ProtectedLong
    Private _value15 As ProtectedLong
    Private _value16 As ProtectedLong
    Private _value17 As ProtectedLong
    Private _value18 As ProtectedLong
    Private _value19 As ProtectedLong
    ''' <summary>
    ''' Holds column 20, the last column parsed. It is surfaced only as the Boolean IsActive20.
    ''' </summary>
    Private _isActive20 As ProtectedLong

    ''' <summary>
    ''' Leaves the ProtectedLong fields unassigned until LoadRecord calls InitializeFields.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Needs at least 21 columns (indices 0 to 20). A shorter line raises IndexOutOfRangeException,
    ''' and extra columns are ignored. An empty or non-numeric numeric column makes CInt raise
    ''' InvalidCastException. Columns before the failure keep their new values, and later ones keep
    ''' the instances InitializeFields just built. Decimal text is rounded half to even, so "4.5" is
    ''' stored as 4.
    ''' </summary>
    Public Sub LoadRecord(ByVal e As String)
        Dim ss() As String
        ' Rebuilding first stops a partially applied earlier load from leaking stale numbers into
        ' this record.
        InitializeFields("王国見聞録Ⅲ")
        ' A comma inside the name would shift every later column. For example, the flag text would
        ' then land in _value2 instead of _isEnabled3.
        ss = e.Split(","c)
        _value0.SetValue(CInt(ss(0)))
        _name = ss(1)
        _value2.SetValue(CInt(ss(2)))
        ' A column holding "2" is stored as 2 and later reads as False, because only an exact 1
        ' counts as enabled.
        _isEnabled3.SetValue(CInt(ss(3)))
        _value4.SetValue(CInt(ss(4)))
        _value5.SetValue(CInt(ss(5)))
        _value6.SetValue(CInt(ss(6)))
        _value7.SetValue(CInt(ss(7)))
        _value8.SetValue(CInt(ss(8)))
        _value9.SetValue(CInt(ss(9)))
        _value10.SetValue(CInt(ss(10)))
        _value11.SetValue(CInt(ss(11)))
        _value12.SetValue(CInt(ss(12)))
        _value13.SetValue(CInt(ss(13)))
        _value14.SetValue(CInt(ss(14)))
        _value15.SetValue(CInt(ss(15)))
        _value16.SetValue(CInt(ss(16)))
        _value17.SetValue(CInt(ss(17)))
        _value18.SetValue(CInt(ss(18)))
        _value19.SetValue(CInt(ss(19)))
        _isActive20.SetValue(CInt(ss(20)))
    End Sub

    ''' <summary>
    ''' Each Value getter narrows GetValue's result with CInt. That throws OverflowException if the
    ''' held value falls outside the Integer range.
    ''' </summary>
    Public ReadOnly Property Value0() As Integer
        Get
            Return CInt(_value0.GetValue())
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property Value2() As Integer
        Get
            Return CInt(_value2.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Compares the raw value with 1L. A stored 1 gives True, while 0, 2 or -1 all give False.
    ''' </summary>
    Public ReadOnly Property IsEnabled3() As Boolean
        Get
            If _isEnabled3.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property Value4() As Integer
        Get
            Return CInt(_value4.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value5() As Integer
        Get
            Return CInt(_value5.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value6() As Integer
        Get
            Return CInt(_value6.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value7() As Integer
        Get
            Return CInt(_value7.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value8() As Integer
        Get
            Return CInt(_value8.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value9() As Integer
        Get
            Return CInt(_value9.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value10() As Integer
        Get
            Return CInt(_value10.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value11() As Integer
        Get
            Return CInt(_value11.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value12() As Integer
        Get
            Return CInt(_value12.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value13() As Integer
        Get
            Return CInt(_value13.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value14() As Integer
        Get
            Return CInt(_value14.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value15() As Integer
        Get
            Return CInt(_value15.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value16() As Integer
        Get
            Return CInt(_value16.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value17() As Integer
        Get
            Return CInt(_value17.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value18() As Integer
        Get
            Return CInt(_value18.GetValue())
        End Get
    End Property
    Public ReadOnly Property Value19() As Integer
        Get
            Return CInt(_value19.GetValue())
        End Get
    End Property
    ''' <summary>
    ''' Uses the same exact-1 test as IsEnabled3. A column of "1" yields True and any other integer
    ''' yields False.
    ''' </summary>
    Public ReadOnly Property IsActive20() As Boolean
        Get
            If _isActive20.GetValue() = 1L Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Creates a new ProtectedLong for each of the 20 numeric fields and leaves _name alone. The
    ''' Integer literal 0 widens to Long, giving the same starting value as the 0L used for
    ''' character records.
    ''' </summary>
    Private Sub InitializeFields(ByRef value As String)
        _value0 = New ProtectedLong(value, 0, "")
        _value2 = New ProtectedLong(value, 0, "")
        _isEnabled3 = New ProtectedLong(value, 0, "")
        _value4 = New ProtectedLong(value, 0, "")
        _value5 = New ProtectedLong(value, 0, "")
        _value6 = New ProtectedLong(value, 0, "")
        _value7 = New ProtectedLong(value, 0, "")
        _value8 = New ProtectedLong(value, 0, "")
        _value9 = New ProtectedLong(value, 0, "")
        _value10 = New ProtectedLong(value, 0, "")
        _value11 = New ProtectedLong(value, 0, "")
        _value12 = New ProtectedLong(value, 0, "")
        _value13 = New ProtectedLong(value, 0, "")
        _value14 = New ProtectedLong(value, 0, "")
        _value15 = New ProtectedLong(value, 0, "")
        _value16 = New ProtectedLong(value, 0, "")
        _value17 = New ProtectedLong(value, 0, "")
        _value18 = New ProtectedLong(value, 0, "")
        _value19 = New ProtectedLong(value, 0, "")
        _isActive20 = New ProtectedLong(value, 0, "")
    End Sub
End Class
