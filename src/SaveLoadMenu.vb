' Builds a full-screen save and load screen over a given PictureBox and writes or reads numbered
' save files in the Save folder under the startup path. Show picks the mode, labels the command
' button and fills the grid with twenty slots for the current page, adding three extra slots when
' loading; ten page labels switch pages. Selecting a row sets myctrl to a slot name, and the
' command button asks through a modal popup before saving or loading. Each file holds a 150-byte
' Unicode summary read by the list, followed by the encrypted, comma-joined state of five game
' objects.
Imports System.Threading

Public Class SaveLoadMenu

#Region "変数"
    Private WithEvents cBaseGraphic As PictureBox

    Private WithEvents cList As GraphicalGrid
    Private WithEvents cTitle As Label
    Private WithEvents cBack As Label
    Private WithEvents cCmd As Label

    ''' <summary>
    ''' Popup used by 確認メニュー. It is recreated for each question and set to Nothing afterwards, and
    ''' its Confirmed event ends the wait loop.
    ''' </summary>
    Private WithEvents cMSG As GraphicsHelpers.PopupDialog

    ''' <summary>
    ''' True while 確認メニュー waits for an answer; the cMSG Confirmed handler clears it.
    ''' </summary>
    Private fEnd As Boolean = False

#End Region

#Region "イベント"
    Public Event TitleReturned As TitleReturnCallback
    Public Event GameReturned As GameReturnCallback
    Public Event LoadCompleted As LoadCallback
    Public Event DialogOpening As DialogOpeningCallback
    Public Event DialogClosed As DialogClosedCallback

    Public Event SlotChosen As SlotCallback
#End Region

    ''' <summary>
    ''' Zero-based page shown in the grid, 0 to 9 from the page labels. Page p covers slots p*20+1
    ''' to p*20+20.
    ''' </summary>
    Private myDispPage As Integer
    ''' <summary>
    ''' Mode string set by Show: "title" or "load" mean loading, and any other value means saving.
    ''' </summary>
    Private mySAVEDS As String = ""
    ''' <summary>
    ''' Slot name passed to the file routines: a slot number as text, or "0", "00" or "000" for the
    ''' three extra rows.
    ''' </summary>
    Private myctrl As String
    Private Disp_btn(9) As Label

    ''' <summary>
    ''' Writes the current game state to slot argDataName at once, with no confirmation and no list
    ''' refresh.
    ''' </summary>
    Public Sub Open(ByVal argDataName As String)
        データ書き込み(argDataName)
    End Sub

    Private Sub データ読み込み(ByVal argDataName As String)
        Dim myFileData() As Byte
        Dim myParts() As String
        Dim myBody() As Byte, myPlain() As Byte
        Dim myBaseText As String
        ' For example, slot "7" maps to Save\krpe3_7.sav under Application.StartupPath.
        Dim 保存先のフォルダ As String = Application.StartupPath & "\Save\krpe3_" & argDataName & ".sav"

        myFileData = Painter.Items.ReadAllBytes(保存先のフォルダ)
        ' Skips the 150-byte summary header. The array gets Length - 150 bytes, and the copy
        ' starts at offset 150.
        myBody = New Byte(myFileData.Length - 151) {}
        CommonUtils.MoveMemory(myBody(0), myFileData(150), myFileData.Length - 150)
        ' Must use the same key string as データ書き込み, or the body will not decrypt.
        myPlain = CommonUtils.DecryptBytes(myBody, "王国見聞録Ⅲ")
        myBaseText = System.Text.Encoding.Unicode.GetString(myPlain)

        myParts = myBaseText.Split(","c)
        ' The load goes ahead only when the split returns exactly five pieces. Any other count
        ' loads nothing and raises no error.
        If UBound(myParts) = 4 Then
            ' Sections are restored in the order データ書き込み wrote them. The session timer is reset
            ' only after all five are restored.
            Painter.CompanyState.LoadSaveData(myParts(0))
            Painter.WorldState.Deserialize(myParts(1))
            Painter.Finance.Deserialize(myParts(2))
            Painter.FleetState.DeserializeState(myParts(3))
            Painter.Expedition.Deserialize(myParts(4))
            Painter.CompanyState.ResetSessionTimer()
        End If
    End Sub

    Private Sub データ書き込み(ByVal argDataName As String)
        Dim myParts() As String
        Dim myFileData() As Byte, myBody() As Byte, myHeader() As Byte, myCipher() As Byte
        Dim myBaseText As String
        Dim 保存先のフォルダ As String = Application.StartupPath & "\Save\krpe3_" & argDataName & ".sav"

        ' Summary text for the list, encoded as UTF-16 at two bytes per character and copied into
        ' the first 150 bytes of the file.
        myHeader = System.Text.Encoding.Unicode.GetBytes(Painter.CompanyState.ToSummaryString())
        ReDim myParts(4)
        myParts(0) = Painter.CompanyState.ToSaveData()
        myParts(1) = Painter.WorldState.Serialize()
        myParts(2) = Painter.Finance.Serialize()
        myParts(3) = Painter.FleetState.SerializeState()
        myParts(4) = Painter.Expedition.Serialize()
        ' Sections are comma-joined, so a section containing a comma would fail the five-piece
        ' check on load.
        myBaseText = String.Join(",", myParts)
        myBody = System.Text.Encoding.Unicode.GetBytes(myBaseText)
        myCipher = CommonUtils.EncryptBytes(myBody, "王国見聞録Ⅲ")
        ' Length is 150 plus the cipher length. A 1000-byte cipher gives a 1150-byte file with the
        ' cipher at offset 150, and header bytes left unfilled stay zero.
        myFileData = New Byte(150 + UBound(myCipher)) {}
        CommonUtils.MoveMemory(myFileData(0), myHeader(0), myHeader.Length)
        CommonUtils.MoveMemory(myFileData(150), myCipher(0), UBound(myCipher) + 1)
        Painter.Items.CreateDirectory(Application.StartupPath & "\Save")
        Painter.Items.DeleteFile(保存先のフォルダ)
        Painter.Items.WriteAllBytes(保存先のフォルダ, myFileData)
    End Sub

#Region "末端"
    Private Sub 閉じるボタン() Handles cBack.Click
        cBaseGraphic.Visible = False
        ' Hides the screen before telling the owner to go back to the game.
        RaiseEvent GameReturned()
    End Sub

    Private Sub ゲームデーターセレクト() Handles cTitle.Click
        ' The screen is disabled while the question is open so its controls ignore clicks. It is
        ' re-enabled only if the answer is no.
        cBaseGraphic.Enabled = False
        If 確認メニュー("タイトルに戻っていいですか？") = True Then
            ' On yes, the transition starts before TitleReturned is raised, and only then is the
            ' screen hidden.
            Painter.Config.BeginTransition()

            RaiseEvent TitleReturned()

            cBaseGraphic.Visible = False
            Exit Sub
        Else
            cBaseGraphic.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs on each row selection. myRow is zero-based within the page, so row 4 on page 2 gives
    ''' slot 4 + 1 + 40 = 45.
    ''' </summary>
    Private Sub ロード(ByVal myRow As Integer, ByVal myColumn As Integer) Handles cList.RowSelected

        ' A checked row is needed; otherwise myctrl becomes "0" and the command button is
        ' disabled.
        If cList.IsRowChecked(myRow) Then
            If Me.mySAVEDS = "load" OrElse Me.mySAVEDS = "title" Then
                ' In load modes, a row showing "No DATA" in column 2 keeps the button disabled, so
                ' empty slots or slots with an unreadable header cannot be loaded.
                If cList.GetCellText(myRow, 2) <> "No DATA" Then
                    myctrl = CStr(myRow + 1 + myDispPage * 20)
                    ' Rows 20 to 22 are the extra slots appended below the twenty page rows in
                    ' load mode, named "0", "00" and "000".
                    If myRow = 20 Then
                        myctrl = "0"
                    ElseIf myRow = 21 Then
                        myctrl = "00"
                    ElseIf myRow = 22 Then
                        myctrl = "000"

                    End If
                    cCmd.Enabled = True
                Else
                    myctrl = CStr(0)
                    cCmd.Enabled = False
                End If
            Else
                ' In save mode any checked row can be written, whether empty or not.
                myctrl = CStr(myRow + 1 + myDispPage * 20)
                If myRow = 21 Then
                    myctrl = "0"
                ElseIf myRow = 22 Then
                    myctrl = "00"
                ElseIf myRow = 22 Then
                    myctrl = "000"

                End If
                cCmd.Enabled = True
            End If
        Else
            myctrl = CStr(0)
            cCmd.Enabled = False
        End If
    End Sub
    Private Sub CMSGClick() Handles cMSG.Confirmed
        fEnd = False
    End Sub
    ''' <summary>
    ''' Shows a yes/no popup centred over a dimmed capture of the screen and blocks until it is
    ''' answered, returning True for yes.
    ''' </summary>
    Private Function 確認メニュー(ByVal msg As String) As Boolean
        Dim tBITMAP As Bitmap
        Dim tPOINT As Point
        Dim tSIZE As Size

        RaiseEvent DialogOpening()

        tSIZE = New Size(480, 270)

        ' Centres the 480 by 270 box; on a 1280 by 720 screen it sits at (400, 225).
        tPOINT = New Point((Me.cBaseGraphic.Width - tSIZE.Width) \ 2, (Me.cBaseGraphic.Height - tSIZE.Height) \ 2)

        tBITMAP = GraphicsHelpers.CaptureControlsImage(cBaseGraphic)

        CommonUtils.OverlayColorRectangle(tBITMAP, tPOINT, tSIZE, Color.Black, 50)
        CommonUtils.DrawBitmapBorder(tBITMAP, tPOINT, tSIZE, Color.Gold, 1)

        ' Set before the popup is shown, so the wait loop below runs until the Confirmed handler
        ' clears it.
        fEnd = True

        cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, tPOINT, tSIZE, tBITMAP, "はい", "いいえ")
        Call cMSG.ShowPrompt(msg, True, False, 10, "")

        Application.DoEvents()
        ' Sleeps 100 ms per pass and pumps Windows messages, so the popup stays responsive while
        ' this call has not returned.
        Do
            Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Loop While fEnd = True

        Application.DoEvents()
        確認メニュー = cMSG.IsConfirmed()
        ' The answer is read before the popup's background is disposed and the reference dropped.
        tBITMAP.Dispose()

        cBaseGraphic.BringToFront()

        cMSG.DisposeBackground()
        cMSG = Nothing

        RaiseEvent DialogClosed()
    End Function
    ''' <summary>
    ''' Acts on myctrl as set by the last row selection.
    ''' </summary>
    Private Sub ロードを実行する() Handles cCmd.Click

        cBaseGraphic.Enabled = False

        If mySAVEDS <> "load" AndAlso mySAVEDS <> "title" Then

            ' Save path. After writing, the list is rebuilt so the slot shows its new summary, and
            ' the button stays disabled until another row is chosen.
            If 確認メニュー(myctrl & "番にデータを記録します") = True Then
                Call データ書き込み(myctrl)

                ゲームセーブデータ更新()
                cBaseGraphic.Enabled = True
                cCmd.Enabled = False
            Else
                cBaseGraphic.Enabled = True
            End If
        Else
            ' Load path. On yes the state is read, LoadCompleted is raised and the screen hides;
            ' on no the screen is re-enabled and stays open.
            If 確認メニュー(myctrl & "番のデータを読み込みます") = True Then

                Call データ読み込み(myctrl)

                RaiseEvent LoadCompleted()
                cBaseGraphic.Visible = False
            Else
                cBaseGraphic.Enabled = True
                Exit Sub
            End If
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Builds one twelve-cell grid row for a slot from the file's 150-byte header alone, without
    ''' decrypting the body.
    ''' </summary>
    Private Function ゲームセーブデータ取得(ByVal argDataName As String) As Row

        Dim 保存先のフォルダ As String = Application.StartupPath & "\Save\krpe3_" & argDataName & ".sav"

        Dim tem As Row
        tem = New Row(11)

        With tem
            ' Cell 0 is always "0" and cell 1 is the slot name. Cells from 2 onward hold summary
            ' fields or "No DATA".
            .SetText(0, CStr(0))
            .SetText(1, argDataName)

            If Painter.Items.FileExists(保存先のフォルダ) Then

                Dim myData() As Byte = Painter.Items.ReadBytes(保存先のフォルダ, 150)
                Dim myBaseText As String = System.Text.Encoding.Unicode.GetString(myData, 0, myData.Length)

                ' The header must split on backslashes into exactly eleven fields. Fields 0 to 9
                ' fill cells 2 to 11: field 0 is formatted as a date, field 3 goes through CInt to
                ' a unit name, and field 8 is formatted as hours and minutes.
                Dim myDefaultData As String() = myBaseText.Split("\"c)
                If UBound(myDefaultData) = 10 Then
                    .SetText(2, Painter.CompanyState.FormatDate(myDefaultData(0)))
                    .SetText(3, myDefaultData(1))
                    .SetText(4, myDefaultData(2))
                    .SetText(5, Painter.WorldState.GetUnitName(CInt(myDefaultData(3))))
                    .SetText(6, myDefaultData(4))
                    .SetText(7, myDefaultData(5))
                    .SetText(8, myDefaultData(6))
                    .SetText(9, myDefaultData(7))
                    .SetText(10, CommonUtils.FormatHoursMinutes(myDefaultData(8), True))
                    .SetText(11, myDefaultData(9))
                Else
                    .SetText(2, "No DATA")
                    .SetText(3, "SaveData Error")
                    .SetText(4, CStr(UBound(myDefaultData)))
                End If
            Else
                .SetText(2, "No DATA")
            End If
        End With

        ゲームセーブデータ取得 = tem

    End Function
    ''' <summary>
    ''' Rebuilds the grid for the current page. It reads cCmd.Text, so Show sets the button text
    ''' before calling it.
    ''' </summary>
    Private Sub ゲームセーブデータ更新()
        Dim 現在のページに存在するファイルリスト As New ArrayList
        Dim myIndex As Integer
        ' Page 0 lists slots 1 to 20, and page 9 lists slots 181 to 200.
        For myIndex = (myDispPage * 20) + 1 To (myDispPage * 20) + 20
            現在のページに存在するファイルリスト.Add(ゲームセーブデータ取得(myIndex.ToString))
        Next

        ' The three extra slots are listed only when the button reads ロード, which is why ロード treats
        ' row indices 20 to 22 specially.
        If cCmd.Text = "ロード" Then
            現在のページに存在するファイルリスト.Add(ゲームセーブデータ取得("0"))
            現在のページに存在するファイルリスト.Add(ゲームセーブデータ取得("00"))
            現在のページに存在するファイルリスト.Add(ゲームセーブデータ取得("000"))
        End If
        With cList
            .AllowSorting = False
            Call .LoadGrid(Painter.LocalText.GetGroupHeaders("ゲームデータ"), 現在のページに存在するファイルリスト, True)
        End With


    End Sub
    ''' <summary>
    ''' Opens the screen in a mode: "title" disables returning to the game, "load" allows it, and
    ''' anything else switches to saving with 21 visible rows.
    ''' </summary>
    Public Sub Show(ByVal argSAVEDS As String)
        mySAVEDS = argSAVEDS
        cList.VisibleRows = 24
        If mySAVEDS = "title" Then

            cBack.Enabled = False

            cCmd.Text = "ロード"
        Else

            cBack.Enabled = True

            If mySAVEDS = "load" Then

                cCmd.Text = "ロード"
            Else

                cCmd.Text = "セーブ"
                cList.VisibleRows = 21
            End If
        End If


        ゲームセーブデータ更新()


        ' Each opening starts with no selection, so the command button waits for a row to be
        ' checked.
        cCmd.Enabled = False
        cBaseGraphic.Enabled = True
        cBaseGraphic.Visible = True
        cBaseGraphic.BringToFront()
    End Sub

#Region "コンストラクタ"
    ''' <summary>
    ''' Builds the overlay, page labels, grid and three command labels on a copy of the 埠頭 image
    ''' sized to myDisp. Nothing is displayed until Show is called.
    ''' </summary>
    Public Sub New(ByVal myDisp As PictureBox, Optional ByVal Page As Integer = 0)
        myDispPage = Page
        Dim myBitmap As Bitmap

        cBaseGraphic = New PictureBox()

        myBitmap = New Bitmap(myDisp.Width, myDisp.Height)

        myBitmap.SetResolution(96.012!, 96.012!)
        Using myGraphics As Graphics = Graphics.FromImage(myBitmap)
            myGraphics.DrawImage(Painter.ImageStore.GetBitmap("埠頭"), 0, 0, New Rectangle(0, 0, myBitmap.Width, myBitmap.Height), GraphicsUnit.Pixel)

        End Using

        '配置処理
        With cBaseGraphic
            .Location = New Point(0, 0)
            .Size = New Size(myDisp.Width, myDisp.Height)
            .Image = myBitmap
            ' Stays hidden and disabled until Show.
            .Enabled = False
            .Visible = False
        End With

        myDisp.Controls.Add(cBaseGraphic)

        Dim I As Integer
        ' Ten page labels run across the top, each 100 pixels wide starting at x = 50; label 3
        ' reads "61 - 80".
        For I = 0 To 9
            Disp_btn(I) = New Label
            With Disp_btn(I)
                .Location = New Point(50 + I * 100, 20)

                .Size = New System.Drawing.Size(100, 30)

                .Font = Painter.BoldHeadingFont
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                .Text = ((I * 20) + 1).ToString & " - " & ((I * 20) + 20).ToString

                .Visible = True
                .Enabled = True
                ' The Tag holds the page index that the hover and click handlers read back.
                .Tag = I

                AddHandler .MouseLeave, AddressOf ターゲット解除Disp_btn
                AddHandler .MouseEnter, AddressOf ターゲット設定Disp_btn

                AddHandler .MouseClick, AddressOf 選択

            End With

            Call cBaseGraphic.Controls.Add(Disp_btn(I))

        Next
        With cBaseGraphic

            ' The grid is drawn on the base bitmap at (50, 70).
            cList = New GraphicalGrid(New Point(50, 70), .Image, False)
            With cList
                .IsLocked = False
                .AllowSorting = False
                .VisibleRows = 24
                .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
            End With

            Call cBaseGraphic.Controls.Add(cList)

            cBack = New Label
            With cBack
                .Location = New Point(950, 590)
                .Size = New System.Drawing.Size(150, 30)

                .Font = Painter.BoldTitleFont
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleRight

                .Text = "ゲームへ戻る"
                .Visible = True
                ' Back starts disabled; Show enables it in every mode except title.
                .Enabled = False

            End With

            Call cBaseGraphic.Controls.Add(cBack)


            cTitle = New Label
            With cTitle
                .Location = New Point(50, 590)
                .Size = New System.Drawing.Size(150, 30)

                .Font = Painter.BoldTitleFont
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                .TextAlign = ContentAlignment.MiddleLeft

                .Text = "タイトルへ"
                .Visible = True
                .Enabled = True

            End With

            Call cBaseGraphic.Controls.Add(cTitle)

            cCmd = New Label
            With cCmd
                .Location = New Point(485, 590)
                .Size = New System.Drawing.Size(150, 30)


                .Font = Painter.BoldTitleFont
                .ForeColor = Color.White
                .BackColor = Color.Transparent

                ' Left empty here and set by Show. ゲームセーブデータ更新 reads this text to decide whether
                ' to add the extra rows.
                .Text = ""
                .TextAlign = ContentAlignment.MiddleCenter
                .Visible = True
                .Enabled = False

            End With

            Call cBaseGraphic.Controls.Add(cCmd)


        End With
    End Sub

#End Region

#Region "＊イベント"


    Private Sub ターゲット設定Disp_btn(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The Tag holds the page index, which picks the label in Disp_btn to recolor.
        Dim i2 As Integer = CType(sender, Label).Tag
        Disp_btn(i2).ForeColor = Color.Gold
    End Sub
    Private Sub ターゲット解除Disp_btn(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim i2 As Integer = CType(sender, Label).Tag
        Disp_btn(i2).ForeColor = Color.White
    End Sub
    ''' <summary>
    ''' Raises SlotChosen with the page index, then switches page and rebuilds the grid. The button
    ''' is disabled because the old selection no longer applies.
    ''' </summary>
    Private Sub 選択(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim c As Integer = CType(sender, Label).Tag

        RaiseEvent SlotChosen(c)

        myDispPage = c

        ゲームセーブデータ更新()

        cCmd.Enabled = False

    End Sub

#End Region

#Region "sender"
    Private Sub ターゲット設定cBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles cBack.MouseEnter
        cBack.ForeColor = Color.Gold
    End Sub
    Private Sub ターゲット解除cBack(ByVal sender As Object, ByVal e As System.EventArgs) Handles cBack.MouseLeave
        cBack.ForeColor = Color.White
    End Sub
    Private Sub ターゲット設定cCmd(ByVal sender As Object, ByVal e As System.EventArgs) Handles cCmd.MouseEnter
        cCmd.ForeColor = Color.Gold
    End Sub
    Private Sub ターゲット解除cCmd(ByVal sender As Object, ByVal e As System.EventArgs) Handles cCmd.MouseLeave
        cCmd.ForeColor = Color.White
    End Sub
    Private Sub ターゲット設定cTitle(ByVal sender As Object, ByVal e As System.EventArgs) Handles cTitle.MouseEnter
        cTitle.ForeColor = Color.Gold
    End Sub
    Private Sub ターゲット解除cTitle(ByVal sender As Object, ByVal e As System.EventArgs) Handles cTitle.MouseLeave
        cTitle.ForeColor = Color.White
    End Sub
#End Region

    Public Delegate Sub TitleReturnCallback()
    Public Delegate Sub GameReturnCallback()
    Public Delegate Sub LoadCallback()
    Public Delegate Sub DialogClosedCallback()
    ''' <summary>
    ''' Receives the page index, 0 to 9, chosen from the page labels.
    ''' </summary>
    Public Delegate Sub SlotCallback(ByVal Index As Integer)
    Public Delegate Sub DialogOpeningCallback()
End Class
