' Draws a progress bar into the bitmap shown by Display, the control's picture. LoadImage stores a
' source image and builds two tinted layer bitmaps from it. The unfilled layer covers the whole
' control, and the left part of the filled layer is drawn over it in proportion to Value. A border
' and a centred caption are then drawn on top. Setters do nothing visible until LoadImage has
' stored an image. After that, each setter repaints straight away, and tint or alpha changes
' rebuild their layer first.
Imports VB = Microsoft.VisualBasic

Partial Public Class ProgressGraph

    ''' <summary>
    ''' Range, value and caption settings read by DrawBar and WriteTitle.
    ''' </summary>
    Private Structure ProgressSettings
        Dim Maximum As Integer
        Dim Minimum As Integer
        Dim Value As Integer
        Dim Text As String
        Dim ShowLabel As Boolean
        Dim ShowValue As Boolean
        Dim TextColor As Color
        Dim FontSize As Integer
    End Structure

    ''' <summary>
    ''' Border colour and pen width, in pixels, used by DrawFrameBar.
    ''' </summary>
    Private Structure BorderSettings
        ' 外枠の設定
        Dim Color As Color
        Dim Width As Integer
    End Structure

    ''' <summary>各変数の構造体</summary>
    Private Structure RenderState
        Dim Progress As ProgressSettings
        ''' <summary>EMPの構造体</summary>
        Dim Background As BackLayer
        ''' <summary>FULLの構造体</summary>
        Dim Foreground As ForeLayer
        Dim Border As BorderSettings
        ' 外枠の設定
        ''' <summary>表示するイメージ</summary>
        Dim Image As Image
    End Structure
    ''' <summary>
    ''' Bitmap holds the tinted image that DrawBar copies over the whole control as the unfilled
    ''' part of the bar.
    ''' </summary>
    Private Structure BackLayer
        ''' <summary>通常のプログレスバーの画像を保存</summary>
        Dim Bitmap As Bitmap
        Dim Tint As Color
        Dim Alpha As Integer
    End Structure

    ''' <summary>プログレスバーが満タンになったときの画像を保存</summary>
    Private Structure ForeLayer
        Dim Bitmap As Bitmap
        Dim Tint As Color
        Dim Alpha As Integer
    End Structure

    ''' <summary>
    ''' Raised from Display_Click only, so setting Value does not raise it.
    ''' </summary>
    Public Event Changed As ChangeHandler
    Delegate Sub ChangeHandler()

    ''' <summary>変数部分の構造体の変数，フルとエンプティを保有する構造体の変数</summary>
    Private state As RenderState

    ''' <summary>
    ''' Returns whatever Display currently shows, which the constructors set to a Bitmap of the
    ''' control's size.
    ''' </summary>
    Public ReadOnly Property Snapshot() As Bitmap
        Get
            Return Display.Image
        End Get
    End Property
    ''' <summary>目盛りの終わりを設定するプロパティ（エクステンド）</summary>
    Public Property Maximum() As Integer
        Get
            Return state.Progress.Maximum
        End Get
        Set(ByVal value As Integer)
            ' The new maximum is stored unchecked against Minimum. Value is pulled down when it is
            ' above it, for example Value 80 becomes 50 when Maximum is set to 50.
            state.Progress.Maximum = value
            If state.Progress.Value > state.Progress.Maximum Then state.Progress.Value = state.Progress.Maximum
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>目盛りの始まりを設定するプロパティ（エクステンド）</summary>
    Public Property Minimum() As Integer
        Get
            Return state.Progress.Minimum
        End Get
        Set(ByVal value As Integer)
            ' Mirrors the Maximum setter: only Value below the new minimum is moved, up to the
            ' minimum.
            state.Progress.Minimum = value
            If state.Progress.Value < state.Progress.Minimum Then state.Progress.Value = state.Progress.Minimum
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>現在値を設定するプロパティ（エクステンド）</summary>
    Public Property Value() As Integer
        Get
            Return state.Progress.Value
        End Get
        Set(ByVal value As Integer)
            ' Clamps into the range by testing Maximum first, so Maximum 100 turns 150 into 100
            ' and Minimum 0 turns -3 into 0.
            state.Progress.Value = value
            If state.Progress.Value > state.Progress.Maximum Then
                state.Progress.Value = state.Progress.Maximum
            ElseIf state.Progress.Value < state.Progress.Minimum Then
                state.Progress.Value = state.Progress.Minimum
            End If
            ' Before LoadImage, the value is only stored. After it, the bar is redrawn and Display
            ' refreshed.
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>バーに表示する文字を設定するプロパティ</summary>
    Public Shadows Property Text() As String
        Get
            Return state.Progress.Text
        End Get
        Set(ByVal value As String)
            state.Progress.Text = value
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property ShowLabel() As Boolean
        Get
            Return state.Progress.ShowLabel
        End Get
        Set(ByVal value As Boolean)
            state.Progress.ShowLabel = value
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    Public Property ShowValue() As Boolean
        Get
            Return state.Progress.ShowValue
        End Get
        Set(ByVal value As Boolean)
            state.Progress.ShowValue = value
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>文字の大きさを設定するプロパティ</summary>
    Public Property FontSize() As Integer
        Get
            Return state.Progress.FontSize
        End Get
        Set(ByVal value As Integer)
            state.Progress.FontSize = value
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property
    ' 外枠の設定
    ' 表示に関する設定
    Public Property BorderWidth() As Integer
        Get
            Return state.Border.Width
        End Get
        Set(ByVal value As Integer)
            state.Border.Width = value
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ' 外枠の設定
    ' 表示に関する設定
    Public Property BorderColor() As Color
        Get
            Return state.Border.Color
        End Get
        Set(ByVal value As Color)
            state.Border.Color = value
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>プログレスバーの文字の色を設定するプロパティ</summary>
    Public Property TextColor() As Color
        Get
            Return state.Progress.TextColor
        End Get
        Set(ByVal value As Color)
            state.Progress.TextColor = value
            If state.Image IsNot Nothing Then
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>EMPの背景の色を設定するプロパティ</summary>
    Public Shadows Property BackColor() As Color
        Get
            Return state.Background.Tint
        End Get
        Set(ByVal value As Color)
            ' The unfilled layer bitmap is built from this tint, so it is rebuilt before WriteBar
            ' copies it.
            state.Background.Tint = value
            If state.Image IsNot Nothing Then
                Call CreateBackImageEmp()
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>FULLの背景の色を設定するプロパティ</summary>
    Public Shadows Property ForeColor() As Color
        Get
            Return state.Foreground.Tint
        End Get
        Set(ByVal value As Color)
            ' The filled layer is rebuilt from the new tint before the bar is redrawn.
            state.Foreground.Tint = value
            If state.Image IsNot Nothing Then
                Call CreateBackImageFull()
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>EMPの透過率を設定するプロパティ</summary>
    Public Property BackAlpha() As Integer
        Get
            Return state.Background.Alpha
        End Get
        Set(ByVal value As Integer)
            ' Alpha is passed unchanged to CommonUtils.BlendImageWithMatrix with the tint, so
            ' rebuilding is needed for it to show.
            state.Background.Alpha = value
            If state.Image IsNot Nothing Then
                Call CreateBackImageEmp()
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>FULLの透過率を設定するプロパティ</summary>
    Public Property ForeAlpha() As Integer
        Get
            Return state.Foreground.Alpha
        End Get
        Set(ByVal value As Integer)
            ' Same rebuild-then-redraw order as BackAlpha, but for the filled layer.
            state.Foreground.Alpha = value
            If state.Image IsNot Nothing Then
                Call CreateBackImageFull()
                Call WriteBar()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>設定を初期化するメソッド</summary>
    Private Sub InitValue()
        ' プログレスバーのプロパティの初期化
        state.Progress.Maximum = 100
        ' With 0 to 100 as the range, the percentage in DrawBar and the raw Value in WriteTitle
        ' are the same number.
        state.Progress.Minimum = 0
        state.Progress.Value = 0
        state.Progress.TextColor = Color.Gold
        state.Progress.FontSize = 9
        state.Progress.ShowValue = True
        state.Progress.ShowLabel = True

        ' 外枠の設定
        state.Border.Color = Color.Gold
        ' A width of 1 makes DrawFrameBar outline the control's edge pixels. A width of 0 turns
        ' the border off.
        state.Border.Width = 1
        ' EMPの透過率の初期化
        state.Background.Alpha = 50
        ' EMPの透過色の初期化
        state.Background.Tint = Color.Blue
        ' FULLの透過率の初期化
        state.Foreground.Alpha = 50
        ' FULLの透過色の初期化
        state.Foreground.Tint = Color.Orange
    End Sub
    ''' <summary>コンストラクタでは標準設定のプログレスバーを返します</summary>
    Public Sub New()
        ' デザイナーエラー対策のコード
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' 初期化処理は、InitializeComponent() 呼び出しの後で追加します。
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' Layer bitmaps are sized from the control as it stands after InitializeComponent,
        ' matching the area DrawBar copies from.
        state.Background.Bitmap = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Foreground.Bitmap = New Bitmap(Me.Size.Width, Me.Size.Height)
        Call Me.InitValue()

        ' Clicks on the picture are forwarded as the Changed event.
        AddHandler Display.Click, AddressOf Display_Click
    End Sub

    ''' <summary>ユーザーControl（MyControl）を初期化します</summary>
    ''' <param name="location">lacationを設定します．</param>
    ''' <param name="size">sizeを設定します．</param>
    Public Sub New(ByVal location As Point, ByVal size As Size)

        ' デザイナーエラー対策のコード
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' 初期化処理は、InitializeComponent() 呼び出しの後で追加します。
        Me.Location = location
        ' Size is set before the bitmaps are created, so the bitmaps take the passed size rather
        ' than the designer's.
        Me.Size = size
        ' Like the parameterless constructor, this creates the display and layer bitmaps and
        ' applies the InitValue defaults.
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Background.Bitmap = New Bitmap(Me.Size.Width, Me.Size.Height)
        state.Foreground.Bitmap = New Bitmap(Me.Size.Width, Me.Size.Height)
        Call Me.InitValue()

        AddHandler Display.Click, AddressOf Display_Click
    End Sub
    ''' <summary>クリックで Changed を通知します</summary>
    Private Sub Display_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Carries no arguments, so handlers read Value or other properties themselves.
        RaiseEvent Changed()
    End Sub
    ''' <summary>
    ''' Draws in a fixed order, bar then frame then text, so the border and caption always sit above
    ''' the layers. Callers refresh Display afterwards.
    ''' </summary>
    Private Sub WriteBar()
        ' バーの描画
        Dim graphi As Graphics = Graphics.FromImage(Display.Image) 'Graphicsオブジェクトを作成する
        Call DrawBar(graphi)

        ' フレームの描画
        Call DrawFrameBar(graphi)

        ' 文字の書き込み
        Call WriteTitle(graphi)
        ' The Graphics is released after each redraw and is never kept between calls.
        graphi.Dispose()
    End Sub

    ''' <summary>ユーザーControl（MyControl）描き込み（遷移前）</summary>
    ''' <param name="image">指定したイメージを表示します．</param>
    Public Sub LoadImage(ByRef image As Image)
        ' Only the first call with an image takes effect. Later calls are ignored while an image
        ' is stored.
        If state.Image Is Nothing Then
            state.Image = image
            ' Both layers must exist before DrawBar copies from them.
            Call CreateBackImageEmp()
            Call CreateBackImageFull()

            Dim graphi As Graphics = Graphics.FromImage(Display.Image) 'Graphicsオブジェクトを作成する
            Call DrawBar(graphi)

            ' フレームの描画
            Call DrawFrameBar(graphi)

            ' 文字の書き込み
            Call WriteTitle(graphi)
            ' Draws like WriteBar but does not refresh Display.
            graphi.Dispose()
        End If
    End Sub

    Public Sub LoadImage(ByRef image As Image, ByVal newValue As Integer)
        If state.Image Is Nothing Then
            ' Value is set while state.Image is still Nothing, so it is clamped without triggering
            ' the setter's redraw. The layers are built once below.
            Value = newValue
            state.Image = image
            Call CreateBackImageEmp()
            Call CreateBackImageFull()

            Dim graphi As Graphics = Graphics.FromImage(Display.Image) 'Graphicsオブジェクトを作成する
            Call DrawBar(graphi)

            ' フレームの描画
            Call DrawFrameBar(graphi)

            ' 文字の書き込み
            Call WriteTitle(graphi)
            graphi.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Passes the source image, the unfilled layer bitmap, this control's Location and Size, and
    ''' the background tint and alpha to CommonUtils.BlendImageWithMatrix.
    ''' </summary>
    Private Sub CreateBackImageEmp()

        ' 表示する画像に色を重ね合わせた画像を作成
        Call CommonUtils.BlendImageWithMatrix(state.Image, state.Background.Bitmap, Me.Location, Me.Size, _
        state.Background.Tint, state.Background.Alpha)

    End Sub

    ''' <summary>
    ''' Same call as CreateBackImageEmp, but with the filled layer bitmap and the foreground tint
    ''' and alpha.
    ''' </summary>
    Private Sub CreateBackImageFull()

        ' 表示する画像に色を重ね合わせた画像を作成
        Call CommonUtils.BlendImageWithMatrix(state.Image, state.Foreground.Bitmap, Me.Location, Me.Size, _
        state.Foreground.Tint, state.Foreground.Alpha)

    End Sub

    Private Sub DrawFrameBar(ByRef gr As Graphics)
        ' Zero or negative widths skip the frame entirely.
        If state.Border.Width > 0 Then
            Dim p As New Pen(state.Border.Color, state.Border.Width)
            ' Width and height are reduced by the pen width to keep the outline inside the bitmap.
            ' With a 1-pixel pen on a 200×20 control, the rectangle spans 0,0 to 199,19, the last
            ' pixel column and row.
            gr.DrawRectangle(p, 0, 0, Me.Size.Width - state.Border.Width, Me.Size.Height - state.Border.Width)
            p.Dispose()
        End If
    End Sub

    Private Sub DrawBar(ByRef gr As Graphics)
        Dim grRect As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        ' The whole unfilled layer is copied first, covering the previous bar, frame and text.
        gr.DrawImage(state.Background.Bitmap, 0, 0, grRect, GraphicsUnit.Pixel)

        '変数宣言
        Dim full As Integer
        Dim fullRect As Rectangle

        ' Fill percentage, truncated toward zero: Value 37 with Minimum 0 and Maximum 100 gives
        ' 37. Value is offset by Minimum. Maximum must differ from Minimum, or the zero
        ' divisor yields a non-finite double that cannot become an Integer.
        full = Fix((CDbl(state.Progress.Value - state.Progress.Minimum) / CDbl(state.Progress.Maximum - state.Progress.Minimum)) * 100)

        ' At 0 percent or below, only the unfilled layer is visible.
        If full > 0 Then
            ' The percentage is scaled to the control width for the filled strip.
            fullRect = New Rectangle(0, 0, full * Me.Size.Width \ 100, Me.Size.Height)
            ' Copies only the left source strip of the filled layer to 0,0. With 37 percent on a
            ' 200-pixel-wide control, 37 * 200 \ 100 gives a 74-pixel strip.
            gr.DrawImage(state.Foreground.Bitmap, 0, 0, fullRect, GraphicsUnit.Pixel)

        End If
    End Sub

    Private Sub WriteTitle(ByRef gr As Graphics)

        ' StringFormatオブジェクトを作成
        Dim strf As New StringFormat()


        ' フォーマットを指定

        ' 行揃えを中央にする
        strf.Alignment = StringAlignment.Center
        ' 垂直位置を中央にする
        strf.LineAlignment = StringAlignment.Center

        ' The caption is centred in the whole control area, both horizontally and vertically.
        Dim drawRectF As New RectangleF(0, 0, Me.Size.Width, Me.Size.Height)
        Dim BackText As SolidBrush = New SolidBrush(state.Progress.TextColor)
        ' Only the control's font family is used. The size comes from FontSize, in points.
        Dim bokuFont As New Font(Me.Font.Name, state.Progress.FontSize)

        'テキスト（Str)を指定された位置（X,Y)にフォント及び文字色を指定して描画する。現在値の取得-----------
        Dim dspStr As String
        Dim full As Integer
        ' The same truncated percentage as DrawBar, so the caption and the strip agree. It has the
        ' same need for Maximum to differ from Minimum.
        full = Fix((CDbl(state.Progress.Value - state.Progress.Minimum) / CDbl(state.Progress.Maximum - state.Progress.Minimum)) * 100)

        ' ShowLabel with ShowValue gives "Text 37％". ShowLabel alone gives Text only.
        ' ShowValue alone gives "Text 37" with the raw Value. Neither gives Text only.
        If state.Progress.ShowLabel Then
            If state.Progress.ShowValue Then
                ' The percent sign is the full-width character "％", not an ASCII "%".
                dspStr = state.Progress.Text + " " + full.ToString + "％"
            Else
                dspStr = state.Progress.Text
            End If
        Else
            If state.Progress.ShowValue Then
                dspStr = state.Progress.Text & " " & state.Progress.Value
            Else
                dspStr = state.Progress.Text
            End If
        End If


        gr.DrawString(dspStr, bokuFont, _
                        BackText, drawRectF, strf)
        ' The brush, font and format are created and disposed on every redraw.
        BackText.Dispose()
        bokuFont.Dispose()
        strf.Dispose()

    End Sub

End Class
