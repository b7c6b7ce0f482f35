''' <summary>
''' Holds several groups of integer counters and on/off flags, each kept in its own ProtectedLong
''' rather than a plain field, and exposes them as Int32 or Boolean properties. Each wrapper-backed
''' class builds all its wrappers in one private initializer, and each constructor here calls it
''' first, so the accessors never meet a field that is still Nothing. ProfileCounters,
''' ExtendedCounters and FlagCounters also round-trip through a semicolon-joined string. Serialize
''' writes fields in a fixed order and the two-argument constructor reads them back by position, so
''' both lists must always change together. Flags are stored as 1 or 0 and read as True only for
''' exactly 1, while LabelHolder and Tally are plain holders with no wrapping.
''' </summary>
Public Class ProfileCounters
    ''' <summary>
    ''' Nine counters, all created in NewProfileCounters; Serialize and the parsing constructor map
    ''' them to fields 0 to 8 in this declaration order.
    ''' </summary>
    Private i_Value1 As ProtectedLong
    Private i_Value2 As ProtectedLong
    Private i_Value3 As ProtectedLong
    Private i_Value4 As ProtectedLong
    Private i_Value5 As ProtectedLong
    Private i_Value6 As ProtectedLong
    Private i_Value7 As ProtectedLong
    Private i_Value8 As ProtectedLong
    Private i_Value9 As ProtectedLong
    'プロパティ---------------------------------
    Public Property Value1() As Int32
        Get
            ' CInt narrows the stored value to Int32 and throws OverflowException if it lies
            ' outside the Int32 range; the same holds for every getter below.
            Return CInt(i_Value1.GetValue())
        End Get
        Set(ByVal value As Int32)
            ' Value1 has no Add/Subtract helpers, so any adjustment goes through a read, change
            ' and write via this property.
            i_Value1.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Value2 is field 1 in the serialized string; its position there, not its name, ties it to
    ''' storage.
    ''' </summary>
    Public Property Value2() As Int32
        Get
            Return CInt(i_Value2.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value2.SetValue(value)
        End Set
    End Property
    Public Property Value3() As Int32
        Get
            Return CInt(i_Value3.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value3.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Passes the amount straight to the wrapper's Increase; a negative amount is forwarded
    ''' unchanged rather than rejected here.
    ''' </summary>
    Public Sub AddToValue3(ByVal amount As Int32)
        i_Value3.Increase(amount)
    End Sub
    ''' <summary>
    ''' Mirror of AddToValue3 through Decrease; the amount is again forwarded as is.
    ''' </summary>
    Public Sub SubtractFromValue3(ByVal amount As Int32)
        i_Value3.Decrease(amount)
    End Sub
    Public Property Value4() As Int32
        Get
            Return CInt(i_Value4.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value4.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Value4 and Value8 follow the same Increase/Decrease pattern as Value3.
    ''' </summary>
    Public Sub AddToValue4(ByVal amount As Int32)
        i_Value4.Increase(amount)
    End Sub
    Public Sub SubtractFromValue4(ByVal amount As Int32)
        i_Value4.Decrease(amount)
    End Sub
    Public Property Value5() As Int32
        Get
            Return CInt(i_Value5.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value5.SetValue(value)
        End Set
    End Property
    Public Property Value6() As Int32
        Get
            Return CInt(i_Value6.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value6.SetValue(value)
        End Set
    End Property
    Public Property Value7() As Int32
        Get
            Return CInt(i_Value7.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value7.SetValue(value)
        End Set
    End Property
    Public Property Value8() As Int32
        Get
            Return CInt(i_Value8.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value8.SetValue(value)
        End Set
    End Property
    Public Sub AddToValue8(ByVal amount As Int32)
        i_Value8.Increase(amount)
    End Sub
    Public Sub SubtractFromValue8(ByVal amount As Int32)
        i_Value8.Decrease(amount)
    End Sub
    ''' <summary>
    ''' Last counter, written as field 8 by Serialize.
    ''' </summary>
    Public Property Value9() As Int32
        Get
            Return CInt(i_Value9.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value9.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Creates every wrapper with the same dbcmd and the arguments 0 and ""; both constructors call
    ''' this before touching any field, because the accessors and Serialize dereference the fields
    ''' and would throw NullReferenceException on Nothing.
    ''' </summary>
    Private Sub NewProfileCounters(ByRef dbcmd As String)

        i_Value1 = New ProtectedLong(dbcmd, 0, "")
        i_Value2 = New ProtectedLong(dbcmd, 0, "")
        i_Value3 = New ProtectedLong(dbcmd, 0, "")
        i_Value4 = New ProtectedLong(dbcmd, 0, "")
        i_Value5 = New ProtectedLong(dbcmd, 0, "")
        i_Value6 = New ProtectedLong(dbcmd, 0, "")
        i_Value7 = New ProtectedLong(dbcmd, 0, "")
        i_Value8 = New ProtectedLong(dbcmd, 0, "")
        i_Value9 = New ProtectedLong(dbcmd, 0, "")

    End Sub
    ''' <summary>
    ''' A fresh instance keeps whatever initial state NewProfileCounters gives each counter.
    ''' </summary>
    Public Sub New(ByRef dbcmd As String)
        Call NewProfileCounters(dbcmd)
    End Sub

    'DB型作成
    Public Function Serialize() As String
        ' An upper bound of 8 gives nine slots, one per counter; the slot order is the storage
        ' format and must match the index checks in the parsing constructor.
        Dim l_aryValues(8) As String

        l_aryValues(0) = CStr(i_Value1.GetValue())
        l_aryValues(1) = CStr(i_Value2.GetValue())
        l_aryValues(2) = CStr(i_Value3.GetValue())
        l_aryValues(3) = CStr(i_Value4.GetValue())
        l_aryValues(4) = CStr(i_Value5.GetValue())
        l_aryValues(5) = CStr(i_Value6.GetValue())
        l_aryValues(6) = CStr(i_Value7.GetValue())
        l_aryValues(7) = CStr(i_Value8.GetValue())
        l_aryValues(8) = CStr(i_Value9.GetValue())

        ' Join places ";" only between slots, so nine counters give eight separators; for example
        ' Value1=12, Value3=7 and the others 0 give "12;0;7;0;0;0;0;0;0".
        Return Join(l_aryValues, ";")
    End Function
    'DB型から作成
    Public Sub New(ByRef dbcmd As String, ByVal values As String)

        ' The initializer runs first, so counters with no field in the string still hold their
        ' constructed state.
        Call NewProfileCounters(dbcmd)

        ' Split never returns an empty array: "" yields one empty field, which CInt below rejects
        ' with InvalidCastException, and a Nothing string throws NullReferenceException here.
        Dim l_sValues() As String = values.Split(";"c)

        ' Each field is read only if present. A shorter string such as "5;3" (UBound 1) sets
        ' Value1=5 and Value2=3 and leaves the other seven as initialized, and fields past index 8
        ' are ignored. CInt accepts any text Visual Basic can convert to Int32 and throws on
        ' anything else.
        If UBound(l_sValues) >= 0 Then _
            i_Value1.SetValue(CInt(l_sValues(0)))
        If UBound(l_sValues) >= 1 Then _
            i_Value2.SetValue(CInt(l_sValues(1)))
        If UBound(l_sValues) >= 2 Then _
            i_Value3.SetValue(CInt(l_sValues(2)))
        If UBound(l_sValues) >= 3 Then _
            i_Value4.SetValue(CInt(l_sValues(3)))
        If UBound(l_sValues) >= 4 Then _
            i_Value5.SetValue(CInt(l_sValues(4)))
        If UBound(l_sValues) >= 5 Then _
            i_Value6.SetValue(CInt(l_sValues(5)))
        If UBound(l_sValues) >= 6 Then _
            i_Value7.SetValue(CInt(l_sValues(6)))
        If UBound(l_sValues) >= 7 Then _
            i_Value8.SetValue(CInt(l_sValues(7)))
        If UBound(l_sValues) >= 8 Then _
            i_Value9.SetValue(CInt(l_sValues(8)))

    End Sub

End Class

''' <summary>
''' Thirty-three stored values: nineteen scalars (sixteen counters and three flags) plus fixed
''' arrays of 3 items, 8 extra values and 3 indexed flags. Serialize writes them as fields 0 to 32
''' in the field declaration order below.
''' </summary>
Public Class ExtendedCounters
    Private i_Value1 As ProtectedLong
    Private i_Value2 As ProtectedLong
    Private i_Value3 As ProtectedLong
    Private i_Value4 As ProtectedLong
    Private i_Value5 As ProtectedLong
    Private i_Value6 As ProtectedLong
    Private i_Value7 As ProtectedLong
    Private i_Value8 As ProtectedLong
    Private i_Value9 As ProtectedLong
    Private i_Value10 As ProtectedLong
    Private i_Value11 As ProtectedLong
    Private i_Value12 As ProtectedLong
    Private i_Value13 As ProtectedLong
    ''' <summary>
    ''' Flag kept as a number: the Flag1 property writes 1 or 0, but the parsing constructor stores
    ''' field 13 exactly as given.
    ''' </summary>
    Private i_Flag1 As ProtectedLong
    Private i_Value14 As ProtectedLong
    Private i_Flag2 As ProtectedLong
    Private i_Value15 As ProtectedLong
    ''' <summary>
    ''' Upper bound 2 gives three slots, matching the index &lt; 3 checks in Item.
    ''' </summary>
    Private i_Items(2) As ProtectedLong
    ''' <summary>
    ''' Upper bound 7 gives eight slots, matching index &lt; 8 in GetExtraValue and SetExtraValue.
    ''' </summary>
    Private i_ExtraValues(7) As ProtectedLong
    Private i_Value16 As ProtectedLong
    Private i_Flag3 As ProtectedLong
    ''' <summary>
    ''' Three slots, reached only through GetIndexedFlag and SetIndexedFlag.
    ''' </summary>
    Private i_IndexedFlags(2) As ProtectedLong
    'プロパティ----------------
    Public Property Value1() As Int32
        Get
            Return CInt(i_Value1.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value1.SetValue(value)
        End Set
    End Property
    Public Property Value2() As Int32
        Get
            Return CInt(i_Value2.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value2.SetValue(value)
        End Set
    End Property
    Public Property Value3() As Int32
        Get
            Return CInt(i_Value3.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value3.SetValue(value)
        End Set
    End Property
    Public Property Value4() As Int32
        Get
            Return CInt(i_Value4.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value4.SetValue(value)
        End Set
    End Property
    Public Property Value5() As Int32
        Get
            Return CInt(i_Value5.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value5.SetValue(value)
        End Set
    End Property
    Public Property Value6() As Int32
        Get
            Return CInt(i_Value6.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value6.SetValue(value)
        End Set
    End Property
    Public Property Value7() As Int32
        Get
            Return CInt(i_Value7.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value7.SetValue(value)
        End Set
    End Property
    Public Property Value8() As Int32
        Get
            Return CInt(i_Value8.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value8.SetValue(value)
        End Set
    End Property
    Public Property Value9() As Int32
        Get
            Return CInt(i_Value9.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value9.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Forwards to Increase on the Value9 wrapper; Value10 through Value14 follow the same pattern.
    ''' </summary>
    Public Sub AddToValue9(ByVal amount As Int32)
        i_Value9.Increase(amount)
    End Sub
    Public Sub SubtractFromValue9(ByVal amount As Int32)
        i_Value9.Decrease(amount)
    End Sub
    Public Property Value10() As Int32
        Get
            Return CInt(i_Value10.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value10.SetValue(value)
        End Set
    End Property
    Public Sub AddToValue10(ByVal amount As Int32)
        i_Value10.Increase(amount)
    End Sub
    Public Sub SubtractFromValue10(ByVal amount As Int32)
        i_Value10.Decrease(amount)
    End Sub
    Public Property Value11() As Int32
        Get
            Return CInt(i_Value11.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value11.SetValue(value)
        End Set
    End Property
    Public Sub AddToValue11(ByVal amount As Int32)
        i_Value11.Increase(amount)
    End Sub
    Public Sub SubtractFromValue11(ByVal amount As Int32)
        i_Value11.Decrease(amount)
    End Sub
    Public Property Value12() As Int32
        Get
            Return CInt(i_Value12.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value12.SetValue(value)
        End Set
    End Property
    Public Sub AddToValue12(ByVal amount As Int32)
        i_Value12.Increase(amount)
    End Sub
    Public Sub SubtractFromValue12(ByVal amount As Int32)
        i_Value12.Decrease(amount)
    End Sub
    Public Property Value13() As Int32
        Get
            Return CInt(i_Value13.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value13.SetValue(value)
        End Set
    End Property
    Public Sub AddToValue13(ByVal amount As Int32)
        i_Value13.Increase(amount)
    End Sub
    Public Sub SubtractFromValue13(ByVal amount As Int32)
        i_Value13.Decrease(amount)
    End Sub
    Public Property Flag1() As Boolean
        Get
            ' Only exactly 1 reads as True, so a 2 or -1 loaded from a stored string reads as
            ' False. Assigning to Flag1 sets the getter's return value, as Return would.
            If i_Flag1.GetValue() = 1 Then
                Flag1 = True
            Else
                Flag1 = False

            End If
        End Get
        Set(ByVal value As Boolean)
            ' Booleans are turned into 1 or 0, so a value written here always reads back as it was
            ' set.
            If value = True Then
                i_Flag1.SetValue(1)
            Else
                i_Flag1.SetValue(0)
            End If
        End Set
    End Property
    Public Property Value14() As Int32
        Get
            Return CInt(i_Value14.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value14.SetValue(value)
        End Set
    End Property
    Public Sub AddToValue14(ByVal amount As Int32)
        i_Value14.Increase(amount)
    End Sub
    Public Sub SubtractFromValue14(ByVal amount As Int32)
        i_Value14.Decrease(amount)
    End Sub
    Public Property Flag2() As Boolean
        Get
            ' Same exactly-1 rule as Flag1.
            If i_Flag2.GetValue() = 1 Then
                Flag2 = True
            Else
                Flag2 = False

            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                i_Flag2.SetValue(1)
            Else
                i_Flag2.SetValue(0)
            End If
        End Set
    End Property
    Public Property Value15() As Int32
        Get
            Return CInt(i_Value15.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value15.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Default property, so instance(i) reaches it without naming Item.
    ''' </summary>
    Default Public Property Item(ByVal index As Int32) As Int32
        Get
            Dim ret As Int32 = 0
            ' Only the upper bound is checked. An index of 3 or more returns 0 without touching
            ' the array, while a negative index reaches i_Items and raises
            ' IndexOutOfRangeException.
            If index < 3 Then
                ret = CInt(i_Items(index).GetValue())

            End If
            Return ret
        End Get
        Set(ByVal value As Int32)
            ' Writes at index 3 or more are dropped without error, and negative indexes throw as
            ' in the getter.
            If index < 3 Then
                i_Items(index).SetValue(value)
            End If
        End Set
    End Property
    Public Function GetExtraValue(ByVal index As Int32) As Int32
        Dim ret As Int32 = 0
        ' Same upper-bound-only guard as Item: index 8 or more yields 0, so GetExtraValue(8)
        ' returns 0 even though no slot 8 exists.
        If index < 8 Then
            ret = CInt(i_ExtraValues(index).GetValue())

        End If
        Return ret
    End Function
    Public Sub SetExtraValue(ByVal index As Int32, ByVal value As Int32)
        ' Writes to index 8 or more are ignored without error.
        If index < 8 Then
            i_ExtraValues(index).SetValue(value)
        End If
    End Sub
    Public Property Value16() As Int32
        Get
            Return CInt(i_Value16.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value16.SetValue(value)
        End Set
    End Property
    Public Property Flag3() As Boolean
        Get
            If i_Flag3.GetValue() = 1 Then
                Flag3 = True
            Else
                Flag3 = False

            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                i_Flag3.SetValue(1)
            Else
                i_Flag3.SetValue(0)
            End If
        End Set
    End Property
    Public Function GetIndexedFlag(ByVal index As Int32) As Boolean
        Dim ret As Boolean = False
        ' An index of 3 or more returns False; within range, only a stored 1 counts as True.
        If index < 3 Then
            If i_IndexedFlags(index).GetValue() = 1 Then
                ret = True
            Else
                ret = False

            End If

        End If
        Return ret
    End Function
    Public Sub SetIndexedFlag(ByVal index As Int32, ByVal value As Boolean)
        ' Stores 1 or 0 so GetIndexedFlag reads the value back unchanged; indexes of 3 or more are
        ' ignored.
        If index < 3 Then
            If value = True Then
                i_IndexedFlags(index).SetValue(1)
            Else
                i_IndexedFlags(index).SetValue(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds all 33 wrappers, including each array slot one by one, because the declared arrays
    ''' start out holding Nothing in every slot.
    ''' </summary>
    Private Sub NewExtendedCounters(ByRef dbcmd As String)

        i_Value1 = New ProtectedLong(dbcmd, 0, "")
        i_Value2 = New ProtectedLong(dbcmd, 0, "")
        i_Value3 = New ProtectedLong(dbcmd, 0, "")
        i_Value4 = New ProtectedLong(dbcmd, 0, "")
        i_Value5 = New ProtectedLong(dbcmd, 0, "")
        i_Value6 = New ProtectedLong(dbcmd, 0, "")
        i_Value7 = New ProtectedLong(dbcmd, 0, "")
        ' Maximum is set right after construction and before the parsing constructor calls
        ' SetValue, so the Maximum of 5 is already set when stored values are loaded.
        i_Value7.Maximum = 5
        i_Value8 = New ProtectedLong(dbcmd, 0, "")
        i_Value9 = New ProtectedLong(dbcmd, 0, "")
        i_Value10 = New ProtectedLong(dbcmd, 0, "")
        i_Value11 = New ProtectedLong(dbcmd, 0, "")
        i_Value12 = New ProtectedLong(dbcmd, 0, "")
        i_Value13 = New ProtectedLong(dbcmd, 0, "")
        ' Same ordering applies to the Maximum of 100 on Value13.
        i_Value13.Maximum = 100
        i_Flag1 = New ProtectedLong(dbcmd, 0, "")
        i_Value14 = New ProtectedLong(dbcmd, 0, "")
        i_Flag2 = New ProtectedLong(dbcmd, 0, "")
        i_Value15 = New ProtectedLong(dbcmd, 0, "")
        i_Items(0) = New ProtectedLong(dbcmd, 0, "")
        i_Items(1) = New ProtectedLong(dbcmd, 0, "")
        i_Items(2) = New ProtectedLong(dbcmd, 0, "")
        i_ExtraValues(0) = New ProtectedLong(dbcmd, 0, "")
        i_ExtraValues(1) = New ProtectedLong(dbcmd, 0, "")
        i_ExtraValues(2) = New ProtectedLong(dbcmd, 0, "")
        i_ExtraValues(3) = New ProtectedLong(dbcmd, 0, "")
        i_ExtraValues(4) = New ProtectedLong(dbcmd, 0, "")
        i_ExtraValues(5) = New ProtectedLong(dbcmd, 0, "")
        i_ExtraValues(6) = New ProtectedLong(dbcmd, 0, "")
        i_ExtraValues(7) = New ProtectedLong(dbcmd, 0, "")
        i_Value16 = New ProtectedLong(dbcmd, 0, "")
        i_Flag3 = New ProtectedLong(dbcmd, 0, "")
        i_IndexedFlags(0) = New ProtectedLong(dbcmd, 0, "")
        i_IndexedFlags(1) = New ProtectedLong(dbcmd, 0, "")
        i_IndexedFlags(2) = New ProtectedLong(dbcmd, 0, "")

    End Sub
    ''' <summary>
    ''' A new instance starts from the constructed state, with Value7 and Value13 already given
    ''' their Maximum.
    ''' </summary>
    Public Sub New(ByRef dbcmd As String)
        Call NewExtendedCounters(dbcmd)
    End Sub
    'DB型作成
    Public Function Serialize() As String

        ' Upper bound 32 gives 33 slots. Indexes 0–12 hold Value1–Value13, followed by Flag1,
        ' Value14, Flag2 and Value15; then the three items (17–19), the eight extra values
        ' (20–27), Value16, Flag3 and the indexed flags (30–32).
        Dim l_aryValues(32) As String

        l_aryValues(0) = CStr(i_Value1.GetValue())
        l_aryValues(1) = CStr(i_Value2.GetValue())
        l_aryValues(2) = CStr(i_Value3.GetValue())
        l_aryValues(3) = CStr(i_Value4.GetValue())
        l_aryValues(4) = CStr(i_Value5.GetValue())
        l_aryValues(5) = CStr(i_Value6.GetValue())
        l_aryValues(6) = CStr(i_Value7.GetValue())
        l_aryValues(7) = CStr(i_Value8.GetValue())
        l_aryValues(8) = CStr(i_Value9.GetValue())
        l_aryValues(9) = CStr(i_Value10.GetValue())
        l_aryValues(10) = CStr(i_Value11.GetValue())
        l_aryValues(11) = CStr(i_Value12.GetValue())
        l_aryValues(12) = CStr(i_Value13.GetValue())
        l_aryValues(13) = CStr(i_Flag1.GetValue())
        l_aryValues(14) = CStr(i_Value14.GetValue())
        l_aryValues(15) = CStr(i_Flag2.GetValue())
        l_aryValues(16) = CStr(i_Value15.GetValue())
        l_aryValues(17) = CStr(i_Items(0).GetValue())
        l_aryValues(18) = CStr(i_Items(1).GetValue())
        l_aryValues(19) = CStr(i_Items(2).GetValue())
        l_aryValues(20) = CStr(i_ExtraValues(0).GetValue())
        l_aryValues(21) = CStr(i_ExtraValues(1).GetValue())
        l_aryValues(22) = CStr(i_ExtraValues(2).GetValue())
        l_aryValues(23) = CStr(i_ExtraValues(3).GetValue())
        l_aryValues(24) = CStr(i_ExtraValues(4).GetValue())
        l_aryValues(25) = CStr(i_ExtraValues(5).GetValue())
        l_aryValues(26) = CStr(i_ExtraValues(6).GetValue())
        l_aryValues(27) = CStr(i_ExtraValues(7).GetValue())
        l_aryValues(28) = CStr(i_Value16.GetValue())
        l_aryValues(29) = CStr(i_Flag3.GetValue())
        l_aryValues(30) = CStr(i_IndexedFlags(0).GetValue())
        l_aryValues(31) = CStr(i_IndexedFlags(1).GetValue())
        l_aryValues(32) = CStr(i_IndexedFlags(2).GetValue())

        ' The result always has exactly 32 separators, and flags go out as their raw stored
        ' numbers.
        Return Join(l_aryValues, ";")
    End Function
    'DB型から作成
    Public Sub New(ByRef dbcmd As String, ByVal values As String)

        ' This runs before parsing, so slots beyond the end of a shorter string keep their
        ' constructed state and Value7 and Value13 already have their Maximum set.
        Call NewExtendedCounters(dbcmd)

        ' Same Split behaviour as in ProfileCounters: an empty string gives one empty field and
        ' CInt throws on it.
        Dim l_sValues() As String = values.Split(";"c)

        ' Strings with fewer fields leave later slots untouched. For example, a 17-field string
        ' (UBound 16) fills everything up to Value15, including Flag1 and Flag2, but leaves the
        ' items, extra values, Value16, Flag3 and indexed flags as constructed.
        If UBound(l_sValues) >= 0 Then _
            i_Value1.SetValue(CInt(l_sValues(0)))
        If UBound(l_sValues) >= 1 Then _
            i_Value2.SetValue(CInt(l_sValues(1)))
        If UBound(l_sValues) >= 2 Then _
            i_Value3.SetValue(CInt(l_sValues(2)))
        If UBound(l_sValues) >= 3 Then _
            i_Value4.SetValue(CInt(l_sValues(3)))
        If UBound(l_sValues) >= 4 Then _
            i_Value5.SetValue(CInt(l_sValues(4)))
        If UBound(l_sValues) >= 5 Then _
            i_Value6.SetValue(CInt(l_sValues(5)))
        If UBound(l_sValues) >= 6 Then _
            i_Value7.SetValue(CInt(l_sValues(6)))
        If UBound(l_sValues) >= 7 Then _
            i_Value8.SetValue(CInt(l_sValues(7)))
        If UBound(l_sValues) >= 8 Then _
            i_Value9.SetValue(CInt(l_sValues(8)))
        If UBound(l_sValues) >= 9 Then _
            i_Value10.SetValue(CInt(l_sValues(9)))
        If UBound(l_sValues) >= 10 Then _
            i_Value11.SetValue(CInt(l_sValues(10)))
        If UBound(l_sValues) >= 11 Then _
            i_Value12.SetValue(CInt(l_sValues(11)))
        If UBound(l_sValues) >= 12 Then _
            i_Value13.SetValue(CInt(l_sValues(12)))
        ' Flags take the raw number, not a normalised 1 or 0, so a stored 2 is kept and later
        ' reads as False through Flag1.
        If UBound(l_sValues) >= 13 Then _
            i_Flag1.SetValue(CInt(l_sValues(13)))
        If UBound(l_sValues) >= 14 Then _
            i_Value14.SetValue(CInt(l_sValues(14)))
        If UBound(l_sValues) >= 15 Then _
            i_Flag2.SetValue(CInt(l_sValues(15)))
        If UBound(l_sValues) >= 16 Then _
            i_Value15.SetValue(CInt(l_sValues(16)))
        ' From field 17 onward the arrays are filled slot by slot, in the same order Serialize
        ' wrote them.
        If UBound(l_sValues) >= 17 Then _
            i_Items(0).SetValue(CInt(l_sValues(17)))
        If UBound(l_sValues) >= 18 Then _
            i_Items(1).SetValue(CInt(l_sValues(18)))
        If UBound(l_sValues) >= 19 Then _
            i_Items(2).SetValue(CInt(l_sValues(19)))
        If UBound(l_sValues) >= 20 Then _
            i_ExtraValues(0).SetValue(CInt(l_sValues(20)))
        If UBound(l_sValues) >= 21 Then _
            i_ExtraValues(1).SetValue(CInt(l_sValues(21)))
        If UBound(l_sValues) >= 22 Then _
            i_ExtraValues(2).SetValue(CInt(l_sValues(22)))
        If UBound(l_sValues) >= 23 Then _
            i_ExtraValues(3).SetValue(CInt(l_sValues(23)))
        If UBound(l_sValues) >= 24 Then _
            i_ExtraValues(4).SetValue(CInt(l_sValues(24)))
        If UBound(l_sValues) >= 25 Then _
            i_ExtraValues(5).SetValue(CInt(l_sValues(25)))
        If UBound(l_sValues) >= 26 Then _
            i_ExtraValues(6).SetValue(CInt(l_sValues(26)))
        If UBound(l_sValues) >= 27 Then _
            i_ExtraValues(7).SetValue(CInt(l_sValues(27)))
        If UBound(l_sValues) >= 28 Then _
            i_Value16.SetValue(CInt(l_sValues(28)))
        If UBound(l_sValues) >= 29 Then _
            i_Flag3.SetValue(CInt(l_sValues(29)))
        If UBound(l_sValues) >= 30 Then _
            i_IndexedFlags(0).SetValue(CInt(l_sValues(30)))
        If UBound(l_sValues) >= 31 Then _
            i_IndexedFlags(1).SetValue(CInt(l_sValues(31)))
        If UBound(l_sValues) >= 32 Then _
            i_IndexedFlags(2).SetValue(CInt(l_sValues(32)))
    End Sub


End Class

''' <summary>
''' Two plain string properties with no wrapping; both hold Nothing until set, and the class has no
''' Serialize of its own.
''' </summary>
Public Class LabelHolder
    Private i_Label As String
    Public Property Label() As String
        Get
            Return i_Label
        End Get
        Set(ByVal value As String)
            i_Label = value
        End Set
    End Property
    Private i_Detail As String
    Public Property Detail() As String
        Get
            Return i_Detail
        End Get
        Set(ByVal value As String)
            i_Detail = value
        End Set
    End Property
End Class

''' <summary>
''' Two counters, three indexed flags and one named flag, serialized as six fields in that order.
''' </summary>
Public Class FlagCounters
    Private i_Value1 As ProtectedLong
    Private i_Value2 As ProtectedLong
    ''' <summary>
    ''' Three slots, guarded by index &lt; 3 in Item.
    ''' </summary>
    Private i_Flags(2) As ProtectedLong
    Private i_Flag1 As ProtectedLong
    '--------------------------
    Public Property Value1() As Int32
        Get
            Return CInt(i_Value1.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value1.SetValue(value)
        End Set
    End Property
    Public Property Value2() As Int32
        Get
            Return CInt(i_Value2.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value2.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Only Value2 gets Increase/Decrease helpers, and both pass the amount straight through.
    ''' </summary>
    Public Sub AddToValue2(ByVal amount As Int32)
        i_Value2.Increase(amount)
    End Sub
    Public Sub SubtractFromValue2(ByVal amount As Int32)
        i_Value2.Decrease(amount)
    End Sub
    ''' <summary>
    ''' Default Boolean indexer: a slot reads as True only when it holds exactly 1, and writes store
    ''' 1 or 0.
    ''' </summary>
    Default Public Property Item(ByVal index As Int32) As Boolean
        Get
            Dim ret As Boolean = False
            ' An index of 3 or more gives False, while a negative index reaches the array and
            ' throws IndexOutOfRangeException.
            If index < 3 Then
                If i_Flags(index).GetValue() = 1 Then
                    ret = True
                Else
                    ret = False

                End If

            End If
            Return ret
        End Get
        Set(ByVal value As Boolean)
            ' Writes with an index of 3 or more are dropped.
            If index < 3 Then
                If value = True Then
                    i_Flags(index).SetValue(1)
                Else
                    i_Flags(index).SetValue(0)
                End If
            End If
        End Set
    End Property
    Public Property Flag1() As Boolean
        Get
            ' Only a stored 1 reads as True.
            If i_Flag1.GetValue() = 1 Then
                Flag1 = True
            Else
                Flag1 = False

            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                i_Flag1.SetValue(1)
            Else
                i_Flag1.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates all six wrappers, including each flag slot, so Serialize and the accessors find no
    ''' Nothing.
    ''' </summary>
    Private Sub NewFlagCounters(ByRef dbcmd As String)

        i_Value1 = New ProtectedLong(dbcmd, 0, "")
        i_Value2 = New ProtectedLong(dbcmd, 0, "")
        i_Flags(0) = New ProtectedLong(dbcmd, 0, "")
        i_Flags(1) = New ProtectedLong(dbcmd, 0, "")
        i_Flags(2) = New ProtectedLong(dbcmd, 0, "")
        i_Flag1 = New ProtectedLong(dbcmd, 0, "")

    End Sub
    Public Sub New(ByRef dbcmd As String)
        Call NewFlagCounters(dbcmd)
    End Sub
    'DB型作成
    Public Function Serialize() As String

        ' Six slots: Value1, Value2, Flags 0–2, then Flag1. For example, Value1=4 with only
        ' Flags(1) set and the rest 0 gives "4;0;0;1;0;0".
        Dim l_aryValues(5) As String

        l_aryValues(0) = CStr(i_Value1.GetValue())
        l_aryValues(1) = CStr(i_Value2.GetValue())
        l_aryValues(2) = CStr(i_Flags(0).GetValue())
        l_aryValues(3) = CStr(i_Flags(1).GetValue())
        l_aryValues(4) = CStr(i_Flags(2).GetValue())
        l_aryValues(5) = CStr(i_Flag1.GetValue())
        Return Join(l_aryValues, ";")
    End Function
    'DB型から作成
    Public Sub New(ByRef dbcmd As String, ByVal values As String)

        ' Initialize first, then overwrite only the fields present in the string.
        Call NewFlagCounters(dbcmd)

        Dim l_sValues() As String = values.Split(";"c)

        ' For example, "4;0;0;1" (UBound 3) sets both counters, Flags(0) and Flags(1), leaving
        ' Flags(2) and Flag1 as constructed; a field like "abc" makes CInt throw
        ' InvalidCastException.
        If UBound(l_sValues) >= 0 Then _
            i_Value1.SetValue(CInt(l_sValues(0)))
        If UBound(l_sValues) >= 1 Then _
            i_Value2.SetValue(CInt(l_sValues(1)))
        If UBound(l_sValues) >= 2 Then _
            i_Flags(0).SetValue(CInt(l_sValues(2)))
        If UBound(l_sValues) >= 3 Then _
            i_Flags(1).SetValue(CInt(l_sValues(3)))
        If UBound(l_sValues) >= 4 Then _
            i_Flags(2).SetValue(CInt(l_sValues(4)))
        If UBound(l_sValues) >= 5 Then _
            i_Flag1.SetValue(CInt(l_sValues(5)))
    End Sub

End Class

Partial Public Class CounterGroup
    ''' <summary>
    ''' Seven counters wrapped like the others; Partial lets further declarations of CounterGroup
    ''' add members to this class.
    ''' </summary>
    Private i_Value1 As ProtectedLong
    Private i_Value2 As ProtectedLong
    Private i_Value3 As ProtectedLong
    Private i_Value4 As ProtectedLong
    Private i_Value5 As ProtectedLong
    Private i_Value6 As ProtectedLong
    Private i_Value7 As ProtectedLong
    '-----------------------------------
    Public Property Value1() As Int32
        Get
            Return CInt(i_Value1.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value1.SetValue(value)
        End Set
    End Property
    Public Property Value2() As Int32
        Get
            Return CInt(i_Value2.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value2.SetValue(value)
        End Set
    End Property
    Public Property Value3() As Int32
        Get
            Return CInt(i_Value3.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value3.SetValue(value)
        End Set
    End Property
    Public Property Value4() As Int32
        Get
            Return CInt(i_Value4.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value4.SetValue(value)
        End Set
    End Property
    Public Property Value5() As Int32
        Get
            Return CInt(i_Value5.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value5.SetValue(value)
        End Set
    End Property
    Public Property Value6() As Int32
        Get
            Return CInt(i_Value6.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value6.SetValue(value)
        End Set
    End Property
    Public Property Value7() As Int32
        Get
            Return CInt(i_Value7.GetValue())
        End Get
        Set(ByVal value As Int32)
            i_Value7.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' The fields are only usable after NewCounterGroup runs, since every accessor above
    ''' dereferences them.
    ''' </summary>
    Public Sub New(ByRef dbcmd As String)
        Call NewCounterGroup(dbcmd)
    End Sub
    ''' <summary>
    ''' Each counter gets the same dbcmd, 0 and "" arguments as in the other classes, and no Maximum
    ''' is set on any of them.
    ''' </summary>
    Private Sub NewCounterGroup(ByRef dbcmd As String)
        i_Value1 = New ProtectedLong(dbcmd, 0, "")
        i_Value2 = New ProtectedLong(dbcmd, 0, "")
        i_Value3 = New ProtectedLong(dbcmd, 0, "")
        i_Value4 = New ProtectedLong(dbcmd, 0, "")
        i_Value5 = New ProtectedLong(dbcmd, 0, "")
        i_Value6 = New ProtectedLong(dbcmd, 0, "")
        i_Value7 = New ProtectedLong(dbcmd, 0, "")
    End Sub
End Class

''' <summary>
''' Two totals kept as plain Int32 fields rather than ProtectedLong, so reads and writes go straight
''' to the fields with no wrapper involved; both start at 0.
''' </summary>
Public Class Tally
    Private i_FirstTotal As Int32
    Private i_SecondTotal As Int32
    Public Property FirstTotal() As Int32
        Get
            Return i_FirstTotal
        End Get
        Set(ByVal value As Int32)
            i_FirstTotal = value
        End Set
    End Property
    Public Property SecondTotal() As Int32
        Get
            Return i_SecondTotal
        End Get
        Set(ByVal value As Int32)
            i_SecondTotal = value
        End Set
    End Property
    ''' <summary>
    ''' Adds directly to the field; for example, SecondTotal 10 becomes 15 after
    ''' AddToSecondTotal(5), and a negative amount lowers it instead.
    ''' </summary>
    Public Sub AddToSecondTotal(ByVal amount As Int32)
        i_SecondTotal = i_SecondTotal + amount
    End Sub
    ''' <summary>
    ''' Subtracts directly; continuing the example, SubtractFromSecondTotal(3) turns 15 into 12.
    ''' </summary>
    Public Sub SubtractFromSecondTotal(ByVal amount As Int32)
        i_SecondTotal = i_SecondTotal - amount
    End Sub
End Class
