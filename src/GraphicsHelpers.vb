' Drawing and measurement helpers for a Windows Forms UI that runs on Mono, plus a popup overlay
' dialog and a text-line model it draws. DrawRichText and MeasureRichTextWidth split text into
' tagged fields through CommonUtils.ParseHtmlTags and lay out plain text, colored text and images
' from Painter.ImageStore from left to right. PopupDialog places a PictureBox over a form and
' paints prompts onto its image. It hosts a text box, a slider or GraphicalGrid lists, and keeps
' an untouched copy of the background so it can erase regions before redrawing them. Its OK and
' Cancel labels record the result, raise Confirmed and hide the overlay, after which callers read
' IsConfirmed and GetInputText. TextLine carries a template and a number that list callbacks hand
' back for DrawRichText to render.
Partial Public Module GraphicsHelpers
    ' User32 の DestroyIcon は Mono にないので、アイコンのハンドルはガベージコレクタに任せる
    Public Function DestroyIcon(ByVal hicon As IntPtr) As Boolean
        Return True
    End Function

    ' User32 の mouse_event (カーソル位置での左ボタンの押下と解放) の代わり。Mono にはないので、
    ' 解放の分として、カーソルの下のコントロールが握っているマウスのキャプチャを放させる。
    Public Sub ReleaseMouseAtCursor(ByVal dwFlags As Integer)
        If (dwFlags And &H4) = 0 OrElse Painter.MainForm Is Nothing Then Exit Sub
        Dim c As Control = Painter.MainForm
        Do While c IsNot Nothing
            c.Capture = False
            ' GetChildAtPoint takes client coordinates, so the screen cursor position is converted
            ' relative to each level in turn.
            c = c.GetChildAtPoint(c.PointToClient(Cursor.Position), GetChildAtPointSkip.Invisible Or GetChildAtPointSkip.Disabled)
        Loop
    End Sub

    ''' <summary>
    ''' Treats col as a tally of Row items: column 0 holds a key and column 1 a count, and both are
    ''' read back with CInt. A linear scan adds num_add to the first row whose key matches, and
    ''' otherwise appends a new row. For example, with a row (5, 2), adding key 5 with 3 gives (5,
    ''' 5), while key 7 appends a new row (7, 3). Cell text that is not numeric makes CInt throw.
    ''' </summary>
    Public Sub AddOrAccumulate(ByRef col As Microsoft.VisualBasic.Collection, ByVal num_key As Integer, Optional ByVal num_add As Integer = 1)
        Dim flg_found As Boolean = False
        Dim row_item As Row
        Dim row_new As Row
        For Each row_item In col
            With row_item
                ' The key is compared as an integer, so cell text "05" matches key 5.
                If CInt(.GetText(0)) = num_key Then
                    .SetText(1, CInt(.GetText(1)) + num_add)
                    flg_found = True
                    Exit For
                End If
            End With
        Next
        If flg_found = False Then
            row_new = New Row(1)
            row_new.SetText(0, num_key)
            row_new.SetText(1, num_add)
            col.Add(row_new)
        End If
    End Sub

    ''' <summary>
    ''' Subtracts either the fixed amount or the rate amount from the price. With flg_larger True it
    ''' takes the bigger reduction, with False the smaller, and a tie subtracts the rate amount,
    ''' which is then equal anyway. For price 1000, fixed 150 and rate 10, the rate amount is 100,
    ''' so True gives 850 and False gives 900.
    ''' </summary>
    Public Function ApplyDiscount(ByVal num_price As Integer, ByVal num_fixed As Integer, ByVal num_rate As Integer, Optional ByVal flg_larger As Boolean = True) As Integer
        Dim num_result As Integer
        ' The rate amount is the price times the absolute rate percent, truncated toward zero by
        ' Fix, so a negative rate counts like a positive one. Price 999 at rate 15 gives 149.85,
        ' which becomes 149.
        Dim num_rateValue As Integer = Fix(num_price * (Math.Abs(num_rate) / 100.0))
        If flg_larger Then
            If num_fixed > num_rateValue Then
                num_result = num_price - num_fixed
            Else
                num_result = num_price - num_rateValue
            End If
        Else
            If num_fixed < num_rateValue Then
                num_result = num_price - num_fixed
            Else
                num_result = num_price - num_rateValue
            End If
        End If
        Return num_result
    End Function
    ''' <summary>
    ''' Mirrors ApplyDiscount but adds the chosen amount. The rate is not passed through Math.Abs,
    ''' so a negative rate gives a negative rate amount. For price 1000, fixed 50 and rate 8, the
    ''' rate amount is 80, so True gives 1080 and False gives 1050.
    ''' </summary>
    Public Function ApplyMarkup(ByVal num_price As Integer, ByVal num_fixed As Integer, ByVal num_rate As Integer, Optional ByVal flg_larger As Boolean = True) As Integer
        Dim num_result As Integer
        Dim num_rateValue As Integer = Fix(num_price * (num_rate / 100.0))
        If flg_larger Then
            If num_fixed > num_rateValue Then
                num_result = num_price + num_fixed
            Else
                num_result = num_price + num_rateValue
            End If
        Else
            If num_fixed < num_rateValue Then
                num_result = num_price + num_fixed
            Else
                num_result = num_price + num_rateValue
            End If
        End If
        Return num_result
    End Function

    ''' <summary>
    ''' Builds a square icon of num_size pixels. The source is drawn at its own size from the
    ''' top-left corner and cropped by the square, or scaled to fill it when flg_stretch is True. An
    ''' optional mark is then painted over it: 1 is a blue ring, 2 a red cross, and 0 or any other
    ''' value leaves the image as it is. By default the source bitmap is disposed before returning,
    ''' so callers that still need it must pass flg_disposeSource False.
    ''' </summary>
    Public Function CreateIconFromBitmap(ByRef bmp_source As Bitmap, ByVal num_mark As Integer, Optional ByVal num_size As Integer = 48, Optional ByVal flg_stretch As Boolean = False, Optional ByVal flg_disposeSource As Boolean = True) As Icon
        Dim bmp_icon As New Bitmap(num_size, num_size)
        Using g As Graphics = Graphics.FromImage(bmp_icon)
            If flg_stretch = False Then
                g.DrawImage(bmp_source, 0, 0, New Rectangle(0, 0, bmp_source.Width, bmp_source.Height), GraphicsUnit.Pixel)
            Else
                g.DrawImage(bmp_source, 0, 0, num_size, num_size)
            End If
            Select Case num_mark
                Case 0
                Case 1
                    Dim pen_mark As New Pen(Color.Blue, 3)
                    ' The ring is inset 5 pixels from the top-left; at size 48 it spans 39 by 39
                    ' pixels, from 5 to 44 on both axes.
                    g.DrawEllipse(pen_mark, 5, 5, num_size - 9, num_size - 9)
                    pen_mark.Dispose()
                Case 2
                    Dim pen_mark As New Pen(Color.Red, 3)
                    ' The two diagonals run between 5 and num_size - 6, so at size 48 they end at
                    ' 42.
                    g.DrawLine(pen_mark, 5, 5, num_size - 6, num_size - 6)
                    g.DrawLine(pen_mark, num_size - 6, 5, 5, num_size - 6)
                    pen_mark.Dispose()
            End Select
        End Using
        ' GetHicon creates a native icon handle that is separate from the bitmap, which is why
        ' bmp_icon can be disposed right after the Icon is made from that handle.
        Dim ico As Icon = Icon.FromHandle(bmp_icon.GetHicon())
        CreateIconFromBitmap = ico
        bmp_icon.Dispose()
        If flg_disposeSource Then bmp_source.Dispose()
    End Function

    ''' <summary>
    ''' Flattens pic_base into one bitmap of its size. Its Image is drawn first, then each visible
    ''' child control in the order of the Controls collection, so later children cover earlier ones.
    ''' The custom controls are recognized by Name, and PictureBox and Label by exact type or by
    ''' name; any other control is left out. Each child is drawn at its Left and Top, cropped to its
    ''' own width and height, and the caller owns the returned bitmap.
    ''' </summary>
    Public Function CaptureControlsImage(ByRef pic_base As PictureBox) As Bitmap
        ' The canvas takes the size of the box, not of its Image, so any part of the image beyond
        ' the box is cropped.
        Dim bmp_result As Bitmap = CommonUtils.CreateBitmap(pic_base.Width, pic_base.Height)
        Dim g As Graphics = Graphics.FromImage(bmp_result)
        g.DrawImage(pic_base.Image, 0, 0, New Rectangle(0, 0, pic_base.Width, pic_base.Height), GraphicsUnit.Pixel)
        Dim ctl As Control
        For Each ctl In pic_base.Controls
            If ctl.Visible Then
                Select Case ctl.Name
                    Case "ucGraphicalButton"
                        '有所ボタン
                        Dim btn As GraphicalButton = DirectCast(ctl, GraphicalButton)
                        g.DrawImage(btn.CurrentImage, btn.Left, btn.Top, New Rectangle(0, 0, btn.Width, btn.Height), GraphicsUnit.Pixel)
                    Case "ucGraphicalGraph"
                        '有所グラフ
                        Dim graph As ProgressGraph = DirectCast(ctl, ProgressGraph)
                        g.DrawImage(graph.Snapshot, graph.Left, graph.Top, New Rectangle(0, 0, graph.Width, graph.Height), GraphicsUnit.Pixel)
                    Case "ucGraphicalGrid"
                        '有所グリッド
                        Dim grid As GraphicalGrid = DirectCast(ctl, GraphicalGrid)
                        ' The snapshot is held in a local so that it can be disposed once it is
                        ' composed; the report case does the same.
                        Dim bmp_grid As Bitmap = grid.Snapshot
                        g.DrawImage(bmp_grid, grid.Left, grid.Top, New Rectangle(0, 0, grid.Width, grid.Height), GraphicsUnit.Pixel)
                        bmp_grid.Dispose()
                    Case "ucGraphicalLabel"
                        '有所ラベル
                        Dim lbl As GraphicalLabel = DirectCast(ctl, GraphicalLabel)
                        g.DrawImage(lbl.Snapshot, lbl.Left, lbl.Top, New Rectangle(0, 0, lbl.Width, lbl.Height), GraphicsUnit.Pixel)
                    Case "ucGraphicalReport"
                        '有所レポート
                        Dim report As GraphicalReport = DirectCast(ctl, GraphicalReport)
                        Dim bmp_report As Bitmap = report.Snapshot
                        g.DrawImage(bmp_report, report.Left, report.Top, New Rectangle(0, 0, report.Width, report.Height), GraphicsUnit.Pixel)
                        bmp_report.Dispose()
                    Case "ucGraphicalSlider"
                        'スライダー
                        Dim slider As GraphicalSlider = DirectCast(ctl, GraphicalSlider)
                        g.DrawImage(slider.DisplayImage, slider.Left, slider.Top, New Rectangle(0, 0, slider.Width, slider.Height), GraphicsUnit.Pixel)

                    Case Else
                        ' The exact-type test does not match subclasses, which are included only
                        ' when their Name is "PictureBox" or "Label".
                        If ctl.GetType Is GetType(PictureBox) OrElse ctl.Name = "PictureBox" Then
                            Dim pic As PictureBox = DirectCast(ctl, PictureBox)
                            If IsNothing(pic.Region) Then
                                g.DrawImage(pic.Image, pic.Left, pic.Top, New Rectangle(0, 0, pic.Width, pic.Height), GraphicsUnit.Pixel)
                            Else
                                '形抜きされているPicutreBoxへの対応
                                Dim bmp_clip As New Bitmap(pic.Width, pic.Height)
                                ' The shaped-box path builds a layer the size of the box, fills it
                                ' black and turns black transparent before anything else is drawn
                                ' on it. Only the fill goes clear; black pixels in the image drawn
                                ' afterwards stay opaque. The image is then drawn clipped to the
                                ' box's Region, so everything outside the shape stays transparent
                                ' and the base shows through when the layer is composed.
                                Using g_fill As Graphics = Graphics.FromImage(bmp_clip)
                                    g_fill.FillRectangle(Brushes.Black, New Rectangle(0, 0, pic.Width, pic.Height))
                                End Using
                                bmp_clip.MakeTransparent(Color.Black)
                                Using g_clip As Graphics = Graphics.FromImage(bmp_clip)
                                    g_clip.Clip = pic.Region
                                    g_clip.DrawImage(pic.Image, New RectangleF(0, 0, pic.Width, pic.Height), New RectangleF(0, 0, pic.Width, pic.Height), GraphicsUnit.Pixel)
                                End Using
                                g.DrawImage(bmp_clip, pic.Left, pic.Top, New Rectangle(0, 0, pic.Width, pic.Height), GraphicsUnit.Pixel)
                                bmp_clip.Dispose()
                            End If
                        ElseIf ctl.GetType Is GetType(Label) OrElse ctl.Name = "Label" Then
                            Dim label As Label = DirectCast(ctl, Label)
                            Dim bmp_label As New Bitmap(label.Width, label.Height)
                            ' DrawToBitmap renders the label with its own font, colors and
                            ' background into a temporary bitmap, which is composed and then
                            ' disposed.
                            label.DrawToBitmap(bmp_label, New Rectangle(0, 0, label.Width, label.Height))
                            g.DrawImage(bmp_label, label.Left, label.Top, New Rectangle(0, 0, label.Width, label.Height), GraphicsUnit.Pixel)
                            bmp_label.Dispose()
                        End If
                End Select
            End If
        Next
        g.Dispose()
        CaptureControlsImage = bmp_result
    End Function

    ''' <summary>
    ''' Sums the pixel width of tagged text without drawing it. An image field adds the stored
    ''' bitmap's width in image mode 1 and the field's GetWidth in any other mode, and adds nothing
    ''' when its key is not in Painter.ImageStore. A field of any other kind, or an untagged field
    ''' with a label, adds the label's measured width, and an untagged empty label adds nothing.
    ''' Unlike DrawRichText, the string is not split at line breaks.
    ''' </summary>
    Public Function MeasureRichTextWidth(ByVal str_text As String, ByRef fo As Font) As Integer
        Dim num_result As Integer = 0
        Dim col_fields As Microsoft.VisualBasic.Collection = CommonUtils.ParseHtmlTags(str_text)
        Dim num_width As Integer = 0
        Dim field As FieldDescriptor
        For Each field In col_fields
            With field
                Dim num_imgWidth As Integer
                Dim bmp_img As Bitmap
                If .Kind <> "" Then
                    Select Case .Kind.ToLower
                        Case "image"
                            If Painter.ImageStore.Contains(.GetDataField(0)) Then
                                num_imgWidth = 0
                                Select Case .GetImageMode
                                    Case 1
                                        bmp_img = Painter.ImageStore.GetBitmap(.GetDataField(0))
                                        num_imgWidth = bmp_img.Width
                                    Case Else
                                        num_imgWidth = .GetWidth
                                End Select
                                num_width += num_imgWidth
                            End If
                        Case Else
                            ' NoPadding measures the text without the extra side padding
                            ' TextRenderer adds by default, which matches the flags DrawRichText
                            ' uses when it draws each field.
                            Dim sz_text As Size = TextRenderer.MeasureText(field.Label, fo, New Size(1000, 1000), TextFormatFlags.NoPadding)
                            num_width += sz_text.Width
                    End Select
                ElseIf .Label <> "" Then
                    Dim sz_label As Size = TextRenderer.MeasureText(field.Label, fo, New Size(1000, 1000), TextFormatFlags.NoPadding)
                    num_width += sz_label.Width
                End If
            End With
        Next
        num_result = num_width
        Return num_result
    End Function
    ''' <summary>
    ''' Draws tagged text into rect line by line. rect.Top is the first line's top and rect.Height
    ''' is the step between lines, not the total height. Each line is parsed into fields, measured
    ''' into a per-field width table, positioned by align, and then drawn field by field, each width
    ''' advancing the x position. Plain fields use col, "color" fields use their own hex color, and
    ''' "image" fields draw from Painter.ImageStore by mode. An empty string draws nothing, and the
    ''' result is always 1.
    ''' </summary>
    Public Function DrawRichText(ByRef g As Graphics, ByVal str_text As String, ByRef fo As Font, ByVal rect As RectangleF, ByVal col As Color, Optional ByVal align As StringAlignment = StringAlignment.Near, Optional ByVal flg_clear As Boolean = True) As Object
        Dim ret As Object
        Dim str_lines As String()
        ret = 1
        If str_text = "" Then
            '文字列がない場合は何もしない
        Else
            ' CR LF pairs become a single CR, so splitting on CR yields one entry per line; a bare
            ' LF is not treated as a break.
            Dim str_work As String = str_text.Replace(vbCrLf, vbCr)
            Dim num_widths As Integer()
            Dim col_fields As Microsoft.VisualBasic.Collection
            Dim num_index As Integer
            Dim num_line As Integer
            Dim sf As StringFormat
            Dim num_total As Integer
            Dim field As FieldDescriptor
            Dim num_imgWidth As Integer
            Dim bmp_img As Bitmap
            Dim sz_text As Size
            Dim sz_label As Size
            Dim num_x As Integer
            Dim num_y As Integer
            Dim num_item As Integer
            Dim field_draw As FieldDescriptor
            Dim col_text As Color
            Dim bmp_draw As Bitmap
            Dim num_h As Integer
            Dim num_srcX As Integer
            Dim rect_src As Rectangle
            Dim num_srcY As Integer
            Dim num_w As Integer
            str_lines = str_work.Split(New Char() {vbCr})
            For num_line = 0 To str_lines.Count - 1
                col_fields = CommonUtils.ParseHtmlTags(str_lines(num_line))
                num_total = 0
                ' ReDim gives Count + 1 elements, indexed from 0 in step with the collection's
                ' 1-based items.
                ReDim num_widths(col_fields.Count)
                num_index = 0
                For Each field In col_fields
                    With field
                        If .Kind <> "" Then
                            Select Case .Kind.ToLower
                                Case "image"
                                    ' An image whose key is not in the store keeps width 0 and
                                    ' adds nothing to the total, but it still occupies its slot,
                                    ' so later indexes stay aligned.
                                    If Painter.ImageStore.Contains(.GetDataField(0)) Then
                                        num_imgWidth = 0
                                        Select Case .GetImageMode
                                            Case 1
                                                bmp_img = Painter.ImageStore.GetBitmap(.GetDataField(0))
                                                num_imgWidth = bmp_img.Width
                                            ' Modes 2 and 3 take the width from data field 1 and
                                            ' modes 4 and 5 from field 3, the same widths used as
                                            ' destination sizes when drawing; an unknown mode
                                            ' leaves width 0.
                                            Case 2
                                                num_imgWidth = CInt(.GetDataField(1))
                                            Case 3
                                                num_imgWidth = CInt(.GetDataField(1))
                                            Case 4
                                                num_imgWidth = CInt(.GetDataField(3))
                                            Case 5
                                                num_imgWidth = CInt(.GetDataField(3))
                                        End Select
                                        num_widths(num_index) = num_imgWidth
                                        num_total += num_imgWidth
                                    End If
                                ' Every tagged kind other than image, color included, is measured
                                ' as text from its label.
                                Case Else
                                    sz_text = TextRenderer.MeasureText(g, field.Label, fo, New Size(1000, 1000), TextFormatFlags.NoPadding)
                                    num_widths(num_index) = sz_text.Width
                                    num_total += sz_text.Width
                            End Select
                        Else
                            sz_label = TextRenderer.MeasureText(g, field.Label, fo, New Size(1000, 1000), TextFormatFlags.NoPadding)
                            num_total += sz_label.Width
                            num_widths(num_index) = sz_label.Width
                        End If
                    End With
                    num_index += 1
                Next
                sf = New StringFormat()
                With sf
                    .Alignment = StringAlignment.Near
                    .LineAlignment = StringAlignment.Center
                    .FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
                End With
                ' When flg_clear is False and the line is wider than rect, the whole line is
                ' skipped. With the default True every line is drawn, even when it overflows.
                If flg_clear = False AndAlso rect.Width < num_total Then
                    'クリアしてから文字を表示する場合、収まりきらないときは表示しない
                Else
                    num_x = 0
                    Select Case align
                        Case StringAlignment.Center
                            'センタリング
                            num_x = (rect.Width - num_total) \ 2
                        Case StringAlignment.Far
                            '右寄せの場合
                            num_x = CInt(rect.Width - num_total)
                    End Select
                    ' Line n is placed at rect.Top + n * rect.Height; with Top 10 and Height 18,
                    ' the second line (n = 1) starts at y 28.
                    num_y = CInt(rect.Top + (num_line * rect.Height))
                    For num_item = 1 To col_fields.Count
                        field_draw = col_fields.Item(num_item)
                        With field_draw
                            If .Kind = "" Then
                                TextRenderer.DrawText(g, .Label, fo, New Point(CInt(rect.Left + num_x), num_y), col, TextFormatFlags.NoPadding)
                            Else
                                Select Case .Kind.ToLower
                                    Case "color"
                                        ' The field's Data is read as hex digits behind a 0x
                                        ' prefix by ColorTranslator.FromHtml.
                                        col_text = ColorTranslator.FromHtml("0x" & .Data)
                                        TextRenderer.DrawText(g, .Label, fo, New Point(CInt(rect.Left + num_x), num_y), col_text, TextFormatFlags.NoPadding)
                                    Case "image"
                                        If Painter.ImageStore.Contains(.GetDataField(0)) Then
                                            num_w = 0
                                            num_h = 0
                                            num_srcX = 0
                                            num_srcY = 0
                                            bmp_draw = Painter.ImageStore.GetBitmap(.GetDataField(0))
                                            ' Mode 1 draws the bitmap at its natural size, mode 2
                                            ' scales the whole bitmap into a square of field 1
                                            ' pixels, and mode 3 scales it to field 1 by field 2.
                                            ' Mode 4 copies a square of field 3 pixels, unscaled,
                                            ' starting at source point (field 1, field 2). Mode 5
                                            ' copies a field 3 by field 4 block from that point,
                                            ' also unscaled. Any other mode draws nothing but
                                            ' still advances x by the width measured earlier.
                                            Select Case .GetImageMode
                                                Case 1 '1：等倍表示
                                                    '描写する範囲
                                                    rect_src = New Rectangle(0, 0, bmp_draw.Width, bmp_draw.Height)
                                                    g.DrawImage(bmp_draw, rect.Left + num_x, num_y, rect_src, GraphicsUnit.Pixel)
                                                Case 2 '2：正方形に指定されたピクセル数だけ拡大して表示する
                                                    num_w = CInt(.GetDataField(1))
                                                    '描写する範囲
                                                    rect_src = New Rectangle(0, 0, bmp_draw.Width, bmp_draw.Height)
                                                    g.DrawImage(bmp_draw, New Rectangle(CInt(rect.Left + num_x), num_y, num_w, num_w), rect_src, GraphicsUnit.Pixel)
                                                Case 3 '3：縦横に指定されたピクセル数だけ拡大して表示する
                                                    num_w = CInt(.GetDataField(1))
                                                    num_h = CInt(.GetDataField(2))
                                                    '描写する範囲
                                                    rect_src = New Rectangle(0, 0, bmp_draw.Width, bmp_draw.Height)
                                                    g.DrawImage(bmp_draw, New Rectangle(CInt(rect.Left + num_x), num_y, num_w, num_h), rect_src, GraphicsUnit.Pixel)
                                                Case 4 '4：指定範囲を正方形として指定されたピクセル数だけ拡大して表示する
                                                    num_w = CInt(.GetDataField(3))
                                                    num_srcX = CInt(.GetDataField(1))
                                                    num_srcY = CInt(.GetDataField(2))
                                                    '描写する範囲
                                                    rect_src = New Rectangle(num_srcX, num_srcY, num_w, num_w)
                                                    g.DrawImage(bmp_draw, New Rectangle(CInt(rect.Left + num_x), num_y, num_w, num_w), rect_src, GraphicsUnit.Pixel)
                                                Case 5 '5：指定範囲を指定されたピクセル数だけ拡大して表示する
                                                    num_w = CInt(.GetDataField(3))
                                                    num_h = CInt(.GetDataField(4))
                                                    num_srcX = CInt(.GetDataField(1))
                                                    num_srcY = CInt(.GetDataField(2))
                                                    '描写する範囲
                                                    rect_src = New Rectangle(num_srcX, num_srcY, num_w, num_h)
                                                    g.DrawImage(bmp_draw, New Rectangle(CInt(rect.Left + num_x), num_y, num_w, num_h), rect_src, GraphicsUnit.Pixel)
                                            End Select
                                        End If
                                End Select
                            End If
                            ' The advance uses the width from the measuring pass, with item n
                            ' reading slot n - 1, so drawn positions agree with the alignment
                            ' total.
                            num_x += num_widths(num_item - 1)
                        End With
                    Next
                End If
            Next
        End If
        Return ret
    End Function

    Partial Public Class PopupDialog
        ''' <summary>
        ''' Raised by both OK and Cancel after dlg_Result is set, so handlers call IsConfirmed to
        ''' tell the two apart.
        ''' </summary>
        Public Event Confirmed As ConfirmHandler
        ''' <summary>
        ''' Overlay added to the host form. Its Image is the background bitmap passed to the
        ''' constructor, and every Show method paints directly onto it.
        ''' </summary>
        Private WithEvents Disp As PictureBox
        ''' <summary>
        ''' The answer returned by GetInputText. The slider, list and text box handlers fill it, and
        ''' the list and text box handlers reset it to empty whenever the current input is not
        ''' acceptable.
        ''' </summary>
        Private mse_MainString As String
        Private WithEvents cList As GraphicalGrid
        Private WithEvents cSubList As GraphicalGrid
        Private WithEvents cSlider As GraphicalSlider
        Private WithEvents cText As TextBox
        Private WithEvents lblOK As Label
        Private WithEvents lblCancel As Label
        ''' <summary>
        ''' Untouched copy of the background, taken in the constructor and drawn back over regions
        ''' before they are repainted; only DisposeBackground releases it.
        ''' </summary>
        Private bmp_button As Bitmap
        ''' <summary>
        ''' Template for the slider subtotal, in which the words count and price are replaced by the
        ''' value and by the value times num_price.
        ''' </summary>
        Private mes_formula As String = ""
        Private num_price As Integer = 0
        ''' <summary>
        ''' Header name of the list column whose cell text becomes the answer; when it is empty,
        ''' list selections set no answer.
        ''' </summary>
        Private count_addString As String = CStr(0)
        Private count_inputMaxLength As Integer = 10
        Private dlg_Result As DialogResult
        Private num_DisplayAreaPositionX As Integer
        Private num_DisplayAreaPositionY As Integer
        Private sz_DisplayAreaSize As Size
        ''' <summary>
        ''' Key passed to Painter.LocalText.SumWidth to place the detail area to the right of the
        ''' list.
        ''' </summary>
        Private mes_strigListFormat As String = ""
        ''' <summary>
        ''' Suffix appended after a colon to the value sent to ope_OKTouch.
        ''' </summary>
        Private mes_strigListFormat2 As String = ""
        ''' <summary>
        ''' Called when the mouse moves to another list row; while it is Nothing, nothing is sent.
        ''' </summary>
        Private ope_OKTouch As ValueCallback = Nothing
        ''' <summary>
        ''' Disp sits at the form's origin with imgBase's size, so pos and areaSize describe the
        ''' dialog area inside imgBase, and all controls and text are placed from them. OK goes 180
        ''' pixels from the area's right edge and Cancel 85, both 35 above the bottom. For an area
        ''' at (100, 50) of 400 by 300, OK sits at (320, 315) and Cancel at (415, 315), ending 10
        ''' pixels inside the right edge.
        ''' </summary>
        Public Sub New(ByVal frm As Form, ByVal pos As Point, ByVal areaSize As Size, ByVal imgBase As Bitmap, Optional ByVal strButtonL As String = "はい", Optional ByVal strButtonR As String = "いいえ")
            '範囲の大きさ
            Me.sz_DisplayAreaSize = areaSize
            '範囲の位置
            Me.num_DisplayAreaPositionX = pos.X
            Me.num_DisplayAreaPositionY = pos.Y
            '表示に用いる下地の設定
            Me.Disp = New PictureBox()
            Dim g As Graphics
            With Me.Disp
                .Location = New Point(0, 0)
                .Size = New Size(imgBase.Width, imgBase.Height)
                .Image = imgBase
                .Enabled = True
            End With
            ' Mono raises Click before the pressed control lets the mouse go, and the callers wait
            ' for the answer inside their Click handlers: taking the mouse and letting it go frees it.
            frm.Capture = True : frm.Capture = False
            'フォームに入れる
            frm.Controls.Add(Me.Disp)

            'ダイアログの下地をbmp_buttonに保存
            bmp_button = New Bitmap(imgBase.Width, imgBase.Height)
            ' The copy is taken before any Show method draws text, so erasing from it later
            ' restores the bare background.
            g = Graphics.FromImage(bmp_button)
            g.DrawImage(Disp.Image, 0, 0, New Rectangle(0, 0, imgBase.Width, imgBase.Height), GraphicsUnit.Pixel)
            g.Dispose()

            '予定数字表示用ラベル(OK)
            Me.lblOK = New Label()
            With Me.lblOK
                .Location = New Point(pos.X + areaSize.Width - 180, pos.Y + areaSize.Height - 35)
                .Size = New Size(75, 25)
                .Font = New Font("MS UI Gothic", 14)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .Text = strButtonL
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleCenter
                .Visible = True
                .Enabled = True
                .Focus()
            End With
            ' The labels are children of Disp, so their locations are in Disp's coordinates, which
            ' are also imgBase's.
            Me.Disp.Controls.Add(Me.lblOK)


            '予定数字表示用ラベル(キャンセル)
            Me.lblCancel = New Label()
            With Me.lblCancel
                .Location = New Point(pos.X + areaSize.Width - 85, pos.Y + areaSize.Height - 35)
                .Size = New Size(75, 25)
                .Font = New Font("MS UI Gothic", 14)
                .ForeColor = Color.White
                .BorderStyle = BorderStyle.None
                .Text = strButtonR
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleCenter
            End With
            Me.Disp.Controls.Add(Me.lblCancel)

        End Sub

        ''' <summary>
        ''' Paints the message onto the background and shows the overlay, with flg_strVisible
        ''' deciding whether Cancel is shown. With flg_countVisible, a text box is added whose text,
        ''' up to num_countMaxLength characters, becomes the answer. OK starts disabled when the
        ''' default text is empty. Without the text box, OK keeps its current state.
        ''' </summary>
        Public Sub ShowPrompt( _
                                ByVal mes_main As String, _
                                Optional ByVal flg_strVisible As Boolean = False, _
                                Optional ByVal flg_countVisible As Boolean = False, _
                                Optional ByVal num_countMaxLength As Integer = 10, _
                                Optional ByVal str_countDefaultValue As String = "" _
                            )
            Dim g As Graphics = Graphics.FromImage(Me.Disp.Image)

            '説明文の表示
            If mes_main <> "" Then
                Dim font_MesMain As New Font("MS UI Gothic", 14)
                CommonUtils.DrawColoredText(g, mes_main, font_MesMain, Color.White, 20 + Me.num_DisplayAreaPositionX, 20 + Me.num_DisplayAreaPositionY)
                font_MesMain.Dispose()
            End If
            'いらないGraphics削除
            g.Dispose()
            'ダイアログの初期化
            Me.Disp.Refresh()
            Me.lblCancel.Visible = flg_strVisible

            'テキストボックス生成
            If flg_countVisible Then
                Me.cText = New TextBox()
                Me.count_inputMaxLength = num_countMaxLength
                With Me.cText
                    .Font = New Font("MS UI Gothic", 14)
                    .Text = str_countDefaultValue
                    .Location = New Point(50 + Me.num_DisplayAreaPositionX, Me.num_DisplayAreaPositionY + Me.sz_DisplayAreaSize.Height - 100)
                    .Size = New Size(Me.sz_DisplayAreaSize.Width - 100, 25)
                    .ImeMode = ImeMode.On
                    .Visible = True
                End With
                Me.Disp.Controls.Add(Me.cText)
                If str_countDefaultValue = "" Then
                    Me.lblOK.Enabled = False
                Else
                    Me.lblOK.Enabled = True
                End If

            End If

            '表示開始
            With Me.Disp
                .Visible = True
                .BringToFront()
                .Focus()
            End With
            ' DoEvents processes pending messages, so the overlay is painted before the method
            ' returns.
            Application.DoEvents()

        End Sub

        ''' <summary>
        ''' Paints four strings and shows the overlay with OK only. The message goes at (20, 20)
        ''' from the area, the first part at (10, ListHeight), the second at half the area width on
        ''' the same row, and the third 80 pixels above the area's bottom. For an area at (100, 50)
        ''' of 400 by 300 with ListHeight 120, the parts land at (110, 170), (300, 170) and (120,
        ''' 270).
        ''' </summary>
        Public Sub ShowThreeLines( _
                                ByVal mes_main As String, _
                                ByVal ListHeight As Integer, _
                                ByVal Sprit1_MH As String, _
                                ByVal Sprit2_MH As String, _
                                ByVal Sprit3_MH As String _
                            )
            Dim fo As New Font("MS UI Gothic", 14)
            Dim g As Graphics = Graphics.FromImage(Me.Disp.Image)
            CommonUtils.DrawColoredText(g, mes_main, fo, Color.White, 20 + Me.num_DisplayAreaPositionX, 20 + Me.num_DisplayAreaPositionY)
            CommonUtils.DrawColoredText(g, Sprit1_MH, fo, Color.White, 10 + Me.num_DisplayAreaPositionX, ListHeight + Me.num_DisplayAreaPositionY)
            CommonUtils.DrawColoredText(g, Sprit2_MH, fo, Color.White, Me.num_DisplayAreaPositionX + Me.sz_DisplayAreaSize.Width \ 2, ListHeight + Me.num_DisplayAreaPositionY)
            CommonUtils.DrawColoredText(g, Sprit3_MH, fo, Color.White, 20 + Me.num_DisplayAreaPositionX, Me.num_DisplayAreaPositionY + Me.sz_DisplayAreaSize.Height - 80)
            'いらないGraphics削除
            fo.Dispose()
            g.Dispose()
            '描写を表に反映
            Me.Disp.Refresh()
            Me.lblCancel.Visible = False
            With Me.Disp
                .Visible = True
                .BringToFront()
            End With
        End Sub


        ''' <summary>
        ''' Adds a slider 50 pixels in from each side of the area and 100 above its bottom, and
        ''' draws a running subtotal from mes_formula. num_addHeight is the starting value for both
        ''' the slider's LoadImage and the first subtotal. The formula and unit price must be stored
        ''' before count_CalcPrice runs, because it reads them. OK is disabled when the starting
        ''' value is at or below the minimum.
        ''' </summary>
        Public Sub ShowSliderPrompt( _
                                ByVal mes_strItemName As String, _
                                ByVal num_addHeight As Integer, _
                                ByVal str_sliderMaxValue As Integer, _
                                ByVal str_sliderMinValue As Integer, _
                                ByVal mes_formula As String, _
                                ByVal calc_num_price As Integer _
                            )

            '説明文の表示
            Dim fo As New Font("MS UI Gothic", 14)
            Dim g As Graphics = Graphics.FromImage(Me.Disp.Image)
            ' This is drawn at (20,20) from the area position, as in the other Show methods.
            CommonUtils.DrawColoredText(g, mes_strItemName, fo, Color.White, 20 + Me.num_DisplayAreaPositionX, 20 + Me.num_DisplayAreaPositionY)

            'スライダーの生成
            Me.cSlider = New GraphicalSlider(New Point(50 + Me.num_DisplayAreaPositionX, Me.num_DisplayAreaPositionY + Me.sz_DisplayAreaSize.Height - 100), New Size(Me.sz_DisplayAreaSize.Width - 100, 20))
            With Me.cSlider
                .ShowEndCaps = True
                .Maximum = str_sliderMaxValue
                .Minimum = str_sliderMinValue
                .Enabled = True
                .Visible = True
                .LoadImage(Me.Disp.Image, num_addHeight)
            End With
            Me.Disp.Controls.Add(Me.cSlider)

            'いらないGraphics、フォントを削除
            Me.mes_formula = mes_formula
            Me.num_price = calc_num_price
            fo.Dispose()
            g.Dispose()

            '計算式の部分を描写する
            count_CalcPrice(num_addHeight)

            Me.Disp.Refresh()

            If num_addHeight <= str_sliderMinValue Then
                Me.lblOK.Enabled = False
            End If

            With Me.Disp
                .Visible = True
                .BringToFront()
            End With
        End Sub

        ''' <summary>
        ''' Shows a GraphicalGrid at (20, 70) in the area, loaded with the column headers for
        ''' str_listKey and the rows in MultiChoiceName. MultiChoiceValue names the column whose
        ''' cell becomes the answer. flg_strVisible sets the grid's IsLocked, which the RowSelected
        ''' handler treats as multiple choice, and flg_countVisible shows Cancel. OK stays disabled
        ''' until a row is checked. A callback, when given, receives row values as the mouse moves;
        ''' a Nothing callback keeps any set before.
        ''' </summary>
        Public Sub ShowListPicker( _
                                ByVal mes_strItemName As String, _
                                ByVal MultiChoiceName As ArrayList, _
                                ByVal str_listKey As String, _
                                ByVal MultiChoiceValue As String, _
                                Optional ByVal flg_strVisible As Boolean = False, _
                                Optional ByVal flg_countVisible As Boolean = True, _
                                Optional ByVal num_countMaxLength As Integer = 10, _
                                Optional ByVal mdlgn_Callback As ValueCallback = Nothing, _
                                Optional ByVal str_Callback As String = "" _
                            )
            If Not IsNothing(mdlgn_Callback) Then Me.ope_OKTouch = mdlgn_Callback
            Me.mes_strigListFormat2 = str_Callback
            '取得する列の設定
            Me.count_addString = MultiChoiceValue

            '説明文の表示
            Dim fo As New Font("MS UI Gothic", 14)
            Dim g As Graphics = Graphics.FromImage(Me.Disp.Image)
            CommonUtils.DrawColoredText(g, mes_strItemName, fo, Color.White, 20 + Me.num_DisplayAreaPositionX, 20 + Me.num_DisplayAreaPositionY)
            'チェックリスト生成
            Me.cList = New GraphicalGrid(New Point(20 + Me.num_DisplayAreaPositionX, 70 + Me.num_DisplayAreaPositionY), Me.Disp.Image, False)
            With Me.cList
                .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
                .IsLocked = flg_strVisible
                .VisibleRows = num_countMaxLength
                .LoadGrid(Painter.LocalText.GetGroupHeaders(str_listKey), MultiChoiceName, True)
                .Visible = True
                .Enabled = True
            End With
            Me.Disp.Controls.Add(Me.cList)
            'OKボタンは選択されるまで無効
            Me.lblOK.Enabled = False
            Me.lblCancel.Visible = flg_countVisible
            'リスト名保存
            Me.mes_strigListFormat = str_listKey
            '不必要なグラフィック、フォント削除
            fo.Dispose()
            g.Dispose()
            '描写を表に反映
            Me.Disp.Refresh()
            '表示準備
            With Me.Disp
                .Visible = True
                .BringToFront()
            End With
        End Sub


        ''' <summary>
        ''' Builds up to two grids, the main one at x 50 and the second at placeX_sub from the
        ''' area's left, and skips either one when its name list is empty. count_addString is
        ''' cleared, so list selections set no answer here. OK is enabled at once and Cancel hidden.
        ''' </summary>
        Public Sub ShowTwoListPicker( _
                                ByVal mes_strItemName As String, _
                                ByVal MultiChoiceName_main As ArrayList, _
                                ByVal MultiChoiceValue_main As String, _
                                ByVal MultiChoiceName_sub As ArrayList, _
                                ByVal MultiChoiceValue_sub As String, _
                                ByVal placeX_sub As Integer, _
                                Optional ByVal num_countMaxLength As Integer = 10 _
                            )
            Dim fo As New Font("MS UI Gothic", 14)
            Dim g As Graphics = Graphics.FromImage(Me.Disp.Image)
            Me.count_addString = ""
            '説明文の表示
            CommonUtils.DrawColoredText(g, mes_strItemName, fo, Color.White, 20 + Me.num_DisplayAreaPositionX, 20 + Me.num_DisplayAreaPositionY)

            'チェックリスト生成 main 左
            If MultiChoiceName_main.Count > 0 Then
                Me.cList = New GraphicalGrid(New Point(50 + Me.num_DisplayAreaPositionX, 70 + Me.num_DisplayAreaPositionY), Me.Disp.Image, False)
                With Me.cList
                    .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
                    .IsLocked = False
                    .VisibleRows = num_countMaxLength
                    .LoadGrid(Painter.LocalText.GetGroupHeaders(MultiChoiceValue_main), MultiChoiceName_main, True)
                    .Visible = True
                    .Enabled = True
                End With
                Me.Disp.Controls.Add(Me.cList)
            End If
            'チェックリスト生成 sub 右
            If MultiChoiceName_sub.Count > 0 Then
                Me.cSubList = New GraphicalGrid(New Point(placeX_sub + Me.num_DisplayAreaPositionX, 70 + Me.num_DisplayAreaPositionY), Me.Disp.Image, False)
                With Me.cSubList
                    .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
                    .IsLocked = False
                    .VisibleRows = num_countMaxLength
                    .LoadGrid(Painter.LocalText.GetGroupHeaders(MultiChoiceValue_sub), MultiChoiceName_sub, True)
                    .Visible = True
                    .Enabled = True
                End With
                Me.Disp.Controls.Add(Me.cSubList)
            End If
            'OKボタンを選べるようにしておく
            Me.lblOK.Enabled = True
            Me.lblCancel.Visible = False

            '不必要なグラフィック削除
            fo.Dispose()
            g.Dispose()
            '描写を表に反映
            Me.Disp.Refresh()
            '表示準備
            With Me.Disp
                .Visible = True
                .BringToFront()
                .Focus()
            End With
            Application.DoEvents()
        End Sub


        ''' <summary>
        ''' Redraws the subtotal. Every "count" in the formula becomes the value and every "price"
        ''' the value times num_price, so with formula "count x price" and num_price 500, value 3
        ''' gives "3 x 1500". The 70 by 25 box is placed from the full bitmap size less the area
        ''' position; for an 800 by 600 bitmap and an area at (100, 50) it sits at (600, 480). The
        ''' background copy is drawn over the box first so the old text disappears.
        ''' </summary>
        Private Sub count_CalcPrice(ByVal num_addValue As Integer)
            Dim fo As Font
            Dim g As Graphics
            Dim bgArea As Rectangle
            Dim drawArea As RectangleF

            '数式作成
            Dim mes_price As String = Me.mes_formula
            mes_price = mes_price.Replace("count", CStr(num_addValue))
            mes_price = mes_price.Replace("price", CStr(num_addValue * Me.num_price))

            g = Graphics.FromImage(Me.Disp.Image)

            '描写範囲の取得
            bgArea = New Rectangle(Me.bmp_button.Width - Me.num_DisplayAreaPositionX - 100, Me.bmp_button.Height - 70 - Me.num_DisplayAreaPositionY, 70, 25)
            g.DrawImage(Me.bmp_button, bgArea.Left, bgArea.Top, bgArea, GraphicsUnit.Pixel)

            drawArea = bgArea
            fo = New Font("MS UI Gothic", 14)

            CommonUtils.DrawText(g, mes_price, fo, drawArea, Color.White, StringAlignment.Far, StringAlignment.Center, False)
            'いらないGraphics削除
            fo.Dispose()
            g.Dispose()
            Me.Disp.Refresh()
        End Sub

        ''' <summary>
        ''' Each slider movement stores the value as the answer and redraws the subtotal. OK is
        ''' enabled only when the value is strictly above Minimum, so a slider at its minimum cannot
        ''' be confirmed.
        ''' </summary>
        Private Sub cCount_addCountEvent(ByRef num_cCount As Integer, ByRef flg_InputMethod As Boolean) Handles cSlider.ValueChanging
            '入力された値を設定
            Me.mse_MainString = num_cCount.ToString

            '小計再表示
            count_CalcPrice(num_cCount)

            'OKボタンを選べるようにする
            If num_cCount > Me.cSlider.Minimum Then
                Me.lblOK.Enabled = True
            Else
                Me.lblOK.Enabled = False
            End If
        End Sub
        ''' <summary>
        ''' True only after OK was clicked; before any click dlg_Result holds its default, which is
        ''' not OK.
        ''' </summary>
        Public Function IsConfirmed() As Boolean
            If Me.dlg_Result = DialogResult.OK Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Function GetInputText() As String
            Return mse_MainString
        End Function
        ''' <summary>
        ''' Call this only once the dialog is finished, because the subtotal and detail-area redraws
        ''' read from this copy.
        ''' </summary>
        Public Sub DisposeBackground()
            bmp_button.Dispose()
        End Sub

        ''' <summary>
        ''' Callback target handed to ope_OKTouch; it receives TextLine items and draws them in a
        ''' detail area to the right of the list. The area starts the SumWidth of the list key plus
        ''' 40 pixels right of the grid and 20 below its top. It is first restored from the
        ''' background copy. Each item is then drawn in an 18-pixel row, offset by its own Left and
        ''' Top, with item i at top + (i - 1) * 18, so the third item sits 36 pixels down. An empty
        ''' collection just clears the area.
        ''' </summary>
        Private Sub cList_itemStatusChenged(ByVal Field As Microsoft.VisualBasic.Collection)
            Dim rectB As Rectangle
            Dim item_Sp As TextLine
            Dim i As Integer
            '内容
            rectB = Nothing
            rectB.Location = New Point(CInt(Painter.LocalText.SumWidth(Me.mes_strigListFormat) + 40 + Me.cList.Left), Me.cList.Top + 20)
            rectB.Size = New Size(Me.sz_DisplayAreaSize.Width - Me.num_DisplayAreaPositionX - 2, Me.sz_DisplayAreaSize.Height - Me.num_DisplayAreaPositionY - 2)

            'GraphicsにBitmapのImageプロパティを設定する
            Using g As Graphics = Graphics.FromImage(Me.Disp.Image)
                'Graphicsオブジェクトの描画先を指定する
                g.DrawImage(Me.bmp_button, rectB.Left, rectB.Top, rectB, GraphicsUnit.Pixel)

                If Field.Count > 0 Then
                    For i = 1 To Field.Count
                        item_Sp = CType(Field.Item(i), TextLine)
                        '描写内容の確定
                        With item_Sp
                            DrawRichText(g, .GetDisplayText(), .GetFont(), .GetBoundsOffset(rectB.Left, rectB.Top + ((i - 1) * 18), rectB.Width, 18), .GetColor())
                        End With
                    Next
                End If
            End Using
            Me.Disp.Refresh()
        End Sub

        ''' <summary>
        ''' When a callback is set, it receives the row's cell under count_addString, plus a colon
        ''' and the suffix when one is set, together with a ListCallback for
        ''' cList_itemStatusChenged. For cell "A01" and suffix "x" the value is "A01:x".
        ''' </summary>
        Private Sub cList_MouseRowChanged(ByVal num_row As Integer, ByVal num_value As Integer) Handles cList.MouseRowChanged
            If Not IsNothing(Me.ope_OKTouch) Then
                Dim dlg_return As ListCallback
                Dim str_value As String = Me.cList.GetCellTextByHeader(num_row, Me.count_addString)
                If Me.mes_strigListFormat2 <> "" Then
                    str_value = str_value & ":" & Me.mes_strigListFormat2
                End If
                dlg_return = New ListCallback(AddressOf cList_itemStatusChenged)
                Me.ope_OKTouch.Invoke(str_value, dlg_return)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the answer on each row selection. An unlocked grid acts as single choice: the
        ''' answer is the selected row's cell while that row is checked, and OK follows its checked
        ''' state. A locked grid joins the cells of every checked row from 0 to MaxRowIndex with
        ''' colons, so rows 0 and 2 holding "A" and "C" give "A:C" once the trailing colon is cut.
        ''' With count_addString empty, the answer is cleared and OK is left unchanged.
        ''' </summary>
        Private Sub cList_listValueChanged(ByVal num_chkValue As Integer, ByVal flug_increse As Integer) Handles cList.RowSelected
            Me.mse_MainString = ""
            If Me.count_addString <> "" Then
                If Me.cList.IsLocked = False Then
                    If Me.cList.IsRowChecked(num_chkValue) Then
                        Me.mse_MainString = Me.cList.GetCellTextByHeader(num_chkValue, Me.count_addString)
                        Me.lblOK.Enabled = True
                    Else
                        Me.lblOK.Enabled = False
                    End If
                Else
                    Me.mse_MainString = ""
                    Dim i As Integer
                    For i = 0 To Me.cList.MaxRowIndex
                        If Me.cList.IsRowChecked(i) Then
                            Me.mse_MainString &= Me.cList.GetCellTextByHeader(i, Me.count_addString) & ":"
                        End If
                    Next

                    If Me.mse_MainString <> "" Then
                        Me.mse_MainString = Me.mse_MainString.Substring(0, Me.mse_MainString.Length - 1)
                        Me.lblOK.Enabled = True
                    Else
                        Me.lblOK.Enabled = False
                    End If
                End If

            End If


        End Sub


        ''' <summary>
        ''' Setting Handled drops these keys before they reach the text box; the colon is also the
        ''' character that joins list answers.
        ''' </summary>
        Private Sub cText_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cText.KeyPress
            Select Case e.KeyChar
                Case "/", ":", ";", "\", ".", ","
                    '区切り文字は入力させない
                    e.Handled = True
            End Select
        End Sub

        ''' <summary>
        ''' OK is enabled and the text taken as the answer only for 1 to count_inputMaxLength
        ''' characters. With the default of 10, an 11-character text clears the answer and disables
        ''' OK.
        ''' </summary>
        Private Sub cText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cText.TextChanged
            If cText.Text <> "" Then
                If cText.Text.Count <= Me.count_inputMaxLength Then
                    Me.lblOK.Enabled = True
                    Me.mse_MainString = cText.Text
                Else
                    '文字数オーバー
                    Me.lblOK.Enabled = False
                    Me.mse_MainString = ""
                End If
            Else
                Me.lblOK.Enabled = False
                Me.mse_MainString = ""
            End If
        End Sub

        ''' <summary>
        ''' The result is set before Confirmed is raised, so handlers can read it through
        ''' IsConfirmed; the overlay is hidden only after they return.
        ''' </summary>
        Private Sub lblOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOK.Click
            Me.dlg_Result = DialogResult.OK
            RaiseEvent Confirmed()
            Me.Disp.Visible = False
        End Sub

        ''' <summary>
        ''' Follows the same order as OK, with Cancel recorded.
        ''' </summary>
        Private Sub lblCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCancel.Click
            Me.dlg_Result = DialogResult.Cancel
            RaiseEvent Confirmed()
            Me.Disp.Visible = False
        End Sub

        Private Sub lblOK_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblOK.MouseLeave
            Me.lblOK.ForeColor = Color.White
        End Sub

        ''' <summary>
        ''' Gold while the pointer is over a label and white otherwise, which gives the text labels
        ''' button-like hover feedback.
        ''' </summary>
        Private Sub lblOK_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles lblOK.MouseEnter
            Me.lblOK.ForeColor = Color.Gold
        End Sub

        Private Sub lblCancel_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles lblCancel.MouseLeave
            Me.lblCancel.ForeColor = Color.White
        End Sub

        Private Sub lblCancel_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles lblCancel.MouseEnter
            Me.lblCancel.ForeColor = Color.Gold
        End Sub

        Private Sub Disp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Disp.Click

        End Sub

        Public Delegate Sub ConfirmHandler()
    End Class

    ''' <summary>
    ''' value is the string sent from the list. dlgReturnMSG is the delegate the receiver may call
    ''' to hand back lines to draw; in this module it is a ListCallback.
    ''' </summary>
    Public Delegate Sub ValueCallback(ByVal value As String, ByVal dlgReturnMSG As System.Delegate)
    ''' <summary>
    ''' Receives a collection of TextLine items for the detail area.
    ''' </summary>
    Public Delegate Sub ListCallback(ByVal clList As Microsoft.VisualBasic.Collection)

    ''' <summary>
    ''' A text template with an optional number, a font, colors and a box for placement. The
    ''' constructors that take no position put the box at (0, 0) with size 200 by 20, while the
    ''' empty constructor leaves all four values at 0.
    ''' </summary>
    Public Class TextLine
        Private mes_SpString As String
        Private str_color As String = "ffffff"
        ''' <summary>
        ''' The number inserted into the template; a negative value, -1 by default, means no number.
        ''' </summary>
        Private num_valueCoror As Integer = -1
        ''' <summary>
        ''' Hex color for the number; when it is empty, the number is inserted without a color tag.
        ''' </summary>
        Private flg_valueColor As String = "ffffff"
        Private num_sp_px As Integer
        Private num_sp_py As Integer
        Private num_sp_sx As Integer
        Private num_sp_sy As Integer
        ''' <summary>
        ''' Starts as Painter.MediumFont as read at construction, until SetFont replaces it.
        ''' </summary>
        Private fo_font As Font = Painter.MediumFont
        Private sting_aligument As StringAlignment = StringAlignment.Near
        Public Property Alignment() As StringAlignment
            Get
                Return Me.sting_aligument
            End Get
            Set(ByVal value As StringAlignment)
                Me.sting_aligument = value
            End Set
        End Property
        Public Sub SetFont(ByRef value As Font)
            Me.fo_font = value
        End Sub
        Public Function GetFont() As Font
            Return Me.fo_font
        End Function
        Public Sub New(ByVal mes As String)
            Me.mes_SpString = mes
            Me.num_sp_px = 0
            Me.num_sp_py = 0
            Me.num_sp_sx = 200
            Me.num_sp_sy = 20
        End Sub
        Public Sub New(ByVal mes As String, ByVal value As Integer)
            Me.mes_SpString = mes
            Me.num_sp_px = 0
            Me.num_sp_py = 0
            Me.num_sp_sx = 200
            Me.num_sp_sy = 20
            Me.num_valueCoror = value
        End Sub
        Public Sub New(ByVal mes As String, ByVal px As Integer, ByVal py As Integer, ByVal sx As Integer, ByVal sy As Integer)
            Me.mes_SpString = mes
            Me.num_sp_px = px
            Me.num_sp_py = py
            Me.num_sp_sx = sx
            Me.num_sp_sy = sy
        End Sub
        Public Sub New(ByVal mes As String, ByVal value As Integer, ByVal px As Integer, ByVal py As Integer, ByVal sx As Integer, ByVal sy As Integer)
            Me.mes_SpString = mes
            Me.num_valueCoror = value
            Me.num_sp_px = px
            Me.num_sp_py = py
            Me.num_sp_sx = sx
            Me.num_sp_sy = sy
        End Sub
        Public Function GetBounds() As Rectangle
            Return New Rectangle(Me.num_sp_px, Me.num_sp_py, Me.num_sp_sx, Me.num_sp_sy)
        End Function
        Public Function GetBoundsAt(ByVal pointX As Integer, ByVal pointY As Integer) As Rectangle
            Return New Rectangle(Me.num_sp_px + pointX, Me.num_sp_py + pointY, Me.num_sp_sx, Me.num_sp_sy)
        End Function
        ''' <summary>
        ''' Keeps the stored offset but takes the size from the caller; cList_itemStatusChenged uses
        ''' it to place each line in an 18-pixel row across the detail area.
        ''' </summary>
        Public Function GetBoundsOffset(ByVal pointX As Integer, ByVal pointY As Integer, ByVal sx As Integer, ByVal sy As Integer) As Rectangle
            Return New Rectangle(Me.num_sp_px + pointX, Me.num_sp_py + pointY, sx, sy)
        End Function

        ''' <summary>
        ''' Inserts the number when it is zero or more. Every "value" in the template is replaced,
        ''' or the number is appended when the template has none. With a value color the number is
        ''' wrapped in a color tag, so template "Stock: value", number 12 and color ff0000 give
        ''' "Stock: &lt;color ff0000&gt;12&lt;/color&gt;". With an empty color the result is "Stock:
        ''' 12", and a negative number returns the template unchanged.
        ''' </summary>
        Public Function GetDisplayText() As String
            If Me.num_valueCoror >= 0 AndAlso Me.flg_valueColor <> "" Then
                If Me.mes_SpString.IndexOf("value") >= 0 Then
                    Return Me.mes_SpString.Replace("value", "<color " & Me.flg_valueColor & ">" & Me.num_valueCoror & "</color>")
                Else
                    Return Me.mes_SpString & "<color " & Me.flg_valueColor & ">" & Me.num_valueCoror & "</color>"
                End If
            ElseIf Me.num_valueCoror >= 0 Then
                If Me.mes_SpString.IndexOf("value") >= 0 Then
                    Return Me.mes_SpString.Replace("value", Me.num_valueCoror)
                Else
                    Return Me.mes_SpString & Me.num_valueCoror
                End If
            Else
                Return Me.mes_SpString
            End If
        End Function
        ''' <summary>
        ''' The base color is parsed as hex behind a 0x prefix, the same way DrawRichText reads
        ''' color tags.
        ''' </summary>
        Public Function GetColor() As Color
            Return ColorTranslator.FromHtml("0x" & Me.str_color)
        End Function

        Public Property Template() As String
            Get
                Return Me.mes_SpString
            End Get
            Set(ByVal value As String)
                Me.mes_SpString = value
            End Set
        End Property

        Public Property BaseColorHex() As String
            Get
                Return Me.str_color
            End Get
            Set(ByVal value As String)
                Me.str_color = value
            End Set
        End Property

        Public Property NumericValue() As Integer
            Get
                Return Me.num_valueCoror
            End Get
            Set(ByVal value As Integer)
                Me.num_valueCoror = value
            End Set
        End Property

        Public Property ValueColorHex() As String
            Get
                Return Me.flg_valueColor
            End Get
            Set(ByVal value As String)
                Me.flg_valueColor = value
            End Set
        End Property

        Public Property Left() As Integer
            Get
                Return Me.num_sp_px
            End Get
            Set(ByVal value As Integer)
                Me.num_sp_px = value
            End Set
        End Property

        Public Property Top() As Integer
            Get
                Return Me.num_sp_py
            End Get
            Set(ByVal value As Integer)
                Me.num_sp_py = value
            End Set
        End Property

        Public Property BoxWidth() As Integer
            Get
                Return Me.num_sp_sx
            End Get
            Set(ByVal value As Integer)
                Me.num_sp_sx = value
            End Set
        End Property

        Public Property BoxHeight() As Integer
            Get
                Return Me.num_sp_sy
            End Get
            Set(ByVal value As Integer)
                Me.num_sp_sy = value
            End Set
        End Property

        Public Sub New()

        End Sub
    End Class
End Module
