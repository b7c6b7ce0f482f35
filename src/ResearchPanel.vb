' Runs a research or medicine-crafting job with members chosen from twelve slots. SetMode picks
' the mode and clears the chosen item. setInfo redraws the item label and a cost preview on every
' change, marking values red and blocking execution when the member count is outside 1 to 5,
' energy or gold falls short, or no item is chosen. When the base raises Executed, manufacture
' deducts energy and gold, rolls an optional perk boost, applies research progress or crafting,
' then gives each member experience and fatigue and shows both message lists.
Partial Public Class ResearchPanel
    Inherits FleetPanel

    '工業所、研究所
    Private blBuildingMode As Boolean
    Private intBuildingCategory As GameLabels.ProjectKind
    ''' <summary>
    ''' Zero means nothing chosen, which blocks execution. It holds an item id in research mode and
    ''' a recipe id in crafting mode.
    ''' </summary>
    Private intManufacture As Integer

    Private WithEvents lbItem As HoverPictureBox

    Private Sub setInfo()
        'アイテムの選択状況を表示
        If intManufacture = 0 Then
            If blBuildingMode = True Then
                lbItem.Text = "研究するアイテム　選択してください"
            Else
                lbItem.Text = "作成する薬　選択してください"
            End If
        Else
            If blBuildingMode = True Then
                lbItem.Text = "研究するアイテム　" & Painter.Finance.GetItemName(intManufacture)
            Else
                lbItem.Text = "作成する薬　" & Painter.Finance.GetRecipeName(intManufacture)
            End If
        End If

        'プレビューを作成
        Dim intMember As Integer = CountSelected()
        Dim intStr As Integer = TotalSelectedValue()
        Dim blExecute As Boolean = True
        ' Both the energy cost and the gold cost depend only on how many members are selected.
        Dim intCommand As Integer = Painter.Finance.GetSlotBonus(intMember)
        Dim intBudget As Integer = Painter.Finance.CalcFacilityValue(intBuildingCategory, intMember, intManufacture)
        Dim intLeft As Integer = 20
        Dim intTop As Integer = 205
        Dim rct As Rectangle = New Rectangle(intLeft, intTop, 200, 200)
        Dim pcCol As New Collection

        '人数
        Dim pmMember As TextLine
        pmMember = New TextLine("参加人数 value人", intMember, intLeft, intTop, rct.Width, 20)
        ' Accepts 1 to 5 members: zero or six turns the count red and blocks execution.
        If intMember < 1 Or intMember > 5 Then
            pmMember.ValueColorHex = "ff0000"
            blExecute = False
        End If
        pcCol.Add(pmMember)
        '必要行動力
        Dim pmCommandCopst As TextLine
        pmCommandCopst = New TextLine("必要行動力　value", intCommand, intLeft, intTop + (20), rct.Width, 20)
        If intCommand > Painter.CompanyState.Energy Then
            pmCommandCopst.ValueColorHex = "ff0000"
            blExecute = False
        End If
        pcCol.Add(pmCommandCopst)
        '研究値確認
        Dim pmResearchValue As TextLine
        pmResearchValue = New TextLine("合計研究能力　value", intStr, intLeft, intTop + (20 * 2), rct.Width, 20)
        pcCol.Add(pmResearchValue)
        '必要金額
        Dim pmBudget As TextLine
        pmBudget = New TextLine("必要金額　valueJ", intBudget, intLeft, intTop + (20 * 3), rct.Width, 20)
        If intBudget > Painter.CompanyState.Gold Then
            pmBudget.ValueColorHex = "ff0000"
            blExecute = False
        End If
        pcCol.Add(pmBudget)
        'アイテムの選択
        If intManufacture > 0 Then
            ' The extra line appears only once an item is chosen. In crafting mode, a research
            ' total below RestockTime only turns the value red and leaves blExecute as it is.
            If intBuildingCategory = GameLabels.ProjectKind.Research Then
                '研究するアイテムの場合
                Dim pmRos As TextLine
                pmRos = New TextLine("研究 value％", Painter.Finance.GetResearchProgress(intManufacture), intLeft, intTop + (20 * 4), rct.Width, 20)
                pcCol.Add(pmRos)
            ElseIf intBuildingCategory = GameLabels.ProjectKind.MedicineCraft Then
                '工業の場合は、生産するアイテムの情報を見る
                Dim gsItem As ShopRecord = Painter.IslandCatalog.FindCutscene(intManufacture)
                Dim pmNeedRosValue As TextLine
                pmNeedRosValue = New TextLine("必要な研究値 value / " & gsItem.RestockTime, intStr, intLeft, intTop + (20 * 4), rct.Width, 20)
                If gsItem.RestockTime > intStr Then pmNeedRosValue.ValueColorHex = "ff0000"
                pcCol.Add(pmNeedRosValue)
            End If
        Else
            ' Without an item, the preview still draws but execution stays disabled.
            blExecute = False
        End If

        DrawInfoPanel(blExecute, rct, pcCol)
    End Sub

    ''' <summary>
    ''' Clears the chosen item because ids differ between research and crafting, so a leftover would
    ''' point at the wrong kind.
    ''' </summary>
    Public Sub SetMode(ByVal blMode As Boolean)
        ResetView()
        blBuildingMode = blMode
        intManufacture = 0
        If blBuildingMode = True Then
            intBuildingCategory = GameLabels.ProjectKind.Research
        Else
            intBuildingCategory = GameLabels.ProjectKind.MedicineCraft
        End If
        setInfo()
    End Sub

    'コンストラクタ
    Public Sub New(ByVal pcbImage As PictureBox)
        ' The base always gets Research here; the category used for this panel's own costs comes
        ' from SetMode.
        MyBase.New(pcbImage, GameLabels.ProjectKind.Research, "研究", False, True)

        Dim intBaseLeft As Integer = 20
        Dim intWidth As Integer = 400
        Dim intHeight As Integer = 55
        Dim intStrHeight As Integer = 22
        Dim sth As Integer = 30

        '製品
        lbItem = New HoverPictureBox(Display)
        With lbItem
            .Location = New Point(intBaseLeft, intHeight + (sth * 0))
            .ImageSize = New Size(intWidth, intStrHeight)
            .TextFont = Painter.MediumFont
            .TextColor = Color.White
            .BorderColor = Color.White
            .Text = ""
            .HoverColor = Color.Gold
            .TextAlignment = StringAlignment.Near
        End With
    End Sub

    'イベント
    ''' <summary>
    ''' 生産
    ''' </summary>
    Private Sub manufacture() Handles MyBase.Executed
        '行動力
        Painter.CompanyState.SpendEnergy(Painter.Finance.GetSlotBonus(CountSelected()))
        'お金
        Painter.CompanyState.RemoveGold(Painter.Finance.CalcFacilityValue(intBuildingCategory, CountSelected(), intManufacture), True)

        ' pcc gathers messages from the boost and production, pcrs gathers the per-member
        ' experience and fatigue messages, and both are shown together at the end. Energy and gold
        ' were deducted above with the same formulas as the preview.
        Dim pcc As Collection
        Dim pcrs As Collection

        '研究力
        'ブーストがある場合は追加する
        Dim intBaseScore As Integer = TotalSelectedValue()
        pcc = New Collection
        ' Only the first selected member with DemonWhisper gets a roll, and Exit For stops the
        ' scan whether or not it succeeds. A roll of 15 or less out of 1-100 multiplies the score
        ' by 1.2, so 50 becomes 60.
        For i As Integer = 0 To 11
            If _slotSelected(i) = True Then
                Dim buildData As CharacterRecord = Painter.IslandCatalog.FindDialog(_slotIds(i))
                Dim buildingCategory As GameLabels.Perk = CType(buildData.Stat19, GameLabels.Perk)
                If buildingCategory = GameLabels.Perk.DemonWhisper Then
                    'バフ発動
                    If CommonUtils.NextSeededRandom(1, 100, Painter.CompanyState.GetSeedTotal() + Painter.CompanyState.Energy) <= 15 Then
                        intBaseScore = CInt(intBaseScore * 1.2)
                        pcc.Add(New TextLine(buildData.Label & "の" & Painter.Labels.PerkLabel(CType(buildData.Stat19, GameLabels.Perk)) & "が発動", 0, 0, 300, 20))
                    End If
                    Exit For
                End If
            End If
        Next

        '対象アイテムを生産する
        If blBuildingMode = True Then
            '研究職
            Dim earning As Integer = Painter.CompanyState.GetCapacity(21)
            If earning > 0 Then
                ' Each level of capacity 21 adds 6 percent, truncated: score 60 with level 2 gives
                ' 60 / 100 * 12 = 7.2, so 7 is added, giving 67.
                intBaseScore = CInt(intBaseScore + Fix((intBaseScore / 100) * (earning * 6)))
            End If
            Painter.Finance.ProgressResearch(intManufacture, intBaseScore, pcc)
            Painter.CompanyState.AddFame(1)
        Else
            Painter.Finance.CraftItemBatch(intManufacture, intBaseScore, pcc)
            Painter.CompanyState.AddFame(1)
        End If

        'イベントの実行
        pcrs = New Collection
        ' CountSelected still reflects the job's members here because EndExecution runs only after
        ' the prompts.
        For i As Integer = 0 To 11
            If _slotSelected(i) = True Then
                Dim ob As PlayerSave
                ob = Painter.Finance.FindCharacter(_slotIds(i))
                Painter.Finance.GainExperience(ob.Health, Painter.Finance.CalcUpgradeCost(intBuildingCategory, intManufacture, 0, CountSelected()), True, pcrs)
                Painter.Finance.AddFatigue(ob.Health, Painter.Finance.RollOutput(intBuildingCategory, CountSelected(), CountSelected()), pcrs)
            End If
        Next

        PromptCollections(pcc, pcrs)
        EndExecution()
    End Sub

    ''' <summary>
    ''' Sets blCheck when five or more are already selected and another is being added; deselecting
    ''' never sets it.
    ''' </summary>
    Private Sub isCreateCommandInfo(ByVal intIndex As Integer, ByVal blSelect As Boolean, ByRef blCheck As Boolean, ByRef blMember As Boolean) Handles MyBase.SelectionChanging
        If CountSelected() > 4 Then
            If blSelect = True Then
                blCheck = True
            End If
        End If
    End Sub

    Private Sub selectChanged(ByVal intIndex As Integer) Handles MyBase.SelectionChanged
        setInfo()
    End Sub

    ''' <summary>
    ''' Research mode lists materials without a preview callback; crafting mode attaches
    ''' SelectionContext to show details.
    ''' </summary>
    Private Sub selectItem(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lbItem.MouseClick
        'パラメータセット
        '研究するアイテムを選択
        If blBuildingMode = True Then
            Dim col As ArrayList = Painter.Finance.GetMaterialMenu()
            If col.Count > 0 Then
                Dim def As Integer = 0
                If PromptChoiceList("研究するアイテムを選択してください", col, "研究可能アイテム", def, Nothing, "") = True Then
                    intManufacture = def
                    Call Me.setInfo()
                End If
            Else
                ' With an empty list, a confirm prompt is shown instead.
                Call PromptConfirm("", False)
            End If
        Else
            Dim col As ArrayList = Painter.Finance.GetCraftMenu()
            If col.Count > 0 Then
                Dim def As Integer = 0
                Dim np As New SelectionContext
                np.Source = Painter.Finance
                Dim nl As New GraphicsHelpers.ValueCallback(AddressOf np.OnSelected)
                If PromptChoiceList("作成する薬を選択してください", col, "作成する薬", def, nl, "") = True Then
                    intManufacture = def
                    Call Me.setInfo()
                End If
            Else
                Call PromptConfirm("", False)
            End If
        End If
    End Sub

    Partial Friend Class SelectionContext
        Public Source As GameWorld
        Public Sub OnSelected(ByVal str As String, ByVal nf As System.Delegate)
            Source.ShowMaterialList(str, CType(nf, GraphicsHelpers.ListCallback))
        End Sub
    End Class

End Class
