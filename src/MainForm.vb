''' <summary>
''' Hosts the game window: Load restores saved settings, loads game data, graphics and sound in
''' stages, builds the shared Painter state and a MapView, then shows the title menu. Events from
''' the TitleScreen and MapView drive volume changes, screen switches and two flags that gate
''' keyboard input and closing. On close the fonts are disposed, the window position is saved with
''' the rest of the session settings, and Engine.STEnd is called.
''' </summary>
Public Class MainForm

    Private WithEvents cTitle As TitleScreen
    Private WithEvents cMain As MapView
    ''' <summary>
    ''' True from cMain.Saved until cMain.Exited; key presses reach the MapView only while it is
    ''' set.
    ''' </summary>
    Private furomise As Boolean = False
    ''' <summary>
    ''' True from cMain.Refreshed until cMain.Closed; while it is set, keys are not forwarded and
    ''' FormClosing cancels every close request.
    ''' </summary>
    Private finFrom As Boolean = False

    ''' <summary>
    ''' フォームを閉じる
    ''' </summary>
    Private Sub FormClosedMethod(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        Painter.SmallFont.Dispose()
        Painter.BodyFont.Dispose()
        Painter.ListFont.Dispose()
        Painter.MediumFont.Dispose()
        Painter.LargeFont.Dispose()
        Painter.HeadingFont.Dispose()
        Painter.BoldHeadingFont.Dispose()
        Painter.TitleFont.Dispose()
        Painter.BoldTitleFont.Dispose()
        Painter.HugeBoldFont.Dispose()

        ' Written into Session before Save so that the next Load can put the window back where it
        ' was.
        Painter.Session("left") = CInt(Me.Left)
        Painter.Session("top") = CInt(Me.Top)
        Painter.Session.Save()

        Engine.STEnd()

    End Sub
    ''' <summary>
    ''' キーが何か押されたとき
    ''' </summary>
    Private Sub ScenarioPlayer_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If furomise = True AndAlso finFrom = False Then
            cMain.HandleKeyDown(e)
        End If

    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If finFrom = True Then
            e.Cancel = True
        End If

    End Sub

    Private Sub MainForm_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        ' The client size of 1120x630 is fixed before any screen content is built.
        Me.ClientSize = New Size(1120, 630)

        Painter.MainForm = Me

        Engine.STInit(Me.Handle.ToInt32, 0)

        'バージョン表示
        Me.Text = ("体験版 王国見聞録Ⅲ " & AppHelpers.GetVersionText(False, True))
        Me.ImeMode = ImeMode.Off

        '設定保持用データ作成
        Painter.Session = New XmlSettingsStore

        Dim MovedTo As Boolean

        '設定保持用データ読込み
        If Painter.Session.Load(Application.StartupPath & "\setting.xml") = True Then

            'フォームの位置情報反映
            Me.Left = CInt(Painter.Session("left"))
            Me.Top = CInt(Painter.Session("top"))

        Else

            '設定保持用データが存在しなかった
            With Painter.Session

                'フォームの位置情報設定(左上)
                .Item("left") = "100"
                .Item("top") = "100"

                'デフォルト値設定
                .Item("bgm") = CInt(50)
                .Item("se") = CInt(50)
                .Item("autosave") = CBool(True)
                .Item("autosaveswitch") = CInt(0)
                .Item("savelist") = CInt(0)
                .Item("investment") = CInt(1)

            End With

        End If

        'フォーム初期設定
        MovedTo = True
        ' MovedTo starts True and each later stage runs only while every earlier one reported
        ' success; the game data load's own result is not checked.
        cTitle = New TitleScreen
        MovedTo = cTitle.LoadTitleScreen(Me, False, True, Painter.Session("bgm"), Painter.Session("se"))

        If MovedTo = True Then

            'ゲームデータ読込み
            cTitle.SetProgress("ゲームデータ読み込み")
            Painter.IslandCatalog.LoadGameData("体験版　王国見聞録Ⅲ")

        End If

        If MovedTo = True Then

            'グラフィックデータ読込み
            cTitle.SetProgress("画像データ読み込み")
            Dim dg As New MarkdownDocument
            MovedTo = dg.DirectGraphInstall

        End If

        If MovedTo = True Then

            'サウンドデータ読込み
            cTitle.SetProgress("サウンドデータ読み込み")
            Dim fs As New EmptyBase
            MovedTo = fs.FmodSoundInstall

            ' The saved volumes are applied once sound is installed, and the handlers below keep
            ' them in step afterwards.
            Painter.Config.SoundBgmGauge = Painter.Session("bgm")
            Painter.Config.SoundSeGauge = Painter.Session("se")

        End If

        If MovedTo = True Then

            'レイアウト設定
            cTitle.SetProgress("画面構築")
            BaseViews.LayoutInit()
            DataSeeder.SeedGameData()

            Painter.Labels = New GameLabels

            cTitle.SetStatus("システム管理")
            Painter.CompanyState = New EconomyState

            cTitle.SetStatus("島データ管理")
            Painter.WorldState = New BountyBoard

            cTitle.SetStatus("仲間データ管理")
            Painter.Finance = New GameWorld

            cTitle.SetStatus("船データ管理")
            Painter.FleetState = New FleetManager

            cTitle.SetStatus("迷宮データ管理")
            Painter.Expedition = New GameSave

            cTitle.SetStatus("メイン画面")
            ' MapView is built last, after the Painter state objects above are assigned.
            cMain = New MapView(Me)

        End If

        ' Colour depth is checked only after loading. A 16-bit display exits with the colour
        ' message even when every stage succeeded; the missing-files message appears only on a
        ' 32-bit display where a stage failed.
        If MovedTo = True AndAlso System.Windows.Forms.Screen.PrimaryScreen.BitsPerPixel = 32 Then

            Painter.Config.FmodSoundBgmStart("島")
            cTitle.ShowMenu()

        ElseIf System.Windows.Forms.Screen.PrimaryScreen.BitsPerPixel <> 32 Then

            MsgBox("画面の色が32bitでないため、アプリケーションを終了します")
            ' Closing from Load still raises FormClosed, so the session position is saved and
            ' Engine.STEnd runs.
            Me.Close()

        Else

            MsgBox("ファイルがないため、アプリケーションを終了します")
            Me.Close()

        End If

    End Sub
    ''' <summary>
    ''' BGM音量が変化した
    ''' </summary>
    ''' <param name="vol"></param>
    Private Sub BgmGaugeDiffHandle(ByVal vol As Integer) Handles cTitle.BgmChanged

        '設定保持用データ上書き
        Painter.Session("bgm") = vol

        ' Applied to Config at once, while the Session value set above is persisted when the form
        ' closes.
        Painter.Config.SoundBgmGauge = vol

    End Sub

    Private Sub GameEndRequestHandle() Handles cTitle.ContinueRequested

        cMain.ShowTitle()

    End Sub

    Private Sub GameRunEndHandle() Handles cTitle.Started

        cMain.ResetGame()

    End Sub
    ''' <summary>
    ''' SE音量が変化した
    ''' </summary>
    ''' <param name="vol"></param>
    Private Sub SeGaugeDiffHandle(ByVal vol As Integer) Handles cTitle.SeChanged

        '設定保持用データ上書き
        Painter.Session("se") = vol

        ' Follows the same pattern as the BGM handler.
        Painter.Config.SoundSeGauge = vol

    End Sub

    Private Sub CancelHandle() Handles cMain.Cancelled

        cTitle.ShowMenu()

    End Sub

    Private Sub RoamisePlantStopHandle() Handles cMain.Saved

        Me.furomise = True

    End Sub

    Private Sub RoamisePlantStartHandle() Handles cMain.Exited

        Me.furomise = False

    End Sub

    Private Sub StoryPaintStopHandle() Handles cMain.Refreshed

        Me.finFrom = True

    End Sub

    Private Sub TitleTextHandle(ByVal titletxt As String) Handles cMain.MessageRaised

        cTitle.SetProgress(titletxt)

    End Sub

    Private Sub StoryPaintStartHandle() Handles cMain.Closed

        Me.finFrom = False

    End Sub

End Class
