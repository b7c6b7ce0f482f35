' Builds a crew-selection panel over a target PictureBox: twelve slot pictures show the characters
' who can act for the current project kind, and clicks toggle their selection. The lower-left info
' area reports crew size, required 行動力, summed skill and cost, and enables the execute label only
' when every limit holds. ResetView reloads the slots and shows the panel; the return label hides
' it and raises Ready, while the execute label raises the protected Executed event. The three
' prompt methods share cMSG and FLGSelect: each opens a popup over a darkened snapshot and pumps
' messages until the popup's Confirmed event clears the flag.
Partial Public Class FleetPanel
    Protected WithEvents Display As PictureBox

    ''' <summary>
    ''' Ready is raised only by EndExecution; DialogOpening and DialogClosing bracket every prompt
    ''' method, so listeners can pause their own input while a popup is up.
    ''' </summary>
    Public Event Ready As ReadyHandler
    Public Event DialogOpening As OpeningHandler
    Public Event DialogClosing As ClosingHandler
    Protected Event Executed As ExecuteHandler
    ''' <summary>
    ''' SelectionChanged receives the slot index, while SelectionChanging (raised just before it)
    ''' receives the character id held in that slot.
    ''' </summary>
    Protected Event SelectionChanged As SelectionChangedHandler
    Protected Event SelectionChanging As SelectionChangingHandler

#Region "変数定義"
    Private MemberListLeft(2) As OverlayPictureBox
    Private MemberListRight(2) As OverlayPictureBox
    ''' <summary>
    ''' The twelve slot pictures and the parallel arrays _slotIds and _slotSelected are indexed
    ''' alike; index i of each refers to the same on-screen slot.
    ''' </summary>
    Private SlotPictures(11) As PictureBox
    ''' <summary>
    ''' Character id shown in each slot, filled by LoadSlots; 0 marks an empty, hidden slot.
    ''' </summary>
    Protected _slotIds(11) As Integer
    Protected _slotSelected(11) As Boolean

    Private SelectArea As PictureBox

    Protected _projectKind As GameLabels.ProjectKind
    Protected _slotKind As GameLabels.SkillKind
    Protected _imageKey As String
    Protected _portCode As Integer

    Private BT_Button(1) As Label 'ボタン

    ''' <summary>
    ''' Slots per row in the grid laid out by the constructor; with 12 slots this gives 3 rows.
    ''' </summary>
    Protected _columnCount As Integer = 4
    ''' <summary>
    ''' Declared WithEvents so cMSG_Confirmed stays attached to whichever popup is currently
    ''' assigned; it is set to Nothing after each prompt finishes.
    ''' </summary>
    Private WithEvents cMSG As GraphicsHelpers.PopupDialog

    ''' <summary>
    ''' Busy flag for the prompt methods: set True before a popup opens and cleared only by
    ''' cMSG_Confirmed, which ends their wait loop.
    ''' </summary>
    Private FLGSelect As Boolean = False

    ''' <summary>
    ''' Slot index of the most recent selection, or -1 when none; maintained by
    ''' SlotPicture_MouseClick and reset by ResetView.
    ''' </summary>
    Protected _selectedSlot As Integer = -1

    Private charaview As PictureBox
#End Region


#Region " 実装 "

    ''' <summary>
    ''' Counts true entries across all 12 selection flags, whether or not the slot holds a
    ''' character.
    ''' </summary>
    Protected Function CountSelected() As Integer
        ' 選択している数
        Dim Count As Integer = 0

        For i As Integer = 0 To _slotSelected.Count - 1
            If _slotSelected(i) Then Count += 1
        Next

        Return Count
    End Function

    ''' <summary>
    ''' Looks up each selected slot's character and adds its skill value for _slotKind, the skill
    ''' chosen from the project kind in the constructor. With no selection the result is 0.
    ''' </summary>
    Protected Function TotalSelectedValue() As Integer
        Dim Count As Integer = 0

        For i As Integer = 0 To 11
            If _slotSelected(i) Then
                Dim d As PlayerSave = Painter.Finance.FindCharacter(_slotIds(i))

                Count += d(_slotKind)
            End If
        Next
        Return Count
    End Function

    ''' <summary>
    ''' Shows a list-picking popup and blocks until it is confirmed. The chosen text comes back
    ''' through Sel and the yes/no result is the return value. Cancel_List and OrgName are passed
    ''' straight to the popup.
    ''' </summary>
    Protected Function PromptChoiceList(ByVal Message As String, ByVal Select_List As ArrayList, ByVal DefSelect As String, ByRef Sel As String, Optional ByVal Cancel_List As GraphicsHelpers.ValueCallback = Nothing, Optional ByVal OrgName As String = "") As Boolean
        ' Disabling the panel keeps clicks on its slots and labels from running while the wait
        ' loop below pumps messages.
        Me.Display.Enabled = False

        RaiseEvent DialogOpening()

        Dim InitSize As New Size(800, 450)
        ' Centres the 800×450 popup on the panel; for a 1280×720 panel InitPos is (240, 135).
        Dim InitPos As New Point((Me.Display.Width - InitSize.Width) \ 2, (Me.Display.Height - InitSize.Height) \ 2)
        Dim Bmp As Bitmap
        Bmp = GraphicsHelpers.CaptureControlsImage(Me.Display)
        CommonUtils.OverlayColorRectangle(Bmp, InitPos, InitSize, Color.Black, 50)
        CommonUtils.DrawBitmapBorder(Bmp, InitPos, InitSize, Color.Gold, 1)

        ' Set before the popup is created, so a confirmation raised while it is being shown cannot
        ' be overwritten and leave the loop waiting forever.
        Me.FLGSelect = True

        Me.cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, InitPos, InitSize, Bmp, "はい", "いいえ")
        Me.cMSG.ShowListPicker(Message, Select_List, DefSelect, "ID", False, True, 10, Cancel_List, OrgName)

        Application.DoEvents()

        ' Polls every 100 ms while DoEvents keeps the UI responsive; the loop only ends when
        ' cMSG_Confirmed runs.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop Until FLGSelect = False

        Application.DoEvents()

        ' はい・いいえ
        Dim AB As Boolean = Me.cMSG.IsConfirmed()
        ' The result is read before the popup's background is released and the reference cleared
        ' below.
        Sel = Me.cMSG.GetInputText()
        Bmp.Dispose()

        ' 表示
        Me.Display.BringToFront()

        ' 解放
        Me.cMSG.DisposeBackground()
        Me.cMSG = Nothing

        RaiseEvent DialogClosing()

        Me.Display.Enabled = True

        Return AB
    End Function

    ''' <summary>
    ''' Draws two columns of TextLine items onto the darkened snapshot and shows it as a
    ''' message-less popup, returning once confirmed. Both collections must contain only TextLine
    ''' items.
    ''' </summary>
    Protected Sub PromptCollections(ByVal title As Collection, ByVal man As Collection)
        Me.Display.Enabled = False

        RaiseEvent DialogOpening()

        Dim InitSize As New Size(800, 450)
        Dim InitPos As New Point((Me.Display.Width - InitSize.Width) \ 2, (Me.Display.Height - InitSize.Height) \ 2)
        Dim Bmp As Bitmap
        Bmp = GraphicsHelpers.CaptureControlsImage(Me.Display)
        CommonUtils.OverlayColorRectangle(Bmp, InitPos, InitSize, Color.Black, 50)

        Using g As Graphics = Drawing.Graphics.FromImage(Bmp)
            ' タイトル
            Dim Index As Integer = 0

            If title.Count > 0 Then
                Dim caption As GraphicsHelpers.TextLine
                For Each caption In title
                    Dim c As GraphicsHelpers.TextLine = caption
                    ' Title lines go in the left column at x+20, one row every 20 px starting 20
                    ' px below the popup top; the third line, for example, sits at y+60.
                    GraphicsHelpers.DrawRichText(g, c.GetDisplayText(), Painter.MediumFont, c.GetBoundsAt(InitPos.X + 20, InitPos.Y + Index * 20 + 20), c.GetColor(), StringAlignment.Near, True)
                    Index += 1
                    c = Nothing
                Next
            End If

            ' 文章
            Index = 0

            If man.Count > 0 Then
                Dim caption As GraphicsHelpers.TextLine
                For Each caption In man
                    Dim c As GraphicsHelpers.TextLine = caption
                    ' Body lines go in the right column at x+400, 380 px right of the titles.
                    GraphicsHelpers.DrawRichText(g, c.GetDisplayText(), Painter.MediumFont, c.GetBoundsAt(InitPos.X + 400, InitPos.Y + 20 + Index * 20), c.GetColor(), StringAlignment.Near, True)
                    Index += 1
                    c = Nothing
                Next
            End If
        End Using

        ' The border is drawn after the text so it stays visible above anything drawn near the
        ' edges.
        CommonUtils.DrawBitmapBorder(Bmp, InitPos, InitSize, Color.Gold, 1)

        Me.FLGSelect = True

        Me.cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, InitPos, InitSize, Bmp, "はい", "いいえ")
        Me.cMSG.ShowPrompt("", False, False, 10, "")

        Application.DoEvents()

        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop Until FLGSelect = False

        Application.DoEvents()

        Bmp.Dispose()

        ' 表示
        Me.Display.BringToFront()

        ' 解放
        Me.cMSG.DisposeBackground()
        Me.cMSG = Nothing

        RaiseEvent DialogClosing()

        Me.Display.Enabled = True
    End Sub

    ''' <summary>
    ''' Yes/no confirmation using the same wait pattern as PromptChoiceList; DefSelect is handed to
    ''' the popup as its default choice, and the return value is the confirmed answer.
    ''' </summary>
    Protected Function PromptConfirm(ByVal Message As String, ByVal DefSelect As Boolean) As Boolean
        Me.Display.Enabled = False

        RaiseEvent DialogOpening()

        Dim InitSize As New Size(800, 450)
        Dim InitPos As New Point((Me.Display.Width - InitSize.Width) \ 2, (Me.Display.Height - InitSize.Height) \ 2)
        Dim Bmp As Bitmap
        Bmp = GraphicsHelpers.CaptureControlsImage(Me.Display)
        CommonUtils.OverlayColorRectangle(Bmp, InitPos, InitSize, Color.Black, 50)
        CommonUtils.DrawBitmapBorder(Bmp, InitPos, InitSize, Color.Gold, 1)

        Me.FLGSelect = True

        Me.cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, InitPos, InitSize, Bmp, "はい", "いいえ")
        Me.cMSG.ShowPrompt(Message, DefSelect, False, 10, "")

        Application.DoEvents()

        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop Until FLGSelect = False

        Application.DoEvents()

        Dim AB As Boolean = Me.cMSG.IsConfirmed()
        Bmp.Dispose()

        ' 表示
        Me.Display.BringToFront()

        ' 解放
        Me.cMSG.DisposeBackground()
        Me.cMSG = Nothing

        RaiseEvent DialogClosing()

        Me.Display.Enabled = True

        Return AB
    End Function

    ''' <summary>
    ''' Linear search for the first slot holding the given character id; returns 0 when no slot
    ''' matches.
    ''' </summary>
    Protected Function IndexOfSlot(ByVal PicNumber As Integer) As Integer
        ' 同じピクチャナンバーのキャラ番号を返す
        Dim Ret As Integer = 0

        For i As Integer = 0 To _slotIds.Count - 1
            If _slotIds(i) = PicNumber Then
                Ret = i
                Exit For
            End If
        Next

        Return Ret
    End Function


    ''' <summary>
    ''' Clears every selection and redraws those slots unselected. The kind parameter defaults to
    ''' the enum's zero value rather than _slotKind, and _selectedSlot is left unchanged.
    ''' </summary>
    Protected Sub ReleaseSelectedSlots(Optional ByVal kind As GameLabels.SkillKind = Nothing)
        For i As Integer = 0 To 11

            If _slotSelected(i) Then

                Painter.DrawShipDetail(SlotPictures(i), _slotIds(i), Display, False, 0, kind, Nothing, True)

                _slotSelected(i) = False

            End If

        Next
    End Sub

    ''' <summary>
    ''' Redraws one slot with its current selection state, passing Mode and Farty straight to the
    ''' drawing call.
    ''' </summary>
    Protected Sub RefreshSlot(ByVal i As Integer, Optional ByVal Mode As Integer = 0, Optional ByVal Farty As Collection = Nothing)

        Painter.DrawShipDetail(SlotPictures(i), _slotIds(i), Display, _slotSelected(i), Mode, _slotKind, Farty, True)

    End Sub

    ''' <summary>
    ''' Packs the eligible characters into the leading slots: ids 1 to 12 are tested in order, and
    ''' each one that can act for _projectKind takes the next free slot.
    ''' </summary>
    Private Sub LoadSlots()
        Dim Counter As Integer = 0

        For i As Integer = 0 To SlotPictures.Count - 1
            ' Counter never exceeds i, so clearing _slotIds(i) here cannot erase an id already
            ' packed into an earlier slot. If only ids 2 and 5 can act, slot 0 gets 2, slot 1 gets
            ' 5, and slots 2 to 11 stay 0.
            _slotIds(i) = 0
            If Painter.Finance.CanAct(i + 1, _projectKind) Then
                _slotIds(Counter) = i + 1
                Painter.DrawShipDetail(SlotPictures(Counter), i + 1, Display, False, 0, _slotKind, Nothing, True)
                SlotPictures(Counter).Visible = True
                Counter += 1
            End If
        Next

        ' 表示しないものを隠す
        For i As Integer = 0 To SlotPictures.Count - 1
            ' Any slot left at 0 after packing is hidden, so an empty slot is never clickable.
            If _slotIds(i) = 0 Then
                SlotPictures(i).Visible = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the execute label (index 1) is affected; the return label stays enabled.
    ''' </summary>
    Protected Sub SetCommandEnabled(ByVal Bool As Boolean)
        Me.BT_Button(1).Enabled = Bool
    End Sub

    ' 参加人数(1～5人)、必要行動力、合計能力、必要金額を表示し、足りなければ実行できなくする
    Protected Sub DrawCrewInfo(ByVal portCode As Integer, ByVal abilityLabel As String)
        ' NS is the number of selected slots; CP and FCP are derived from it, so all three lines
        ' change whenever the selection does.
        Dim NS As Integer = CountSelected()
        Dim CP As Integer = Painter.Finance.GetSlotBonus(NS)
        Dim FCP As Integer = Painter.Finance.CalcTradeValue(Painter.CompanyState.CurrentIsland, portCode, NS, _projectKind)
        Dim Enable As Boolean = True
        Dim sX As Integer = 20
        Dim sY As Integer = 205
        Dim SrcPos As New Rectangle(sX, sY, 200, 200)
        Dim Labels As New Collection
        Dim sP As GraphicsHelpers.TextLine

        sP = New GraphicsHelpers.TextLine("参加人数 value人", NS, sX, sY, SrcPos.Width, 20)
        ' Crew size must be 1 to 5 inclusive; selecting 6 turns the value red and disables
        ' execution.
        If NS < 1 OrElse NS > 5 Then
            sP.ValueColorHex = "ff0000"
            Enable = False
        End If
        Labels.Add(sP)

        sP = New GraphicsHelpers.TextLine("必要行動力　value", CP, sX, sY + 20, SrcPos.Width, 20)
        If CP > Painter.CompanyState.Energy Then
            sP.ValueColorHex = "ff0000"
            Enable = False
        End If
        Labels.Add(sP)

        ' The summed skill line is informational only and never disables execution.
        sP = New GraphicsHelpers.TextLine(abilityLabel & "　value", TotalSelectedValue(), sX, sY + 40, SrcPos.Width, 20)
        Labels.Add(sP)

        sP = New GraphicsHelpers.TextLine("必要金額　valueJ", FCP, sX, sY + 60, SrcPos.Width, 20)
        If FCP > Painter.CompanyState.Gold Then
            sP.ValueColorHex = "ff0000"
            Enable = False
        End If
        Labels.Add(sP)

        ' The panel covers 200×200 at (20, 205), and the four lines sit 20 px apart from its top.
        DrawInfoPanel(Enable, SrcPos, Labels)
    End Sub
    ''' <summary>
    ''' Repaints the info area: it copies the same rectangle from the help image to erase earlier
    ''' text, darkens it, draws each TextLine with its own font, bounds and colour, then sets the
    ''' execute label. F must hold only TextLine items.
    ''' </summary>
    Protected Sub DrawInfoPanel(ByVal Enabled As Boolean, ByVal R As Rectangle, ByVal F As Collection)

        Using G As Graphics = Graphics.FromImage(Me.Display.Image)
            '背景
            G.DrawImage(Painter.ImageStore.GetBitmap(_imageKey), R.Left, R.Top, R, GraphicsUnit.Pixel)

            Dim e As GraphicsHelpers.TextLine
            '情報
            CommonUtils.OverlayColorOnGraphics(G, R.Location, R.Size, Color.Black, 50)

            For Each e In F
                Dim d As GraphicsHelpers.TextLine = e

                GraphicsHelpers.DrawRichText(G, d.GetDisplayText(), d.GetFont(), d.GetBounds(), d.GetColor(), StringAlignment.Near, True)

                d = Nothing
            Next
        End Using

        Me.Display.Refresh()

        BT_Button(1).Enabled = Enabled
    End Sub


    ''' <summary>
    ''' Draws one row per Row item in the same 200×200 area DrawCrewInfo uses, so each call replaces
    ''' whatever the other drew there. Rows are 20 px tall, so ten rows fill the area.
    ''' </summary>
    Protected Sub DrawMemberList(ByVal Enable As Boolean, ByVal CollectionData As Collection)

        Dim NewColor As Color
        Dim PPX As Integer = 20
        Dim PPY As Integer = 205
        Dim PWidth As Integer = 200
        Dim PHeight As Integer = 200

        Dim LIndex As Integer = 0

        Using G As Graphics = Drawing.Graphics.FromImage(Me.Display.Image)
            '背景
            G.DrawImage(Painter.ImageStore.GetBitmap(_imageKey), PPX, PPY, New Rectangle(PPX, PPY, PWidth, PHeight), GraphicsUnit.Pixel)
            CommonUtils.OverlayColorOnGraphics(G, New Point(PPX, PPY), New Size(PWidth, PHeight), Color.Black, 50)

            'テキスト
            For Each e As Row In CollectionData
                ' Alt text 0 holds the row colour as hex digits; the value "0" means the default
                ' white.
                If e.GetAltText(0) <> "0" Then
                    NewColor = Drawing.ColorTranslator.FromHtml("0x" & e.GetAltText(0))
                Else
                    NewColor = Drawing.ColorTranslator.FromHtml("#ffffff")
                End If

                Dim LineText As String = e.GetText(0)
                CommonUtils.DrawText(G, LineText, Painter.MediumFont, New RectangleF(PPX, PPY + LIndex * 20, PWidth, 20), NewColor, StringAlignment.Near, StringAlignment.Center, False)
                e.SetText(0, LineText)

                LIndex += 1
            Next
        End Using

        Me.Display.Refresh()

        BT_Button(1).Enabled = Enable
    End Sub

    ''' <summary>
    ''' Draws the tile for the current island and _portCode at (20, 55), passing ListIndex through
    ''' to the tile drawing.
    ''' </summary>
    Protected Sub DrawPortInfo(Optional ByVal ListIndex As Integer = 0)

        Using G As Graphics = Drawing.Graphics.FromImage(Me.Display.Image)

            Painter.DrawTile(G, Painter.CompanyState.CurrentIsland, Me._portCode, New Point(20, 55), Me._imageKey, ListIndex)

        End Using

        Me.Display.Refresh()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole panel from scratch and makes it visible. The constructor leaves the panel
    ''' hidden, so this must run before the panel is first shown.
    ''' </summary>
    Public Sub ResetView()
        ' 背景をクリア
        Using g As Graphics = Graphics.FromImage(Me.Display.Image)
            ' Redraws the full background from the help image, which also erases any info panel or
            ' member list drawn earlier.
            g.DrawImage(Painter.ImageStore.GetBitmap(Me._imageKey), 0, 0, New Rectangle(0, 0, Me.Display.Width, Me.Display.Height), GraphicsUnit.Pixel)
            Painter.DrawStatusBar(g, "")
        End Using

        For i As Integer = 0 To SlotPictures.Count - 1
            _slotSelected(i) = False
        Next

        For i As Integer = 0 To MemberListLeft.Count - 1
            MemberListLeft(i).RedrawOverlay()
            MemberListRight(i).RedrawOverlay()
        Next

        ' Execution stays disabled until a later info-panel draw finds every limit met.
        BT_Button(1).Enabled = False

        Me._selectedSlot = -1

        ' Slots are reloaded after the selection flags are cleared, so each is drawn unselected.
        LoadSlots()

        DrawPortInfo(0)

        With Me.Display
            .Refresh()
            .Enabled = True
            .Visible = True
            .BringToFront()
        End With
    End Sub

    ''' <summary>
    ''' Changes only the project kind used by LoadSlots and the cost calculation; _slotKind keeps
    ''' the value chosen in the constructor.
    ''' </summary>
    Protected Sub SetMode(ByVal M As GameLabels.ProjectKind)
        Me._projectKind = M
    End Sub

    Public Sub New(ByVal Target As PictureBox, ByVal M As GameLabels.ProjectKind, ByVal HelpImageName As String,
                   Optional ByVal VisibleObserver As Boolean = False, Optional ByVal VisibleUseButton As Boolean = True)
        Me._projectKind = M
        ' Maps each project kind to the skill summed by TotalSelectedValue and drawn on the slots;
        ' any other kind leaves _slotKind at its default.
        Select Case Me._projectKind
            Case GameLabels.ProjectKind.Research
                Me._slotKind = GameLabels.SkillKind.Research
            Case GameLabels.ProjectKind.Explore
                Me._slotKind = GameLabels.SkillKind.Observation
            Case GameLabels.ProjectKind.Build
                Me._slotKind = GameLabels.SkillKind.Construction
            Case GameLabels.ProjectKind.Manage
                Me._slotKind = GameLabels.SkillKind.Management
            Case GameLabels.ProjectKind.Negotiate
                Me._slotKind = GameLabels.SkillKind.Negotiation
        End Select

        Me._imageKey = HelpImageName

        '表示用
        Dim bmp As Bitmap
        ' The panel image matches the target's size and is drawn into by every drawing method; the
        ' panel starts hidden until ResetView runs.
        bmp = CommonUtils.CreateBitmap(Target.Width, Target.Height)

        Me.Display = New PictureBox
        With Me.Display
            .Location = New Point(0, 0)
            .Size = New Size(bmp.Width, bmp.Height)
            .Image = bmp
            .Visible = False
        End With

        Target.Controls.Add(Me.Display)

        Const PWidth As Integer = 160
        Const PHeight As Integer = 160
        Dim PIntervalX As Integer = 10
        Dim PIntervalY As Integer = 10
        Dim PY As Integer = 55

        Dim BMPChara(SlotPictures.Count - 1) As Bitmap
        ' Right-aligns the slot grid: 1120 - 170 × (12 \ 4 + 1) = 440, so the columns start at x
        ' 440, 610, 780 and 950.
        Dim PX As Integer = 1120 - (160 + PIntervalX) * (SlotPictures.Count \ _columnCount + 1)

        For i As Integer = 0 To SlotPictures.Count - 1
            BMPChara(i) = CommonUtils.CreateBitmap(PWidth, PHeight)

            SlotPictures(i) = New PictureBox
            Using cg As Graphics = Graphics.FromImage(BMPChara(i))
                cg.FillRectangle(Brushes.Orange, New Rectangle(0, 0, PWidth, PHeight))
            End Using
            With SlotPictures(i)
                ' The row step is PWidth + PIntervalY = 170 (width and height are equal), giving
                ' rows at y 55, 225 and 395.
                .Location = New Point(PX + (160 + PIntervalX) * (i Mod _columnCount), PY + (PWidth + PIntervalY) * (i \ _columnCount))
                .Size = New Size(160, 160)
                .Image = BMPChara(i)
                ' The Tag holds the slot index, which the mouse handlers use to look up _slotIds
                ' and _slotSelected.
                .Tag = i
                AddHandler .MouseEnter, AddressOf SlotPicture_MouseEnter
                AddHandler .MouseLeave, AddressOf SlotPicture_MouseLeave
                AddHandler .MouseClick, AddressOf SlotPicture_MouseClick
            End With

            Me.Display.Controls.Add(SlotPictures(i))
        Next

        With Me
            Dim y As Integer = 600
            Dim x() As Integer = {20, 1000}
            Dim w As Integer = 120
            ' Index 0 returns to port through EndExecution; index 1 raises Executed. The handlers
            ' find the index from Tag.
            Dim t() As String = {"港に戻る", "実行する"}
            For i As Integer = 0 To BT_Button.Count - 1
                BT_Button(i) = New Label
                With BT_Button(i)
                    .Location = New Point(x(i), y)
                    .Size = New Size(w, 28) ' Mono のラベルは高さに収まらない行を描かないので、16pt の太字が入る高さ
                    .TextAlign = ContentAlignment.MiddleCenter
                    .ForeColor = Color.White
                    .BackColor = Color.Transparent
                    .Font = Painter.BoldTitleFont
                    .Text = t(i)
                    .Tag = i
                    AddHandler .MouseEnter, AddressOf CommandLabel_MouseEnter
                    AddHandler .MouseLeave, AddressOf CommandLabel_MouseLeave
                    AddHandler .MouseClick, AddressOf CommandLabel_MouseClick
                End With
                Me.Display.Controls.Add(Me.BT_Button(i))
            Next
            ' The execute label can be hidden entirely, but the enable logic elsewhere still sets
            ' its Enabled state.
            BT_Button(1).Visible = VisibleUseButton
        End With

        For i As Integer = 0 To MemberListLeft.Count - 1
            MemberListLeft(i) = New OverlayPictureBox(Me.Display)
            With MemberListLeft(i)
                .Location = New Point(PX, 560 + i * 20)
                .CanvasSize = New Size(60, 15)
                ' The left boxes get offsets 0, 15 and 30, and the right boxes continue at 45, 60
                ' and 75, so the six boxes use consecutive 15-px steps.
                .Offset = New Point(0, i * 15)
                .SetMainImage(Painter.ImageStore.GetBitmap("メンバーリストbase"))
                .SetHoverImage(Painter.ImageStore.GetBitmap("メンバーリストover"))
                .Visible = VisibleObserver
                .Tag = i
                AddHandler .MouseClick, AddressOf MemberListLeft_MouseClick
            End With
        Next

        For i As Integer = 0 To MemberListRight.Count - 1
            MemberListRight(i) = New OverlayPictureBox(Me.Display)
            With MemberListRight(i)
                .Location = New Point(PX + 60, 560 + i * 20)
                .CanvasSize = New Size(60, 15)
                .Offset = New Point(0, i * 15 + 45)
                .SetMainImage(Painter.ImageStore.GetBitmap("メンバーリストbase"))
                .SetHoverImage(Painter.ImageStore.GetBitmap("メンバーリストover"))
                .Visible = VisibleObserver
                .Tag = i
                AddHandler .MouseClick, AddressOf MemberListRight_MouseClick
            End With
        Next

        ' Hover detail area at (20, 350), 400×230, filled on slot mouse-enter and hidden on
        ' mouse-leave.
        Me.charaview = New PictureBox
        With Me.charaview
            .Location = New Point(20, 350)
            .Image = CommonUtils.CreateBitmap(400, 230)
            .Size = New Size(400, 230)
            .Visible = False
        End With
        Me.Display.Controls.Add(Me.charaview)

    End Sub

    Private Sub CommandLabel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ListIndex As Integer = CType(sender, Label).Tag

        BT_Button(ListIndex).ForeColor = Color.Gold
    End Sub

    Private Sub CommandLabel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ListIndex As Integer = CType(sender, Label).Tag

        BT_Button(ListIndex).ForeColor = Color.White
    End Sub

    Private Sub CommandLabel_MouseClick(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs)
        Dim ListIndex As Integer = CType(sender, Label).Tag

        Select Case ListIndex
            Case 0

                EndExecution()

            Case 1
                RaiseEvent Executed()
        End Select
    End Sub

    Private Sub MemberListLeft_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim ListIndex As Integer = CType(sender, PictureBox).Tag
    End Sub

    Private Sub MemberListRight_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim ListIndex As Integer = CType(sender, PictureBox).Tag
    End Sub

    Private Sub SlotPicture_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ListIndex As Integer = CType(sender, PictureBox).Tag

        Painter.DrawAssignmentPanel(Me.charaview, Me.Display, _slotIds(ListIndex))

    End Sub
    Private Sub SlotPicture_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ListIndex As Integer = CType(sender, PictureBox).Tag

        Me.charaview.Visible = False
    End Sub

    ''' <summary>
    ''' Toggles a slot's selection unless a SelectionChanging handler vetoes it. The handler gets
    ''' the proposed new state and may set Cancel to keep the old state, or clear Draw to take over
    ''' redrawing the slot itself.
    ''' </summary>
    Private Sub SlotPicture_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim ListIndex As Integer = CType(sender, PictureBox).Tag
        Dim Cancel As Boolean = False
        Dim Draw As Boolean = True

        RaiseEvent SelectionChanging(_slotIds(ListIndex), Not Me._slotSelected(ListIndex), Cancel, Draw)

        If Cancel = False Then
            Me._slotSelected(ListIndex) = Not _slotSelected(ListIndex)
            If Draw Then
                Painter.DrawShipDetail(SlotPictures(ListIndex), _slotIds(ListIndex), Display, _slotSelected(ListIndex), 0, _slotKind, Nothing, True)
            End If

            ' Deselecting the slot recorded in _selectedSlot clears it to -1; selecting makes this
            ' slot current; deselecting any other slot leaves _selectedSlot unchanged.
            If Me._slotSelected(ListIndex) = False AndAlso ListIndex = Me._selectedSlot Then
                Me._selectedSlot = -1
            Else
                If Me._slotSelected(ListIndex) Then Me._selectedSlot = ListIndex
            End If

            ' Only raised when the toggle went through, so a vetoed click produces no
            ' SelectionChanged.
            RaiseEvent SelectionChanged(ListIndex)
        End If
    End Sub

    ''' <summary>
    ''' Hides the panel and raises Ready, which leads the map view back to its Redraw.
    ''' </summary>
    Protected Sub EndExecution()
        Me.Display.Visible = False
        RaiseEvent Ready()
    End Sub

    Private Sub ReturnToQueue(ByVal OLN As String)
        If Me.Display.Visible Then
            If Me.Display.Enabled = False Then Exit Sub
            Select Case OLN
                Case CStr(0), CStr(1), CStr(2)
                    For i As Integer = 0 To 4
                    Next
                Case CStr(3), CStr(4), CStr(5)
                    For i As Integer = 0 To 4
                    Next
            End Select
        End If
    End Sub


    Private Sub RemoveFromParty(ByVal Type As String)
        Dim PartyIndex As Integer
        Select Case Type
            Case CStr(0), CStr(1), CStr(2)
                PartyIndex = CInt(Type)
            Case Else
                PartyIndex = CInt(Type) - 3
        End Select
    End Sub


    ''' <summary>
    ''' Ends the wait loop of whichever prompt method is currently running.
    ''' </summary>
    Private Sub cMSG_Confirmed() Handles cMSG.Confirmed
        FLGSelect = False
    End Sub
#End Region

    Public Delegate Sub ReadyHandler()
    Public Delegate Sub OpeningHandler()
    Public Delegate Sub ClosingHandler()
    Protected Delegate Sub SelectionChangedHandler(ByVal ListIndex As Integer)
    ''' <summary>
    ''' Cancel and FLGDraw are ByRef, so handlers report back through them; SlotPicture_MouseClick
    ''' passes False and True as their starting values.
    ''' </summary>
    Protected Delegate Sub SelectionChangingHandler(ByVal ListIndex As Integer, ByVal Selected As Boolean, ByRef Cancel As Boolean, ByRef FLGDraw As Boolean)
    Protected Delegate Sub ExecuteHandler()

End Class
