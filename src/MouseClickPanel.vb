Imports System.Runtime.InteropServices

''' <summary>
''' Runs the end-of-turn report for the dock overlay by advancing every part of the game state in a
''' fixed order and collecting one display row per result. Company, finance, world and fleet state
''' are updated through Painter in sequence. Each step appends a label to one collection and a value
''' to a parallel one, and ShowItemList draws the two together. After the list is shown, the outcome
''' is reported through the Pressed event for a game over or the Released event for the ending;
''' otherwise the overlay simply hides. The shared mouse_event keeps the Win32 signature but passes
''' only the flags to a helper.
''' </summary>
Public Class MouseClickPanel
    Inherits ChoiceOverlay

    ''' <summary>
    ''' These are flag values for the Win32 mouse_event call. A down flag followed by its up flag
    ''' makes one click of that button.
    ''' </summary>
    Private Const MOUSEEVENTF_LEFTUP As Integer = 4
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = 2
    Private Const MOUSEEVENTF_RIGHTUP As Integer = 16
    Private Const MOUSEEVENTF_RIGHTDOWN As Integer = 8

    ' user32 の mouse_event の代わり: 合成クリックの「放す」でカーソル下のコントロールのマウスキャプチャを解く
    Private Shared Sub mouse_event(dwFlags As Integer, dx As Integer, dy As Integer, cButtons As Integer, dwExtraInfo As Integer)
        ' Only dwFlags reaches the helper; the position, button count and extra-info arguments are
        ' accepted but ignored.
        GraphicsHelpers.ReleaseMouseAtCursor(dwFlags)
    End Sub

    Public Sub New(display As PictureBox)
        MyBase.New(display, "埠頭", False, "", False)
    End Sub

    ''' <summary>
    ''' ターン終了。航海の結果(滞在ならNothing)を受けて各状態のターン処理を順に行い、結果を表示する。
    ''' 閉じた後、維持費を払えないか20年で借金を返せなければPressed(ゲームオーバー)、
    ''' エンディング条件を満たせばReleased、それ以外はDismissed(次のターン)。
    ''' </summary>
    Public Sub ShowResult(ByVal stat As StatBlock)
        ' cCOM and cVAL stay the same length: every label added to one gets a value, possibly
        ' blank, in the other, so item i of each forms one row.
        Dim cCOM As New Collection '項目
        Dim cVAL As New Collection '値
        ' Stays zero when stat is Nothing, so a turn spent in port passes no voyage penalty to
        ' ProcessTurn.
        Dim penalty As Integer = 0
        Dim gameOver As Boolean = False
        ' Remembered so the season can be settled later, after the fleet ranking has read the
        ' season's sales.
        Dim seasonEnd As Boolean = False

        With Painter.CompanyState
            '航海の結果 木材と乗客の運賃
            If stat IsNot Nothing Then
                penalty = stat.SecondStat
                .AddLumber(stat.FirstStat)
                AddResultLine(cCOM, cVAL, "航海で得た木材", CStr(stat.FirstStat))
                ' For example, 3 + 0 + 2 gives 5 passengers; the fare is credited and recorded
                ' only when the total is above zero.
                Dim passengers As Integer = stat.FourthStat + stat.FifthStat + stat.SixthStat
                If passengers > 0 Then
                    .AddGold(stat.ThirdStat)
                    .SetSeasonRecordBySeason(GameLabels.ReportMetric.PassengerCount, passengers)
                    .SetSeasonRecordBySeason(GameLabels.ReportMetric.Fare, stat.ThirdStat)
                    .SetRegionRecordByRegion(GameLabels.LifetimeStat.TotalPassengers, passengers)
                    .SetRegionRecordByRegion(GameLabels.LifetimeStat.TotalFares, stat.ThirdStat)
                    AddResultLine(cCOM, cVAL, "乗客" & passengers & "人の運賃", "+" & stat.ThirdStat.ToString("#,0") & "J")
                End If
            End If

            '仲間の休息と状態異常(残りの行動力を使うので、行動力の回復より前)
            For Each line As GraphicsHelpers.TextLine In Painter.Finance.TickStatusEffects()
                cCOM.Add(line)
                ' Status lines are added already formatted, so a blank value keeps the two columns
                ' aligned.
                Painter.AddTextItem(cVAL, "")
            Next

            '残りの行動力と季節の維持費(8ターン目、暦が進む前)
            Dim bill As SextetStats = .BuildReport()
            If bill.First > 0 Then
                .AddGold(bill.First)
                AddResultLine(cCOM, cVAL, "残った行動力", "+" & bill.First.ToString("#,0") & "J")
            End If
            If .GetTurnOfYear() = 8 Then
                seasonEnd = True
                ' For example, 100 + 200 + 50 + 30 + 20 gives a bill of 400J.
                Dim total As Integer = bill.Second + bill.Third + bill.Fourth + bill.Fifth + bill.Sixth
                AddResultLine(cCOM, cVAL, "季節の維持費", "-" & total.ToString("#,0") & "J")
                AddResultLine(cCOM, cVAL, "　利子 " & bill.Second & "J　借入金の返済 " & bill.Third & "J", "")
                AddResultLine(cCOM, cVAL, "　土地 " & bill.Fourth & "J　船 " & bill.Fifth & "J　施設 " & bill.Sixth & "J", "")
                ' Gold cannot go below zero, so the bill is compared before it is paid.
                If total > .Gold Then
                    ' The bill is still removed and the rest of the turn still runs, so the full
                    ' report is shown before the game-over event.
                    gameOver = True
                    Painter.AddTextItem(cCOM, "維持費を払えず、商人許可証を失いました", -10000, "ff0000")
                    Painter.AddTextItem(cVAL, "")
                End If
                .RemoveGold(total)
                .ClearFinishedLoans()
            End If

            '暦を進める(宝くじ、行動力、航海の遅れ、景気)
            Dim turn As MixedStats = .ProcessTurn(penalty)
            ' A non-empty Title marks a lottery win; turn(0) to turn(2) are the drawn numbers, and
            ' blank ticket lines are skipped.
            If turn.Title <> "" Then
                AddResultLine(cCOM, cVAL, "宝くじ当選番号 [" & turn(0) & "][" & turn(1) & "][" & turn(2) & "]", "+" & turn.Extra.ToString("#,0") & "J")
                For Each ticket As String In New String() {turn.Title, turn.Subtitle, turn.Note}
                    If ticket <> "" Then AddResultLine(cCOM, cVAL, "　" & ticket, "")
                Next
                .AddGold(turn.Extra)
            End If
            If turn.Base > 0 Then
                AddResultLine(cCOM, cVAL, "航海の疲れで行動力が減った", "-" & turn.Base)
            End If
            If turn.Bonus > 0 Then
                ' Penalty holds the old economy rank and Bonus the new one; the line appears only
                ' when Bonus is above zero.
                AddResultLine(cCOM, cVAL, "景気が" & Painter.Labels.QualityRankLabel(turn.Penalty) & "から" & Painter.Labels.QualityRankLabel(turn.Bonus) & "になった", "")
            End If
            ' For example, at year 21 with the debt unpaid, this sets the game over even if the
            ' bill was paid.
            If .HasPaidOffDebt = False AndAlso .GetYear() > 20 Then
                gameOver = True
                Painter.AddTextItem(cCOM, "20年以内に借金を返せず、外国商人証を取り上げられました", -10000, "ff0000")
                Painter.AddTextItem(cVAL, "")
            End If

            '島の生産、災害、季節の資源
            Dim world As PlayerStats2 = Painter.WorldState.ProcessTurn()
            ' Health and Mana are summed as material and transport costs and removed as one
            ' amount.
            If world.Health + world.Mana > 0 Then
                .RemoveGold(world.Health + world.Mana)
                AddResultLine(cCOM, cVAL, "材料の購入費と輸送費", "-" & (world.Health + world.Mana).ToString("#,0") & "J")
            End If
            If world.Experience > 0 Then
                ' Experience selects the disaster label, and Gold is the number of damaged places.
                AddResultLine(cCOM, cVAL, Painter.Labels.DisasterKindLabel(world.Experience) & "が発生", world.Gold & "箇所に被害")
            End If
            If world.Wins > 0 Then AddResultLine(cCOM, cVAL, "季節の資源 ハンマー", "+" & world.Wins)
            If world.Losses > 0 Then AddResultLine(cCOM, cVAL, "季節の資源 木材", "+" & world.Losses)
            Dim harvest As DualLevelStats = Painter.WorldState.Harvest()
            If harvest.PrimaryLevel > 0 Then
                .AddGold(harvest.PrimaryLevel)
                AddResultLine(cCOM, cVAL, "施設の収入", "+" & harvest.PrimaryLevel.ToString("#,0") & "J")
            End If

            'ライバル船団と交易品の期限
            Painter.FleetState.UpdateFleets()
            ' Fleets are updated before the turn advances, so the rank shown reflects this turn's
            ' moves.
            Dim fleet As TurnReport = Painter.FleetState.AdvanceTurn()
            AddResultLine(cCOM, cVAL, "商人ランキング", fleet.PlayerRank & "位")

            '季節の記録(ランキングが季節の売り上げを読んだ後で締める)
            If seasonEnd = True Then .SettleSeason(cCOM, cVAL)

            '代行屋
            Dim news As Messages = Painter.Finance.CompleteProxyTasks()
            ' Each proxy-task message becomes a row with no value; nothing is added when the count
            ' is zero.
            For i As Integer = 0 To news.Count - 1
                AddResultLine(cCOM, cVAL, news(i), "")
            Next
        End With

        ShowBackdrop(True)
        ShowItemList(cCOM, cVAL)

        ' The game-over check comes first, so it takes precedence over the ending; the display is
        ' hidden before the event is raised.
        If gameOver = True Then
            DisplayBox.Visible = False
            RaiseEvent Pressed()
        ElseIf Painter.CompanyState.CanUnlockEnding() = True Then
            ' The ending plays once: CanUnlockEnding is False once IsEnded is set.
            Painter.CompanyState.IsEnded = True
            DisplayBox.Visible = False
            RaiseEvent Released()
        Else
            ' No event is raised on this path.
            HideOverlay()
        End If
    End Sub

    '結果の1行(項目と値を同じ行に並べる)
    Private Sub AddResultLine(ByRef cCOM As Collection, ByRef cVAL As Collection, ByVal text As String, ByVal value As String)
        ' Both collections get exactly one item each, which keeps the rows aligned.
        Painter.AddTextItem(cCOM, text)
        Painter.AddTextItem(cVAL, value)
    End Sub

    ''' <summary>
    ''' In this class, Pressed signals a game over and Released signals the ending.
    ''' </summary>
    Public Event Pressed As MouseDownHandler
    Public Event Released As MouseUpHandler

    ''' <summary>
    ''' Both handlers take no arguments; listeners learn the outcome only from which event fired.
    ''' </summary>
    Public Delegate Sub MouseDownHandler()
    Public Delegate Sub MouseUpHandler()

End Class
