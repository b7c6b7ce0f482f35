' Builds a browser screen with 17 caption buttons along the bottom that switch one shared
' scrollable grid between categories of game data, plus two picture boxes, thisList and lastList,
' that show detail for the row under the mouse. Clicking a button passes its caption to
' sUpdateList, which stores it in lastName and uses it to pick both the row source and where the
' two detail boxes sit. The "基本情報" category paints a statistics panel directly onto
' DisplayBox.Image instead of filling the grid, so switching away from it first repaints the
' background. When the mouse reaches a grid row, pListSelectEventHandler reads that row's ID cell
' and draws detail for the current lastName into the two boxes, and leaving the row hides them
' again.
Partial Public Class CaptainRoom
    Inherits ChoiceOverlay

    ''' <summary>
    ''' Bound 16 gives 17 slots, matching the 17 captions in desc in the constructor; the
    ''' constructor loop runs over this array, so desc must have at least as many entries.
    ''' </summary>
    Private cListButton(16) As HoverLabel
    Private WithEvents cList As GraphicalGrid
    ''' <summary>
    ''' Caption of the category on show; it selects the branch in both sUpdateList and the row
    ''' handler and forms the header key "gh" &amp; lastName, and it is cleared to "" by
    ''' ResetToBasicInfo so the background restore in sUpdateList is skipped.
    ''' </summary>
    Private lastName As String
    ''' <summary>
    ''' Lower detail box; like thisList it owns a 500x500 bitmap made in the constructor, and
    ''' sUpdateList only moves and resizes it, so Size just crops what part of the bitmap is
    ''' visible.
    ''' </summary>
    Private lastList As PictureBox
    Private thisList As PictureBox


    '基本情報の更新
    Private Sub sUpdateKihonList()

        ' Twenty-two captions: entries 0 to 14 pair with the values computed below, 15 to 20 with
        ' GetCapacity results, and 21 with CountOverloadedFleets.
        Dim caption() As String = {"合計島訪問回数", "取り扱った交易品数", "交易品合計売却数量", "交易品合計売却重量", _
                "合計売り上げ", "ランダム依頼達成数", "合計航行距離", "合計消費行動力", "合計乗客数", "合計運賃", _
                "合計自社物件Lv", "迷宮探索数", "迷宮完了数", "研究完了アイテム数", "財宝発見数", _
                "仲間の経験値アップ", "陣形経験値アップ", "探索アップ", "建設アップ", "交渉アップ", "研究アップ", _
                "商人ランキング"}
        ' Sized from caption, so 22 slots, but only 0 to 14 are filled and read; the later rows
        ' take their numbers straight from the calls in the loops below.
        Dim value(caption.Count - 1) As Integer
        value(0) = Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalIslandsVisited)
        value(1) = Painter.WorldState.CountStockedItems()
        value(2) = Painter.WorldState.GetTotalQuantity()
        value(3) = Painter.WorldState.GetTotalValue()
        value(4) = Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSales)
        value(5) = Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.RandomRequestsDone)
        value(6) = Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalSailDistance)
        value(7) = Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalActionPowerUsed)
        value(8) = Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalPassengers)
        value(9) = Painter.CompanyState.GetRegionRecordByRegion(GameLabels.LifetimeStat.TotalFares)
        value(10) = Painter.WorldState.SumCompletedLevels()
        value(11) = Painter.Expedition.CountRecruitedExplorers()
        value(12) = Painter.Expedition.CountWorkingExplorers()
        value(13) = Painter.Finance.CountCompletedResearch()
        value(14) = Painter.Expedition.CountFoundExplorers()

        ' Panel geometry: with these margins the box is 1080 wide (1120 - 2*20) and 495 high (630
        ' - 55 - 80), starting at (20, 55), the same origin the grid uses.
        Dim intervalX As Integer = 20
        Dim intervalY As Integer = 55
        Dim picW As Integer = 1120 - intervalX * 2
        Dim picH As Integer = 630 - intervalY - 80
        ' Text items are collected first and drawn in one pass below; this Collection is 1-based,
        ' which is why the drawing loop runs from 1 to Count.
        Dim sList As New Collection

        Dim i As Integer
        ' Each stat takes a 20px row at y = 65 + i*20, so row 14 lands at y = 345; the value
        ' column starts 150px to the right and is 130 wide and right-aligned, so every number ends
        ' at x = 310.
        For i = 0 To 14
            Painter.AddTextItem(sList, caption(i), , , , intervalX + 10, intervalY + 10 + i * 20, 300, 20)
            Painter.AddTextItem(sList, value(i), , , , intervalX + 10 + 150, intervalY + 10 + i * 20, 130, 20, StringAlignment.Far)
        Next
        ' Continues the same row grid for captions 15 to 20, but their values come from
        ' GetCapacity with i + 1, so the arguments run from 16 to 21.
        For i = 15 To 20
            Painter.AddTextItem(sList, caption(i), , , , intervalX + 10, intervalY + 10 + i * 20, 300, 20)
            Painter.AddTextItem(sList, Painter.CompanyState.GetCapacity(i + 1), , , , intervalX + 10 + 150, intervalY + 10 + i * 20, 130, 20, StringAlignment.Far)
        Next
        ' The fixed offset 420 equals 21 * 20, keeping the last caption on the row that follows
        ' index 20.
        Painter.AddTextItem(sList, caption(21), , , , intervalX + 10, intervalY + 10 + 420, 300, 20)
        Painter.AddTextItem(sList, Painter.FleetState.CountOverloadedFleets(), , , , intervalX + 10 + 150, intervalY + 10 + 420, 130, 20, StringAlignment.Far)

        ' One of three goal lines is drawn at offset 460, leaving one empty row under the ranking:
        ' debt not yet repaid, repaid but not ended, and ended; the first two get width 600 for
        ' their longer text.
        If (Painter.CompanyState.HasPaidOffDebt = False) Then
            Painter.AddTextItem(sList, "目的 20年以内に、借金100万ジェリーを銀行に一括返済する", , , , intervalX + 10, intervalY + 10 + 460, 600, 20)
        ElseIf (Painter.CompanyState.IsEnded = False) Then
            Painter.AddTextItem(sList, "目的 季節の売り上げ400万ジェリー以上、闘技場ランク5大会で優勝する", , , , intervalX + 10, intervalY + 10 + 460, 600, 20)
        Else
            Painter.AddTextItem(sList, "目的 なし", , , , intervalX + 10, intervalY + 10 + 460, 300, 20)
        End If

        ' Receives the same collection and origin, so whatever it adds is drawn in the same pass
        ' as the lines above.
        Painter.CompanyState.DrawSeasonSummary(sList, intervalX, intervalY)


        ' Draws onto DisplayBox.Image itself rather than a child control, which is why sUpdateList
        ' has to restore the background before any other category is shown.
        Using g As Graphics = Graphics.FromImage(Me.DisplayBox.Image)
            ' Copies the matching rectangle of the background bitmap to the same position first,
            ' wiping text left from an earlier draw before the black overlay is applied at
            ' strength 50.
            g.DrawImage(Painter.ImageStore.GetBitmap(_backgroundKey), intervalX, intervalY, New Rectangle(intervalX, intervalY, picW, picH), GraphicsUnit.Pixel)
            CommonUtils.OverlayColorOnGraphics(g, New Point(intervalX, intervalY), New Size(picW, picH), Color.Black, 50)
            CommonUtils.DrawBorder(g, New Rectangle(intervalX, intervalY, picW, picH), 1, Color.Gold)
            ' For ... To Count starts at 1 because Collection indexes are 1-based; the Count check
            ' skips drawing when nothing was added.
            If sList.Count > 0 Then
                For j As Integer = 1 To sList.Count
                    With DirectCast(sList(j), GraphicsHelpers.TextLine)
                        GraphicsHelpers.DrawRichText(g, .GetDisplayText(), Painter.MediumFont, .GetBounds(), Color.White, .Alignment, True)
                    End With
                Next
            End If
        End Using

        ' The image was changed in place, so the PictureBox has to be told to repaint or the new
        ' panel would stay hidden.
        Me.DisplayBox.Refresh()
    End Sub
    'List
    Private Sub sUpdateList(env As String)
        ' The basic-info panel lives inside DisplayBox.Image, so leaving it, including clicking
        ' the same button again, restores the background before anything else is drawn.
        If lastName = "基本情報" Then
            '戻す場合はきちんと
            RenderBackground(True)
            Me.DisplayBox.Refresh()
        End If
        ' Stored before the Select so the branch below, the header key and the row handler all see
        ' the new category.
        lastName = env

        ' Everything starts hidden; the grid reappears only when the category returns rows, and
        ' the detail boxes only when a row is hovered.
        Me.cList.Visible = False
        Me.thisList.Visible = False
        Me.lastList.Visible = False

        ' Starts empty so a category that fills no rows, such as "基本情報", leaves the grid hidden by
        ' the Count check at the end.
        Dim strs As New ArrayList
        ' Extra left margin added to the header width when placing a detail box to the right of
        ' the grid.
        Dim sLeft As Integer = 40
        Select Case lastName
            Case "基本情報"
                sUpdateKihonList()
            Case "島"
                strs = Painter.WorldState.GetRankedRows()
            Case "自社物件"
                strs = Painter.WorldState.GetCompletedFacilityRows()
                With Me.thisList
                    ' Puts the box just right of the grid columns: header text width + 20 + 40;
                    ' for a header width of 500 the box starts at x = 560, at the grid's top of y
                    ' = 55.
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    .Size = New Size(280, 120)
                End With
                With Me.lastList
                    ' Stacks lastList 20px below thisList, here at y = 55 + 120 + 20 = 195,
                    ' sharing its left edge.
                    .Location = New Point(Me.thisList.Left, Me.thisList.Top + Me.thisList.Height + 20)
                    .Size = New Size(280, 135)
                End With
            Case "独立物件"
                strs = Painter.WorldState.GetAvailableFacilityRows()
                With Me.thisList
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    .Size = New Size(280, 120)
                End With
                With Me.lastList
                    .Location = New Point(Me.thisList.Left, Me.thisList.Top + Me.thisList.Height + 20)
                    .Size = New Size(280, 135)
                End With
            Case "交易品"
                strs = Painter.WorldState.GetStockpileRows()
                With Me.thisList
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    ' A 56x56 box fits exactly the frame plus the 50x50 icon drawn at offset 3 in
                    ' the row handler.
                    .Size = New Size(56, 56)
                End With
                With Me.lastList
                    .Location = New Point(Me.thisList.Left, Me.thisList.Top + Me.thisList.Height + 20)
                    .Size = New Size(200, 60)
                End With
            Case "人物"
                strs = Painter.Finance.GetVisitorRows()
                With Me.thisList
                    ' "人物" uses fixed positions instead of the header width, with lastList at a
                    ' fixed y = 235.
                    .Location = New Point(300, 55)
                    .Size = New Size(160, 160)
                End With
                With Me.lastList
                    .Location = New Point(Me.thisList.Left, 235)
                    .Size = New Size(400, 230)
                End With

            ' This category, and "薬", "ライバル船" and "闘技場" below, are not in the row handler's list,
            ' so they show rows with no detail boxes and their box positions are left unchanged.
            Case "アイテム"
                strs = Painter.Finance.GetStatusRows()
            Case "薬"
                strs = Painter.Finance.GetRecipeRows()
            Case "船"
                ' Only thisList is placed here; the row handler draws nothing into lastList for
                ' "船" and hides it only when the ID is 0.
                strs = Painter.FleetState.BuildShipyardRows()
                With Me.thisList
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    .Size = New Size(50, 50)
                End With
            Case "船アイテム"
                strs = Painter.FleetState.BuildStockpileSummaryRows()
                With Me.thisList
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    .Size = New Size(56, 56)
                End With
            Case "ライバル船"
                strs = Painter.FleetState.BuildFleetSummaryRows()
            Case "迷宮"
                strs = Painter.Expedition.BuildExplorerRows()
                With Me.thisList
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    .Size = New Size(200, 120)
                End With
            Case "財宝"
                strs = Painter.Expedition.BuildTreasureRows()
                With Me.thisList
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    .Size = New Size(56, 56)
                End With
            Case "モンスター"
                strs = Painter.Expedition.BuildMonsterRows()
                With Me.thisList
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    .Size = New Size(200, 60)
                End With
                With Me.lastList
                    .Location = New Point(Me.thisList.Left, 235)
                    .Size = New Size(300, 300)
                End With

            Case "陣形"
                strs = Painter.Expedition.BuildLocationRows()
                With Me.thisList
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 20 + sLeft, 55)
                    .Size = New Size(430, 130)
                End With
                With Me.lastList
                    .Location = New Point(Me.thisList.Left, 235)
                    .Size = New Size(400, 300)
                End With
            Case "闘技場"
                strs = Painter.Expedition.BuildPlotRows()

            Case "建物"
                strs = Painter.WorldState.GetIslandRequirementRows()
                With Me.thisList
                    ' Unlike the other width-based placements, no 20px gap is added here; lastList
                    ' goes to y = 55 + 90 + 20 = 165.
                    .Location = New Point(Painter.LocalText.SumWidth("gh" & lastName) + 0 + sLeft, 55)
                    .Size = New Size(200, 90)
                End With
                With Me.lastList
                    .Location = New Point(Me.thisList.Left, 55 + Me.thisList.Height + 20)
                    .Size = New Size(200, 200)
                End With
        End Select
        ' Rows are loaded together with the headers stored under "gh" & lastName, so each category
        ' needs a matching header entry in LocalText.
        If strs.Count > 0 Then
            Me.cList.LoadGrid(Painter.LocalText.GetGroupHeaders("gh" & lastName), strs, True)
            Me.cList.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the backdrop, hides the grid and clears lastName so sUpdateList does not call
    ''' RenderBackground, then draws the basic-info panel.
    ''' </summary>
    Public Sub ResetToBasicInfo()
        ShowBackdrop(True)
        Me.cList.Visible = False
        lastName = ""
        sUpdateList("基本情報")
    End Sub

    ''' <summary>
    ''' Creates the buttons, the grid and the two detail boxes as children of DisplayBox; the
    ''' RowLeave handler is wired last, after the boxes exist.
    ''' </summary>
    Public Sub New(content As PictureBox)
        MyBase.New(content, "船長室", False, "", False)


        ' Order here sets both each button's Tag and its place in the button grid; the text is
        ' what sUpdateList compares against.
        Dim desc() As String = {"基本情報", "島", "自社物件", "独立物件", "交易品", "人物", _
                          "アイテム", "薬", "船", "船アイテム", "ライバル船", "迷宮", _
                          "財宝", "モンスター", "陣形", "闘技場", "建物"}
        ' Buttons per row: column is i Mod 9 and row is i \ 9, so i = 10 sits at (260, 600) and i
        ' = 16 at (860, 600).
        Dim c As Integer = 9

        For i As Integer = 0 To Me.cListButton.Count - 1
            Me.cListButton(i) = New HoverLabel()
            With Me.cListButton(i)
                .Text = desc(i)
                .Location = New Point(160 + (i Mod c) * 100, 570 + (i \ c) * 30)
                .Size = New Size(90, 20)
                .TextAlign = ContentAlignment.MiddleCenter
                .ForeColor = Color.White
                .BackColor = Color.Transparent
                .Font = Painter.MediumFont

                .DefaultColor = Color.White
                .HoverColor = Color.Gold

                ' The index is kept in Tag and read back in pListButtonClick to find the button,
                ' and through it the caption.
                .Tag = i
            End With
            AddHandler Me.cListButton(i).MouseClick, AddressOf pListButtonClick
            Me.DisplayBox.Controls.Add(Me.cListButton(i))
        Next


        ' Placed at (20, 55), the same origin as the basic-info panel, and handed
        ' DisplayBox.Image.
        Me.cList = New GraphicalGrid(New Point(20, 55), Me.DisplayBox.Image, False)
        With Me.cList
            .IsLocked = False
            .LiveUpdate = False
            .RowHeight = 21
            ' Twenty-one rows of 21px give a 441px visible list.
            .VisibleRows = 21

            .SetScrollBackImage(Painter.ImageStore.GetBitmap("スクロール"))
            .Visible = False
        End With
        Me.DisplayBox.Controls.Add(Me.cList)


        Me.thisList = New PictureBox
        With Me.thisList
            ' At 500x500 the bitmap is larger than any box size set in sUpdateList, the widest
            ' being 430 and the tallest 300, so drawing into it stays inside the bitmap.
            .Image = CommonUtils.CreateBitmap(500, 500)
            .Visible = False
        End With
        Me.DisplayBox.Controls.Add(Me.thisList)
        Me.lastList = New PictureBox
        With Me.lastList
            .Image = CommonUtils.CreateBitmap(500, 500)
            .Visible = False
        End With
        Me.DisplayBox.Controls.Add(Me.lastList)

        ' The grid's MouseRowChanged event is bound by Handles on the handler below, while
        ' RowLeave is bound here.
        AddHandler Me.cList.RowLeave, AddressOf pListLeaveEventHandler
    End Sub
    Private Sub pListLeaveEventHandler()
        ' 行から離れたら詳細表示を隠す
        Me.thisList.Visible = False
        Me.lastList.Visible = False
    End Sub
    Private Sub pListButtonClick(sender As Object, e As MouseEventArgs)
        ' The Tag set in the constructor maps the clicked label back to its index, and the caption
        ' stored at that index is the category name.
        Dim i As Integer = CInt(CType(sender, Label).Tag)
        sUpdateList(Me.cListButton(i).Text)
    End Sub


    ''' <summary>
    ''' Runs when the mouse moves onto a grid row; selectX is the value passed to
    ''' GetCellTextByHeader to fetch the ID cell.
    ''' </summary>
    Private Sub pListSelectEventHandler(selectX As Integer, selectY As Integer) Handles cList.MouseRowChanged
        ' Only these eleven categories have row detail; for any other lastName, hovering does
        ' nothing.
        If Me.lastName = "人物" _
            OrElse Me.lastName = "自社物件" _
            OrElse Me.lastName = "独立物件" _
            OrElse Me.lastName = "交易品" _
            OrElse Me.lastName = "迷宮" _
            OrElse Me.lastName = "財宝" _
            OrElse Me.lastName = "モンスター" _
            OrElse Me.lastName = "船アイテム" _
            OrElse Me.lastName = "船" _
            OrElse Me.lastName = "陣形" _
            OrElse Me.lastName = "建物" Then

            ' The ID cell must hold an integer; CInt throws on text that is not numeric, and in
            ' most branches ID 0 means hide both boxes.
            Dim id As Integer = CInt(Me.cList.GetCellTextByHeader(selectX, "ID"))
            ' Select Case True runs the first case whose condition holds.
            Select Case True
                Case Me.lastName = "人物"
                    ' Both boxes are filled by Painter drawing methods and then refreshed and
                    ' shown, with no ID 0 check here.
                    Painter.DrawShipDetail(Me.thisList, id, Me.DisplayBox, False, 0, GameLabels.SkillKind.None, Nothing, True)
                    Me.thisList.Refresh()
                    Me.thisList.Visible = True
                    Painter.DrawAssignmentPanel(Me.lastList, Me.DisplayBox, id)
                    Me.lastList.Refresh()
                    Me.lastList.Visible = True

                Case Me.lastName = "自社物件" _
                    OrElse Me.lastName = "独立物件"
                    ' Painter draws the schedule into thisList and the trade panel into lastList;
                    ' this branch does not refresh them or change their visibility.
                    Painter.DrawScheduleBoard(Me.thisList, id, Me.DisplayBox)
                    Painter.DrawTradePanel(Me.lastList, id, Me.DisplayBox)
                Case Me.lastName = "交易品"
                    If id = 0 Then
                        Me.thisList.Visible = False
                        Me.lastList.Visible = False
                    Else
                        Using g As Graphics = Graphics.FromImage(Me.thisList.Image)
                            ' Frame first, then the 50x50 icon at (3, 3), which centres it in the
                            ' 56x56 frame (3 + 50 + 3 = 56).
                            g.DrawImage(Painter.ImageStore.GetBitmap("枠特産品"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                            ' The image key is "t" plus the ID padded to three digits, so ID 7
                            ' looks up "t007".
                            g.DrawImage(Painter.ImageStore.GetBitmap("t" & id.ToString("000")), 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        End Using
                        Me.thisList.Refresh()
                        Me.thisList.Visible = True

                        ' The Tier, Power and Agility fields of this record are used as item IDs
                        ' for the three ingredient lines, and a value of 0 or less prints "なし".
                        Dim hd As ProfileRecord = Painter.IslandCatalog.FindEnemy(id)
                        Using g As Graphics = Graphics.FromImage(Me.lastList.Image)
                            ' Copies the part of the screen that lies under lastList into its
                            ' bitmap, then darkens it, so the box looks like a dimmed window over
                            ' the screen.
                            g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(Me.lastList.Left, Me.lastList.Top, Me.lastList.Width, Me.lastList.Height), GraphicsUnit.Pixel)
                            CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(Me.lastList.Width, Me.lastList.Height), Color.Black, 50)

                            Dim painting As String
                            If hd.Tier > 0 Then
                                painting = "原料1 " & Painter.WorldState.GetItemName(hd.Tier) & vbCrLf
                            Else
                                painting = "原料1 なし" & vbCrLf
                            End If
                            If hd.Power > 0 Then
                                painting &= "原料2 " & Painter.WorldState.GetItemName(hd.Power) & vbCrLf
                            Else
                                painting &= "原料2 なし" & vbCrLf
                            End If
                            If hd.Agility > 0 Then
                                painting &= "原料3 " & Painter.WorldState.GetItemName(hd.Agility)
                            Else
                                painting &= "原料3 なし"
                            End If

                            ' The stage found through hd.Charm decides an extra line: only the
                            ' Orchard facility type appends the terrain label from hd.Resistance,
                            ' and the other types add nothing.
                            Select Case CType(Painter.IslandCatalog.FindStage(hd.Charm).Level, GameLabels.FacilityType)
                                Case GameLabels.FacilityType.Orchard
                                    painting &= vbCrLf & Painter.Labels.TerrainTypeLabel(CType(hd.Resistance, GameLabels.TerrainType)) & "タイルのみ"
                            End Select

                            GraphicsHelpers.DrawRichText(g, painting, Painter.BodyFont, New Rectangle(0, 0, Me.lastList.Width, 15), Color.White, StringAlignment.Near, True)

                        End Using
                        Me.lastList.Refresh()
                        Me.lastList.Visible = True
                    End If
                Case Me.lastName = "迷宮"
                    ' The three slots of cost are read as item IDs in the loop below.
                    Dim cost As ResourceBlock = Painter.Expedition.GetExplorer(id)
                    Dim m As TenFieldRecord = Painter.IslandCatalog.FindCharacter(id)

                    Dim painting As String
                    ' The exploration cost is always the first line, followed by either two
                    ' requirement lines or blank padding.
                    painting = "探索費用 " & Painter.Expedition.CalcUpgradeCost(id) & "J"
                    Dim coinId As Integer = 0
                    Dim coinNum As Integer = 0
                    ' Only when Value2 is above 2 are the ticket grade, ticket count and required
                    ' total level shown; otherwise blank lines take their place.
                    If m.Value2 > 2 Then
                        ' coinId and coinNum start at 0 and are read right after this call to
                        ' build the ticket line.
                        Painter.Expedition.ResolveSkillSlot(id, coinId, coinNum)
                        painting = CommonUtils.AppendLine(painting, Painter.Labels.TicketGradeLabel(CType(coinId, GameLabels.TicketGrade)) & coinNum & "枚で許可")
                        painting = CommonUtils.AppendLine(painting, "必要な合計Lv" & Painter.Expedition.GetExplorerPower(id) & "")
                    Else
                        painting = CommonUtils.AppendLine(painting, "")
                        painting &= vbCrLf
                    End If
                    painting &= vbCrLf
                    painting = CommonUtils.AppendLine(painting, "")
                    ' Cost slots 0 to 2 are listed by item name, and slots that are 0 or less are
                    ' skipped.
                    For i As Integer = 0 To 2
                        If cost(i) > 0 Then
                            painting = CommonUtils.AppendLine(painting, Painter.Finance.GetItemName(cost(i)))
                        End If
                    Next
                    Using g As Graphics = Graphics.FromImage(Me.thisList.Image)
                        With Me.thisList
                            ' Copies the screen area under thisList as a backdrop, then dims it
                            ' before the text is drawn.
                            g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                            CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(.Width, .Height), Color.Black, 50)

                            GraphicsHelpers.DrawRichText(g, painting, Painter.BodyFont, New Rectangle(0, 0, .Width, 15), Color.White, StringAlignment.Near, True)
                        End With
                    End Using

                    With Me.thisList
                        .Refresh()
                        .Visible = True
                    End With
                Case Me.lastName = "財宝"
                    ' Treasure shows only the framed icon in thisList; lastList is not used except
                    ' to hide it when the ID is 0.
                    If id = 0 Then
                        Me.thisList.Visible = False
                        Me.lastList.Visible = False
                    Else
                        Using g As Graphics = Graphics.FromImage(Me.thisList.Image)
                            g.DrawImage(Painter.ImageStore.GetBitmap("枠空欄"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                            ' The key is "ti" plus the three-digit ID, so ID 12 looks up "ti012".
                            g.DrawImage(Painter.ImageStore.GetBitmap("ti" & id.ToString("000")), 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        End Using
                        Me.thisList.Refresh()
                        Me.thisList.Visible = True
                    End If
                Case Me.lastName = "船アイテム"
                    If id = 0 Then
                        Me.thisList.Visible = False
                        Me.lastList.Visible = False
                    Else
                        Using g As Graphics = Graphics.FromImage(Me.thisList.Image)
                            g.DrawImage(Painter.ImageStore.GetBitmap("枠船アイテム"), 0, 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                            ' The icon key for a ship item comes from GetSoundEffectName(id)
                            ' instead of a prefix and the ID.
                            g.DrawImage(Painter.ImageStore.GetBitmap(Painter.FleetState.GetSoundEffectName(id)), 3, 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                        End Using
                        Me.thisList.Refresh()
                        Me.thisList.Visible = True
                    End If
                Case Me.lastName = "モンスター"
                    If id = 0 Then
                        Me.thisList.Visible = False
                        Me.lastList.Visible = False
                    Else
                        ' Skill text goes into thisList and the monster picture into lastList.
                        Dim painting As String = Painter.Expedition.DescribeSkills(id)

                        Using g As Graphics = Graphics.FromImage(Me.thisList.Image)
                            With Me.thisList
                                g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                                CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(.Width, .Height), Color.Black, 50)

                                GraphicsHelpers.DrawRichText(g, painting, Painter.BodyFont, New Rectangle(0, 0, .Width, 15), Color.White, StringAlignment.Near, True)
                            End With
                        End Using

                        With Me.thisList
                            .Refresh()
                            .Visible = True
                        End With

                        Using g As Graphics = Graphics.FromImage(Me.lastList.Image)
                            With Me.lastList

                                ' Only the screen copy is drawn here, with no dark overlay, so the
                                ' picture sits on the plain background.
                                g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                            End With
                            Dim mm As ItemRecord = Painter.IslandCatalog.FindHint(id)
                            ' The source square grows with Value18 and is drawn unscaled at the
                            ' origin: Value18 = 2 copies 200x200 pixels of "m" plus the
                            ' three-digit ID, and lastList for this category is 300x300, so
                            ' anything past that is cut off.
                            g.DrawImage(Painter.ImageStore.GetBitmap("m" & id.ToString("000")), 0, 0, New Rectangle(0, 0, mm.Value18 * 100, mm.Value18 * 100), GraphicsUnit.Pixel)

                        End Using

                        Me.lastList.Refresh()
                        Me.lastList.Visible = True
                    End If
                Case Me.lastName = "船"
                    If id = 0 Then
                        Me.thisList.Visible = False
                        Me.lastList.Visible = False
                    Else
                        ' The record's RecordName is used directly as the image key for the 50x50
                        ' picture.
                        Dim ship As RecordEntry = Painter.IslandCatalog.FindMap(id)
                        Using g As Graphics = Graphics.FromImage(Me.thisList.Image)
                            With Me.thisList
                                g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                                CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(.Width, .Height), Color.Black, 50)

                                g.DrawImage(Painter.ImageStore.GetBitmap(ship.RecordName), 0, 0, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                            End With
                        End Using

                        With Me.thisList
                            .Refresh()
                            .Visible = True
                        End With
                    End If
                Case Me.lastName = "建物"
                    If id = 0 Then
                        Me.thisList.Visible = False
                        Me.lastList.Visible = False
                    Else
                        ' Every tower row whose Value2 equals the ID adds one upkeep line, "Lv"
                        ' from Value3 and the cost from Value5, under the "維持費" header.
                        Dim cost As Collection = Painter.IslandCatalog.TowerList()
                        Dim painting As New Collection
                        Painter.AddTextItem(painting, "維持費")
                        For Each upkeep As SevenIntRecord In cost
                            With upkeep
                                If .Value2 = id Then
                                    Painter.AddTextItem(painting, "Lv" & .Value3 & " " & .Value5 & "J")
                                End If
                            End With
                        Next

                        Using g As Graphics = Graphics.FromImage(Me.thisList.Image)
                            With Me.thisList
                                g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                                CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(.Width, .Height), Color.Black, 50)
                            End With
                            ' Lines are drawn 15px apart; j counts from 0 while the Collection is
                            ' read with j + 1 because it is 1-based.
                            For j As Integer = 0 To painting.Count - 1
                                With DirectCast(painting.Item(j + 1), GraphicsHelpers.TextLine)
                                    GraphicsHelpers.DrawRichText(g, .GetDisplayText(), Painter.SmallFont, .GetBoundsOffset(0, j * 15, Me.thisList.Width, 15), Color.White, StringAlignment.Near, True)
                                End With
                            Next
                        End Using

                        With Me.thisList
                            .Refresh()
                            .Visible = True
                        End With

                        ' The stage's Level picks the lower box: only TouristSite fills lastList
                        ' with its season-end yield, and every other type hides it.
                        Dim data As CharacterRecord2 = Painter.IslandCatalog.FindStage(id)
                        Select Case CType(data.Level, GameLabels.FacilityType)
                            Case GameLabels.FacilityType.TouristSite
                                ' The same collection is emptied and reused for the single yield
                                ' line.
                                painting.Clear()
                                Dim t As GameLabels.ShopGoods = CType(data.Score, GameLabels.ShopGoods)
                                Dim h As String = "季節の終わりに"
                                Select Case t
                                    Case GameLabels.ShopGoods.Hammer
                                        ' Hammer, lumber and the D, C and B resources carry a
                                        ' "*Lv" suffix; the resource and ticket cases print a
                                        ' plain amount, and a goods type with no case keeps just
                                        ' the prefix.
                                        h = h & "ハンマー" & data.Cost & "個*Lv"
                                    Case GameLabels.ShopGoods.Resource
                                        h = h & "資源" & data.Cost
                                    Case GameLabels.ShopGoods.Ticket
                                        h = h & "チケット" & data.Cost & "枚"
                                    Case GameLabels.ShopGoods.Lumber
                                        h = h & "木材" & data.Cost & "*Lv"
                                    Case GameLabels.ShopGoods.ResourceD
                                        h = h & "D資源" & data.Cost & "*Lv"
                                    Case GameLabels.ShopGoods.ResourceC
                                        h = h & "C資源" & data.Cost & "*Lv"
                                    Case GameLabels.ShopGoods.ResourceB
                                        h = h & "B資源" & data.Cost & "*Lv"
                                End Select
                                Painter.AddTextItem(painting, h)

                                Using g As Graphics = Graphics.FromImage(Me.lastList.Image)
                                    With Me.lastList
                                        g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                                        CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(.Width, .Height), Color.Black, 50)
                                    End With
                                    For j As Integer = 0 To painting.Count - 1
                                        With DirectCast(painting.Item(j + 1), GraphicsHelpers.TextLine)
                                            GraphicsHelpers.DrawRichText(g, .GetDisplayText(), Painter.SmallFont, .GetBoundsOffset(0, j * 15, Me.lastList.Width, 15), Color.White, StringAlignment.Near, True)
                                        End With
                                    Next
                                End Using

                                With Me.lastList
                                    .Refresh()
                                    .Visible = True
                                End With
                            Case Else
                                Me.lastList.Visible = False
                        End Select
                    End If
                Case Me.lastName = "陣形"
                    If id = 0 Then
                        Me.thisList.Visible = False
                        Me.lastList.Visible = False
                    Else
                        Dim mformId As Integer = id
                        Dim pList As Collection = Painter.IslandCatalog.SkillList()
                        Dim auraList As Collection = Painter.IslandCatalog.QuestList()
                        Dim group As FourteenFieldRecord = Painter.IslandCatalog.FindItem(id)
                        ' Five slots, one per formation position, filled only for positions 1 to
                        ' group.Value2, so Value2 must not exceed 5.
                        Dim damage(4) As Collection

                        Using g As Graphics = Graphics.FromImage(Me.thisList.Image)
                            With Me.thisList
                                g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                                ' The border covers only the left 280px; the area beyond it, up to
                                ' the 430px width, holds the required-formation list.
                                CommonUtils.DrawBorder(g, New Rectangle(0, 0, 280, .Height), 1, Color.White)
                            End With

                            Dim boxLeft As Integer = 5
                            Dim boxTop As Integer = 5
                            Dim boxWidth As Integer = 50
                            Dim boxHeight As Integer = 20
                            Dim boxPaddingTop As Integer = 5
                            Dim boxPaddingLeft As Integer = 5
                            ' For each position t the first pList row with Second = ID and Third =
                            ' t gives a grid cell: Fourth = 2 and Fifth = 1 place the box at x = 5
                            ' + 55*2 = 115, y = 5 + 25*1 = 30.
                            For t As Integer = 1 To group.Value2
                                damage(t - 1) = New Collection

                                Dim plist002 As FiveFieldRow
                                For Each plist002 In pList
                                    With plist002
                                        If .Second = mformId AndAlso .Third = t Then
                                            Dim x As Integer = boxLeft + (boxWidth + boxPaddingLeft) * .Fourth
                                            Dim y As Integer = boxTop + (boxHeight + boxPaddingTop) * .Fifth
                                            CommonUtils.DrawBorder(g, New Rectangle(x, y, boxWidth, boxHeight), 1, Color.Aqua)
                                            CommonUtils.DrawText(g, CStr(.Third), Painter.MediumFont, New RectangleF(x, y, 20, boxHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                                            ' Collects every aura row for this formation and
                                            ' position; nothing is drawn here, and the results are
                                            ' printed later in lastList.
                                            For Each aura002 As QuadFieldRow In auraList
                                                With aura002
                                                    If .Second = mformId AndAlso .Third = t Then
                                                        ' An odd Fourth gets colour "00ffff" and an even one
                                                        ' "ff0000"; the value itself is stored in NextText
                                                        ' and later read through GetText(0) as a StatBuff.
                                                        If .Fourth Mod 2 = 1 Then
                                                            Dim mcf2 As New Row(2)
                                                            mcf2.AltText = "00ffff"
                                                            mcf2.NextText = .Fourth

                                                            damage(t - 1).Add(mcf2)
                                                        Else
                                                            Dim mcfr As New Row(2)
                                                            mcfr.AltText = "ff0000"
                                                            mcfr.NextText = .Fourth
                                                            damage(t - 1).Add(mcfr)
                                                        End If
                                                    End If
                                                End With
                                            Next

                                            ' Stops at the first matching position row, so each
                                            ' position draws at most one box and collects its
                                            ' auras once.
                                            Exit For
                                        End If
                                    End With
                                Next
                            Next

                            ' Every PetList row whose Value2 is this ID adds a location name from
                            ' Value3 in the right column, 20px per line below the header at y = 0.
                            Dim requiredList As Collection = Painter.IslandCatalog.PetList()
                            Dim descriI As Integer = 1
                            CommonUtils.DrawText(g, "閃くのに必要な陣形", Painter.ListFont, New RectangleF(280, 0, 150, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            For Each pi001 As ThreeIntPairRecord In requiredList
                                With pi001
                                    If .Value2 = mformId Then
                                        CommonUtils.DrawText(g, Painter.Expedition.GetLocationName(.Value3), Painter.ListFont, New RectangleF(280, descriI * 20, 150, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                                        descriI += 1
                                    End If
                                End With
                            Next
                        End Using

                        With Me.thisList
                            .Refresh()
                            .Visible = True
                        End With

                        Using g As Graphics = Graphics.FromImage(Me.lastList.Image)
                            With Me.lastList
                                g.DrawImage(Me.DisplayBox.Image, 0, 0, New Rectangle(.Left, .Top, .Width, .Height), GraphicsUnit.Pixel)
                                CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(.Width, .Height), Color.Black, 50)
                            End With

                            Dim painting As String

                            Dim iX As Integer = 0
                            Dim iW As Integer = Me.lastList.Width
                            Dim iH As Integer = 20
                            Dim iY As Integer = 0
                            Dim iGet As Boolean = False
                            painting = ""
                            ' Value4, Value5 and Value6 are the three fixed effects, drawn at y =
                            ' 0, 20 and 40; a value of 0 or less prints "なし", otherwise IsGateOpen
                            ' chooses the "(獲得済み)" or "(未獲得)" suffix.
                            If group.Value4 > 0 Then
                                iGet = Painter.Expedition.IsGateOpen(group.Value4)
                                If iGet = True Then
                                    painting = "(獲得済み)"
                                Else
                                    painting = "(未獲得)"
                                End If
                                Dim fIp1 As IntStringIntRecord = Painter.IslandCatalog.FindMonster(group.Value4)
                                CommonUtils.DrawText(g, "固定全体効果1 " & fIp1.Label & painting, Painter.MediumFont, _
                                       New RectangleF(iX, iY, iW, iH), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                            Else
                                CommonUtils.DrawText(g, "固定全体効果1 なし", Painter.MediumFont, _
                                       New RectangleF(iX, iY, iW, iH), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                            End If
                            If group.Value5 > 0 Then
                                iGet = Painter.Expedition.IsGateOpen(group.Value5)
                                If iGet = True Then
                                    painting = "(獲得済み)"
                                Else
                                    painting = "(未獲得)"
                                End If
                                Dim fIp2 As IntStringIntRecord = Painter.IslandCatalog.FindMonster(group.Value5)
                                CommonUtils.DrawText(g, "固定全体効果2 " & fIp2.Label & painting, Painter.MediumFont, _
                                       New RectangleF(iX, iY + 20, iW, iH), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                            Else
                                CommonUtils.DrawText(g, "固定全体効果2 なし", Painter.MediumFont, _
                                       New RectangleF(iX, iY + 20, iW, iH), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                            End If
                            If group.Value6 > 0 Then
                                iGet = Painter.Expedition.IsGateOpen(group.Value6)
                                If iGet = True Then
                                    painting = "(獲得済み)"
                                Else
                                    painting = "(未獲得)"
                                End If
                                Dim fIp3 As IntStringIntRecord = Painter.IslandCatalog.FindMonster(group.Value6)
                                CommonUtils.DrawText(g, "固定全体効果3 " & fIp3.Label & painting, Painter.MediumFont, _
                                       New RectangleF(iX, iY + 40, iW, iH), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                            Else
                                CommonUtils.DrawText(g, "固定全体効果3 なし", Painter.MediumFont, _
                                       New RectangleF(iX, iY + 40, iW, iH), Color.White, StringAlignment.Near, StringAlignment.Near, True)
                            End If

                            ' Positions that never got a collection stay Nothing, so the loop
                            ' checks for Nothing as well as for an empty collection.
                            Dim broomDescriptionD As New Collection '性能説明
                            For i3 As Integer = 0 To 4
                                If IsNothing(damage(i3)) = False AndAlso damage(i3).Count > 0 Then
                                    Painter.AddTextItem(broomDescriptionD, (i3 + 1) & "の個別効果")

                                    For Each n002 As Row In damage(i3)
                                        Painter.AddTextItem(broomDescriptionD, Painter.Labels.StatBuffLabel(CType(n002.GetText(0), GameLabels.StatBuff)), , n002.GetAltText(0), , , , 200)
                                    Next

                                    ' An empty white line separates one position's effects from
                                    ' the next.
                                    Painter.AddTextItem(broomDescriptionD, "", , "ffffff", , , , 300)
                                End If
                            Next

                            For lLine As Integer = 1 To broomDescriptionD.Count
                                With DirectCast(broomDescriptionD(lLine), GraphicsHelpers.TextLine)
                                    GraphicsHelpers.DrawRichText(g, .GetDisplayText(), Painter.MediumFont, .GetBoundsAt(((lLine - 1) \ 11) * 200, 80 + ((lLine - 1) Mod 11) * 20), .GetColor(), StringAlignment.Near, True)
                                End With
                            Next

                        End Using

                        With Me.lastList
                            .Refresh()
                            .Visible = True
                        End With

                    End If
            End Select

        End If
    End Sub

End Class
