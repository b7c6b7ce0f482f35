''' <summary>
''' 代行屋への採取依頼1件。依頼元ID、採取する品物ID、必要ターン数、経過ターン数を保護値で持つ。
''' 保存形式は memberid;productid;turnsneeded;progress で、読込用コンストラクタも同じ並びで読む。
''' </summary>
Public Class ProxyTask
    Private memberIdValue As ProtectedLong
    Private productIdValue As ProtectedLong
    Private turnsNeededValue As ProtectedLong
    Private progressValue As ProtectedLong

    ''' <summary>依頼元ID（キー）</summary>
    Public Property MemberId() As Integer
        Get
            Return CInt(Me.memberIdValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.memberIdValue.SetValue(value)
        End Set
    End Property

    ''' <summary>採取する品物ID</summary>
    Public Property ProductId() As Integer
        Get
            Return CInt(Me.productIdValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.productIdValue.SetValue(value)
        End Set
    End Property

    ''' <summary>完了までに必要なターン数</summary>
    Public Property TurnsNeeded() As Integer
        Get
            Return CInt(Me.turnsNeededValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.turnsNeededValue.SetValue(value)
        End Set
    End Property

    ''' <summary>経過ターン数</summary>
    Public Property Progress() As Integer
        Get
            Return CInt(Me.progressValue.GetValue())
        End Get
        Set(ByVal value As Integer)
            Call Me.progressValue.SetValue(value)
        End Set
    End Property
    Public Sub AddProgress(ByVal val As Integer)
        ' Nothing here compares Progress with TurnsNeeded, so progress can go past the needed
        ' turns.
        Call Me.progressValue.Increase(val)
    End Sub

    ''' <summary>
    ''' Both constructors call this first, so all four fields exist and start at 0 with the same key
    ''' before any property or AddProgress uses them.
    ''' </summary>
    Private Sub init_setinstance(ByRef buffer As String)
        Me.memberIdValue = New ProtectedLong(buffer, 0, "")
        Me.productIdValue = New ProtectedLong(buffer, 0, "")
        Me.turnsNeededValue = New ProtectedLong(buffer, 0, "")
        Me.progressValue = New ProtectedLong(buffer, 0, "")
    End Sub

    Public Sub New(ByRef buffer_init As String)  '初期化時データ

        Me.init_setinstance(buffer_init)

    End Sub

    Public Function Serialize() As String
        ' Bounds 0 to 3 give four slots, one per field.
        Dim output As String() = New String(3) {}
        output(0) = CStr(Me.memberIdValue.GetValue())
        output(1) = CStr(Me.productIdValue.GetValue())
        output(2) = CStr(Me.turnsNeededValue.GetValue())
        output(3) = CStr(Me.progressValue.GetValue())

        Dim output_con As String
        ' For member 12, product 305, 4 turns and progress 1 the result is "12;305;4;1".
        output_con = Join(output, ";")

        Return output_con
    End Function

    Public Sub New(ByRef buffer_init As String, ByVal buffer As String)    '実働時データ

        Call Me.init_setinstance(buffer_init)

        Dim strArray As String()
        ' Empty text still splits into one empty part, and CInt on it throws InvalidCastException.
        strArray = buffer.Split(";"c)

        ' Each UBound check lets shorter text load partly; "12;305" sets only member and product,
        ' and turns and progress stay 0. Parts after the fourth are ignored.
        If (UBound(strArray) >= 0) Then
            ' CInt throws on a non-numeric part after earlier fields are already stored, and it
            ' rounds decimals to even, so "2.5" loads as 2.
            Me.memberIdValue.SetValue(CInt(strArray(0)))
        End If
        If (UBound(strArray) >= 1) Then
            Me.productIdValue.SetValue(CInt(strArray(1)))
        End If
        If (UBound(strArray) >= 2) Then
            Me.turnsNeededValue.SetValue(CInt(strArray(2)))
        End If
        If (UBound(strArray) >= 3) Then
            Me.progressValue.SetValue(CInt(strArray(3)))
        End If
    End Sub
End Class
