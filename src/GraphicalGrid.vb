''' <summary>
''' Paints a scrollable, sortable grid of rows into a bitmap shown in DisplayBox, with the
''' ScrollBarBox child acting as the scroll thumb, and reports hover, click, check and leave
''' activity to the host through events. Every method shares the dGrid structure. LoadGrid must run
''' first: it stores the header Collection and the row ArrayList, sizes the control, and builds
''' BackdropImage (the blended background plus frame, header and scroll track) and GraphImage.
''' DrawGrid then repaints any run of display rows by copying the matching slice of BackdropImage
''' and drawing each cell according to its column kind. Mouse move keeps MouseRow, SelectedRow and
''' SelectedCol current, and the click, wheel and thumb-drag handlers read them to sort, check,
''' select or scroll before calling DrawGrid again.
''' </summary>
Public Class GraphicalGrid

#Region "デリゲート/イベント"

    ''' <summary>
    ''' The second argument carries dGrid.SelectedCol, the zero-based column under the pointer, not
    ''' a column count; the first is the zero-based index into the row list.
    ''' </summary>
    Public Delegate Sub RowSelectHandler(ByVal SelectRow As Integer, ByVal DataCols As Integer)
    Public Delegate Sub MouseRowHandler(ByVal MouseRow As Integer, ByVal DataCols As Integer)
    Public Delegate Sub RowLeaveHandler()
    Public Delegate Sub SoundPlayHandler(ByVal SoundName As String)
    ''' <summary>
    ''' Raised from a mouse press on a data row while LiveUpdate is on, handing over the selected
    ''' row index and the DisplayBox picture box itself.
    ''' </summary>
    Public Delegate Sub RowSelectTargetHandler(ByVal RowSelect As Integer, ByVal Target As System.Windows.Forms.PictureBox)
    Public Delegate Sub RowCheckedHandler(ByVal CheckedRow As Integer)
    ''' <summary>
    ''' Carries the unchanged sender and arguments of DisplayBox.GiveFeedback, so the host can react
    ''' while a drag started on the grid is in progress.
    ''' </summary>
    Public Delegate Sub FeedbackHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs)

    ''' <summary>
    ''' Raised on a click in the data area, after any check toggle has already been applied and
    ''' repainted.
    ''' </summary>
    Public Event RowSelected As RowSelectHandler

    ''' <summary>
    ''' Raised when the pointer moves onto a different data row and after each wheel scroll, with
    ''' the data index now under the pointer.
    ''' </summary>
    Public Event MouseRowChanged As MouseRowHandler

    ''' <summary>
    ''' Raised when the pointer leaves the data rows or the control while it was over a data row
    ''' (MouseRow above 0).
    ''' </summary>
    Public Event RowLeave As RowLeaveHandler

    ''' <summary>
    ''' Raised only after a header sort in single-check mode when a row was checked, with the new
    ''' index of the row whose check text is "1".
    ''' </summary>
    Public Event RowChecked As RowCheckedHandler

    Public Event SoundPlay As SoundPlayHandler 'サウンド再生用イベント

    Public Event RowSelectTarget As RowSelectTargetHandler

    Public Event FeedbackGiven As FeedbackHandler

#End Region

#Region "構造体/変数"

    ''' <summary>
    ''' Set only by the second constructor; every trace call to Painter.Items.AppendText is skipped
    ''' while it is False.
    ''' </summary>
    Private bLogging As Boolean = False
    ''' <summary>
    ''' Built from Application.StartupPath when the field initializer runs, which is before any
    ''' constructor body.
    ''' </summary>
    Private LogPath As String = Application.StartupPath & "\log.txt"
    ''' <summary>
    ''' A structure, so all edits go straight into this field; copying it into a local variable and
    ''' changing the copy would leave the grid's state untouched.
    ''' </summary>
    Private dGrid As GridState
    ''' <summary>
    ''' Column definitions are keyed "header1", "header2" and so on, so zero-based column icol is
    ''' always looked up as "header" &amp; (icol + 1).
    ''' </summary>
    Private pHeaderSet As Collection
    ''' <summary>
    ''' Holds the caller's own list, not a copy, so header sorting reorders the caller's list as
    ''' well; each item is cast to Row, and index 0 is the first data row.
    ''' </summary>
    Private pDataSet As ArrayList
    ''' <summary>
    ''' Handed to RowComparer on each header sort, and reset by LoadGrid when bDispUpdate is True.
    ''' </summary>
    Private pSorter As New ColumnSortState

#End Region

#Region "偽コンストラクタ"

    ''' <summary>
    ''' Only builds the designer components; SetInitilaVariblesForDGrid is not called here, so row
    ''' height, row count, colours and widths all start at zero or empty, and BaseImage stays
    ''' Nothing.
    ''' </summary>
    Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' g is the image that the backdrop and bar images are blended from on every LoadGrid; the
    ''' reference is kept, not the pixels, so later changes to that bitmap show up at the next load.
    ''' </summary>
    Sub New(ByVal Location As Point, ByRef g As Bitmap, Optional ByVal Logging As Boolean = False)
        InitializeComponent()

        bLogging = Logging

        If bLogging Then
            ' The backslashes make the slash and colon literal, so the timestamp keeps these
            ' separators whatever the current culture's date and time separators are.
            Painter.Items.AppendText(LogPath, Now.ToString("yyyy\/MM\/dd HH\:mm\:ss") & " LoggingStart")
            Painter.Items.AppendText(LogPath, "New")
        End If

        Me.Location = Location
        dGrid.BaseImage = g

        ' Making the thumb a child of DisplayBox puts its Location in DisplayBox pixels, which is
        ' why thumb positions below are computed from row heights and why Snapshot can draw it at
        ' that Location.
        DisplayBox.Controls.Add(Me.ScrollBarBox)

        If bLogging Then
            Painter.Items.AppendText(LogPath, "Init")
        End If

        ' Defaults are applied last, so any style property the host sets afterwards overrides
        ' them; most take effect when LoadGrid next builds the images.
        SetInitilaVariblesForDGrid()
        DisplayBox.AllowDrop = True
    End Sub

#End Region

#Region "構造体"

    ''' <summary>
    ''' Width and BorderWidth come from properties; ScrollBarTravel and Top are filled by
    ''' DrawScrollBar and read by the wheel and drag handlers to place the thumb.
    ''' </summary>
    Private Structure ScrollBarStyle
        Public ScrollBarTravel As Integer   'スクロールバー移動範囲
        Public Width As Integer             'スクロールバー幅
        Public BorderWidth As Integer       'スクロール枠サイズ
        Public [Step] As Integer            'ホイール１回あたりの移動行数
        Public Top As Integer               'スクロール開始位置
        Public BorderColor As Color         'スクロール枠色
    End Structure 'スクロール設定

    Private Structure LineStyle
        Public BorderColor As Color
        Public LineWidth As Integer         '枠線幅
        Public LightColor As Color          '明るい側の枠線色
        Public DarkColor As Color           '暗い側の枠線色
    End Structure 'フレーム設定

    ''' <summary>
    ''' BackdropImage is the full-size background with frame, header and scroll track already drawn;
    ''' DrawGrid and the check drawing copy regions of it back to erase cells before repainting
    ''' them.
    ''' </summary>
    Private Structure BackdropStyle
        Public BackdropImage As Bitmap      '基本ページ
        Public BackdropColor As Color       'ベース色
        Public BackdropIndex As Integer
    End Structure 'フレーム設定

    ''' <summary>
    ''' GraphImage covers the whole control; a bar cell copies the slice at its own coordinates, so
    ''' the bar shows this image rather than a flat fill.
    ''' </summary>
    Private Structure GraphStyle
        Public GraphColor As Color          'グラフ背景色
        Public GraphWidth As Integer
        Public GraphImage As Bitmap
    End Structure 'グラフ設定

    ''' <summary>
    ''' Rows are counted in three ways. Display rows count from the top of the control, with the
    ''' header as row 0. Data-area rows count from the first row under the header. Data indexes
    ''' count into pDataSet. FirstVisibleRow, CheckedRow, HighlightedRow and SelectedRow are data
    ''' indexes (SelectedRow is 0 while the pointer is over the header), MouseRow is a display row,
    ''' and LastVisibleRow is the number of display rows. ColumnCount is the index of the last shown
    ''' column, or -1 when none is shown, and ColumnStarts(i) is the left x of column i.
    ''' </summary>
    Private Structure GridState
        Public MaxRow As Integer
        Public MaxCol As Integer
        Public ViewStartRow As Integer
        Public ViewStartCol As Integer
        Public SelectedRow As Integer
        Public SelectedCol As Integer
        Public LastVisibleRow As Integer
        Public ColumnCount As Integer
        Public FirstVisibleRow As Integer
        Public PrevFirstRow As Integer
        Public HeaderRows As Integer        'ヘッダー行数
        Public ViewRows As Integer          '表示行数
        Public RowPixelHeight As Integer    '１行あたりの高さ
        Public IsLockedState As Boolean     'チェック行保持FLG
        Public CheckedRow As Integer        'チェック行
        Public CheckColumn As Integer       'チェック列
        Public CellSize As Integer          'グリッドフォントサイズ
        Public HeaderSize As Integer        'ヘッダフォントサイズ
        Public CellColor As Color           'グリッドフォントカラー
        Public HeaderColor As Color         'ヘッダフォントカラー
        Public ScrollRatio As Double        '１明細あたりのスクロールバー移動量
        Public ReservedValue As Integer
        Public MouseRow As Integer          'マウスカーソル位置の行
        Public ContentWidth As Integer      'グリッド幅
        Public PendingValue As Integer
        Public HighlightedRow As Integer    '選択枠表示行
        Public LastMouseX As Integer        'マウスX座標（前回）
        Public SortEnabled As Boolean
        Public HasCheckColumn As Boolean
        Public IsDragging As Boolean        'マウスがグリッド内にあるFlg
        Public LiveUpdate As Boolean
        Public ColumnStarts() As Integer    'セル（列）開始座標配列
        Public BaseImage As Bitmap
        Public ScrollBarStyle As ScrollBarStyle    'スクロール設定構造
        Public ScrollState As ScrollState          'スクロール移動構造
        Public LineStyle As LineStyle              '枠線設定構造
        Public BackdropStyle As BackdropStyle      '背景設定構造
        Public GraphStyle As GraphStyle            'グラフ設定構造
    End Structure '画面設定構造

    ''' <summary>
    ''' StartY is the pointer's offset inside the thumb when a drag starts; IsDragging is True from
    ''' thumb press to release, and wheel scrolling is blocked meanwhile.
    ''' </summary>
    Private Structure ScrollState
        Public ReservedFirst As Integer
        Public ReservedSecond As Integer
        Public StartY As Integer
        Public ScrollImage As Bitmap        '画像
        Public ScrollColor As Color         '背景色
        Public IsDragging As Boolean
    End Structure 'スクロール移動

#End Region

#Region "グリッド合わせ"
    ''' <summary>
    ''' With these values the control shows 21 display rows of 20 pixels, 420 pixels high. The first
    ''' of them is the header, leaving 20 data rows before a scrollbar is needed.
    ''' </summary>
    Private Sub SetInitilaVariblesForDGrid()
        dGrid.RowPixelHeight = 20
        dGrid.ViewRows = 21                             '行数
        dGrid.HeaderRows = 1                            'ヘッダーの場所は１行目から
        dGrid.IsLockedState = False
        dGrid.CellColor = Color.Gold                    'テキストフォントカラー
        dGrid.CellSize = 12                             'テキストフォントサイズ
        dGrid.HeaderColor = Color.White
        dGrid.HeaderSize = 12
        dGrid.SortEnabled = True
        dGrid.LiveUpdate = False
        dGrid.BackdropStyle.BackdropColor = Color.Black
        dGrid.BackdropStyle.BackdropIndex = 50
        dGrid.LineStyle.BorderColor = Color.Gold
        dGrid.LineStyle.LineWidth = 1
        dGrid.LineStyle.LightColor = Color.White
        dGrid.LineStyle.DarkColor = Color.Black
        dGrid.GraphStyle.GraphColor = Color.SeaGreen
        dGrid.GraphStyle.GraphWidth = 50
        dGrid.ScrollBarStyle.Step = 1
        dGrid.ScrollBarStyle.Width = 20                 'スクロールバー横幅領域
        dGrid.ScrollBarStyle.BorderWidth = 1
        dGrid.ScrollBarStyle.BorderColor = Color.Gold
    End Sub
#End Region

#Region "画面設定用プロパティ"

    ''' <summary>
    ''' Replacing it takes effect at the next header click, which builds a new RowComparer from
    ''' whatever this holds.
    ''' </summary>
    Public Property Sorter() As ColumnSortState
        Get
            Return pSorter
        End Get
        Set(ByVal value As ColumnSortState)
            pSorter = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new bitmap that the caller owns, combining DisplayBox.Image with the thumb, which
    ''' is a separate child control and so not part of that image; DisplayBox.Image exists only
    ''' after LoadGrid has run.
    ''' </summary>
    Public ReadOnly Property Snapshot() As Bitmap
        Get
            Dim bmp As New Bitmap(DisplayBox.ClientSize.Width, DisplayBox.ClientSize.Height)
            Using g = Graphics.FromImage(bmp)
                ' This DrawImage overload copies the given source rectangle unscaled to point
                ' (0,0); here that is the whole client area.
                g.DrawImage(DisplayBox.Image, 0, 0, New Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
                If Me.ScrollBarBox.Visible = True Then
                    ' Without a thumb image, the thumb's BackColor is what shows on screen, so the
                    ' same colour is filled at its Location.
                    If Me.ScrollBarBox.Image Is Nothing Then
                        Using b As New SolidBrush(Me.ScrollBarBox.BackColor)
                            g.FillRectangle(b, New Rectangle(Me.ScrollBarBox.Location, Me.ScrollBarBox.ClientSize))
                        End Using
                    Else
                        g.DrawImage(Me.ScrollBarBox.Image, Me.ScrollBarBox.Location.X, Me.ScrollBarBox.Location.Y, New Rectangle(0, 0, Me.ScrollBarBox.ClientSize.Width, Me.ScrollBarBox.ClientSize.Height), GraphicsUnit.Pixel)
                    End If
                End If
            End Using
            Return bmp
        End Get
    End Property

    ''' <summary>
    ''' The light and dark line colours give header and cells their raised edges; they are read when
    ''' LoadGrid draws the frame and header, so changes show after the next LoadGrid.
    ''' </summary>
    Public Property LineLightColor() As Color
        Get
            Return dGrid.LineStyle.LightColor
        End Get
        Set(ByVal value As Color)
            dGrid.LineStyle.LightColor = value
        End Set
    End Property

    Public Property LineDarkColor() As Color
        Get
            Return dGrid.LineStyle.DarkColor
        End Get
        Set(ByVal value As Color)
            dGrid.LineStyle.DarkColor = value
        End Set
    End Property

#Region "スクロールバー関連---------------------------------------------------------"

    ''' <summary>
    ''' Added to the control width by LoadGrid when the scrollbar shows, and used by DrawScrollBar
    ''' for the track and thumb widths.
    ''' </summary>
    Public Property ScrollBarWidth() As Integer
        Get
            Return dGrid.ScrollBarStyle.Width
        End Get
        Set(ByVal value As Integer)
            dGrid.ScrollBarStyle.Width = value
        End Set
    End Property

    ''' <summary>
    ''' The thumb is inset by this on each side, so its width is ScrollBarWidth minus twice this
    ''' value.
    ''' </summary>
    Public Property ScrollBarBorderWidth() As Integer
        Get
            Return dGrid.ScrollBarStyle.BorderWidth
        End Get
        Set(ByVal value As Integer)
            dGrid.ScrollBarStyle.BorderWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Rows moved per wheel notch; the wheel handler clamps the move so it never passes row 0 or
    ''' the last page.
    ''' </summary>
    Public Property ScrollBarStep() As Integer
        Get
            Return dGrid.ScrollBarStyle.Step
        End Get
        Set(ByVal value As Integer)
            dGrid.ScrollBarStyle.Step = value
        End Set
    End Property

    Public Property ScrollBarBorderColor() As Color
        Get
            Return dGrid.ScrollBarStyle.BorderColor
        End Get
        Set(ByVal value As Color)
            dGrid.ScrollBarStyle.BorderColor = value
        End Set
    End Property
#End Region

#Region "グリッド表示設定項目------------------------------------------------------------"

    ''' <summary>
    ''' Counts display rows including the header; LoadGrid lowers the shown count to the data size
    ''' when all rows fit, and shows the scrollbar only when they do not.
    ''' </summary>
    Public Property VisibleRows() As Integer
        Get
            Return dGrid.ViewRows
        End Get
        Set(ByVal value As Integer)
            dGrid.ViewRows = value
        End Set
    End Property

    ''' <summary>
    ''' Every row position, the frame, the thumb geometry and the mouse hit test multiply or divide
    ''' by this, so it must be above zero before LoadGrid and before mouse handling.
    ''' </summary>
    Public Property RowHeight() As Integer
        Get
            Return dGrid.RowPixelHeight
        End Get
        Set(ByVal value As Integer)
            dGrid.RowPixelHeight = value
        End Set
    End Property

    ''' <summary>
    ''' False keeps at most one row checked and clears the previous one when another is clicked;
    ''' True lets each row's check toggle on its own, and CheckedRow is then not tracked.
    ''' </summary>
    Public Property IsLocked() As Boolean   'チェック行保持
        Get
            Return dGrid.IsLockedState
        End Get
        Set(ByVal value As Boolean)
            dGrid.IsLockedState = value
        End Set
    End Property

    ''' <summary>
    ''' Read on every text draw in DrawTextCore, so a change shows on the next repaint of a row.
    ''' </summary>
    Public Property CellFontSize() As Integer   'グリッドのフォントサイズプロパティ
        Get
            Return dGrid.CellSize
        End Get
        Set(ByVal value As Integer)
            dGrid.CellSize = value
        End Set
    End Property

    ''' <summary>
    ''' Read only in DrawHeader, so a change shows after the next LoadGrid.
    ''' </summary>
    Public Property HeaderFontSize() As Integer   'ヘッダーのフォントサイズプロパティ
        Get
            Return dGrid.HeaderSize
        End Get
        Set(ByVal value As Integer)
            dGrid.HeaderSize = value
        End Set
    End Property

    Public Property HeaderTextColor() As Color            'ヘッダーのフォントカラープロパティ
        Get
            Return dGrid.HeaderColor
        End Get
        Set(ByVal value As Color)
            dGrid.HeaderColor = value
        End Set
    End Property

    ''' <summary>
    ''' Default colour for cell text whose alt text is "0" or empty; it is read at each repaint.
    ''' </summary>
    Public Property CellTextColor() As Color                 'グリッドのフォントカラープロパティ
        Get
            Return dGrid.CellColor
        End Get
        Set(ByVal value As Color)
            dGrid.CellColor = value
        End Set
    End Property

    ''' <summary>
    ''' When False, a header click does nothing; clicks on data rows are unaffected.
    ''' </summary>
    Public Property AllowSorting() As Boolean
        Get
            Return dGrid.SortEnabled
        End Get
        Set(ByVal value As Boolean)
            dGrid.SortEnabled = value
        End Set
    End Property
#End Region

#Region "Backカラープロパティ"
    ''' <summary>
    ''' Thumb colour, used only when no thumb image has been set.
    ''' </summary>
    Public Property ScrollBackColor() As Color   'スクロールバーカラープロパティ
        Get
            Return dGrid.ScrollState.ScrollColor
        End Get
        Set(ByVal value As Color)
            dGrid.ScrollState.ScrollColor = value
        End Set
    End Property

    ''' <summary>
    ''' DrawScrollBar copies the top-left part of this image, at the thumb's size, into the thumb
    ''' without scaling; the image reference is kept, not copied.
    ''' </summary>
    Public Sub SetScrollBackImage(ByRef pImage As Bitmap)
        dGrid.ScrollState.ScrollImage = pImage
    End Sub

    ''' <summary>
    ''' Passed together with BackdropColor as the last two arguments when LoadGrid blends the
    ''' backdrop from the base image.
    ''' </summary>
    Public Property BackdropIndex() As Integer
        Get
            Return dGrid.BackdropStyle.BackdropIndex
        End Get
        Set(ByVal value As Integer)
            dGrid.BackdropStyle.BackdropIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Works like BackdropColor, but for the bar image used by Data columns.
    ''' </summary>
    Public Property GraphColor() As Color
        Get
            Return dGrid.GraphStyle.GraphColor
        End Get
        Set(ByVal value As Color)
            dGrid.GraphStyle.GraphColor = value
        End Set
    End Property

    Public Property GraphWidth() As Integer
        Get
            Return dGrid.GraphStyle.GraphWidth
        End Get
        Set(ByVal value As Integer)
            dGrid.GraphStyle.GraphWidth = value
        End Set
    End Property

    Public Property BackdropColor() As Color
        Get
            Return dGrid.BackdropStyle.BackdropColor
        End Get
        Set(ByVal value As Color)
            dGrid.BackdropStyle.BackdropColor = value
        End Set
    End Property

    Public Property GridBorderColor() As Color
        Get
            Return dGrid.LineStyle.BorderColor
        End Get
        Set(ByVal value As Color)
            dGrid.LineStyle.BorderColor = value
        End Set
    End Property

    ''' <summary>
    ''' Zero turns off DrawFrame entirely; the highlight frame also uses this value as its inset.
    ''' </summary>
    Public Property GridLineWidth() As Integer           '枠線幅
        Get
            Return dGrid.LineStyle.LineWidth
        End Get
        Set(ByVal value As Integer)
            dGrid.LineStyle.LineWidth = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a press on a data row raises RowSelectTarget, and editing the highlighted row no
    ''' longer redraws the highlight frame.
    ''' </summary>
    Public Property LiveUpdate() As Boolean
        Get
            Return dGrid.LiveUpdate
        End Get
        Set(ByVal value As Boolean)
            dGrid.LiveUpdate = value
        End Set
    End Property
#End Region

#End Region

#Region "グリッド作成,描画"

    ''' <summary>
    ''' Converts a data-area row and a zero-based column into the cell's inner rectangle, inset one
    ''' pixel from the grid lines on each side. With 20-pixel rows, one header row, ColumnStarts(1)
    ''' = 80 and a 60-pixel column, row 2 column 1 gives location (81, 61) and size (58, 18).
    ''' </summary>
    Private Function GetDispCellArea(ByVal OptionalRows As Integer, ByVal OptionalCols As Integer) As Rectangle

        '初期化
        GetDispCellArea = New Rectangle
        Dim header As ColumnDefinition

        '表示位置
        Dim location As New Point(dGrid.ColumnStarts(OptionalCols) + 1, ((OptionalRows + dGrid.HeaderRows) * dGrid.RowPixelHeight) + 1)
        GetDispCellArea.Location = location

        'サイズ
        header = CType(pHeaderSet("header" & CStr(OptionalCols + 1)), ColumnDefinition)
        Dim size As New Size(header.Width - 2, dGrid.RowPixelHeight - 2)

        GetDispCellArea.Size = size

    End Function

    ''' <summary>
    ''' Main entry point, and it must run before any drawing, editing or mouse handling. It keeps
    ''' the header and row references, recomputes rows, columns and control size, and rebuilds both
    ''' full-size images. It then finds the checked row and draws frame, header and scroll track
    ''' onto the backdrop. Finally it copies the backdrop to the screen and paints the data rows.
    ''' </summary>
    Public Sub LoadGrid(ByRef vHeaderSet As Collection, ByRef vDataSet As ArrayList, Optional bDispUpdate As Boolean = True)

        'ヘッダー,データ格納
        pHeaderSet = vHeaderSet
        pDataSet = vDataSet

        If bLogging Then
            Painter.Items.AppendText(LogPath, "GridInit")
        End If

        ' MaxRow is the last data index, so an empty list gives -1; MaxCol works the same way for
        ' the headers.
        dGrid.MaxRow = pDataSet.Count - 1
        '行数
        dGrid.MaxCol = pHeaderSet.Count - 1
        '列数
        dGrid.ViewStartRow = 0
        dGrid.ViewStartCol = 0
        dGrid.CheckedRow = -1
        dGrid.MouseRow = -1
        dGrid.FirstVisibleRow = 0
        dGrid.PrevFirstRow = 0
        dGrid.HighlightedRow = -1
        dGrid.HasCheckColumn = False

        If Me.Visible = False Then Me.Visible = True    '表示

        '描画域行サイズ
        If dGrid.ViewRows > dGrid.MaxRow + dGrid.HeaderRows + 1 Then '描画域＞データ域
            dGrid.LastVisibleRow = dGrid.MaxRow + dGrid.HeaderRows + 1
            ScrollBarBox.Visible = False
        Else
            dGrid.LastVisibleRow = dGrid.ViewRows       '指定行数

            'データが表示行に収まらない場合はスクロールバーを表示
            If dGrid.LastVisibleRow < dGrid.MaxRow + dGrid.HeaderRows + 1 Then ScrollBarBox.Visible = True Else ScrollBarBox.Visible = False
        End If

        ' Starting at -1 makes ColumnCount end as the index of the last shown column, not a count.
        dGrid.ColumnCount = -1
        dGrid.ContentWidth = 0

        ' ColumnStarts(icol) receives the running width after column icol - 1, which is the left
        ' edge of column icol; widths 80 and 60 give 0, 80, 140.
        ReDim dGrid.ColumnStarts(dGrid.MaxCol + 1)
        dGrid.ColumnStarts(0) = 0

        Dim header As ColumnDefinition
        For icol As Integer = 1 To pHeaderSet.Count    '列数分ループ

            header = CType(pHeaderSet("header" & CStr(icol)), ColumnDefinition)    'colに該当するヘッダー情報を取得
            ' The loop stops at the first Hidden column, so that column and every column after it
            ' are left out, even if later ones are not hidden.
            If header.Kind = ColumnDefinition.ColumnKind.Hidden Then Exit For  '非表示の場合は処理停止

            dGrid.ColumnCount = dGrid.ColumnCount + 1  '列数を１カウントアップ
            dGrid.ContentWidth = dGrid.ContentWidth + header.Width '幅を足す
            dGrid.ColumnStarts(icol) = dGrid.ContentWidth   'X座標配列に幅を格納
            ' A Footer column holds the check images; CheckColumn is its zero-based index, and
            ' with several such columns the last one wins.
            If header.Kind = ColumnDefinition.ColumnKind.Footer Then 'チェックボックス列のとき
                dGrid.HasCheckColumn = True
                dGrid.CheckColumn = dGrid.ColumnCount  'チェック列として該当列を指定
            End If
        Next

        'フォーム大きさ設定
        If ScrollBarBox.Visible = True Then    'フォーム幅サイズ設定（スクロールバー有無で変更）
            ' Height is display rows times row height, for example 21 × 20 = 420; the scrollbar
            ' width is added only when the thumb is shown.
            Me.Size = New Size(dGrid.ContentWidth + dGrid.ScrollBarStyle.Width, dGrid.LastVisibleRow * dGrid.RowPixelHeight)
        Else
            Me.Size = New Size(dGrid.ContentWidth, dGrid.LastVisibleRow * dGrid.RowPixelHeight)
        End If

        If bLogging Then
            Painter.Items.AppendText(LogPath, "SizeInit")
        End If

        ' Old bitmaps are disposed before being replaced, so reloading does not keep the previous
        ' images' resources alive.
        If DisplayBox.Image IsNot Nothing Then DisplayBox.Image.Dispose()
        DisplayBox.Image = New Bitmap(Me.Size.Width, Me.Size.Height)

        If (dGrid.BackdropStyle.BackdropImage IsNot Nothing) Then dGrid.BackdropStyle.BackdropImage.Dispose()
        dGrid.BackdropStyle.BackdropImage = New Bitmap(Me.Width, Me.Height)
        If bLogging Then
            Painter.Items.AppendText(LogPath, "BaseTruns")
        End If
        ' Hands BaseImage, the new backdrop, the control's Location and Size, BackdropColor and
        ' BackdropIndex to CommonUtils.BlendImageWithMatrix to produce the background.
        CommonUtils.BlendImageWithMatrix(dGrid.BaseImage, dGrid.BackdropStyle.BackdropImage, Me.Location, Me.Size, dGrid.BackdropStyle.BackdropColor, dGrid.BackdropStyle.BackdropIndex)

        If (dGrid.GraphStyle.GraphImage IsNot Nothing) Then
            dGrid.GraphStyle.GraphImage.Dispose()
        End If

        dGrid.GraphStyle.GraphImage = New Bitmap(Me.Width, Me.Height)

        If bLogging Then
            Painter.Items.AppendText(LogPath, "GraphTruns")
        End If

        ' The bar image is produced the same way, using GraphColor and GraphWidth.
        CommonUtils.BlendImageWithMatrix(dGrid.BaseImage, dGrid.GraphStyle.GraphImage, Me.Location, Me.Size, dGrid.GraphStyle.GraphColor, dGrid.GraphStyle.GraphWidth)

        ' In single-check mode the first row whose check text is exactly "1" becomes CheckedRow,
        ' and other rows holding "1" are left as they are; in locked mode CheckedRow stays -1.
        If dGrid.IsLockedState = False AndAlso dGrid.HasCheckColumn = True Then     'チェック保持FLGがFalseでチェック列がある時
            Dim num As Integer = 0
            For Each rowData As Row In pDataSet
                If rowData.GetText(dGrid.CheckColumn) = "1" Then    'チェック行を取得
                    dGrid.CheckedRow = num        'チェック行を格納
                    Exit For
                End If
                num += 1
            Next
        End If

        If bLogging Then
            Painter.Items.AppendText(LogPath, "SortInit")
        End If

        ' Passing False keeps the current sort state when the data is reloaded.
        If bDispUpdate Then
            pSorter.ResetSort()
        End If

        ' Frame, header and scroll track go onto the backdrop rather than the screen, so every
        ' later copy from the backdrop restores them along with the cell background.
        Dim g As Graphics = Graphics.FromImage(dGrid.BackdropStyle.BackdropImage)

        If bLogging Then
            Painter.Items.AppendText(LogPath, "DrawFrame")
        End If
        Call DrawFrame(g)   '枠線作成

        If bLogging Then
            Painter.Items.AppendText(LogPath, "DrawHeader")
        End If
        Call DrawHeader(g)  'ヘッダー作成

        If bLogging Then
            Painter.Items.AppendText(LogPath, "DrawScroll")
        End If
        ' Besides drawing the track, this sizes and fills the thumb and sets ScrollRatio,
        ' ScrollBarTravel and Top, which the wheel and drag handlers need.
        Call DrawScrollBar(g)        'スクロールバー作成
        g.Dispose()

        Dim g2 As Graphics = Graphics.FromImage(DisplayBox.Image)
        ' The whole backdrop is copied first, so the header and any rows beyond the data appear
        ' before any data row is painted.
        g2.DrawImage(dGrid.BackdropStyle.BackdropImage, 0, 0, New Rectangle(0, 0, Me.Width, Me.Height), GraphicsUnit.Pixel)
        g2.Dispose()

        If bLogging Then
            Painter.Items.AppendText(LogPath, "DrawGrid")
        End If

        ' Paints display rows HeaderRows through LastVisibleRow - HeaderRows, starting at data
        ' index 0; with the defaults that is display rows 1 to 20.
        Call DrawGrid(dGrid.HeaderRows, (dGrid.LastVisibleRow - dGrid.HeaderRows), 0)

        Me.Visible = True
        '表示 
    End Sub

    ''' <summary>
    ''' A font is created and disposed on each call from the control's font name and CellSize, so
    ''' text always uses the current size; text is centred vertically and aligned horizontally by
    ''' Alignment within pos.
    ''' </summary>
    Private Sub DrawTextCore(ByRef g As Graphics,
                            ByRef pos As RectangleF,
                            ByVal Text As String,
                            ByVal lColor As Color,
                            ByRef Alignment As StringAlignment)

        Dim Font As New Font(Me.Font.Name, dGrid.CellSize)
        Dim brush As New SolidBrush(lColor)
        Dim sf As New StringFormat
        'フォーマット作成
        sf.Alignment = Alignment
        '横位置

        sf.LineAlignment = StringAlignment.Center
        '縦

        g.DrawString(Text, Font, brush, pos, sf)
        '描画
        Font.Dispose()
        '解放
        brush.Dispose()
        'ブラシの解放
        sf.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the lower half of a two-state image, used for a checked cell, centred in pos. With a
    ''' 58×18 cell at (81, 61) and a 16×32 image, the half is 16×16, placed at (102, 62) and taken
    ''' from source y 16.
    ''' </summary>
    Private Sub DrawImageCore(ByRef g As Graphics, ByRef bGraph As Bitmap, ByRef pos As Rectangle)
        Dim DispPosTarget As New Rectangle(CType(pos.Left + Fix((pos.Width - bGraph.Width) / 2), Integer), _
                                     CType(pos.Top + Fix((pos.Height - bGraph.Height \ 2) / 2), Integer), _
                                     bGraph.Width, bGraph.Height \ 2)

        ' The same rectangle of the backdrop is copied first, so the previous state's pixels
        ' cannot show through transparent parts of the new half.
        g.DrawImage(dGrid.BackdropStyle.BackdropImage, DispPosTarget.Left, DispPosTarget.Top, DispPosTarget, GraphicsUnit.Pixel)

        '画像の下半分を描画
        Dim DrawImageTarget As New Rectangle(0, CType(Fix(bGraph.Height / 2), Integer), bGraph.Width, CType(Fix(bGraph.Height / 2), Integer))
        g.DrawImage(bGraph, DispPosTarget.Left, DispPosTarget.Top, DrawImageTarget, GraphicsUnit.Pixel)

    End Sub

    ''' <summary>
    ''' Counterpart of DrawImageCore that draws the upper half of the image, used for an unchecked
    ''' cell, after the same backdrop erase; trace lines record the rectangles when logging is on.
    ''' </summary>
    Private Sub DrawGraphCore(ByRef g As Graphics, ByRef bGraph As Bitmap, ByRef pos As Rectangle)

        'この時点で丸め込み処理をしておかないと描画のとき"位置がずれる"
        Dim DispPosTarget As Rectangle = New Rectangle(CType(pos.Left + Fix((pos.Width - bGraph.Width) / 2), Integer), _
                                                     CType(pos.Top + Fix((pos.Height - bGraph.Height \ 2) / 2), Integer), _
                                                     bGraph.Width, CType(Fix(bGraph.Height / 2), Integer))

        '背景を描画
        If bLogging Then
            Painter.Items.AppendText(LogPath, "RectLeft=" & DispPosTarget.Left & " RectTop=" & _
                                         DispPosTarget.Top & " RectWidth=" & DispPosTarget.Width & " RectHeight=" & DispPosTarget.Height)
            Painter.Items.AppendText(LogPath, "BaseImage=" & IsNothing(dGrid.BackdropStyle.BackdropImage))
        End If
        g.DrawImage(dGrid.BackdropStyle.BackdropImage, DispPosTarget.Left, DispPosTarget.Top, DispPosTarget, GraphicsUnit.Pixel)

        '画像の上半分を描画
        Dim DrawImageTarget As New Rectangle(0, 0, bGraph.Width, bGraph.Height \ 2)

        If bLogging Then
            Painter.Items.AppendText(LogPath, "ImageRectLeft=" & DrawImageTarget.Left & " ImageRectTop=" & _
                                         DrawImageTarget.Top & " ImageRectWidth=" & DrawImageTarget.Width & " ImageRectHeight=" & DrawImageTarget.Height)
            Painter.Items.AppendText(LogPath, "pImage=" & IsNothing(bGraph))
        End If

        g.DrawImage(bGraph, DispPosTarget.Left, DispPosTarget.Top, DrawImageTarget, GraphicsUnit.Pixel)

    End Sub

    ''' <summary>
    ''' lStRow is the first display row to paint, lTargetRows the last display row, and lSelectRow
    ''' the data index shown in lStRow, so lTargetRows - lStRow + 1 rows are painted. A single
    ''' display row r holding data index d is repainted with DrawGrid(r, r, d).
    ''' </summary>
    Private Sub DrawGrid(ByVal lStRow As Integer, ByVal lTargetRows As Integer, ByVal lSelectRow As Integer)

        Dim lBarRect As Rectangle, lGraphRect As Rectangle, lGraphRectF As RectangleF

        ' A row scrolled above the window gives a negative start, and then nothing is painted; the
        ' same happens for an end row past the shown rows.
        If lStRow < 0 Then
            Exit Sub
        ElseIf lTargetRows > dGrid.LastVisibleRow Then
            Exit Sub
        End If

        Dim pGraphics As Graphics = Graphics.FromImage(DisplayBox.Image)

        ' The band of display rows is copied from the backdrop to the same place, wiping old text,
        ' bars and icons before repainting.
        Dim pBaseRect As Rectangle = New Rectangle(0, (lStRow * dGrid.RowPixelHeight), dGrid.ContentWidth, (lTargetRows - lStRow + 1) * dGrid.RowPixelHeight)

        pGraphics.DrawImage(dGrid.BackdropStyle.BackdropImage, 0, lStRow * dGrid.RowPixelHeight, pBaseRect, GraphicsUnit.Pixel)

        Dim lCurrentY As Integer = 0, pColor As Color, AddDX As Integer, lImageHeight As Integer, _
        lYAdd As Integer, lFreq As Integer

        Dim lDataCounter As Integer = 0 'データ域インデックス（ヘッダー行抜き）

        'データ表示部作成ループ
        For Each rowData As Row In pDataSet

            ' The list is walked from its start. lCurrentY is the data index and lDataCounter the
            ' number of rows painted so far; rows before lSelectRow are only counted, and the loop
            ' exits once the band is full.
            If lCurrentY >= lSelectRow AndAlso lDataCounter <= lTargetRows - lStRow Then    '描画該当行の時

                '列を順番に表示
                For icol As Integer = 0 To dGrid.ColumnCount    '列数分ループ
                    ' Cell rectangles take a data-area row, hence HeaderRows is subtracted from
                    ' the display row.
                    Dim header As ColumnDefinition = CType(pHeaderSet("header" & CStr(icol + 1)), ColumnDefinition)
                    Dim lgRect As Rectangle = GetDispCellArea(lStRow + lDataCounter - dGrid.HeaderRows, icol)

                    ' This first Select paints the graphic part of the cell by column kind; the
                    ' second Select paints its text.
                    Select Case header.Kind
                        Case ColumnDefinition.ColumnKind.Footer    'チェックボックスモードの時
                            If bLogging Then
                                Painter.Items.AppendText(LogPath, "GridCheck")
                            End If
                            ' "0" draws the upper half (unchecked); any other text, including
                            ' empty text, draws the lower half.
                            If rowData.GetText(icol) = "0" Then
                                DrawGraphCore(pGraphics, header.GetImage(), lgRect)
                            Else
                                DrawImageCore(pGraphics, header.GetImage(), lgRect)
                            End If

                        Case ColumnDefinition.ColumnKind.Picture
                            If bLogging Then
                                Painter.Items.AppendText(LogPath, "GridImage")
                            End If
                            '画像掲示処理
                            lImageHeight = CInt(header.GetImage().Height / header.Height)    '１件当りの描画高さを算出
                            'アイコン描画
                            Dim ImagePosition As New Point(0, lImageHeight * rowData(icol)) '画像開始位置を1件当りの高さを用いて算出
                            ' The picture is a vertical strip of header.Height equal frames, and
                            ' the row value picks the frame: a 160-pixel strip with Height 8 gives
                            ' 20-pixel frames, so value 3 copies from y = 60.
                            lGraphRect.Location = ImagePosition
                            Dim lImageSize As Size = New Size(header.GetImage().Width, lImageHeight)   '１件あたりのサイズを作成
                            lGraphRect.Size = lImageSize
                            ' Centres the frame vertically in the cell, clamped to 0 when the
                            ' frame is taller than the cell.
                            lYAdd = CInt((lgRect.Height - lImageHeight) / 2) '列中央に描画するためにオフセットを算出
                            If lYAdd < 0 Then lYAdd = 0

                            ' Near puts the icon at the cell's left; Center centres it but never
                            ' further left than the cell; anything else aligns its right edge with
                            ' the cell's right edge.
                            If header.ValueAlignment = StringAlignment.Near Then
                                AddDX = lgRect.Left '左寄せに合わせて描画
                            ElseIf header.ValueAlignment = StringAlignment.Center Then
                                AddDX = CType(lgRect.Left + ((lgRect.Width - header.GetImage().Width) / 2), Integer) '中央寄せに合わせて描画
                                If AddDX < lgRect.Left Then AddDX = lgRect.Left
                            Else
                                AddDX = lgRect.Left + lgRect.Width - header.GetImage().Width   '右寄せに合わせて描画
                            End If

                            pGraphics.DrawImage(header.GetImage(), AddDX, lgRect.Top + lYAdd, lGraphRect, GraphicsUnit.Pixel)

                        Case ColumnDefinition.ColumnKind.Data
                            If bLogging Then
                                Painter.Items.AppendText(LogPath, "GridGraph")
                            End If
                            'グラフ掲示処理
                            lBarRect.Location = lgRect.Location   'グラフ内の表示起点はセル
                            ' Bar length scales the cell width by the value over the range
                            ' header.Height - header.Top, clamped to the cell: width 98, value 30
                            ' and range 100 give 29.4, which CInt rounds to 29.
                            lFreq = CInt(lgRect.Width * rowData(icol) / (header.Height - header.Top))
                            '値より幅を決定

                            If lFreq > lgRect.Width Then
                                lFreq = lgRect.Width
                            ElseIf lFreq < 0 Then
                                lFreq = 0
                            End If
                            lBarRect.Size = New Size(lFreq, lgRect.Height)
                            ' The bar copies GraphImage at the cell's own coordinates, so adjacent
                            ' rows show one continuous image.
                            pGraphics.DrawImage(dGrid.GraphStyle.GraphImage, lBarRect.Left, lBarRect.Top, lBarRect, GraphicsUnit.Pixel)

                    End Select

                    Select Case header.Kind
                        ' Header and Data columns draw their text, a Data column drawing it over
                        ' its bar.
                        Case ColumnDefinition.ColumnKind.Header, ColumnDefinition.ColumnKind.Data
                            If bLogging Then
                                Painter.Items.AppendText(LogPath, "GridText=" & rowData.GetText(icol))
                            End If

                            ' Continue For applies to the inner column loop, so an empty cell
                            ' keeps only the graphic drawn by the first Select.
                            If rowData.GetText(icol) = "" Then Continue For

                            'テキスト描画
                            lGraphRectF = lgRect
                            ' An alt text of "0" or "" means the default cell colour. Anything else
                            ' is read as a hex colour behind "#", for example "FF0000" for red.
                            If rowData.GetAltText(icol) = "0" OrElse rowData.GetAltText(icol) = "" Then
                                pColor = dGrid.CellColor
                            Else
                                If bLogging Then
                                    Painter.Items.AppendText(LogPath, "ColorTranslator=" & rowData.GetAltText(icol))
                                End If
                                pColor = ColorTranslator.FromHtml("#" & rowData.GetAltText(icol))
                            End If
                            DrawTextCore(pGraphics, lGraphRectF, rowData.GetText(icol),
                                                 pColor, header.LabelAlignment)

                        ' For Picture columns, lGraphRect still holds the frame size chosen above,
                        ' and the text rectangle uses it to avoid the icon.
                        Case ColumnDefinition.ColumnKind.Picture
                            '属性表示処理
                            If rowData.GetText(icol) = "" Then
                                Continue For

                            Else
                                ' Center lays the text over the whole cell, icon included; Near
                                ' starts it to the right of the icon width; Far shortens it by the
                                ' icon width, so it ends before an icon aligned at the right.
                                If header.ValueAlignment = StringAlignment.Center Then     '中央寄せ設定に合わせて文字位置描画
                                    lGraphRectF = lgRect

                                ElseIf header.ValueAlignment = StringAlignment.Near Then    '左詰め設定に合わせて文字位置描画
                                    lGraphRectF.Location = New Point(lgRect.Left + lGraphRect.Width, lgRect.Top)
                                    lGraphRectF.Size = New Size(lgRect.Width - lGraphRect.Width, lgRect.Height)

                                ElseIf header.ValueAlignment = StringAlignment.Far Then     '右詰め設定に合わせて文字位置描画
                                    lGraphRectF.Location = New Point(lgRect.Left, lgRect.Top)
                                    lGraphRectF.Size = New Size(lgRect.Width - lGraphRect.Width, lgRect.Height)
                                End If

                                If rowData.GetAltText(icol) = "0" OrElse rowData.GetAltText(icol) = "" Then
                                    pColor = dGrid.CellColor
                                Else
                                    pColor = ColorTranslator.FromHtml("#" & rowData.GetAltText(icol))
                                End If
                                DrawTextCore(pGraphics, lGraphRectF, rowData.GetText(icol), _
                                pColor, header.LabelAlignment)
                            End If
                    End Select

                Next
                lDataCounter += 1
            ElseIf lDataCounter > lTargetRows - lStRow Then
                Exit For  '該当行より下の時はループを抜ける

            End If

            lCurrentY += 1
        Next 'データ表示部作成ループ

        ' One refresh after the whole band keeps the screen from updating row by row.
        DisplayBox.Refresh()
        pGraphics.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the track onto the backdrop, sizes and places the thumb, and derives ScrollRatio, the
    ''' thumb pixels per row of scroll; it does nothing while the scrollbar is hidden.
    ''' </summary>
    Private Sub DrawScrollBar(ByRef g As Graphics)     'スクロールバー描画

        If ScrollBarBox.Visible = False Then Exit Sub

#Region "スクロールバーのフレーム描画"

        Dim pColor5 As New Pen(dGrid.ScrollBarStyle.BorderColor, dGrid.ScrollBarStyle.BorderWidth) '枠線色設定

        ' The track spans the data rows to the right of the columns; with 20 data rows of 20
        ' pixels its rectangle height is 399.
        Dim sbar As New Rectangle(dGrid.ContentWidth, dGrid.HeaderRows * dGrid.RowPixelHeight, dGrid.ScrollBarStyle.Width - 1, (dGrid.LastVisibleRow - dGrid.HeaderRows) * dGrid.RowPixelHeight - 1)

        g.DrawRectangle(pColor5, sbar)
        pColor5.Dispose()
#End Region

#Region "スクロールバーの中心描画"

        '表示行数／データ件数
        Dim vartitlemag As Single = (dGrid.LastVisibleRow - dGrid.HeaderRows) / (dGrid.MaxRow + 1)

        ' vartitlemag is the shown fraction of the data; the thumb starts just inside the track
        ' border.
        ScrollBarBox.Location = New Point(dGrid.ContentWidth + dGrid.ScrollBarStyle.BorderWidth, dGrid.HeaderRows * dGrid.RowPixelHeight + dGrid.ScrollBarStyle.BorderWidth)

        '要素数が多いときバーの高さは10固定
        If sbar.Height * vartitlemag < 10 Then
            ' A thumb that would be under 10 pixels is held at 10: 20 shown out of 1000 rows gives
            ' 399 × 0.02 ≈ 8, so 10 is used, and ScrollRatio becomes (399 - 10) / (1000 - 20 + 1)
            ' ≈ 0.40.
            ScrollBarBox.Size = New Size(dGrid.ScrollBarStyle.Width - dGrid.ScrollBarStyle.BorderWidth * 2, 10)
            dGrid.ScrollRatio = (sbar.Height - ScrollBarBox.Height) / (dGrid.MaxRow + 1 - (dGrid.LastVisibleRow - dGrid.HeaderRows) + 1)

        Else
            ' Otherwise the height follows the shown fraction: 20 of 100 rows gives CInt(399 ×
            ' 0.2) = 80.
            ScrollBarBox.Size = New Size(dGrid.ScrollBarStyle.Width - dGrid.ScrollBarStyle.BorderWidth * 2, CInt(sbar.Height * vartitlemag))

            ' ScrollRatio spreads the remaining travel over the hidden rows plus one: (399 - 80) /
            ' (100 - 20 + 1) ≈ 3.94 pixels per row.
            dGrid.ScrollRatio = (sbar.Height - ScrollBarBox.Height) / (dGrid.MaxRow + 1 - (dGrid.LastVisibleRow - dGrid.HeaderRows) + 1)
        End If

        ' With no thumb image, the BackColor shows; otherwise a new bitmap the size of the thumb
        ' is filled from the image, and the old bitmap is disposed.
        If dGrid.ScrollState.ScrollImage Is Nothing Then
            ScrollBarBox.BackColor = dGrid.ScrollState.ScrollColor
        Else
            Dim pbMap As New Bitmap(ScrollBarBox.Width, ScrollBarBox.Height)

            If ScrollBarBox.Image IsNot Nothing Then ScrollBarBox.Image.Dispose()
            ScrollBarBox.Image = pbMap

            Dim gBar As Graphics = Graphics.FromImage(ScrollBarBox.Image)

            Dim destRect As New Rectangle(0, 0, ScrollBarBox.Width, ScrollBarBox.Height)
            ' This overload copies the rectangle named destRect out of the source image, so the
            ' top-left part of the image is used unscaled.
            gBar.DrawImage(dGrid.ScrollState.ScrollImage, 0, 0, destRect, GraphicsUnit.Pixel)
            gBar.Dispose()

        End If

        ' Travel is the track's inner height and Top is the thumb's highest y: with 20 data rows
        ' of 20 pixels, a one-pixel border and one header row, these are 398 and 21.
        dGrid.ScrollBarStyle.ScrollBarTravel = (dGrid.LastVisibleRow - dGrid.HeaderRows) * dGrid.RowPixelHeight - dGrid.ScrollBarStyle.BorderWidth * 2
        dGrid.ScrollBarStyle.Top = dGrid.HeaderRows * dGrid.RowPixelHeight + dGrid.ScrollBarStyle.BorderWidth 'スクロールバーmove用縦座標初期値
        ScrollBarBox.Refresh()

#End Region

    End Sub

#Region "サブルーチン/フレーム描画"

    ''' <summary>
    ''' Draws the header row onto the backdrop. Light top and left edges with dark bottom and right
    ''' edges give each header cell a raised look, and each title is centred using HeaderSize and
    ''' HeaderColor.
    ''' </summary>
    Private Sub DrawHeader(ByRef g As Graphics)  'ヘッダー描画

        If dGrid.HeaderRows = 0 Then Exit Sub

        Dim pColor5 As New Pen(dGrid.LineStyle.LightColor, dGrid.LineStyle.LineWidth)
        Dim pColor4 As New Pen(dGrid.LineStyle.DarkColor, dGrid.LineStyle.LineWidth)

        Dim pFont5 As New Font(Me.Font.Name, dGrid.HeaderSize)             'ヘッダーのフォントサイズ
        Dim pBrush As New SolidBrush(dGrid.HeaderColor)               'ヘッダーの文字色

        Dim sHeader As RectangleF
        Dim sFormat As New StringFormat()
        sFormat.Alignment = StringAlignment.Center      '水平位置設定
        sFormat.LineAlignment = StringAlignment.Center  '垂直位置設定

        g.DrawLine(pColor5, 0, 0, dGrid.ContentWidth - 1, 0)

        '縦線描画
        For iCol As Integer = 0 To dGrid.ColumnCount
            g.DrawLine(pColor5, dGrid.ColumnStarts(iCol), 0, dGrid.ColumnStarts(iCol), dGrid.RowPixelHeight)
        Next

        Dim header As ColumnDefinition
        '横枠描画
        For iCol As Integer = 0 To dGrid.ColumnCount
            header = CType(pHeaderSet("header" & CStr(iCol + 1)), ColumnDefinition)  '列のヘッダー情報取得

            g.DrawLine(pColor4, dGrid.ColumnStarts(iCol) + 1, dGrid.RowPixelHeight - 1, dGrid.ColumnStarts(iCol) + header.Width - 1, dGrid.RowPixelHeight - 1)
            '縦線描画
            g.DrawLine(pColor4, dGrid.ColumnStarts(iCol) + header.Width - 1, 0, dGrid.ColumnStarts(iCol) + header.Width - 1, dGrid.RowPixelHeight - 1)
            'ヘッダーの描画
            Dim destRect As New Point(dGrid.ColumnStarts(iCol) + 1, 1)
            sHeader.Location = destRect
            Dim destRect2 As New Size(header.Width - 1, dGrid.RowPixelHeight - 1)
            sHeader.Size = destRect2
            'タイトル描画――ヘッダーフォントサイズとフォントカラーで描画
            g.DrawString(header.Identifier, pFont5, pBrush, sHeader, sFormat)

        Next
        'ヘッダー描画ループ

        pFont5.Dispose()
        pBrush.Dispose()
        sFormat.Dispose()
        pColor5.Dispose()
        pColor4.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the light lines at each data-row boundary and column start, then the dark bottom and
    ''' right edges of each cell, matching the header's raised look; a LineWidth of 0 draws nothing.
    ''' </summary>
    Private Sub DrawFrame(ByRef g As Graphics)     '枠線描画

        If dGrid.LineStyle.LineWidth = 0 Then Exit Sub

        Dim pColor As New Pen(dGrid.LineStyle.LightColor, dGrid.LineStyle.LineWidth)
        Dim pColor2 As New Pen(dGrid.LineStyle.DarkColor, dGrid.LineStyle.LineWidth)

        '横線描画
        For iRow As Integer = dGrid.HeaderRows To dGrid.LastVisibleRow
            g.DrawLine(pColor, 0, dGrid.RowPixelHeight * iRow, dGrid.ContentWidth, dGrid.RowPixelHeight * iRow)
        Next

        '縦線描画
        For iCol As Integer = 0 To dGrid.ColumnCount
            g.DrawLine(pColor, dGrid.ColumnStarts(iCol), 0, dGrid.ColumnStarts(iCol), dGrid.RowPixelHeight * dGrid.LastVisibleRow)
        Next

        Dim header As ColumnDefinition

        'セル枠描画
        For lRow As Integer = dGrid.HeaderRows To dGrid.LastVisibleRow

            For iCol As Integer = 0 To dGrid.ColumnCount   '列数分のループ
                header = CType(pHeaderSet("header" & CStr(iCol + 1)), ColumnDefinition)

                g.DrawLine(pColor2, dGrid.ColumnStarts(iCol) + 1, (lRow + 1) * dGrid.RowPixelHeight - 1, dGrid.ColumnStarts(iCol) + header.Width - 1, (lRow + 1) * dGrid.RowPixelHeight - 1)   '指定列の枠線

                g.DrawLine(pColor2, dGrid.ColumnStarts(iCol) + header.Width - 1, lRow * dGrid.RowPixelHeight, dGrid.ColumnStarts(iCol) + header.Width - 1, (lRow + 1) * dGrid.RowPixelHeight - 1)   '指定列の枠線

            Next
        Next
        pColor.Dispose()
        pColor2.Dispose()

    End Sub

#End Region

#End Region

#Region "外部参照用プロパティ"

    ''' <summary>
    ''' Holds -1 when no row is checked, and stays -1 in locked mode.
    ''' </summary>
    Public ReadOnly Property CheckedRowIndex() As Integer     'チェック行を外部参照するためのプロパティ
        Get
            Return dGrid.CheckedRow
        End Get
    End Property

    ''' <summary>
    ''' The last data index, which is one less than the row count and -1 for an empty list.
    ''' </summary>
    Public ReadOnly Property MaxRowIndex() As Integer     '明細数を取得するためのプロパティ
        Get
            Return dGrid.MaxRow
        End Get
    End Property

    ''' <summary>
    ''' Default indexed setter: grid(row, addCol, subCol) = n adds n to one cell and subtracts it
    ''' from another, both read as integers, so cells "10" and "5" with n = 3 become "13" and "2".
    ''' Any exception, such as a bad index or non-numeric text, is swallowed and nothing is redrawn.
    ''' </summary>
    Default Public WriteOnly Property EditValue(ByVal iRow As Integer, ByVal addCol As Integer, ByVal subCol As Integer) As Object
        Set(ByVal value As Object)
            Try
                '行列参照
                Dim RowData As Row = CType(pDataSet.Item(iRow), Row)
                With RowData
                    .SetText(addCol, CStr(CInt(.GetText(addCol)) + value))
                    .SetText(subCol, CStr(CInt(.GetText(subCol)) - value))
                End With

                '表示範囲外の時は再描画しない
                If iRow < dGrid.FirstVisibleRow OrElse iRow > dGrid.FirstVisibleRow + _
                    (dGrid.LastVisibleRow - dGrid.HeaderRows) Then Exit Property

                ' Only rows in the window starting at FirstVisibleRow are repainted, at display
                ' row iRow - FirstVisibleRow + HeaderRows.
                Call DrawGrid(iRow - dGrid.FirstVisibleRow + dGrid.HeaderRows, iRow - dGrid.FirstVisibleRow + dGrid.HeaderRows, iRow)

                ' Repainting the row wiped its highlight frame, so the frame is drawn again unless
                ' LiveUpdate is on.
                If dGrid.LiveUpdate = False AndAlso iRow = dGrid.HighlightedRow Then Call DoSelectRow(iRow - dGrid.FirstVisibleRow + dGrid.HeaderRows)

            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Stores Value as given and repaints the row the same way EditValue does; failures are ignored
    ''' silently.
    ''' </summary>
    Public Sub SetCellText(ByVal lRow As Integer, ByVal lCol As Integer, ByVal Value As String)
        Try
            '値設定
            Dim uData As Row = CType(pDataSet.Item(lRow), Row)    '行列参照
            uData.SetText(lCol, Value)
            '見えない場所である場合は再描画しない
            If lRow < dGrid.FirstVisibleRow OrElse lRow > dGrid.FirstVisibleRow + _
                (dGrid.LastVisibleRow - dGrid.HeaderRows) Then Exit Sub
            Call DrawGrid(lRow - dGrid.FirstVisibleRow + dGrid.HeaderRows, lRow - dGrid.FirstVisibleRow + dGrid.HeaderRows, lRow)
            If dGrid.LiveUpdate = False AndAlso lRow = dGrid.HighlightedRow Then Call DoSelectRow(lRow - dGrid.FirstVisibleRow + dGrid.HeaderRows)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns empty text for a bad row or column instead of throwing.
    ''' </summary>
    Public Function GetCellText(ByVal lRow As Integer, ByVal lCol As Integer) As String
        Try
            Dim uData As Row = CType(pDataSet.Item(lRow), Row)    '行列参照
            GetCellText = uData.GetText(lCol)
        Catch ex As Exception
            GetCellText = ""
        End Try
    End Function

    ''' <summary>
    ''' Matches lColName against each header's Identifier and turns its one-based Index into a
    ''' column; with no match lCol stays 0, so the first column's text comes back.
    ''' </summary>
    Public Function GetCellTextByHeader(ByVal lRow As Integer, ByVal lColName As String) As String
        Dim lCol As Integer
        For Each lHeader As ColumnDefinition In pHeaderSet
            If lHeader.Identifier = lColName Then
                lCol = lHeader.Index - 1
                Exit For
            End If
        Next
        Try
            '行列参照
            Dim lrowData As Row = CType(pDataSet.Item(lRow), Row)
            GetCellTextByHeader = lrowData.GetText(lCol)

        Catch ex As Exception
            GetCellTextByHeader = ""
        End Try
    End Function

    ''' <summary>
    ''' Any check text other than "0", empty text included, counts as checked; negative rows and
    ''' lookup errors give False.
    ''' </summary>
    Public Function IsRowChecked(ByVal lRow As Integer) As Boolean
        IsRowChecked = False
        If lRow >= 0 Then
            Dim bChecked As Boolean
            Try
                Dim uData As Row = CType(pDataSet.Item(lRow), Row)    '行列参照
                If uData.GetText(dGrid.CheckColumn) = "0" Then
                    bChecked = False
                Else
                    bChecked = True
                End If
            Catch
                bChecked = False
            End Try
            IsRowChecked = bChecked
        End If
    End Function

    ''' <summary>
    ''' Sets a check from code and repaints the check cell without raising any event. In
    ''' single-check mode the stored text does not depend on Value: the previous check is cleared
    ''' and the row toggles, ending unchecked if it was CheckedRow. The image drawn at the end
    ''' follows Value in both modes.
    ''' </summary>
    Public Sub SetRowChecked(ByVal lRow As Integer, ByVal Value As Boolean)
        Dim uData As Row = CType(pDataSet.Item(lRow), Row)
        Dim header As ColumnDefinition
        Dim pGraphics As Graphics = Graphics.FromImage(DisplayBox.Image)
        header = CType(pHeaderSet("header" & CStr(dGrid.CheckColumn + 1)), ColumnDefinition)
        Dim RectAreaData As Rectangle

        If dGrid.IsLockedState = False Then         'チェック保持FLGがFalseの時（初期値）
            If dGrid.CheckedRow <> -1 Then
                SetCheckValue(dGrid.CheckedRow, False)
            End If

            If dGrid.CheckedRow >= dGrid.FirstVisibleRow AndAlso dGrid.CheckedRow <= dGrid.FirstVisibleRow + _
                (dGrid.LastVisibleRow - dGrid.HeaderRows) Then
                ' GetDispCellArea takes a data-area row, so the offset from FirstVisibleRow is
                ' passed directly.
                RectAreaData = GetDispCellArea(dGrid.CheckedRow - dGrid.FirstVisibleRow, dGrid.CheckColumn)
                Call DrawGraphCore(pGraphics, header.GetImage(), RectAreaData)
            End If

            If dGrid.CheckedRow = lRow Then '同じ行のときはチェックを解除
                dGrid.CheckedRow = -1     'チェック無し
            Else
                uData.SetText(dGrid.CheckColumn, "1")
                dGrid.CheckedRow = lRow
            End If

        ElseIf Value Then
            uData.SetText(dGrid.CheckColumn, "1")
        Else
            uData.SetText(dGrid.CheckColumn, "0")
        End If

        If lRow >= dGrid.FirstVisibleRow AndAlso lRow <= dGrid.FirstVisibleRow + _
            (dGrid.LastVisibleRow - dGrid.HeaderRows - 1) Then
            ' With one header row this is the same data-area row as lRow - FirstVisibleRow.
            RectAreaData = GetDispCellArea(lRow - dGrid.FirstVisibleRow + dGrid.HeaderRows - 1, dGrid.CheckColumn)
            If Value Then
                Call DrawImageCore(pGraphics, header.GetImage(), RectAreaData)
            Else
                Call DrawGraphCore(pGraphics, header.GetImage(), RectAreaData)
            End If
        End If

        pGraphics.Dispose()
        DisplayBox.Refresh()
    End Sub

    ''' <summary>
    ''' Writes "1" or "0" into the check column and ignores any lookup error.
    ''' </summary>
    Private Sub SetCheckValue(ByRef lRow As Integer, ByVal bValue As Boolean)
        Dim lValue As Integer
        If bValue Then
            lValue = 1
        Else
            lValue = 0
        End If
        Try
            Dim uData As Row = CType(pDataSet.Item(lRow), Row)
            uData.SetText(dGrid.CheckColumn, CStr(lValue))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same reading rule as IsRowChecked, for internal calls.
    ''' </summary>
    Private Function GetCheckValue(ByRef lRow As Integer) As Boolean
        Dim bValue As Boolean
        Try
            Dim uData As Row = CType(pDataSet.Item(lRow), Row)    '行列参照
            If uData.GetText(dGrid.CheckColumn) = "0" Then
                bValue = False
            Else
                bValue = True
            End If
        Catch
            bValue = False
        End Try
        GetCheckValue = bValue
    End Function

#End Region

    ''' <summary>
    ''' NewRow is a display row. The previous highlight is erased first by repainting its row from
    ''' data, and then a 2-pixel aqua rectangle is drawn around NewRow. HighlightedRow is then taken
    ''' from MouseRow, so it matches NewRow only when called with MouseRow, as every caller here
    ''' does.
    ''' </summary>
    Private Sub DoSelectRow(ByVal NewRow As Integer)  '選択枠線描画
        ' The bound check skips repainting an old highlighted row that lies below the window.
        If dGrid.HighlightedRow <> -1 AndAlso dGrid.HighlightedRow <= dGrid.FirstVisibleRow + (dGrid.LastVisibleRow - dGrid.HeaderRows) Then
            DrawGrid(dGrid.HighlightedRow - dGrid.FirstVisibleRow + dGrid.HeaderRows, dGrid.HighlightedRow - _
                         dGrid.FirstVisibleRow + dGrid.HeaderRows, dGrid.HighlightedRow)
        End If

        Dim pGraphics As Graphics = Graphics.FromImage(DisplayBox.Image)

        Dim pBrush2 = New Pen(Brushes.Aqua, 2)

        pGraphics.DrawRectangle(pBrush2, dGrid.LineStyle.LineWidth, NewRow * dGrid.RowPixelHeight + dGrid.LineStyle.LineWidth, dGrid.ContentWidth - 2, dGrid.RowPixelHeight - 2)
        pBrush2.Dispose()
        pGraphics.Dispose()

        dGrid.HighlightedRow = dGrid.MouseRow + dGrid.FirstVisibleRow - dGrid.HeaderRows

        DisplayBox.Refresh()
    End Sub

#Region "サブルーチン 各種イベント"

    ''' <summary>
    ''' A click on the header row sorts by the column under the pointer; a click on a data row
    ''' applies any check toggle and raises RowSelected. Both rely on MouseRow, SelectedRow,
    ''' SelectedCol and LastMouseX as kept by MouseMove.
    ''' </summary>
    Private Sub CustomGrid_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.Click
        ' Static keeps this flag across clicks, so a click that arrives while the sort or a
        ' RowChecked handler is still running returns at once.
        Static bSorting As Boolean = False
        Dim lIndex As Integer
        Dim comparer As RowComparer
        Dim header As ColumnDefinition
        Dim pGraphics As Graphics
        Dim RectAreaData As Rectangle

        If dGrid.MouseRow = 0 AndAlso dGrid.HeaderRows = 1 AndAlso dGrid.LastMouseX < dGrid.ContentWidth Then
            'ヘッダークリック時はソート
            If dGrid.SortEnabled = False Then Exit Sub
            If bSorting Then Exit Sub
            bSorting = True
            ' The sort state for this column is toggled before RowComparer reads it, so the order
            ' comes from the state after the toggle.
            pSorter.ToggleSortColumn(dGrid.SelectedCol)
            comparer = New RowComparer(pSorter)
            pDataSet.Sort(comparer)
            ' The window stays at the same FirstVisibleRow and now shows the reordered rows.
            DrawGrid(dGrid.HeaderRows, dGrid.LastVisibleRow - dGrid.HeaderRows, dGrid.FirstVisibleRow)
            ' Sorting moved the checked row, so its new index is found by its "1" text, and both
            ' CheckedRow and the host are updated.
            If dGrid.HasCheckColumn AndAlso Not dGrid.IsLockedState AndAlso dGrid.CheckedRow <> -1 Then
                lIndex = 0
                For Each rowData As Row In pDataSet
                    If rowData.GetText(dGrid.CheckColumn) = "1" Then
                        RaiseEvent RowChecked(lIndex)
                        dGrid.CheckedRow = lIndex
                        Exit For
                    End If
                    lIndex += 1
                Next
            End If
            bSorting = False
            Application.DoEvents()
        Else
            ' With a check column, any click inside the columns toggles the check, not only a
            ' click on the check cell itself.
            If dGrid.HasCheckColumn AndAlso dGrid.LastMouseX < dGrid.ContentWidth Then
                pGraphics = Graphics.FromImage(DisplayBox.Image)
                header = CType(pHeaderSet("header" & CStr(dGrid.CheckColumn + 1)), ColumnDefinition)
                If Not dGrid.IsLockedState Then
                    If dGrid.CheckedRow <> -1 Then
                        ' In single-check mode the old row's text becomes "0" first, and its cell
                        ' is repainted unchecked if it lies in the window.
                        SetCheckValue(dGrid.CheckedRow, False)    '前回チェック行をクリアする
                    End If
                    If dGrid.CheckedRow >= dGrid.FirstVisibleRow AndAlso dGrid.CheckedRow <= dGrid.FirstVisibleRow + (dGrid.LastVisibleRow - dGrid.HeaderRows) Then
                        RectAreaData = GetDispCellArea(dGrid.CheckedRow - dGrid.FirstVisibleRow, dGrid.CheckColumn)
                        DrawGraphCore(pGraphics, header.GetImage(), RectAreaData)
                    End If
                    ' Clicking the checked row again only clears it, leaving no row checked.
                    If dGrid.CheckedRow = dGrid.SelectedRow Then '選択行と同じ行のときはチェックを解除
                        dGrid.CheckedRow = -1
                    Else
                        SetCheckValue(dGrid.SelectedRow, True)
                        RectAreaData = GetDispCellArea(dGrid.MouseRow - dGrid.HeaderRows, dGrid.CheckColumn)
                        DrawImageCore(pGraphics, header.GetImage(), RectAreaData)
                        dGrid.CheckedRow = dGrid.SelectedRow
                    End If
                Else    'チェック保持の時は行ごとに反転
                    ' In locked mode the clicked row's own state flips, and its cell is redrawn to
                    ' match.
                    RectAreaData = GetDispCellArea(dGrid.MouseRow - dGrid.HeaderRows, dGrid.CheckColumn)
                    If Not GetCheckValue(dGrid.SelectedRow) Then
                        SetCheckValue(dGrid.SelectedRow, True)
                        DrawImageCore(pGraphics, header.GetImage(), RectAreaData)
                    Else
                        SetCheckValue(dGrid.SelectedRow, False)
                        DrawGraphCore(pGraphics, header.GetImage(), RectAreaData)
                    End If
                End If
                pGraphics.Dispose()
                DisplayBox.Refresh()
                RaiseEvent RowSelected(dGrid.SelectedRow, dGrid.SelectedCol)
            ElseIf dGrid.LastMouseX < dGrid.ContentWidth Then
                RaiseEvent RowSelected(dGrid.SelectedRow, dGrid.SelectedCol)
            End If
        End If
    End Sub

    Private Sub CustomGrid_GiveFeedback(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles DisplayBox.GiveFeedback

        RaiseEvent FeedbackGiven(sender, e)

    End Sub

    ''' <summary>
    ''' Fires only over a data row (MouseRow above 0) and only in LiveUpdate mode.
    ''' </summary>
    Private Sub CustomGrid_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseDown

        If dGrid.LiveUpdate AndAlso dGrid.MouseRow > 0 Then

            RaiseEvent RowSelectTarget(dGrid.SelectedRow, DisplayBox)

        End If

    End Sub

    ''' <summary>
    ''' Restores the highlighted row without its frame, tells the host if a data row was left, and
    ''' resets the hover state so the wheel stops scrolling.
    ''' </summary>
    Private Sub CustomGrid_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayBox.MouseLeave

        If dGrid.HighlightedRow >= 0 Then
            DrawGrid(dGrid.HighlightedRow - dGrid.FirstVisibleRow + dGrid.HeaderRows, dGrid.HighlightedRow - _
                         dGrid.FirstVisibleRow + dGrid.HeaderRows, dGrid.HighlightedRow)
        End If

        If dGrid.MouseRow > 0 Then
            RaiseEvent RowLeave()
        End If

        dGrid.MouseRow = -1
        dGrid.HighlightedRow = -1
        dGrid.IsDragging = False
    End Sub

    ''' <summary>
    ''' Keeps the pointer state that the click and wheel handlers read: IsDragging marks the pointer
    ''' as inside the data area, LastMouseX holds its x, SelectedCol the column under it, and
    ''' MouseRow and SelectedRow the row. The highlight moves and MouseRowChanged fires only when
    ''' the row changes.
    ''' </summary>
    Private Sub CustomGrid_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseMove

        Dim SelectRow As Integer
        Dim iCol As Integer
        ' Inside means within the columns and below the header; being outside clears the highlight
        ' and the hover row.
        If e.X >= 0 AndAlso e.X < dGrid.ContentWidth AndAlso e.Y >= dGrid.HeaderRows * dGrid.RowPixelHeight AndAlso e.Y < Me.Height Then
            dGrid.IsDragging = True

        Else
            If dGrid.HighlightedRow <> -1 AndAlso dGrid.HighlightedRow <= dGrid.FirstVisibleRow + (dGrid.LastVisibleRow - dGrid.HeaderRows) Then
                DrawGrid(dGrid.HighlightedRow - dGrid.FirstVisibleRow + dGrid.HeaderRows, dGrid.HighlightedRow - _
                                        dGrid.FirstVisibleRow + dGrid.HeaderRows, dGrid.HighlightedRow)
            End If

            If dGrid.MouseRow > 0 Then
                RaiseEvent RowLeave()
            End If
            dGrid.MouseRow = -1
            dGrid.HighlightedRow = -1
            dGrid.IsDragging = False
        End If

        If Me.Visible = True Then
            ' Focus is taken on every move so that DisplayBox receives MouseWheel, which WinForms
            ' delivers to the focused control.
            DisplayBox.Focus()                                            'フォーカス指定
        End If

        dGrid.LastMouseX = e.X          'マウス位置を保持

        '列の判定
        If dGrid.ColumnCount > 0 Then
            ' The first start beyond x ends the search at the previous column: with starts 0, 80,
            ' 140 and x = 100 the column is 1, and an x past the last start gives the last column.
            For iCol = 1 To dGrid.ColumnCount
                If e.X < dGrid.ColumnStarts(iCol) Then
                    dGrid.SelectedCol = iCol - 1
                    Exit For
                ElseIf iCol = dGrid.ColumnCount Then
                    dGrid.SelectedCol = iCol
                End If
            Next
        Else
            ' With a single column, the column is always 0.
            dGrid.SelectedCol = 0
        End If

        '１行分の高さで除算して行を取得（切り捨て）
        SelectRow = Fix(e.Y \ dGrid.RowPixelHeight)
        ' The display row is y integer-divided by the row height, so y = 65 with 20-pixel rows is
        ' row 3; the header row is handled first and never moves the highlight.
        If SelectRow = 0 AndAlso dGrid.HeaderRows = 1 Then
            dGrid.MouseRow = SelectRow
            dGrid.SelectedRow = dGrid.MouseRow
            '座標がはみ出した時は－１にて未選択状態
        ElseIf e.X < 0 OrElse e.X > Me.Width Then
            dGrid.MouseRow = -1
            dGrid.SelectedRow = -1
        ElseIf e.X > dGrid.ContentWidth AndAlso e.Y > dGrid.ContentWidth + dGrid.ScrollBarStyle.Width Then
            dGrid.MouseRow = -1
            dGrid.SelectedRow = -1
        ElseIf e.Y < 0 OrElse e.Y >= Me.Height Then
            dGrid.MouseRow = -1
            dGrid.SelectedRow = -1
            '直前の行と同じである時Exit Sub
        ElseIf SelectRow = dGrid.MouseRow Then
            ' On the same row as last time, nothing is redrawn and no event fires.
            Exit Sub

        ElseIf dGrid.HeaderRows = 1 AndAlso SelectRow <> -1 AndAlso e.X < dGrid.ContentWidth Then
            dGrid.MouseRow = SelectRow
            DoSelectRow(dGrid.MouseRow)
            ' Data index under the pointer: display row 3 with FirstVisibleRow 10 and one header
            ' row is index 12.
            dGrid.SelectedRow = dGrid.MouseRow + dGrid.FirstVisibleRow - dGrid.HeaderRows
            RaiseEvent MouseRowChanged(dGrid.SelectedRow, dGrid.SelectedCol)

        ElseIf dGrid.HeaderRows = 0 AndAlso SelectRow <> -1 AndAlso e.X < dGrid.ContentWidth Then
            dGrid.MouseRow = SelectRow
            DoSelectRow(dGrid.MouseRow)
            ' Without a header, display rows map straight onto data indexes counted from
            ' FirstVisibleRow.
            dGrid.SelectedRow = dGrid.MouseRow + dGrid.FirstVisibleRow
            RaiseEvent MouseRowChanged(dGrid.SelectedRow, dGrid.SelectedCol)
        End If

    End Sub

    ''' <summary>
    ''' Scrolls by ScrollBarStep rows per event, but only while the pointer is in the data area, no
    ''' thumb drag is in progress and the scrollbar is shown.
    ''' </summary>
    Private Sub CustomGrid_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DisplayBox.MouseWheel

        If dGrid.IsDragging Then
            If dGrid.ScrollState.IsDragging = True Then Exit Sub    'スクロールバー移動中は無効
            If ScrollBarBox.Visible = False Then Exit Sub    'スクロールバー無しの時無効

            If e.Delta < 0 Then    'ホイールを手前に引く時

                ' The last page starts at MaxRow + 1 minus the shown data rows: 100 rows with 20
                ' shown gives 80.
                If dGrid.FirstVisibleRow = dGrid.MaxRow + 1 - (dGrid.LastVisibleRow - dGrid.HeaderRows) Then
                    Exit Sub    '最終行まで表示済み

                ElseIf dGrid.MaxRow + 1 <= dGrid.LastVisibleRow - dGrid.HeaderRows + dGrid.FirstVisibleRow + dGrid.ScrollBarStyle.Step Then
                    ' A step that would pass the last page lands on it exactly, with the thumb at
                    ' the bottom of the track.
                    dGrid.FirstVisibleRow = dGrid.MaxRow + 1 - (dGrid.LastVisibleRow - dGrid.HeaderRows)

                    ScrollBarBox.Location = New Point(ScrollBarBox.Left, dGrid.ScrollBarStyle.ScrollBarTravel - ScrollBarBox.Height + dGrid.ScrollBarStyle.Top)
                Else
                    dGrid.FirstVisibleRow = dGrid.FirstVisibleRow + dGrid.ScrollBarStyle.Step

                    ' Otherwise the thumb is placed using ScrollRatio: FirstVisibleRow 10 with
                    ' ratio 3.94, Top 21 and one header row gives 21 + Fix(43.34) = 64.
                    ScrollBarBox.Location = New Point(ScrollBarBox.Left, CInt(dGrid.ScrollBarStyle.Top + Fix(dGrid.ScrollRatio * (dGrid.FirstVisibleRow + dGrid.HeaderRows))))
                End If

            Else    'ホイールを奥に回す時
                If dGrid.FirstVisibleRow = 0 Then Exit Sub '表示開始行＝0である時は最上行

                ' Scrolling up clamps at row 0, with the thumb at Top.
                If dGrid.FirstVisibleRow - dGrid.ScrollBarStyle.Step <= 0 Then
                    dGrid.FirstVisibleRow = 0
                    ScrollBarBox.Location = New Point(ScrollBarBox.Left, dGrid.ScrollBarStyle.Top)

                Else
                    dGrid.FirstVisibleRow = dGrid.FirstVisibleRow - dGrid.ScrollBarStyle.Step
                    ScrollBarBox.Location = New Point(ScrollBarBox.Left, CInt(dGrid.ScrollBarStyle.Top + Fix(dGrid.ScrollRatio * (dGrid.FirstVisibleRow + dGrid.HeaderRows))))

                End If
            End If

            ' Repaints the whole window, then re-highlights whatever data row is now under the
            ' unmoved pointer and reports it.
            DrawGrid(dGrid.HeaderRows, dGrid.LastVisibleRow - dGrid.HeaderRows, dGrid.FirstVisibleRow)
            ' Recording the new first row stops a following thumb drag from repainting the same
            ' window again.
            dGrid.PrevFirstRow = dGrid.FirstVisibleRow
            '選択枠描画
            dGrid.HighlightedRow = dGrid.MouseRow + dGrid.FirstVisibleRow - dGrid.HeaderRows
            DoSelectRow(dGrid.MouseRow)

            RaiseEvent MouseRowChanged(dGrid.FirstVisibleRow + dGrid.MouseRow - dGrid.HeaderRows, dGrid.SelectedCol)
            dGrid.SelectedRow = dGrid.FirstVisibleRow + dGrid.MouseRow - dGrid.HeaderRows
        End If

    End Sub

#End Region

#Region "スクロールバーイベント"
    ''' <summary>
    ''' StartY is the pointer's y inside the thumb, so the drag can keep that point under the
    ''' cursor.
    ''' </summary>
    Private Sub Pic_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBarBox.MouseDown

        dGrid.ScrollState.IsDragging = True
        dGrid.ScrollState.StartY = e.Y
        '開始座標をセット

    End Sub

    ''' <summary>
    ''' While dragging, the thumb follows the cursor within the track, and FirstVisibleRow is
    ''' recomputed from the thumb's top.
    ''' </summary>
    Private Sub Pic_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBarBox.MouseMove

        If dGrid.ScrollState.IsDragging = False Then Exit Sub

        ' The cursor is read in DisplayBox coordinates, the same space as the thumb's Location,
        ' because the event's own coordinates are relative to the moving thumb.
        Dim pnt As Point = DisplayBox.PointToClient(System.Windows.Forms.Cursor.Position)

        If pnt.Y - dGrid.ScrollState.StartY > dGrid.ScrollBarStyle.Top AndAlso pnt.Y - dGrid.ScrollState.StartY <= Me.Height - ScrollBarBox.Height - dGrid.ScrollBarStyle.BorderWidth Then

            ScrollBarBox.Location = New Point(ScrollBarBox.Left, pnt.Y - dGrid.ScrollState.StartY)
            ' The first row is the thumb offset divided by ScrollRatio, truncated: top 121 with
            ' Top 21 and ratio 3.94 gives 25.
            dGrid.FirstVisibleRow = CInt(Fix((ScrollBarBox.Top - dGrid.ScrollBarStyle.Top) / dGrid.ScrollRatio))

            '最終行を超える場合は最終ページの先頭行に合わせる
            ' The thumb at the bottom of the track is the last page, which truncation can miss.
            If dGrid.MaxRow + 1 < dGrid.FirstVisibleRow + (dGrid.LastVisibleRow - dGrid.HeaderRows) OrElse ScrollBarBox.Top >= Me.Height - ScrollBarBox.Height - dGrid.ScrollBarStyle.BorderWidth Then
                dGrid.FirstVisibleRow = dGrid.MaxRow + 1 - (dGrid.LastVisibleRow - dGrid.HeaderRows)
            End If

            ' The window is repainted only when the first row changes, not on every pixel of
            ' movement.
            If dGrid.FirstVisibleRow <> dGrid.PrevFirstRow Then
                DrawGrid(dGrid.HeaderRows, dGrid.LastVisibleRow - dGrid.HeaderRows, dGrid.FirstVisibleRow)
                dGrid.PrevFirstRow = dGrid.FirstVisibleRow
            End If

        End If

    End Sub

    ''' <summary>
    ''' Snaps the thumb exactly to the top or bottom when the window is at the first row or the last
    ''' page; other positions stay where the drag left them.
    ''' </summary>
    Private Sub Pic_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ScrollBarBox.MouseUp

        dGrid.ScrollState.IsDragging = False

        If dGrid.FirstVisibleRow = 0 Then
            ScrollBarBox.Location = New Point(ScrollBarBox.Left, dGrid.ScrollBarStyle.Top)
        ElseIf dGrid.FirstVisibleRow = dGrid.MaxRow + 1 - (dGrid.LastVisibleRow - dGrid.HeaderRows) Then
            ScrollBarBox.Location = New Point(ScrollBarBox.Left, dGrid.ScrollBarStyle.ScrollBarTravel - ScrollBarBox.Height + dGrid.ScrollBarStyle.Top)
        End If

    End Sub

#End Region

End Class
