''' <summary>
''' Composes a blended background image with upward-scrolling credit text inside a Display picture
''' box. A golden border is drawn on top, and the scroll runs as a blocking frame loop that a click
''' on the display can stop.
''' </summary>
Public Class CreditsMovieControl
    ''' <summary>
    ''' Signature of ScrollFinished. The event is raised once per ScrollText call, both when the
    ''' text has fully scrolled out and when a click stops it early.
    ''' </summary>
    Public Delegate Sub ScrollCompletedHandler()
    Private Structure PenStyle            'テキスト縁取り
        Public LineColor As Color
        Public LineWidth As Integer
    End Structure
    Private Structure TextStyle            'テキスト里塗り
        Public Canvas As Bitmap
        Public BackColor As Color
        Public Blend As Integer
        Public FontSize As Integer
        Public ForeColor As Color
        Public Bold As Boolean
    End Structure
    Private Structure RenderSettings
        Public Text As TextStyle
        Public Outline As PenStyle
        Public SourceImage As Image
    End Structure
    ''' <summary>
    ''' Holds all drawing state shared by the methods. Text.Canvas keeps the blended background so
    ''' every scroll frame can repaint it before drawing the text.
    ''' </summary>
    Private settings As RenderSettings
    ''' <summary>
    ''' Set to true while the ScrollText frame loop runs. The Display click handler clears it so the
    ''' loop exits at its next check.
    ''' </summary>
    Private scrolling As Boolean
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' This constructor creates Display.Image and the background canvas at the control's size and
    ''' applies the defaults. DrawSourceImage and ScrollText both draw into those two bitmaps.
    ''' </summary>
    Public Sub New(ByVal location As Point, ByVal size As Size)
        InitializeComponent()
        Me.Location = location
        Me.Size = size
        Display.Image = New Bitmap(Me.Size.Width, Me.Size.Height)
        settings.Text.Canvas = New Bitmap(Me.Size.Width, Me.Size.Height)
        InitializeDefaults()
    End Sub
    Public Event ScrollFinished As ScrollCompletedHandler
    ''' <summary>
    ''' Blends the image into the background canvas using the back colour and blend amount, then
    ''' shows the canvas with the border. Call this before ScrollText, because each scroll frame
    ''' repaints this canvas.
    ''' </summary>
    Public Sub DrawSourceImage(ByVal image As Image)
        settings.SourceImage = image
        CommonUtils.BlendImageWithMatrix(settings.SourceImage, settings.Text.Canvas, Location, Size, settings.Text.BackColor, settings.Text.Blend)
        Dim g As Graphics = Graphics.FromImage(Display.Image)
        g.DrawImage(settings.Text.Canvas, 0, 0, New Rectangle(0, 0, Size.Width, Size.Height), GraphicsUnit.Pixel)
        CommonUtils.DrawBorder(g, Size.Width, Size.Height, settings.Outline.LineWidth, settings.Outline.LineColor)
        g.Dispose()
        Display.Refresh()
    End Sub
    ''' <summary>
    ''' Draws the text left-aligned and vertically centred in the rectangle, using the control's
    ''' font name at the configured size. The font and brush are released afterwards.
    ''' </summary>
    Private Sub DrawText(ByRef g As Graphics, ByRef layoutRect As RectangleF, ByVal text As String, ByVal color As Color)
        Dim textFont As Font = New Font(Font.Name, settings.Text.FontSize)
        Dim brush As SolidBrush = New SolidBrush(color)
        Dim format As New StringFormat
        format.Alignment = StringAlignment.Near
        format.LineAlignment = StringAlignment.Center
        g.DrawString(text, textFont, brush, layoutRect, format)
        textFont.Dispose()
        brush.Dispose()
    End Sub
    ''' <summary>
    ''' Measures the whole string as one character range, so regions(0) is the only region returned.
    ''' The layout box is fixed at 500 by 100.
    ''' </summary>
    Private Function MeasureTextWidth(ByRef g As Graphics, ByRef textFont As Font, ByVal text As String) As Single
        Dim ranges As CharacterRange() = New CharacterRange(0) {}
        ranges(0) = New CharacterRange(0, text.Length)
        Dim format As New StringFormat
        format.SetMeasurableCharacterRanges(ranges)
        Dim layout As New RectangleF(0, 0, 500, 100)
        Dim regions As Region() = g.MeasureCharacterRanges(text, textFont, layout, format)
        Dim bounds As RectangleF = regions(0).GetBounds(g)
        Return bounds.Width
    End Function
    ''' <summary>
    ''' Renders all text once into an off-screen bitmap, then moves it up one pixel per frame over
    ''' the background. The call blocks for interval milliseconds per frame, plus waitAfter at the
    ''' end.
    ''' </summary>
    Public Sub ScrollText(ByVal text As String, Optional ByVal interval As Double = 100, Optional ByVal waitAfter As Double = 0)
        ' Only CRLF pairs count as line breaks here; they are turned into null characters so Split
        ' yields one entry per line. The line count sizes the image: 3 lines with a 16-pixel font
        ' give (2 + 16) * 3 = 54 pixels.
        Dim joined As String = text.Replace(vbCrLf, vbNullChar)
        Dim lines As String() = joined.Split(vbNullChar)
        Dim brush As System.Drawing.SolidBrush
        Dim row As Integer
        Dim canvas As Graphics
        Dim textFont As Font
        If settings.Text.Bold = True Then
            textFont = New Font("MS UI Gothic", settings.Text.FontSize, FontStyle.Bold)
        Else
            textFont = New Font("MS UI Gothic", settings.Text.FontSize)
        End If
        Dim textImage As New Bitmap(Width, (2 + textFont.Height) * lines.Count)
        Dim textGraphics As Graphics = Graphics.FromImage(textImage)
        brush = New SolidBrush(Color.Black)
        ' Black fill followed by MakeTransparent(Black) leaves only the text pixels opaque when
        ' overlaid. As a result, text coloured pure black would also vanish.
        textGraphics.FillRectangle(Brushes.Black, New Rectangle(0, 0, textImage.Width, textImage.Height))
        brush.Dispose()
        CommonUtils.DrawColoredText(textGraphics, text, textFont, settings.Text.ForeColor, 2, 2)
        textImage.MakeTransparent(Color.Black)
        textGraphics.Dispose()
        Display.BackColor = Color.Black
        canvas = Graphics.FromImage(Display.Image)
        Dim visibleHeight As Integer = 0
        Dim destY As Integer = 0
        Dim srcY As Integer = 0
        Dim borderPen As New Pen(settings.Outline.LineColor, settings.Outline.LineWidth)
        scrolling = True
        ' row is the number of pixels scrolled so far, so the loop runs textImage.Height + 1
        ' frames.
        For row = 0 To textImage.Height
            ' Repainting the background first erases the text drawn in the previous frame.
            canvas.DrawImage(settings.Text.Canvas, 0, 0, New Rectangle(0, 0, Size.Width, Size.Height), GraphicsUnit.Pixel)
            ' Entry phase: the top of the text rises from the bottom edge. With a height of 160
            ' and row 50, text rows 0–49 are drawn at y 110.
            If row <= Size.Height Then
                visibleHeight = row
                destY = Size.Height - row
                srcY = 0
            Else
                ' Once the text top reaches the top edge, a full-height window slides down through
                ' the text image.
                visibleHeight = Size.Height
                destY = 0
                ' For example, with row 200 and a height of 160, copying starts at text row 40.
                srcY = row - visibleHeight
            End If
            canvas.DrawImage(textImage, 0, destY, New Rectangle(0, srcY, textImage.Width, visibleHeight), GraphicsUnit.Pixel)
            CommonUtils.DrawBorder(canvas, Size.Width, Size.Height, settings.Outline.LineWidth, settings.Outline.LineColor)
            Display.Refresh()
            System.Threading.Thread.Sleep(interval)
            ' DoEvents lets the Display click be handled during the loop, which stops the scroll
            ' after this frame.
            Application.DoEvents()
            If scrolling = False Then
                Exit For
            End If
        Next
        ' The flag is cleared before the final wait, so IsScrolling is already false during
        ' waitAfter.
        scrolling = False
        System.Threading.Thread.Sleep(waitAfter)
        borderPen.Dispose()
        canvas.Dispose()
        textImage.Dispose()
        textFont.Dispose()
        RaiseEvent ScrollFinished()
    End Sub
    Private Sub Display_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Display.Click
        scrolling = False
    End Sub
    ''' <summary>
    ''' White 12-point text on black at a blend of 50, with a one-pixel gold outline.
    ''' </summary>
    Private Sub InitializeDefaults()
        settings.Text.BackColor = Color.Black
        settings.Text.Blend = 50
        settings.Text.ForeColor = Color.White
        settings.Text.FontSize = 12
        settings.Text.Bold = False
        settings.Outline.LineColor = Color.Gold
        settings.Outline.LineWidth = 1
    End Sub
    Public ReadOnly Property IsScrolling() As Boolean
        Get
            Return scrolling
        End Get
    End Property
    ''' <summary>
    ''' Setters only store values, and nothing is redrawn. Text settings take effect at the next
    ''' ScrollText, and back colour and blend at the next DrawSourceImage.
    ''' </summary>
    Public Property TextColor() As Color
        Get
            Return settings.Text.ForeColor
        End Get
        Set(ByVal value As Color)
            settings.Text.ForeColor = value
        End Set
    End Property
    Public Property BlendAmount() As Integer
        Get
            Return settings.Text.Blend
        End Get
        Set(ByVal value As Integer)
            settings.Text.Blend = value
        End Set
    End Property
    Public Property BackgroundColor() As Color
        Get
            Return settings.Text.BackColor
        End Get
        Set(ByVal value As Color)
            settings.Text.BackColor = value
        End Set
    End Property
    Public Property FontSize() As Integer
        Get
            Return settings.Text.FontSize
        End Get
        Set(ByVal value As Integer)
            settings.Text.FontSize = value
        End Set
    End Property
    Public Property IsBold() As Boolean
        Get
            Return settings.Text.Bold
        End Get
        Set(ByVal value As Boolean)
            settings.Text.Bold = value
        End Set
    End Property
    Public Property OutlineColor() As Color
        Get
            Return settings.Outline.LineColor
        End Get
        Set(ByVal value As Color)
            settings.Outline.LineColor = value
        End Set
    End Property
    ''' <summary>
    ''' The width and colour are read each time the border is drawn, in DrawSourceImage and in every
    ''' scroll frame.
    ''' </summary>
    Public Property OutlineWidth() As Integer
        Get
            Return settings.Outline.LineWidth
        End Get
        Set(ByVal value As Integer)
            settings.Outline.LineWidth = value
        End Set
    End Property
End Class
