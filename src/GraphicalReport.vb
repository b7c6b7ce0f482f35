''' <summary>
''' ノベルゲーム風のダイアログコントロール
''' </summary>
Partial Public Class GraphicalReport

    ''' <summary>
    ''' Chooses how SetText shows text: Scrolling replaces the whole text and adds a draggable
    ''' scrollbar when the text does not fit; Paged rolls the first text in line by line and appends
    ''' later text one line at a time.
    ''' </summary>
    Public Enum ReportMode As Integer
        Scrolling = 1
        Paged = 2
    End Enum

    ''' <summary>
    ''' Signature of the Selected event, which DisplayBox_Click raises only in Scrolling mode.
    ''' </summary>
    Public Delegate Sub SelectedHandler()

    Private Structure ScrollbarStyle
        Dim Highlight As Color
        Dim Margin As Integer
    End Structure

    Private Structure ScrollState
        ''' <summary>
        ''' Position is the index of the line drawn at the top; LastPosition is the index last
        ''' drawn, compared with Position so that a drag redraws only when the line changes.
        ''' </summary>
        Dim Position As Integer
        Dim LastPosition As Integer
        ''' <summary>
        ''' IsDragging is set by ScrollBar_MouseDown and cleared by ScrollBar_MouseUp; StartY is the
        ''' Y of the grab point inside the thumb, subtracted from the cursor so the thumb does not
        ''' jump to the cursor.
        ''' </summary>
        Dim IsDragging As Boolean
        Dim StartY As Single
    End Structure

    Private Structure ReportState
        Dim Scrollbar As ScrollbarStyle
        Dim Page As PageStyle
        Dim Scroll As ScrollState
        ''' <summary>
        ''' Number of entries of TextLines in use; Reset sets it to zero, which makes the next Paged
        ''' SetText roll the text in afresh instead of appending.
        ''' </summary>
        Dim LineCount As Integer
        ''' <summary>
        ''' Thumb pixels per line of text; ScrollBar_MouseMove divides by it to turn the thumb's top
        ''' into a line index, and DisplayBox_MouseWheel multiplies by it to place the thumb.
        ''' </summary>
        Dim PixelsPerLine As Single
        Dim HasScrollbar As Boolean
        Dim VisibleLines As Integer             '1度に表示できる行数
        Dim Reserved As Integer
        Dim PageIndex As Integer
        Dim ScrollbarWidth As Integer
        Dim Image As Image                      '表示する背景イメージ
        Dim Mode As ReportMode
        ''' <summary>
        ''' Milliseconds slept on the calling thread between frames of the roll and between appended
        ''' lines.
        ''' </summary>
        Dim Delay As Integer
        ''' <summary>
        ''' Set by DisplayBox_MouseMove and cleared on MouseLeave; the wheel handler does nothing
        ''' unless it is set.
        ''' </summary>
        Dim IsActive As Boolean
    End Structure

    Private Structure PageStyle
        ''' <summary>
        ''' Background made by SetImage from the supplied image; Cls copies it into DisplayBox.Image
        ''' before each row redraw, so text is drawn over a fresh background.
        ''' </summary>
        Dim Buffer As Bitmap
        Dim TextColor As Color
        Dim Spacing As Integer
        Dim FontSize As Integer
        ''' <summary>
        ''' Uncoloured text, and text outside colour tags, is drawn with this colour; TextColor is
        ''' passed only to the background blend in SetImage.
        ''' </summary>
        Dim BackgroundColor As Color
    End Structure

    Public Event Selected As SelectedHandler

    ''' <summary>
    ''' Info is a field of a structure type, so assignments such as Info.Page.Spacing = value change
    ''' it in place; turning it into a property would make those nested assignments invalid.
    ''' </summary>
    Dim Info As ReportState
    ''' <summary>
    ''' Only the first Info.LineCount entries are valid; AppendText grows the array by one slot per
    ''' added line.
    ''' </summary>
    Dim TextLines() As String                   '実際にDispに表示している文字列

    '---------------------------------------------------------------------
    '   メソッド
    '---------------------------------------------------------------------

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only this constructor creates DisplayBox.Image and the page buffer, both at the size given
    ''' here; the drawing methods and Snapshot draw into them, and they are not resized if Size
    ''' changes later.
    ''' </summary>
    Public Sub New(BasePoint_ As System.Drawing.Point, Size As Size, md As ReportMode)
        InitializeComponent()

        Me.Location = BasePoint_
        Me.Size = Size
        DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)

        Info.Page.Buffer = New Bitmap(Me.Size.Width, Me.Size.Height)
        Info.Mode = md

        ' The scrollbar becomes a child of DisplayBox, so its Location is in DisplayBox client
        ' coordinates, the same space that ScrollBar_MouseMove converts the cursor into.
        DisplayBox.Controls.Add(ScrollBar)

        Preset()
    End Sub

    Private Sub Preset()

        Info.Page.BackgroundColor = Color.White
        Info.Page.FontSize = 12

        Info.Page.TextColor = Color.Black
        Info.Page.Spacing = 50
        Info.Scrollbar.Highlight = Color.Gold

        Info.Scrollbar.Margin = 1
        Info.ScrollbarWidth = 10
        ' Half a second between roll frames; ScrollbarWidth and Margin above set the thumb's width
        ' and its inset from the border.
        Info.Delay = 500

        ScrollBar.Visible = False
    End Sub

    ''' <summary>
    ''' Returns a new bitmap that the caller owns: the current display image, with the thumb's image
    ''' drawn over it at its on-screen position when the thumb is visible.
    ''' </summary>
    Public ReadOnly Property Snapshot As Bitmap
        Get
            Dim bmp As New Bitmap(DisplayBox.ClientSize.Width, DisplayBox.ClientSize.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.DrawImage(DisplayBox.Image, 0, 0, New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
                If ScrollBar.Visible Then
                    g.DrawImage(ScrollBar.Image, ScrollBar.Location.X, ScrollBar.Location.Y, _
                                New Rectangle(0, 0, ScrollBar.ClientSize.Width, ScrollBar.ClientSize.Height), GraphicsUnit.Pixel)
                End If
            End Using
            Return bmp
        End Get
    End Property

    ''' <summary>
    ''' Because frames are separated by Thread.Sleep, SetText in Paged mode blocks for about this
    ''' many milliseconds per frame.
    ''' </summary>
    Public Property FrameDelay As Integer
        Get
            Return Info.Delay
        End Get
        Set(value As Integer)
            Info.Delay = value
        End Set
    End Property

    Public Property Spacing As Integer
        Get
            Return Info.Page.Spacing
        End Get
        Set(value As Integer)
            Info.Page.Spacing = value
        End Set
    End Property

    Public Property TextColor As Color
        Get
            Return Info.Page.TextColor
        End Get
        Set(value As Color)
            Info.Page.TextColor = value
        End Set
    End Property

    Public Property HighlightColor As Color
        Get
            Return Info.Scrollbar.Highlight
        End Get
        Set(value As Color)
            Info.Scrollbar.Highlight = value
        End Set
    End Property

    Public Property BackgroundColor As Color
        Get
            Return Info.Page.BackgroundColor
        End Get
        Set(value As Color)
            Info.Page.BackgroundColor = value
        End Set
    End Property

    ''' <summary>
    ''' VisibleLines is derived from this size only inside SetImage, so a change takes full effect
    ''' after the next SetImage.
    ''' </summary>
    Public Property FontSize As Integer
        Get
            Return Info.Page.FontSize
        End Get
        Set(value As Integer)
            Info.Page.FontSize = value
        End Set
    End Property

    'テキストを表示するためにイメージを利用する
    Public Sub SetImage(ByRef I As Image)

        ' Must be called before SetText: until it runs, VisibleLines is zero and the row loop
        ' draws nothing. It ends with Reset, so any text shown before is dropped.
        Info.Image = I

        '文字列オブジェクトを生成
        Dim CurFont As New Font(Me.Font.Name, Info.Page.FontSize)

        ' Each row is the font height plus 2 pixels; for a 200 pixel tall control and an 18 pixel
        ' font, 200 \ 20 gives 10 rows, and any remainder is left blank.
        Info.VisibleLines = Me.Size.Height \ (CurFont.Height + 2)

        'イメージを描画する
        CommonUtils.BlendImageWithMatrix(Info.Image, Info.Page.Buffer, Me.Location, Me.Size, _
                     Info.Page.TextColor, Info.Page.Spacing)


        '初期化を行う
        Reset()
    End Sub

    'イメージに単一の文字列を表示する
    Private Sub ShowTextForImage(ByRef g As System.Drawing.Graphics, _
                                ByRef Rect As System.Drawing.RectangleF, _
                                TxtPart As String, _
                                cl As Color)

        'フォントオブジェクト
        Dim cfont As New Font(Me.Font.Name, Info.Page.FontSize)

        'ブラシオブジェクト
        Dim br As New SolidBrush(cl)

        'ｾｯﾄ: StringFormat
        Dim sf As New StringFormat
        ' Text starts at the rectangle's left edge and is centred vertically within its height.
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center

        '文字を描画します
        g.DrawString(TxtPart, cfont, br, Rect, sf)

        ' Font, brush and format are created per call and disposed here, so every drawn segment
        ' costs a fresh font.
        cfont.Dispose()
        br.Dispose()
        sf.Dispose()
    End Sub

    'イメージに文字列を表示する（行ベース）
    Private Sub ShowTextForImage(ByRef g As System.Drawing.Graphics, _
                                 DispNo As Integer, _
                                 Optional BasePos As Integer = 0)

        'フォントオブジェクト
        Dim CurFont As New Font(Me.Font.Name, Info.Page.FontSize)

        ' CurRect carries the running position along a row: its Left advances after each segment,
        ' and its Top stays fixed for the row.
        Dim CurRect As System.Drawing.RectangleF
        ' Inline tags have the form <color=#RRGGBB>text</color>; only this exact opening text is
        ' recognised.
        Dim DefaultBColor As String = "<color=#"
        Dim DefaultFColor As String = "</color>"
        ' FontEdLoc is the index just past the last consumed closing tag, where the next plain run
        ' starts; FontStLoc is the index of the next opening tag, or -1.
        Dim FontEdLoc As Integer = 0
        Dim FontStLoc As Integer = 0
        ' PartX widens each measured rectangle by half a pixel before drawing; PartY is added to
        ' the advance after each segment.
        Dim PartX As Double = 0.5
        Dim PartY As Double = 0.5

        'ｾｯﾄ: StringFormat
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center

        'ノーマルテキストであったら表示開始位置を0に再設定する
        If BasePos < 0 Then BasePos = 0

        'クリアする
        Cls()

        '文字を描画する
        For i As Integer = 0 To Info.VisibleLines - BasePos - 1

            '配列を超えていないかチェック
            If i + DispNo < Info.LineCount Then

                'フルカラーであるか？
                If TextLines(i + DispNo).IndexOf("\") >= 0 Then

                    ' A backslash marks a whole-line colour: the text before the first backslash
                    ' is drawn in the hex colour after it, and anything after a second backslash
                    ' is dropped; for Hello\FF0000 the word Hello is drawn in red.
                    Dim TCol() As String = TextLines(i + DispNo).Split(CChar("\"))
                    Dim TColor As Color = System.Drawing.ColorTranslator.FromHtml("#" & TCol(1))
                    ' Row y is 1 + (font height + 2) × (i + BasePos); with an 18 pixel font, i = 2
                    ' and BasePos = 3, the row starts at y = 101.
                    CurRect.Location = New PointF(2, 1 + (CurFont.Height + 2) * i + BasePos * (CurFont.Height + 2))
                    CurRect.Size = New Size(Me.Size.Width - 2, CurFont.Height + 2)
                    ShowTextForImage(g, CurRect, TCol(0), TColor)

                Else

                    '表示開始座標を決定
                    CurRect.Location = New PointF(2, 1 + (CurFont.Height + 2) * i + BasePos * (CurFont.Height + 2))

                    'ｾｯﾄ: 次の処理へ移る前に初期化する
                    FontEdLoc = 0
                    FontStLoc = 0

                    '現在の行の中でカラーコードにひっかかった部分があればそれを保存する
                    '（カラーコードは与えられたフォーマットだけが有効になる）
                    FontStLoc = TextLines(i + DispNo).IndexOf(DefaultBColor)

                    '現在の行にカラーコードがあるのかどうか
                    If FontStLoc >= 0 Then

                        'シーケンス1: 座標が判明している部分を描画する
                        '（現在の行にある複数のカラーコードをチェックする）
                        Do While (FontStLoc >= 0)

                            'カラーコードの位置を特定する
                            Dim CloseBase As Integer = TextLines(i + DispNo).IndexOf(">", FontStLoc)

                            'カラーコードの16進列を取得する
                            Dim ColorNum As String = ""
                            ' ColorNum is the text between '#' and the next '>', and stays empty
                            ' if no '>' follows. Tracing ab<color=#00FF00>cd</color>ef: the tag
                            ' starts at 2 and '>' is at 16, so ColorNum is the six characters from
                            ' index 10.
                            If CloseBase >= 0 Then ColorNum = TextLines(i + DispNo).Substring(FontStLoc + DefaultBColor.Length, CloseBase - (FontStLoc + DefaultBColor.Length))

                            'カラーコードの文字列の終端を表す位置を知る必要がある
                            Dim FontEndLoc As Integer = TextLines(i + DispNo).IndexOf(DefaultFColor, FontStLoc)

                            '直前まで書き込むべき文字列があれば描画する
                            If FontEdLoc < FontStLoc Then

                                ' Plain text between the previous closing tag and this opening
                                ' tag; in the trace it is "ab" (indices 0 to 1) on the first pass.
                                Dim Normal As String = TextLines(i + DispNo).Substring(FontEdLoc, FontStLoc - FontEdLoc)

                                'テキストの表示幅が変わると次に表示するテキストの座標が変わるので
                                '描画した後にサイズを調べる
                                CurRect.Size = g.MeasureString(Normal, CurFont, 1000, sf)
                                CurRect.Size = New SizeF(CSng(CurRect.Width + PartX), CurRect.Height)
                                ShowTextForImage(g, CurRect, Normal, Info.Page.BackgroundColor)

                                ' The next segment starts where this one ends, using the width
                                ' from CommonUtils.MeasureTextWidth rather than the MeasureString
                                ' box, plus PartY.
                                CurRect.Location = New PointF( _
                                                CSng(CurRect.Left + CommonUtils.MeasureTextWidth(g, CurFont, Normal) + PartY), _
                                                CurRect.Top)
                            End If

                            '- チェック
                            If CloseBase < FontEndLoc AndAlso FontEndLoc < TextLines(i + DispNo).Length Then

                                'シーケンス2: 座標が決定している部分を描画する
                                ' ※FontEndLocがマイナスでないことと、
                                ' 　FontEndLocがテキストの最後でないことをチェックする
                                Dim ColorPart As String = TextLines(i + DispNo).Substring(CloseBase + 1, FontEndLoc - CloseBase - 1)

                                '文字列を描画する
                                Dim Color As Color = System.Drawing.ColorTranslator.FromHtml("#" & ColorNum)
                                ' In the trace FontEndLoc is 19, so ColorPart is Substring(17, 2)
                                ' = "cd", drawn in the colour parsed from ColorNum.
                                CurRect.Size = g.MeasureString(ColorPart, CurFont, 1000, sf)
                                CurRect.Size = New SizeF(CSng(CurRect.Width + PartX), CurRect.Height)
                                ShowTextForImage(g, CurRect, ColorPart, Color)

                                CurRect.Location = New PointF( _
                                                CSng(CurRect.Left + CommonUtils.MeasureTextWidth(g, CurFont, ColorPart) + PartY), _
                                                CurRect.Top)
                            Else
                                ' Reached when no closing tag follows the '>' (FontEndLoc is -1 or
                                ' lies before CloseBase); the loop stops, and the rest of the row
                                ' after the segments already drawn is not drawn.
                                Exit Do
                            End If

                            'チェックループのための処理
                            FontStLoc = TextLines(i + DispNo).IndexOf(DefaultBColor, FontEndLoc)
                            ' The next search starts at the closing tag, and FontEdLoc moves past
                            ' it, to 27 in the trace, so a later plain run or tail starts there.
                            FontEdLoc = FontEndLoc + DefaultFColor.Length

                            '- チェック
                            If FontStLoc = -1 AndAlso FontEdLoc < TextLines(i + DispNo).Length Then

                                'シーケンス3: カラーコード以降の文字列を描画する
                                Dim BackParts As String = TextLines(i + DispNo).Substring(FontEdLoc, TextLines(i + DispNo).Length - FontEdLoc)
                                ' Runs only after the last tag of the row; in the trace FontStLoc
                                ' is -1 and 27 < 29, so the tail "ef" is drawn.
                                CurRect.Size = g.MeasureString(BackParts, CurFont, 1000, sf)
                                CurRect.Size = New SizeF(CSng(CurRect.Width + PartX), CurRect.Height)
                                ShowTextForImage(g, CurRect, BackParts, Info.Page.BackgroundColor)

                                CurRect.Location = New PointF( _
                                                CSng(CurRect.Left + CommonUtils.MeasureTextWidth(g, CurFont, BackParts) + PartY), _
                                                CurRect.Top)
                            End If
                        Loop

                    Else

                        'カラーコードがない文字列を描画する
                        '（行の終端を見越して、高さのみフォントの高さ+2を保つ）
                        CurRect.Size = New Size(Me.Size.Width - 1, CurFont.Height + 2)
                        ' A row without tags is drawn in one call across almost the whole width.
                        ShowTextForImage(g, CurRect, TextLines(i + DispNo), Info.Page.BackgroundColor)

                    End If
                End If
            End If
        Next

        CurFont.Dispose()
        sf.Dispose()

        'Z-ORDER
        DisplayBox.Refresh()
    End Sub

    '行を順に流しながら表示する
    Private Sub ShowTextForImage(ByRef Text_ As String)

        ' Lines are split only on CR LF pairs (each pair becomes a NUL, then the string is split
        ' on NUL); a lone CR or LF stays inside its line.
        Dim Lines() As String = Text_.Replace(vbCrLf, vbNullChar).Split(CChar(vbNullChar))

        Dim Line As Integer
        Dim Height As Integer
        ' The new text replaces whatever TextLines held.
        ReDim TextLines(Lines.Length - 1)
        Info.LineCount = Lines.Length

        'ｾｯﾄ: 文字列を取得
        For Counter As Integer = 0 To Lines.Length - 1
            TextLines(Counter) = Lines(Counter)
        Next

        Dim g As Graphics = Graphics.FromImage(DisplayBox.Image)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Text of at most VisibleLines \ 2 lines skips the roll. It is drawn once, starting
        ' VisibleLines - Lines.Length rows down.
        If Info.VisibleLines \ 2 > (Lines.Length - 1) Then

            'すべての文字を表示できるなら
            ShowTextForImage(g, 0, Info.VisibleLines - Lines.Length)

        Else

            ShowTextForImage(g, 0, Info.VisibleLines \ 2)
            ' The thread sleeps with the frame already on screen, because the row method ends with
            ' DisplayBox.Refresh.
            Threading.Thread.Sleep(Info.Delay)

            For Counter As Integer = 1 To Lines.Length - Info.VisibleLines \ 2

                If Info.VisibleLines \ 2 + Counter < Info.VisibleLines Then
                    Height = 0
                Else
                    Height = Info.VisibleLines \ 2 + Counter - Info.VisibleLines
                End If

                Line = Info.VisibleLines \ 2 - Counter
                If Line < 0 Then Line = 0

                ShowTextForImage(g, Height, Line)
                Threading.Thread.Sleep(Info.Delay)
            Next
        End If

        g.Dispose()

    End Sub

    '表示中の文字列に行を追加し、1行ずつ流す（最後の行が最下段に来る）
    Private Sub AppendText(ByRef Text_ As String)

        ' Adds lines to the text already shown and redraws after each one, so the text moves up a
        ' line at a time.
        Dim Lines() As String = Text_.Replace(vbCrLf, vbNullChar).Split(CChar(vbNullChar))

        Dim g As Graphics = Graphics.FromImage(DisplayBox.Image)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        For Counter As Integer = 0 To Lines.Length - 1
            ' ReDim Preserve grows the array by one slot per line and keeps the earlier lines.
            ReDim Preserve TextLines(Info.LineCount)
            TextLines(Info.LineCount) = Lines(Counter)
            Info.LineCount += 1

            If Info.LineCount <= Info.VisibleLines Then
                ShowTextForImage(g, 0, Info.VisibleLines - Info.LineCount)
            Else
                ShowTextForImage(g, Info.LineCount - Info.VisibleLines, 0)
            End If
            Threading.Thread.Sleep(Info.Delay)
        Next

        g.Dispose()

    End Sub

    '全体を表示し、必要ならスクロールバーを出す
    Private Sub ShowScrollableText(ByRef Text_ As String)

        Dim Lines() As String = Text_.Replace(vbCrLf, vbNullChar).Split(CChar(vbNullChar))
        Dim Rate As Single
        Dim g As Graphics

        ReDim TextLines(Lines.Length - 1)
        Info.LineCount = Lines.Length
        ' Position and LastPosition restart at 0, so the view and the drag comparison start at the
        ' top.
        Info.Scroll.Position = 0
        Info.Scroll.LastPosition = 0

        g = Graphics.FromImage(DisplayBox.Image)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        For Counter As Integer = 0 To Lines.Length - 1
            TextLines(Counter) = Lines(Counter)
        Next

        ShowTextForImage(g, 0, 0)

        If Info.VisibleLines < Info.LineCount Then
            Info.HasScrollbar = True
            ' Thumb height is the inner height scaled by VisibleLines / LineCount: with height
            ' 200, Margin 1, 10 rows and 40 lines, Rate 0.25 gives 198 × 0.25 = 49.5, which CInt
            ' rounds to 50.
            Rate = CSng(Info.VisibleLines / Info.LineCount)

            ScrollBar.Location = New Point(Me.Size.Width - Info.ScrollbarWidth - 1, Info.Scrollbar.Margin)
            ScrollBar.Size = New Size(Info.ScrollbarWidth, CInt((Me.Size.Height - Info.Scrollbar.Margin * 2) * Rate))

            ' A thumb shorter than 10 pixels is raised to 10, and PixelsPerLine is then spread
            ' over LineCount - 1 lines.
            If ScrollBar.Size.Height < 10 Then
                ScrollBar.Size = New Size(ScrollBar.Size.Width, 10)
                Info.PixelsPerLine = CSng((Me.Size.Height - ScrollBar.Size.Height) / (Info.LineCount - 1))
            Else
                ' Otherwise the travel (height minus thumb) is spread over LineCount + 1 -
                ' VisibleLines steps; in the example (200 - 50) / 31 ≈ 4.84 pixels per line.
                Info.PixelsPerLine = CSng((Me.Size.Height - ScrollBar.Size.Height) / (Info.LineCount + 1 - Info.VisibleLines))
            End If

            ScrollBar.Visible = True
        Else
            Info.HasScrollbar = False
            ScrollBar.Visible = False
        End If

        g.Dispose()
    End Sub

    ''' <summary>
    ''' Empty text is ignored. Scrolling mode replaces the text; Paged mode rolls text in when
    ''' nothing is shown (LineCount 0, as after Reset) and appends otherwise.
    ''' </summary>
    Public Sub SetText(NewText As String)
        If NewText = "" Then Return

        If Info.Mode = ReportMode.Scrolling Then
            ShowScrollableText(NewText)
        ElseIf Info.LineCount = 0 Then
            ShowTextForImage(NewText)
        Else
            AppendText(NewText)
        End If
    End Sub

    '背景イメージと枠線で表示をクリアする
    Private Sub Cls()
        ' Repaints the whole display with the background buffer, then draws the border in the
        ' highlight colour at the scrollbar margin; each row redraw starts here, so no old text
        ' survives.
        Dim g As Graphics = Graphics.FromImage(DisplayBox.Image)
        g.DrawImage(Info.Page.Buffer, 0, 0, New Rectangle(0, 0, Me.Size.Width, Me.Size.Height), GraphicsUnit.Pixel)
        CommonUtils.DrawBorder(g, Me.Size.Width, Me.Size.Height, Info.Scrollbar.Margin, Info.Scrollbar.Highlight)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Empties the view and forgets the text; LineCount 0 makes the next Paged SetText roll in from
    ''' scratch.
    ''' </summary>
    Public Sub Reset()
        Info.PageIndex = 0
        Info.LineCount = 0
        Cls()
        ScrollBar.Visible = False
        DisplayBox.Refresh()
    End Sub

    ''' <summary>
    ''' Clicks are reported only in Scrolling mode.
    ''' </summary>
    Private Sub DisplayBox_Click(sender As Object, e As EventArgs) Handles DisplayBox.Click
        If Info.Mode = ReportMode.Scrolling Then
            RaiseEvent Selected()
        End If
    End Sub

    Private Sub DisplayBox_MouseLeave(sender As Object, e As EventArgs) Handles DisplayBox.MouseLeave
        Info.IsActive = False
    End Sub

    ''' <summary>
    ''' In Paged mode this does nothing. Focusing DisplayBox lets it receive wheel events, and
    ''' setting IsActive enables DisplayBox_MouseWheel; both happen only when a scrollbar is shown.
    ''' </summary>
    Private Sub DisplayBox_MouseMove(sender As Object, e As MouseEventArgs) Handles DisplayBox.MouseMove
        If Info.Mode <> ReportMode.Paged Then
            If Not Info.HasScrollbar Then Exit Sub
            DisplayBox.Focus()
            Info.IsActive = True
        End If
    End Sub

    Private Sub ScrollBar_MouseDown(sender As Object, e As MouseEventArgs) Handles ScrollBar.MouseDown
        Info.Scroll.IsDragging = True
        ' e.Y is relative to the thumb, so it is the grab offset kept for the drag.
        Info.Scroll.StartY = e.Y
    End Sub

    Private Sub ScrollBar_MouseMove(sender As Object, e As MouseEventArgs) Handles ScrollBar.MouseMove
        If Not Info.Scroll.IsDragging Then Exit Sub

        ' The cursor in DisplayBox coordinates, minus the grab offset, gives the thumb's new top.
        Dim Pos As Point = DisplayBox.PointToClient(System.Windows.Forms.Cursor.Position)
        ' The thumb moves only while its new top is below the top margin and its bottom stays
        ' inside the control; other moves are ignored, so ScrollBar_MouseUp snaps the thumb to the
        ' ends.
        If Pos.Y - Info.Scroll.StartY > Info.Scrollbar.Margin Then
            If Pos.Y - Info.Scroll.StartY <= Me.Size.Height - ScrollBar.Size.Height Then
                ScrollBar.Location = New Point(ScrollBar.Location.X, CInt(Pos.Y - Info.Scroll.StartY))
                Info.Scroll.Position = CInt(Fix((ScrollBar.Location.Y - Info.Scrollbar.Margin) / Info.PixelsPerLine))

                If Info.LineCount < Info.Scroll.Position + Info.VisibleLines Then
                    Info.Scroll.Position = Info.LineCount - Info.VisibleLines
                End If

                ' Redrawing only when the line changes avoids a repaint for every pixel of drag.
                If Info.Scroll.Position <> Info.Scroll.LastPosition Then
                    Dim g As Graphics = Graphics.FromImage(DisplayBox.Image)
                    ShowTextForImage(g, Info.Scroll.Position, 0)
                    DisplayBox.Refresh()
                    Info.Scroll.LastPosition = Info.Scroll.Position
                    g.Dispose()
                End If
            End If
        End If
    End Sub

    Private Sub ScrollBar_MouseUp(sender As Object, e As MouseEventArgs) Handles ScrollBar.MouseUp
        Info.Scroll.IsDragging = False

        ' Snaps the thumb to the top margin at the first line, or to the bottom margin when the
        ' last page is shown.
        If Info.Scroll.Position = 0 Then
            ScrollBar.Location = New Point(ScrollBar.Location.X, Info.Scrollbar.Margin)
        ElseIf Info.Scroll.Position = Info.LineCount - Info.VisibleLines Then
            ScrollBar.Location = New Point(ScrollBar.Left, Me.Size.Height - ScrollBar.Height - Info.Scrollbar.Margin)
        End If
    End Sub

    ''' <summary>
    ''' Steps the view one line per wheel event and keeps the thumb in step through PixelsPerLine.
    ''' </summary>
    Private Sub DisplayBox_MouseWheel(sender As Object, e As MouseEventArgs) Handles DisplayBox.MouseWheel
        If Not Info.IsActive Then Exit Sub

        Dim g As Graphics

        ' A negative Delta means the wheel turned toward the user, which moves to later lines.
        If e.Delta < 0 Then
            If Info.Scroll.Position = Info.LineCount - Info.VisibleLines + 1 Then Exit Sub

            ' When one more step would reach or pass the start of the last page, the view jumps
            ' there and the thumb goes to the bottom edge.
            If Info.LineCount <= Info.VisibleLines + Info.Scroll.Position + 1 Then
                Info.Scroll.Position = Info.LineCount - Info.VisibleLines
                ScrollBar.Location = New Point(ScrollBar.Location.X, Me.Size.Height - ScrollBar.Size.Height)
            Else
                Info.Scroll.Position += 1
                ' Thumb top is Margin plus PixelsPerLine × Position, truncated.
                ScrollBar.Location = New Point(ScrollBar.Location.X, CInt(Info.Scrollbar.Margin + Fix(Info.PixelsPerLine * Info.Scroll.Position)))
            End If
        Else
            If Info.Scroll.Position = 0 Then Exit Sub

            If Info.Scroll.Position - 1 <= 0 Then
                Info.Scroll.Position = 0
                ScrollBar.Location = New Point(ScrollBar.Location.X, Info.Scrollbar.Margin)
            Else
                Info.Scroll.Position -= 1
                ScrollBar.Location = New Point(ScrollBar.Location.X, CInt(Info.Scrollbar.Margin + Fix(Info.PixelsPerLine * Info.Scroll.Position)))
            End If
        End If

        ' The whole view is redrawn from the new first line.
        g = Graphics.FromImage(DisplayBox.Image)
        ShowTextForImage(g, Info.Scroll.Position, 0)
        g.Dispose()
        DisplayBox.Refresh()
    End Sub

End Class
