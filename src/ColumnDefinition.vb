' Holds the layout and drawing settings of one report column: its group key, identifier, 1-based
' position, size, kind and an optional bitmap. The alignment properties read and write two
' StringFormat objects that each instance owns, one for the label and one for the value.
' ReportBuilder creates these objects, fills them through the With blocks of its Add methods, and
' later finds them again by Key and Index.
Imports System.Drawing

Public Class ColumnDefinition
    '{メンバー変数定義域}
    Private columnKey As String
    Private columnId As String
    Private columnIndex As Integer
    Private columnWidth As Integer
    Private columnTop As Integer
    Private columnHeight As Integer
    ''' <summary>
    ''' The label format is vertically centred in the constructor, while the value format keeps the
    ''' StringFormat defaults apart from its horizontal alignment.
    ''' </summary>
    Private labelFormat As New StringFormat
    Private valueFormat As New StringFormat

    '* 列タイプ
    Public Enum ColumnKind
        ''' <summary>
        ''' Zero is the default value, so a new instance counts as Header until Kind is set; Hidden
        ''' columns are left out of ReportBuilder.SumWidth.
        ''' </summary>
        Header = 0
        Footer = 1
        Data = 2
        Picture = 3
        Hidden = 4
    End Enum

    '{メンバー変数定義域}
    Private columnType As ColumnKind
    Private columnImage As Bitmap

    Public Sub New()
        labelFormat.LineAlignment = StringAlignment.Center
    End Sub

    '* 画像の保持
    Public Function GetImage() As Bitmap
        Return columnImage
    End Function

    ''' <summary>
    ''' Stores the reference, not a copy, so later changes made to the bitmap show through GetImage;
    ''' ByRef does not change this.
    ''' </summary>
    Public Sub SetImage(ByRef image As Bitmap)
        columnImage = image
    End Sub

    Public Property Kind() As ColumnKind
        Get
            Return columnType
        End Get
        Set(ByVal value As ColumnKind)
            columnType = value
        End Set
    End Property

    Public Property ValueAlignment() As StringAlignment
        Get
            Return valueFormat.Alignment
        End Get
        Set(ByVal value As StringAlignment)
            valueFormat.Alignment = value
        End Set
    End Property

    Public Property LabelAlignment() As StringAlignment
        Get
            Return labelFormat.Alignment
        End Get
        Set(ByVal value As StringAlignment)
            labelFormat.Alignment = value
        End Set
    End Property

    ''' <summary>
    ''' Group name the column belongs to; every ReportBuilder query filters the shared collection by
    ''' this value.
    ''' </summary>
    Public Property Key() As String
        Get
            Return columnKey
        End Get
        Set(ByVal value As String)
            columnKey = value
        End Set
    End Property

    Public Property Identifier() As String
        Get
            Return columnId
        End Get
        Set(ByVal value As String)
            columnId = value
        End Set
    End Property

    ''' <summary>
    ''' 1-based position inside the group, which ReportBuilder assigns from the group's count at
    ''' insertion; GetGroupHeaders orders by it and FindColumnIndex returns it.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return columnIndex
        End Get
        Set(ByVal value As Integer)
            columnIndex = value
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return columnWidth
        End Get
        Set(ByVal value As Integer)
            columnWidth = value
        End Set
    End Property

    Public Property Top() As Integer
        Get
            Return columnTop
        End Get
        Set(ByVal value As Integer)
            columnTop = value
        End Set
    End Property

    Public Property Height() As Integer
        Get
            Return columnHeight
        End Get
        Set(ByVal value As Integer)
            columnHeight = value
        End Set
    End Property
End Class
