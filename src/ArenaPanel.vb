' Runs an arena tournament of up to three battles on a full-size overlay and reports the outcomes
' in a centred result box. RunTournament drives the rounds through BattleSystem, whose
' StepProgressed event redraws the units via DrawUnits. ShowResult draws a box, then blocks in a
' message-pumping loop until the OK click clears mWaiting. After the rounds, each unit's state and
' rewards go to Painter.Finance, Finished fires, and the overlay is hidden again.
Imports System.Runtime.InteropServices
Imports Game.BattleSystem

Partial Public Class ArenaPanel

    ''' <summary>
    ''' Overlay sized to the owner. Battle frames and result boxes are all drawn into its Image, and
    ''' it is hidden and disabled outside RunTournament.
    ''' </summary>
    Private WithEvents Disp As PictureBox

    Private Const MOUSEEVENTF_LEFTUP As Integer = 4
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = 2
    Private Const MOUSEEVENTF_RIGHTUP As Integer = 16
    Private Const MOUSEEVENTF_RIGHTDOWN As Integer = 8

    Public Event Finished As FinishedHandler
    Public Event ResultShowing As ResultShowingHandler
    Public Event ResultClosed As ResultClosedHandler

    Private mStats As CharacterStats
    Private mUnits As Collection

    Private mInterval As Integer
    Private WithEvents cBattle As BattleSystem
    Private mWaiting As Boolean
    Private WithEvents cmdMenu As HoverPictureBox
    ''' <summary>
    ''' Used both to place the OK button in New and to draw the box in ShowResult, so the two move
    ''' together.
    ''' </summary>
    Private mResultSize As Size
    Private Const ArenaName As String = "闘技場"

    ''' <summary>
    ''' Builds the hidden arena screen on owner, with the close button of the 800x450 result box
    ''' at the box's bottom right.
    ''' </summary>
    Public Sub New(owner As PictureBox)
        Disp = New PictureBox
        With Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = CommonUtils.CreateBitmap(owner.Width, owner.Height)
            .Enabled = False
            .Visible = False
        End With
        owner.Controls.Add(Disp)

        cBattle = New BattleSystem
        mResultSize = New Size(800, 450)

        cmdMenu = New HoverPictureBox(Disp)
        With cmdMenu
            ' This is the right and bottom edge of the centred box, less the 75x25 button and a
            ' 10-pixel margin: on a 1280x720 owner the box spans 240..1040 by 135..585, putting
            ' the button at (955, 550).
            .Location = New Point((Disp.Width + mResultSize.Width) \ 2 - 85, (Disp.Height + mResultSize.Height) \ 2 - 35)
            .TextFont = Painter.MediumFont
            .Text = "OK"
            .ImageSize = New Size(75, 25)
            .Visible = False
        End With
    End Sub

    ' user32 の mouse_event の代わり: 合成クリックの「放す」でカーソル下のコントロールのマウスキャプチャを解く
    Private Shared Sub mouse_event(dwFlags As Integer, dx As Integer, dy As Integer, cButtons As Integer, dwExtraInfo As Integer)
        GraphicsHelpers.ReleaseMouseAtCursor(dwFlags)
    End Sub

    ''' <summary>
    ''' Draws the round caption and, per unit, a 200-pixel slot starting at x=60: a 50x50 portrait
    ''' scaled from the 192x192 source, HP and WP lines beside it and status icons beneath. It
    ''' paints over g without clearing or refreshing.
    ''' </summary>
    Private Sub DrawUnits(ByRef g As Graphics)
        CommonUtils.DrawText(g, "回戦", Painter.BoldTitleFont, New RectangleF(20, 20, 500, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

        Dim cnt As Integer = 0
        For Each unit As UnitRecord In mUnits
            Dim x As Integer = 60 + 200 * cnt
            Dim y As Integer = 50
            Dim zh As Collection

            ' The Level is zero-padded to three digits, so Level 7 gives kg007.
            Dim imgKey As String = "kg" & unit.Level.ToString("000")
            g.DrawImage(Painter.ImageStore.GetBitmap(imgKey), New Rectangle(x + 2, y + 2, 50, 50), New Rectangle(0, 0, 192, 192), GraphicsUnit.Pixel)

            'ゲージ
            Dim hp As New GraphicsHelpers.TextLine("HP value / " & unit(0), unit.Experience, x + 52, y, 148, 16)
            ' Experience as a percentage of unit(0): at most 25 turns the value red, at most 50
            ' orange, and above that the default colour stays; 30 of 100 gives orange.
            Select Case unit.Experience / unit(0) * 100
                Case Is <= 25
                    hp.ValueColorHex = "ff0000"
                Case Is <= 50
                    hp.ValueColorHex = "ffa500"
            End Select

            zh = New Collection
            zh.Add(hp)

            Dim wp As New GraphicsHelpers.TextLine("WP value / " & unit(9), unit.Gold, x + 52, y + 16, 148, 16)
            zh.Add(wp)

            ' fin counts the icons drawn, so set flags among 0..6 pack left 20 pixels apart, with
            ' no gaps for unset ones.
            Dim fin As Integer = 0
            For i As Integer = 0 To 6
                If unit.IsFlagSet(i) = True Then
                    g.DrawImage(Painter.ImageStore.GetBitmap("sick" & i), x + 52 + fin * 20, y + 32, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                    fin += 1
                End If
            Next

            If zh.Count > 0 Then
                For Each eq As GraphicsHelpers.TextLine In zh
                    With eq
                        GraphicsHelpers.DrawRichText(g, .GetDisplayText, Painter.MediumFont, .GetBounds, Color.White, StringAlignment.Near, True)
                    End With
                Next
            End If

            cnt += 1
        Next
    End Sub
    ''' <summary>
    ''' Draws the box with lines in a left column and rewards 380 pixels further right, each entry
    ''' 20 pixels below the last, then blocks until OK is clicked. ResultShowing is raised before
    ''' drawing and ResultClosed after.
    ''' </summary>
    Private Sub ShowResult(lines As Collection, rewards As Collection)
        ' Top-left of the centred box, e.g. (240, 135) on a 1280x720 display.
        Dim drop As New Point((Disp.Width - mResultSize.Width) \ 2, (Disp.Height - mResultSize.Height) \ 2)

        RaiseEvent ResultShowing()

        Using gr As Graphics = Graphics.FromImage(Disp.Image)
            '外箱
            CommonUtils.OverlayColorOnGraphics(gr, drop, mResultSize, Color.Black, 50)

            Dim cnt As Integer = 0
            If lines.Count > 0 Then
                For Each eq As GraphicsHelpers.TextLine In lines
                    With eq

                        GraphicsHelpers.DrawRichText(gr, .GetDisplayText, Painter.MediumFont, .GetBoundsAt(drop.X + 20, drop.Y + cnt * 20 + 20), .GetColor, StringAlignment.Near, True)

                        cnt += 1
                    End With
                Next
            End If

            cnt = 0
            If rewards.Count > 0 Then
                For Each eq As GraphicsHelpers.TextLine In rewards
                    With eq

                        GraphicsHelpers.DrawRichText(gr, .GetDisplayText, Painter.MediumFont, .GetBoundsAt(drop.X + 400, drop.Y + 20 + cnt * 20), .GetColor, StringAlignment.Near, True)

                        cnt += 1
                    End With
                Next
            End If

            CommonUtils.DrawBorder(gr, drop, mResultSize, 1, Color.Gold)
        End Using

        Disp.Refresh()

        cmdMenu.Visible = True
        cmdMenu.RenderOverlay()
        mWaiting = True

        'クリックを効かなくする
        With Disp
            ' Clicks queued during the battle are pumped while Disp is disabled, and the 100 ms
            ' pause gives them time to arrive, so they are not taken as a press on the new box.
            .Enabled = False
            .BringToFront()
            .Focus()

            Application.DoEvents()
            Threading.Thread.Sleep(100)

            .Enabled = True
        End With

        cmdMenu.Focus()

        ' Only cmdMenu_Click ends this loop. The pump keeps the UI live meanwhile, so
        ' RunTournament stays blocked until OK is pressed.
        Do
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop Until mWaiting = False

        Application.DoEvents()

        cmdMenu.Visible = False

        RaiseEvent ResultClosed()
    End Sub

    '開始
    Public Sub RunTournament(rank As Integer, stats As CharacterStats, units As Collection)
        ' A synthetic press and release before the overlay appears, so capture held by the control
        ' under the cursor is released.
        mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, 0)
        mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0)

        With Disp
            .BringToFront()
            .Focus()
            .Visible = True
            .Enabled = True
        End With

        mStats = stats
        mUnits = units

        Dim wait As Integer = 10

        Select Case Painter.Expedition.Hammers
            Case 0
                mInterval = 10

            Case 1
                mInterval = 100
                wait = 50

            Case 2
                mInterval = 500
                wait = 100

            Case 3
                mInterval = 1000
                wait = 200


            Case Else
                mInterval = 2000
                wait = 200

        End Select

        Painter.Expedition.MarkPlotHarvested(rank)

        '3回勝負
        Dim kaisu As Integer = 0
        Using g2 As Graphics = Graphics.FromImage(Disp.Image)
            ' RunBattle returning False counts as a win, and True ends the tournament; opponents
            ' come from rank and the zero-based round. kaisu ends as the number of rounds won, so
            ' a loss in round two leaves it at 1.
            For cnt As Integer = 0 To 2
                Dim opponents As Collection = Painter.Expedition.BuildTileGrid(rank, cnt)

                If cBattle.RunBattle(g2, Painter.Expedition.Hammers, mStats, mUnits, opponents, ArenaName) = False Then
                    ' The first two wins show an interim box with no rewards. The third win only
                    ' raises kaisu to 3 and leads to the final box.
                    If kaisu < 2 Then 'まだ
                        kaisu += 1

                        Dim s1 As New Collection
                        Painter.AddTextItem(s1, "おめでとうございます " & kaisu & "回戦を突破しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        Painter.AddTextItem(s1, kaisu + 1 & "回戦に進みます", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)

                        Dim g1 As New Collection
                        ShowResult(s1, g1)

                    Else '優勝
                        kaisu += 1
                    End If
                Else
                    Exit For
                End If
            Next

            Dim c1, c2 As New Collection

            ' Writes each unit back, keyed by its Level: Experience through SetMaxHp, each set
            ' flag as a status effect, then fatigue from rank and experience from rank and rounds
            ' won. Their messages gather in c2 for the final box's right column.
            For Each er As UnitRecord In mUnits

                Painter.Finance.SetMaxHp(er.Level, er.Experience)

                '状態異常
                For i As Integer = 0 To 6
                    If er.IsFlagSet(i) = True Then
                        Painter.Finance.ApplyStatusEffect(er.Level, i)
                    End If
                Next

                Painter.Finance.AddFatigue(er.Level, Painter.Finance.RollOutput(GameLabels.ProjectKind.Arena, rank, 1), c2)

                Painter.Finance.GainExperience(er.Level, Painter.Finance.CalcUpgradeCost(GameLabels.ProjectKind.Arena, rank, kaisu, 1), True, c2)

                ' At rank 2 and up, anything short of winning all three rounds adds Bleeding.
                If rank > 1 AndAlso kaisu < 3 Then
                    Painter.Finance.ApplyStatusEffect(er.Level, GameLabels.StatusAilment.Bleeding)
                End If

            Next

            If kaisu = 3 Then
                Painter.AddTextItem(c1, "優勝おめでとうございます", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                Painter.AddTextItem(c1, Painter.Expedition.HarvestPrize(rank), -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
            Else
                ' kaisu + 1 is the round lost: losing round two prints 2回戦.
                Painter.AddTextItem(c1, "残念ながら、" & kaisu + 1 & "回戦で負けてしまいました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
            End If
            ShowResult(c1, c2)
        End Using

        RaiseEvent Finished()

        Disp.Visible = False
        Disp.Enabled = False
    End Sub

    Private Sub cmdMenu_Click(sender As Object, e As EventArgs) Handles cmdMenu.Click
        mWaiting = False
    End Sub

    ' 戦闘の一コマごとに出場者の HP と WP を描き直して見せ、戦闘側の待ち時間だけ待つ(迷宮の DungeonScreen と同じ)
    Private Sub cBattle_StepProgressed(wait As Integer, ByRef g As Graphics) Handles cBattle.StepProgressed
        DrawUnits(g)
        Disp.Refresh()
        Threading.Thread.Sleep(wait)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' ResultShowing and ResultClosed fire once per box: three times when every round is won, once
    ''' after a first-round loss.
    ''' </summary>
    Public Delegate Sub FinishedHandler()
    Public Delegate Sub ResultShowingHandler()
    Public Delegate Sub ResultClosedHandler()
End Class
