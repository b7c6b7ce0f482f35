' Computes the trading economy for one board and keeps its per-item records. The shared
' collections are StockEntries (FlagCounters keyed "ID" & Value1), ResourceEntries
' (ProfileCounters read through GetCounters), _plots (ExtendedCounters) and ItemEntries
' (PlayerStats written by ResetLoot and read by GetLootEntry). CalculateSalePrice multiplies a
' catalog base value by guild, markup, distance and climate factors. ApplyRankRewards raises a
' rank and grants threshold rewards, then calls CollectUnlockedItems, whose ids AddUnlockMessages
' turns into text lines. ApplyInvestment charges gold, raises an investment level by the
' session-driven GetInvestmentCount and pays a ticket for each multiple of 5 it passes.
Imports System.Math

Partial Public Class BountyBoard

    '*******************************************************************************
    '売却金額を計算する
    '*******************************************************************************
    Public Function CalculateSalePrice(ByVal syid As Integer, ByVal tokkouid As Integer, ByVal soukouid As Integer) As Integer

        ' Running price; each factor below is applied with Fix, so fractions are truncated after
        ' every step rather than once at the end.
        Dim tanka As Integer = 0
        Dim flg1 As Boolean = False



        ' The catalog record for syid supplies the base value (Vitality) and the category (Speed)
        ' that the guild and climate checks compare against.
        Dim jyo As ProfileRecord = Painter.IslandCatalog.FindEnemy(syid)


        Dim ranc As Integer = 0
        tanka = jyo.Vitality


        '商業施設を取得する
        Dim frls As Collection = Painter.IslandCatalog.GuildList()

        '商業施設による加算を行なう
        Dim add1 As Double = 1.0
        ' When both facility ids are equal, the price is the plain Vitality and none of the
        ' factors below are applied.
        If tokkouid = soukouid Then
            tanka = jyo.Vitality
        Else

            '投資Lvを加算
            For Each frl As FourIntSetRecord In frls
                With frl
                    ' Only the first guild record for this facility and this category counts. Its
                    ' Value4 gives tLv = 6 - Value4, so a lower Value4 gives a larger multiplier.
                    If .Value2 = tokkouid Then
                        If .Value3 = jyo.Speed Then
                            Dim tLv As Integer = 6 - .Value4
                            ' Worked example: Value4 4 gives tLv 2 and add1 = 1.5 + 1.4 = 2.9, so
                            ' a base of 100 becomes 290. Value4 6 gives 1.5.
                            add1 = 1.5 + 0.7 * tLv
                            tanka = Fix(tanka * add1)
                            ' Both branches leave the loop, so only one guild record is ever
                            ' applied.
                            If flg1 = False Then Exit For
                            Exit For
                        End If
                    End If
                End With
            Next

            '詩人による加算
            For Each shic As FlagCounters In StockEntries
                With shic
                    ' Only the first stock entry for this item applies a markup.
                    If .Value1 = syid Then
                        '売却金額を吊り上げる
                        ranc = .Value2 \ 100
                        ' ranc is Value2 in whole hundreds, capped at 9. For example, Value2 450
                        ' gives ranc 4 and passes 4 and 40 to ApplyMarkup.
                        If ranc > 9 Then ranc = 9
                        tanka = GraphicsHelpers.ApplyMarkup(tanka, ranc, ranc * 10, True)
                        If flg1 = False Then Exit For
                        Exit For

                    End If
                End With
            Next

            '生産者・消費者の距離によって単価が変動！
            Dim kyori As Integer = Me.GetDistance(tokkouid, soukouid)
            ' The factor is 1 + distance² / 12,500,000. For example, a distance of 1000 gives
            ' 1,000,000 / 500,000 = 2, then 1 + 2/25 = 1.08, so 290 becomes 313.
            Dim raim As Long = kyori ^ 2
            Dim ditu As Double = raim / 500000
            Dim soushou As Double = 1 + (ditu / 25)
            tanka = Fix(tanka * soushou)

            Dim radder As Double = 1
            ' The climate rank picks the base multiplier. Any rank not listed keeps 1.0.
            Select Case Painter.CompanyState.Climate
                Case GameLabels.QualityRank.Bad : radder = 0.85
                Case GameLabels.QualityRank.Highest : radder = 2.0
                Case GameLabels.QualityRank.Good : radder = 1.4
                Case GameLabels.QualityRank.Normal : radder = 1.0
                Case GameLabels.QualityRank.Lowest : radder = 0.6
            End Select
            ' When the item's category equals this board's Health value, 0.8 - Morale/10 is added.
            ' For example, Morale 3 adds 0.5, so Good climate becomes 1.9. Morale above 8 makes
            ' the addition negative.
            If jyo.Speed = Me.Health Then
                radder += 0.8 - (Me.Morale / 10)
            End If

            tanka = Fix(tanka * radder)
        End If

        ' The result is not clamped, so a negative Morale term or a low climate rank can only
        ' shrink it. It never raises it past the products above.
        Return tanka

    End Function

    ''' <summary>
    ''' Adds rank to an item's reached rank and grants every permanent reward threshold reached that
    ''' has not been claimed yet. Each grant adds 1 capacity for the item's Attack tag, adds 1
    ''' energy for ActionPower, adds one skill point to skillpoints and collects newly unlocked
    ''' items into gitems.
    ''' </summary>
    Public Sub ApplyRankRewards(ByVal ansid As Integer, ByVal rank As Integer, ByRef skillpoints As Collection, ByRef gitems As Collection)
        Dim msyo As Boolean = False
        ' Reward thresholds. The FlagCounters indexer shni(i) records whether threshold i has been
        ' claimed, so each one pays out once per item.
        Dim ranks() As Integer = {1, 150, 450}
        For Each shni As FlagCounters In StockEntries
            With shni
                ' Only the first stock entry for ansid is updated. The Exit For below stops the
                ' search after it.
                If .Value1 = ansid Then
                    msyo = True
                    '到達ランクを設定する
                    .AddToValue2(rank)
                    '永久特典が到達したら、獲得する
                    For i As Integer = 0 To ranks.Count - 1
                        ' Several thresholds can be crossed in one call. For example, going from
                        ' 100 to 500 claims both 150 and 450, granting capacity, skill point and
                        ' unlock collection twice.
                        If shni(i) = False AndAlso _
                            .Value2 >= ranks(i) Then

                            '特典を獲得する
                            shni(i) = True
                            Dim jyu As ProfileRecord = Painter.IslandCatalog.FindEnemy(.Value1)
                            Dim sei As GameLabels.TagKind = jyu.Attack
                            '仙女キャラ全員ボーナス
                            Painter.CompanyState.AddCapacity(jyu.Attack, 1)
                            If sei = GameLabels.TagKind.ActionPower Then
                                Painter.CompanyState.AddEnergy(1)
                            End If

                            'スキルポイント獲得
                            Dim sppp As Boolean = False
                            ' Skill points are kept as one Tally per Attack tag. An existing tally
                            ' is incremented; otherwise a new one starts at 1.
                            For Each srd As Tally In skillpoints
                                If srd.FirstTotal = jyu.Attack Then
                                    srd.AddToSecondTotal(1)
                                    sppp = True
                                    Exit For
                                End If
                            Next
                            If sppp = False Then
                                Dim ssip As New Tally
                                ssip.FirstTotal = jyu.Attack
                                ssip.SecondTotal = 1
                                skillpoints.Add(ssip)
                            End If

                            '買物などの特典追加
                            Call Me.CollectUnlockedItems(gitems)

                        End If
                    Next

                    Exit For
                End If
            End With
        Next

        ' No stock entry existed yet, so a new one is created with the rank as its starting value
        ' and put through the same threshold checks.
        If msyo = False Then

            '到達ランクを設定する
            Dim tyai As New FlagCounters("王国見聞録Ⅲ")
            tyai.Value1 = ansid
            tyai.Value2 = rank

            ' The key follows the "ID" & Value1 form that the other lookups of StockEntries
            ' expect.
            StockEntries.Add(tyai, "ID" & tyai.Value1)

            '永久特典
            With tyai
                ' A first rank of 1 or more always claims threshold 0 here. A rank of 450 claims
                ' all three at once.
                For i As Integer = 0 To ranks.Count - 1
                    If tyai(i) = False AndAlso _
                        .Value2 >= ranks(i) Then

                        '特典を獲得する
                        tyai(i) = True
                        Dim jyu As ProfileRecord = Painter.IslandCatalog.FindEnemy(.Value1)
                        Dim sei As GameLabels.TagKind = jyu.Attack
                        '仙女キャラ全員ボーナス
                        Painter.CompanyState.AddCapacity(jyu.Attack, 1)
                        If sei = GameLabels.TagKind.ActionPower Then
                            Painter.CompanyState.AddEnergy(1)
                        End If

                        'スキルポイント獲得
                        Dim sppp As Boolean = False
                        For Each srd As Tally In skillpoints
                            If srd.FirstTotal = jyu.Attack Then
                                srd.AddToSecondTotal(1)
                                sppp = True
                                Exit For
                            End If
                        Next
                        If sppp = False Then
                            Dim ssip As New Tally
                            ssip.FirstTotal = jyu.Attack
                            ssip.SecondTotal = 1
                            skillpoints.Add(ssip)
                        End If

                        '買物などの特典追加
                        Call Me.CollectUnlockedItems(gitems)

                    End If
                Next
            End With

        End If
    End Sub

    ''' <summary>
    ''' Adds the id of each catalog item that is not yet unlocked and whose GetCapacity(Speed) reaches its
    ''' Defense. It also sets that item's Flag1, so the same item is reported by one call only.
    ''' </summary>
    Public Sub CollectUnlockedItems(ByRef nyusyokks As Collection)
        Dim nyusyokkl As Collection = Painter.IslandCatalog.EnemyList()
        For Each kik As ProfileRecord In nyusyokkl
            With kik
                ' Items already flagged are skipped. This is what keeps an item from being
                ' reported twice across calls.
                If Me.IsUnlocked(.RecordId) = False Then
                    ' An item unlocks when the company's capacity for its category (Speed) reaches
                    ' the item's Defense value.
                    If Painter.CompanyState.GetCapacity(.Speed) >= .Defense Then
                        nyusyokks.Add(.RecordId)

                        Dim dno As Boolean = False
                        ' Reuses the first stock entry for the item if one exists, so its
                        ' accumulated Value2 rank is kept.
                        For Each yuj As FlagCounters In StockEntries

                            If yuj.Value1 = .RecordId Then
                                dno = True
                                yuj.Flag1 = True
                                Exit For
                            End If
                        Next
                        ' With no entry yet, a fresh one is added carrying only the id and the
                        ' unlocked flag, and its rank starts from the default.
                        If dno = False Then
                            Dim yuj As New FlagCounters("王国見聞録Ⅲ")

                            yuj.Value1 = .RecordId
                            yuj.Flag1 = True

                            StockEntries.Add(yuj, "ID" & yuj.Value1)
                        End If

                    End If
                End If
            End With

        Next

    End Sub

    ''' <summary>
    ''' Turns unlocked item ids, as gathered by CollectUnlockedItems, into TextLine rows appended to
    ''' nyusyokks. An empty list adds nothing, not even the header line.
    ''' </summary>
    Public Sub AddUnlockMessages(ByRef nyujapi As Collection, ByRef nyusyokks As Collection)
        If nyujapi.Count > 0 Then
            Dim ad As New GraphicsHelpers.TextLine("以下の交易品が生産できるようになりました", 0, 0, 300, 20)
            nyusyokks.Add(ad)

            For Each nyu As Integer In nyujapi
                Dim jyo As ProfileRecord = Painter.IslandCatalog.FindEnemy(nyu)
                ' The item's Charm selects the facility stage record whose Label and Level
                ' (facility type) are shown. The item's Luck is printed as the minimum facility
                ' level.
                Dim syo As CharacterRecord2 = Painter.IslandCatalog.FindStage(jyo.Charm)
                Dim tategata As GameLabels.FacilityType = syo.Level

                ad = New GraphicsHelpers.TextLine("<color 00ffff>" & jyo.Label _
                    & "</color> 生産施設:" & syo.Label & " Lv" & CStr(jyo.Luck) & "以上", 0, 0, 300, 20)
                nyusyokks.Add(ad)


                ' Mine items also get one "discovered at" line for each weapon-list record whose
                ' Endurance matches the item id, so several sites can each add a line.
                If tategata = GameLabels.FacilityType.Mine Then
                    Dim dls As Collection = Painter.IslandCatalog.WeaponList()

                    For Each fna As UnitRecord2 In dls
                        If fna.Endurance = jyo.RecordId Then
                            '発見された
                            ad = New GraphicsHelpers.TextLine("<color 00ffff>" & fna.UnitName & "</color>で" & jyo.Label & "が発見されました", 0, 0, 300, 20)
                            nyusyokks.Add(ad)
                        End If
                    Next

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the Flag1 of the first stock entry whose Value1 matches. An item with no entry
    ''' counts as not unlocked.
    ''' </summary>
    Public Function IsUnlocked(ByVal itemid As Integer) As Boolean
        Dim hensu As Boolean = False

        For Each yu As FlagCounters In StockEntries
            If yu.Value1 = itemid Then
                hensu = yu.Flag1
                Exit For
            End If
        Next

        Return hensu

    End Function


    '*******************************************************************************
    'データのセット
    '*******************************************************************************
    Public Sub SubtractSlotValue(ByVal seijyo As Integer, ByVal sei As Integer)

        ' Subtracts sei from Value14 of the slot that FindSlot returns for seijyo.
        Dim pers As ExtendedCounters = Me.FindSlot(seijyo)
        pers.SubtractFromValue14(sei)
    End Sub

    '*******************************************************************************
    '商品の生産効率を計算する
    '*******************************************************************************
    Public Function CalculateProductionEfficiency(ByVal syokkid As Integer, ByVal kojid As Integer, ByVal muluse As Integer) As Integer

        ' Efficiency starts at 10 before the guild, usage and item penalties are applied.
        Dim result As Integer = 10

        Dim fd As ProfileCounters = Me.GetCounters(syokkid)

        Dim elk As ProfileRecord = Painter.IslandCatalog.FindEnemy(kojid)
        Dim frls As Collection = Painter.IslandCatalog.GuildList()
        ' Left at 1 when no guild record matches, which still adds 5 below.
        Dim spow As Double = 1
        For Each frl As FourIntSetRecord In frls
            With frl
                If .Value2 = syokkid Then
                    If .Value3 = elk.Speed Then
                        ' The first guild record for this facility and the item's category sets
                        ' spow to Value4 × muluse. With muluse 0 this is 0 and adds nothing.
                        spow = .Value4 * muluse
                        Exit For

                    End If
                End If
            End With
        Next

        If spow > 0 Then
            result += CInt(spow * 5)
        End If
        If muluse > 0 Then
            result += (muluse * 4)
        End If

        ' Item penalty of Wisdom×4 + Luck×3 + Stamina. Worked example: Value4 3 and muluse 2 give
        ' 10 + 30 + 8 = 48, then Wisdom 2, Luck 1 and Stamina 5 subtract 16 for 32.
        result -= (elk.Wisdom * 4) + (elk.Luck * 3) + elk.Stamina

        ' With positive usage the result never drops below muluse × 4. With muluse 0 there is no
        ' floor and the result can be negative.
        If muluse > 0 Then
            If result < (muluse * 4) Then result = muluse * 4
        End If


        Return result

    End Function

    '****************************************************************************
    '生産施設を持っている数を取得する
    '****************************************************************************
    Public Function CountProductionFacilities() As Integer
        ' Counts stock entries whose catalog record is in the production-facility category
        ' (GameLabels.ItemCategory.生産施設), whether or not they are unlocked.
        Dim ans As Integer = 0
        For Each yu As FlagCounters In StockEntries
            With yu

                Dim elk As ProfileRecord = Painter.IslandCatalog.FindEnemy(.Value1)
                Dim tat As GameLabels.ItemCategory = elk.Rank
                If tat = GameLabels.ItemCategory.生産施設 Then
                    ans += 1
                End If

            End With
        Next

        Return ans
    End Function

    '***************************************************************************
    '誰かが商人をやっているかどうか
    '***************************************************************************
    Public Function CountMerchants(ByVal syokkid As Integer) As Integer

        Dim result As Integer = 0

        ' A plot counts when it belongs to syokkid, has Flag1 set and has a stage (Value5 > 0),
        ' and then either Value7 is 0, or Value11 or Value12 is positive. A plot with Value7 set
        ' and both of those zero is treated as empty and skipped.
        For Each ps As ExtendedCounters In _plots
            With ps
                If .Value2 = syokkid Then
                    If .Flag1 = True Then
                        If .Value5 > 0 Then
                            If .Value7 = 0 Then
                                '講義中
                                result += 1
                            Else
                                If .Value11 > 0 Then
                                    '交易所
                                    result += 1
                                Else
                                    If .Value12 > 0 Then
                                        '令嬢
                                        result += 1
                                    Else
                                        '帳簿=空き
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next

        Return result
    End Function


    '****************************************************************************
    '誰かが営業をやっているかどうか
    '****************************************************************************
    Public Function CountSales(ByVal syokkid As Integer) As Integer

        Dim result As Integer = 0

        ' Counts plots of this facility with Flag1, a stage, and both Value7 and Value9 positive.
        For Each ps As ExtendedCounters In _plots
            With ps
                If .Value2 = syokkid Then
                    If .Flag1 = True Then

                        If .Value5 > 0 Then
                            If .Value7 > 0 Then
                                If .Value9 > 0 Then

                                    result += 1

                                End If
                            End If
                        End If

                    End If
                End If
            End With
        Next


        Return result

    End Function


    '********************************************************************************
    'ランクの高い対象が誰かを取得する
    '********************************************************************************
    Public Function GetRankedTargets(ByVal syid As Integer) As Collection
        Dim ranks As New Collection


        ' Lists, as PairStats of stage id (Value5) and Value7, each staged plot of syid whose
        ' stage type is one of the eight types below.
        For Each ps As ExtendedCounters In _plots
            With ps
                If .Value2 = syid Then
                    If .Value5 > 0 Then

                        Dim jyu As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
                        Dim tat As GameLabels.FacilityType = jyu.Level
                        ' The listed types have empty arms and fall through to the add below. Any
                        ' other type, such as Tavern or AntiqueShop, jumps to morou and adds
                        ' nothing.
                        Select Case tat
                            Case GameLabels.FacilityType.Factory
                            Case GameLabels.FacilityType.Bank
                            Case GameLabels.FacilityType.Workshop
                            Case GameLabels.FacilityType.Arena
                            Case GameLabels.FacilityType.Government
                            Case GameLabels.FacilityType.Market
                            Case GameLabels.FacilityType.Labyrinth
                            Case GameLabels.FacilityType.Farm
                            Case Else
                                GoTo morou


                        End Select

                        Dim nr As New PairStats("王国見聞録Ⅲ")
                        nr.LeftValue = .Value5
                        nr.RightValue = .Value7
                        ranks.Add(nr)

                    End If
                End If
' Jump target at the end of the With body, so skipped plots go straight to the next iteration.
morou:
            End With

        Next

        Return ranks
    End Function


    '**************************************************************************
    '令嬢を入れたり帳簿において置いたりできるか否か
    '**************************************************************************
    Public Function CanPlace(ByVal kojid As Integer, Optional ByVal reigif As Boolean = False) As Boolean
        ' Eight facility types always allow placement. Bank and Government allow it only when
        ' reigif is True. Every other type returns False.
        Dim ans As Boolean = False

        Dim elk As CharacterRecord2 = Painter.IslandCatalog.FindStage(kojid)
        Dim tat As GameLabels.FacilityType = elk.Level
        Select Case tat
            Case GameLabels.FacilityType.Tavern, GameLabels.FacilityType.Factory, GameLabels.FacilityType.Workshop, _
                GameLabels.FacilityType.Arena, GameLabels.FacilityType.Market, GameLabels.FacilityType.Labyrinth, _
                GameLabels.FacilityType.Farm, GameLabels.FacilityType.AntiqueShop
                ans = True
            Case GameLabels.FacilityType.Bank, GameLabels.FacilityType.Government
                If reigif = True Then ans = True
        End Select

        Return ans
    End Function


    '******************************************************************************
    '投資を実施して結果の文章を返す
    '******************************************************************************
    Public Function ApplyInvestment(ByVal syid As Integer) As String

        Dim resu As String

        ' GetCounters returns a blank ProfileCounters when syid has no entry, so the level changes
        ' below would not be stored.
        Dim ps As ProfileCounters = Me.GetCounters(syid)
        Dim elk As UnitRecord2 = Painter.IslandCatalog.FindWeapon(syid)

        ' The amount passed to RemoveGold is computed for CompanyState.CurrentIsland, not for syid.
        Painter.CompanyState.RemoveGold(Painter.WorldState.GetMonthlyInvestment(Painter.CompanyState.CurrentIsland), True)

        ' The level before AddToValue3 is kept here, and the loop below counts upward from it.
        Dim oildle As Integer = ps.Value3
        ' The level rises by the investment count and Value4 by four times that, matching the
        ' "+count" and "+count×4" in the message. GetInvestmentCount rereads the session each time
        ' it is called, so every call here sees the same count only while the session value is
        ' unchanged.
        ps.AddToValue3(Me.GetInvestmentCount)
        ps.AddToValue4(4 * Me.GetInvestmentCount)

        resu = "投資Lvが" & ps.Value3 & "(+" & Me.GetInvestmentCount & ")、最大売却量が" & Me.GetOffset(ps.Value3) & "kg(+" & Me.GetInvestmentCount * 4 & ")になりました" & vbCrLf

        '5の倍数補間
        Dim tens As Integer = 0

        ' Counts each multiple of 5 passed on the way from the old level to the new one. For
        ' example, old level 3 with a count of 7 checks 4 through 10, finds 5 and 10, and grants
        ' two upgrade levels.
        For i As Integer = oildle + 1 To oildle + Me.GetInvestmentCount
            If i Mod 5 = 0 Then
                '5の倍数になった

                Painter.CompanyState.AddUpgradeLevel(elk.Charisma, 1)

                tens += 1
            End If
        Next

        ' The ticket line is appended only when at least one multiple of 5 was reached.
        If tens > 0 Then
            resu = resu & "5の倍数になったので、" & Painter.Labels.TicketGradeLabel(elk.Charisma) & "を" & CStr(tens) & "枚貰いました"
        End If


        Return resu
    End Function

    '***************************************************************************
    '貰える投資量を調整する
    '***************************************************************************
    Public Function GetInvestmentCount() As Integer
        ' Falls back to 1 when the session value is not numeric, and also writes "1" back so later
        ' reads find a number.
        Dim itoukc As Integer = 1
        If IsNumeric(Painter.Session("investment")) = True Then
            'アナログ入力なので救済
            itoukc = Painter.Session("investment")
            ' Values above 20 are capped at 20 and negatives become 1. Zero passes through
            ' unchanged, which makes the investment a no-op.
            If itoukc > 20 Then
                itoukc = 20
            ElseIf itoukc < 0 Then
                itoukc = 1
            End If
        Else
            Painter.Session("investment") = "1"
        End If

        Return itoukc

    End Function

    '***********************************************************************
    '今月貰える投資金額を取得する
    '***********************************************************************
    Public Function GetMonthlyInvestment(ByVal syokinid As Integer) As Integer

        Dim result As Integer = 0
        ' Both lookups use the same id. Value3 is the current investment level used in the formula
        ' below.
        Dim ps As ProfileCounters = Me.GetCounters(syokinid)
        Dim elk As UnitRecord2 = Painter.IslandCatalog.FindWeapon(syokinid)

        Dim itoukc As Integer = Me.GetInvestmentCount

        '貰える金額は
        'キャラのレベル(rank+Lv)×遺跡レベル(rank+1)に依存
        For i As Integer = 1 To itoukc
            ' Each step i adds (Charisma + i) × 1000 × (Value3 + i) × GetMoodMultiplier. Charisma 2, Value3 4,
            ' GetMoodMultiplier 1 and a count of 2 give 15000 + 24000 = 39000. A count of zero gives 0.
            result += Fix((elk.Charisma + i) * 1000 * (ps.Value3 + i) * Painter.CompanyState.GetMoodMultiplier)
        Next

        Return result
    End Function


    '*********************************************************************************
    'コージュ投資実施
    '*********************************************************************************
    Public Sub IncrementInvestment(ByVal syokinid As Integer)

        ' Value8 counts investments made in this facility. CountEarning treats any positive Value8
        ' as an earning facility.
        Dim perus As ProfileCounters = Me.GetCounters(syokinid)

        perus.AddToValue8(1)

    End Sub

    '**********************************************************************************
    '商人で稼いでいる数を取得する
    '**********************************************************************************
    Public Function CountEarning() As Integer
        Dim ans As Integer = 0
        ' Counts resource entries with at least one investment recorded by IncrementInvestment.
        For Each px As ProfileCounters In ResourceEntries
            With px
                If .Value8 > 0 Then
                    ans += 1
                End If

            End With

        Next

        Return ans
    End Function

    Public Function GetUnitName(ByVal kojid As Integer) As String
        Dim rresult As String = ""

        ' Returns the UnitName of the catalog weapon record for kojid.
        Dim elkel As UnitRecord2 = Painter.IslandCatalog.FindWeapon(kojid)
        rresult = elkel.UnitName

        Return rresult
    End Function


    '***********************************************************************************************
    '営業を取得する
    '***********************************************************************************************
    Public Function GetCounters(ByVal kojid As Integer) As ProfileCounters
        Try
            ' A key missing from a VB Collection makes Item throw, and this is turned into a new
            ' blank ProfileCounters. That blank is not added to ResourceEntries, so changes made
            ' to it are not kept.
            Dim perus As ProfileCounters = Me.ResourceEntries.Item("ID" & kojid)

            Return perus
        Catch ex As Exception
            Dim taroron As New ProfileCounters("王国見聞録Ⅲ")
            Dim strc As New StackTrace
            Return taroron
        End Try

    End Function


    '**********************************************************************
    '2つの施設の距離を求める
    '**********************************************************************
    Public Function GetDistance(ByVal sisetu1 As Integer, ByVal sisetu2 As Integer) As Integer

        Dim result As Integer = 0

        Try
            Dim fa1 As UnitRecord2 = Painter.IslandCatalog.FindWeapon(sisetu1)
            Dim fa2 As UnitRecord2 = Painter.IslandCatalog.FindWeapon(sisetu2)

            ' Straight-line distance between the two facilities' Strength/Intellect coordinates,
            ' truncated. For example, (0,0) and (3,4) give 5. Any exception, such as a failed
            ' lookup, leaves 0.
            result = Fix(Math.Sqrt((Math.Abs(fa1.Strength - fa2.Strength) ^ 2) + (Math.Abs(fa1.Intellect - fa2.Intellect) ^ 2)))
        Catch ex As Exception

        End Try

        Return result
    End Function


    '質の決定
    Public Sub DetermineQuality(Optional ByVal myjisei As Integer = 1)

        ' Assigns each resource entry a seasonal quality grade (Value2) and an amount (Value5)
        ' from seeded rolls. A different myjisei gives a different set of seeds.
        Dim raruls As Collection = Painter.IslandCatalog.ShopList() '生産可能リスト
        Dim stkls As Collection = Painter.IslandCatalog.EventList()
        Dim itevel As GameLabels.Season = Painter.CompanyState.GetSeasonIndex
        ' One seed per facility, indexed by Value1 - 1. Every entry's Value1 must therefore fall
        ' within this array.
        Dim jisei() As Integer = CommonUtils.CreateRandomSample(20, 1, 100000, myjisei)
        Dim itevelp As Integer = 0

        Dim ranks As Integer = 0
        For Each ps As ProfileCounters In ResourceEntries
            With ps
                Dim elk As UnitRecord2 = Painter.IslandCatalog.FindWeapon(.Value1)
                itevelp = 0
                ranks = 0

                ' itevelp is the first shop-list value for this facility in the current season, or
                ' 0 when none matches. It drives the special-grade chance and the grade split.
                For Each ralu As FourIntListRecord In raruls
                    If ralu.Value2 = .Value1 AndAlso _
                        ralu.Value3 = itevel Then
                        itevelp = ralu.Value4
                        Exit For
                    End If
                Next

                Dim isselrank As Boolean = False
                ' The special grade needs a seed above 1 and a roll of 1–100 no higher than
                ' itevelp × 5. For example, itevelp 4 gives a 20 threshold, and itevelp 0 never
                ' succeeds.
                If jisei(.Value1 - 1) > 1 AndAlso CommonUtils.NextSeededRandom(1, 100, jisei(.Value1 - 1)) <= itevelp * 5 Then
                    'その質が見つかった
                    isselrank = True

                End If

                ' Carries over the first event-list value for this facility and season as the
                ' lower bound. With no match, ranks stays 0 and so does the base amount.
                For Each stkm As FourIntTableRecord In stkls
                    '研究が既に進行していればそれを引き継ぐ
                    If stkm.Value2 = .Value1 AndAlso _
                        stkm.Value3 = itevel Then

                        ranks = stkm.Value4
                        Exit For
                    End If
                Next
                ' Base amount is drawn between ranks and ranks × 3 from the facility's seed. A
                ' season bonus is added below.
                .Value5 = CommonUtils.NextSeededRandom(ranks, ranks * 3, jisei(.Value1 - 1))


                Select Case itevel
                    ' Spring and Summer add 5. Without the special grade, itevelp up to 3 gives
                    ' grade 1 and above 3 gives grade 2.
                    Case GameLabels.Season.Spring, GameLabels.Season.Summer
                        .Value5 += 5
                        If isselrank = True Then
                            .Value2 = 3
                        Else
                            If itevelp <= 3 Then
                                .Value2 = 1
                            Else
                                .Value2 = 2
                            End If
                        End If

                    Case GameLabels.Season.Autumn
                        .Value5 += 15
                        If isselrank = True Then
                            .Value2 = 3
                            ' In Autumn a special grade is raised from 3 to 5 when a further roll
                            ' reaches Dexterity × 5. For example, Dexterity 10 needs a roll of 50
                            ' or more.
                            If CommonUtils.NextSeededRandom(1, 100, jisei(.Value1 - 1)) >= elk.Dexterity * 5 Then
                                .Value2 = 5
                            End If
                        Else
                            ' Autumn adds 15, so an amount of 25 or more (a base of at least 10)
                            ' gives grade 1. Anything lower gives grade 2.
                            If .Value5 >= 25 Then
                                .Value2 = 1
                            Else
                                .Value2 = 2
                            End If
                        End If


                    Case GameLabels.Season.Winter
                        ' Winter adds no bonus. A special grade becomes 4 when the amount is under
                        ' 5, otherwise 3.
                        If isselrank = True Then
                            .Value2 = 3
                            If .Value5 < 5 Then
                                .Value2 = 4
                            End If
                        Else
                            If itevelp <= 3 Then
                                .Value2 = 1
                            Else
                                .Value2 = 2
                            End If

                        End If


                End Select


            End With
        Next

    End Sub

    'レベル格差の問題
    Public Sub UpdateLevelGaps()


        ' The current island is the reference. Its own Value6 and Value7 are zeroed and it is
        ' skipped in the loop.
        Dim kyoy As ProfileCounters = GetCounters(Painter.CompanyState.CurrentIsland)
        Dim levelus As Integer = kyoy.Value5

        Dim shitsu1 As GameLabels.Weather
        With kyoy
            shitsu1 = .Value2
            .Value6 = 0
            .Value7 = 0
        End With


        For Each fps As ProfileCounters In ResourceEntries
            With fps
                If .Value1 <> kyoy.Value1 Then
                    Dim elk As UnitRecord2 = Painter.IslandCatalog.FindWeapon(.Value1)

                    ' The level gap maps to Value6 as follows: 0–3 gives 4, 4–5 gives 1, 6–8 gives
                    ' 3, and more gives 2. For example, levels 10 and 16 differ by 6, giving 3.
                    Dim levelsou As Integer = Abs(levelus - .Value5)
                    If levelsou <= 3 Then
                        .Value6 = 4
                    ElseIf levelsou <= 5 Then
                        .Value6 = 1
                    ElseIf levelsou <= 8 Then
                        .Value6 = 3
                    Else
                        .Value6 = 2
                    End If

                    ' Value7 comes from a table of this entry's Value2 against the current
                    ' island's Value2. Entries whose Value2 is not one of the listed kinds keep
                    ' their previous Value7.
                    Select Case .Value2
                        Case GameLabels.Weather.アダマンタイト
                            Select Case shitsu1

                                Case GameLabels.Weather.アダマンタイト, GameLabels.Weather.ミスリル : .Value7 = 0
                                Case GameLabels.Weather.ゴールド : .Value7 = 1
                                Case GameLabels.Weather.シルバー : .Value7 = 2
                                Case Else : .Value7 = 4
                            End Select

                        Case GameLabels.Weather.ミスリル
                            Select Case shitsu1

                                Case GameLabels.Weather.アダマンタイト : .Value7 = 1
                                Case GameLabels.Weather.ミスリル : .Value7 = 2
                                Case GameLabels.Weather.ゴールド, GameLabels.Weather.シルバー : .Value7 = 3
                                Case Else : .Value7 = 5
                            End Select

                        Case GameLabels.Weather.ゴールド, GameLabels.Weather.シルバー
                            Select Case shitsu1

                                Case GameLabels.Weather.アダマンタイト : .Value7 = 2
                                Case GameLabels.Weather.ミスリル : .Value7 = 3
                                Case GameLabels.Weather.ゴールド, GameLabels.Weather.シルバー : .Value7 = 4
                                Case Else : .Value7 = 6
                            End Select

                        Case GameLabels.Weather.伝説
                            Select Case shitsu1
                                Case GameLabels.Weather.アダマンタイト : .Value7 = 3
                                Case GameLabels.Weather.ミスリル : .Value7 = 4
                                Case GameLabels.Weather.ゴールド, GameLabels.Weather.シルバー : .Value7 = 5
                                Case Else : .Value7 = 6
                            End Select
                    End Select


                End If
            End With
        Next

    End Sub

    Public Sub ResetLoot()

        ' All loot is discarded first, so entry ids restart at 0 on every call.
        Me.ItemEntries.Clear()

        For Each ekip As ExtendedCounters In _plots
            With ekip
                ' Only plots that have a stage of type AntiqueShop generate loot.
                If .Value5 > 0 Then
                    Dim sis As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)

                    Dim syid As GameLabels.FacilityType = sis.Level
                    If syid = GameLabels.FacilityType.AntiqueShop Then
                        'ランダムな遺跡を決定
                        Dim izej As Integer() = CommonUtils.CreateRandomArray(21, 1, 1000000, Painter.CompanyState.GetSeedTotal + .Value1 + Me.ItemEntries.Count)

                        ' The first random value sets how many loot rolls this shop gets (10 to
                        ' 20). The rolls then read izej(1) to izej(max).
                        Dim max As Integer = CommonUtils.NextSeededRandom(10, 20, izej(0))
                        For g As Integer = 1 To max


                            Dim namae As GameLabels.LootKind = 0
                            Dim ransus As Integer = 0
                            Dim rarakas As Integer = 0
                            Dim soujyo1 As Integer = 0
                            ' The last digit of each random value picks the loot kind. Digits 0
                            ' and 6 give broken items, 1 and 9 give fixed lumber, 4 and 8 give
                            ' ship items, and 2, 3, 5 and 7 each give one kind.
                            Select Case izej(g) Mod 10
                                Case 0, 6 '属性付加

                                    namae = GameLabels.LootKind.BrokenItem

                                    '優れずまだ付加がなされていない品目をランダムで探す

                                    Dim shnj As Collection = Painter.IslandCatalog.BossList()
                                    Dim shnt As New Collection
                                    For Each shnl As QuestRecord In shnj
                                        ' Candidates are boss records with Stage above 1 and
                                        ' Duration at most 1. When none qualify, id, count and
                                        ' value stay 0.
                                        If shnl.Stage > 1 AndAlso shnl.Duration <= 1 Then
                                            shnt.Add(shnl)
                                        End If
                                    Next

                                    If shnt.Count > 0 Then
                                        Dim tniou As QuestRecord = shnt(CommonUtils.NextRandom(1, shnt.Count))
                                        rarakas = tniou.QuestId
                                        ransus = 1
                                        ' Value is half the Create cost of the chosen record,
                                        ' using integer division.
                                        soujyo1 = Painter.Finance.GetCost(GameLabels.ActionKind.Create, rarakas) \ 2
                                    End If
                                Case 7 '宝玉

                                    namae = GameLabels.LootKind.Hammer

                                    ' Example: Level 2 and a roll of 3 give 60 gems worth 24000.
                                    ransus = Painter.CompanyState.Level * 10 * CommonUtils.NextRandom(1, 5)

                                    soujyo1 = ransus * 400


                                Case 1, 9 '貴金属

                                    namae = GameLabels.LootKind.Lumber
                                    ransus = 1
                                    soujyo1 = 5000

                                Case 2 '素材

                                    namae = GameLabels.LootKind.Item
                                    Dim tniou As QuestRecord = Painter.IslandCatalog.FindBoss(CommonUtils.NextRandom(1, 90))
                                    rarakas = tniou.QuestId

                                    ransus = CommonUtils.NextRandom(3, 10)

                                    ' Value grows with the square of Duration + 1. For example,
                                    ' Duration 2 and a count of 4 give 9 × 500 × 4 = 18000.
                                    soujyo1 = CInt((tniou.Duration + 1) ^ 2 * 500 * ransus)

                                Case 3 '食材

                                    namae = GameLabels.LootKind.Resource
                                    rarakas = CommonUtils.NextRandom(0, 4)

                                    ransus = CommonUtils.NextRandom(1, 5) * 10

                                    ' Value is 5^rarakas × 200 × count. For example, rarakas 2 and
                                    ' a count of 20 give 25 × 200 × 20 = 100000.
                                    soujyo1 = CInt(5 ^ rarakas * 200 * ransus)

                                Case 4, 8 '雑貨

                                    namae = GameLabels.LootKind.ShipItem
                                    Dim tniou As LabeledSixRecord = _
                                        Painter.IslandCatalog.FindParty(CommonUtils.NextSeededRandom(1, 50, izej(g)))
                                    ransus = 1

                                    rarakas = tniou.Value1

                                    ' Value is twice the chosen party record's Value5, since the
                                    ' count is 1.
                                    soujyo1 = tniou.Value5 * 2 * ransus

                                Case 5 '金銭

                                    namae = GameLabels.LootKind.Ticket
                                    rarakas = CommonUtils.NextSeededRandom(0, 4, izej(g))
                                    ransus = 1
                                    ' The ticket grade comes from a seeded roll, and its value is
                                    ' that grade's storage limit.
                                    soujyo1 = CInt(Me.GetStorageLimit(CType(rarakas, GameLabels.TicketGrade)) * ransus)

                            End Select

                            ' Entries are stored only when the roll matched a case and set a kind.
                            ' A remainder that matches no case leaves namae at 0 and is dropped.
                            If CInt(namae) > 0 Then
                                Dim sm As New PlayerStats("王国見聞録Ⅲ")
                                ' The id is the count before adding, so ids run 0, 1, 2 and so on
                                ' across all shops in this call. The "ID" key matches the lookup
                                ' in GetLootEntry.
                                sm.FirstStat = Me.ItemEntries.Count
                                sm.Flag = False
                                sm.SecondStat = .Value1
                                sm.FourthStat = namae
                                sm.ThirdStat = soujyo1
                                sm.SixthStat = rarakas
                                sm.FifthStat = ransus

                                Me.ItemEntries.Add(sm, "ID" & sm.FirstStat)
                            End If
                        Next
                    End If

                End If
            End With
        Next
    End Sub

    Public Function GetLootEntry(ByVal syid As Integer) As PlayerStats
        Try
            ' A missing id makes Collection.Item throw. A new blank PlayerStats is returned
            ' instead and is not added to ItemEntries.
            Dim perus As PlayerStats = Me.ItemEntries.Item("ID" & syid)

            Return perus
        Catch ex As Exception
            Dim taroron As New PlayerStats("王国見聞録Ⅲ")
            Dim strc As New StackTrace
            Return taroron
        End Try
    End Function


End Class
