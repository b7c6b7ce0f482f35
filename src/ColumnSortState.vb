' Tracks which columns a list is sorted by, and in which direction. Column numbers are kept as
' strings in a VB Collection keyed "col" plus the number, with the most recently toggled column
' first. ToggleSortColumn reorders that list, and GetSortColumnIndex reads it by priority for
' RowComparer. A single direction applies to every sort column.
Imports System.Windows.Forms

Public Class ColumnSortState
    '{クラス変数定義域}
    Private currentOrder As System.Windows.Forms.SortOrder = System.Windows.Forms.SortOrder.Ascending
    Private sortColumns As New Collection
    ''' <summary>
    ''' Only limits how many priorities GetSortColumnIndex will answer; the stored list itself can
    ''' grow past this number.
    ''' </summary>
    Private maxColumns As Integer = 3

    '{Property定義域}
    Public Property MaxSortColumns() As Integer
        Get
            Return maxColumns
        End Get
        Set(ByVal Value As Integer)
            maxColumns = Value
        End Set
    End Property

    '{method定義域}

    Public Sub ReadColumns()
        '{変数宣言域}
        Dim col As String
        '{処理域}
        For Each col In sortColumns
        Next
    End Sub

    ''' <summary>
    ''' Moves the column to priority 1. For the list [2,5], toggling 5 gives [5,2] with the order
    ''' unchanged; toggling 5 again flips the order because it was already first; a new column 7
    ''' gives [7,5,2].
    ''' </summary>
    Public Sub ToggleSortColumn(ByVal column As Integer)
        '{変数宣言域}
        Dim col As String
        Dim i As Integer = 1

        For Each col In sortColumns
            ' Removing the entry before it is re-added keeps the keys unique, and Exit For leaves
            ' the loop right after the removal.
            If CInt(col) = column Then
                sortColumns.Remove("col" & col)
                If i = 1 Then
                    If currentOrder = System.Windows.Forms.SortOrder.Ascending Then
                        currentOrder = System.Windows.Forms.SortOrder.Descending
                    Else
                        currentOrder = System.Windows.Forms.SortOrder.Ascending
                    End If
                End If
                Exit For
            End If
            i += 1
        Next

        '{既存の指定header情報を登録削除}
        If sortColumns.Count > 0 Then
            ' Collection indexes start at 1, so sortColumns(1) is the current first column, and
            ' the new key is inserted in front of it.
            sortColumns.Add(column.ToString, "col" & column.ToString, "col" & sortColumns(1))
        Else
            sortColumns.Add(column.ToString, "col" & column.ToString)
        End If
    End Sub

    Public Sub ResetSort()
        '{変数宣言域}
        Dim col As String

        For Each col In sortColumns
            sortColumns.Remove("col" & col)
        Next

        currentOrder = System.Windows.Forms.SortOrder.Ascending
    End Sub

    ''' <summary>
    ''' Returns -1 when the list is empty or when priority is above the list length or
    ''' MaxSortColumns; priority 1 is the most recent column, and a zero or negative priority never
    ''' matches.
    ''' </summary>
    Public Function GetSortColumnIndex(ByVal priority As Integer) As Integer
        '{変数宣言域}
        Dim col As String
        Dim res As Integer = -1
        Dim i As Integer

        '{処理域}
        If sortColumns.Count > 0 Then
            If priority <= sortColumns.Count Then
                If priority <= maxColumns Then
                    i = 1
                    For Each col In sortColumns
                        If i = priority Then
                            res = CInt(col)
                            Exit For
                        End If
                        i += 1
                    Next
                End If
            End If
        End If

        Return res
    End Function

    Public Function GetSortOrder() As System.Windows.Forms.SortOrder
        Return currentOrder
    End Function

End Class
