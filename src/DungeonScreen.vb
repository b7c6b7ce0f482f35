' Runs one dungeon exploration for a formation on a full-size picture box overlay, then shows a
' blocking results window. StartExploration loads the formation's stats, members and dungeon
' record and loops turn by turn. Each turn it rolls three seeded numbers and turns them into a
' monster, trap, item, resource or progress event. It animates the event through
' Painter.DrawSkillEffects and drains formation HP and remaining time until one runs out or a
' battle ends. Events go into a newest-first message list that DrawScreen redraws, and found items
' stack up in foundItems. Results are committed to Painter's stores only if a member still has HP,
' and ShowResults then pumps DoEvents until the OK button clears waiting, after which ExploreDone
' fires.
Partial Public Class DungeonScreen

    ''' <summary>
    ''' Full-owner-size overlay whose Image is the back buffer that every draw routine paints into
    ''' before calling Refresh; it stays hidden and disabled except while an exploration or its
    ''' results are on screen.
    ''' </summary>
    Private WithEvents Disp As PictureBox
    ' user32 の mouse_event の代わり: 合成クリックの「放す」でカーソル下のコントロールのマウスキャプチャを解く
    Private Shared Sub mouse_event(ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
        ' Only the flags value is forwarded; the coordinate and button arguments are accepted for
        ' signature compatibility and ignored.
        GraphicsHelpers.ReleaseMouseAtCursor(dwFlags)
    End Sub
    '左ボタンを放す
    Private Const MOUSEEVENTF_LEFTUP As Integer = &H4
    '左ボタンを押す
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = &H2
    '右ボタンを放す
    Private Const MOUSEEVENTF_RIGHTUP As Integer = &H10
    '右ボタンを押す
    Private Const MOUSEEVENTF_RIGHTDOWN As Integer = &H8

    ''' <summary>
    ''' Raised once at the end of StartExploration, after the results window has been dismissed and
    ''' before the overlay is hidden.
    ''' </summary>
    Public Event ExploreDone As ExploreCompleted

    ''' <summary>
    ''' Raised as ShowResults starts, before the results window is drawn.
    ''' </summary>
    Public Event ResultsShown As ResultsShowing

    ''' <summary>
    ''' Raised after the OK button has ended the wait in ShowResults.
    ''' </summary>
    Public Event ResultsHidden As ResultsHiding

    ''' <summary>
    ''' Index of the exploring formation; it keys the explorer block, the dungeon record, the loot
    ''' table and every Expedition call that commits results.
    ''' </summary>
    Private formationIndex As Integer
    ''' <summary>
    ''' Shared with the caller and the battle system: Mana is shown and drained as formation HP,
    ''' Strength as remaining time, and Intellect, Agility and Vitality set the per-turn event odds.
    ''' </summary>
    Private stats As CharacterStats
    ''' <summary>
    ''' Party members as UnitRecord; Level is used as each member's identifier for names, face
    ''' images and Finance calls.
    ''' </summary>
    Private members As Collection
    ''' <summary>
    ''' Stack of RangeCounter entries: BaseValue is the item key and OffsetValue the count held;
    ''' keys above 100 are reported as broken items.
    ''' </summary>
    Private foundItems As Collection
    Private Const DungeonImageName As String = "迷宮"
    ''' <summary>
    ''' Seed base for the per-turn rolls; it is set from the company seed total and then raised by
    ''' each member's values when exploration starts.
    ''' </summary>
    Private seedCounter As ProtectedLong
    ''' <summary>
    ''' Exploration progress points handed to ResolveExploration when the party returns.
    ''' </summary>
    Private exploreCount As ProtectedLong
    ''' <summary>
    ''' Resource units collected during the run, granted only if the party returns.
    ''' </summary>
    Private resourceCount As ProtectedLong
    Private waitLevel As Integer
    ''' <summary>
    ''' Dungeon record: Value2 drives trap families, damage ranges, event count and resource grade;
    ''' Value3 feeds the event count; Value6 to Value8 are the ordinary item keys.
    ''' </summary>
    Private dungeonData As TenFieldRecord
    Private formationBlock As ResourceBlock
    Private messages As Collection
    Private slotTable() As Integer
    Private WithEvents cBattle As BattleSystem
    ''' <summary>
    ''' Set by ShowResults and cleared by the OK button's Click handler; the DoEvents loop in
    ''' ShowResults spins while it is True.
    ''' </summary>
    Private waiting As Boolean
    Private WithEvents cmdMenu As HoverPictureBox
    ''' <summary>
    ''' Size of the centred results window; both the OK button position and the window origin are
    ''' derived from it.
    ''' </summary>
    Private windowSize As Size

    ''' <summary>
    ''' Builds the hidden exploration screen on owner, with the close button of the 800x450
    ''' summary window at the window's bottom right.
    ''' </summary>
    Public Sub New(ByVal owner As PictureBox)
        Me.Disp = New PictureBox
        With Me.Disp
            .Location = New Point(0, 0)
            .Size = New Size(owner.Width, owner.Height)
            .Image = CommonUtils.CreateBitmap(owner.Width, owner.Height)
            .Enabled = False
            .Visible = False
        End With
        owner.Controls.Add(Me.Disp)

        Me.messages = New Collection
        Me.foundItems = New Collection
        Me.seedCounter = New ProtectedLong(Painter.GameTitle)
        Me.exploreCount = New ProtectedLong(Painter.GameTitle)
        Me.resourceCount = New ProtectedLong(Painter.GameTitle)
        Me.cBattle = New BattleSystem
        Me.windowSize = New Size(800, 450)

        Me.cmdMenu = New HoverPictureBox(Me.Disp)
        With Me.cmdMenu
            ' Puts the button 85 by 35 pixels in from the bottom-right corner of the centred
            ' window: with a 1120x630 owner the window spans 160..960 by 90..540, so the button
            ' lands at (875, 505).
            .Location = New Point((Me.Disp.Width + Me.windowSize.Width) \ 2 - 85, (Me.Disp.Height + Me.windowSize.Height) \ 2 - 35)
            .TextFont = Painter.MediumFont
            .Text = "OK"
            .ImageSize = New Size(75, 25)
            .Visible = False
        End With
    End Sub

    ''' <summary>
    ''' Inserts before index 1, so the newest message is always first and DrawScreen shows the
    ''' latest entries at the top.
    ''' </summary>
    Private Sub AddMessage(ByVal text As String)
        Me.messages.Add(text, Nothing, 1)
    End Sub

    ''' <summary>
    ''' Draws formation HP and remaining time, then one 200-pixel-wide column per member starting at
    ''' x=60, with face, HP line, WP line and ailment icons.
    ''' </summary>
    Private Sub DrawStatus(ByRef grp As Graphics)
        CommonUtils.DrawText(grp, "陣形体力　" & Me.stats.Mana, Painter.BoldTitleFont, New RectangleF(20, 20, 500, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        CommonUtils.DrawText(grp, "残り時間　" & Me.stats.Strength, Painter.BoldTitleFont, New RectangleF(170, 20, 500, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

        Dim index As Integer = 0
        For Each member As UnitRecord In Me.members
            Dim baseX As Integer = 60 + 200 * index
            Dim baseY As Integer = 50
            Dim dispData As New Collection

            With member
                ' The face image key is "kg" followed by the member's Level padded to three
                ' digits, e.g. Level 7 gives "kg007".
                Dim faceKey As String = "kg" & .Level.ToString("000")
                grp.DrawImage(Painter.ImageStore.GetBitmap(faceKey), New Rectangle(baseX + 2, baseY + 2, 50, 50), New Rectangle(0, 0, 192, 192), GraphicsUnit.Pixel)

                ' Experience is shown as current HP against member(0) as its maximum.
                Dim hp As New GraphicsHelpers.TextLine("HP value / " & member(0), .Experience, baseX + 52, baseY, 148, 16)
                ' HP turns red at or below 25 percent and orange at or below 50; for example 30 of
                ' 120 gives 25 and is red, 50 of 120 gives about 41.7 and is orange.
                Dim rate As Double = .Experience / member(0) * 100
                If rate <= 25 Then
                    hp.ValueColorHex = "ff0000"
                ElseIf rate <= 50 Then
                    hp.ValueColorHex = "ffa500"
                End If
                dispData.Add(hp)

                ' Gold is shown as current WP against member(9) as its maximum.
                Dim wp As New GraphicsHelpers.TextLine("WP value / " & member(9), .Gold, baseX + 52, baseY + 16, 148, 16)
                dispData.Add(wp)

                Dim sickCount As Integer = 0
                ' Ailment flags 0 to 6 are checked, and each set flag takes the next 20-pixel
                ' slot, so icons pack left with no gaps for unset flags.
                For i As Integer = 0 To 6
                    If .IsFlagSet(i) = True Then
                        grp.DrawImage(Painter.ImageStore.GetBitmap("sick" & i), baseX + 52 + sickCount * 20 + 0, baseY + 32, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                        sickCount += 1
                    End If
                Next
            End With

            If dispData.Count > 0 Then
                For Each line As GraphicsHelpers.TextLine In dispData
                    With line
                        GraphicsHelpers.DrawRichText(grp, .GetDisplayText(), Painter.MediumFont, .GetBounds(), Color.White, StringAlignment.Near, True)
                    End With
                Next
            End If
            index += 1

        Next
    End Sub

    ''' <summary>
    ''' Repaints the whole frame: the 1120x630 dungeon backdrop, the status strip and the message
    ''' log; every animation frame starts with this call.
    ''' </summary>
    Private Sub DrawScreen(ByRef grp As Graphics)
        grp.DrawImage(Painter.ImageStore.GetBitmap(DungeonImageName), 0, 0, New Rectangle(0, 0, 1120, 630), GraphicsUnit.Pixel)

        Call Me.DrawStatus(grp)

        If Me.messages.Count > 0 Then
            Dim comSF As New StringFormat
            comSF.Alignment = StringAlignment.Near
            comSF.LineAlignment = StringAlignment.Center
            comSF.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip

            ' At most ten messages are shown, newest at the top.
            Const comMax As Integer = 10
            Dim commandCount As Integer = comMax
            If commandCount > Me.messages.Count Then
                commandCount = Me.messages.Count

            End If

            For i As Integer = 1 To commandCount
                Dim text As String = CType(Me.messages.Item(i), String)
                ' Opacity falls by 20 per line: the first line is drawn at alpha 255 at y=132 and
                ' the tenth at alpha 75 at y=312.
                Dim brush As New SolidBrush(Color.FromArgb(255 - (i - 1) * 20, Color.White))
                Dim rect As New RectangleF(20, 112 + i * 20, 1000, 20)
                grp.DrawString(text, Painter.TitleFont, brush, rect, comSF)
                brush.Dispose()
            Next

            comSF.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Removes one unit from a randomly chosen found item, reports the loss, then drops any entry
    ''' whose count reached zero; with no items found it does nothing.
    ''' </summary>
    Private Sub LoseItem()
        If Me.foundItems.Count > 0 Then
            Dim sItem As RangeCounter
            ' The collection is 1-based, so the random index runs from 1 to Count.
            sItem = CType(Me.foundItems.Item(CommonUtils.NextRandom(1, Me.foundItems.Count)), RangeCounter)
            With sItem
                .OffsetValue -= 1
                If sItem.BaseValue <= 100 Then
                    Call Me.AddMessage(Painter.Finance.GetItemName(sItem.BaseValue) & "を失った")
                Else
                    Call Me.AddMessage("壊れた" & Painter.Finance.GetItemName(sItem.BaseValue) & "を失った")
                End If

            End With
            Dim index As Integer

            ' Walks backwards so that removing an entry does not shift the indexes still to be
            ' visited.
            For index = Me.foundItems.Count To 1 Step -1
                sItem = CType(Me.foundItems.Item(index), RangeCounter)
                If sItem.OffsetValue = 0 Then
                    Call Me.foundItems.Remove(index)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Chooses a trap from the dungeon's family, decides whether it is avoided, plays its animation
    ''' and applies any ailment; it returns None when avoided, and the caller turns the returned
    ''' kind into damage or other effects.
    ''' </summary>
    Private Function CreateTrapEvent(ByRef grp As Graphics, ByVal lvl As Integer) As GameLabels.TrapKind
        Dim familyArray() As Integer

        ' Value2 picks the trap family; 1 to 5 widen the list step by step and any other value
        ' falls to the harshest family.
        Select Case Me.dungeonData.Value2
            Case 1
                familyArray = New Integer() {GameLabels.TrapKind.AlarmSwitch, GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.BearTrap}
            Case 2
                familyArray = New Integer() {GameLabels.TrapKind.AlarmSwitch, GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.BearTrap, GameLabels.TrapKind.Rockfall}
            Case 3
                familyArray = New Integer() {GameLabels.TrapKind.AlarmSwitch, GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.BearTrap, GameLabels.TrapKind.Rockfall, GameLabels.TrapKind.TripStone}
            Case 4
                familyArray = New Integer() {GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.BearTrap, GameLabels.TrapKind.Rockfall, GameLabels.TrapKind.TripStone, GameLabels.TrapKind.Summon, GameLabels.TrapKind.SleepGas}
            Case 5
                familyArray = New Integer() {GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.Rockfall, GameLabels.TrapKind.TripStone, GameLabels.TrapKind.Summon, GameLabels.TrapKind.BigRockfall, GameLabels.TrapKind.SleepGas, GameLabels.TrapKind.PoisonArrow}
            Case Else
                familyArray = New Integer() {GameLabels.TrapKind.TripStone, GameLabels.TrapKind.Summon, GameLabels.TrapKind.BigRockfall, GameLabels.TrapKind.SleepGas, GameLabels.TrapKind.IronArrow, GameLabels.TrapKind.PoisonArrow, GameLabels.TrapKind.Curse, GameLabels.TrapKind.BigLandmine}
        End Select

        ' lvl is the turn's third roll, so the same roll both picks the trap and decides avoidance
        ' below.
        CreateTrapEvent = CType(familyArray(CommonUtils.NextSeededRandom(0, familyArray.Count - 1, lvl)), GameLabels.TrapKind)

        Dim rate As Integer = 0

        ' Only these kinds can be avoided; the rest always trigger once picked.
        Select Case CreateTrapEvent
            Case GameLabels.TrapKind.Rockfall : rate = 10
            Case GameLabels.TrapKind.Confusion : rate = 25
            Case GameLabels.TrapKind.BearTrap : rate = 20
            Case GameLabels.TrapKind.WoodenArrow : rate = 15
            Case GameLabels.TrapKind.PoisonArrow : rate = 20
            Case GameLabels.TrapKind.TripStone : rate = 15
            Case GameLabels.TrapKind.Curse : rate = 10
        End Select

        Dim baseEvent As GameLabels.TrapKind = CreateTrapEvent
        Dim restCount As Integer = 0

        If rate > 0 Then
            ' Avoided when the roll is below the trap's rate: a Rockfall with rate 10 is avoided
            ' on a roll of 7 and triggers on 50.
            If rate > lvl Then
                CreateTrapEvent = GameLabels.TrapKind.None
                ' An avoided TripStone passes 1 instead of 0 as the frame argument of the first
                ' effect frame drawn below.
                If baseEvent = GameLabels.TrapKind.TripStone Then
                    restCount = 1
                End If
            End If
        End If

        ' One random member is the trap's visible target and the one that receives a single-target
        ' ailment.
        Dim testChara As UnitRecord = CType(Me.members(CommonUtils.NextRandom(1, Me.members.Count)), UnitRecord)
        Dim enemyList As Collection = Painter.IslandCatalog.HintList()
        Call Me.DrawScreen(grp)
        ' baseEvent is drawn even when the trap was avoided, so the first frame always shows the
        ' trap that was picked.
        Call Painter.DrawSkillEffects(grp, Me.members, Me.stats, 6, 0, Painter.DrawMode.Skill, testChara.Level, baseEvent, restCount, Nothing)
        Me.Disp.Refresh()
        System.Threading.Thread.Sleep(310)
        Application.DoEvents()

        Dim anime As Integer = 0
        Dim waittime As Integer = 50

        ' Nonzero means the trap was triggered; the Else branch handles an avoided trap.
        If CreateTrapEvent > 0 Then
            Dim target As GameLabels.StatusAilment = GameLabels.StatusAilment.None
            Dim allMember As Boolean = False

            Me.AddMessage(Painter.Labels.TrapKindLabel(CreateTrapEvent) & "の罠を踏んでしまった")

            ' Only arrows, landmines and curses give an ailment; other traps act through the
            ' caller's damage, time loss or follow-up handling.
            Select Case CreateTrapEvent
                Case GameLabels.TrapKind.IronArrow
                    target = GameLabels.StatusAilment.Bleeding
                Case GameLabels.TrapKind.PoisonArrow
                    target = GameLabels.StatusAilment.Poisoned
                Case GameLabels.TrapKind.Landmine, GameLabels.TrapKind.BigLandmine
                    target = GameLabels.StatusAilment.Burned
                Case GameLabels.TrapKind.Curse
                    target = GameLabels.StatusAilment.Cursed
            End Select

            ' Picks the frame count and sound; TripStone has neither and AlarmSwitch and Summon
            ' only a sound, so they skip the frame loop.
            Select Case baseEvent
                Case GameLabels.TrapKind.BigLandmine
                    anime = 7
                    allMember = True
                    Painter.Config.PlaySound("罠地雷")
                Case GameLabels.TrapKind.BigRockfall
                    anime = 6
                Case GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.IronArrow, GameLabels.TrapKind.PoisonArrow
                    Painter.Config.PlaySound("弓攻撃")
                    anime = 5
                Case GameLabels.TrapKind.Landmine
                    anime = 8
                    Painter.Config.PlaySound("罠地雷")
                Case GameLabels.TrapKind.AlarmSwitch
                    Painter.Config.PlaySound("罠警報")
                Case GameLabels.TrapKind.Confusion
                    anime = 15
                    Painter.Config.PlaySound("罠混乱")
                Case GameLabels.TrapKind.TripStone
                Case GameLabels.TrapKind.SleepGas
                    anime = 10
                    Painter.Config.PlaySound("罠眠りガス")
                Case GameLabels.TrapKind.Curse
                    anime = 10
                    Painter.Config.PlaySound("罠呪い")
                Case GameLabels.TrapKind.Rockfall
                    anime = 6
                    Painter.Config.PlaySound("罠落石")
                Case GameLabels.TrapKind.Summon
                    Painter.Config.PlaySound("罠召還")
                Case GameLabels.TrapKind.BearTrap
                    anime = 1
                    ' The bear trap plays a single frame held for 300 ms instead of the default 50
                    ' ms.
                    waittime = 300
                    Painter.Config.PlaySound("罠トラバサミ")
            End Select

            If anime > 0 Then
                For xx As Integer = 1 To anime
                    Call Me.DrawScreen(grp)
                    Call Painter.DrawSkillEffects(grp, Me.members, Me.stats, 6, 0, Painter.DrawMode.Skill, testChara.Level, baseEvent, xx, Nothing)
                    Me.Disp.Refresh()
                    System.Threading.Thread.Sleep(waittime)
                    Application.DoEvents()
                Next

                ' Arrow traps finish on a fixed final frame 10 held for 100 ms.
                Select Case baseEvent
                    Case GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.IronArrow, GameLabels.TrapKind.PoisonArrow
                        Call Me.DrawScreen(grp)
                        Call Painter.DrawSkillEffects(grp, Me.members, Me.stats, 6, 0, Painter.DrawMode.Skill, testChara.Level, baseEvent, 10, Nothing)
                        Me.Disp.Refresh()
                        System.Threading.Thread.Sleep(100)
                        Application.DoEvents()
                End Select
            End If

            If target >= 0 Then
                For Each member As UnitRecord In Me.members
                    With member
                        If .IsFlagSet(target) = False Then
                            ' A single-target trap hits only the member whose Level matches the
                            ' target's; BigLandmine sets allMember and hits every member. Members
                            ' already carrying the ailment are skipped.
                            If .Level = testChara.Level OrElse allMember = True Then
                                Dim modi As Boolean = True
                                Dim perk As GameLabels.Perk = CType(.Rank, GameLabels.Perk)
                                Select Case perk
                                    ' The SpiritBlessing perk, read from Rank, blocks poison,
                                    ' paralysis and curse and reports that it had no effect.
                                    Case GameLabels.Perk.SpiritBlessing
                                        Select Case target
                                            Case GameLabels.StatusAilment.Poisoned, GameLabels.StatusAilment.Paralyzed, GameLabels.StatusAilment.Cursed
                                                modi = False
                                                Call Me.AddMessage(Painter.Finance.GetCharacterName(.Level) & "には効かなかった")
                                        End Select
                                End Select
                                If modi = True Then
                                    .SetFlag(target, True)
                                    Call Me.AddMessage(Painter.Finance.GetCharacterName(.Level) & "は" & Painter.Labels.StatusAilmentLabel(target))
                                End If
                            End If
                        End If
                    End With
                Next
            End If
        Else
            ' Avoided arrow traps still play a quick nine-frame volley at 10 ms per frame before
            ' the avoided message.
            Select Case baseEvent
                Case GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.IronArrow, GameLabels.TrapKind.PoisonArrow
                    anime = 9
                    For xx As Integer = 1 To anime
                        Call Me.DrawScreen(grp)
                        Call Painter.DrawSkillEffects(grp, Me.members, Me.stats, 6, 0, Painter.DrawMode.Skill, testChara.Level, baseEvent, xx, Nothing)
                        Me.Disp.Refresh()
                        System.Threading.Thread.Sleep(10)
                        Application.DoEvents()
                    Next
            End Select
            Call Me.AddMessage(Painter.Labels.TrapKindLabel(baseEvent) & "の罠を回避した")
        End If
    End Function

    ''' <summary>
    ''' Adds one of the item key: an existing entry with the same BaseValue gets its count raised,
    ''' otherwise a new entry with count 1 is appended.
    ''' </summary>
    Private Sub FindItem(ByVal key As Integer)
        Dim fFlag As Boolean = False

        For Each eq As RangeCounter In Me.foundItems
            With eq
                If .BaseValue = key Then
                    .AddOffset(1)
                    fFlag = True
                    Exit For
                End If
            End With
        Next

        If fFlag = False Then
            Dim newItem As New RangeCounter("王国見聞録Ⅲ")
            With newItem
                .BaseValue = key
                .OffsetValue = 1
            End With
            Me.foundItems.Add(newItem)
        End If
        Call Me.AddMessage(Painter.Finance.GetItemName(key) & "を見つけた")
    End Sub

    ''' <summary>
    ''' 特別なアイテム: キーが100を超えるアイテム(持ち帰ると壊れたアイテム)のうち、この迷宮の資源と同じ
    ''' グレード((Value2 - 1) \ 2)のものから seed で1つ選んで見つける。該当が無ければ Value8 のアイテム。
    ''' </summary>
    Private Sub FindSpecialItem(ByVal seed As Integer)
        Dim grade As Integer = (Me.dungeonData.Value2 - 1) \ 2
        Dim keys As New Collection
        For Each pro As QuestRecord In Painter.IslandCatalog.BossList()
            If pro.QuestId > 100 AndAlso pro.Duration = grade Then keys.Add(pro.QuestId)
        Next
        If keys.Count > 0 Then
            ' The collection is 1-based, hence the range 1 to Count for the seeded pick.
            Call Me.FindItem(CInt(keys(CommonUtils.NextSeededRandom(1, keys.Count, seed))))
        Else
            Call Me.FindItem(Me.dungeonData.Value8)
        End If
    End Sub

    ''' <summary>
    ''' True as soon as any member has Experience above zero, the value used as current HP; an empty
    ''' member list gives False.
    ''' </summary>
    Private Function AnyoneAlive() As Boolean
        Dim ret As Boolean = False
        For Each mem As UnitRecord In Me.members
            With mem
                If .Experience > 0 Then
                    ret = True
                    Exit For
                End If
            End With
        Next
        Return ret
    End Function

    ''' <summary>
    ''' 探索を実行する
    ''' </summary>
    Public Sub StartExploration(ByVal without As Integer, ByVal ChTime As CharacterStats, ByVal ChTaiMember As Collection)
        ' A synthetic press and release frees any mouse capture held by the control under the
        ' cursor before the overlay takes input.
        Call mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, 0) '左下
        Call mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0) 'リリース

        Me.formationIndex = without
        Me.stats = ChTime
        Me.members = ChTaiMember
        ' formationBlock supplies Reserve for the event count and receives one cooldown step at
        ' the start of each run.
        Me.formationBlock = Painter.Expedition.GetExplorer(Me.formationIndex)
        Me.dungeonData = Painter.IslandCatalog.FindCharacter(Me.formationIndex)

        ' Messages and found items from a previous run are discarded; the three counters are reset
        ' by SetValue below.
        Me.messages.Clear()
        Me.foundItems.Clear()
        Call Me.formationBlock.AddCooldown(1)
        Call Me.seedCounter.SetValue(CommonUtils.NextSeededRandom(1, 100000, Painter.CompanyState.GetSeedTotal()))
        ' Odd Value2 divides Vitality by 4 and even Value2 divides it by 2, so Vitality 10 starts
        ' with 2 resources in dungeon 3 and 5 in dungeon 2.
        Call Me.resourceCount.SetValue(Me.stats.Vitality \ (2 + (Me.dungeonData.Value2 Mod 2) * 2))

        '発見率集計
        Dim findRate As Integer = 0
        For Each mem As UnitRecord In Me.members
            With mem
                ' member(5) supplies each member's share of the find rate.
                findRate += mem(5)

                ' Each member pushes the seed by Level plus current HP plus its Finance level, so
                ' different parties give different roll sequences.
                Call Me.seedCounter.Increase(.Level + .Experience + Painter.Finance.GetLevel(.Level))
            End With
        Next

        Dim raceup As Integer = Painter.CompanyState.GetCapacity(18)
        If raceup > 0 Then
            ' Each capacity point adds 6 percent, truncated: a find rate of 200 with capacity 2
            ' gives 200 + 24 = 224.
            findRate += Fix(findRate / 100 * (raceup * 6))
        End If

        'イベント数作成
        Dim eventMax As Integer = Math.Ceiling(Me.dungeonData.Value2 ^ 1.6) * 2 + Math.Ceiling((Me.dungeonData.Value2 + Me.dungeonData.Value3 - 1) ^ 1.5) + Fix(Me.formationBlock.Reserve * 4 * Me.dungeonData.Value2 * (Me.dungeonData.Value3 / 2)) \ 2
        ' Starting progress is the find rate divided by that event count, e.g. 224 \ 11 = 20.
        Me.exploreCount.SetValue(findRate \ eventMax)

        Using grp As Graphics = Graphics.FromImage(Me.Disp.Image)
            Me.DrawScreen(grp)
        End Using

        With Me.Disp
            .Refresh()
            .BringToFront()
            .Focus()
            .Visible = True
            .Enabled = True
        End With
        Painter.Config.PlaySound("探索")

        Application.DoEvents()
        Dim Wari As Integer = 10
        ' Supplies sets the frame delay Wari for the walking animation, from 10 ms at 0 up to 200
        ' ms at 3 and above.
        Select Case Painter.Expedition.Supplies
            Case 0
                Me.waitLevel = 10
            Case 1
                Me.waitLevel = 100
                Wari = 50
            Case 2
                Me.waitLevel = 500
                Wari = 100
            Case 3
                Me.waitLevel = 1000
                Wari = 200
            Case Else
                Me.waitLevel = 2000
                Wari = 200
        End Select
        Dim boun As Integer = 0
        Dim battleEnded As Boolean = False

        Dim temp As New Collection
        Dim temp2 As New Collection

        Using gx As Graphics = Graphics.FromImage(Me.Disp.Image)
            Me.DrawScreen(gx)

            Do
                ' Each turn costs one unit of remaining time before anything else happens.
                Me.stats.Strength -= 1

                Dim ev As GameLabels.ExplorationEvent = GameLabels.ExplorationEvent.None

                ' Three rolls from 1 to 100 per turn; adding Strength to the seed gives a
                ' different sample each turn as time runs down.
                Dim rl() As Integer = CommonUtils.CreateRandomSample(3, 1, 100, CInt(Me.seedCounter.GetValue() + Me.stats.Strength))

                ' The first roll picks a band (1-30 monster, 31-60 trap, 61-100 item) and the
                ' second must pass a stat threshold; with Agility 7 a trap needs a second roll of
                ' 30 or less.
                Select Case rl(0)
                    Case Is <= 30
                        If rl(1) <= Me.stats.Intellect * 8 Then
                            ev = GameLabels.ExplorationEvent.MonsterEncounter
                        End If
                    Case Is <= 60
                        If rl(1) <= (10 - Me.stats.Agility) * 10 Then
                            ev = GameLabels.ExplorationEvent.Trap
                        End If
                    Case Is <= 100
                        If rl(1) <= Me.stats.Vitality * 7 Then
                            ev = GameLabels.ExplorationEvent.ItemFound
                        End If
                End Select

                ' After an alarm or summon, boun is the chance that a non-monster turn becomes a
                ' fight; it is cleared after that one check, but kept for the next turn if the
                ' turn already rolled a monster.
                If boun > 0 AndAlso ev <> GameLabels.ExplorationEvent.MonsterEncounter Then
                    If rl(2) <= boun Then
                        ev = GameLabels.ExplorationEvent.MonsterEncounter
                    End If
                    boun = 0
                ElseIf ev = GameLabels.ExplorationEvent.None Then

                    ' An empty turn still yields an item when the third roll is at most Vitality
                    ' times 5.
                    If rl(2) <= Me.stats.Vitality * 5 Then
                        ev = GameLabels.ExplorationEvent.ItemFound
                    End If
                End If

                ' Frames 0 to 6 of the walking animation play before the event is resolved.
                For xx As Integer = 0 To 6
                    Call Me.DrawScreen(gx)

                    Call Painter.DrawSkillEffects(gx, Me.members, Me.stats, xx, (xx + 1) Mod 2, Painter.DrawMode.Default, 0, GameLabels.TrapKind.None, 0, Nothing)
                    Me.Disp.Refresh()
                    System.Threading.Thread.Sleep(Wari)
                    Application.DoEvents()
                Next 'xx

                Select Case ev
                    Case GameLabels.ExplorationEvent.ItemFound
                        ' The third roll picks the item tier: up to 40 gives Value6, up to 70
                        ' Value7, up to 90 Value8 and up to 100 a special item.
                        If rl(2) <= 40 Then
                            Call Me.FindItem(Me.dungeonData.Value6)
                        ElseIf rl(2) <= 70 Then
                            Call Me.FindItem(Me.dungeonData.Value7)
                        ElseIf rl(2) <= 90 Then
                            Call Me.FindItem(Me.dungeonData.Value8)
                        ElseIf rl(2) <= 100 Then
                            Call Me.FindSpecialItem(CInt(Me.seedCounter.GetValue() + Me.stats.Strength + Me.formationIndex + Me.foundItems.Count))
                        Else
                            Call Me.AddMessage("資源を見つけた")
                            Me.resourceCount.Increase(CommonUtils.NextSeededRandom(1, 4, rl(0) + rl(1)))
                        End If
                        ' The find animation is drawn on the first member of the party.
                        Dim w As UnitRecord = CType(Me.members(1), UnitRecord)
                        Call Me.DrawScreen(gx)
                        Call Painter.DrawSkillEffects(gx, Me.members, Me.stats, 6, 0, Painter.DrawMode.Defense, w.Level, GameLabels.TrapKind.None, 0, Nothing)

                        Me.Disp.Refresh()
                        System.Threading.Thread.Sleep(300)
                        Application.DoEvents()
                    Case GameLabels.ExplorationEvent.MonsterEncounter
                        Call Me.AddMessage("モンスターと遭遇した")

                        Dim CHtaiLst As Collection = Painter.Expedition.BuildTileLoot(Me.formationIndex, rl(2), Me.stats.Resistance)
                        ' A True result ends the loop after this turn and skips the usual HP
                        ' drain; the battle reports progress through the StepProgressed and
                        ' MessageLogged handlers.
                        battleEnded = Me.cBattle.RunBattle(gx, Painter.Expedition.Supplies, Me.stats, Me.members, CHtaiLst, DungeonImageName)
                        Painter.Config.PlaySound("探索")

                    Case GameLabels.ExplorationEvent.Trap
                        ' The third roll is reused as the trap's seed and avoidance level; a None
                        ' result matches no case below.
                        Dim result As GameLabels.TrapKind = Me.CreateTrapEvent(gx, rl(2))

                        Dim damage As Integer = 0

                        Select Case result
                            Case GameLabels.TrapKind.Rockfall
                                ' Damage ranges grow with Value2; in dungeon 3 a Rockfall deals 11
                                ' to 24.
                                damage = CommonUtils.NextSeededRandom(5 + Me.dungeonData.Value2 * 2, 15 + Me.dungeonData.Value2 * 3, rl(2))
                            Case GameLabels.TrapKind.BigRockfall
                                damage = CommonUtils.NextSeededRandom(10 + Me.dungeonData.Value2 * 2, 20 + Me.dungeonData.Value2 * 4, rl(2))
                            Case GameLabels.TrapKind.Confusion
                                Me.stats.Strength -= 3
                                Call Me.AddMessage("探索時間が3減った")

                            Case GameLabels.TrapKind.BearTrap
                                Me.stats.Strength -= 1
                                Call Me.AddMessage("探索時間が1減った")

                            Case GameLabels.TrapKind.WoodenArrow
                                damage = CommonUtils.NextSeededRandom(5 + Me.dungeonData.Value2 * 2, 15 + Me.dungeonData.Value2 * 2, rl(2))
                            Case GameLabels.TrapKind.IronArrow
                                damage = CommonUtils.NextSeededRandom(10 + Me.dungeonData.Value2 * 2, 20 + Me.dungeonData.Value2 * 3, rl(2))
                            Case GameLabels.TrapKind.SleepGas
                                Me.stats.Strength -= 2
                                Call Me.AddMessage("探索時間が2減った")

                            Case GameLabels.TrapKind.Landmine
                                damage = CommonUtils.NextSeededRandom(15 + Me.dungeonData.Value2 * 2, 30 + Me.dungeonData.Value2 * 3, rl(2))
                            Case GameLabels.TrapKind.BigLandmine
                                damage = CommonUtils.NextSeededRandom(20 + Me.dungeonData.Value2 * 3, 40 + Me.dungeonData.Value2 * 4, rl(2))
                            Case GameLabels.TrapKind.TripStone
                                Call Me.LoseItem()
                            Case GameLabels.TrapKind.AlarmSwitch
                                ' Sets a 30 to 60 percent chance of a forced fight on the next
                                ' non-monster turn.
                                boun = CommonUtils.NextSeededRandom(30, 60, rl(2))
                            Case GameLabels.TrapKind.Summon
                                ' A boun of 100 passes for any third roll from 1 to 100, so the
                                ' next non-monster turn becomes a fight.
                                boun = 100
                        End Select
                        If damage > 0 Then
                            Me.stats.SubtractMana(damage)
                            Call Me.AddMessage("陣形体力に" & damage & "ダメージ")
                        End If

                    Case Else
                        ' With no event, an even third roll gives resources between Vitality\3+1
                        ' and Vitality\2+3, and an odd one gives one progress point.
                        If (rl(2) Mod 2) = 0 Then
                            Call Me.AddMessage("資源を見つけた")
                            Me.resourceCount.Increase(CommonUtils.NextSeededRandom(Me.stats.Vitality \ 3 + 1, Me.stats.Vitality \ 2 + 3, rl(0) + rl(1)))
                        Else
                            Me.exploreCount.Increase(1)
                            Call Me.AddMessage("探索+1")
                        End If
                End Select

                If battleEnded = False Then

                    ' Every turn that did not end in battle drains 1 to 2+Value2 formation HP,
                    ' then frames 7 to 14 finish the walk.
                    Me.stats.SubtractMana(CommonUtils.NextSeededRandom(1, 2 + Me.dungeonData.Value2, CInt(Me.seedCounter.GetValue() + Me.stats.Strength + Me.formationIndex)))

                    For xx As Integer = 7 To 14
                        Call Me.DrawScreen(gx)

                        Call Painter.DrawSkillEffects(gx, Me.members, Me.stats, xx, (xx + 1) Mod 2, Painter.DrawMode.Default, 0, GameLabels.TrapKind.None, 0, Nothing)
                        Me.Disp.Refresh()
                        System.Threading.Thread.Sleep(Wari)
                        Application.DoEvents()
                    Next 'xx
                End If

            Loop Until Me.stats.Strength <= 0 OrElse Me.stats.Mana <= 0 OrElse battleEnded = True

            ' Whether anyone still has HP decides between committing the results and the wipe-out
            ' path.
            Dim returned As Boolean = Me.AnyoneAlive()

            For Each member As UnitRecord In Me.members
                With member
                    ' Each member's final values and ailments are written back to Finance whether
                    ' or not the party returned.
                    Call Painter.Finance.SetMaxHp(.Level, .Experience)

                    For xx As Integer = 0 To 6
                        If .IsFlagSet(xx) = True Then Call Painter.Finance.ApplyStatusEffect(.Level, CType(xx, GameLabels.StatusAilment))
                    Next

                    Call Painter.Finance.AddFatigue(.Level, Painter.Finance.RollOutput(GameLabels.ProjectKind.Explore, Me.dungeonData.Value2, 1), temp2)

                    If returned = True Then
                        Call Painter.Finance.GainExperience(.Level, Painter.Finance.CalcUpgradeCost(GameLabels.ProjectKind.Explore, Me.formationIndex, 0, 1), True, temp2)
                    Else
                        ' In a wipe-out, dungeons with Value2 above 2 also mark every member as
                        ' fainted.
                        If Me.dungeonData.Value2 > 2 Then
                            Call Painter.Finance.ApplyStatusEffect(.Level, GameLabels.StatusAilment.Fainted)
                        End If
                    End If
                End With
            Next

            If returned = True Then
                Call Painter.AddTextItem(temp, "迷宮から帰還しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)

                If Me.foundItems.Count > 0 Then
                    For Each eq As RangeCounter In Me.foundItems
                        With eq
                            ' Entries whose count dropped to zero are skipped; keys up to 100 go
                            ' to traits and facilities, higher keys are stored as broken items.
                            If .OffsetValue > 0 Then
                                If .BaseValue <= 100 Then
                                    Painter.Expedition.AddMemberTrait(Me.formationIndex, .BaseValue)
                                    Painter.Finance.AddFacility(.BaseValue, .OffsetValue)
                                    Call Painter.AddTextItem(temp, Painter.Finance.GetItemName(.BaseValue) & "を" & .OffsetValue & "個入手しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                                Else
                                    Painter.Finance.AddBrokenItem(.BaseValue, .OffsetValue)
                                    Call Painter.AddTextItem(temp, "壊れた" & Painter.Finance.GetItemName(.BaseValue) & "を" & .OffsetValue & "個入手しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                                End If
                            End If
                        End With
                    Next
                End If

                If Me.resourceCount.GetValue() > 0 Then
                    Painter.Expedition.GrantSearchBonus(Me.formationIndex, CInt(Me.resourceCount.GetValue()))
                    ' The resource grade is (Value2 - 1) \ 2, so dungeons 1 and 2 give grade 0 and
                    ' dungeons 3 and 4 grade 1.
                    Call Painter.AddTextItem(temp, Painter.Labels.ResourceGradeLabel(CType((Me.dungeonData.Value2 - 1) \ 2, GameLabels.ResourceGrade)) & "を" & Me.resourceCount.GetValue() & "個入手しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If

                Call Painter.Expedition.ResolveExploration(Me.formationIndex, CInt(Me.exploreCount.GetValue()), temp, CInt(Me.seedCounter.GetValue()))

                ' The returned ResourceStock fields are read as: Ore gained experience, Gems
                ' experience to next level, Coal levels gained, Stone previous level, Wood
                ' location id, Iron new HP, Herbs HP increase, Cloth new formation id, Grain
                ' learned skill id.
                Dim tempET As ResourceStock = Painter.Expedition.PlanCharacterLevelUp(Me.stats.Health, Me.formationIndex)
                Call Painter.AddTextItem(temp, "陣形経験値" & tempET.Ore & "を獲得(次のレベルまであと" & tempET.Gems & ")", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)

                If tempET.Coal > 0 Then
                    With tempET
                        Call Painter.AddTextItem(temp, Painter.Expedition.GetLocationName(.Wood) & "がLv" & (.Stone + .Coal) & "(+" & .Coal & ")になりました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        Call Painter.AddTextItem(temp, "陣形HPが" & .Iron & "(+" & .Herbs & ")になりました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        If .Cloth > 0 Then
                            Dim sys As FourteenFieldRecord = Painter.IslandCatalog.FindItem(.Cloth)
                            Call Painter.AddTextItem(temp, sys.Value2 & "人用陣形　" & sys.Label & "を編み出しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        End If
                        If .Grain > 0 Then
                            Dim del As IntStringIntRecord = Painter.IslandCatalog.FindMonster(.Grain)
                            Call Painter.AddTextItem(temp, del.Label & "(スロット" & del.Value2 & ")を習得しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        End If
                    End With
                End If
            Else
                ' The wipe-out path grants none of the found items, resources or progress.
                Call Painter.AddTextItem(temp, "迷宮で全滅しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                Call Painter.AddTextItem(temp, "入手したアイテムなどを失いました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
            End If
        End Using

        ' temp always holds at least one line by this point, so the results window is shown on
        ' both paths before ExploreDone.
        If temp.Count > 0 Then
            Call Me.ShowResults(temp, temp2)
        End If
        RaiseEvent ExploreDone()

        Me.Disp.Visible = False
        Me.Disp.Enabled = False
    End Sub

    ''' <summary>
    ''' Draws result lines on the left and the lines Finance added to textExpBefore on the right of
    ''' a centred window, then blocks until the OK button clears waiting.
    ''' </summary>
    Private Sub ShowResults(ByVal temp As Collection, ByVal textExpBefore As Collection)
        ' Centres the window: a 1120x630 display gives an origin of (160, 90).
        Dim Wakupoint As New Point((Me.Disp.Width - Me.windowSize.Width) \ 2, (Me.Disp.Height - Me.windowSize.Height) \ 2)
        RaiseEvent ResultsShown()

        Dim grp As Graphics = Graphics.FromImage(Me.Disp.Image)
        Dim index As Integer

        Using grp
            CommonUtils.OverlayColorOnGraphics(grp, Wakupoint, Me.windowSize, Color.Black, 50)

            index = 0
            If temp.Count > 0 Then
                For Each dx As GraphicsHelpers.TextLine In temp
                    With dx
                        GraphicsHelpers.DrawRichText(grp, .GetDisplayText(), Painter.MediumFont, .GetBoundsAt(Wakupoint.X + 20, Wakupoint.Y + index * 20 + 20), .GetColor(), StringAlignment.Near, True)
                    End With
                    index += 1
                Next
            End If

            index = 0
            If textExpBefore.Count > 0 Then
                For Each dx As GraphicsHelpers.TextLine In textExpBefore
                    With dx
                        GraphicsHelpers.DrawRichText(grp, .GetDisplayText(), Painter.MediumFont, .GetBoundsAt(Wakupoint.X + 400, Wakupoint.Y + 20 + index * 20), .GetColor(), StringAlignment.Near, True)
                    End With
                    index += 1
                Next
            End If

            CommonUtils.DrawBorder(grp, Wakupoint, Me.windowSize, 1, Color.Gold)
        End Using

        Me.Disp.Refresh()
        Me.cmdMenu.Visible = True
        Me.waiting = True

        With Me.Disp
            ' Disabling the display while pumping messages lets clicks queued before the window
            ' appeared be handled without reaching the overlay.
            .Enabled = False
            .BringToFront()
            .Focus()

            Application.DoEvents() '前のコマンド実行終了
            System.Threading.Thread.Sleep(100)

            .Enabled = True
        End With

        Me.cmdMenu.Focus()

        ' Polls every 100 ms while pumping messages so the OK button's Click can clear waiting.
        Do
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
        Loop While Me.waiting = True

        Application.DoEvents()

        Me.cmdMenu.Visible = False

        RaiseEvent ResultsHidden()
    End Sub

    ''' <summary>
    ''' マウス移動
    ''' </summary>
    Private Sub Disp_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub

    ''' <summary>
    ''' Ends the wait loop in ShowResults.
    ''' </summary>
    Private Sub cmdMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMenu.Click
        Me.waiting = False
    End Sub

    ''' <summary>
    ''' Redraws the status strip over the battle's frame so HP and time stay current, then shows the
    ''' frame for the requested number of milliseconds.
    ''' </summary>
    Private Sub cBattle_StepProgressed(ByVal wait As Integer, ByRef grp As System.Drawing.Graphics) Handles cBattle.StepProgressed
        Call Me.DrawStatus(grp)
        Me.Disp.Refresh()
        System.Threading.Thread.Sleep(wait)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Battle messages join the same newest-first log that DrawScreen shows.
    ''' </summary>
    Private Sub cBattle_MessageLogged(ByVal text As String) Handles cBattle.MessageLogged
        Call Me.AddMessage(text)
    End Sub

    Public Delegate Sub ExploreCompleted()

    Public Delegate Sub ResultsShowing()

    Public Delegate Sub ResultsHiding()
End Class
