''' <summary>ピクチャボックス拡張クラス</summary>
''' <remarks>※背景が透過化されているもの (画像下敷き用)</remarks>
Partial Public Class OverlayPictureBox
    Inherits PictureBox

    ' メイン画像
    Private mainImage As Bitmap
    ' ホバー時背景
    Private hoverImage As Bitmap
    ' 背面画像
    Private backImage As Bitmap
    ' ホバー時座標
    Private offsetX As Integer
    ''' <summary>
    ''' The same offset is used for the main, back and hover images, so all three must share one
    ''' layout; DrawCanvas and MouseEnter cut a Width × Height region starting here.
    ''' </summary>
    Private offsetY As Integer
    ' ホバー時表示文
    Private captionText As String
    ''' <summary>
    ''' Chooses the source for DrawCanvas: True draws mainImage and False draws backImage. The
    ''' constructor starts it as True.
    ''' </summary>
    Private activeFlag As Boolean
    Public Property IsActive As Boolean
        Set(value As Boolean)
            ' Setting this does not repaint; call RedrawOverlay afterwards to show the other
            ' image.
            Me.activeFlag = value
        End Set

        Get
            Return Me.activeFlag
        End Get
    End Property
    ''' <summary>ホバー時表示文</summary>
    Public Property Caption As String
        Set(value As String)
            Me.captionText = value
        End Set

        Get
            Return Me.captionText
        End Get
    End Property
    ''' <summary>
    ''' Each setter only keeps the bitmap; nothing is drawn until RedrawOverlay, or until the mouse
    ''' enters or leaves the control.
    ''' </summary>
    Public Sub SetBackImage(ByRef b As Bitmap)
        Me.backImage = b
    End Sub

    Public Sub SetMainImage(ByRef b As Bitmap)
        ' キャンバス用ファイル
        Me.mainImage = b
    End Sub
    Public Sub SetHoverImage(ByRef b As Bitmap)
        ' ホバー時キャンバス用ファイル
        Me.hoverImage = b
    End Sub
    ''' <summary>ホバー時座標</summary>
    Public WriteOnly Property Offset As Point
        Set(value As Point)
            Me.offsetX = value.X
            Me.offsetY = value.Y
        End Set
    End Property
    ''' <summary>大きさ</summary>
    Public Property CanvasSize As Size
        Set(value As Size)
            ' Only the first assignment takes effect. Once Image exists, later sizes are ignored,
            ' so the canvas and the control size stay fixed. Until it is set, DrawCanvas and
            ' MouseEnter draw nothing because Image is Nothing.
            If IsNothing(Me.Image) Then
                Dim b = CommonUtils.CreateBitmap(value.Width, value.Height)
                Me.Image = b
                Me.Size = value
            End If
        End Set

        Get
            Return MyBase.Size
        End Get
    End Property

    ''' <summary>キャンバス上に描画</summary>
    Public Sub RedrawOverlay()
        Me.DrawCanvas()
    End Sub
    ''' <summary>コンストラクタ</summary>
    ''' <param name="target">追加するピクチャボックス</param>
    Public Sub New(ByVal target As PictureBox)
        Me.offsetX = 0
        Me.offsetY = 0
        Me.captionText = ""
        Me.activeFlag = True

        Me.Name = "PictureBox"
        ' A transparent back colour, together with copying the parent's pixels into the canvas,
        ' makes the control look layered over the parent's picture.
        Me.BackColor = Color.Transparent
        ' The control adds itself to the target's Controls, so Parent is that PictureBox. The
        ' drawing code casts Parent to PictureBox and reads its Image, so the target needs an
        ' image before any drawing.
        target.Controls.Add(Me)
    End Sub

    ''' <summary>マウスが入った段階</summary>
    Private Sub OverlayPictureBox_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        If Not IsNothing(Me.Image) Then
            ' 背景描画
            Using g = Graphics.FromImage(Me.Image)
                With DirectCast(Me.Parent, PictureBox)
                    ' Copies the part of the parent's image that lies under this control (its
                    ' Left, Top, Width, Height) to the canvas origin as an underlay.
                    g.DrawImage(.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
                End With

                ' ホバー時背景
                If Not IsNothing(Me.hoverImage) Then
                    g.DrawImage(Me.hoverImage, 0, 0, New Rectangle(Me.offsetX, Me.offsetY, Me.Width, Me.Height), GraphicsUnit.Pixel)
                Else
                    ' Without a hover image, an opaque white block covers the whole canvas,
                    ' including the underlay just drawn.
                    g.FillRectangle(Brushes.White, New Rectangle(0, 0, Me.Width, Me.Height))
                End If
            End Using

            ' リフレッシュ
            Me.Refresh()
        End If
    End Sub

    ''' <summary>通常時の描画: 親の画像を下敷きにし、IsActive なら main画像、そうでなければ背面画像を Offset の位置から描く</summary>
    Private Sub DrawCanvas()
        If Not IsNothing(Me.Image) Then
            Using g = Graphics.FromImage(Me.Image)
                With DirectCast(Me.Parent, PictureBox)
                    g.DrawImage(.Image, 0, 0, New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height), GraphicsUnit.Pixel)
                End With
                Dim src As Bitmap = Me.mainImage
                ' When inactive, the back image is used; if the chosen image is Nothing, only the
                ' parent underlay remains.
                If Me.activeFlag = False Then src = Me.backImage
                If Not IsNothing(src) Then
                    ' Example: with offset (30, 40) and a 50 × 50 control, the source rectangle
                    ' (30, 40)–(80, 90) is drawn at (0, 0).
                    g.DrawImage(src, 0, 0, New Rectangle(Me.offsetX, Me.offsetY, Me.Width, Me.Height), GraphicsUnit.Pixel)
                End If
            End Using
            Me.Refresh()
        End If
    End Sub

    ''' <summary>マウスが離れた時に再描画</summary>
    Private Sub OverlayPictureBox_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        ' 再描画
        Me.DrawCanvas()
    End Sub

End Class
