''' <summary>
''' Renders a horizontal slider into the Display picture box on top of a source image, and turns
''' mouse, wheel and timer input into an integer value between Minimum and Maximum. All state lives
''' in the single Gr structure field: Range holds the value and its bounds, Thumb holds pixel
''' geometry and the current DragMode, and the other members hold drawing settings. LoadImage and
''' RedrawSlider run resizeImage, calcPos and DrawGraphicalImage in that order, because drawing
''' needs the track background and the pixel bounds first. Value changes raise ValueChanging, whose
''' handler may rewrite the value or veto the move by clearing its flag, and then IndexChanged;
''' PreviousValue holds the last drawn value, so a value that has not changed raises nothing.
''' </summary>
Public Class GraphicalSlider
    Public Delegate Sub ValueChangingHandler(ByRef Value As Integer, ByRef ValueFLG As Boolean)
    Public Delegate Sub DragEndedHandler()
    Public Delegate Sub IndexChangedHandler(Index As Integer, Value As Integer)

    ''' <summary>現在値（ByRef）とバリューがサムの移動を許可するか（ByRef）</summary>
    Public Event ValueChanging As ValueChangingHandler
    Public Event DragEnded As DragEndedHandler
    Public Event IndexChanged As IndexChangedHandler

    Public Property CurrentIndex() As Integer
        Get
            ' Index is only stored here and passed back through IndexChanged, so callers can tell
            ' several sliders apart in one handler.
            CurrentIndex = Gr.Index
        End Get
        Set(ByVal value As Integer)
            Gr.Index = value
        End Set
    End Property
    ''' <summary>設定した設定を基にイメージを返します。</summary>
    Public ReadOnly Property DisplayImage As Bitmap
        Get
            ' This returns the same bitmap that the drawing methods paint into, not a snapshot, so
            ' later redraws show up in the returned object.
            DisplayImage = Display.Image
        End Get
    End Property
    Public Property Value() As Integer
        Get
            Value = Gr.Range.Value
        End Get
        Set(ByVal newValue As Integer)
            ' The value is clamped after it is stored. With a range of 0 to 100, setting 130
            ' leaves 100.
            Gr.Range.Value = newValue
            If Gr.Range.Maximum < Gr.Range.Value Then
                Gr.Range.Value = Gr.Range.Maximum
            ElseIf Gr.Range.Minimum > Gr.Range.Value Then
                Gr.Range.Value = Gr.Range.Minimum
            End If
            If Gr.SourceImage Is Nothing = False Then
                ' Passing True forces ValueChanging and IndexChanged even when the value equals
                ' PreviousValue. Without a loaded image, only the value is stored and
                ' PreviousValue stays as it was.
                DrawGraphicalImage(True)
                Display.Refresh()
            End If
        End Set
    End Property
    Public WriteOnly Property MinimumValue() As Object
        Set(ByVal value As Object)
            ' The current value is pulled inside the new bound before the bound is stored.
            ' PreviousValue is set to match, so the next draw sees no change and raises no events
            ' for this adjustment. Nothing is redrawn here.
            If Gr.Range.Value < value Then
                Gr.Range.Value = value
                Gr.Range.PreviousValue = Gr.Range.Value
            End If
            Gr.Range.Minimum = value
        End Set
    End Property
    Public WriteOnly Property MaximumValue() As Object
        Set(ByVal value As Object)
            ' This mirrors MinimumValue for the upper bound: the value is lowered first and
            ' PreviousValue is kept equal to it.
            If Gr.Range.Value > value Then
                Gr.Range.Value = value
                Gr.Range.PreviousValue = Gr.Range.Value
            End If
            Gr.Range.Maximum = value
        End Set
    End Property
    Public Property Maximum() As Integer
        Get
            Maximum = Gr.Range.Maximum
        End Get
        Set(ByVal value As Integer)
            Gr.Range.Maximum = value
            ' A maximum below the minimum is pushed just above it. With Minimum 10, setting 5
            ' gives Maximum 11.
            If Gr.Range.Minimum > Gr.Range.Maximum Then
                Gr.Range.Maximum = Gr.Range.Minimum + 1
            End If
            If Gr.Range.Maximum < Gr.Range.Value Then
                Gr.Range.Value = Gr.Range.Maximum
            End If
            If Gr.SourceImage Is Nothing = False Then
                DrawGraphicalImage()
                Display.Refresh()
            End If
        End Set
    End Property
    Public Property Minimum() As Integer
        Get
            Minimum = Gr.Range.Minimum
        End Get
        Set(ByVal value As Integer)
            Gr.Range.Minimum = value
            ' A minimum above the maximum is pulled just below it. With Maximum 100, setting 150
            ' gives Minimum 99.
            If Gr.Range.Maximum < Gr.Range.Minimum Then
                Gr.Range.Minimum = Gr.Range.Maximum - 1
            End If
            If Gr.Range.Minimum > Gr.Range.Value Then
                Gr.Range.Value = Gr.Range.Minimum
            End If
            If Gr.SourceImage Is Nothing = False Then
                DrawGraphicalImage()
                Display.Refresh()
            End If
        End Set
    End Property

    ''' <summary>実値で現在の増減数</summary>
    Public Property LargeChange() As Integer
        Get
            LargeChange = Gr.Range.LargeChange
        End Get
        Set(ByVal value As Integer)
            ' This is the step used by changeValue when a press on the track moves toward the
            ' cursor. It takes effect on the next step without a redraw.
            Gr.Range.LargeChange = value
        End Set
    End Property
    ''' <summary>実値で現在の増減数</summary>
    Public Property SmallChange() As Integer
        Get
            SmallChange = Gr.Range.SmallChange
        End Get
        Set(ByVal value As Integer)
            ' This is the step used by the end-cap hover timer and by the mouse wheel.
            Gr.Range.SmallChange = value
        End Set
    End Property
    ''' <summary>現在の枠幅</summary>
    Public Property BorderWidth() As Integer
        Get
            BorderWidth = Gr.Border.Width
        End Get
        Set(ByVal value As Integer)
            ' calcPos reads this width, so thumb bounds and the frame move only after RedrawSlider
            ' or LoadImage recompute them.
            Gr.Border.Width = value
        End Set
    End Property
    ''' <summary>現在の枠色</summary>
    Public Property BorderColor() As Color
        Get
            BorderColor = Gr.Border.Color
        End Get
        Set(ByVal value As Color)
            Gr.Border.Color = value
        End Set
    End Property
    ''' <summary>現在のインナー色</summary>
    Public Property TrackColor() As Color
        Get
            TrackColor = Gr.Track.Color
        End Get
        Set(ByVal value As Color)
            ' The track color and padding are passed to resizeImage only, so a change appears
            ' after RedrawSlider or LoadImage.
            Gr.Track.Color = value
        End Set
    End Property
    ''' <summary>現在の外枠の間隔</summary>
    Public Property TrackPadding() As Integer
        Get
            TrackPadding = Gr.Track.Padding
        End Get
        Set(ByVal value As Integer)
            Gr.Track.Padding = value
        End Set
    End Property
    ''' <summary>現在の側面の太さ</summary>
    Public Property EndCapWidth() As Integer
        Get
            EndCapWidth = Gr.EndCaps.Width
        End Get
        Set(ByVal value As Integer)
            ' The end-cap width is part of LeftBound whenever ShowEndCaps is on, so RedrawSlider
            ' must run before the thumb range reflects a change.
            Gr.EndCaps.Width = value
        End Set
    End Property
    ''' <summary>現在のサムの幅</summary>
    Public Property ThumbWidth() As Integer
        Get
            ThumbWidth = Gr.Thumb.ThumbWidth
        End Get
        Set(ByVal value As Integer)
            ' The thumb width is used in both RightBound and TrackLength, and by the hit test in
            ' MouseDown, so call RedrawSlider after changing it.
            Gr.Thumb.ThumbWidth = value
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            IsActive = Gr.IsActive
        End Get
        Set(ByVal value As Boolean)
            ' When False, the click, mouse-down, move and mouse-up handlers return at once.
            ' MouseLeave and the wheel handler do not check this flag.
            Gr.IsActive = value
        End Set
    End Property
    Public Property ShowEndCaps() As Boolean
        Get
            ShowEndCaps = Gr.ShowEndCaps
        End Get
        Set(ByVal value As Boolean)
            ' This decides whether the end-cap widths count in LeftBound, whether arrows are
            ' drawn, and whether hovering at the ends starts timed stepping.
            Gr.ShowEndCaps = value
        End Set
    End Property

#Region "初期化・セットアッパー"
    ''' <summary>
    ''' These defaults are applied before any image is loaded. Nothing is drawn until LoadImage
    ''' supplies a source image.
    ''' </summary>
    Private Sub init()
        '初期設定
        Gr.Range.Maximum = 100
        Gr.Range.Minimum = 0
        Gr.Range.Value = 0
        Gr.Range.PreviousValue = 0
        Gr.Range.LargeChange = 10
        Gr.Range.SmallChange = 1
        Gr.Border.Color = Color.Gold
        Gr.Border.Width = 1
        Gr.Track.Color = Color.Black
        Gr.Track.Padding = 50
        Gr.EndCaps.Width = 20
        Gr.Thumb.ThumbWidth = 20
        Gr.IsActive = True
        Gr.ShowEndCaps = True
    End Sub
    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        ' The track bitmap receives the blended background from resizeImage and is copied first on
        ' every redraw.
        Gr.Track.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        init()
    End Sub

    ''' <summary>
    ''' Both constructors create the display and track bitmaps and apply the init defaults.
    ''' Those bitmaps keep the size at construction, and every drawing method writes into them.
    ''' </summary>
    Public Sub New(ByVal Location As Point, ByVal Size As Size)
        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Me.Location = Location
        ' The size is set before the bitmaps are created, so both bitmaps match the requested
        ' size.
        Me.Size = Size
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        Gr.Track.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        init()
    End Sub
    ''' <summary>
    ''' After the source image is set, the track background is built, the thumb bounds are computed
    ''' and the slider is drawn. Every later redraw depends on this order.
    ''' </summary>
    Public Sub LoadImage(ByRef value As Image)
        Gr.SourceImage = value
        resizeImage()
        calcPos()
        DrawGraphicalImage()
        Display.Refresh()
    End Sub
    Public Sub LoadImage(ByRef value As Image, ByVal start As Integer)
        ' The start value is stored before drawing, and DrawGraphicalImage clamps it to the range
        ' and raises events if it differs from PreviousValue.
        Gr.Range.Value = start
        Gr.SourceImage = value
        resizeImage()
        calcPos()
        DrawGraphicalImage()
        Display.Refresh()
    End Sub
    ''' <summary>
    ''' Call this after changing geometry or color settings, because those setters store values
    ''' without recomputing bounds or the background.
    ''' </summary>
    Public Sub RedrawSlider()
        resizeImage()
        calcPos()
        DrawGraphicalImage()
        Display.Refresh()
    End Sub
    ''' <summary>サムのイメージをセットする。</summary>
    Public Sub SetThumbImage(ByRef value As Bitmap)
        ' The image is used from the next draw on. DrawThumb copies only a ThumbWidth by (height
        ' minus border) region from its top-left corner.
        Gr.Thumb.CustomThumb = value
    End Sub

    Private Sub resizeImage()
        ' Gr.Track.Image is passed as the target together with the control's location, size, track
        ' color and padding, and the draw methods then copy that bitmap as the slider background.
        Call CommonUtils.BlendImageWithMatrix(Gr.SourceImage, Gr.Track.Image, Me.Location, Me.Size, Gr.Track.Color, Gr.Track.Padding)
    End Sub
    Private Sub calcPos()
        ' Example: a width of 200, end caps of 20, a border of 1 and a thumb of 20 give LeftBound
        ' 21, RightBound 158 and TrackLength 138.
        If Gr.ShowEndCaps Then
            Gr.Thumb.LeftBound = Gr.EndCaps.Width + Gr.Border.Width
        Else
            Gr.Thumb.LeftBound = Gr.Border.Width
        End If
        Gr.Thumb.RightBound = Me.Size.Width - Gr.Thumb.LeftBound - Gr.Thumb.ThumbWidth - Gr.Border.Width
        Gr.Thumb.TrackLength = Me.Size.Width - Gr.Thumb.LeftBound * 2 - Gr.Thumb.ThumbWidth
        ' The thumb is placed at the left bound here, and the following DrawGraphicalImage moves
        ' it to the position for the current value.
        Gr.Thumb.ThumbPosition = Gr.Thumb.LeftBound
    End Sub
#End Region
#Region "マウスクリック時"
    ''' <summary>
    ''' Handles dragging of a grabbed thumb. x is the cursor position, DragOffset keeps the grip
    ''' point fixed, and the thumb is drawn at the cursor minus that offset, not snapped to a value
    ''' step.
    ''' </summary>
    Private Sub calcSetValueEndPos(ByVal x As Integer)
        Dim flg As Boolean = True
        '超えている部分を引く（横太さ部分）
        x -= Gr.Thumb.LeftBound + Gr.Thumb.DragOffset
        'カーソル位置から＜仮＞値の算出
        Gr.Range.Value = Fix(x / (Gr.Thumb.TrackLength / (Gr.Range.Maximum - Gr.Range.Minimum + 1)))
        '実数値にするためMinを足す
        Gr.Range.Value = Gr.Range.Value + Gr.Range.Minimum
        '超えている部分を元に戻す
        x += Gr.Thumb.LeftBound
        '最大値より大きい場合最大値にする
        If Gr.Range.Value < Gr.Range.Minimum Then Gr.Range.Value = Gr.Range.Minimum
        If Gr.Range.Value > Gr.Range.Maximum Then Gr.Range.Value = Gr.Range.Maximum

        If Gr.Range.PreviousValue <> Gr.Range.Value Then
            ' IndexChanged is raised before the veto flag is read, so its listeners see the value
            ' even when it is then reset to PreviousValue.
            RaiseEvent ValueChanging(Gr.Range.Value, flg)
            RaiseEvent IndexChanged(Gr.Index, Gr.Range.Value)
            If flg = False Then
                ' A vetoed move returns without redrawing, so the thumb stays where it was last
                ' drawn.
                Gr.Range.Value = Gr.Range.PreviousValue
                Exit Sub
            End If
            ' At either end, the thumb snaps to the exact bound so it touches the end cap whatever
            ' the rounding.
            If Gr.Range.Value <= Gr.Range.Minimum Then
                x = Gr.Thumb.LeftBound
            ElseIf Gr.Range.Value >= Gr.Range.Maximum Then
                x = Gr.Thumb.RightBound
            End If
            Gr.Thumb.ThumbPosition = x

            Dim g As Graphics = Graphics.FromImage(Display.Image)
            Dim rect As Rectangle = New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
            g.DrawImage(Gr.Track.Image, 0, 0, rect, GraphicsUnit.Pixel)
            DrawFrame(g)
            DrawThumb(g, x)
            ' The end-cap hover outline is not redrawn on this path, unlike in DrawGraphicalImage.
            DrawBackthumb(g)

            g.Dispose()
            Gr.Range.PreviousValue = Gr.Range.Value

        End If
    End Sub
    ''' <summary>
    ''' Computes the thumb position from the value and repaints the whole slider: background, frame,
    ''' thumb, end arrows, then any hover outline. flg forces the change events even when the value
    ''' is unchanged.
    ''' </summary>
    Private Sub DrawGraphicalImage(Optional ByVal flg As Boolean = False)
        Dim flg2 As Boolean = True
        If Gr.Range.Value < Gr.Range.Minimum Then Gr.Range.Value = Gr.Range.Minimum
        If Gr.Range.Value > Gr.Range.Maximum Then Gr.Range.Value = Gr.Range.Maximum
        If Gr.Range.PreviousValue <> Gr.Range.Value OrElse flg Then
            RaiseEvent ValueChanging(Gr.Range.Value, flg2)
            RaiseEvent IndexChanged(Gr.Index, Gr.Range.Value)
        End If
        ' flg2 stays True when no event was raised, so an unchanged value still redraws.
        If flg2 = False Then
            Gr.Range.Value = Gr.Range.PreviousValue
            Exit Sub
        End If

        ' Example: TrackLength 138 over 0 to 100 gives about 1.366 pixels per step, so value 50
        ' lands at 68.3 + 21, truncated to 89. Value 100 uses RightBound, which is 158.
        Dim x As Integer = Fix(Gr.Thumb.TrackLength / (Gr.Range.Maximum - Gr.Range.Minimum + 1) * (Gr.Range.Value - Gr.Range.Minimum) + Gr.Thumb.LeftBound)
        If Gr.Range.Value = Gr.Range.Minimum Then
            x = Gr.Thumb.LeftBound
        ElseIf Gr.Range.Value = Gr.Range.Maximum Then
            x = Gr.Thumb.RightBound
        End If

        Dim g As Graphics = Graphics.FromImage(Display.Image)
        Dim rect As Rectangle = New Rectangle(0, 0, Me.Size.Width, Me.Size.Height)
        Gr.Thumb.ThumbPosition = x
        g.DrawImage(Gr.Track.Image, 0, 0, rect, GraphicsUnit.Pixel)
        DrawFrame(g)
        DrawThumb(g, x)
        DrawBackthumb(g)
        ClickOverThe_RemindDraw(g)

        g.Dispose()
        ' Recording the drawn value here is what stops the next call from raising events again for
        ' the same value.
        Gr.Range.PreviousValue = Gr.Range.Value
    End Sub
    Private Sub DrawThumb(ByRef g As Graphics, ByVal x As Integer)
        ' The source rectangle is ThumbWidth wide and the control height minus one border tall,
        ' and the thumb is drawn at y equal to the border width.
        Dim rect As Rectangle = New Rectangle(0, 0, Gr.Thumb.ThumbWidth, Me.Size.Height - Gr.Border.Width)
        If Gr.Thumb.CustomThumb Is Nothing Then
            ' Without a custom thumb, a plain gray bitmap is built and disposed on each draw.
            Dim w As New Bitmap(Gr.Thumb.ThumbWidth, Me.Size.Height - Gr.Border.Width * 2)
            Dim p As New SolidBrush(Color.Gray)
            Dim f As Graphics = Graphics.FromImage(w)
            Dim rect3 As Rectangle = New Rectangle(0, 0, w.Width, w.Height)
            f.FillRectangle(p, rect3)
            p.Dispose()
            f.Dispose()
            g.DrawImage(w, x, Gr.Border.Width, rect, GraphicsUnit.Pixel)
            w.Dispose()
        Else
            g.DrawImage(Gr.Thumb.CustomThumb, x, Gr.Border.Width, rect, GraphicsUnit.Pixel)
        End If

    End Sub
    'タンポイントの上でクリックされた場合スライドバーが動く
    Private Sub DrawBackthumb(ByRef g As Graphics)
        ' The end arrows are drawn only when end caps are shown, which matches the hover areas
        ' handled in MouseMove.
        If Gr.ShowEndCaps = False Then Exit Sub
        Dim rect As Rectangle
        Dim w, f As Bitmap
        Dim rect2 As Rectangle
        Dim p As SolidBrush
        Dim g2, g3 As Graphics
        Dim pts(2) As Point ' 結ぶ座標を表す配列を生成
        Dim pts2(2) As Point ' 結ぶ座標を表す配列を生成
        If Gr.EndCaps.Image Is Nothing Then

            ' Each arrow is drawn on a black-filled bitmap, and black is then made transparent, so
            ' only the white triangle reaches the slider.
            w = New Bitmap(Gr.EndCaps.Width, Me.Size.Height)
            f = New Bitmap(Gr.EndCaps.Width, Me.Size.Height)
            p = New SolidBrush(Color.Black)
            rect2 = New Rectangle(0, 0, w.Width, w.Height)
            g2 = Graphics.FromImage(w)
            g2.FillRectangle(p, rect2)

            ' Example: with end caps 20 wide and a height of 30, the left triangle is (4,15),
            ' (16,6), (16,24) and points left.
            pts(0) = New Point(Gr.EndCaps.Width \ 5, Me.Size.Height \ 2) '1点目の座標
            pts(1) = New Point((Gr.EndCaps.Width \ 5) * 4, Me.Size.Height \ 5) '2点目の座標
            pts(2) = New Point((Gr.EndCaps.Width \ 5) * 4, (Me.Size.Height \ 5) * 4) '3点目の座標
            g2.FillPolygon(Brushes.White, pts, Drawing2D.FillMode.Winding)

            g2.Dispose()
            w.MakeTransparent(Color.Black)
            g.DrawImage(w, 0, 0, rect2, GraphicsUnit.Pixel)

            w.Dispose()

            ' The right triangle uses the same fifths of the cell, mirrored so it points right,
            ' and is drawn at the right edge.
            pts2(0) = New Point(Gr.EndCaps.Width \ 5, Me.Size.Height \ 5) '1点目の座標
            pts2(1) = New Point(Gr.EndCaps.Width \ 5, (Me.Size.Height \ 5) * 4) '2点目の座標
            pts2(2) = New Point((Gr.EndCaps.Width \ 5) * 4, Me.Size.Height \ 2) '3点目の座標
            g3 = Graphics.FromImage(f)
            g3.FillRectangle(p, rect2)
            g3.FillPolygon(Brushes.White, pts2, Drawing2D.FillMode.Winding)
            g3.Dispose()
            p.Dispose()
            f.MakeTransparent(Color.Black)

            g.DrawImage(f, Me.Size.Width - Gr.EndCaps.Width, 0, rect2, GraphicsUnit.Pixel)

            f.Dispose()

        Else
            ' A custom end-cap image holds both caps side by side: the left half is drawn at the
            ' left end and the right half at the right end.
            rect = New Rectangle(0, 0, Gr.EndCaps.Image.Width \ 2, Gr.EndCaps.Image.Height)
            rect2 = New Rectangle(Gr.EndCaps.Image.Width \ 2, 0, Gr.EndCaps.Image.Width \ 2, Gr.EndCaps.Image.Height)
            ' When a half fits inside the cap area it is centered there. Otherwise it is drawn
            ' from the edges at full size.
            If Gr.EndCaps.Image.Width \ 2 <= Gr.EndCaps.Width AndAlso Gr.EndCaps.Image.Height <= Me.Size.Height Then
                g.DrawImage(Gr.EndCaps.Image, (Gr.EndCaps.Width - Gr.EndCaps.Image.Width \ 2) \ 2, (Me.Size.Height - Gr.EndCaps.Image.Height) \ 2, rect, GraphicsUnit.Pixel)
                g.DrawImage(Gr.EndCaps.Image, Me.Size.Width - Gr.EndCaps.Width + (Gr.EndCaps.Width - Gr.EndCaps.Image.Width \ 2) \ 2, (Me.Size.Height - Gr.EndCaps.Image.Height) \ 2, rect2, GraphicsUnit.Pixel)
            Else
                g.DrawImage(Gr.EndCaps.Image, 0, 0, rect, GraphicsUnit.Pixel)
                g.DrawImage(Gr.EndCaps.Image, Me.Size.Width - Gr.EndCaps.Image.Width \ 2, 0, rect2, GraphicsUnit.Pixel)
            End If
        End If
    End Sub
    ''' <summary>クリックされた位置から値を求める</summary>
    Private Function calcPosByvalue(ByVal x As Integer) As Integer
        '超えている部分を引く（横太さ部分）
        calcPosByvalue = Fix((x - Gr.Thumb.LeftBound) / (Gr.Thumb.TrackLength / (Gr.Range.Maximum - Gr.Range.Minimum + 1))) + Gr.Range.Minimum
    End Function
    ''' <summary>
    ''' Moves the value toward the target pos by at most LargeChange per call. The timer stays on
    ''' while the target is still further away, so ticks keep stepping until it is reached.
    ''' </summary>
    Private Sub changeValue(ByVal pos As Integer)

        If pos > Gr.Range.Value Then
            ' Example: value 20, LargeChange 10, pos 50 gives 30 with the timer left on. With pos
            ' 25 the value becomes 25 and the timer stops.
            If pos > Gr.Range.Value + Gr.Range.LargeChange Then
                Gr.Range.Value += Gr.Range.LargeChange
                AnimationTimer.Enabled = True
            Else
                Gr.Range.Value = pos
                AnimationTimer.Enabled = False
            End If
        Else
            ' A pos equal to the current value also lands here, and sets the value directly with
            ' the timer off.
            If pos > Gr.Range.Value - Gr.Range.LargeChange Then
                Gr.Range.Value = pos
                AnimationTimer.Enabled = False
            Else
                Gr.Range.Value -= Gr.Range.LargeChange
                AnimationTimer.Enabled = True
            End If
        End If

        DrawGraphicalImage()
    End Sub
    Private Sub DrawFrame(ByRef g As Graphics)
        If Gr.Border.Width > 0 Then
            Dim p As New Pen(Gr.Border.Color, Gr.Border.Width)
            ' The frame starts one border width left of LeftBound and spans the area between the
            ' end caps.
            g.DrawRectangle(p, Gr.Thumb.LeftBound - Gr.Border.Width, 0, Me.Size.Width - Gr.Thumb.LeftBound * 2, Me.Size.Height - Gr.Border.Width)
            p.Dispose()
        End If
    End Sub


#End Region
#Region "コントロールイベント"

    Private Sub Disp_Click(sender As Object, e As System.EventArgs) Handles Display.Click
        If Gr.IsActive = False Then Exit Sub
        ' SkipNextClick is set when the thumb is pressed and is cleared only here or on
        ' MouseLeave, so MouseMove keeps dragging the thumb until the click after release arrives.
        If Gr.SkipNextClick = True Then
            Gr.SkipNextClick = False
            Exit Sub
        End If
        '[スライドノブ] クリック
    End Sub

    Private Sub Disp_MouseDown(sender As Object, e As MouseEventArgs) Handles Display.MouseDown
        If Gr.IsActive = False Then Exit Sub
        '[スライドノブ] クリック中（移動中取得できない）
        If Gr.Thumb.ThumbPosition <= e.X AndAlso Gr.Thumb.ThumbPosition + Gr.Thumb.ThumbWidth >= e.X Then
            Gr.SkipNextClick = True
            ' This reduces to e.X minus ThumbPosition. For example, a thumb at 89 pressed at 95
            ' gives an offset of 6, which calcSetValueEndPos later subtracts.
            Gr.Thumb.DragOffset = e.X - Gr.Thumb.LeftBound - (Gr.Thumb.ThumbPosition - Gr.Thumb.LeftBound)
        Else
            ' A press while hovering over an end cap starts the timer, which then steps by
            ' SmallChange in the hover direction.
            If Gr.ShowEndCaps And Gr.Thumb.Mode <> DragMode.Dragging Then
                If Gr.Thumb.Mode = DragMode.LeftHover OrElse Gr.Thumb.Mode = DragMode.RightHover Then
                    AnimationTimer.Enabled = True
                End If
            End If
            If Gr.Thumb.Mode = DragMode.Dragging Then
                ' A press on the track outside the thumb moves the value toward the cursor by
                ' LargeChange steps.
                changeValue(calcPosByvalue(e.X))
            End If
        End If
        '[スライドノブ] クリックされた | Or多重クリック未取得

    End Sub


    Private Sub Disp_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Display.MouseLeave
        Dim paintFLG As Boolean = False
        ' A hover outline is only removed by a full redraw, so one is done only when a hover mode
        ' was active.
        If Gr.Thumb.Mode = DragMode.RightHover OrElse Gr.Thumb.Mode = DragMode.LeftHover Then
            paintFLG = True
        End If
        Gr.Thumb.Mode = DragMode.None
        If paintFLG Then
            DrawGraphicalImage()
            Display.Refresh()
        End If
        ' Leaving resets every drag, hover and timer state and raises DragEnded, even if no drag
        ' was in progress.
        Gr.SkipNextClick = False
        AnimationTimer.Enabled = False
        Gr.Thumb.DragOffset = 0
        Gr.IsPressed = False
        RaiseEvent DragEnded()
    End Sub
    Private Sub ClickOverThe_RemindDraw(ByRef g As Graphics)
        If Gr.Thumb.Mode = DragMode.LeftHover Then
            ' The outline width is the thumb width, not the end-cap width.
            Dim rect2 As Rectangle = New Rectangle(0, 0, Gr.Thumb.ThumbWidth - 1, Me.Size.Height - 1)
            Dim p As New Pen(Color.Aqua, 1)
            g.DrawRectangle(p, rect2)
            p.Dispose()
        ElseIf Gr.Thumb.Mode = DragMode.RightHover Then
            Dim rect2 As Rectangle = New Rectangle(Me.Size.Width - Gr.Thumb.ThumbWidth - 1, 0, Gr.Thumb.ThumbWidth, Me.Size.Height - 1)
            Dim p As New Pen(Color.Aqua, 1)
            g.DrawRectangle(p, rect2)
            p.Dispose()
        End If

    End Sub
    Private Sub Disp_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseMove
        ' Focus is taken on each move so the picture box receives MouseWheel events.
        Display.Focus()

        '[スライドバーの外の場合]     ・クリックダウンしてた場合連続スクロール | クリックしてない場合そのまま
        If Gr.IsActive = False Then Exit Sub
        ' IsPressed is set on any movement while active, whatever the button state, and it is the
        ' only gate on wheel input.
        Gr.IsPressed = True
        If Gr.SkipNextClick Then
            calcSetValueEndPos(e.X)
            Display.Refresh()
            '[スライドバーの内部の場合]    クリックダウンしてた場合スクロール | クリックしてない場合そのまま
        ElseIf Gr.ShowEndCaps Then
            If e.X < Gr.Thumb.LeftBound Then
                ' Returning early while the pointer is already in the same hover area avoids
                ' redrawing the outline on every move.
                If Gr.Thumb.Mode = DragMode.LeftHover Then
                    Exit Sub
                End If
                Gr.Thumb.Mode = DragMode.LeftHover
                Dim g As Graphics = Graphics.FromImage(Display.Image)

                ClickOverThe_RemindDraw(g)
                g.Dispose()
                Display.Refresh()
            ElseIf e.X > Gr.Thumb.RightBound + Gr.Thumb.ThumbWidth Then
                If Gr.Thumb.Mode = DragMode.RightHover Then
                    Exit Sub
                End If
                Gr.Thumb.Mode = DragMode.RightHover
                Dim g As Graphics = Graphics.FromImage(Display.Image)
                ClickOverThe_RemindDraw(g)
                g.Dispose()
                Display.Refresh()
            Else
                ' Between the end caps the mode becomes Dragging, which makes MouseDown and the
                ' timer treat presses as track clicks.
                Gr.Thumb.Mode = DragMode.Dragging
                DrawGraphicalImage()
                Display.Refresh()
            End If
            Display.Refresh()

        Else
            ' Without end caps, the whole width is treated as the track.
            Gr.Thumb.Mode = DragMode.Dragging

        End If
    End Sub
    Private Sub Disp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseUp
        If Gr.IsActive = False Then Exit Sub
        ' Stopping the timer ends repeated stepping, but SkipNextClick stays set until the Click
        ' event clears it.
        AnimationTimer.Enabled = False
        Gr.Thumb.DragOffset = 0
    End Sub
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnimationTimer.Tick
        If Gr.Thumb.Mode = DragMode.Dragging Then
            ' The timer reads the live cursor position, so stepping follows the pointer if it
            ' moves while the button is held.
            Dim p1 As Point = Display.PointToClient(Cursor.Position)
            changeValue(calcPosByvalue(p1.X))
        ElseIf Gr.Thumb.Mode = DragMode.LeftHover Then
            ' The value is stepped without a bound check here, and DrawGraphicalImage clamps it
            ' before drawing.
            Gr.Range.Value = Gr.Range.Value - Gr.Range.SmallChange
            DrawGraphicalImage()
        ElseIf Gr.Thumb.Mode = DragMode.RightHover Then
            Gr.Range.Value = Gr.Range.Value + Gr.Range.SmallChange
            DrawGraphicalImage()
        End If
        Display.Refresh()
    End Sub

    Private Sub Disp_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Display.MouseWheel
        ' Wheel input is ignored until the pointer has moved over the control, and also while the
        ' thumb is being dragged.
        If Gr.IsPressed = False Then Exit Sub
        '[スライドバーの外の場合]     ・クリックダウンしてた場合連続スクロール | クリックしてない場合そのまま
        '[スライドバーの内部の場合]    クリックダウンしてた場合スクロール | クリックしてない場合そのまま

        If Gr.SkipNextClick Then Exit Sub
        ' A negative delta, which means scrolling down, lowers the value by SmallChange. Any other
        ' delta, including zero, raises it.
        If e.Delta < 0 Then
            Gr.Range.Value -= Gr.Range.SmallChange
            DrawGraphicalImage()
        Else
            Gr.Range.Value += Gr.Range.SmallChange
            DrawGraphicalImage()
        End If
        Display.Refresh()
    End Sub


#End Region

    Private Structure BorderSettings
        Dim Color As Color
        Dim Width As Integer
    End Structure
    ''' <summary>
    ''' This holds thumb geometry in pixels along the control width. LeftBound and RightBound are
    ''' the extreme left-edge positions of the thumb, and TrackLength spreads the value steps across
    ''' that span.
    ''' </summary>
    Private Structure ThumbState
        Dim CustomThumb As Bitmap
        Dim LeftBound As Integer
        Dim RightBound As Integer
        Dim ThumbWidth As Integer
        Dim ThumbPosition As Integer
        Dim DragOffset As Integer
        Dim TrackLength As Integer
        Dim Mode As DragMode
    End Structure
    ''' <summary>
    ''' Because Gr is a field, nested assignments such as Gr.Range.Value change it in place. Copying
    ''' a member structure into a local variable and changing that copy would leave Gr unchanged.
    ''' </summary>
    Private Structure SliderState
        Dim Track As TrackSettings
        Dim Border As BorderSettings
        Dim Range As RangeSettings
        Dim EndCaps As EndCapSettings
        Dim Thumb As ThumbState
        Dim SourceImage As Image
        Dim IsActive As Boolean
        Dim ShowEndCaps As Boolean
        Dim SkipNextClick As Boolean
        Dim IsPressed As Boolean
        Dim Index As Integer
    End Structure
    Private Structure TrackSettings
        Dim Image As Bitmap
        Dim Color As Color
        Dim Padding As Integer
    End Structure
    ''' <summary>
    ''' Mode starts at 0, which is none of these members, until MouseLeave sets None. Every check
    ''' compares against a named member, so 0 behaves like None.
    ''' </summary>
    Private Enum DragMode
        None = 1
        LeftHover = 2
        RightHover = 3
        Dragging = 4
        Track = 5
    End Enum
    Private Structure RangeSettings
        Dim Value As Integer
        Dim Minimum As Integer
        Dim Maximum As Integer
        ''' <summary>
        ''' PreviousValue is the value at the last completed draw or veto, and it is the baseline
        ''' for deciding whether to raise the change events.
        ''' </summary>
        Dim PreviousValue As Integer
        Dim LargeChange As Integer
        Dim SmallChange As Integer
    End Structure
    Private Structure EndCapSettings
        Dim Image As Bitmap
        Dim Width As Integer
    End Structure
    ''' <summary>
    ''' All slider settings and interaction state live in this one field.
    ''' </summary>
    Dim Gr As SliderState
End Class
