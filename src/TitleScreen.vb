''' <summary>
''' Builds a title menu over a form from a bitmap read from disk, and reports the player's choices
''' as events. LoadTitleScreen must run first. It sizes the form to the image and places every
''' label, slider and the play button inside one PictureBox. It leaves that box disabled, with only
''' the loading texts showing. While loading, SetProgress and SetStatus update those texts. ShowMenu
''' then swaps them for the menu entries, adds the Fame and volume controls if they were enabled at
''' load, and enables input. Menu clicks become Started, ContinueRequested or FameRequested, and
''' slider moves become BgmChanged or SeChanged.
''' </summary>
Public Class TitleScreen
    ''' <summary>
    ''' Started, ContinueRequested and FameRequested are raised by clicks on the menu labels, after
    ''' Disp is disabled for Start and Continue and before it is disabled for Fame.
    ''' </summary>
    Public Event Started As StartedHandler
    Public Event ContinueRequested As ContinueHandler
    Public Event ExtraRequested As ExtraHandler
    Public Event FameRequested As FameHandler
    Public Event BgmChanged As BgmChangedHandler 'tbBGM用
    Public Event SeChanged As SeChangedHandler 'tbSE用
    'タイトル画面のコントロール
    Private WithEvents Disp As System.Windows.Forms.PictureBox
    ''クリックされた時に入力を受け付ける部分
    'Startボタン
    Private WithEvents lblStart As System.Windows.Forms.Label
    'Continueボタン
    Private WithEvents lblContinue As System.Windows.Forms.Label
    'Progressボタン
    Private WithEvents lblProgress As System.Windows.Forms.Label
    'Fameボタン
    Private WithEvents lblFame As System.Windows.Forms.Label
    Private lblProduce As System.Windows.Forms.Label 'スタッフ
    Private fameEnabled As Boolean 'Fameボタンが有効かどうか
    Private volumeEnabled As Boolean 'Fameボタン以外が有効かどうか
    'BGM用スライドバー
    Private WithEvents cBGM As GraphicalSlider
    'SE用スライドバー
    Private WithEvents cSE As GraphicalSlider
    'Play／Stop
    Private WithEvents cPlay As GraphicalLabel
    ''' <summary>
    ''' Numeric readouts beside the sliders; only the ValueChanging handlers below change their
    ''' text.
    ''' </summary>
    Private lblBGM As System.Windows.Forms.Label
    Private lblSE As System.Windows.Forms.Label
    'タイトル画面制御
    Public Sub ShowMenu()
        'タイトル表示部分再描画
        lblStart.Visible = True
        lblContinue.Visible = True
        'テキスト部分再描画
        lblProgress.Visible = False
        lblProduce.Visible = False
        ' A False flag hides nothing here; the Fame entry and volume controls simply keep the
        ' hidden state they were given at load.
        If fameEnabled = True Then
            lblFame.Visible = True
        End If
        If volumeEnabled = True Then
            cBGM.Visible = True
            cSE.Visible = True
            cPlay.Visible = True
            lblBGM.Visible = True
            lblSE.Visible = True
        End If
        ' Disp is disabled at load and by the click handlers, and that blocks its child labels and
        ' sliders as well, so enabling it here is what lets the menu take input again.
        Disp.Enabled = True
        Disp.BringToFront()
    End Sub
    Public Sub SetProgress(ByVal dispText As String)
        lblProgress.Text = dispText
        ' DoEvents lets the label repaint at once while loading keeps the UI thread busy; while
        ' Disp is still disabled, clicks pumped here reach no menu entry.
        Application.DoEvents()
    End Sub
    Public Sub SetStatus(ByVal CreditText As String)
        lblProduce.Text = CreditText
        ' Works like SetProgress, but for the lower text label, which ShowMenu hides along with
        ' the progress text.
        Application.DoEvents()
    End Sub
    'フォーム作成時に呼び出されるタイトル画面初期化
    Public Function LoadTitleScreen(ByRef nForm As System.Windows.Forms.Form, Optional ByVal Fame As Boolean = False, Optional ByVal Vol As Boolean = False, Optional ByVal BGM As Integer = 50, Optional ByVal SE As Integer = 50) As Boolean
        ' ShowMenu reads both flags again later. Vol also decides below whether the captions are
        ' drawn and BGM and SE are applied; when it is False, both start values are ignored.
        fameEnabled = Fame
        volumeEnabled = Vol
        'ファイルを開く
        Dim Filepath As String = Application.StartupPath & "\Data\title.yrt"
        Dim fc As Boolean
        ' If the file is missing, no control is created, a message box is shown and False is
        ' returned.
        If Painter.DataFile.FileExists(Filepath) = True Then
            Dim i As Byte() = Painter.DataFile.ReadAllBytes(Filepath)
            Dim o() As Byte = CommonUtils.ExtractAdjustedBytes(i, 0, i.Length - 1)
            Dim Image As Bitmap = CommonUtils.BitmapFromBytes(o)
            ' The client area takes the image's exact size. The fixed positions below assume a
            ' large enough image; for example, lblProduce reaches x = 900 + 220 = 1120.
            nForm.ClientSize = New Size(Image.Width, Image.Height)
            Disp = New System.Windows.Forms.PictureBox()
            With Disp
                .Location = New Point(0, 0)
                .Size = New Size(Image.Width, Image.Height)
                .Image = Image
                .Visible = True
                ' Disp starts disabled, so none of its child controls react until ShowMenu enables
                ' it.
                .Enabled = False
            End With
            nForm.Controls.Add(Disp)
            Disp.Refresh()
            Disp.BringToFront()
            fc = True
            'フォント作成
            Dim f As New Font("MS UI Gothic", 16, FontStyle.Bold)
            'テキスト部分
            '始めからテキスト
            lblStart = New System.Windows.Forms.Label()
            With lblStart
                .Location = New Point(520, 450)
                .Size = New Size(150, 25)
                .Font = f
                .TextAlign = ContentAlignment.TopLeft
                ' A transparent back color on a child of Disp lets the title image show behind the
                ' text.
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "始めから"
                .Enabled = True
                .Visible = False
                Disp.Controls.Add(lblStart)
            End With
            '続きからテキスト
            lblContinue = New System.Windows.Forms.Label()
            With lblContinue
                ' Continue shares Start's left edge at x = 520, 40 pixels lower; lblFame below
                ' sits 20 pixels further left, at x = 500.
                .Location = New Point(lblStart.Left, 490)
                .Size = New Size(150, 25)
                .Font = f
                .TextAlign = ContentAlignment.TopLeft
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "続きから"
                .Enabled = True
                .Visible = False
                Disp.Controls.Add(lblContinue)
            End With
            '読込情報テキスト
            lblProgress = New System.Windows.Forms.Label()
            With lblProgress
                .Location = New Point(800, 540)
                .Size = New Size(256, 25)
                .Font = f
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "タイトル読み込み"
                .Enabled = True
                ' Only the two loading texts start visible; the menu entries wait for ShowMenu,
                ' which hides these two.
                .Visible = True
                Disp.Controls.Add(lblProgress)
            End With
            'スタッフロール
            lblProduce = New System.Windows.Forms.Label()
            With lblProduce
                .Location = New Point(900, 580)
                .Size = New Size(220, 25)
                .Font = f
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = ""
                .Enabled = True
                .Visible = True
                Disp.Controls.Add(lblProduce)
            End With
            '栄誉ボタン
            lblFame = New System.Windows.Forms.Label()
            With lblFame
                .Location = New Point(lblStart.Left - 20, 530)
                .Size = New Size(150, 25)
                .Font = f
                .TextAlign = ContentAlignment.TopLeft
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "栄誉の殿堂"
                .Enabled = True
                .Visible = False
            End With
            Disp.Controls.Add(lblFame)
            'スライドバー
            cBGM = New GraphicalSlider(New Point(50, 530), New Size(250, 20))
            With cBGM
                .ShowEndCaps = True
                .LoadImage(Disp.Image)
                .Visible = False
            End With
            Disp.Controls.Add(cBGM)
            cSE = New GraphicalSlider(New Point(50, 580), New Size(250, 20))
            With cSE
                .ShowEndCaps = True
                .LoadImage(Disp.Image)
                .Visible = False
            End With
            Disp.Controls.Add(cSE)
            'Playボタン
            cPlay = New GraphicalLabel(New Point(350, 580), New Size(25, 25))
            With cPlay
                .FontSize = 14
                .Text = "♪"
                .SetImage(Disp.Image)
                .Visible = False
            End With
            Disp.Controls.Add(cPlay)
            'BGM,SE値
            lblBGM = New System.Windows.Forms.Label()
            With lblBGM
                .Location = New Point(300, 530)
                .Size = New Size(50, 25)
                .Font = Painter.HeadingFont
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                ' The readout shows "0" until the slider's first ValueChanging event rewrites it.
                .Text = "0"
                .Visible = False
            End With
            Disp.Controls.Add(lblBGM)
            lblSE = New System.Windows.Forms.Label()
            With lblSE
                .Location = New Point(300, 580)
                .Size = New Size(50, 25)
                .Font = Painter.HeadingFont
                .TextAlign = ContentAlignment.TopCenter
                .BackColor = Color.Transparent
                .ForeColor = Color.White
                .Text = "0"
                .Visible = False
            End With
            Disp.Controls.Add(lblSE)
            If volumeEnabled = True Then
                'BGM,SE表示
                Using g As Graphics = Graphics.FromImage(Disp.Image)
                    CommonUtils.DrawText(g, "BGM", Painter.HeadingFont, New RectangleF(0, 530, 50, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                    CommonUtils.DrawText(g, "SE", Painter.HeadingFont, New RectangleF(0, 580, 50, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
                End Using
                '初期値設定
                cSE.Value = SE
                cBGM.Value = BGM
            End If
            ' Show and DoEvents make the title appear before control returns to the caller, which
            ' can then report loading steps through SetProgress and SetStatus.
            nForm.Show()
            Application.DoEvents()
            ' f は表示中のラベルが使い続ける (Mono のラベルは描くたびにこの Font で描く) ので、ここでは破棄しない
        Else
            MsgBox("タイトル画像が見つかりません")
            fc = False
        End If
        Return fc
    End Function
    Private Sub lblStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblStart.Click
        'クリックされた
        ' The menu is disabled before the Started handlers run, so a click that they let through
        ' while they pump messages is ignored, and a ShowMenu call made inside them stays.
        Disp.Enabled = False
        RaiseEvent Started()
    End Sub
    'スタートにマウスオンカーソル
    Private Sub cstart_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStart.MouseEnter
        lblStart.ForeColor = Color.Gold
    End Sub
    'スタートからマウスが外れた
    Private Sub cStart_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblStart.MouseLeave
        lblStart.ForeColor = Color.White
    End Sub
    'Continueがクリック
    Private Sub lblContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblContinue.Click
        ' As with Start, Disp is disabled before the handlers run.
        Disp.Enabled = False
        RaiseEvent ContinueRequested()
    End Sub

    Private Sub lblContinue_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblContinue.MouseEnter
        lblContinue.ForeColor = Color.Gold
    End Sub

    Private Sub lblContinue_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblContinue.MouseLeave
        lblContinue.ForeColor = Color.White
    End Sub

    Private Sub Disp_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Disp.MouseClick
    End Sub

    'Fameテキストクリック
    Private Sub lblFame_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblFame.MouseClick
        ' Unlike Start and Continue, the handlers run before Disp is disabled, so Disp ends up
        ' disabled even if a handler called ShowMenu.
        RaiseEvent FameRequested()
        Disp.Enabled = False
    End Sub
    'Fameテキストオンカーソル
    Private Sub lblFame_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFame.MouseEnter
        lblFame.ForeColor = Color.Gold
    End Sub
    'Fameテキスト離脱
    Private Sub lblFame_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFame.MouseLeave
        lblFame.ForeColor = Color.White
    End Sub
    'tbBGMがスクロール
    Private Sub cBGM_ValueChange(ByRef Value As Integer, ByRef process As Boolean) Handles cBGM.ValueChanging
        ' The Integer is assigned to Text by implicit conversion, so 75 shows as "75"; process is
        ' left as received.
        lblBGM.Text = Value
        ' Subscribers get the same value the readout now shows.
        RaiseEvent BgmChanged(Value)
    End Sub
    'tbSEがスクロール
    Private Sub ctbSE_ValueChange(ByRef Value As Integer, ByRef process As Boolean) Handles cSE.ValueChanging
        lblSE.Text = Value
        ' Same flow as the BGM slider: the readout is updated first, then SeChanged passes the
        ' value on unchanged.
        RaiseEvent SeChanged(Value)
    End Sub
    Private Sub btsTest_Stop() Handles cPlay.LeftClicked
        ' A left click on the ♪ button, which sits on the SE slider's row, plays one fixed named
        ' sound through Painter.Config.
        Painter.Config.PlaySound("お金")
    End Sub
    Private Sub btsTest_Play(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cPlay.MouseClick
    End Sub

    Public Delegate Sub StartedHandler()
    Public Delegate Sub ContinueHandler()
    Public Delegate Sub ExtraHandler()
    ''' <summary>
    ''' The value is passed through unchanged from the slider's ValueChanging event, after the
    ''' readout is updated.
    ''' </summary>
    Public Delegate Sub BgmChangedHandler(ByVal value As Integer)
    Public Delegate Sub SeChangedHandler(ByVal value As Integer)
    Public Delegate Sub FameHandler()
End Class
