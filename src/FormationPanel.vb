''' <summary>
''' Runs the party formation screen for a maze exploration or a ranked tournament. Open resolves the
''' target and the current formation, then draws the header, a 5×5 position grid and the party
''' totals onto Display.Image. Choosing a formation, a per-slot effect, members or a speed updates
''' the shared arrays iMemberID and iSelectFormation and redraws through RefreshBasePos, which ends
''' with CheckValid to enable or disable the command. GetIncreseValueMember turns selected effects
''' and position buffs into per-stat adjustments used by the display and by GetPartyMember. On the
''' inherited Executed event, SetExpStatus saves the choices, charges energy and gold, raises
''' MazeSelected or RankSelected and hides Display.
''' </summary>
Public Class FormationPanel
    Inherits FleetPanel

    '=================================================================================
    '   部品
    '=================================================================================

    ''' <summary>迷宮探索の編成が決定された時に発生します</summary>
    Public Event MazeSelected As MazeSelectedHandler
    ''' <summary>大会の編成が決定された時に発生します</summary>
    Public Event RankSelected As RankSelectedHandler

    '''陣形の選択領域
    Private WithEvents fSelectLine As FormationPanel2
    ''' <summary>
    ''' Window title handed to the FleetPanel base constructor in New.
    ''' </summary>
    Private Const clThisWindowName As String = "編成"
    Private cWDLabel(1) As System.Windows.Forms.Label

    '''選択した陣形のID
    Private iExpeditionID As Integer
    '''選択した遠征先の迷宮ID
    Private iSelectMaze As Integer
    '''陣形選択用コントロール
    Private WithEvents lblSelectLine As HoverPictureBox
    '''各パーティメンバーのID
    Private iMemberID(CLng(4)) As Integer
    '''各陣形効果選択用コントロール
    Private lblMember(CLng(4)) As HoverPictureBox
    '''各枠で選択されている陣形効果のID
    Private iSelectFormation(CLng(4)) As Integer

    '''表示速度選択用ラベル
    Private lblDisplaySpeed(CLng(4)) As OverlayPictureBox

    '''選択した遠征先のランク
    Private iSelectRank As Integer
    '''選択した行
    Private iSelectLine As Integer
    '''選択している遠征モード
    Private opeExpedition As GameLabels.ActionKind

#Region "共同関数"

    '''陣形効果による増減値をまとめる
    Private Sub AppendExpeditionMazeMember(ByRef clMember As Microsoft.VisualBasic.Collection, ByVal e As GameLabels.SkillKind, ByVal lValue As Integer)
        Dim cgl As Accumulator
        Dim bAppend As Boolean
        Dim item As Accumulator

        ' Merges one adjustment into clMember and keeps at most one Accumulator per SkillKind. The
        ' first entry whose BaseValue matches receives lValue through Increase, so two Hp effects
        ' end up in a single entry rather than two.
        bAppend = False
        For Each item In clMember
            With item
                If .BaseValue = e Then
                    .Increase(lValue)
                    bAppend = True
                    Exit For
                End If
            End With
        Next

        ' No entry for this skill exists yet, so a new Accumulator starts with BaseValue set to
        ' the skill and CurrentValue set to lValue. A negative lValue such as -3 is stored as it
        ' is.
        If bAppend = False Then
            cgl = New Accumulator
            With cgl
                .BaseValue = e
                .CurrentValue = lValue
            End With
            clMember.Add(cgl)
        End If

    End Sub

    ''' <summary>
    ''' Builds the per-stat adjustments for party position iNo (1-based) from two sources. The five
    ''' selected formation effects apply to every position alike. The catalog's position buffs for
    ''' this formation apply only where Third equals iNo. Adjustments to the same stat are merged by
    ''' AppendExpeditionMazeMember, so AttackUpLarge (+3) plus a position AttackDown (-1) end up in
    ''' one Attack entry.
    ''' </summary>
    Private Function GetIncreseValueMember(ByVal iNo As Integer) As Microsoft.VisualBasic.Collection
        Dim res As Microsoft.VisualBasic.Collection
        Dim cfRecord As QuadFieldRow
        Dim clFor As Microsoft.VisualBasic.Collection
        Dim i As Integer

        res = New Microsoft.VisualBasic.Collection

        ' With no formation chosen the result is an empty collection, so callers apply no
        ' adjustment.
        If iExpeditionID > 0 Then
            For i = 0 To 4
                ' Each effect ID is cast directly to CharacterId. Up variants add 1 and large up
                ' variants add 3; the down variants subtract the same amounts. Empty slots (0) and
                ' IDs outside these cases contribute nothing.
                If iSelectFormation(i) > 0 Then
                    Select Case CType(iSelectFormation(i), CharacterId)
                        Case CharacterId.HitPointsUp
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Hp, 1)
                        Case CharacterId.HitPointsUpLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Hp, 3)
                        Case CharacterId.HitPointsDown
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Hp, -1)
                        Case CharacterId.HitPointsDownLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Hp, -3)
                        Case CharacterId.AttackUp
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Attack, 1)
                        Case CharacterId.AttackUpLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Attack, 3)
                        Case CharacterId.AttackDown
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Attack, -1)
                        Case CharacterId.AttackDownLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Attack, -3)
                        Case CharacterId.ObserveUp
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Observation, 1)
                        Case CharacterId.ObserveUpLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Observation, 3)
                        Case CharacterId.ObserveDown
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Observation, -1)
                        Case CharacterId.ObserveDownLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Observation, -3)
                        Case CharacterId.GuardUp
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Defense, 1)
                        Case CharacterId.GuardUpLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Defense, 3)
                        Case CharacterId.GuardDown
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Defense, -1)
                        Case CharacterId.GuardDownLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Defense, -3)
                        Case CharacterId.CautionUp
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Accuracy, 1)
                        Case CharacterId.CautionUpLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Accuracy, 3)
                        Case CharacterId.CautionDown
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Accuracy, -1)
                        Case CharacterId.CautionDownLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Accuracy, -3)
                        Case CharacterId.AgilityUp
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Speed, 1)
                        Case CharacterId.AgilityUpLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Speed, 3)
                        Case CharacterId.AgilityDown
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Speed, -1)
                        Case CharacterId.AgilityDownLarge
                            AppendExpeditionMazeMember(res, GameLabels.SkillKind.Speed, -3)
                    End Select
                End If
            Next i
            '
            clFor = Painter.IslandCatalog.QuestList()
            ' QuestList rows carry the formation ID in Second, the position in Third and a
            ' StatBuff in Fourth. Each matching buff shifts its stat by exactly 1, up or down.
            For Each cfRecord In clFor
                With cfRecord
                    If .Second = iExpeditionID AndAlso .Third = iNo Then
                        Select Case CType(.Fourth, GameLabels.StatBuff)
                            Case GameLabels.StatBuff.AttackDown
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Attack, -1)
                            Case GameLabels.StatBuff.AttackUp
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Attack, 1)
                            Case GameLabels.StatBuff.EvasionDown
                                ' The evasion buffs are booked under SkillKind.Hp, so they appear
                                ' wherever Hp adjustments are read.
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Hp, -1)
                            Case GameLabels.StatBuff.EvasionUp
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Hp, 1)
                            Case GameLabels.StatBuff.DefenseDown
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Defense, -1)
                            Case GameLabels.StatBuff.DefenseUp
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Defense, 1)
                            Case GameLabels.StatBuff.AccuracyDown
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Accuracy, -1)
                            Case GameLabels.StatBuff.AccuracyUp
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Accuracy, 1)
                            Case GameLabels.StatBuff.SpeedDown
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Speed, -1)
                            Case GameLabels.StatBuff.SpeedUp
                                AppendExpeditionMazeMember(res, GameLabels.SkillKind.Speed, 1)
                        End Select
                    End If
                End With
            Next cfRecord
        End If
        Return res
    End Function

    ''' <summary>
    ''' Decides whether the command can be used and passes the result to SetCommandEnabled. Every
    ''' requirement must hold: all positions up to the formation's tier are filled, there is enough
    ''' gold for the mode's fee and enough energy for the tier, and the summed slot cost of effects
    ''' in unlocked slots is within the formation's Ammo. If no formation is chosen, the result is
    ''' invalid.
    ''' </summary>
    Private Sub CheckValid()
        Dim valid As Boolean
        Dim i As Integer
        Dim ig As LevelBlock
        Dim parValue As Integer
        Dim cfGear As IntStringIntRecord

        valid = True
        If iExpeditionID > 0 Then
            ' GetLocationTier gives the number of positions to fill, and only that many leading
            ' entries of iMemberID are checked. For example, tier 3 checks indexes 0 to 2.
            For i = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
                If iMemberID(i) = 0 Then
                    valid = False
                    Exit For
                End If
            Next
            '費用チェック
            Select Case opeExpedition
                ' Explore charges the maze's CalcUpgradeCost and Register charges the rank's
                ' GetPriceTier. These are the same amounts SetExpStatus later removes from gold.
                Case GameLabels.ActionKind.Explore
                    If Painter.Expedition.CalcUpgradeCost(iSelectMaze) > Painter.CompanyState.Gold Then valid = False
                Case GameLabels.ActionKind.Register
                    If Painter.Expedition.GetPriceTier(iSelectRank) > Painter.CompanyState.Gold Then valid = False
            End Select
            ' The energy needed is GetSlotBonus of the tier. DrawFormation colours the same figure
            ' red when it exceeds the available energy.
            If Painter.CompanyState.Energy < Painter.Finance.GetSlotBonus(Painter.Expedition.GetLocationTier(iExpeditionID)) Then valid = False

            ig = Painter.Expedition.GetCharacter(iExpeditionID)
            parValue = 0
            ' Effects in slots where HasRequirement is true are skipped, so only unlocked slots
            ' count toward the cost. Each effect's cost is Value2 of its FindMonster record. For
            ' example, costs 2 and 3 in unlocked slots against Ammo 4 make the party invalid.
            For i = 0 To 4
                If iSelectFormation(i) > 0 AndAlso Painter.Expedition.HasRequirement(iExpeditionID, i + 1) = False Then
                    cfGear = Painter.IslandCatalog.FindMonster(iSelectFormation(i))
                    parValue += cfGear.Value2
                End If
            Next

            'スロットの確認
            If ig.Ammo < parValue Then valid = False
        Else
            valid = False
        End If
        ' RefreshBasePos calls this last, so every redraw also refreshes the command's enabled
        ' state.
        SetCommandEnabled(valid)
    End Sub

    ''' <summary>
    ''' Draws the tournament header into the 400×70 area at (20,55). It shows the matching part of
    ''' the 編成 background darkened by a black overlay, a title with the rank and the required member
    ''' count, then the participation and win counts from the rank's plot record.
    ''' </summary>
    Private Sub DrawExpeditionRank(ByRef e As System.Drawing.Graphics)
        Dim ig As SextetStatus
        Dim clMsg As Microsoft.VisualBasic.Collection
        Dim cl As GraphicsHelpers.TextLine
        Dim clwk As GraphicsHelpers.TextLine
        Dim X As Integer
        Dim Y As Integer
        Dim W As Integer
        Dim H As Integer
        Dim Font_Top As Integer
        Dim wkMessage As String
        Dim clLine As GraphicsHelpers.TextLine

        X = 20
        Y = 55
        W = 400
        H = 70
        Font_Top = Y

        e.DrawImage(Painter.ImageStore.GetBitmap("編成"), X, Y, New Rectangle(X, Y, W, H), GraphicsUnit.Pixel)
        'グレーのマスク
        CommonUtils.OverlayColorOnGraphics(e, New Point(X, Y), New Size(W, H), Color.Black, 50)

        ' The plot is looked up by rank and by MirrorRow of the current turn of year. The same
        ' MirrorRow value appears in the title as the member count.
        ig = Painter.Expedition.GetPlot(iSelectRank, Painter.Expedition.MirrorRow(Painter.CompanyState.GetTurnOfYear()))

        clMsg = New Microsoft.VisualBasic.Collection()
        'ランク情報
        cl = New GraphicsHelpers.TextLine("ランク" & iSelectRank & "大会　" & Painter.Expedition.MirrorRow(Painter.CompanyState.GetTurnOfYear()) & "人専用", X, Y, W, 20)
        cl.SetFont(Painter.MediumFont)
        clMsg.Add(cl)

        '参加数表記
        wkMessage = ""
        wkMessage = wkMessage & "参加回数 " & ig.Fourth & "回" & vbCrLf
        wkMessage = wkMessage & "優勝回数 " & ig.Fifth & "回"
        clwk = New GraphicsHelpers.TextLine(wkMessage, X, Y + 20, W, 30)
        clMsg.Add(clwk)

        If clMsg.Count > 0 Then
            For Each clLine In clMsg
                With clLine
                    GraphicsHelpers.DrawRichText(e, .GetDisplayText(), Painter.BodyFont, .GetBounds(), System.Drawing.Color.White, StringAlignment.Near, True)
                End With
            Next clLine
        End If

    End Sub

    ''' <summary>
    ''' Draws the exploration header in the same 400×70 area as DrawExpeditionRank: maze name,
    ''' exploration rate with a bar, size, difficulty, fee, treasure, run counts and up to three
    ''' item names. With no maze selected, only the plain background is drawn.
    ''' </summary>
    Private Sub DrawExpedition(ByRef e As System.Drawing.Graphics)
        Dim cfm As ResourceBlock
        Dim X As Integer
        Dim Y As Integer
        Dim W As Integer
        Dim H As Integer
        Dim Font_Top As Integer
        Dim iCost As Integer
        Dim cfRecord As TenFieldRecord
        Dim i As Integer

        X = 20
        Y = 55
        W = 400
        H = 70
        Font_Top = Y

        e.DrawImage(Painter.ImageStore.GetBitmap("編成"), X, Y, New Rectangle(X, Y, W, H), GraphicsUnit.Pixel)
        If iSelectMaze > 0 Then
            cfRecord = Painter.IslandCatalog.FindCharacter(iSelectMaze)
            'グレーのマスク
            CommonUtils.OverlayColorOnGraphics(e, New Point(X, Y), New Size(W, H), Color.Black, 50)
            '
            CommonUtils.DrawText(e, cfRecord.Label, Painter.LargeFont, New Rectangle(X, Y, 240, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)
            ' GetExplorer holds the maze's progress. Capacity is shown as a percentage and as a
            ' bar scaled to a maximum of 100, Cooldown and Reserve as the two run counts, and its
            ' indexer gives item IDs.
            cfm = Painter.Expedition.GetExplorer(iSelectMaze)
            CommonUtils.DrawText(e, "探索率 " & cfm.Capacity & "%", Painter.ListFont, New Rectangle(X + 295, Y + 2, 100, 18), Color.White, StringAlignment.Near, StringAlignment.Near, False)
            CommonUtils.DrawProgressBar(e, X + 295, Y + 18, 100, cfm.Capacity, 100, Pens.White, Pens.Aqua)
            '
            Font_Top = Y + 20
            CommonUtils.DrawText(e, "大きさ " & cfRecord.Value3, Painter.BodyFont, New Rectangle(X + 2, Font_Top, 80, 15), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            CommonUtils.DrawText(e, "難易度 " & cfRecord.Value2, Painter.BodyFont, New Rectangle(X + 82, Font_Top, 80, 15), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            iCost = Painter.Expedition.CalcUpgradeCost(iSelectMaze)
            ' The fee is drawn red when it exceeds current gold, matching the Explore check in
            ' CheckValid.
            If iCost > Painter.CompanyState.Gold Then
                CommonUtils.DrawText(e, "探索費用 " & iCost & "J", Painter.BodyFont, New Rectangle(X + 160, Font_Top, 160, 15), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            Else
                CommonUtils.DrawText(e, "探索費用 " & iCost & "J", Painter.BodyFont, New Rectangle(X + 160, Font_Top, 160, 15), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If

            ' When IsLocked is false, the treasure is reported as not yet found; otherwise its
            ' icon and name are drawn.
            If cfm.IsLocked = False Then
                CommonUtils.DrawText(e, "財宝" & vbCrLf & "未発見", Painter.BodyFont, New Rectangle(X + 350, Font_Top, 50, 50), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                ' The icon key is ti followed by Value4 padded to three digits, so Value4 = 7
                ' gives ti007. Only the top-left 50×50 of that bitmap is drawn.
                e.DrawImage(Painter.ImageStore.GetBitmap("ti" & cfRecord.Value4.ToString("000")), X + 350, Y + 20, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                CommonUtils.DrawText(e, "財宝 " & Painter.Expedition.GetTreasureName(cfRecord.Value4), Painter.BodyFont, New Rectangle(X + 240, Y + 20, 160, 15), Color.White, StringAlignment.Far, StringAlignment.Center, False)
            End If
            '
            Font_Top = Y + 35

            CommonUtils.DrawText(e, "探索回数 " & cfm.Cooldown & "回", Painter.BodyFont, New Rectangle(X + 2, Font_Top, 120, 15), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            CommonUtils.DrawText(e, "探索完了回数 " & cfm.Reserve & "回", Painter.BodyFont, New Rectangle(X + 122, Font_Top, 150, 15), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            Font_Top = Y + 50
            ' Item IDs of 0 are skipped, and names are placed 100 pixels apart.
            For i = 0 To 2
                If cfm(i) > 0 Then
                    CommonUtils.DrawText(e, Painter.Finance.GetItemName(cfm(i)), Painter.BodyFont, New Rectangle(X + 100 * i, Font_Top, 120, 15), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                End If
            Next i

            '
        End If
    End Sub

    ''' <summary>
    ''' Draws the party summary box under the formation selector: the formation's level, HP and
    ''' experience, the member count, total observation (Explore only), slot usage and energy cost.
    ''' Figures that break a CheckValid rule are coloured red through ValueColorHex, so the user can
    ''' see why the command is disabled.
    ''' </summary>
    Private Sub DrawFormation(ByRef e As System.Drawing.Graphics)
        Dim clList As Microsoft.VisualBasic.Collection
        Dim ip As FourteenFieldRecord
        Dim cfBase As LevelBlock
        Dim X As Integer
        Dim Y As Integer
        Dim W As Integer
        Dim H As Integer
        Dim cl As GraphicsHelpers.TextLine
        Dim clLv As GraphicsHelpers.TextLine
        Dim clHP As GraphicsHelpers.TextLine
        Dim clWk As GraphicsHelpers.TextLine
        Dim clWk1 As GraphicsHelpers.TextLine
        Dim clWk2 As GraphicsHelpers.TextLine
        Dim clWk3 As GraphicsHelpers.TextLine
        Dim clSlot As GraphicsHelpers.TextLine
        Dim clItem As GraphicsHelpers.TextLine
        Dim clBonus As Microsoft.VisualBasic.Collection
        Dim tmpMember As PlayerSave
        Dim iWk As Accumulator
        Dim cgl As IntStringIntRecord

        Dim i As Integer
        Dim cntMember As Integer
        Dim cntObserve As Integer
        Dim obz As Integer
        Dim iWork As Integer

        X = 20
        ' The box sits 2 pixels below lblSelectLine, so moving that control in New also moves this
        ' box.
        Y = lblSelectLine.Top + lblSelectLine.Height + 2
        W = 220
        H = 94
        e.DrawImage(Painter.ImageStore.GetBitmap("編成"), X, Y, New Rectangle(X, Y, W, H), GraphicsUnit.Pixel)
        If iExpeditionID > 0 Then
            'グレーのマスク
            CommonUtils.OverlayColorOnGraphics(e, New Point(X, Y), New Size(W, H), Color.Black, 50)
            '
            clList = New Microsoft.VisualBasic.Collection()
            ip = Painter.IslandCatalog.FindItem(iExpeditionID)
            cfBase = Painter.Expedition.GetCharacter(iExpeditionID)

            clLv = New GraphicsHelpers.TextLine("Lv" & cfBase.Ammo, X + 2, Y + 1, 40, 20)
            clList.Add(clLv)

            clHP = New GraphicsHelpers.TextLine("HP " & Painter.Expedition.GetCharacterValue(iExpeditionID), X + 42, Y + 1, 80, 20)
            clList.Add(clHP)

            clWk = New GraphicsHelpers.TextLine("Exp " & cfBase.Mana & " / " & Painter.Expedition.GetExpThreshold(cfBase.Ammo), X + 122, Y + 1, 100, 20)
            clList.Add(clWk)

            '
            cntMember = 0
            cntObserve = 0
            ' Only filled positions count. Each member's base observation is stat index 5 of its
            ' save record. Any Observation entry from GetIncreseValueMember adjusts it before it
            ' is added to cntObserve.
            For i = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
                If iMemberID(i) > 0 Then
                    cntMember += 1
                    '素の観察力取得
                    tmpMember = Painter.Finance.FindCharacter(iMemberID(i))
                    obz = tmpMember(5)
                    clBonus = GetIncreseValueMember(i + 1)
                    '観察力を増減する陣形効果があるか
                    For Each iWk In clBonus
                        With iWk
                            If .BaseValue = GameLabels.SkillKind.Observation Then
                                If .CurrentValue > 0 Then
                                    ' A positive adjustment v calls ApplyMarkup with v and v×10; a
                                    ' negative one calls ApplyDiscount with |v| and |v|×10, so -3
                                    ' passes 3 and 30. Zero leaves the value unchanged.
                                    obz = GraphicsHelpers.ApplyMarkup(obz, .CurrentValue, .CurrentValue * 10, True)
                                ElseIf .CurrentValue < 0 Then
                                    obz = GraphicsHelpers.ApplyDiscount(obz, Math.Abs(.CurrentValue), Math.Abs(.CurrentValue) * 10, True)
                                End If
                            End If
                        End With
                    Next iWk
                    '観察力加算
                    cntObserve += obz
                End If
            Next i

            Select Case opeExpedition
                Case GameLabels.ActionKind.Explore
                    ' Explore adds the formation's speed (Value9), trap avoidance (Value10) and
                    ' stealth, shown as 6 minus Value11. For example, Value11 = 2 displays 4.
                    clWk2 = New GraphicsHelpers.TextLine("陣形速度 " & ip.Value9 & " 罠回避 " & ip.Value10 & " 隠密 " & (6 - ip.Value11), X + 2, Y + 20, W, 20)
                    clList.Add(clWk2)

                    clWk3 = New GraphicsHelpers.TextLine("合計観察 " & cntObserve, X + 122, Y + 40, 100, 20)
                    clList.Add(clWk3)
            End Select

            ' The member count is passed as the line's numeric value. It turns red while fewer
            ' positions are filled than the tier requires.
            clWk1 = New GraphicsHelpers.TextLine("陣形人数 value / " & Painter.Expedition.GetLocationTier(iExpeditionID), cntMember, X + 2, Y + 40, 120, 20)
            If cntMember < Painter.Expedition.GetLocationTier(iExpeditionID) Then clWk1.ValueColorHex = "ff0000"
            clList.Add(clWk1)

            ' This is the same sum as in CheckValid: Value2 of each effect in an unlocked slot. It
            ' is shown red when it exceeds the formation's Ammo.
            iWork = 0
            For i = 0 To 4
                If iSelectFormation(i) > 0 Then
                    cgl = Painter.IslandCatalog.FindMonster(iSelectFormation(i))
                    If Painter.Expedition.HasRequirement(iExpeditionID, i + 1) = False Then
                        iWork += cgl.Value2
                    End If
                End If
            Next

            clSlot = New GraphicsHelpers.TextLine("Slot value / " & cfBase.Ammo, iWork, X + 2, Y + 60, W, 20)
            If iWork > cfBase.Ammo Then clSlot.ValueColorHex = "ff0000"
            clList.Add(clSlot)

            ' Energy cost for the tier, shown red when it is above the company's current energy.
            cl = New GraphicsHelpers.TextLine("行動力 ", Painter.Finance.GetSlotBonus(Painter.Expedition.GetLocationTier(iExpeditionID)), X + 2, Y + 80, W, 20)
            If cl.NumericValue > Painter.CompanyState.Energy Then cl.ValueColorHex = "ff0000"
            clList.Add(cl)

            If clList.Count > 0 Then
                For Each clItem In clList
                    With clItem
                        GraphicsHelpers.DrawRichText(e, .GetDisplayText(), Painter.BodyFont, .GetBounds(), .GetColor(), StringAlignment.Near, True)
                    End With
                Next clItem
            End If

        End If

    End Sub

    ''' <summary>
    ''' Redraws the formation grid and the party summary, refreshes the five effect labels and ends
    ''' with CheckValid. Every handler that changes the formation, an effect or a member calls it.
    ''' The grid is 5×5 cells of 80×50 pixels, with its top-left corner at (20, W).
    ''' </summary>
    Private Sub RefreshBasePos()
        Dim sHeadY As Integer
        Dim W As Integer
        Dim H As Integer
        Dim Height As Integer
        Dim Width As Integer
        Dim iSpaceY As Integer
        Dim iSpaceX As Integer
        Dim clCells As Microsoft.VisualBasic.Collection
        Dim clBonus As Microsoft.VisualBasic.Collection
        Dim cfFormation As FourteenFieldRecord
        Dim cfEffect As IntStringIntRecord
        Dim ip As LevelBlock
        Dim cfCell As FiveFieldRow
        Dim cfEntry As QuadFieldRow
        Dim posX As Integer
        Dim posY As Integer
        Dim iCount As Integer
        Dim i As Integer

        sHeadY = 20
        Width = 80
        Height = 50
        iSpaceY = 0
        iSpaceX = 0
        ' With 50-pixel rows and no spacing, W = 555 - 250 - 0 = 305, which is the grid's top
        ' edge. sHeadY (20) serves as its left edge.
        W = 555 - (Height * 5) - (iSpaceY * 4)
        H = sHeadY
        Dim cY As Integer = 100
        Dim cX As Integer = 400
        Dim SetY As Integer = 60

        Dim iWork As Integer = iExpeditionID

        Using e As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Display.Image)

            'ベースライン
            e.DrawImage(Painter.ImageStore.GetBitmap("編成"), sHeadY, W, New Rectangle(sHeadY - 1, W - 1, 2 - iSpaceX + (Width + iSpaceX) * 5, 2 - iSpaceY + (Height + iSpaceY) * 5), GraphicsUnit.Pixel)
            ' The border rectangle starts one pixel outside the grid. It is 2 + 80×5 = 402 wide
            ' and 2 + 50×5 = 252 high, framing all 25 cells.
            CommonUtils.DrawBorder(e, New Rectangle(sHeadY - 1, W - 1, 2 - iSpaceX + (Width + iSpaceX) * 5, 2 - iSpaceY + (Height + iSpaceY) * 5), 1, Color.White)

            If iWork > 0 Then
                clCells = Painter.IslandCatalog.SkillList()
                clBonus = Painter.IslandCatalog.QuestList()
                cfFormation = Painter.IslandCatalog.FindItem(iWork)
                ip = Painter.Expedition.GetCharacter(iWork)

                ' Empty effect slots read 未選択 in white and stay clickable. Filled slots show the
                ' effect's label. Those in slots where HasRequirement is true are drawn red with
                ' hover disabled, and lblMember_Click checks this before offering a choice.
                For i = 0 To 4
                    If iSelectFormation(i) = 0 Then
                        lblMember(i).Text = "未選択"
                        lblMember(i).TextColor = Color.White
                        lblMember(i).HoverEnabled = True
                    Else
                        cfEffect = Painter.IslandCatalog.FindMonster(iSelectFormation(i))
                        lblMember(i).Text = cfEffect.Label
                        '使用できない枠は選択不可にする
                        If Painter.Expedition.HasRequirement(iWork, i + 1) Then
                            lblMember(i).HoverEnabled = False
                            lblMember(i).TextColor = Color.Red
                        Else
                            lblMember(i).HoverEnabled = True
                            lblMember(i).TextColor = Color.White
                        End If
                    End If
                Next

                '枠ごとに描画
                For i = 1 To cfFormation.Value2
                    ' Position i (1 to Value2 of the formation record) is drawn at the first
                    ' SkillList cell whose Second is the formation and whose Third is the
                    ' position. Fourth gives its column and Fifth its row.
                    For Each cfCell In clCells
                        With cfCell
                            If .Second = iWork AndAlso .Third = i Then
                                ' Example: Fourth = 2 and Fifth = 1 place the cell at (20 + 80×2,
                                ' 305 + 50×1) = (180, 355).
                                posX = sHeadY + (Width + iSpaceX) * .Fourth
                                posY = W + (Height + iSpaceY) * .Fifth
                                CommonUtils.DrawBorder(e, New Rectangle(posX, posY, Width, Height), 1, Color.Aqua)
                                CommonUtils.DrawText(e, CStr(.Third), Painter.MediumFont, New RectangleF(posX, posY, 20, Height), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                                '枠ごとの陣形効果
                                iCount = 0
                                For Each cfEntry In clBonus
                                    If cfEntry.Second = iWork AndAlso cfEntry.Third = i Then
                                        ' Position buffs are listed 15 pixels apart inside the
                                        ' cell, white for odd StatBuff values and red for even
                                        ' ones.
                                        If cfEntry.Fourth Mod 2 = 1 Then
                                            CommonUtils.DrawText(e, Painter.Labels.StatBuffLabel(CType(cfEntry.Fourth, GameLabels.StatBuff)), Painter.BodyFont, New RectangleF(posX + 15, posY + iCount * 15 + 4, Width, Height), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                                        Else
                                            CommonUtils.DrawText(e, Painter.Labels.StatBuffLabel(CType(cfEntry.Fourth, GameLabels.StatBuff)), Painter.BodyFont, New RectangleF(posX + 15, posY + iCount * 15 + 4, Width, Height), Color.Red, StringAlignment.Near, StringAlignment.Near, True)
                                        End If
                                        iCount += 1
                                    End If
                                Next cfEntry

                                ' Stops after the first matching cell, so a further catalog row
                                ' for the same position is never drawn.
                                Exit For
                            End If
                        End With
                    Next cfCell
                Next i
            Else
                ' With no formation, unselected effect labels are made unclickable. Slots that
                ' still hold an effect keep their previous text and state.
                For i = 0 To 4
                    If iSelectFormation(i) = 0 Then
                        lblMember(i).Text = "未選択"
                        lblMember(i).TextColor = Color.White
                        lblMember(i).HoverEnabled = False
                    End If
                Next i
            End If

            ' DrawFormation paints into the same Graphics before it is disposed, so the summary
            ' reflects the arrays as just updated.
            Call DrawFormation(e)

        End Using
        '再描画
        Display.Refresh()

        ' Checked after drawing so that the enabled state matches what is on screen.
        CheckValid()

    End Sub

    ''' <summary>
    ''' Shows the chosen formation's location name on the selector, or a prompt to choose one when
    ''' none is chosen.
    ''' </summary>
    Private Sub RefreshCanEXP()

        If iExpeditionID > 0 Then
            lblSelectLine.Text = Painter.Expedition.GetLocationName(iExpeditionID)
        Else
            lblSelectLine.Text = "陣形を選択してください"
        End If
    End Sub

    ''' <summary>
    ''' Resets and then restores the selection for the current formation. All member IDs and effects
    ''' are cleared and the base list's selection is released. Effects are reloaded first, then
    ''' members, so that RefreshSlot sees the restored effects when it computes each member's
    ''' adjustments.
    ''' </summary>
    Private Sub RefreshMember()
        Dim i As Integer
        Dim ig As LevelBlock
        Dim cSlot As ProgressBlock
        Dim wk As Integer
        Dim fFound As Boolean

        Call ReleaseSelectedSlots(GameLabels.SkillKind.Observation)

        '選択されていたメンバーを[空]に設定
        For i = 0 To iMemberID.Count - 1
            iMemberID(i) = 0
        Next i

        For i = 0 To 4
            iSelectFormation(i) = 0
        Next i

        If iExpeditionID > 0 Then
            '選択前の陣形効果を復元する
            For i = 0 To 4
                cSlot = Painter.Expedition.FindSearchSlot(iExpeditionID, i + 1)
                With cSlot
                    ' A search slot with Second > 0 supplies its Bonus as that slot's effect.
                    If .Second > 0 Then iSelectFormation(i) = .Bonus
                End With
            Next i

            'ベース取得
            ig = Painter.Expedition.GetCharacter(iExpeditionID)

            For i = 0 To 4
                ' For unlocked slots, the formation record's secondary value overrides what the
                ' search slot supplied. Locked slots keep the search slot value or 0.
                If Painter.Expedition.HasRequirement(iExpeditionID, i + 1) = False Then iSelectFormation(i) = ig.GetSecondaryValue(i)
            Next i

            '選択前のメンバーを復元する
            For i = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
                ' The formation's indexer gives the saved member for each position up to the tier.
                iMemberID(i) = ig(i)
                fFound = False

                ' The member is restored only if it appears among the 12 entries of the base list.
                ' That entry is then marked selected and redrawn with the position's adjustments.
                For wk = 0 To 11
                    If iMemberID(i) > 0 AndAlso _slotIds(wk) = iMemberID(i) Then
                        _slotSelected(wk) = True
                        RefreshSlot(wk, i + 1, GetIncreseValueMember(i + 1))
                        fFound = True
                        Exit For
                    End If
                Next

                ' A saved member no longer in the list leaves its position empty, which CheckValid
                ' then treats as incomplete.
                If fFound = False Then iMemberID(i) = 0

            Next i
        End If

    End Sub

    ''' <summary>
    ''' Syncs the five speed buttons with the stored speed for the current mode: Supplies for
    ''' Explore, Hammers for Register.
    ''' </summary>
    Private Sub ResetDisplaySpeed()
        Dim data As Integer
        Dim i As Integer

        data = 0
        Select Case opeExpedition
            Case GameLabels.ActionKind.Explore
                data = Painter.Expedition.Supplies
            Case GameLabels.ActionKind.Register
                data = Painter.Expedition.Hammers
        End Select

        ' Only values 0 to 4 change the states. Indexes below the value end up inactive, and the
        ' value and above end up active. For example, 2 leaves 0 and 1 inactive and 2, 3 and 4
        ' active, while 0 leaves all active. Other values keep the previous states.
        If data >= 0 AndAlso data < 5 Then
            If data > 0 Then
                For i = 0 To data
                    lblDisplaySpeed(i).IsActive = False
                Next
            End If
            ' This loop starts at data, so index data, which was set inactive just above, ends up
            ' active.
            For i = data To lblDisplaySpeed.Count - 1
                lblDisplaySpeed(i).IsActive = True
            Next
        End If

        ' All buttons are redrawn whether or not their state changed.
        For i = 0 To lblDisplaySpeed.Count - 1
            lblDisplaySpeed(i).RedrawOverlay()
        Next

    End Sub

    ''' <summary>
    ''' Entry point: iLine is the line or slot being filled and ExpType the mode. The base mode is
    ''' switched and the view reset before the target is resolved. Then the selection is restored,
    ''' the grid and summary are drawn, the speed buttons are synced, and the header is drawn last.
    ''' ExpType values other than Explore and Register leave the previous target fields in place.
    ''' </summary>
    Public Sub Open(ByVal iLine As Integer, ByVal ExpType As GameLabels.ActionKind)
        Select Case ExpType
            Case GameLabels.ActionKind.Explore
                Call SetMode(GameLabels.ProjectKind.Explore)
            Case GameLabels.ActionKind.Register
                Call SetMode(GameLabels.ProjectKind.Arena)
        End Select

        Call ResetView()

        iSelectLine = iLine
        opeExpedition = ExpType
        Select Case opeExpedition
            Case GameLabels.ActionKind.Explore
                ' Explore: the line maps to a maze, and the maze maps to its formation ID.
                iSelectMaze = Painter.Expedition.FindEquipmentId(iLine)
                iExpeditionID = Painter.Expedition.GetMemberRank(iSelectMaze)
            Case GameLabels.ActionKind.Register
                Dim cfBase As ExtendedCounters
                ' Register: the world slot gives the rank in Value7. The formation is read through
                ' the Expedition indexer by rank and MirrorRow of the current turn of year, the
                ' same pair that DrawExpeditionRank uses.
                cfBase = Painter.WorldState.FindSlot(iLine)

                iSelectRank = cfBase.Value7
                iExpeditionID = Painter.Expedition(iSelectRank, Painter.Expedition.MirrorRow(Painter.CompanyState.GetTurnOfYear()))
        End Select

        Dim iCount As Integer
        '
        For iCount = 0 To lblMember.Count - 1
            lblMember(iCount).RenderOverlay()
        Next

        For iCount = 0 To lblDisplaySpeed.Count - 1
            lblDisplaySpeed(iCount).RedrawOverlay()
        Next
        '
        Call RefreshMember()
        Call RefreshCanEXP()
        ' RefreshBasePos runs after RefreshMember so that the grid, the labels and CheckValid use
        ' the restored members and effects.
        Call RefreshBasePos()
        Call ResetDisplaySpeed()
        '
        Using Gra As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Display.Image)
            ' The header and the caption for the speed buttons are drawn only here; RefreshBasePos
            ' does not redraw them.
            CommonUtils.DrawText(Gra, "表示速度", Painter.MediumFont, New RectangleF(440, 580, 80, 30), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            Select Case opeExpedition
                Case GameLabels.ActionKind.Explore
                    Call DrawExpedition(Gra)
                Case GameLabels.ActionKind.Register
                    Call DrawExpeditionRank(Gra)
            End Select
        End Using
        Display.Refresh()
    End Sub

    ''' <summary>
    ''' Builds the party handed to the selection events, with one UnitRecord per position up to the
    ''' tier. Each unit gets stats adjusted by GetIncreseValueMember, status flags, gear skill
    ''' levels and ranking bonuses, then position data from the formation grid. Entries are keyed ID
    ''' followed by the member ID.
    ''' </summary>
    Private Function GetPartyMember() As Microsoft.VisualBasic.Collection
        Dim res As Microsoft.VisualBasic.Collection
        Dim i As Integer
        Dim clfor As Microsoft.VisualBasic.Collection
        Dim cMember As PlayerSave
        Dim cUnit As UnitRecord
        Dim cChara As CharacterRecord
        Dim cQuest As QuestRecord
        Dim cQuest2 As QuestRecord
        Dim [cType] As Integer
        Dim wk As Accumulator
        Dim clCells As Microsoft.VisualBasic.Collection
        Dim cfCell As FiveFieldRow
        Dim cOrder As UnitRecord
        Dim iOrder As Integer
        Dim iRow As Integer
        Dim iCol As Integer

        res = New Microsoft.VisualBasic.Collection()
        For i = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
            clfor = GetIncreseValueMember(i + 1)
            cMember = Painter.Finance.FindCharacter(iMemberID(i))

            ' MaxLevel holds the 1-based position and Level holds the member ID; the later grid
            ' pass matches units by MaxLevel. Hunger starts as the member's base accuracy.
            cUnit = New UnitRecord("王国見聞録Ⅲ")
            cChara = Painter.IslandCatalog.FindDialog(iMemberID(i))
            With cUnit
                .MaxLevel = i + 1
                .Hunger = Painter.Finance.GetBaseAccuracy(iMemberID(i))
                .Level = iMemberID(i)
                .Experience = cMember.Turns
                .Gold = cMember(9)
                .Rank = cChara.Stat19
            End With

            ' Stats 0 to 11 are copied from the save. Each is adjusted by the first Accumulator
            ' whose BaseValue equals the stat index numerically: positive values use ApplyMarkup
            ' and negative values use ApplyDiscount, as in DrawFormation.
            For cont As Integer = 0 To 11
                [cType] = cMember(cont)
                For Each wk In clfor
                    With wk
                        If .BaseValue = cont Then
                            If .CurrentValue > 0 Then
                                [cType] = GraphicsHelpers.ApplyMarkup([cType], .CurrentValue, .CurrentValue * 10, True)
                                Exit For
                            ' Reached only when CurrentValue is zero, in which case the stat stays
                            ' unadjusted.
                            ElseIf .CurrentValue >= 0 Then
                                Exit For
                            Else
                                [cType] = GraphicsHelpers.ApplyDiscount([cType], Math.Abs(.CurrentValue), Math.Abs(.CurrentValue) * 10, True)
                                Exit For
                            End If
                        End If
                    End With
                Next wk
                cUnit(cont) = [cType]
            Next cont

            ' The Accuracy adjustment also moves Hunger by three per point. For example, +4 adds
            ' 12 and -1 subtracts 3.
            For Each wk In clfor
                With wk
                    If .BaseValue = GameLabels.SkillKind.Accuracy Then
                        cUnit.Hunger += .CurrentValue * 3
                        Exit For
                    End If
                End With
            Next wk
            '
            For BonusCont As Integer = 0 To 6
                ' Seven flags, one per StatusAilment value 0 to 6, copied from the member's
                ' current state.
                cUnit.SetFlag(BonusCont, Painter.Finance.HasStatusEffect(iMemberID(i), CType(BonusCont, GameLabels.StatusAilment)))
            Next BonusCont

            ' There are three gear slots. A positive limit from the save also gets a skill level
            ' computed from the member ID and that limit; a zero limit leaves the bonus unset.
            For GearCont As Integer = 0 To 2
                cUnit.SetLimit(GearCont, cMember.GetBonus(GearCont))
                If cUnit.GetLimit(GearCont) > 0 Then
                    cUnit.SetBonus(GearCont, Painter.Finance.GetSkillLevel(cUnit.Level, cUnit.GetLimit(GearCont)))
                End If
            Next GearCont

            'ランキングボーナス
            With cMember
                ' Ranking bonuses: a save Level above 0 adds that boss record's Reward to Attack,
                ' and a Rank above 0 adds its Reward to Defense.
                If .Level > 0 Then
                    cQuest = Painter.IslandCatalog.FindBoss(.Level)
                    cUnit(GameLabels.SkillKind.Attack) += cQuest.Reward
                End If
                If .Rank > 0 Then
                    cQuest2 = Painter.IslandCatalog.FindBoss(.Rank)
                    cUnit(GameLabels.SkillKind.Defense) += cQuest2.Reward
                End If
            End With

            ' Collection.Add throws on a duplicate key, so each member ID may appear at only one
            ' position.
            res.Add(cUnit, "ID" & cUnit.Level)
        Next i

        '陣形上の並び順と位置を設定する
        clCells = Painter.IslandCatalog.SkillList()
        ' Positions are ordered by scanning the 5×5 grid row by row, left to right. Each cell of
        ' this formation gets the next order number, and the unit at that position also receives
        ' its column (Charm), its row (Wisdom) and Constitution 1. For example, position 3 at row
        ' 0 and position 1 at row 1 get orders 0 and 1.
        iOrder = 0
        For iRow = 0 To 4
            For iCol = 0 To 4
                For Each cfCell In clCells
                    With cfCell
                        If .Fifth = iRow AndAlso .Fourth = iCol AndAlso .Second = iExpeditionID Then
                            For Each cOrder In res
                                If cOrder.MaxLevel = .Third Then
                                    cOrder.Fatigue = iOrder
                                    cOrder.Charm = .Fourth
                                    cOrder.Wisdom = .Fifth
                                    cOrder.Constitution = 1
                                    Exit For
                                End If
                            Next cOrder
                            ' The counter advances for every cell of the formation, even when no
                            ' unit holds that position.
                            iOrder += 1
                            Exit For
                        End If
                    End With
                Next cfCell
            Next iCol
        Next iRow

        Return res
    End Function

    ''' <summary>
    ''' Confirms the formation on the inherited Executed event. Member IDs and unlocked effects go
    ''' into the formation's LevelBlock. Expedition stats are then built from the formation record
    ''' and the selected effects. Finally, energy and gold are charged and the mode's event is
    ''' raised with those stats and the party from GetPartyMember.
    ''' </summary>
    Private Sub SetExpStatus() Handles MyBase.Executed
        Dim cEX As CharacterStats
        Dim ig As LevelBlock = Painter.Expedition.GetCharacter(iExpeditionID)
        Dim cgl As FourteenFieldRecord = Painter.IslandCatalog.FindItem(iExpeditionID)
        Dim i As Integer
        Dim iEffect As CharacterId
        Dim cfEffect As IntStringIntRecord
        Dim cProgress As ResourceBlock
        Dim cStatus As SextetStatus
        '
        For i = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
            ' Members and unlocked effects are written into the level block before AddHealth.
            ' Locked slots keep whatever they already held.
            ig(i) = iMemberID(i)
        Next

        '陣形効果は確定時に発動可否を決定する
        For i = 0 To 4
            ' HasRequirement decides, at confirmation time, which slots take the new effects;
            ' locked slots are not written.
            If Painter.Expedition.HasRequirement(iExpeditionID, i + 1) = False Then
                ig.SetSecondaryValue(i, iSelectFormation(i))
            End If
        Next
        '
        ig.AddHealth(1)

        Dim expName As String = "王国見聞録Ⅲ"
        ' Base stats: Health carries the formation ID and Mana its value. Strength is Value9 + 3,
        ' Intellect Value11 + 5 and Agility Value10. Vitality and Defense start at 10 and
        ' Resistance at 0.
        cEX = New CharacterStats(expName)
        With cEX
            .Health = iExpeditionID
            .Mana = Painter.Expedition.GetCharacterValue(iExpeditionID)
            .Strength = cgl.Value9 + 3
            .Intellect = cgl.Value11 + 5
            .Agility = cgl.Value10
            .Resistance = 0
            .Vitality = 10
            .Defense = 10
        End With
        '
        '陣形効果の反映
        For i = 0 To 4
            ' Here the effect's CharacterId comes from Value1 of its catalog record. Effects add
            ' or subtract fixed amounts; for example, DefenseUp and DefenseDownLarge together give
            ' 10 + 2 - 5 = 7 Defense.
            If iSelectFormation(i) > 0 Then
                cfEffect = Painter.IslandCatalog.FindMonster(iSelectFormation(i))
                iEffect = CType(cfEffect.Value1, CharacterId)
                Select Case iEffect
                    Case CharacterId.DefenseUp
                        cEX.Defense += 2
                    Case CharacterId.DefenseUpLarge
                        cEX.Defense += 5
                    Case CharacterId.DefenseDown
                        cEX.Defense -= 2
                    Case CharacterId.DefenseDownLarge
                        cEX.Defense -= 5
                    Case CharacterId.VitalityUp
                        cEX.Vitality += 2
                    Case CharacterId.VitalityUpLarge
                        cEX.Vitality += 5
                    Case CharacterId.VitalityDown
                        cEX.Vitality -= 2
                    Case CharacterId.VitalityDownLarge
                        cEX.Vitality -= 5
                    Case CharacterId.IntellectUp
                        cEX.Intellect += 1
                    Case CharacterId.IntellectUpLarge
                        cEX.Intellect += 3
                    Case CharacterId.IntellectDown
                        cEX.Intellect -= 1
                    Case CharacterId.IntellectDownLarge
                        cEX.Intellect -= 3
                    Case CharacterId.ResistanceUp
                        cEX.Resistance += 1
                    Case CharacterId.ResistanceUpLarge
                        cEX.Resistance += 2
                End Select
            End If
        Next i

        ' The energy spent is GetSlotBonus of the formation record's Value2.
        Painter.CompanyState.SpendEnergy(Painter.Finance.GetSlotBonus(cgl.Value2))
        Select Case opeExpedition
            Case GameLabels.ActionKind.Explore
                ' Explore stores the formation ID as the maze progress Duration, removes the maze
                ' fee from gold and raises MazeSelected with the maze ID.
                cProgress = Painter.Expedition.GetExplorer(iSelectMaze)
                With cProgress
                    .Duration = iExpeditionID
                End With

                Painter.CompanyState.RemoveGold(Painter.Expedition.CalcUpgradeCost(iSelectMaze), True)
                RaiseEvent MazeSelected(iSelectMaze, cEX, GetPartyMember())
            Case GameLabels.ActionKind.Register
                ' Register stores the formation ID in the rank plot's Sixth field, sets
                ' AutoExplore, removes the rank fee and raises RankSelected with the rank.
                cStatus = Painter.Expedition.GetPlot(iSelectRank, Painter.Expedition.MirrorRow(Painter.CompanyState.GetTurnOfYear()))
                cStatus.Sixth = iExpeditionID

                Painter.Expedition.AutoExplore = True
                Painter.CompanyState.RemoveGold(Painter.Expedition.GetPriceTier(iSelectRank), True)

                RaiseEvent RankSelected(iSelectRank, cEX, GetPartyMember())

        End Select

        ' The screen is hidden after either event has been raised.
        Display.Visible = False

    End Sub

    ''' <summary>
    ''' Handles the inherited SelectionChanging event before a list member is toggled. MemberIndex
    ''' is the member ID, and fSetFormation is true for an addition. Setting fCancel rejects the
    ''' change; fDefault is cleared when the member has been placed here.
    ''' </summary>
    Private Sub PartyMemberLineSelect(ByVal MemberIndex As Integer, ByVal fSetFormation As Boolean, ByRef fCancel As Boolean, ByRef fDefault As Boolean) Handles MyBase.SelectionChanging
        Dim i As Integer
        Dim iAheadSelect As Integer
        Dim fFill As Boolean

        ' Without a formation, nothing can be added or removed.
        If iExpeditionID = 0 Then
            fCancel = True
        Else
            '追加なのか削除なのか判定する
            If fSetFormation = False Then
                ' Removal clears the first position holding that member. A member not in the party
                ' changes nothing.
                For i = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
                    If iMemberID(i) = MemberIndex Then
                        iMemberID(i) = 0
                        Exit For
                    End If
                Next i
            Else
                iAheadSelect = 0
                fFill = False
                ' An addition takes the first empty position within the tier. For example, with
                ' tier 3 and members [5, 0, 7], the new member goes to index 1.
                For i = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
                    If iMemberID(i) = 0 Then
                        iAheadSelect = i
                        fFill = True
                        Exit For
                    End If
                Next i

                '空いていない場合はキャンセル扱いにする
                If fFill = False AndAlso fSetFormation <> False Then
                    ' All positions are filled, so the addition is cancelled.
                    fCancel = True
                Else
                    '追加する
                    iMemberID(iAheadSelect) = MemberIndex
                    fDefault = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' After a list entry changes, a newly selected member is redrawn with the adjustments of the
    ''' position it took. The grid and the validity state are then refreshed.
    ''' </summary>
    Private Sub PartyMemberLineChanged(ByVal SlotIndex As Integer) Handles MyBase.SelectionChanged
        Dim i As Integer

        If _slotSelected(SlotIndex) Then
            For i = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
                If iMemberID(i) = _slotIds(SlotIndex) Then
                    RefreshSlot(SlotIndex, i + 1, GetIncreseValueMember(i + 1))
                    Exit For
                End If
            Next i
        End If

        Call RefreshBasePos()
    End Sub

#End Region

#Region "再定義関数"

    ''' <summary>
    ''' Creates the formation selector, the selector label at (20,140), five effect labels stacked
    ''' 24 pixels apart to its right, and five speed buttons in a row at y 580. Each label's and
    ''' button's Tag holds its index for the click handlers.
    ''' </summary>
    Public Sub New(ByVal picImage As PictureBox)
        '初期設定
        MyBase.New(picImage, GameLabels.ProjectKind.Explore, clThisWindowName, False, True)

        fSelectLine = New FormationPanel2(Display)
        lblSelectLine = New HoverPictureBox(Display)

        Dim XCount As Integer

        With lblSelectLine
            .Location = New Point(20, 140)
            .ImageSize = New Size(220, 25)
            .TextFont = Painter.MediumFont
            .TextColor = Color.White
            .BorderColor = Color.White
        End With
        '
        For XCount = 0 To lblMember.Count - 1
            lblMember(XCount) = New HoverPictureBox(Display)
            With lblMember(XCount)
                '
                .Location = New Point(260, lblSelectLine.Top + (XCount * 24))
                .ImageSize = New Size(160, 22)
                .TextFont = Painter.MediumFont
                .BorderColor = Color.Aqua
                ' Placeholder text, shown until RefreshBasePos sets 未選択 or an effect name.
                .Text = "全体効果" & (XCount + 1)
                .Tag = XCount
                AddHandler .MouseClick, AddressOf lblMember_Click
                '
            End With
        Next XCount
        '
        For XCount = 0 To lblDisplaySpeed.Count - 1
            lblDisplaySpeed(XCount) = New OverlayPictureBox(Display)
            With lblDisplaySpeed(XCount)
                .Location = New Point(520 + (XCount * 24), 580)
                .CanvasSize = New Size(20, 30)
                .Visible = True
                .Tag = XCount
                ' Each button shows its own 20-pixel-wide strip of the shared speed images; for
                ' example, button 3 uses the strip starting at x 60.
                .Offset = New Point(XCount * 20, 0)
                .SetMainImage(Painter.ImageStore.GetBitmap("表示速度"))
                .SetHoverImage(Painter.ImageStore.GetBitmap("表示速度2"))
                .SetBackImage(Painter.ImageStore.GetBitmap("表示速度3"))
                AddHandler .MouseClick, AddressOf lblSpeed_Click
                '
            End With
        Next XCount
        '
    End Sub

#End Region

#Region "イベント関数"

    ''' <summary>
    ''' The clicked button's Tag (0 to 4) becomes the stored speed for the current mode, and the
    ''' buttons are then resynced.
    ''' </summary>
    Private Sub lblSpeed_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim r As Integer
        r = CInt(CType(sender, Global.System.Windows.Forms.PictureBox).Tag)

        Select Case opeExpedition
            Case GameLabels.ActionKind.Explore
                Painter.Expedition.Supplies = r
            Case GameLabels.ActionKind.Register
                Painter.Expedition.Hammers = r
        End Select

        Call ResetDisplaySpeed()

    End Sub

    ''' <summary>
    ''' Lets the user choose the effect for one slot. It only acts when a formation is chosen and
    ''' the slot is unlocked. The options come from BuildGateOptions, given the current selections
    ''' and the slot index.
    ''' </summary>
    Private Sub lblMember_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim r As Integer
        r = CInt(CType(sender, Global.System.Windows.Forms.PictureBox).Tag)

        If iExpeditionID > 0 AndAlso lblMember(r).HoverEnabled Then
            Dim wk As ArrayList = Painter.Expedition.BuildGateOptions(iExpeditionID, iSelectFormation, r)
            Dim value As String = ""

            ' PromptChoiceList returns true on confirmation and places the chosen ID in value as
            ' text.
            If PromptChoiceList("陣形効果を選択してください", wk, "陣形効果", value, Nothing, "") Then
                iSelectFormation(r) = CInt(value)
                Call RefreshBasePos()

                ' Slot effects apply to every position, so all placed members are redrawn with
                ' fresh adjustments. Each member's list entry is found through IndexOfSlot.
                For i As Integer = 0 To Painter.Expedition.GetLocationTier(iExpeditionID) - 1
                    If iMemberID(i) > 0 Then
                        Call RefreshSlot(IndexOfSlot(iMemberID(i)), i + 1, GetIncreseValueMember(i + 1))
                    End If
                Next i
            End If
        End If

    End Sub

    ''' <summary>
    ''' A new formation has come from the selector. Members and effects are reset to what was saved
    ''' for it, then the label and the grid are redrawn.
    ''' </summary>
    Private Sub SelectLine_DecisionMade(ByVal Selected As Integer) Handles fSelectLine.DecisionMade
        iExpeditionID = Selected
        Call RefreshMember()

        Call RefreshCanEXP()
        Call RefreshBasePos()

    End Sub

    Private Sub lblSelectLine_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblSelectLine.MouseClick
        '
        If opeExpedition = GameLabels.ActionKind.Explore Then
            ' Explore offers formations for the maze size (Value3), and Register offers them for
            ' MirrorRow of the current turn. The third argument is True only for Register.
            Dim cfMaze As TenFieldRecord
            cfMaze = Painter.IslandCatalog.FindCharacter(iSelectMaze)
            Call fSelectLine.ShowFormation(cfMaze.Value3, iExpeditionID, False)
        ElseIf opeExpedition = GameLabels.ActionKind.Register Then
            Dim cfty As ExtendedCounters
            cfty = Painter.WorldState.FindSlot(iSelectLine)
            Call fSelectLine.ShowFormation(Painter.Expedition.MirrorRow(Painter.CompanyState.GetTurnOfYear()), iExpeditionID, True)
        End If
        '
    End Sub

#End Region

    ''' <summary>
    ''' clMember is the collection from GetPartyMember, and cExpedition holds the stats built in
    ''' SetExpStatus.
    ''' </summary>
    Public Delegate Sub MazeSelectedHandler(ByVal MazeID As Integer, ByVal cExpedition As CharacterStats, ByVal clMember As Microsoft.VisualBasic.Collection)
    Public Delegate Sub RankSelectedHandler(ByVal Rank As Integer, ByVal cExpedition As CharacterStats, ByVal clMember As Microsoft.VisualBasic.Collection)

End Class
