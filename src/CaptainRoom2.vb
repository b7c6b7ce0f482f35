''' <summary>
''' Settings screen with three sliders for BGM volume, SE volume and the Lv invested at once, each
''' paired with a label that shows its number, plus a ♪ button that plays a sound. The constructor
''' places every control on the shared display image. LoadSettings must then be called to paint the
''' headings and load the current values from Session. Each slider's change handler writes the new
''' value back to Session as soon as the slider moves. The two volume handlers also push the value
''' into Config.
''' </summary>
Public Class CaptainRoom2 : Inherits ChoiceOverlay
    Private WithEvents cBGM As GraphicalSlider                       'BGM音量
    Private WithEvents cSE As GraphicalSlider                        'SE音量
    Private WithEvents cInvestment As GraphicalSlider                '一度に投資するLv
    Private WithEvents cPlay As GraphicalLabel                       '音楽再生
    Private lbBGM As Label
    Private lbSE As Label
    Private lbInvestment As Label

    Public Sub LoadSettings()
        Call ShowBackdrop(False)
        ' Headings are painted straight into the display image beside each slider row, and the
        ' Refresh call afterwards makes them visible.
        Using g As Graphics = Graphics.FromImage(Me.DisplayBox.Image)
            Call CommonUtils.DrawText(g, "BGM", Painter.HeadingFont, New RectangleF(0, 130, 50, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Call CommonUtils.DrawText(g, "SE", Painter.HeadingFont, New RectangleF(0, 180, 50, 25), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            Call CommonUtils.DrawText(g, "一度に投資するLv", Painter.HeadingFont, New RectangleF(2, 250, 500, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End Using
        Call Me.DisplayBox.Refresh()

        ' The sliders and the play button are redrawn after the headings have been painted onto
        ' the shared image.
        Call Me.cBGM.RedrawSlider()        'BGM
        Call Me.cSE.RedrawSlider()         'SE
        Call Me.cPlay.Redraw()             '音楽再生

        ' bgm and se go through CInt with no numeric check, so Session must already hold numeric
        ' text for them. Each label is then set from the slider's Value after the assignment.
        Me.cBGM.Value = CInt(Painter.Session("bgm"))
        Me.lbBGM.Text = CStr(Me.cBGM.Value)
        Me.cSE.Value = CInt(Painter.Session("se"))
        Me.lbSE.Text = CStr(Me.cSE.Value)
        Dim i1 As Integer
        ' investment is checked and clamped to the 1..20 range that the constructor sets on the
        ' slider: "25" gives 20, "0" gives 1, and non-numeric text gives 1.
        If IsNumeric(Painter.Session("investment")) = True Then
            i1 = CInt(Painter.Session("investment"))
            If 20 < i1 Then
                i1 = 20
            ElseIf i1 < 1 Then
                i1 = 1
            End If
        Else
            i1 = 1
        End If
        Me.cInvestment.Value = i1
        Me.lbInvestment.Text = CStr(Me.cInvestment.Value)
        Call cInvestment.RedrawSlider()
    End Sub

    Public Sub New(ByVal area As PictureBox)
        Call MyBase.New(area, "船長室", False, "", False)

        'BGM
        Me.cBGM = New GraphicalSlider(New Point(50, 130), New Size(250, 20))
        ' Each slider is 250 wide and starts at x=50, so it ends at x=300, where its value label
        ' begins. BGM and SE keep the slider's default range; only investment sets one.
        With Me.cBGM
            .ShowEndCaps = True
            .LoadImage(Me.DisplayBox.Image)
            .Visible = True
        End With
        Me.DisplayBox.Controls.Add(Me.cBGM)

        'SE
        Me.cSE = New GraphicalSlider(New Point(50, 180), New Size(250, 20))
        With Me.cSE
            .ShowEndCaps = True
            .LoadImage(Me.DisplayBox.Image)
            .Visible = True
        End With
        Me.DisplayBox.Controls.Add(Me.cSE)

        '一度に投資するLv
        Me.cInvestment = New GraphicalSlider(New Point(50, 280), New Size(250, 20))
        With Me.cInvestment
            .ShowEndCaps = True
            .Visible = True
            ' This 1..20 range matches the clamp in LoadSettings.
            .MinimumValue = 1
            .MaximumValue = 20
            .LoadImage(Me.DisplayBox.Image)
        End With
        Me.DisplayBox.Controls.Add(Me.cInvestment)

        '音楽再生
        Me.cPlay = New GraphicalLabel(New Point(350, 180), New Size(25, 25))
        ' The ♪ button sits at x=350, just right of the SE value label (300 + 50), on the SE row.
        With Me.cPlay
            .FontSize = 14
            .Text = "♪"
            .SetImage(Me.DisplayBox.Image)
            .Visible = True
        End With
        Me.DisplayBox.Controls.Add(Me.cPlay)


        ' The value labels start at "0" and are filled in by LoadSettings and the change handlers.
        ' The transparent background lets the painted display show through.
        Me.lbBGM = New Label
        With Me.lbBGM
            .Location = New Point(300, 130)
            .Size = New Size(50, 25)
            .Font = Painter.HeadingFont
            .TextAlign = ContentAlignment.TopCenter
            .BackColor = Color.Transparent
            .ForeColor = Color.White
            .Text = "0"
            .Visible = True
        End With
        Me.DisplayBox.Controls.Add(Me.lbBGM)

        Me.lbSE = New Label
        With Me.lbSE
            .Location = New Point(300, 180)
            .Size = New Size(50, 25)
            .Font = Painter.HeadingFont
            .TextAlign = ContentAlignment.TopCenter
            .BackColor = Color.Transparent
            .ForeColor = Color.White
            .Text = "0"
            .Visible = True
        End With
        Me.DisplayBox.Controls.Add(Me.lbSE)

        Me.lbInvestment = New Label
        With Me.lbInvestment
            .Location = New Point(300, 280)
            .Size = New Size(50, 25)
            .Font = Painter.HeadingFont
            .TextAlign = ContentAlignment.TopCenter
            .BackColor = Color.Transparent
            .ForeColor = Color.White
            .Text = "0"
            .Visible = True
        End With
        Me.DisplayBox.Controls.Add(Me.lbInvestment)

    End Sub
    ''' <summary>
    ''' BGM音量調整
    ''' </summary>
    Private Sub OnBgmChanging(ByRef item As Integer, ByRef bg As Boolean) Handles cBGM.ValueChanging
        ' Runs while the slider moves. item is the new value: it is shown in the label, stored in
        ' Session as text for the next LoadSettings, and set as the BGM gauge in Config.
        Me.lbBGM.Text = CStr(item)
        Painter.Session("bgm") = CStr(item)
        Painter.Config.SoundBgmGauge = item
    End Sub

    ''' <summary>
    ''' SE音量調整
    ''' </summary>
    Private Sub OnSeChanging(ByRef item As Integer, ByRef bg As Boolean) Handles cSE.ValueChanging
        ' Works the same way as the BGM handler, but sets the SE gauge.
        Me.lbSE.Text = CStr(item)
        Painter.Session("se") = CStr(item)
        Painter.Config.SoundSeGauge = item
    End Sub

    ''' <summary>
    ''' 音楽再生
    ''' </summary>
    Private Sub OnPlayClick() Handles cPlay.LeftClicked
        ' Plays a fixed named sound through Config.
        Painter.Config.PlaySound("お金")
    End Sub

    ''' <summary>
    ''' 一度に投資するLv
    ''' </summary>
    Private Sub OnInvestmentChanging(ByRef item As Integer, ByRef bg As Boolean) Handles cInvestment.ValueChanging
        ' Only Session and the label change here; no Config value is set for investment.
        Painter.Session("investment") = CStr(item)
        Me.lbInvestment.Text = CStr(item)
    End Sub

End Class
