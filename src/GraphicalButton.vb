''' <summary>
''' Draws a button inside a single picture-box control named Display and works in one of three modes
''' fixed at construction. Animation mode cycles pre-blended fade frames on a timer while the mouse
''' is over it. Toggle mode draws a tinted patch of a shared background with a two-state icon and
''' caption. Hover mode swaps between two sprite cut-outs, using pixel alpha to decide whether the
''' pointer is on the shape. All state lives in one nested _state value. Each mode needs its own
''' loader (BuildFadeFrames, SetText or LoadFrames) to run after the four-argument constructor and
''' before any mouse input arrives.
''' </summary>
Public Class GraphicalButton
    ''' <summary>
    ''' The mode chooses which loader applies, which property setters redraw, and how the click,
    ''' mouse and timer handlers respond.
    ''' </summary>
    Public Enum ButtonMode
        Animation = 1 '通常ボタン
        Toggle = 2 'チェックボタン
        Hover = 3 'スイッチボタン
    End Enum

    Public Delegate Sub ClickHandler()
    Public Delegate Sub ResetHandler()
    Public Delegate Sub FrameCompletedHandler()
    Public Delegate Sub HoverHandler(ByVal msg As String)
    Public Delegate Sub ClickEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Delegate Sub SoundHandler(ByVal SoundName As String)
    Public Delegate Sub MessageHandler(ByVal msg As String)

    ''' <summary>
    ''' Tint and Opacity control the colour wash that UpdateButton paints over the background patch.
    ''' Opacity is a 0–100 percentage.
    ''' </summary>
    Private Structure BackdropLayer
        Dim Background As Bitmap
        Dim Tint As Color
        Dim Opacity As Integer
    End Structure

    ''' <summary>
    ''' _frames(0) is the resting image. The timer only cycles indices from 1 upward, and
    ''' mouse-leave shows frame 0 again.
    ''' </summary>
    Private Structure AnimationState
        Dim _frames() As Bitmap
        Dim _frameCount As Integer
        Dim _frameIndex As Integer
        Dim _forward As Boolean
        Dim _loopCount As Integer
        Dim _frameInterval As Integer
    End Structure

    Private Structure TextStyle
        Dim _fontSize As Integer
        Dim _textColor As Color
        Dim _format As StringFormat
        Dim _text As String
        Dim _bold As Boolean
        Dim _toggled As Boolean
        Dim _locked As Boolean
        Dim _image As Bitmap
        Dim _borderColor As Color
        Dim _borderWidth As Integer
        Dim _autoSize As Boolean
        Dim _textOffset As Integer
    End Structure

    ''' <summary>
    ''' _overlayOn is cut from normalImage and shown while not hovered. _overlayOff is cut from
    ''' hoverImage and shown while hovered. _message carries the key passed to LoadFrames.
    ''' </summary>
    Private Structure OverlayState
        Dim _overlayOn As Bitmap
        Dim _overlayOff As Bitmap
        Dim _hovered As Boolean
        Dim _spareA As Integer
        Dim _spareB As Integer
        Dim _spareC As Integer
        Dim _spareD As Integer
        Dim _message As String
    End Structure

    Private Structure ButtonState
        Dim _layer As BackdropLayer
        Dim _animation As AnimationState 'ImageFrame
        Dim _style As TextStyle
        Dim _overlay As OverlayState 'SwitchButton用
        Dim _enabled As Boolean
        Dim _currentImage As Image
        Dim _mode As ButtonMode
        Dim _reserved As Integer
    End Structure

    ''' <summary>
    ''' ButtonState is a structure, so setters assign through the full _state path. A copy of _state
    ''' or of one of its parts would be changed on its own and leave the button untouched.
    ''' </summary>
    Private _state As ButtonState

    Public Event Clicked As ClickHandler
    Public Event Reset As ResetHandler
    Public Event FrameCompleted As FrameCompletedHandler
    Public Event HoverEntered As HoverHandler
    Public Event ToggleChanged As ClickEventHandler
    Public Event SoundRequested As SoundHandler
    Public Event MessageRaised As MessageHandler

    Public ReadOnly Property CurrentImage As Bitmap
        Get
            Return CType(Display.Image, Bitmap)
        End Get
    End Property

    Public Property FontSize As Integer
        Get
            Return _state._style._fontSize
        End Get
        Set(value As Integer)
            _state._style._fontSize = value
            ' This setter, like most style setters, redraws only when a background has been loaded
            ' and the mode is Toggle. In the other modes it just stores the value for later use.
            If _state._currentImage Is Nothing = False AndAlso _state._mode = ButtonMode.Toggle Then UpdateButton(False)
        End Set
    End Property

    Public Property OverlayColor As Color
        Get
            Return _state._layer.Tint
        End Get
        Set(value As Color)
            _state._layer.Tint = value
            If _state._currentImage Is Nothing = False AndAlso _state._mode = ButtonMode.Toggle Then UpdateButton(False)
        End Set
    End Property

    Public Property OverlayAlpha As Integer
        Get
            Return _state._layer.Opacity
        End Get
        Set(value As Integer)
            _state._layer.Opacity = value
            If _state._currentImage Is Nothing = False AndAlso _state._mode = ButtonMode.Toggle Then UpdateButton(False)
        End Set
    End Property

    Public Shadows Property Text As String
        Get
            Return _state._style._text
        End Get
        Set(value As String)
            _state._style._text = value
            ' Nothing is measured or redrawn until a loader has set _currentImage.
            If _state._currentImage Is Nothing = False Then
                If _state._style._autoSize = True Then
                    Dim wk_grp As Graphics = Display.CreateGraphics()
                    Dim wk_font As New Font(Me.Font.Name, _state._style._fontSize)
                    ' The text is measured in the regular style with a 1000-pixel layout width,
                    ' and the control width becomes the icon column (_textOffset) plus the text
                    ' width. For example, offset 14 and width 60.4 give CInt(74.4) = 74.
                    Dim w As Single = wk_grp.MeasureString(_state._style._text, wk_font, 1000, _state._style._format).Width
                    Me.Size = New Size(CInt(_state._style._textOffset + w), Me.Size.Height)

                    wk_grp.Dispose()
                    wk_font.Dispose()
                End If
                If _state._mode = ButtonMode.Toggle Then UpdateButton(False)
            End If
        End Set
    End Property

    Public Property Toggled As Boolean
        Get
            Return _state._style._toggled
        End Get
        Set(value As Boolean)
            _state._style._toggled = value
            If _state._currentImage Is Nothing = False AndAlso _state._mode = ButtonMode.Toggle Then UpdateButton(False)
        End Set
    End Property

    Public Property Bold As Boolean
        Get
            Return _state._style._bold
        End Get
        Set(value As Boolean)
            _state._style._bold = value
            If _state._currentImage Is Nothing = False AndAlso _state._mode = ButtonMode.Toggle Then UpdateButton(False)
        End Set
    End Property

    ''' <summary>
    ''' Locked is read only in Toggle-mode clicks, where it stops a toggled-on button from being
    ''' switched off again.
    ''' </summary>
    Public Property Locked As Boolean
        Get
            Return _state._style._locked
        End Get
        Set(value As Boolean)
            _state._style._locked = value
        End Set
    End Property

    Public Property BorderWidth As Integer
        Get
            Return _state._style._borderWidth
        End Get
        Set(value As Integer)
            _state._style._borderWidth = value
        End Set
    End Property

    Public Property TextOffset As Integer
        Get
            Return _state._style._textOffset
        End Get
        Set(value As Integer)
            _state._style._textOffset = value
            ' Unlike the other style setters, this one redraws whenever a background is loaded,
            ' whatever the mode.
            If _state._currentImage Is Nothing = False Then UpdateButton(False)
        End Set
    End Property

    Public Property TextColor As Color
        Get
            Return _state._style._textColor
        End Get
        Set(value As Color)
            _state._style._textColor = value
            If _state._currentImage Is Nothing = False AndAlso _state._mode = ButtonMode.Toggle Then UpdateButton(False)
        End Set
    End Property

    Public Property BorderColor As Color
        Get
            Return _state._style._borderColor
        End Get
        Set(value As Color)
            _state._style._borderColor = value
        End Set
    End Property

    Public Property LoopCount As Integer
        Get
            Return _state._animation._loopCount
        End Get
        Set(value As Integer)
            _state._animation._loopCount = value
        End Set
    End Property

    Public Property FrameInterval As Integer
        Get
            Return _state._animation._frameInterval
        End Get
        Set(value As Integer)
            _state._animation._frameInterval = value
            ' The timer interval is set straight away, so a new value takes effect even while the
            ' timer is running.
            AnimationTimer.Interval = value
        End Set
    End Property

    ''' <summary>
    ''' This shadows the base member. It only gates the click and mouse handlers and does not
    ''' disable the underlying control.
    ''' </summary>
    Public Shadows Property Enabled As Boolean
        Get
            Return _state._enabled
        End Get
        Set(value As Boolean)
            _state._enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Tint, opacity, text, border and animation defaults are set here. Mode, background and tag
    ''' are left as they are, so the constructor can set those before calling it.
    ''' </summary>
    Private Sub InitValue()
        'Frame
        _state._layer.Tint = Color.Black
        _state._layer.Opacity = 50
        'Text
        _state._style._fontSize = 11
        _state._style._textColor = Color.White
        _state._style._format = New StringFormat()
        _state._style._format.Alignment = StringAlignment.Near
        _state._style._format.LineAlignment = StringAlignment.Center
        _state._style._bold = False
        _state._style._locked = False
        _state._style._borderColor = Color.Gold
        _state._style._borderWidth = 1
        _state._style._autoSize = True
        _state._style._toggled = False
        _state._style._textOffset = 14
        'ImageFrame
        _state._animation._frameIndex = 1
        _state._animation._forward = True
        _state._animation._loopCount = 0
        _state._animation._frameInterval = 200
        'SwitchButton
        _state._overlay._hovered = False
        '全般
        _state._enabled = True
        _state._reserved = 0
    End Sub

    ''' <summary>
    ''' This constructor only builds the designer components. It does not allocate the images or
    ''' call InitValue, so a loader run after it works on unset defaults.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal position As Point, ByVal buttonSize As Size, ByVal style As ButtonMode, Optional ByVal tagValue As Integer = 0)
        InitializeComponent()
        Me.Location = position
        Me.Size = buttonSize
        ' Display gets a blank bitmap the size of the control, so CurrentImage has something to
        ' return before any loader runs.
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)

        _state._layer.Background = New Bitmap(Me.Size.Width, Me.Size.Height)
        _state._mode = style
        Display.Tag = tagValue
        ' InitValue runs last but does not touch _mode, Background or Tag, so the values set above
        ' survive it.
        InitValue()
    End Sub


    '①マウスオーバーで画像が切り替わるボタンとして使用する
    '△background = 背景イメージの参照
    '△normalImage = 通常時の切り出し元イメージの参照
    '△hoverImage = マウスオーバー時の切り出し元イメージの参照
    '○frameWidth = 切り出し範囲の横幅
    '○frameHeight = 切り出し範囲の高さ
    '○cy = 使用する範囲の行
    '○cx = 使用する範囲の列
    '○SoundKey = クリック時などに通知するキー
    Public Sub LoadFrames(ByRef background As Image, ByRef normalImage As Bitmap, ByRef hoverImage As Bitmap, ByVal frameWidth As Integer, ByVal frameHeight As Integer, ByVal cy As Integer, ByVal cx As Integer, ByVal SoundKey As String)
        ' background is treated as parent-sized artwork. Change_SwitchButton cuts the patch under
        ' Me.Location out of it on each redraw.
        _state._currentImage = background
        _state._overlay._message = SoundKey

        ' The sprite cell sits at column cx and row cy of a grid of frameWidth × frameHeight
        ' cells. For example, cx=2, cy=1 with 32×32 cells copies the source rectangle (64, 32, 32,
        ' 32).
        _state._overlay._overlayOn = New Bitmap(frameWidth, frameHeight)
        Dim drwk1 As Graphics
        drwk1 = Graphics.FromImage(_state._overlay._overlayOn)
        Dim tmp1 As New Bitmap(normalImage)
        Dim wk1 As New Bitmap(background)
        drwk1.DrawImage(tmp1, 0, 0, New Rectangle(cx * frameWidth, cy * frameHeight, frameWidth, frameHeight), GraphicsUnit.Pixel)
        drwk1.Dispose()
        tmp1.Dispose()
        wk1.Dispose()

        ' The hover sprite uses the same cell coordinates, so both states line up on the same
        ' shape.
        _state._overlay._overlayOff = New Bitmap(frameWidth, frameHeight)
        Dim drwk2 As Graphics
        drwk2 = Graphics.FromImage(_state._overlay._overlayOff)
        Dim tmp2 As New Bitmap(hoverImage)
        drwk2.DrawImage(tmp2, 0, 0, New Rectangle(cx * frameWidth, cy * frameHeight, frameWidth, frameHeight), GraphicsUnit.Pixel)
        drwk2.Dispose()
        tmp2.Dispose()

        ' The not-hovered sprite is drawn straight away, because _hovered is False after
        ' InitValue.
        Me.Change_SwitchButton()
    End Sub


    '②固定された画像を使用する
    Public Sub SetText(ByRef background As Image, ByRef icon As Bitmap, ByVal caption As String, Optional ByVal initialToggled As Boolean = False, Optional ByVal fitToText As Boolean = True)
        _state._currentImage = background
        ' Opacity 0 suppresses the colour wash in UpdateButton, replacing the default of 50 set by
        ' InitValue. The OverlayAlpha setter can bring the wash back later.
        _state._layer.Opacity = 0
        _state._style._toggled = initialToggled
        _state._style._autoSize = fitToText
        _state._style._text = caption
        _state._style._image = icon

        ' Unlike the Text setter, this measurement honours Bold and adds one extra pixel to the
        ' width.
        If _state._style._autoSize Then
            Dim wk_grp As Graphics = Display.CreateGraphics()
            Dim wk_Style As FontStyle = FontStyle.Regular
            If _state._style._bold Then wk_Style = FontStyle.Bold

            Dim wk_font As New Font(Me.Font.Name, _state._style._fontSize, wk_Style)
            Dim w As Single = wk_grp.MeasureString(_state._style._text, wk_font, 1000, _state._style._format).Width
            Me.Size = New Size(CInt(_state._style._textOffset + w + 1), Me.Size.Height)

            wk_grp.Dispose()
            wk_font.Dispose()
        End If

        ' icon must hold two equal halves stacked vertically, because UpdateButton draws either
        ' the top or the bottom half depending on _toggled.
        UpdateButton(False)
    End Sub


    '③フェードするアニメーション用の画像を作成する
    Public Sub BuildFadeFrames(ByRef background As Image, ByRef frameStrip As Bitmap, ByVal frameCount As Integer, ByVal opacity As Integer, Optional ByVal forcePixelBlend As Boolean = False)

        _state._currentImage = background
        _state._layer.Opacity = opacity
        ' frameStrip is a vertical strip of frameCount images. Each image is exactly the control's
        ' size, with frame i starting at y = i × Height.
        _state._animation._frameCount = frameCount

        Dim ColorMatrix_working As New System.Drawing.Imaging.ColorMatrix()

        With ColorMatrix_working
            .Matrix00 = 1.0!
            .Matrix11 = 1.0!
            .Matrix22 = 1.0!
            ' Only the alpha row is scaled. Opacity 30 multiplies each strip pixel's alpha by 0.3
            ' as it is drawn over the background patch.
            .Matrix33 = CSng(opacity / 100)      '　α要素
            .Matrix44 = 1.0!
        End With

        Dim ImageAttributes_working As New System.Drawing.Imaging.ImageAttributes
        ImageAttributes_working.SetColorMatrix(ColorMatrix_working)

        Dim wk_bmp As New Bitmap(Me.Size.Width, Me.Size.Height)
        wk_bmp.SetResolution(frameStrip.HorizontalResolution, frameStrip.VerticalResolution)

        Dim wk_sud_bmp As Bitmap = New Bitmap(_state._currentImage)
        Dim wk_grp As Graphics = Graphics.FromImage(wk_bmp)
        ' The source rectangle is the control's own bounds, so the patch of background behind the
        ' button becomes the base of every frame.
        Dim wk_SrcRect As New Rectangle(Me.Location, Me.Size)


        wk_grp.DrawImage(wk_sud_bmp, 0, 0, wk_SrcRect, GraphicsUnit.Pixel)

        wk_grp.Dispose()
        wk_sud_bmp.Dispose()

        Dim wk_alpha As Single
        _state._animation._frames = New Bitmap(_state._animation._frameCount - 1) {}
        Dim destRect As New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        ' wk_alpha is the weight of the background in the per-pixel path. Opacity 30 gives 0.7 for
        ' the background and 0.3 for the strip, which matches the colour-matrix path.
        wk_alpha = CSng((100 - opacity) / 100)
        Dim ShadowColor As Color
        Dim i, j, k As Integer

        For i = 0 To _state._animation._frameCount - 1
            _state._animation._frames(i) = New Bitmap(Me.Size.Width, Me.Size.Height)
            _state._animation._frames(i).SetResolution(wk_bmp.HorizontalResolution, wk_bmp.VerticalResolution)
            ' On a 64-bit OS, unless forced otherwise, each frame is built with two GDI+ draws:
            ' the background patch, then the alpha-scaled strip slice.
            If forcePixelBlend = False AndAlso System.Environment.Is64BitOperatingSystem = True Then
                Dim DrawTo As Graphics = Graphics.FromImage(_state._animation._frames(i))
                DrawTo.DrawImage(wk_bmp, 0, 0, destRect, GraphicsUnit.Pixel)
                DrawTo.DrawImage(frameStrip, destRect, 0, i * Me.Size.Height, Me.Size.Width, Me.Size.Height, GraphicsUnit.Pixel, ImageAttributes_working)
                DrawTo.Dispose()
            End If

            ' Otherwise the frame is blended pixel by pixel with GetPixel and SetPixel. This is
            ' slower but gives the same result without ImageAttributes.
            If forcePixelBlend = True OrElse System.Environment.Is64BitOperatingSystem = False Then
                For j = 0 To _state._animation._frames(i).Width - 1
                    For k = 0 To _state._animation._frames(i).Height - 1
                        ' Each channel is bg × wk_alpha + strip × (1 − wk_alpha), truncated by
                        ' Fix, and alpha is forced to 255. For example, at opacity 30 a background
                        ' R of 200 and a strip R of 100 give 140 + 30 = 170.
                        ShadowColor = Color.FromArgb(255, CInt(Fix(wk_bmp.GetPixel(j, k).R * wk_alpha + frameStrip.GetPixel(j, Me.Size.Height * i + k).R * (1 - wk_alpha))), CInt(Fix(wk_bmp.GetPixel(j, k).G * wk_alpha + frameStrip.GetPixel(j, Me.Size.Height * i + k).G * (1 - wk_alpha))), CInt(Fix(wk_bmp.GetPixel(j, k).B * wk_alpha + frameStrip.GetPixel(j, Me.Size.Height * i + k).B * (1 - wk_alpha))))

                        _state._animation._frames(i).SetPixel(j, k, ShadowColor)
                    Next
                Next
            End If

        Next
        ' Frame 0 becomes the resting image shown until the pointer moves over the button.
        Display.Image = _state._animation._frames(0)
        Display.Refresh()
        wk_bmp.Dispose()
    End Sub

    '②ボタンの状態を変更
    Private Sub UpdateButton(ByVal MouseOver As Boolean)

        ' Toggle mode is redrawn from scratch each time: background patch, optional tint, icon
        ' half, caption, and a border when MouseOver is True.
        Dim before_image As Bitmap = New Bitmap(_state._currentImage)
        Dim wk_bmp As Bitmap = New Bitmap(Me.Size.Width, Me.Size.Height)
        Dim wk_grp As Graphics = Graphics.FromImage(wk_bmp)
        ' The background is read at the control's location, so moving the control changes which
        ' part of the background appears behind it.
        wk_grp.DrawImage(before_image, 0, 0, New Rectangle(Me.Location, Me.Size), GraphicsUnit.Pixel)

        '色の重ね合わせ
        If _state._layer.Opacity > 0 Then CommonUtils.OverlayColorOnGraphics(wk_grp, New Point(0, 0), Me.Size, _state._layer.Tint, _state._layer.Opacity)


        '文字の描画

        Dim wk_strtfont As Font
        ' A fresh font is built on each call from the control's font name and the stored size and
        ' bold flag, and it is disposed at the end.
        If _state._style._bold = False Then
            wk_strtfont = New Font(Me.Font.Name, _state._style._fontSize)
        Else
            wk_strtfont = New Font(Me.Font.Name, _state._style._fontSize, FontStyle.Bold)
        End If

        ' The icon is centred horizontally in the _textOffset column. For example, offset 14 and
        ' icon width 10 give w = 2. A negative result is clamped to 0.
        Dim w As Integer = (_state._style._textOffset - _state._style._image.Width) \ 2
        ' Integer division binds tighter than subtraction, so this centres one half of the icon
        ' vertically. A 24-pixel-high control and a 16-pixel icon give (24 − 8) \ 2 = 8.
        Dim h As Integer = (Me.Size.Height - _state._style._image.Height \ 2) \ 2
        If w < 0 Then w = 0
        If h < 0 Then h = 0
        Dim strtbrush As New SolidBrush(_state._style._textColor)
        ' The caption fills the rest of the width to the right of the icon column. Vertical
        ' centring comes from the LineAlignment set in InitValue.
        Dim StringRectangle As New RectangleF(_state._style._textOffset, 0, Me.Size.Width - _state._style._textOffset, Me.Size.Height)


        'トグル状態に応じて画像の上半分か下半分を描画する
        If _state._style._toggled = False Then
            wk_grp.DrawImage(_state._style._image, w, h, New Rectangle(0, 0, _state._style._image.Width, _state._style._image.Height \ 2), GraphicsUnit.Pixel)
        Else
            wk_grp.DrawImage(_state._style._image, w, h, New Rectangle(0, _state._style._image.Height \ 2, _state._style._image.Width, _state._style._image.Height \ 2), GraphicsUnit.Pixel)
        End If

        wk_grp.DrawString(_state._style._text, wk_strtfont, strtbrush, StringRectangle, _state._style._format)

        '枠線の描画
        If MouseOver = True Then
            Dim wk_penn As New Pen(_state._style._borderColor, _state._style._borderWidth)
            ' Width and height are reduced by the pen width so the stroke stays inside the bitmap.
            ' A 1-pixel pen on an 80×24 control draws an 79×23 rectangle.
            wk_grp.DrawRectangle(wk_penn, 0, 0, Me.Size.Width - _state._style._borderWidth, Me.Size.Height - _state._style._borderWidth)
            wk_penn.Dispose()
        End If

        ' The old Display image is replaced without being disposed here, and the new bitmap stays
        ' owned by Display.
        Display.Image = wk_bmp


        strtbrush.Dispose()
        wk_strtfont.Dispose()
        wk_grp.Dispose()
        before_image.Dispose()
    End Sub

    ''' <summary>
    ''' The hover button is recomposed from the background patch plus one of the two sprite
    ''' cut-outs. _hovered picks which one is drawn.
    ''' </summary>
    Private Sub Change_SwitchButton()
        Dim before_image As Bitmap = New Bitmap(_state._currentImage)
        Dim wk_bmp As Bitmap = New Bitmap(Me.Size.Width, Me.Size.Height)
        Dim grp As Graphics = Graphics.FromImage(wk_bmp)
        grp.DrawImage(before_image, 0, 0, New Rectangle(Me.Location, Me.Size), GraphicsUnit.Pixel)
        If _state._overlay._hovered = False Then
            grp.DrawImage(_state._overlay._overlayOn, 0, 0, New Rectangle(0, 0, _state._overlay._overlayOn.Width, _state._overlay._overlayOn.Height), GraphicsUnit.Pixel)
        Else
            grp.DrawImage(_state._overlay._overlayOff, 0, 0, New Rectangle(0, 0, _state._overlay._overlayOff.Width, _state._overlay._overlayOff.Height), GraphicsUnit.Pixel)
        End If

        grp.Dispose()
        before_image.Dispose()
        Display.Image = wk_bmp
        Display.Refresh()
    End Sub


    ''' <summary>
    ''' Disabled buttons ignore clicks. Otherwise the mode decides which events are raised.
    ''' </summary>
    Private Sub Display_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Display.Click
        If _state._enabled = False Then Exit Sub

        Select Case _state._mode
            Case ButtonMode.Animation
                RaiseEvent Clicked()
            Case ButtonMode.Toggle
                ' A locked button that is already toggled on ignores the click, so it can be
                ' turned on but not off by the user.
                If _state._style._locked AndAlso _state._style._toggled Then Exit Sub
                _state._style._toggled = Not _state._style._toggled
                ' The button is redrawn with the border, since a click implies the pointer is over
                ' it. Clicked and then ToggleChanged fire after the new state is visible.
                UpdateButton(True)
                RaiseEvent Clicked()
                RaiseEvent ToggleChanged(sender, e)
            Case ButtonMode.Hover
                ' Hover-mode clicks report the key given to LoadFrames rather than raising
                ' Clicked.
                RaiseEvent MessageRaised(_state._overlay._message)
        End Select
    End Sub

    '①Mouseに関するイベント

    '
    Private Sub Display_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles Display.MouseEnter
        ' On entry a Toggle button gains its border, and every mode reports the stored key, which
        ' is Nothing unless LoadFrames set it.
        If _state._enabled = False Then Exit Sub
        If _state._mode = ButtonMode.Toggle Then UpdateButton(True)
        RaiseEvent HoverEntered(_state._overlay._message)
    End Sub
    '
    Private Sub Display_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Display.MouseLeave
        ' Animation mode stops the timer and resets the ping-pong to index 1 going forward, so the
        ' next hover restarts from the first moving frame. This happens even when the button is
        ' disabled.
        If _state._mode = ButtonMode.Animation Then
            AnimationTimer.Enabled = False
            _state._animation._frameIndex = 1
            _state._animation._forward = True
            Display.Image = _state._animation._frames(0)
        ElseIf _state._mode = ButtonMode.Hover Then
            ' In Hover and Toggle modes a disabled button keeps its current look and skips
            ' FrameCompleted.
            If _state._enabled = False Then Exit Sub
            _state._overlay._hovered = False
            Change_SwitchButton()
        ElseIf _state._mode = ButtonMode.Toggle Then
            If _state._enabled = False Then Exit Sub
            UpdateButton(False)
            ' Clearing _hovered lets the next mouse move raise the Toggle-mode sound request
            ' again.
            _state._overlay._hovered = False
        End If
        RaiseEvent FrameCompleted()
    End Sub

    Private Sub Display_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Display.MouseMove
        If _state._enabled = False Then Exit Sub
        If _state._mode = ButtonMode.Animation Then
            ' The timer starts on movement, not on enter, and keeps running until MouseLeave.
            AnimationTimer.Enabled = True
        ElseIf _state._mode = ButtonMode.Hover Then
            ' Coordinates outside the Display bounds are dropped so that GetPixel is not called
            ' with an out-of-range position.
            If e.X < 0 Then Exit Sub
            If e.Y < 0 Then Exit Sub
            If e.X >= Display.Width Then Exit Sub
            If e.Y >= Display.Height Then Exit Sub
            If _state._overlay._hovered = False Then
                ' Hit-testing uses the sprite's alpha. The button becomes hovered only when the
                ' pointer is over a non-transparent pixel of the normal sprite, so transparent
                ' corners do not count.
                Dim wk_color As Color = _state._overlay._overlayOn.GetPixel(e.X, e.Y)

                If wk_color.A > 0 Then
                    If _state._overlay._hovered = False Then
                        _state._overlay._hovered = True
                        RaiseEvent SoundRequested("mousemove")
                        Change_SwitchButton()
                    End If
                End If
            Else
                ' While hovered, moving onto a fully transparent pixel of the hover sprite reverts
                ' the button without waiting for MouseLeave.
                Dim wk_color As Color = _state._overlay._overlayOff.GetPixel(e.X, e.Y)
                If wk_color.A = 0 Then
                    If _state._overlay._hovered = True Then
                        _state._overlay._hovered = False
                        Change_SwitchButton()
                    End If
                End If
            End If
        ElseIf _state._mode = ButtonMode.Toggle Then
            ' In Toggle mode the sound request fires once per visit, on the first move after
            ' entering.
            If _state._overlay._hovered = False Then
                RaiseEvent SoundRequested("mousemove")
                _state._overlay._hovered = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each tick first shows the current index, then advances it for the next tick.
    ''' </summary>
    Private Sub AnimationTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles AnimationTimer.Tick
        If _state._mode = ButtonMode.Animation Then
            Display.Image = _state._animation._frames(_state._animation._frameIndex)
            ' When loopCount is 0, the frames bounce back and forth between 1 and frameCount − 1.
            ' With 5 frames the ticks show 1, 2, 3, 4, 3, 2, 1, 2, 3 and so on, turning at 0 → 2
            ' and at 5 → 3.
            If _state._animation._loopCount = 0 Then
                If _state._animation._forward = False Then
                    _state._animation._frameIndex -= 1
                    If _state._animation._frameIndex = 0 Then
                        _state._animation._frameIndex = 2
                        _state._animation._forward = Not _state._animation._forward
                    End If
                Else
                    _state._animation._frameIndex += 1
                    If _state._animation._frameIndex >= _state._animation._frameCount Then
                        _state._animation._frameIndex = _state._animation._frameCount - 2
                        _state._animation._forward = Not _state._animation._forward
                    End If
                End If
            Else
                _state._animation._frameIndex += 1
                ' With any non-zero loopCount the frames wrap from the last back to 1. With 5
                ' frames this shows 1, 2, 3, 4, 1, 2 and so on, and frame 0 stays reserved for the
                ' rest state.
                If _state._animation._frameIndex >= _state._animation._frameCount Then _state._animation._frameIndex = 1
            End If
        End If
    End Sub
End Class
