''' <summary>
''' 船団のターン終了処理(AdvanceTurn)の結果。PlayerRank = 商人ランキングの順位。
''' </summary>
Public Class TurnReport
    Private playerRankValue As ProtectedLong
    Private retiredValue As ProtectedLong
    Public Property PlayerRank As Integer
        Get
            Return playerRankValue.GetValue
        End Get
        Set(ByVal value As Integer)
            playerRankValue.SetValue(value)
        End Set
    End Property
    ''' <summary>期限切れで失った交易品の数を足す</summary>
    Public Sub AddRetired(ByVal count As Integer)
        retiredValue.Increase(count)
    End Sub
    ''' <summary>
    ''' Both counters are created at 0 under the same key, so a new report reads PlayerRank 0 until
    ''' the setter runs, and AddRetired adds onto a total that starts at 0.
    ''' </summary>
    Private Sub InitializeFields(ByRef key As String)
        playerRankValue = New ProtectedLong(key, 0, "")
        retiredValue = New ProtectedLong(key, 0, "")
    End Sub
    Public Sub New(ByRef key As String)
        InitializeFields(key)
    End Sub
End Class
