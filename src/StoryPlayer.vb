''' <summary>
''' ストーリーシーンの再生画面。Painter.Roster に登録されたシーンの行を 1 行ずつ見せる。
''' 話者 0 はナレーションで、"image/…" の行は背景の切り替え、続けて並ぶナレーションはスタッフ
''' ロールとして流す。クリックかキーで次の行、右クリックか Esc でスキップ(確認つき)。
''' </summary>
Public Class StoryPlayer

    Public Event Starting As StartingHandler
    Public Event Finished As FinishedHandler
    Public Event Skipped As SkippedHandler
    Public Event Paused As PausedHandler

    ''' <summary>
    ''' Full-size PictureBox placed on the owner, like ChoiceOverlay's. The scene is drawn into its
    ''' Image and the message window and the credits sit on it.
    ''' </summary>
    Private WithEvents DisplayBox As PictureBox
    'メッセージウィンドウ
    Private WithEvents cReport As GraphicalReport
    'スタッフロール
    Private cCredits As CreditsMovieControl
    Private WithEvents cMSG As GraphicsHelpers.PopupDialog

    Private mScene As Integer
    Private mLine As Integer
    Private mBackgroundKey As String = ""
    Private mPlaying As Boolean = False
    ''' <summary>
    ''' Set while the credits roll or the skip prompt waits, so that keys and clicks arriving
    ''' through DoEvents do not advance the scene underneath.
    ''' </summary>
    Private mBusy As Boolean = False
    Private waitingForChoice As Boolean = False

    Private Const ImagePrefix As String = "image/"

    Public Sub New(ByVal display As PictureBox)
        '擬似画面生成
        DisplayBox = New PictureBox
        With DisplayBox
            .Location = New Point(0, 0)
            .Size = New Size(display.Width, display.Height)
            .Image = CommonUtils.CreateBitmap(display.Width, display.Height)
            .Visible = False
        End With
        display.Controls.Add(DisplayBox)

        ' Scrolling mode shows a whole line at once and raises Selected on a click.
        cReport = New GraphicalReport(New Point(180, 460), New Size(920, 150), GraphicalReport.ReportMode.Scrolling)
        With cReport
            .FontSize = 14
            .Visible = False
        End With
        DisplayBox.Controls.Add(cReport)

        cCredits = New CreditsMovieControl(New Point(310, 90), New Size(500, 420))
        With cCredits
            .FontSize = 14
            .Visible = False
        End With
        DisplayBox.Controls.Add(cCredits)
    End Sub

    ''' <summary>
    ''' シーン再生開始。背景はシーンのラベル(AddLabel の第 3 引数)から始まる。
    ''' </summary>
    Public Sub PlayScene(ByVal id As Integer)
        mScene = id
        mLine = 0
        mBusy = False
        mPlaying = True
        mBackgroundKey = Painter.Roster.GetLabelText(id)

        RaiseEvent Starting()

        With DisplayBox
            .Enabled = True
            .Visible = True
            .BringToFront()
            .Focus()
        End With

        ShowNextLine()
    End Sub

    ''' <summary>
    ''' MainForm forwards keys here while a scene plays. Esc asks to skip, the usual advance keys
    ''' show the next line.
    ''' </summary>
    Public Sub OnKeyDown(ByVal e As KeyEventArgs)
        If mPlaying = False OrElse mBusy = True Then Exit Sub

        Select Case e.KeyCode
            Case Keys.Escape
                ConfirmSkip()
            Case Keys.Enter, Keys.Space, Keys.Down, Keys.Right, Keys.PageDown, Keys.Z
                ShowNextLine()
        End Select
    End Sub

    '次の行
    Private Sub ShowNextLine()
        Do
            mLine += 1
            If mLine > Painter.Roster.CountPlacements(mScene) Then
                EndScene()
                Exit Sub
            End If

            Dim line As Placement = Painter.Roster.FindPlacement(mScene, mLine)
            If line.Slot = 0 AndAlso line.Label.StartsWith(ImagePrefix) Then
                ' "image/init" returns to the background the scene started with.
                Dim key As String = line.Label.Substring(ImagePrefix.Length)
                If key = "init" Then
                    mBackgroundKey = Painter.Roster.GetLabelText(mScene)
                Else
                    mBackgroundKey = key
                End If
            ElseIf line.Slot = 0 AndAlso (IsNarration(mLine - 1) OrElse IsNarration(mLine + 1)) Then
                PlayCredits()
                Exit Sub
            Else
                ShowLine(line)
                Exit Sub
            End If
        Loop
    End Sub

    ''' <summary>
    ''' True for a narration line that is not a background change.
    ''' </summary>
    Private Function IsNarration(ByVal lineNo As Integer) As Boolean
        If lineNo < 1 OrElse lineNo > Painter.Roster.CountPlacements(mScene) Then Return False
        Dim line As Placement = Painter.Roster.FindPlacement(mScene, lineNo)
        Return line.Slot = 0 AndAlso Not line.Label.StartsWith(ImagePrefix)
    End Function

    '台詞・ナレーションの表示
    Private Sub ShowLine(ByVal line As Placement)
        cCredits.Visible = False

        DrawBackground()
        If line.Slot > 0 Then
            Using g As Graphics = Graphics.FromImage(DisplayBox.Image)
                '顔
                CommonUtils.OverlayColorOnGraphics(g, New Point(18, 458), New Size(154, 154), Color.Black, 50)
                g.DrawImage(Painter.ImageStore.GetBitmap(Painter.Roster.GetEntryDescription(line.Slot)), New Rectangle(20, 460, 150, 150), New Rectangle(0, 0, 192, 192), GraphicsUnit.Pixel)
                CommonUtils.DrawBorder(g, New Point(18, 458), New Size(154, 154), 1, Color.Gold)
                '名前
                CommonUtils.OverlayColorOnGraphics(g, New Point(180, 428), New Size(240, 28), Color.Black, 50)
                CommonUtils.DrawText(g, Painter.Roster.GetEntryName(line.Slot), Painter.BoldHeadingFont, New RectangleF(188, 428, 232, 28), Color.White, StringAlignment.Near, StringAlignment.Center, True)
            End Using
        End If
        DisplayBox.Refresh()

        ' The window blends the part of the scene under it, so it is given the new picture first.
        cReport.SetImage(DisplayBox.Image)
        cReport.SetText(line.Label)
        cReport.Visible = True
        cReport.BringToFront()
    End Sub

    ''' <summary>
    ''' Consecutive narration lines roll up together as credits. A click on the roll stops it;
    ''' either way the scene goes on with the line after the run.
    ''' </summary>
    Private Sub PlayCredits()
        Dim text As String = Painter.Roster.FindPlacement(mScene, mLine).Label
        Do While IsNarration(mLine + 1)
            mLine += 1
            text &= vbCrLf & vbCrLf & Painter.Roster.FindPlacement(mScene, mLine).Label
        Loop

        cReport.Visible = False
        DrawBackground()
        DisplayBox.Refresh()

        mBusy = True
        With cCredits
            .DrawSourceImage(DisplayBox.Image)
            .Visible = True
            .BringToFront()
            .ScrollText(text, 20, 500)
            .Visible = False
        End With
        mBusy = False

        If mPlaying = True Then
            ShowNextLine()
        End If
    End Sub

    '背景
    Private Sub DrawBackground()
        Using g As Graphics = Graphics.FromImage(DisplayBox.Image)
            g.Clear(Color.Black)
            g.DrawImage(Painter.ImageStore.GetBitmap(mBackgroundKey), 0, 0, New Rectangle(0, 0, DisplayBox.Width, DisplayBox.Height), GraphicsUnit.Pixel)
        End Using
    End Sub

    'シーン終了
    Private Sub EndScene()
        mPlaying = False
        mBusy = False
        cReport.Visible = False
        cCredits.Visible = False
        DisplayBox.Visible = False

        RaiseEvent Finished()
    End Sub

    ''' <summary>
    ''' Asks before skipping. Skipped and Paused wrap the prompt the way Opened and Closed wrap the
    ''' prompts of the other screens.
    ''' </summary>
    Private Sub ConfirmSkip()
        mBusy = True
        DisplayBox.Enabled = False

        RaiseEvent Skipped()

        Dim dクサ As New Size(400, 150)
        Dim desク As New Point((DisplayBox.Width - dクサ.Width) \ 2, (DisplayBox.Height - dクサ.Height) \ 2)
        Dim des As Bitmap = GraphicsHelpers.CaptureControlsImage(DisplayBox)
        CommonUtils.OverlayColorRectangle(des, desク, dクサ, Color.Black, 50)
        CommonUtils.DrawBitmapBorder(des, desク, dクサ, Color.Gold, 1)

        waitingForChoice = True
        cMSG = New GraphicsHelpers.PopupDialog(Painter.MainForm, desク, dクサ, des, "はい", "いいえ")
        cMSG.ShowPrompt("このシーンをスキップしますか？", True, False, 10, "")

        Application.DoEvents()
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While waitingForChoice = True
        Application.DoEvents()

        Dim str As Boolean = cMSG.IsConfirmed
        des.Dispose()

        '後片付け
        DisplayBox.BringToFront()
        cMSG.DisposeBackground()
        cMSG = Nothing
        DisplayBox.Enabled = True
        mBusy = False

        RaiseEvent Paused()

        If str = True Then
            EndScene()
        End If
    End Sub

    Private Sub PopupDialog_Confirmed() Handles cMSG.Confirmed
        waitingForChoice = False
    End Sub

    'クリックで次の行、右クリックでスキップ
    Private Sub DisplayBox_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles DisplayBox.MouseClick
        If mPlaying = False OrElse mBusy = True Then Exit Sub

        If e.Button = MouseButtons.Right Then
            ConfirmSkip()
        Else
            ShowNextLine()
        End If
    End Sub

    Private Sub Report_Selected() Handles cReport.Selected
        If mPlaying = False OrElse mBusy = True Then Exit Sub
        ShowNextLine()
    End Sub

    Public Delegate Sub StartingHandler()
    Public Delegate Sub FinishedHandler()
    Public Delegate Sub SkippedHandler()
    Public Delegate Sub PausedHandler()

End Class
