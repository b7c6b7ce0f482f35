' Builds a list of column definitions grouped under names. SetGroup chooses the group that later
' Add calls fill. Each Add call creates a ColumnDefinition of one kind, numbers it after the
' group's existing columns and stores it under a running key. The query methods filter the shared
' collection by group: GetGroupHeaders returns a group's columns in Index order, SumWidth totals
' visible widths, and HasIdColumn and FindColumnIndex look up identifiers. SetPicture must run
' before AddCheck, because AddCheck copies whatever picture and row height are current at that
' moment.
Imports System.Drawing

Public Class ReportBuilder
    '{クラス変数定義域}
    Private columns As New Collection
    Private currentGroup As String
    Private headerCount As Integer = 0
    Private pictureImage As Bitmap
    ''' <summary>
    ''' Row height given to check columns; SetPicture replaces it.
    ''' </summary>
    Private rowHeight As Integer = 20 '* 高さ

    '{メソッド定義域}
    '* 初期化
    Public Sub SetPicture(ByRef picture As Bitmap, Optional ByVal height As Integer = 20)
        pictureImage = picture
        rowHeight = height
    End Sub

    Public Sub SetGroup(ByVal group As String)
        currentGroup = group
    End Sub

    ''' <summary>
    ''' Hidden columns add no width. The result is an Object that starts as a boxed 0, so += uses
    ''' late binding, and an unknown group returns 0.
    ''' </summary>
    Public Function SumWidth(ByVal group As String) As Object
        Dim col As ColumnDefinition
        Dim res As Object = 0

        For Each col In columns
            With col
                If .Key = group Then
                    If .Kind <> ColumnDefinition.ColumnKind.Hidden Then
                        res += .Width
                    End If
                End If
            End With
        Next

        Return res
    End Function

    '* コレクション投入
    Public Sub AddHeader(ByVal identifier As String, ByVal width As Integer, ByVal alignment As StringAlignment)
        Dim col As New ColumnDefinition

        ' As in every Add method, the call does nothing without a current group, so no column is
        ' added and headerCount stays unchanged.
        If currentGroup = "" Then
            Exit Sub
        End If

        With col
            .Key = currentGroup
            .Kind = ColumnDefinition.ColumnKind.Header
            ' Index continues the group's numbering, so the third column added to a group gets 3,
            ' and each group's indexes run from 1 to its count in insertion order.
            .Index = CountGroup(currentGroup) + 1
            .LabelAlignment = alignment
            .Identifier = identifier
            .Width = width
        End With

        '{collectionに登録}
        columns.Add(col, "Header" & headerCount, Nothing, Nothing)
        headerCount += 1
    End Sub

    Public Sub AddNumber(ByVal identifier As String, ByVal width As Integer, ByVal alignment As StringAlignment)
        Dim col As New ColumnDefinition

        If currentGroup = "" Then
            Exit Sub
        End If

        With col
            .Key = currentGroup
            .Kind = ColumnDefinition.ColumnKind.Data
            .Index = CountGroup(currentGroup) + 1
            .LabelAlignment = alignment
            .Identifier = identifier
            .Width = width
            ' This variant fixes Height at 100 and Top at 0, whereas AddNumberWithLayout takes
            ' both values from the caller.
            .Height = 100
            .Top = 0
        End With

        '{collectionに登録}
        columns.Add(col, "Header" & headerCount, Nothing, Nothing)
        headerCount += 1
    End Sub

    Public Sub AddPicture(ByVal identifier As String, ByVal width As Integer, ByRef image As Bitmap, ByVal valueAlign As StringAlignment, ByVal labelAlign As StringAlignment, ByVal height As Integer)
        Dim col As New ColumnDefinition

        If currentGroup = "" Then
            Exit Sub
        End If

        With col
            .Key = currentGroup
            .Kind = ColumnDefinition.ColumnKind.Picture
            .Index = CountGroup(currentGroup) + 1
            .Identifier = identifier
            .Width = width
            .ValueAlignment = valueAlign
            .LabelAlignment = labelAlign
            .Height = height
            ' Stores the caller's bitmap reference, so the bitmap is shared with the caller.
            .SetImage(image)
        End With

        '{collectionに登録}
        columns.Add(col, "Header" & headerCount, Nothing, Nothing)
        headerCount += 1
    End Sub

    Public Sub AddNumberWithLayout(ByVal identifier As String, ByVal width As Integer, ByVal alignment As StringAlignment, ByVal height As Integer, ByVal top As Integer)
        Dim col As New ColumnDefinition

        If currentGroup = "" Then
            Exit Sub
        End If

        With col
            .Key = currentGroup
            .Kind = ColumnDefinition.ColumnKind.Data
            .Index = CountGroup(currentGroup) + 1
            .LabelAlignment = alignment
            .Identifier = identifier
            .Width = width
            .Height = height
            .Top = top
        End With

        '{collectionに登録}
        columns.Add(col, "Header" & headerCount, Nothing, Nothing)
        headerCount += 1
    End Sub

    Public Sub AddHidden(ByVal identifier As String)
        Dim col As New ColumnDefinition

        If currentGroup = "" Then
            Exit Sub
        End If

        With col
            .Key = currentGroup
            .Kind = ColumnDefinition.ColumnKind.Hidden
            .Index = CountGroup(currentGroup) + 1
            .Identifier = identifier
        End With

        '{collectionに登録}
        columns.Add(col, "Header" & headerCount, Nothing, Nothing)
        headerCount += 1
    End Sub

    ''' <summary>
    ''' A check column ("0" unchecked, else checked). It draws the picture given to SetPicture, a
    ''' strip with the unchecked state above the checked one.
    ''' </summary>
    Public Sub AddCheck(ByVal identifier As String, ByVal width As Integer)
        Dim col As New ColumnDefinition

        If currentGroup = "" Then
            Exit Sub
        End If

        With col
            .Key = currentGroup
            ' The check column is tagged with the Footer kind; its height and image come from the
            ' last SetPicture call, or are 20 and Nothing if SetPicture was never called.
            .Kind = ColumnDefinition.ColumnKind.Footer
            .Index = CountGroup(currentGroup) + 1
            .Identifier = identifier
            .Width = width
            .Height = rowHeight
            .SetImage(pictureImage)
        End With

        '{collectionに登録}
        columns.Add(col, "Header" & headerCount, Nothing, Nothing)
        headerCount += 1
    End Sub

    '{全件取得}
    Public Function GetGroupHeaders(ByVal group As String) As Collection
        Dim i As Integer = 0
        Dim cols As Integer
        Dim tobj As ColumnDefinition
        Dim resdic As New Collection

        For Each tobj In columns
            If tobj.Key = group Then
                i += 1
            End If
        Next

        '{カラムの数分回してセットする}
        For cols = 1 To i
            For Each tobj In columns
                ' If two columns in a group shared an Index, only the first one in insertion order
                ' would be returned.
                If tobj.Key = group And tobj.Index = cols Then
                    resdic.Add(tobj, "header" & cols)
                    Exit For
                End If
            Next
        Next

        Return resdic
    End Function

    Public Function CountGroup(ByVal group As String) As Integer
        Dim cnt As Integer = 0
        Dim res As Integer

        Dim tobj As ColumnDefinition
        For Each tobj In columns
            If tobj.Key = group Then
                cnt += 1
            End If
        Next

        res = cnt

        Return res
    End Function

    ''' <summary>
    ''' Looks within the group for a column whose identifier equals "ID" and stops at the first
    ''' match.
    ''' </summary>
    Public Function HasIdColumn(ByVal group As String) As Boolean
        Dim res As Boolean = False
        Dim col As ColumnDefinition
        For Each col In columns
            With col
                If .Key = group Then
                    If .Identifier = "ID" Then
                        res = True
                        Exit For
                    End If
                End If
            End With
        Next

        Return res
    End Function

    ''' <summary>
    ''' Returns the 1-based Index of the first matching column, or -1 when the group or the
    ''' identifier is not found.
    ''' </summary>
    Public Function FindColumnIndex(ByVal group As String, ByVal identifier As String) As Integer
        Dim res As Integer = -1
        Dim col As ColumnDefinition
        For Each col In columns
            With col
                If .Key = group Then
                    If .Identifier = identifier Then
                        res = .Index
                        Exit For
                    End If
                End If
            End With
        Next
        Return res
    End Function

End Class
