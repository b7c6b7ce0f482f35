''' <summary>
''' ターン処理で出たお知らせ文。0から順に番号を付けて1行ずつ入れる。
''' </summary>
Public Class Messages
    ''' <summary>
    ''' Numbers are dictionary keys, not positions. Setting an existing number overwrites its text,
    ''' and Count equals the highest number + 1 only when no number is skipped.
    ''' </summary>
    Private lines As New Dictionary(Of Integer, String)

    ''' <summary>番号の文。入っていない番号は""</summary>
    Default Public Property Item(ByVal index As Integer) As String
        Get
            ' Checking ContainsKey first means an unknown number returns "" instead of throwing
            ' KeyNotFoundException.
            If lines.ContainsKey(index) Then
                Return lines(index)
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            lines(index) = value
        End Set
    End Property

    ''' <summary>入っている文の数</summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return lines.Count
        End Get
    End Property
End Class
