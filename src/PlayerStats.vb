' Holds small groups of integer settings, each kept in a ProtectedLong counter and exposed as
' Integer or Boolean properties, and turns most groups into semicolon-separated text and back.
' Serialize joins the counters in a fixed slot order. The constructor that takes data splits on
' ';' and writes part k back into the counter that Serialize put at slot k, so the two must change
' together. Every constructor calls InitializeFields before anything else, because the counter
' fields start as Nothing and SetValue on them would throw NullReferenceException. Groups with an
' array keep their single counter in part 0 and the array items in the parts after it.
#Region "gui"

Partial Public Class PlayerStats
    ''' <summary>
    ''' These seven counters each back one property below and fill slots 0 to 6 of Serialize in
    ''' declaration order, from uiLeft at slot 0 to uiHeight at slot 6.
    ''' </summary>
    Dim uiLeft As ProtectedLong 'ui位置左
    Dim uiTop As ProtectedLong 'ui位置上
    Dim uiStyle As ProtectedLong 'uiスタイル(0以外は有効)
    Dim uiWidthS As ProtectedLong 'ui幅s
    Dim uiHeightS As ProtectedLong 'ui高さs
    Dim uiWidth As ProtectedLong 'ui幅
    Dim uiHeight As ProtectedLong 'ui高さ
    ''' <summary>
    ''' The getters convert through CInt, which throws OverflowException if the stored value does
    ''' not fit an Integer.
    ''' </summary>
    Public Property FirstStat As Integer
        Get
            Return CInt(uiLeft.GetValue())
        End Get
        Set(value As Integer)
            uiLeft.SetValue(value)
        End Set
    End Property
    Public Property SecondStat As Integer
        Get
            Return CInt(uiTop.GetValue())
        End Get
        Set(value As Integer)
            uiTop.SetValue(value)
        End Set
    End Property
    Public Property Flag As Boolean
        Get
            ' Only a stored 1 reads as True. A stored 2, for example from parsed text, reads as
            ' False.
            If uiStyle.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' The setter writes only 1 or 0, so a value set here comes back out of Serialize as
            ' "1" or "0".
            If value = True Then
                uiStyle.SetValue(1)
            Else
                uiStyle.SetValue(0)
            End If
        End Set
    End Property
    Public Property ThirdStat As Integer
        Get
            Return CInt(uiWidthS.GetValue())
        End Get
        Set(value As Integer)
            uiWidthS.SetValue(value)
        End Set
    End Property
    Public Property FourthStat As Integer
        Get
            Return CInt(uiHeightS.GetValue())
        End Get
        Set(value As Integer)
            uiHeightS.SetValue(value)
        End Set
    End Property
    Public Property FifthStat As Integer
        Get
            Return CInt(uiWidth.GetValue())
        End Get
        Set(value As Integer)
            uiWidth.SetValue(value)
        End Set
    End Property
    Public Property SixthStat As Integer
        Get
            Return CInt(uiHeight.GetValue())
        End Get
        Set(value As Integer)
            uiHeight.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Creates the counters and parses nothing, so the properties read whatever the fresh counters
    ''' hold.
    ''' </summary>
    Public Sub New(ByRef name As String)
        InitializeFields(name)
    End Sub
    Public Function Serialize() As String
        ' The upper bound is 6, so the array has seven slots, one per counter.
        Dim values(6) As String
        values(0) = CStr(uiLeft.GetValue())
        values(1) = CStr(uiTop.GetValue())
        values(2) = CStr(uiStyle.GetValue())
        values(3) = CStr(uiWidthS.GetValue())
        values(4) = CStr(uiHeightS.GetValue())
        values(5) = CStr(uiWidth.GetValue())
        values(6) = CStr(uiHeight.GetValue())
        ' With FirstStat=10, SecondStat=20, Flag=True and the rest at 0, and each counter
        ' returning what was set, the result is "10;20;1;0;0;0;0": seven parts and six separators.
        Dim result As String = Join(values, ";")
        Return result
    End Function
    Public Sub New(ByRef name As String, data As String)
        InitializeFields(name)
        ' Split always returns at least one part, so the first check always passes. An empty
        ' text yields one empty part, and CInt of an empty or non-numeric part throws
        ' InvalidCastException. Parts past the seventh are ignored, and fields with no part
        ' keep the value they had after InitializeFields(name).
        Dim parts() As String = data.Split(";"c)
        If UBound(parts) >= 0 Then : uiLeft.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : uiTop.SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : uiStyle.SetValue(CInt(parts(2))) : End If
        If UBound(parts) >= 3 Then : uiWidthS.SetValue(CInt(parts(3))) : End If
        If UBound(parts) >= 4 Then : uiHeightS.SetValue(CInt(parts(4))) : End If
        If UBound(parts) >= 5 Then : uiWidth.SetValue(CInt(parts(5))) : End If
        If UBound(parts) >= 6 Then : uiHeight.SetValue(CInt(parts(6))) : End If
    End Sub
    ''' <summary>
    ''' Every counter gets the same name and the same 0 and "" arguments. Calling this again
    ''' replaces the counter objects, and the values they held are lost.
    ''' </summary>
    Private Sub InitializeFields(ByRef name As String)
        uiLeft = New ProtectedLong(name, 0, "")
        uiTop = New ProtectedLong(name, 0, "")
        uiStyle = New ProtectedLong(name, 0, "")
        uiWidthS = New ProtectedLong(name, 0, "")
        uiHeightS = New ProtectedLong(name, 0, "")
        uiWidth = New ProtectedLong(name, 0, "")
        uiHeight = New ProtectedLong(name, 0, "")
    End Sub
End Class
''' <summary>
''' Same pattern as PlayerStats with five counters and no Boolean view. It also adds Increase and
''' Decrease, which both act on one counter.
''' </summary>
Public Class ResourceStats
    ''' <summary>
    ''' Serialize slot order is yesActionType, yesActionTarget, noActionType, noActionTarget,
    ''' followUpAction, which is slots 0 to 4.
    ''' </summary>
    Dim yesActionType As ProtectedLong 'はいのアクションタイプ(0ならquest-action)
    Dim yesActionTarget As ProtectedLong 'はいのアクション先番号
    Dim noActionType As ProtectedLong 'いいえのアクションタイプ(0ならquest-action)
    Dim noActionTarget As ProtectedLong 'いいえのアクション先番号
    Dim followUpAction As ProtectedLong '追い打ちで発生するアクション番号(0で使用せず)
    Public Property FirstCount As Integer
        Get
            Return CInt(yesActionType.GetValue())
        End Get
        Set(value As Integer)
            yesActionType.SetValue(value)
        End Set
    End Property
    Public Property SecondCount As Integer
        Get
            Return CInt(yesActionTarget.GetValue())
        End Get
        Set(value As Integer)
            yesActionTarget.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Adjusts the counter behind SecondCount through its own Increase, not by reading and writing
    ''' SecondCount. No other counter changes.
    ''' </summary>
    Public Sub Increase(amount As Integer)
        yesActionTarget.Increase(amount)
    End Sub
    ''' <summary>
    ''' The counterpart of Increase on the same counter. Any limit on how low it goes lies with
    ''' ProtectedLong.
    ''' </summary>
    Public Sub Decrease(amount As Integer)
        yesActionTarget.Decrease(amount)
    End Sub
    Public Property ThirdCount As Integer
        Get
            Return CInt(noActionType.GetValue())
        End Get
        Set(value As Integer)
            noActionType.SetValue(value)
        End Set
    End Property
    Public Property FourthCount As Integer
        Get
            Return CInt(noActionTarget.GetValue())
        End Get
        Set(value As Integer)
            noActionTarget.SetValue(value)
        End Set
    End Property
    Public Property FifthCount As Integer
        Get
            Return CInt(followUpAction.GetValue())
        End Get
        Set(value As Integer)
            followUpAction.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Creates all five counters. The data constructor depends on this running first.
    ''' </summary>
    Private Sub InitializeFields(ByRef name As String)
        yesActionType = New ProtectedLong(name, 0, "")
        yesActionTarget = New ProtectedLong(name, 0, "")
        noActionType = New ProtectedLong(name, 0, "")
        noActionTarget = New ProtectedLong(name, 0, "")
        followUpAction = New ProtectedLong(name, 0, "")
    End Sub
    Public Sub New(ByRef name As String)
        InitializeFields(name)
    End Sub
    Public Function Serialize() As String
        ' Five slots for five counters, so the text always has four separators.
        Dim values(4) As String
        values(0) = CStr(yesActionType.GetValue())
        values(1) = CStr(yesActionTarget.GetValue())
        values(2) = CStr(noActionType.GetValue())
        values(3) = CStr(noActionTarget.GetValue())
        values(4) = CStr(followUpAction.GetValue())
        ' For example, counters holding 1, 4, 0, 2, 0 give "1;4;0;2;0".
        Dim result As String = Join(values, ";")
        Return result
    End Function
    Public Sub New(ByRef name As String, data As String)
        InitializeFields(name)
        ' Feeding "1;4;0;2;0" back restores all five in the same order. A shorter text such as
        ' "1;4" sets only yesActionType and yesActionTarget. A non-numeric part makes CInt throw
        ' InvalidCastException before the later counters are set.
        Dim parts() As String = data.Split(";"c)
        If UBound(parts) >= 0 Then : yesActionType.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : yesActionTarget.SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : noActionType.SetValue(CInt(parts(2))) : End If
        If UBound(parts) >= 3 Then : noActionTarget.SetValue(CInt(parts(3))) : End If
        If UBound(parts) >= 4 Then : followUpAction.SetValue(CInt(parts(4))) : End If
    End Sub
End Class
Partial Public Class EquipmentStats
    Dim shownCharCount As ProtectedLong 'この選択肢が表示される場合に表示されるキャラの数
    ''' <summary>
    ''' The upper bound is 2, so there are three counters at indexes 0 to 2. The Position indexer
    ''' uses them.
    ''' </summary>
    Dim charPositions(2) As ProtectedLong '表示されるキャラの位置
    Public Property PrimaryValue As Integer
        Get
            Return CInt(shownCharCount.GetValue())
        End Get
        Set(value As Integer)
            shownCharCount.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' This is the default property, so obj(1) reads position 1. An index of 3 or more reads 0, and
    ''' a write to it is dropped without error.
    ''' </summary>
    Default Public Property Position(ByVal index As Integer) As Integer
        Get
            Dim result As Integer = 0
            If index < 3 Then
                result = CInt(charPositions(index).GetValue())
            End If
            Return result
        End Get
        Set(value As Integer)
            If index < 3 Then
                charPositions(index).SetValue(value)
            End If
        End Set
    End Property
    Public Sub New(ByRef name As String)
        InitializeFields(name)
    End Sub
    Public Function Serialize() As String
        ' Four slots: the count in slot 0, then positions 0 to 2 in slots 1 to 3.
        Dim values(3) As String
        values(0) = CStr(shownCharCount.GetValue())
        For i As Integer = 0 To 2
            values(i + 1) = CStr(charPositions(i).GetValue())
        Next
        ' For example, a count of 2 with positions 5, 7 and 0 gives "2;5;7;0".
        Dim result As String = Join(values, ";")
        Return result
    End Function
    Public Sub New(ByRef name As String, data As String)
        InitializeFields(name)
        ' Part 0 holds the count, so part i+1 restores position i. Missing trailing parts
        ' leave positions as they were after InitializeFields(name).
        Dim parts() As String = data.Split(";"c)
        If UBound(parts) >= 0 Then : shownCharCount.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : charPositions(0).SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : charPositions(1).SetValue(CInt(parts(2))) : End If
        If UBound(parts) >= 3 Then : charPositions(2).SetValue(CInt(parts(3))) : End If
    End Sub
    ''' <summary>
    ''' Dim charPositions(2) only reserves three Nothing slots. This loop fills them before the
    ''' indexer or Serialize can touch them.
    ''' </summary>
    Private Sub InitializeFields(ByRef name As String)
        shownCharCount = New ProtectedLong(name, 0, "")
        For i As Integer = 0 To 2
            charPositions(i) = New ProtectedLong(name, 0, "")
        Next
    End Sub
End Class
''' <summary>
''' Holds one integer mode and one 0/1 switch, serialized as two parts.
''' </summary>
Public Class StatusStats
    Dim idleChoiceMode As ProtectedLong '何もしない選択肢の使用決定変数
    Dim sortByFaction As ProtectedLong 'プレイヤーのキャラを陣営でソート
    Public Property FirstState As Integer
        Get
            Return CInt(idleChoiceMode.GetValue())
        End Get
        Set(value As Integer)
            idleChoiceMode.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Like Flag in PlayerStats, only a stored 1 reads as True, and the setter writes only 1 or 0.
    ''' </summary>
    Public Property SecondState As Boolean
        Get
            If sortByFaction.GetValue() = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                sortByFaction.SetValue(1)
            Else
                sortByFaction.SetValue(0)
            End If
        End Set
    End Property
    Private Sub InitializeFields(ByRef name As String)
        idleChoiceMode = New ProtectedLong(name, 0, "")
        sortByFaction = New ProtectedLong(name, 0, "")
    End Sub
    Public Sub New(ByRef name As String)
        InitializeFields(name)
    End Sub
    Public Function Serialize() As String
        ' Two slots, so the text looks like "3;1" for mode 3 with the switch on.
        Dim values(1) As String
        values(0) = CStr(idleChoiceMode.GetValue())
        values(1) = CStr(sortByFaction.GetValue())
        Dim result As String = Join(values, ";")
        Return result
    End Function
    Public Sub New(ByRef name As String, data As String)
        InitializeFields(name)
        ' Part 0 restores idleChoiceMode and part 1 restores sortByFaction. Parts after the second
        ' are ignored.
        Dim parts() As String = data.Split(";"c)
        If UBound(parts) >= 0 Then : idleChoiceMode.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : sortByFaction.SetValue(CInt(parts(1))) : End If
    End Sub
End Class
Partial Public Class AttributeStats
    ''' <summary>
    ''' Twelve counters behind Attribute01 to Attribute12, each property using the counter with the
    ''' same number, which fill Serialize slots 0 to 11 in order.
    ''' </summary>
    Dim contentType01 As ProtectedLong 'イベントコンテントタイプ_1(0で該当コンテントなし)
    Dim contentType02 As ProtectedLong 'イベントコンテントタイプ_2
    Dim contentType03 As ProtectedLong 'イベントコンテントタイプ_3
    Dim contentType04 As ProtectedLong 'イベントコンテントタイプ_4
    Dim contentType05 As ProtectedLong 'イベントコンテントタイプ_5
    Dim contentType06 As ProtectedLong 'イベントコンテントタイプ_6
    Dim contentType07 As ProtectedLong 'イベントコンテントタイプ_7
    Dim contentType08 As ProtectedLong 'イベントコンテントタイプ_8
    Dim contentType09 As ProtectedLong 'イベントコンテントタイプ_9
    Dim contentType10 As ProtectedLong 'イベントコンテントタイプ_10
    Dim contentType11 As ProtectedLong 'イベントコンテントタイプ_11
    Dim contentType12 As ProtectedLong 'イベントコンテントタイプ_12
    ''' <summary>
    ''' The getters and setters of the twelve properties follow one shape. Adding a counter means
    ''' adding a property, a Serialize slot, a parse line and an InitializeFields line together.
    ''' </summary>
    Public Property Attribute01 As Integer
        Get
            Return CInt(contentType01.GetValue())
        End Get
        Set(value As Integer)
            contentType01.SetValue(value)
        End Set
    End Property
    Public Property Attribute02 As Integer
        Get
            Return CInt(contentType02.GetValue())
        End Get
        Set(value As Integer)
            contentType02.SetValue(value)
        End Set
    End Property
    Public Property Attribute03 As Integer
        Get
            Return CInt(contentType03.GetValue())
        End Get
        Set(value As Integer)
            contentType03.SetValue(value)
        End Set
    End Property
    Public Property Attribute04 As Integer
        Get
            Return CInt(contentType04.GetValue())
        End Get
        Set(value As Integer)
            contentType04.SetValue(value)
        End Set
    End Property
    Public Property Attribute05 As Integer
        Get
            Return CInt(contentType05.GetValue())
        End Get
        Set(value As Integer)
            contentType05.SetValue(value)
        End Set
    End Property
    Public Property Attribute06 As Integer
        Get
            Return CInt(contentType06.GetValue())
        End Get
        Set(value As Integer)
            contentType06.SetValue(value)
        End Set
    End Property
    Public Property Attribute07 As Integer
        Get
            Return CInt(contentType07.GetValue())
        End Get
        Set(value As Integer)
            contentType07.SetValue(value)
        End Set
    End Property
    Public Property Attribute08 As Integer
        Get
            Return CInt(contentType08.GetValue())
        End Get
        Set(value As Integer)
            contentType08.SetValue(value)
        End Set
    End Property
    Public Property Attribute09 As Integer
        Get
            Return CInt(contentType09.GetValue())
        End Get
        Set(value As Integer)
            contentType09.SetValue(value)
        End Set
    End Property
    Public Property Attribute10 As Integer
        Get
            Return CInt(contentType10.GetValue())
        End Get
        Set(value As Integer)
            contentType10.SetValue(value)
        End Set
    End Property
    Public Property Attribute11 As Integer
        Get
            Return CInt(contentType11.GetValue())
        End Get
        Set(value As Integer)
            contentType11.SetValue(value)
        End Set
    End Property
    Public Property Attribute12 As Integer
        Get
            Return CInt(contentType12.GetValue())
        End Get
        Set(value As Integer)
            contentType12.SetValue(value)
        End Set
    End Property
    Public Sub New(ByRef name As String)
        InitializeFields(name)
    End Sub
    Public Function Serialize() As String
        ' The upper bound is 11, so twelve slots and eleven separators.
        Dim values(11) As String
        values(0) = CStr(contentType01.GetValue())
        values(1) = CStr(contentType02.GetValue())
        values(2) = CStr(contentType03.GetValue())
        values(3) = CStr(contentType04.GetValue())
        values(4) = CStr(contentType05.GetValue())
        values(5) = CStr(contentType06.GetValue())
        values(6) = CStr(contentType07.GetValue())
        values(7) = CStr(contentType08.GetValue())
        values(8) = CStr(contentType09.GetValue())
        values(9) = CStr(contentType10.GetValue())
        values(10) = CStr(contentType11.GetValue())
        values(11) = CStr(contentType12.GetValue())
        ' For example, Attribute04 = -1 with all others at 0 gives "0;0;0;-1;0;0;0;0;0;0;0;0".
        Dim result As String = Join(values, ";")
        Return result
    End Function
    Public Sub New(ByRef name As String, data As String)
        InitializeFields(name)
        ' Parts past the twelfth are ignored. Missing trailing parts leave their counters as
        ' they were after InitializeFields(name).
        Dim parts() As String = data.Split(";"c)
        If UBound(parts) >= 0 Then : contentType01.SetValue(CInt(parts(0))) : End If
        If UBound(parts) >= 1 Then : contentType02.SetValue(CInt(parts(1))) : End If
        If UBound(parts) >= 2 Then : contentType03.SetValue(CInt(parts(2))) : End If
        If UBound(parts) >= 3 Then : contentType04.SetValue(CInt(parts(3))) : End If
        If UBound(parts) >= 4 Then : contentType05.SetValue(CInt(parts(4))) : End If
        If UBound(parts) >= 5 Then : contentType06.SetValue(CInt(parts(5))) : End If
        If UBound(parts) >= 6 Then : contentType07.SetValue(CInt(parts(6))) : End If
        If UBound(parts) >= 7 Then : contentType08.SetValue(CInt(parts(7))) : End If
        If UBound(parts) >= 8 Then : contentType09.SetValue(CInt(parts(8))) : End If
        If UBound(parts) >= 9 Then : contentType10.SetValue(CInt(parts(9))) : End If
        If UBound(parts) >= 10 Then : contentType11.SetValue(CInt(parts(10))) : End If
        If UBound(parts) >= 11 Then : contentType12.SetValue(CInt(parts(11))) : End If
    End Sub
    ''' <summary>
    ''' Each counter is created fresh. Only contentType04 gets a Minimum, and it is set before the
    ''' data constructor writes parsed values into it.
    ''' </summary>
    Private Sub InitializeFields(ByRef name As String)
        contentType01 = New ProtectedLong(name, 0, "")
        contentType02 = New ProtectedLong(name, 0, "")
        contentType03 = New ProtectedLong(name, 0, "")
        contentType04 = New ProtectedLong(name, 0, "")
        ' 依頼の残りターンは -1 まで下がる(AdvanceTurn が 0 未満で破棄を判定する)
        contentType04.Minimum = -1
        contentType05 = New ProtectedLong(name, 0, "")
        contentType06 = New ProtectedLong(name, 0, "")
        contentType07 = New ProtectedLong(name, 0, "")
        contentType08 = New ProtectedLong(name, 0, "")
        contentType09 = New ProtectedLong(name, 0, "")
        contentType10 = New ProtectedLong(name, 0, "")
        contentType11 = New ProtectedLong(name, 0, "")
        contentType12 = New ProtectedLong(name, 0, "")
    End Sub
End Class
''' <summary>
''' Holds two positions with no Serialize and no data constructor, so its values are never turned
''' into text by the code here.
''' </summary>
Public Class PairStats
    'このデータが表示される場合に表示されるキャラの位置
    Dim firstPosition As ProtectedLong
    Dim secondPosition As ProtectedLong
    Public Property LeftValue As Integer
        Get
            Return CInt(firstPosition.GetValue())
        End Get
        Set(value As Integer)
            firstPosition.SetValue(value)
        End Set
    End Property
    Public Property RightValue As Integer
        Get
            Return CInt(secondPosition.GetValue())
        End Get
        Set(value As Integer)
            secondPosition.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Both counters get the same name and the same 0 and "" arguments.
    ''' </summary>
    Private Sub InitializeFields(ByRef name As String)
        firstPosition = New ProtectedLong(name, 0, "")
        secondPosition = New ProtectedLong(name, 0, "")
    End Sub
    Public Sub New(ByRef name As String)
        InitializeFields(name)
    End Sub
End Class
Partial Public Class InventoryStats
    Dim shownCount As ProtectedLong '表示されているキャラ数
    ''' <summary>
    ''' The upper bound is 25, so there are 26 counters at indexes 0 to 25 behind the CharacterValue
    ''' indexer.
    ''' </summary>
    Dim charValues(25) As ProtectedLong '各キャラ識別番号・行動力
    Public Property BaseStat As Integer
        Get
            Return CInt(shownCount.GetValue())
        End Get
        Set(value As Integer)
            shownCount.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' This is the default property. An index of 26 or more reads 0, and a write to it is ignored.
    ''' </summary>
    Default Public Property CharacterValue(ByVal index As Integer) As Integer
        Get
            Dim result As Integer = 0
            If index < 26 Then : result = CInt(charValues(index).GetValue()) : End If
            Return result
        End Get
        Set(value As Integer)
            If index < 26 Then : charValues(index).SetValue(value) : End If
        End Set
    End Property
    Public Sub New(ByRef name As String)
        InitializeFields(name)
    End Sub
    Public Function Serialize() As String
        ' Twenty-seven slots: shownCount in slot 0, then charValues(0) to charValues(25) in slots
        ' 1 to 26.
        Dim values(26) As String
        values(0) = CStr(shownCount.GetValue())
        ' Shifting by one keeps slot 0 for the count, so charValues(i) lands in slot i+1.
        For i As Integer = 0 To 25
            values(i + 1) = CStr(charValues(i).GetValue())
        Next

        Dim result As String = Join(values, ";")
        Return result
    End Function
    Public Sub New(ByRef name As String, data As String)
        InitializeFields(name)
        ' Part 0 restores shownCount. The loop below reads parts 1 to 26.
        Dim parts() As String = data.Split(";"c)
        If UBound(parts) >= 0 Then : shownCount.SetValue(CInt(parts(0))) : End If
        For i As Integer = 0 To 25
            ' Part i+1 feeds charValues(i). A text with fewer than 27 parts leaves the later
            ' values as they were after InitializeFields(name).
            If UBound(parts) >= (i + 1) Then : charValues(i).SetValue(CInt(parts(i + 1))) : End If
        Next
    End Sub
    Private Sub InitializeFields(ByRef name As String)
        shownCount = New ProtectedLong(name, 0, "")
        ' Fills all 26 array slots, which start as Nothing, before anything reads them.
        For i As Integer = 0 To 25
            charValues(i) = New ProtectedLong(name, 0, "")
        Next
    End Sub
End Class
''' <summary>
''' Holds one counter plus six indexed counters, serialized as seven parts in the same
''' count-then-array layout as InventoryStats.
''' </summary>
Public Class ZoneStats
    Dim factionFlag As ProtectedLong 'この用紙に陣営タイプがあるかどうか(0以外で該当使用)
    ''' <summary>
    ''' The upper bound is 5, so there are six counters at indexes 0 to 5, reached through
    ''' StanceValue.
    ''' </summary>
    Dim stanceValues(5) As ProtectedLong '0攻撃的 1守備的 2逃げの手 3丸投げ 4追い討ち 5下がる 
    Public Property BaseLevel As Integer
        Get
            Return CInt(factionFlag.GetValue())
        End Get
        Set(value As Integer)
            factionFlag.SetValue(value)
        End Set
    End Property
    ''' <summary>
    ''' This is the default property. An index of 6 or more reads 0, and a write to it is dropped.
    ''' </summary>
    Default Public Property StanceValue(ByVal index As Integer) As Integer
        Get
            Dim result As Integer = 0
            If index < 6 Then
                result = CInt(stanceValues(index).GetValue())
            End If
            Return result
        End Get
        Set(value As Integer)
            If index < 6 Then
                stanceValues(index).SetValue(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The six array slots are filled one by one here, not in a loop. Every slot must be filled
    ''' before StanceValue or Serialize runs.
    ''' </summary>
    Private Sub InitializeFields(ByRef name As String)
        factionFlag = New ProtectedLong(name, 0, "")
        stanceValues(0) = New ProtectedLong(name, 0, "")
        stanceValues(1) = New ProtectedLong(name, 0, "")
        stanceValues(2) = New ProtectedLong(name, 0, "")
        stanceValues(3) = New ProtectedLong(name, 0, "")
        stanceValues(4) = New ProtectedLong(name, 0, "")
        stanceValues(5) = New ProtectedLong(name, 0, "")
    End Sub
    Public Sub New(ByRef name As String)
        InitializeFields(name)
    End Sub
    Public Function Serialize() As String
        ' Seven slots: factionFlag first, then stance 0 to 5.
        Dim values(6) As String
        values(0) = CStr(factionFlag.GetValue())
        For i As Integer = 0 To 5
            values(i + 1) = CStr(stanceValues(i).GetValue())
        Next
        ' With BaseLevel=1, StanceValue(2)=5 and the other counters reading 0, the result is
        ' "1;0;0;5;0;0;0".
        Dim result As String = Join(values, ";")
        Return result
    End Function
    Public Sub New(ByRef name As String, data As String)
        InitializeFields(name)
        ' Part 0 restores factionFlag. The loop maps part i+1 to stanceValues(i).
        Dim parts() As String = data.Split(";"c)
        If UBound(parts) >= 0 Then : factionFlag.SetValue(CInt(parts(0))) : End If
        For i As Integer = 0 To 5
            ' With "1;0;0;5", stances 0 to 2 are set to 0, 0 and 5. Stances 3 to 5 keep what
            ' InitializeFields gave them.
            If UBound(parts) >= (i + 1) Then : stanceValues(i).SetValue(CInt(parts(i + 1))) : End If
        Next
    End Sub
End Class

#End Region
