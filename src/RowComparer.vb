''' <summary>
''' Orders Row objects for any sort that takes an IComparer, following the column priorities held in
''' a ColumnSortState. CompareRows compares the text cells of the priority-1 column and recurses to
''' the next priority whenever there is a tie. Compare then negates the finished result for
''' descending order.
''' </summary>
Public Class RowComparer
    Implements IComparer

    '{クラス変数定義域}
    Private sortState As ColumnSortState

    '{constructor定義域}
    Public Sub New(ByRef state As ColumnSortState)
        sortState = state
    End Sub

    Private Sub CompareRows(ByRef rowA As Row, ByRef rowB As Row, ByRef result As Integer, ByVal priority As Integer)
        '{変数宣言域}
        Dim iSortCol As Integer

        iSortCol = sortState.GetSortColumnIndex(priority)

        If iSortCol >= 0 Then
            ' Values are compared as numbers only when both cells are numeric, so "9" sorts before
            ' "10", whereas String.Compare would put "10" first.
            If IsNumeric(rowA.GetText(iSortCol)) = True Then
                If IsNumeric(rowB.GetText(iSortCol)) = True Then
                    ' A numeric comparison is used only when both cells are numeric. CDbl
                    ' reads the same forms that IsNumeric accepts.
                    result = CDbl(rowA.GetText(iSortCol)).CompareTo(CDbl(rowB.GetText(iSortCol)))
                Else
                    result = String.Compare(rowA.GetText(iSortCol), rowB.GetText(iSortCol))
                End If
            Else
                result = String.Compare(rowA.GetText(iSortCol), rowB.GetText(iSortCol))
            End If
            ' A tie in the text cells is broken by the rows' number cells, read through the
            ' default property, before the comparison moves to the next priority.
            If result = 0 Then result = Integer.Parse(rowA(iSortCol)) - Integer.Parse(rowB(iSortCol))
            ' The recursion stops when GetSortColumnIndex returns -1, which happens past the last
            ' stored or allowed priority, and result then stays 0.
            If result = 0 Then
                '{再度ソート}
                CompareRows(rowA, rowB, result, priority + 1)
            End If
        End If

    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        '{変数宣言域}
        Dim rowA As Row
        Dim rowB As Row
        Dim res As Integer = 0

        rowA = CType(x, Row)
        rowB = CType(y, Row)

        CompareRows(rowA, rowB, res, 1)

        ' Negating once here flips every priority together, because all sort columns share one
        ' direction.
        If sortState.GetSortOrder() = System.Windows.Forms.SortOrder.Descending Then
            res = 0 - res
        End If

        '{処理域}
        Return res
    End Function
End Class
