' Shows a full-window picture box over an owner PictureBox, with a back button and a confirm
' button, and runs modal popups drawn on top of it. Every popup method follows the same path. It
' disables DisplayBox, raises Opened and snapshots DisplayBox into a bitmap. It then dims and
' frames a centred 800×450 panel on that snapshot, hands it to a PopupDialog, and pumps messages
' until that dialog's Confirmed event clears waitingForChoice. Afterwards it reads the result,
' disposes the snapshot and the dialog background, raises Closed and re-enables DisplayBox.
' RedrawItems, DrawHighlightRow and RenderBackground paint straight into DisplayBox.Image, from
' either a capture of a PictureBox parent or the stored bitmap named by _backgroundKey.
Partial Public Class ChoiceOverlay

    ''' <summary>
    ''' Created in the constructor, sized to the owner and added to its Controls hidden; its Image
    ''' is the bitmap the drawing methods paint into, and its child buttons are disabled along with
    ''' it while a popup waits.
    ''' </summary>
    Protected WithEvents DisplayBox As PictureBox

    Public Event Dismissed As DismissHandler
    Public Event Opened As OpenHandler
    Public Event Closed As CloseHandler
    ''' <summary>
    ''' Raised only by the confirm button (Tag 1); being Protected, it can be handled only from this
    ''' class or derived classes.
    ''' </summary>
    Protected Event ChoiceSelected As ChoiceHandler

    ''' <summary>
    ''' Key into Painter.ImageStore for the fallback background, also handed to Painter.DrawTile;
    ''' set once in the constructor.
    ''' </summary>
    Protected _backgroundKey As String

    'ミニマップに必要
    Protected _highlightIndex As Integer

    'ボタン
    Dim menuButtons(1) As HoverLabel

    ''' <summary>
    ''' Non-Nothing only while a popup method is waiting; WithEvents lets PopupDialog_Confirmed
    ''' receive Confirmed from whichever dialog is currently assigned.
    ''' </summary>
    Private WithEvents cMSG As GraphicsHelpers.PopupDialog
    ''' <summary>
    ''' Shared between the popup methods and PopupDialog_Confirmed: set True before each dialog is
    ''' created, cleared by its Confirmed event to end the wait loop.
    ''' </summary>
    Dim waitingForChoice As Boolean = False
    ''' <summary>
    ''' When True and DisplayBox's parent is a PictureBox, backgrounds come from a capture of that
    ''' parent instead of from ImageStore.
    ''' </summary>
    Dim useParentBackground As Boolean = False

    'メニューの文字列だけ変える関数
    Protected Sub SetConfirmButtonText(ByVal text As String)
        ' menuButtons is declared with upper bound 1, so it holds two labels: index 0 is the back
        ' button and index 1 the confirm button that this and the SetConfirm methods act on.
        menuButtons(1).Text = text
    End Sub

    ''' <summary>
    ''' Returns the dialog's IsConfirmed; selected is written only when that is True, so on cancel
    ''' the caller's value stays as it was. callback and extra go straight to ShowListPicker.
    ''' </summary>
    Protected Function PromptSelection(ByVal title As String, ByVal items As ArrayList, ByVal listTitle As String, ByRef selected As String, Optional ByVal callback As GraphicsHelpers.ValueCallback = Nothing, Optional ByVal extra As String = "") As Boolean

        ' Disabling DisplayBox also disables its buttons, so back and confirm cannot fire while
        ' the popup waits; re-enabling it is the last cleanup step.
        DisplayBox.Enabled = False
        Dim des As Bitmap '前背景
        Dim desク As Point
        Dim dクサ As Size

        RaiseEvent Opened()


        dクサ = New Size(800, 450)

        ' Centres the panel: for a 1120×630 DisplayBox this gives (160, 90); a box smaller than
        ' 800×450 yields negative coordinates.
        desク = New Point((DisplayBox.Width - dクサ.Width) \ 2, (DisplayBox.Height - dクサ.Height) \ 2)
        ' Snapshot of what DisplayBox currently shows; the dimmed panel and frame go onto this
        ' copy, not onto DisplayBox.Image.
        des = GraphicsHelpers.CaptureControlsImage(DisplayBox)

        '外枠描写
        'Ｇtra[描写点,サイズ,枠線 黄色,背景色 黒 50%透過]
        '目的画像「des」に
        CommonUtils.OverlayColorRectangle(des, desク, dクサ, Color.Black, 50)

        'こっちも。黄色で描写
        CommonUtils.DrawBitmapBorder(des, desク, dクサ, Color.Gold, 1)


        'メニュー描写
        '内部メニュー描写
        waitingForChoice = True
        ' The flag is raised before the dialog exists, so a Confirmed event raised during
        ' ShowListPicker still ends the loop instead of being overwritten afterwards.
        cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, desク, dクサ, des, "はい", "いいえ")
        cMSG.ShowListPicker(title, items, listTitle, "ID", False, True, 10, callback, extra)

        'メニューをクリックされるのを待つ
        Application.DoEvents()
        ' Sleeps 100 ms and pumps the message queue each pass so the dialog keeps responding;
        ' Do…Loop While runs at least once, so the method returns no sooner than about 100 ms
        ' after the prompt is shown.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForChoice = True
        Application.DoEvents()

        ' Read while cMSG is still assigned, since it is set to Nothing during cleanup.
        Dim str As Boolean = cMSG.IsConfirmed

        If str = True Then
            selected = cMSG.GetInputText
        End If

        ' Disposed only after the wait, since the dialog was built on this bitmap.
        des.Dispose()

        '後片付け
        DisplayBox.BringToFront()
        ' Cleanup order: DisplayBox back in front of the owner's controls, dialog background
        ' released, cMSG cleared, then Closed raised before DisplayBox is re-enabled, so Closed
        ' handlers run while input is still blocked.
        cMSG.DisposeBackground()
        cMSG = Nothing
        RaiseEvent Closed()
        DisplayBox.Enabled = True

        Return str


    End Function

    ''' <summary>
    ''' Draws three columns of TextLine rows onto the snapshot, each at its own x offset from the
    ''' panel's left edge, then waits for the dialog to be confirmed; no result is returned.
    ''' </summary>
    Protected Sub ShowItemList(ByVal leftItems As Collection, ByVal leftOffset As Integer, ByVal middleItems As Collection, ByVal middleOffset As Integer, ByVal rightItems As Collection, ByVal rightOffset As Integer)
        DisplayBox.Enabled = False
        Dim des As Bitmap '前背景
        Dim desク As Point
        Dim dクサ As Size

        RaiseEvent Opened()

        dクサ = New Size(800, 450)

        desク = New Point((DisplayBox.Width - dクサ.Width) \ 2, (DisplayBox.Height - dクサ.Height) \ 2)
        des = GraphicsHelpers.CaptureControlsImage(DisplayBox)

        '外枠描写
        'Ｇtra[描写点,サイズ,枠線 黄色,背景色 黒 50%透過]
        '目的画像「des」に
        CommonUtils.OverlayColorRectangle(des, desク, dクサ, Color.Black, 50)

        '内容
        Using Gra As Graphics = Graphics.FromImage(des)
            ' Collection indexes from 1, so i runs 1..Count and (i - 1) * 20 + 20 puts rows 20 px
            ' apart starting 20 px below the panel top: row 1 at desク.Y + 20, row 3 at desク.Y +
            ' 60. Each item must be a TextLine or DirectCast throws; an empty collection draws
            ' nothing.
            For i = 1 To leftItems.Count
                Dim msg As GraphicsHelpers.TextLine = DirectCast(leftItems.Item(i), GraphicsHelpers.TextLine)

                GraphicsHelpers.DrawRichText(Gra, msg.GetDisplayText, Painter.MediumFont, msg.GetBoundsAt(desク.X + leftOffset, desク.Y + (i - 1) * 20 + 20), msg.GetColor, StringAlignment.Near, True)
            Next
            ' Same row spacing as the left column, so row i in each column lines up.
            For i = 1 To middleItems.Count
                Dim str As GraphicsHelpers.TextLine = DirectCast(middleItems.Item(i), GraphicsHelpers.TextLine)

                GraphicsHelpers.DrawRichText(Gra, str.GetDisplayText, Painter.MediumFont, str.GetBoundsAt(desク.X + middleOffset, desク.Y + (i - 1) * 20 + 20), str.GetColor, StringAlignment.Near, True)
            Next
            For i = 1 To rightItems.Count
                Dim ke As GraphicsHelpers.TextLine = DirectCast(rightItems.Item(i), GraphicsHelpers.TextLine)

                GraphicsHelpers.DrawRichText(Gra, ke.GetDisplayText, Painter.MediumFont, ke.GetBoundsAt(desク.X + rightOffset, desク.Y + (i - 1) * 20 + 20), ke.GetColor, StringAlignment.Near, True)
            Next
        End Using

        '外枠描写
        'Ｇtra[描写点,サイズ,枠線 黄色,背景色 黒 50%透過]
        '目的画像「des」に
        CommonUtils.DrawBitmapBorder(des, desク, dクサ, Color.Gold, 1)


        'メニュー描写
        '内部メニュー描写
        waitingForChoice = True
        cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, desク, dクサ, des, "はい", "いいえ")
        ' Passes an empty message and False for input, unlike PromptYesNo, which forwards both.
        cMSG.ShowPrompt("", False, False, 10, "")

        'メニューをクリックされるのを待つ
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForChoice = True
        Application.DoEvents()

        des.Dispose()

        '後片付け
        DisplayBox.BringToFront()
        cMSG.DisposeBackground()
        cMSG = Nothing
        RaiseEvent Closed()
        DisplayBox.Enabled = True

    End Sub

    ''' <summary>
    ''' Two-column form with fixed offsets: the left column at desク.X + 20, the right at desク.X +
    ''' 400, the middle of the 800-wide panel.
    ''' </summary>
    Protected Sub ShowItemList(ByVal leftItems As Collection, ByVal rightItems As Collection)
        DisplayBox.Enabled = False
        Dim des As Bitmap '前背景
        Dim desク As Point
        Dim dクサ As Size

        RaiseEvent Opened()

        dクサ = New Size(800, 450)

        desク = New Point((DisplayBox.Width - dクサ.Width) \ 2, (DisplayBox.Height - dクサ.Height) \ 2)
        des = GraphicsHelpers.CaptureControlsImage(DisplayBox)

        '外枠描写
        'Ｇtra[描写点,サイズ,枠線 黄色,背景色 黒 50%透過]
        '目的画像「des」に
        CommonUtils.OverlayColorRectangle(des, desク, dクサ, Color.Black, 50)

        '内容
        Using Gra As Graphics = Graphics.FromImage(des)

            ' Uses For Each with a zero-based counter; row i sits at desク.Y + 20 + i * 20, so the
            ' first row lands at +20 as in the other overload.
            Dim i As Integer = 0
            If leftItems.Count > 0 Then
                For Each y As GraphicsHelpers.TextLine In leftItems
                    With y
                        GraphicsHelpers.DrawRichText(Gra, .GetDisplayText, Painter.MediumFont, .GetBoundsAt(desク.X + 20, desク.Y + i * 20 + 20), .GetColor, StringAlignment.Near, True)
                        i += 1
                    End With
                Next
            End If

            ' Reset so the right column starts on the same row as the left.
            i = 0
            If rightItems.Count > 0 Then
                For Each y As GraphicsHelpers.TextLine In rightItems
                    With y
                        GraphicsHelpers.DrawRichText(Gra, .GetDisplayText, Painter.MediumFont, .GetBoundsAt(desク.X + 400, desク.Y + 20 + i * 20), .GetColor, StringAlignment.Near, True)
                        i += 1
                    End With
                Next
            End If
        End Using

        '外枠描写
        'Ｇtra[描写点,サイズ,枠線 黄色,背景色 黒 50%透過]
        '目的画像「des」に
        CommonUtils.DrawBitmapBorder(des, desク, dクサ, Color.Gold, 1)


        'メニュー描写
        '内部メニュー描写
        waitingForChoice = True
        cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, desク, dクサ, des, "はい", "いいえ")

        cMSG.ShowPrompt("", False, False, 10, "")


        'メニューをクリックされるのを待つ
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForChoice = True
        Application.DoEvents()


        des.Dispose()

        '後片付け
        DisplayBox.BringToFront()
        cMSG.DisposeBackground()
        cMSG = Nothing
        RaiseEvent Closed()
        DisplayBox.Enabled = True

    End Sub

    ''' <summary>
    ''' Same popup flow with a message; withInput is forwarded to ShowPrompt, but only IsConfirmed
    ''' is returned and any entered text is not read here.
    ''' </summary>
    Protected Function PromptYesNo(ByVal message As String, ByVal withInput As Boolean) As Boolean
        DisplayBox.Enabled = False

        Dim des As Bitmap '前背景
        Dim desク As Point
        Dim dクサ As Size

        RaiseEvent Opened()

        dクサ = New Size(800, 450)

        desク = New Point((DisplayBox.Width - dクサ.Width) \ 2, (DisplayBox.Height - dクサ.Height) \ 2)
        des = GraphicsHelpers.CaptureControlsImage(DisplayBox)

        '外枠描写
        'Ｇtra[描写点,サイズ,枠線 黄色,背景色 黒 50%透過]
        '目的画像「des」に
        CommonUtils.OverlayColorRectangle(des, desク, dクサ, Color.Black, 50)

        '外枠描写
        'Ｇtra[描写点,サイズ,枠線 黄色,背景色 黒 50%透過]
        '目的画像「des」に
        CommonUtils.DrawBitmapBorder(des, desク, dクサ, Color.Gold, 1)


        'メニュー描写
        '内部メニュー描写
        waitingForChoice = True
        cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, desク, dクサ, des, "はい", "いいえ")

        cMSG.ShowPrompt(message, withInput, False, 10, "")


        'メニューをクリックされるのを待つ
        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForChoice = True
        Application.DoEvents()

        ' Captured before cleanup because cMSG is set to Nothing below.
        Dim str As Boolean = cMSG.IsConfirmed
        des.Dispose()

        '後片付け
        DisplayBox.BringToFront()
        cMSG.DisposeBackground()
        cMSG = Nothing
        RaiseEvent Closed()
        DisplayBox.Enabled = True

        Return str

    End Function

    'ステータス表示
    Protected Sub RedrawItems(ByVal area As Rectangle, ByVal items As Collection)

        ' Repaints only area inside DisplayBox.Image: it restores that rectangle from the
        ' background, dims it by 50, draws each TextLine with its own bounds and font, then
        ' refreshes so the change shows.
        Using Gra As Graphics = Graphics.FromImage(DisplayBox.Image)

            Dim bg As Bitmap

            If useParentBackground = True AndAlso TypeOf DisplayBox.Parent Is PictureBox Then
                With DisplayBox
                    Dim Parent As PictureBox = DirectCast(.Parent, PictureBox)
                    Dim str As Bitmap = GraphicsHelpers.CaptureControlsImage(Parent)
                    .Parent = Parent
                    bg = str
                    ' Copies the source rectangle area to the same position, so the patch lines up
                    ' with what RenderBackground drew there; the capture is disposed right after.
                    Gra.DrawImage(bg, area.Left, area.Top, area, GraphicsUnit.Pixel)
                    bg.Dispose()
                End With
            Else
                ' Fallback: the ImageStore bitmap under _backgroundKey, same rectangle to the same
                ' position.
                Gra.DrawImage(Painter.ImageStore.GetBitmap(_backgroundKey), area.Left, area.Top, area, GraphicsUnit.Pixel)
            End If


            CommonUtils.OverlayColorOnGraphics(Gra, area.Location, area.Size, Color.Black, 50)


            '内容
            For Each x As GraphicsHelpers.TextLine In items
                With x
                    GraphicsHelpers.DrawRichText(Gra, .GetDisplayText, .GetFont, .GetBounds, .GetColor, StringAlignment.Near, True)

                End With
            Next

        End Using

        DisplayBox.Refresh()
    End Sub

    'ミニマップ更新
    Protected Sub DrawHighlightRow()

        ' Skips drawing while _highlightIndex is negative; the tile goes to the fixed point (20,
        ' 55).
        If _highlightIndex >= 0 Then

            Using Gra As Graphics = Graphics.FromImage(DisplayBox.Image)
                Painter.DrawTile(Gra, Painter.CompanyState.CurrentIsland, _highlightIndex, New Point(20, 55), _backgroundKey, 0)
            End Using

            DisplayBox.Refresh()
        End If

    End Sub

    'メニュー関係１
    '可視・操作可能
    Protected Sub SetConfirmVisible(ByVal visible As Boolean)
        menuButtons(1).Visible = visible
    End Sub
    Protected Sub SetConfirmEnabled(ByVal enabled As Boolean)
        menuButtons(1).Enabled = enabled
    End Sub

    ''' <summary>
    ''' Paints the whole DisplayBox.Image, then the status bar unless drawHeader is False; it does
    ''' not refresh, which ShowBackdrop does.
    ''' </summary>
    Protected Sub RenderBackground(Optional ByVal drawHeader As Boolean = True)
        Using Gra As Graphics = Graphics.FromImage(DisplayBox.Image)

            Dim str As Bitmap '前背景
            If useParentBackground = True AndAlso TypeOf DisplayBox.Parent Is PictureBox Then

                With DisplayBox
                    Dim bg As PictureBox = DirectCast(.Parent, PictureBox) '前
                    Dim des As Bitmap = GraphicsHelpers.CaptureControlsImage(bg) '前画像
                    .Parent = bg
                    str = des
                    ' The parent capture uses a fixed 1120×630 source rectangle, while the
                    ' ImageStore branch uses DisplayBox's own size.
                    Gra.DrawImage(str, 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)
                    str.Dispose()
                End With
            Else
                Gra.DrawImage(Painter.ImageStore.GetBitmap(_backgroundKey), 0, 0, New Rectangle(0, 0, DisplayBox.Width, DisplayBox.Height), GraphicsUnit.Pixel)
            End If

            If drawHeader = True Then
                'ヘッダー描写
                Painter.DrawStatusBar(Gra, "")
            End If

        End Using

    End Sub


    ''' <summary>
    ''' Each call leaves the confirm button disabled, so callers need SetConfirmEnabled(True)
    ''' afterwards to allow confirming.
    ''' </summary>
    Public Sub ShowBackdrop(Optional ByVal drawHeader As Boolean = True)

        RenderBackground(drawHeader)
        menuButtons(1).Enabled = False
        With DisplayBox
            .Refresh()
            .Enabled = True
            .Visible = True
            .BringToFront()
        End With

    End Sub

    '通常メニュー
    Public Sub New(ByVal owner As PictureBox, ByVal backgroundKey As String, Optional ByVal showConfirm As Boolean = True, Optional ByVal confirmText As String = "", Optional ByVal useParent As Boolean = False)
        ' DisplayBox starts hidden and is shown only by ShowBackdrop; its bitmap takes the owner's
        ' size at this moment.
        _backgroundKey = backgroundKey
        useParentBackground = useParent
        Dim des As Bitmap = CommonUtils.CreateBitmap(owner.Width, owner.Height)

        '擬似画面生成 DisplayBox
        DisplayBox = New PictureBox
        With DisplayBox
            .Location = New Point(0, 0)
            .Size = New Size(des.Width, des.Height)
            .Image = des
            .Visible = False
        End With
        owner.Controls.Add(DisplayBox)

        '戻る、説明表示ボタン
        Const bg As Integer = 600
        ' Back button at x 20 and confirm at x 1000, both at y 600 and 120×25; with the 1120-wide
        ' backdrop in RenderBackground, the confirm button ends at x 1120.
        Dim dui() As Integer = {20, 1000}
        Dim wq As Integer = 120
        Dim co() As String = {"港に戻る", "実行する"}

        ' An empty confirmText keeps the default label 実行する.
        If confirmText <> "" Then
            co(1) = confirmText
        End If

        For i = 0 To menuButtons.Count - 1
            menuButtons(i) = New HoverLabel
            With menuButtons(i)
                .Location = New Point(dui(i), bg)
                .Size = New Size(wq, 25)
                .TextAlign = ContentAlignment.MiddleCenter
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                .HoverColor = Color.Gold
                .DefaultColor = Color.White
                .Font = Painter.BoldTitleFont
                .Text = co(i)
                ' Tag holds the slot index that MenuButton_MouseClick reads back to tell the two
                ' buttons apart.
                .Tag = i

                AddHandler .MouseClick, AddressOf MenuButton_MouseClick

            End With
            DisplayBox.Controls.Add(menuButtons(i))
        Next
        ' Only the confirm button's visibility comes from showConfirm; the back button stays
        ' visible after construction.
        menuButtons(1).Visible = showConfirm
    End Sub

    'ここからメニュー制御（下部）
    Private Sub MenuButton_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' DirectCast to Label succeeds only because HoverLabel is a Label; the Tag set in the
        ' constructor selects 0 = hide the overlay, 1 = raise ChoiceSelected.
        Dim index As Integer = CInt(DirectCast(sender, Label).Tag)

        Select Case index
            Case 0
                '港に戻る
                HideOverlay()
            Case 1

                '実行する
                RaiseEvent ChoiceSelected()
        End Select

    End Sub

    ''' <summary>
    ''' Hides the overlay and raises Dismissed, which leads the map view back to its Redraw.
    ''' </summary>
    Protected Sub HideOverlay()
        DisplayBox.Visible = False
        RaiseEvent Dismissed()
    End Sub

    '通常メニューMSG
    Private Sub PopupDialog_Confirmed() Handles cMSG.Confirmed
        ' Ends the polling loop of whichever popup method is waiting; the result itself is read by
        ' that method from cMSG.
        waitingForChoice = False
    End Sub

    ''' <summary>
    ''' All four delegates take no arguments, so handlers get no sender or data.
    ''' </summary>
    Public Delegate Sub DismissHandler()
    Public Delegate Sub OpenHandler()
    Public Delegate Sub CloseHandler()
    Protected Delegate Sub ChoiceHandler()

End Class
