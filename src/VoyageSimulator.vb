' Animates a voyage between two islands on a hidden PictureBox overlay and reports what happened
' on the way. The constructor must run first: it creates the overlay, its bitmap and the counters
' that Sail resets and fills. Sail reads the route's waypoints and steps a lead position toward
' each one. Every tenth step it rolls one random sea event and pushes a line into the ten-slot
' message buffer. After each step it redraws the map, the fleet trail, the ship cards and the
' messages. At the end it computes a reward and a penalty, records distances, moves the company to
' the target island and raises VoyageCompleted.
Option Explicit On
Option Compare Binary

Imports System.Math
Imports System.Threading

'Publicクラス定義---------------------------------------------------
''' <summary>航海クラス</summary>
Partial Public Class VoyageSimulator
    ''' <summary>航海結果通知イベントハンドラ</summary>
    Public Delegate Sub OutcomeHandler(ByVal Penalty As Integer, ByVal clDI As Collection, ByVal pExp As Integer, ByVal pMaterial As Integer, ByVal pAP As Integer, ByVal pMSG As String)
    ''' <summary>航海完了時イベントハンドラ</summary>
    Public Delegate Sub VoyageCompletedHandler(ByVal cRet As StatBlock)
    ''' <summary>航海開始時イベントハンドラ</summary>
    Public Delegate Sub VoyageStartingHandler()
    ''' <summary>航海終了時イベントハンドラ</summary>
    Public Delegate Sub VoyageEndingHandler()

    ''' <summary>航海結果通知イベント</summary>
    Public Event OutcomeReported As OutcomeHandler
    ''' <summary>航海完了時イベント</summary>
    Public Event VoyageCompleted As VoyageCompletedHandler
    ''' <summary>航海開始時イベント</summary>
    Public Event VoyageStarting As VoyageStartingHandler
    ''' <summary>航海終了時イベント</summary>
    Public Event VoyageEnding As VoyageEndingHandler
    ''' <summary>背景画像</summary>
    Private myBack As PictureBox
    ''' <summary>メッセージ</summary>
    Private myRetMsg(9) As String
    ''' <summary>メッセージ位置</summary>
    Private myMsgIndex As Integer
    ''' <summary>航海中フラグ</summary>
    Private Sailing_Active As Boolean = False
    ''' <summary>航海中止フラグ</summary>
    Private Sailing_Stop As Boolean = False
    ''' <summary>イベント発生回数</summary>
    Private clsEnemyStatus(6) As ProtectedLong
    ''' <summary>入手物資</summary>
    Private ClsMaterial As ProtectedLong
    '関数定義-----------------------------------------------------------
    ''' <summary>
    ''' 海図を描画
    ''' </summary>
    ''' <param name="e">Graphicsクラス</param>
    ''' <param name="g">先頭船の位置</param>
    ''' <remarks></remarks>
    Private Sub DrawMap(ByRef e As System.Drawing.Graphics, ByVal g As Stats)
        ' Copies a window of the sea bitmap the size of the overlay, centred on g (Level as x,
        ' Rank as y), so the map scrolls with the lead ship; e.g. an 800x600 view at (1000,700)
        ' copies the source rectangle starting at (600,400).
        e.DrawImage(Painter.ImageStore.GetBitmap("海"), 0, 0, New Rectangle(g.Level - myBack.ClientSize.Width \ 2, g.Rank - myBack.ClientSize.Height \ 2, myBack.ClientSize.Width, myBack.ClientSize.Height), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' メッセージを描画
    ''' </summary>
    ''' <param name="e">Graphicsクラス</param>
    ''' <remarks></remarks>
    Private Sub PrintMsg(ByRef e As System.Drawing.Graphics)
        ' Each line older than the newest loses 20 alpha and moves up 20 pixels.
        Dim penal As Integer = 20
        Dim strf As StringFormat = New StringFormat
        strf.Alignment = StringAlignment.Near
        strf.LineAlignment = StringAlignment.Center
        strf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        For li As Integer = 0 To myRetMsg.Length - 1
            If myRetMsg(li) <> "" Then
                ' Age is 9 - li, so the newest slot (li=9) is drawn at alpha 255 and the oldest
                ' (li=0) at 255-180=75.
                Dim backBrush As SolidBrush = New SolidBrush(Color.FromArgb(255 - (myRetMsg.Length - 1 - li) * penal, Color.White))
                ' The newest line's box starts at y=430 and the oldest at y=250; every box is 20
                ' pixels high.
                Dim fRect As RectangleF = New RectangleF(30, 5 + 425 - (myRetMsg.Length - 1 - li) * 20, 1000, 20)
                e.DrawString(myRetMsg(li), Painter.TitleFont, backBrush, fRect, strf)
                backBrush.Dispose()
            End If
        Next
        strf.Dispose()
    End Sub
    ''' <summary>
    ''' メッセージを追加（一番古いものを押し出し、最新を最後の枠に入れる）
    ''' </summary>
    ''' <param name="msg">メッセージ</param>
    Private Sub AddMessage(ByVal msg As String)
        ' Shifts every slot one place toward index 0 and drops slot 0, so the buffer always holds
        ' the last ten messages with the newest at the end; PrintMsg skips slots that are still
        ' empty strings.
        For li As Integer = 0 To myRetMsg.Length - 2
            myRetMsg(li) = myRetMsg(li + 1)
        Next
        myRetMsg(myRetMsg.Length - 1) = msg
    End Sub
    ''' <summary>
    ''' 船の画像サイズを取得
    ''' </summary>
    ''' <param name="ld"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAirCraftSize(ByVal ld As Integer) As Integer
        ' Falls back to 48 for any rank other than 1 to 3.
        GetAirCraftSize = 48
        Select Case ld
            Case 1
                GetAirCraftSize = 48
            Case 2
                GetAirCraftSize = 76
            Case 3
                GetAirCraftSize = 96
        End Select
    End Function
    ''' <summary>
    ''' 船団を描画
    ''' </summary>
    ''' <param name="e">Graphicsクラス</param>
    ''' <param name="clsSqd">船団</param>
    ''' <param name="damp">航跡</param>
    ''' <remarks></remarks>
    Private Sub DrawSquadron(ByRef e As System.Drawing.Graphics, ByRef clsSqd As Collection, ByRef damp() As Stats)
        ' Trail spacing: the ship whose Luck is n is drawn at trail entry (n-1)*6, so each ship
        ' follows six steps behind the one before it; the deepest index used is 30 of the 101
        ' kept.
        Dim aircraftsize As Integer = 6
        Dim orgIndex As Integer
        For orgIndex = 0 To 5
            For Each wSqd As CounterBlock In clsSqd
                With wSqd
                    ' Only ships with Luck 1 to 6 are drawn, and only once their trail entry has a
                    ' positive Level.
                    If .Luck = orgIndex + 1 AndAlso damp(orgIndex * aircraftsize).Level > 0 Then
                        Dim dAircraft As RecordEntry = Painter.IslandCatalog.FindMap(.Attack)
                        Dim asize As Integer = GetAirCraftSize(dAircraft.Rank)
                        ' Ratio holds radians from Atan2, so this converts it to degrees. For
                        ' example, Ratio = PI/4 gives 45, which selects sprite suffix "1".
                        Dim mrad As Double = (damp(orgIndex * aircraftsize).Ratio * 180.0) / PI
                        Dim numarad As Integer = 0
                        ' Splits the circle into eight 45-degree sectors, one per direction
                        ' sprite. Boundary values belong to the first Case that lists them (e.g.
                        ' exactly -112.5 picks "5"), and anything beyond ±157.5 falls to "6".
                        Select Case mrad
                            Case -157.5 To -112.5
                                numarad = "5"
                            Case -112.5 To -67.5
                                numarad = "4"
                            Case -67.5 To -22.5
                                numarad = "3"
                            Case -22.5 To 22.5
                                numarad = "2"
                            Case 22.5 To 67.5
                                numarad = "1"
                            Case 67.5 To 112.5
                                numarad = "0"
                            Case 112.5 To 157.5
                                numarad = "7"
                            Case Else
                                numarad = "6"
                        End Select
                        ' The view is centred on the lead ship, so slot 1 is drawn in the middle
                        ' of the overlay.
                        If orgIndex = 0 Then
                            e.DrawImage(Painter.ImageStore.GetBitmap(dAircraft.RecordName & "_" & numarad), (myBack.Width - asize) \ 2, (myBack.Height - asize) \ 2, New Rectangle(0, 0, asize, asize), GraphicsUnit.Pixel)
                        Else
                            ' Followers are offset from the centre by how far their trail point
                            ' lies from the lead; e.g. width 800, size 48 and a follower 30 px
                            ' behind on x gives 376-30=346.
                            e.DrawImage(Painter.ImageStore.GetBitmap(dAircraft.RecordName & "_" & numarad), ((myBack.Width - asize) \ 2) - (damp(0).Level - damp(orgIndex * aircraftsize).Level), (myBack.Height - asize) \ 2 - (damp(0).Rank - damp(orgIndex * aircraftsize).Rank), New Rectangle(0, 0, asize, asize), GraphicsUnit.Pixel)
                        End If
                    End If
                End With
            Next
        Next
    End Sub
    ''' <summary>
    ''' 船の情報欄を描画
    ''' </summary>
    ''' <param name="e">Graphicsクラス</param>
    ''' <param name="clsDI">船団</param>
    ''' <param name="ls">被害リスト</param>
    ''' <remarks></remarks>
    Private Sub DrawShips(ByRef e As System.Drawing.Graphics, ByRef clsDI As Collection, ByRef ls As Collection)
        ' Ship cards are laid out left to right from x=40, 210 pixels apart, at y=470, using the
        ' 1-based vessel order.
        Dim xOffset As Integer = 40
        Dim yPos As Integer = 470
        If Painter.FleetState.GetVesselCount() > 0 Then
            For li As Integer = 1 To Painter.FleetState.GetVesselCount()
                Painter.DrawShipCard(e, Painter.FleetState.GetVesselIdAtOrder(li), xOffset + 210 * (li - 1), yPos, 0, "", Nothing, 0, ls)
            Next
        End If
    End Sub
    ''' <summary>
    ''' 画面を更新
    ''' </summary>
    ''' <param name="e">Graphicsクラス</param>
    ''' <param name="clsDI">船団</param>
    ''' <param name="damp">航跡</param>
    ''' <param name="msT">待ち時間(ミリ秒)</param>
    ''' <param name="ls">被害リスト</param>
    ''' <remarks></remarks>
    Private Sub UpdateAirCraft(ByRef e As System.Drawing.Graphics, ByRef clsDI As Collection, ByRef damp() As Stats, Optional ByVal msT As Integer = 10, Optional ByRef ls As Collection = Nothing)
        '海図を描画
        Call DrawMap(e, damp(0))
        '船団を描画
        Call DrawSquadron(e, clsDI, damp)
        ' The map is drawn first because it covers the whole view; the fleet, the cards and then
        ' the messages are painted over it.
        Call DrawShips(e, clsDI, ls)
        Call PrintMsg(e)
        ' Sail's loop runs on the UI thread, so Refresh and DoEvents are what let each frame
        ' appear and keep the form responsive.
        myBack.Refresh()
        Call Application.DoEvents()
        ' msT sets the pace of the animation: normal steps pass 10 ms, and steps with an event
        ' pass 200 or 500 ms so the message can be read.
        If msT > 0 Then
            Thread.Sleep(msT)
        End If
    End Sub
    'Publicメソッド定義-------------------------------------------------
    ''' <summary>航海準備</summary>
    ''' <param name="b">中止フラグ</param>
    ''' <remarks></remarks>
    Public Sub SetAutoMode(ByVal b As Boolean)
        ' Starts the voyage music, stores the stop flag and clears the active flag.
        Painter.Config.FmodSoundBgmStart("航海")
        Sailing_Stop = b
        Sailing_Active = False
    End Sub
    ''' <summary>航海処理</summary>
    ''' <param name="tgtIsl">目的地の島</param>
    ''' <remarks></remarks>
    Public Sub Sail(ByVal tgtIsl As Integer)
        ' VoyageStarting is raised before any route data is read or drawn.
        RaiseEvent VoyageStarting()
        Dim fIsl As UnitRecord2 = Painter.IslandCatalog.FindWeapon(Painter.CompanyState.CurrentIsland)
        Dim depi As Integer = 0
        Dim sLst As Collection = Painter.IslandCatalog.TextList()
        Dim _rev As Boolean = False
        Dim step1 As Integer = 1
        Dim lsCrt As Collection = Painter.FleetState.GetVessels()
        '背景を表示
        myBack.Visible = True
        'BGMを切り替え
        Painter.Config.FmodSoundBgmStart("航海")
        '出航地と目的地
        Dim ipld1 As Integer = Painter.CompanyState.CurrentIsland
        Dim ipld2 As Integer = tgtIsl
        ' The route table keys each pair of islands with the lower number first. When sailing from
        ' a higher to a lower island, the pair is swapped and _rev makes the waypoints fill in
        ' reverse.
        If ipld1 > ipld2 Then
            _rev = True
            ipld2 = Painter.CompanyState.CurrentIsland
            ipld1 = tgtIsl
        End If
        ' First pass only counts this route's waypoints, so the array can be sized exactly.
        For Each wSea As FiveFieldRecord In sLst
            With wSea
                '航路点を数える
                If .First = ipld1 AndAlso .Second = ipld2 Then
                    depi += 1
                End If
            End With
        Next
        ' The lead first heads for index 1, so the route needs at least two waypoints.
        Dim dpAreaLst(depi - 1) As Point
        '航路点の初期化
        If _rev Then
            ' In reverse, filling starts at the last index and steps -1; stored points A,B,C,D end
            ' up as D,C,B,A.
            depi -= 1
            step1 = -1
        Else
            depi = 0
        End If
        For Each wSea As FiveFieldRecord In sLst
            With wSea
                '航路点を設定
                If .First = ipld1 AndAlso .Second = ipld2 Then
                    dpAreaLst(depi).X = .Fourth
                    dpAreaLst(depi).Y = .Fifth
                    depi += step1
                End If
            End With
        Next
        Dim ladp As Integer = 0
        Dim mxladp As Integer = dpAreaLst.Length - 1
        Dim mltp As Integer = 0
        Dim mflg As Integer = 0
        Dim dflow As Integer = 0
        ' One plus the fleet's total Charisma; a larger total makes the wind and lumber rolls
        ' succeed more often.
        Dim totPeneltyFV As Integer = 1
        For Each wCrt As CounterBlock In lsCrt
            With wCrt
                totPeneltyFV += .Charisma
            End With
        Next

        ' Clears the message buffer, the per-event counters and the material total so that nothing
        ' carries over from a previous voyage.
        For step2 As Integer = 0 To myRetMsg.Length - 1
            myRetMsg(step2) = ""
        Next

        For step2 As Integer = 0 To clsEnemyStatus.Count - 1
            clsEnemyStatus(step2).SetValue(0)
        Next
        ' Trail of the lead's positions: index 0 is the current position and index k is where the
        ' lead was k steps ago.
        Dim aircraftSq(100) As Stats

        For step2 As Integer = 0 To aircraftSq.Count - 1
            aircraftSq(step2) = New Stats
        Next

        Dim XFuelCounter As Integer = 0
        Dim XTemp As Collection = New Collection

        ClsMaterial.SetValue(0)
        Dim ClsPenalDI As Collection = New Collection

        ' 船をまず出現させる
        Using gr As Graphics = Graphics.FromImage(myBack.Image)
            Dim breaks As Boolean = False
            Dim WRange As Integer = 1
            Dim LMod As Integer
            Dim LMod2 As Integer
            Dim disFromBrtwCurNDst As Integer

            '速度の初期化
            Dim FuelAlertPoint As Integer = Painter.FleetState.GetLowestVesselLevel()
            Dim cTfIsl As ProfileCounters
            cTfIsl = Painter.WorldState.GetCounters(tgtIsl)
            FuelAlertPoint = Painter.FleetState.AdjustByDirection(FuelAlertPoint, cTfIsl.Value6)
            Dim mFueldel As Integer = 0
            Dim mFueldec As Integer = 0
            ' The lead starts at the departure island's Strength/Intellect coordinates and aims at
            ' waypoint 1.
            aircraftSq(0).Level = fIsl.Strength
            aircraftSq(0).Rank = fIsl.Intellect
            aircraftSq(0).Ratio = Atan2(dpAreaLst(WRange).Y - aircraftSq(0).Rank, dpAreaLst(WRange).X - aircraftSq(0).Level)
            Call AddMessage(fIsl.UnitName & "を出航しました")
            Call DrawMap(gr, aircraftSq(0))
            myBack.Refresh()
            Call Application.DoEvents()
            Thread.Sleep(10)
            myBack.BringToFront()
            myBack.Enabled = True
            Do
                ' Straight-line distance to the current waypoint, rounded by CInt.
                LMod = Abs((aircraftSq(0).Level) - (dpAreaLst(WRange).X))
                LMod2 = Abs((aircraftSq(0).Rank) - (dpAreaLst(WRange).Y))

                disFromBrtwCurNDst = CInt(Sqrt((LMod ^ 2) + (LMod2 ^ 2)))
                aircraftSq(0).Ratio = Atan2(dpAreaLst(WRange).Y - aircraftSq(0).Rank, dpAreaLst(WRange).X - aircraftSq(0).Level)

                ' Step counter; it also paces the event checks and feeds the final penalty.
                XFuelCounter = XFuelCounter + 1
                Dim damageRate As Integer = 10

                ' Events are rolled only on every tenth step. disEvent lets at most one event fire
                ' per check, and the fixed order below gives earlier events priority. ClsPenalDI
                ' is cleared only here, so an event's items stay on the ship cards for the next
                ' nine steps.
                If (XFuelCounter Mod 10) = 0 Then
                    Dim lTmp As Integer = totPeneltyFV
                    Dim disEvent As Boolean = False
                    ClsPenalDI.Clear()

                    Dim clsID As GameLabels.SeaEvent = GameLabels.SeaEvent.DivineWind
                    '不思議な風
                    If disEvent = False AndAlso clsEnemyStatus(clsID).GetValue() < 1 AndAlso dflow > 0 AndAlso XFuelCounter > 90 Then
                        If CommonUtils.NextRandom(1, 255) < lTmp AndAlso CommonUtils.NextRandom(1, 100) Mod 5 = 0 Then
                            Call AddMessage("不思議な風が吹いています")
                            dflow = 0
                            disEvent = True
                            clsEnemyStatus(clsID).Increase(1)
                        End If
                    End If

                    clsID = GameLabels.SeaEvent.LumberFound
                    '木材の入手
                    If disEvent = False AndAlso clsEnemyStatus(clsID).GetValue() < lsCrt.Count AndAlso CommonUtils.NextRandom(1, 100) < lTmp AndAlso CommonUtils.NextRandom(1, 100) Mod 4 = 0 Then
                        Dim yadi As Integer = CommonUtils.NextRandom(lsCrt.Count, 10 * lsCrt.Count)
                        disEvent = True
                        clsEnemyStatus(clsID).Increase(1)
                        ClsMaterial.Increase(yadi)
                        Call AddMessage("木材" & CStr(yadi) & "を入手しました")
                        damageRate = 200
                    End If

                    clsID = GameLabels.SeaEvent.TradeGoodsLeak
                    '交易品の流出
                    If disEvent = False AndAlso clsEnemyStatus(clsID).GetValue() < lsCrt.Count AndAlso CommonUtils.NextRandom(1, 100) Mod 6 = 0 Then

                        Call Painter.FleetState.CollectAutoTransfers(ClsPenalDI)

                        If ClsPenalDI.Count > 0 Then
                            disEvent = True
                            Call AddMessage("交易品が流出しています")
                            damageRate = 500
                            clsEnemyStatus(clsID).Increase(1)
                        End If
                    End If

                    clsID = GameLabels.SeaEvent.TradeGoodsDamage
                    '大波の被害
                    If disEvent = False AndAlso clsEnemyStatus(clsID).GetValue() < 2 AndAlso CommonUtils.NextRandom(1, 100) Mod 8 = 0 Then
                        Call Painter.FleetState.CollectSalvage(ClsPenalDI, tgtIsl)
                        If ClsPenalDI.Count > 0 Then
                            disEvent = True
                            clsEnemyStatus(clsID).Increase(1)
                            dflow = dflow + 3
                            Call AddMessage("大波の影響で被害が発生しています")
                            damageRate = 500
                        End If
                    End If

                    '暑さによる消費期限の減少
                    clsID = GameLabels.SeaEvent.Spoilage
                    ' Spoilage is possible only after step 60, at most twice, and adds 1 trouble.
                    If disEvent = False AndAlso XFuelCounter > 60 AndAlso clsEnemyStatus(clsID).GetValue() < 2 AndAlso CommonUtils.NextRandom(1, 100) Mod 12 = 0 Then

                        Call Painter.FleetState.CollectReturnPayments(ClsPenalDI, tgtIsl)

                        If ClsPenalDI.Count > 0 Then
                            disEvent = True
                            clsEnemyStatus(clsID).Increase(1)
                            dflow = dflow + 1
                            Call AddMessage("暑さで交易品の消費期限が減っています")
                            damageRate = 500
                        End If
                    End If

                    '岩礁による損傷
                    clsID = GameLabels.SeaEvent.Reef
                    ' The reef roll uses a wider 1 to 200 range; it fires at most twice and adds 2
                    ' trouble.
                    If disEvent = False AndAlso clsEnemyStatus(clsID).GetValue() < 2 AndAlso CommonUtils.NextRandom(1, 200) Mod 8 = 0 Then

                        Call Painter.FleetState.CollectPortLosses(ClsPenalDI, XFuelCounter)

                        If ClsPenalDI.Count > 0 Then
                            Call AddMessage("岩礁にぶつかってダメージを受けた船があります")
                            disEvent = True
                            clsEnemyStatus(clsID).Increase(1)
                            dflow = dflow + 2
                            damageRate = 500
                        End If
                    End If
                End If

                '航跡をずらす
                For kk As Integer = 99 To 0 Step -1
                    With aircraftSq(kk)
                        aircraftSq(kk + 1).Level = .Level
                        aircraftSq(kk + 1).Rank = .Rank
                        aircraftSq(kk + 1).Ratio = .Ratio
                    End With

                Next
                ' Within one step of the waypoint, the lead snaps onto it and targets the next
                ' one; passing the last waypoint ends the loop. Otherwise it moves one step along
                ' its heading, e.g. step 8 at heading 0 adds 8 to Level.
                If disFromBrtwCurNDst < FuelAlertPoint Then
                    With aircraftSq(0)
                        .Level = dpAreaLst(WRange).X
                        .Rank = dpAreaLst(WRange).Y
                        WRange = WRange + 1
                        If dpAreaLst.Length <= WRange Then
                            breaks = True
                        End If
                    End With
                Else
                    With aircraftSq(0)
                        .Level = CInt(.Level + FuelAlertPoint * Cos(.Ratio))
                        .Rank = CInt(.Rank + FuelAlertPoint * Sin(.Ratio))
                    End With
                End If
                ' damageRate is 10 unless an event this step raised it.
                Call UpdateAirCraft(gr, lsCrt, aircraftSq, damageRate, ClsPenalDI)
                mFueldec = mFueldec + 1
            Loop Until breaks = True
        End Using
        myBack.Enabled = False
        RaiseEvent VoyageEnding()
        ' The reward is the distance, divided by a seeded random 30 to 60 times 10, scaled by
        ' (Level+1)/2, plus 1, plus the lumber found. Example: distance 3000, roll 50, Level 3
        ' gives Fix(6*2)+1 = 13.
        Dim cFuel As Integer = Painter.WorldState.GetDistance(Painter.CompanyState.CurrentIsland, tgtIsl)

        cFuel = CInt(Fix(cFuel / (CommonUtils.NextSeededRandom(30, 60, Painter.CompanyState.GetSeedTotal()) * 10) * ((Painter.CompanyState.Level + 1) / 2)) + 1)
        cFuel = CInt(cFuel + ClsMaterial.GetValue())
        ' Penalty is 4 per trouble point plus one per step, with the first 80 free; e.g. 100 steps
        ' and 3 trouble gives 112-80 = 32, while 70 steps and no trouble gives 0.
        Dim cPenalty As Integer = ((dflow * 4) + XFuelCounter)
        If cPenalty >= 80 Then
            'ペナルティ
            cPenalty = cPenalty - 80
        Else
            cPenalty = 0
        End If

        ' Records the route length from the summed waypoint segments, using the sorted island
        ' pair.
        Painter.CompanyState.SetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSailDistance, DIDR(ipld1, ipld2))
        Painter.CompanyState.SetSeasonRecordBySeason(GameLabels.ReportMetric.SailDistance, DIDR(ipld1, ipld2))

        Dim ret As New StatBlock("王国見聞録Ⅲ")
        With ret
            .SecondStat = cPenalty
            .FirstStat = cFuel

        End With

        ' Runs before CurrentIsland is updated, so CalculateSupply still receives the departure
        ' island.
        Painter.FleetState.CalculateSupply(tgtIsl, Painter.CompanyState.CurrentIsland, ret)

        Painter.WorldState.IncrementInvestment(tgtIsl)
        Painter.CompanyState.SetRegionRecordByRegion(GameLabels.LifetimeStat.TotalIslandsVisited, 1)
        Painter.CompanyState.CurrentIsland = tgtIsl
        '---------------------------------------
        Painter.Config.FmodSoundBgmStart("島")
        ' Listeners get the result after the company has moved and the island music has started;
        ' the overlay is hidden afterwards.
        RaiseEvent VoyageCompleted(ret)
        myBack.Visible = False
    End Sub
    ''' <summary>2つの島を結ぶ航路の距離を計算</summary>
    ''' <param name="cIsl1">島</param>
    ''' <param name="cIsl2">島</param>
    ''' <returns>航路の距離</returns>
    Private Function DIDR(ByVal cIsl1 As Integer, ByVal cIsl2 As Integer) As Integer

        ' Adds up the straight-line lengths between this route's waypoints in table order. depip
        ' at (-1,-1) means no previous point yet, so the first point adds nothing. Example:
        ' (0,0),(3,4),(6,8) gives 5+5 = 10; a route with fewer than two points gives 0. CInt
        ' rounds the running total at each addition.
        Dim depip As Point
        Dim CDpash As Integer
        Dim orgp As Point
        Dim crtLst2 As Collection
        Dim ipld1 As Integer = cIsl1
        Dim ipld2 As Integer = cIsl2
        ' Sorts the pair so it matches how the table keys routes.
        If ipld1 > ipld2 Then
            ipld1 = cIsl2
            ipld2 = cIsl1
        End If
        crtLst2 = Painter.IslandCatalog.TextList()
        orgp = New Point(0, 0)
        CDpash = 0
        depip = New Point(-1, -1)
        For Each wSea As FiveFieldRecord In crtLst2
            With wSea
                If .First = ipld1 AndAlso .Second = ipld2 Then
                    If depip.X >= 0 Then
                        CDpash = CInt(CDpash + Sqrt((Abs(depip.X - .Fourth) ^ 2) + (Abs(depip.Y - .Fifth) ^ 2)))
                        depip.X = .Fourth
                        depip.Y = .Fifth
                    Else
                        depip.X = .Fourth
                        depip.Y = .Fifth
                    End If
                End If
            End With
        Next
        DIDR = CDpash
    End Function

    Private Function DESpeed(ByVal spd As Integer, Optional ByVal beeps As Boolean = True) As Integer
        Dim retint As Integer = 0
        Dim spds As Integer = spd
        ' Piecewise linear in spd: 2+3s up to 10, then 40+6(s-10) up to 20, then 110+12(s-20);
        ' e.g. spd 15 gives 70.
        If spds <= 10 Then
            retint = 2 + (spd * 3)
        ElseIf spds <= 20 Then
            retint = 40 + ((spd - 10) * 6)
        Else
            retint = 110 + ((spd - 20) * 12)
        End If
        ' With beeps set, the result is moved up or down by 1 to 25 percent on a coin flip and
        ' truncated; e.g. 70 lowered by 10% gives 63.
        If beeps Then
            Dim sp2 As Integer = CommonUtils.NextRandom(1, 25)
            If CommonUtils.NextRandom(1, 100) Mod 2 = 0 Then
                retint = CInt(Fix(retint * (1 - (sp2 / 100))))
            Else
                retint = CInt(Fix(retint * (1 + (sp2 / 100))))
            End If
        End If
        Return retint
    End Function


    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="pcbBack">背景画像</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef pcbBack As PictureBox)
        'クラスインスタンス作成
        myBack = New PictureBox
        '----------------------------------------------------------------------------
        Dim bISO As Bitmap
        'ビットマップオブジェクトの作成
        bISO = New Bitmap(pcbBack.Width, pcbBack.Height)
        '解像度を設定
        bISO.SetResolution(96.012, 96.012)
        Dim _iii As Integer

        '背景ピクチャーボックス設定
        With myBack
            ' The overlay covers the host's whole area but starts hidden and disabled; Sail shows
            ' it, brings it to front and enables it only while sailing, and every frame is drawn
            ' into its bitmap.
            .Location = New Point(0, 0)
            .Size = New Size(pcbBack.Width, pcbBack.Height)
            .Image = bISO
            .Enabled = False
            .Visible = False
        End With
        'ピクチャーボックスコントロール追加
        pcbBack.Controls.Add(myBack)
        '物資クラス作成
        ClsMaterial = New ProtectedLong("王国見聞録Ⅲ")
        'イベント回数クラス作成
        For _iii = 0 To clsEnemyStatus.Count - 1
            ' Each counter is indexed by the integer value of a SeaEvent member.
            clsEnemyStatus(_iii) = New ProtectedLong("王国見聞録Ⅲ")
        Next

    End Sub

End Class
