' Draws an image-backed label that tints a source image with coloured layers for its states, and
' raises events in response to the mouse. SetImage stores the source image once and blends it into
' three same-size tinted bitmaps, plus a darkened one for the disabled look. Redraw rebuilds the
' tinted bitmaps and copies onto Display's image the one chosen by Enabled, IsPressed and
' IsToggled, then draws the border and the caption. All settings live in the single State
' structure, and the property setters redraw only after SetImage has stored an image. MouseMove
' sets IsPressed and raises its enter events once, until ResetPressed clears the flag; MouseUp
' raises the click events and updates the toggle.
Option Explicit On
Option Strict On

Public Class GraphicalLabel

#Region "イベント"

    ''' <summary>
    ''' The sound name passed is "move" from MouseMove and "click" from MouseUp.
    ''' </summary>
    Public Delegate Sub SoundHandler(ByVal SoundName As String)
    Public Delegate Sub MouseEnterHandler()
    Public Delegate Sub LeftClickHandler()
    Public Delegate Sub StateChangedHandler()
    Public Delegate Sub RightClickHandler()
    ''' <summary>
    ''' Receives the Index property's value when a left button is released.
    ''' </summary>
    Public Delegate Sub ItemClickHandler(ByVal Index As Integer)

    ''' <summary>
    ''' 効果音の再生を要求します。
    ''' </summary>
    Public Event SoundRequested As SoundHandler

    ''' <summary>
    ''' マウスポインタが要素上を通過した際に発生します。
    ''' </summary>
    Public Event MouseEntered As MouseEnterHandler

    ''' <summary>
    ''' クリックイベント(左クリックのみ)
    ''' </summary>
    Public Event LeftClicked As LeftClickHandler

    Public Event StateChanged As StateChangedHandler

    ''' <summary>
    ''' クリックイベント(右クリックのみ)
    ''' </summary>
    Public Event RightClicked As RightClickHandler

    ''' <summary>
    ''' クリックイベント(マウスボタンがあがったタイミングで発生します)
    ''' </summary>
    Public Event ItemClicked As ItemClickHandler

#End Region

    ''' <summary>
    ''' Returns the bitmap held by Display, the same object Redraw draws onto, so later redraws
    ''' change what the caller holds. The cast needs Display.Image to be a Bitmap, which the sized
    ''' constructor provides.
    ''' </summary>
    Public ReadOnly Property Snapshot() As Bitmap
        Get
            Return DirectCast(Display.Image, Bitmap)
        End Get
    End Property

    ''' <summary>
    ''' Kept only in State and has no effect on drawing; it is sent out through ItemClicked on a
    ''' left-button release.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return Me.State.Index
        End Get
        Set(ByVal Value As Integer)
            Me.State.Index = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' Centres the caption both ways; the TextAlignment property reads and writes through this
        ' StringFormat object.
        State.Caption.TextFormat = New StringFormat
        State.Caption.TextFormat.LineAlignment = StringAlignment.Center
        State.Caption.TextFormat.Alignment = StringAlignment.Center
    End Sub

    ''' <summary>
    ''' Only this constructor allocates the display and layer bitmaps at the given size and runs
    ''' Init, and SetImage and Redraw draw onto those bitmaps. The parameterless constructor leaves
    ''' State at its zero values apart from the text format.
    ''' </summary>
    Public Sub New(ByVal Location As Point, ByVal Size As Size)
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        Me.Location = Location
        Me.Size = Size

        'Displayのサイズもあわせる
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        State.HoverState.HoverImage = New Bitmap(Me.Size.Width, Me.Size.Height)
        State.PressedState.PressedImage = New Bitmap(Me.Size.Width, Me.Size.Height)
        State.NormalState.NormalImage = New Bitmap(Me.Size.Width, Me.Size.Height)
        State.Caption.PlainImage = New Bitmap(Me.Size.Width, Me.Size.Height)


        '初期化(Imageセット前にレイヤーを初期化しておく)
        Init()
    End Sub

    ''' <summary>
    ''' Fills the defaults: orange, blue and green tints at opacity 50, a 1-pixel gold border, gold
    ''' 9-point regular text, enabled, untoggled, with sound on.
    ''' </summary>
    Private Sub Init()
        State.HoverState.HoverColor = Color.Blue 'レイヤー色（初期値）
        State.HoverState.HoverOpacity = 50 'レイヤー透過度（初期値）

        State.NormalState.NormalColor = Color.Orange 'レイヤー色（初期値）
        State.NormalState.NormalOpacity = 50 'レイヤー透過度（初期値）

        State.PressedState.PressedColor = Color.Green 'レイヤー色（初期値）
        State.PressedState.PressedOpacity = 50 'レイヤー透過度（初期値）

        State.Caption.TextFormat = New StringFormat
        State.Caption.TextFormat.LineAlignment = StringAlignment.Center
        State.Caption.TextFormat.Alignment = StringAlignment.Center

        State.Caption.FontSize = 9 '文字列の大きさ
        State.Caption.Bold = False '文字が太字かどうか
        State.Caption.TextColor = Color.Gold '文字色

        State.Border.BorderWidth = 1   '枠の太さ（初期値）
        State.Border.BorderColor = Color.Gold '枠の色（初期値）

        State.IsToggled = False '選択状態
        State.Enabled = True '有効かどうか
        State.CanToggle = False 'クリックで選択状態を切り替えるかどうか
        State.SoundEnabled = True '効果音を要求するかどうか
        State.StaysPressed = False '選択状態を保持するかどうか
        State.IsPressed = False 'マウスが乗っているかどうか
    End Sub

#Region "レイヤー重ね合わせ処理"

    ''' <summary>
    ''' State is a field of structure type, which lets the setters assign nested members such as
    ''' State.Caption.Text in place. Read through a property, the structure would be a copy, and
    ''' those assignments would not compile.
    ''' </summary>
    Private State As LabelState

    Private Structure HoverState
        Public HoverColor As Color
        Public HoverImage As Bitmap
        Public HoverOpacity As Integer
    End Structure
    Private Structure Border
        Public BorderColor As Color
        Public BorderWidth As Integer
    End Structure
    Private Structure Caption
        Public Text As String
        Public TextColor As Color
        Public FontSize As Integer
        Public Bold As Boolean
        Public TextFormat As StringFormat
        Public PlainImage As Bitmap
    End Structure
    Private Structure LabelState
        Public NormalState As NormalState
        Public HoverState As HoverState
        Public Border As Border
        Public PressedState As PressedState
        Public Caption As Caption
        ''' <summary>
        ''' The source image given to SetImage; while it is Nothing, the setters only store values
        ''' and nothing is drawn.
        ''' </summary>
        Public CurrentImage As System.Drawing.Image '元の画像
        Public IsToggled As Boolean
        Public StaysPressed As Boolean
        Public CanToggle As Boolean
        Public SoundEnabled As Boolean
        Public Enabled As Boolean
        ''' <summary>
        ''' Set by the first MouseMove and cleared only by ResetPressed or Init; while set,
        ''' MakeAllLayer picks the PressedColor layer.
        ''' </summary>
        Public IsPressed As Boolean
        Public Index As Integer
    End Structure
    Private Structure NormalState
        Public NormalColor As Color
        Public NormalImage As Bitmap
        Public NormalOpacity As Integer
    End Structure
    Private Structure PressedState
        Public PressedColor As Color
        Public PressedImage As Bitmap
        Public PressedOpacity As Integer
    End Structure

    'レイヤー色
    Public Property NormalColor() As Color
        Get
            Return State.NormalState.NormalColor
        End Get
        Set(ByVal Value As Color)
            State.NormalState.NormalColor = Value
            '作った背景色レイヤーをコントロールの画像として保持している
            If Not State.CurrentImage Is Nothing Then
                Me.MakeLayerNormal()
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    'レイヤー透過度
    Public Property NormalOpacity() As Integer
        Get
            Return State.NormalState.NormalOpacity
        End Get
        Set(ByVal Value As Integer)
            State.NormalState.NormalOpacity = Value
            '作った背景色レイヤーをコントロールの画像として保持している
            If Not State.CurrentImage Is Nothing Then
                Me.MakeLayerNormal()
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    'マウスオーバーのレイヤー色
    Public Property HoverColor() As Color
        Get
            Return State.HoverState.HoverColor
        End Get
        Set(ByVal Value As Color)
            State.HoverState.HoverColor = Value
            '作った背景色レイヤーをコントロールの画像として保持している
            If Not State.CurrentImage Is Nothing Then
                Me.MakeLayerHover()
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    'マウスオーバーのレイヤー透過度
    Public Property HoverOpacity() As Integer
        Get
            Return State.HoverState.HoverOpacity
        End Get
        Set(ByVal Value As Integer)
            State.HoverState.HoverOpacity = Value
            '作った背景色レイヤーをコントロールの画像として保持している
            If Not State.CurrentImage Is Nothing Then
                Me.MakeLayerHover()
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    'クリック時のレイヤー色
    Public Property PressedColor() As Color
        Get
            Return State.PressedState.PressedColor
        End Get
        Set(ByVal Value As Color)
            State.PressedState.PressedColor = Value
            '作った背景色レイヤーをコントロールの画像として保持している
            If Not State.CurrentImage Is Nothing Then
                Me.MakeLayerPressed()
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    'クリック時のレイヤー透過度
    Public Property PressedOpacity() As Integer
        Get
            Return State.PressedState.PressedOpacity
        End Get
        Set(ByVal Value As Integer)
            State.PressedState.PressedOpacity = Value
            '作った背景色レイヤーをコントロールの画像として保持している
            If Not State.CurrentImage Is Nothing Then
                Me.MakeLayerPressed()
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '枠色
    Public Property BorderColor() As Color
        Get
            Return State.Border.BorderColor
        End Get
        Set(ByVal Value As Color)
            State.Border.BorderColor = Value
            If Not State.CurrentImage Is Nothing Then
                '枠色は単色なので「枠色レイヤー」を作る必要はない
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '枠の太さ
    Public Property BorderWidth() As Integer
        Get
            Return State.Border.BorderWidth
        End Get
        Set(ByVal Value As Integer)
            ' A width of 0 removes the border in MakeLayerFL and lets MakeLayerSTR use the full
            ' control area for the caption.
            State.Border.BorderWidth = Value
            If Not State.CurrentImage Is Nothing Then
                '枠色は単色なので「枠色レイヤー」を作る必要はない
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '文字
    Public Shadows Property Text() As String
        Get
            Return State.Caption.Text '文字
        End Get
        Set(ByVal Value As String)
            State.Caption.Text = Value '文字 
            If Not State.CurrentImage Is Nothing Then
                '文字色は単色なので「文字色レイヤー」を作る必要はない
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '文字の表示位置
    Public Property TextAlignment() As StringAlignment
        Get
            Return State.Caption.TextFormat.Alignment
        End Get
        Set(ByVal Value As StringAlignment)
            ' Changes the shared StringFormat object directly, so the new horizontal alignment
            ' applies at the next DrawString; LineAlignment stays centred.
            State.Caption.TextFormat.Alignment = Value
            If Not State.CurrentImage Is Nothing Then
                '文字色は単色なので「文字色レイヤー」を作る必要はない
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '文字の大きさ
    Public Property FontSize() As Integer
        Get
            Return State.Caption.FontSize
        End Get
        Set(ByVal Value As Integer)
            State.Caption.FontSize = Value '文字の大きさ
            If Not State.CurrentImage Is Nothing Then
                '文字色は単色なので「文字色レイヤー」を作る必要はない
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '文字が太字かどうか
    Public Property Bold() As Boolean
        Get
            Return State.Caption.Bold
        End Get
        Set(ByVal Value As Boolean)
            State.Caption.Bold = Value '文字が太字かどうか
            If Not State.CurrentImage Is Nothing Then
                '文字色は単色なので「文字色レイヤー」を作る必要はない
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '文字の色
    Public Property TextColor() As Color
        Get
            Return State.Caption.TextColor
        End Get
        Set(ByVal Value As Color)
            State.Caption.TextColor = Value '文字の色
            If Not State.CurrentImage Is Nothing Then
                '文字色は単色なので「文字色レイヤー」を作る必要はない
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '選択状態かどうか
    Public Property IsToggled() As Boolean
        Get
            Return State.IsToggled
        End Get
        Set(ByVal Value As Boolean)
            ' Setting the toggle from code redraws but raises no event; MouseUp changes it in the
            ' same field on clicks.
            State.IsToggled = Value
            If Not State.CurrentImage Is Nothing Then
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '有効かどうか
    Public Shadows Property Enabled() As Boolean
        Get
            Return State.Enabled
        End Get
        Set(ByVal Value As Boolean)
            State.Enabled = Value
            If Not State.CurrentImage Is Nothing Then
                Me.Redraw()
                Display.Refresh()
            End If
        End Set
    End Property

    '選択状態を保持するかどうか
    Public Property StaysPressed() As Boolean
        Get
            Return State.StaysPressed
        End Get
        Set(ByVal Value As Boolean)
            ' StaysPressed, CanToggle and SoundEnabled only steer MouseUp and MouseMove, so their
            ' setters store the value without redrawing.
            State.StaysPressed = Value
        End Set
    End Property

    'クリックで選択状態を切り替えるかどうか
    Public Property CanToggle() As Boolean
        Get
            Return State.CanToggle
        End Get
        Set(ByVal Value As Boolean)
            State.CanToggle = Value
        End Set
    End Property

    '効果音を要求するかどうか
    Public Property SoundEnabled() As Boolean
        Get
            Return State.SoundEnabled
        End Get
        Set(ByVal Value As Boolean)
            State.SoundEnabled = Value
        End Set
    End Property

    '画像をセットする
    Public Sub SetImage(ByRef img As System.Drawing.Image)
        ' Only the first image is taken; later calls do nothing, since nothing in this class sets
        ' CurrentImage back to Nothing.
        If State.CurrentImage Is Nothing Then '初期化済みなら無視
            '画像を保持
            State.CurrentImage = img

            'レイヤー作成・合成
            Me.MakeLayerHover()
            Me.MakeLayerPressed()
            Me.MakeLayerNormal()

            'ベース画像にコピーする
            Dim g As Graphics = Graphics.FromImage(Display.Image)
            ' Here the caption is drawn before the border, so a wide border paints over text near
            ' the edges; Redraw uses the opposite order.
            Me.MakeAllLayer(g)
            Me.MakeLayerSTR(g)
            Me.MakeLayerFL(g)

            '無効時のレイヤーを作る
            Dim loc As Point = Me.Location
            ' The control's Location and Size go into the blend through locals and are written
            ' back afterwards, so whatever the call leaves in loc and sz becomes the control's
            ' position and size.
            Dim sz As Size = Me.Size
            ' The disabled look is the source blended with black at opacity 50. It is built only
            ' here, so later Redraw calls reuse it unchanged even after colour changes.
            CommonUtils.BlendImageWithMatrix(State.CurrentImage, State.Caption.PlainImage, loc, sz, Color.Black, 50)
            Me.Size = sz
            Me.Location = loc
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Clears the pointer flag and redraws without the PressedColor layer, so the next MouseMove
    ''' again requests the "move" sound and raises MouseEntered.
    ''' </summary>
    Public Sub ResetPressed()
        State.IsPressed = False
        Redraw()
    End Sub

    ''' <summary>
    ''' Each call rebuilds all three tint layers from the source image, then draws the chosen layer,
    ''' the border and the caption onto Display's image, so any setter's change shows up here.
    ''' </summary>
    Public Sub Redraw()
        '作った背景色レイヤーをコントロールの画像として保持している
        Me.MakeLayerHover()
        Me.MakeLayerPressed()
        Me.MakeLayerNormal()

        Dim g As Graphics = Graphics.FromImage(Display.Image)
        Me.MakeAllLayer(g)
        Me.MakeLayerFL(g)
        Me.MakeLayerSTR(g)
        g.Dispose()

        Display.Refresh()
    End Sub

    'MouseOver用の「背景色レイヤー」を元画像にブレンドする。
    Private Sub MakeLayerHover()
        ' Uses the same write-back of Location and Size as SetImage. The three MakeLayer methods
        ' differ only in the colour, opacity and target bitmap they pass.
        Dim loc As Point = Me.Location
        Dim sz As Size = Me.Size
        CommonUtils.BlendImageWithMatrix(State.CurrentImage, State.HoverState.HoverImage, loc, sz, State.HoverState.HoverColor, State.HoverState.HoverOpacity)
        Me.Size = sz
        Me.Location = loc
    End Sub

    'クリック時に使用する「背景色レイヤー」を元画像にブレンドする。
    Private Sub MakeLayerPressed()
        Dim loc As Point = Me.Location
        Dim sz As Size = Me.Size
        CommonUtils.BlendImageWithMatrix(State.CurrentImage, State.PressedState.PressedImage, loc, sz, State.PressedState.PressedColor, State.PressedState.PressedOpacity)
        Me.Size = sz
        Me.Location = loc
    End Sub

    '「背景色レイヤー」を元画像にブレンドする。
    Private Sub MakeLayerNormal()
        Dim loc As Point = Me.Location
        Dim sz As Size = Me.Size
        CommonUtils.BlendImageWithMatrix(State.CurrentImage, State.NormalState.NormalImage, loc, sz, State.NormalState.NormalColor, State.NormalState.NormalOpacity)
        Me.Size = sz
        Me.Location = loc
    End Sub

    '「枠作成レイヤー」を作る
    Private Sub MakeLayerFL(ByRef g As Graphics)
        ' A pen of width w draws a rectangle from 0,0 sized Width-w by Height-w. For a 100x30
        ' control with w=1 that is 99x29, ending on the last pixel column and row of the bitmap.
        If State.Border.BorderWidth > 0 Then
            Dim p As New Pen(State.Border.BorderColor, State.Border.BorderWidth)
            g.DrawRectangle(p, 0, 0, Me.Size.Width - State.Border.BorderWidth, Me.Size.Height - State.Border.BorderWidth)
            p.Dispose()
        End If
    End Sub

    '「文字レイヤー」を作る
    Private Sub MakeLayerSTR(ByRef g As Graphics)
        ' In Visual Basic, comparing Nothing with "" gives True, so an unset caption also skips
        ' drawing.
        If State.Caption.Text = "" Then Return
        Dim fnt As Font
        If State.Caption.Bold = True Then
            ' The typeface comes from the control's own Font, and the size comes from FontSize in
            ' points.
            fnt = New Font(Me.Font.Name, State.Caption.FontSize, FontStyle.Bold)
        Else
            fnt = New Font(Me.Font.Name, State.Caption.FontSize)
        End If
        Dim block As SolidBrush
        ' The caption box starts at twice the border width and is shrunk by the same amount. With
        ' w=1 on a 100x30 control it is (2,2) sized 98x28, so its right and bottom edges meet the
        ' control's and the box is not centred.
        Dim rect As New RectangleF(State.Border.BorderWidth * 2, State.Border.BorderWidth * 2, Me.Size.Width - State.Border.BorderWidth * 2, Me.Size.Height - State.Border.BorderWidth * 2)
        block = New SolidBrush(State.Caption.TextColor)
        g.DrawString(State.Caption.Text, fnt, block, rect, State.Caption.TextFormat)
        fnt.Dispose()
        block.Dispose()
    End Sub

    '状態に応じて必要なレイヤーをコピーする。
    Private Sub MakeAllLayer(ByRef g As Graphics)
        ' The branches are checked in order. Disabled wins over everything; when not pressed, a
        ' toggled label shows the NormalColor layer and an untoggled one shows the HoverColor
        ' layer. The last branch, reached only with IsPressed set, shows the PressedColor layer
        ' whatever the toggle.
        Dim rect As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        If Not State.Enabled Then '無効時のパターン
            g.DrawImage(State.Caption.PlainImage, 0, 0, rect, GraphicsUnit.Pixel)
        ElseIf Not State.IsPressed AndAlso State.IsToggled Then '選択状態のパターン
            g.DrawImage(State.NormalState.NormalImage, 0, 0, rect, GraphicsUnit.Pixel)
        ElseIf Not State.IsPressed AndAlso Not State.IsToggled Then '非選択状態のパターン
            g.DrawImage(State.HoverState.HoverImage, 0, 0, rect, GraphicsUnit.Pixel)
        ElseIf State.IsPressed Then 'マウスが乗っているパターン
            g.DrawImage(State.PressedState.PressedImage, 0, 0, rect, GraphicsUnit.Pixel)
        End If
    End Sub

#End Region

#Region "動作処理"

    'マウス移動時の処理
    Private Sub Display_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseMove
        ' A disabled label ignores the pointer entirely and leaves IsPressed as it was.
        If Not State.Enabled Then Return
        '必要なら選択する。
        If Display.Visible Then
            ' Focus is taken on every pointer move, not only the first.
            Display.Focus()
        End If
        'まだ反応していなければ反応させる
        If State.IsPressed = False Then
            State.IsPressed = True
            '背景色の変化
            Redraw()
            '通過したときの音
            If State.SoundEnabled Then
                RaiseEvent SoundRequested("move")
            End If
            'イベントの呼び出し
            RaiseEvent MouseEntered()
        End If
    End Sub

    'マウスボタンがあがったときの処理
    Private Sub Display_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseUp
        If Not State.Enabled Then Return

        '選択状態を解除するかを判断する必要がある
        If State.CanToggle AndAlso State.StaysPressed AndAlso State.IsToggled AndAlso e.Button = Windows.Forms.MouseButtons.Left Then Return

        If e.Button = Windows.Forms.MouseButtons.Left Then
            'クリックされたときの音
            If State.SoundEnabled Then
                RaiseEvent SoundRequested("click")
            End If
            'メニュー番号を返す
            RaiseEvent LeftClicked()
            ' Both click events fire before the toggle update below, so handlers read the
            ' IsToggled value from before this click.
            RaiseEvent ItemClicked(State.Index)
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            If State.SoundEnabled Then
                RaiseEvent SoundRequested("click")
            End If
            RaiseEvent RightClicked()
        End If

        '選択状態の更新
        If Me.State.CanToggle AndAlso Me.State.StaysPressed AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            Me.State.IsToggled = True
        ElseIf Me.State.CanToggle AndAlso Not Me.State.StaysPressed AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            Me.State.IsToggled = Not Me.State.IsToggled
        End If
        ' Runs for any button that gets past the guards, including middle-button releases that
        ' raised no event.
        Redraw()
    End Sub

#End Region

End Class
