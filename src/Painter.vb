''' <summary>
''' Holds the program's shared state objects, fonts, image cache and layout numbers, and paints many
''' of the game's screen elements from them: the top status bar, island and map-tile panels, tile,
''' trade and history details, ship and character cards, delivery requests, the minimap and
''' battle-scene units. Each drawing routine reads live values straight from the module-level state
''' objects and from IslandCatalog lookups, so those objects must be assigned before the first draw.
''' Routines that take a Graphics paint at the offset they are given. Routines that take a
''' PictureBox redraw into its existing Image, starting from a darkened crop of a source background
''' taken at the target's own position, then call Refresh, and most of them also toggle Visible.
''' Text is usually gathered first as TextLine items, often through AddTextItem, and then drawn in
''' one pass with GraphicsHelpers.DrawRichText.
''' </summary>
Module Painter
    Public Session As XmlSettingsStore
    Public MainForm As Form
    Public Const ResourceKey As String = "krpe3"
    Public Const GameTitle As String = "王国見聞録Ⅲ"
    ''' <summary>
    ''' Labels through Expedition are declared without New, so they stay Nothing until something
    ''' assigns them; every drawing routine below dereferences them directly and would fail with a
    ''' null reference if called earlier.
    ''' </summary>
    Public Labels As GameLabels
    Public CompanyState As EconomyState
    Public WorldState As BountyBoard
    Public Finance As GameWorld
    Public FleetState As FleetManager
    Public Expedition As GameSave

    ''' <summary>
    ''' Pixel sizes of screen parts. Several match literals used below: 130 for a map tile in
    ''' DrawTile, 160 for the character card in DrawShipDetail, 200x150 for the tile info and ship
    ''' card panels, 250 for the delivery panel and minimap width, 280 for the trade panel and
    ''' 400x230 for the assignment panel.
    ''' </summary>
    Public Const PortraitSize As Integer = 130
    Public Const ShipPanelSize As Integer = 160
    Public Const ShipIconSize As Integer = 160
    Public Const IslandImageWidth As Integer = 360
    Public Const IslandImageHeight As Integer = 260
    Public Const PanelWidth As Integer = 200
    Public Const PanelHeight As Integer = 150
    Public Const Margin As Integer = 10
    Public Const TileSize As Integer = 40
    Public Const DetailPanelWidth As Integer = 400
    Public Const RoutePanelHeight As Integer = 230
    Public Const InfoPanelWidth As Integer = 200
    Public Const SmallPanelWidth As Integer = 120
    Public Const ShopPanelWidth As Integer = 280
    Public Const MiniPanelWidth As Integer = 135
    Public Const ExpeditionWidth As Integer = 250
    Public Const MinimapSize As Integer = 100
    Public Const AutoRefresh As Boolean = True

    ''' <summary>
    ''' These helpers are created when the module initializes, so unlike the state objects above
    ''' they can be used at once. ImageStore.GetBitmap is the single source of every image key drawn
    ''' in this module.
    ''' </summary>
    Public Items As FileHelper = New FileHelper
    Public DataFile As FileHelper = New FileHelper
    Public ImageStore As ImageCache = New ImageCache
    Public Config As ConfigData = New ConfigData
    Public LocalText As ReportBuilder = New ReportBuilder

    Public Punctuation As String = "/:;.,\"
    ''' <summary>
    ''' Every font uses the MS UI Gothic family and is created once and shared by all routines. If
    ''' that family is not installed, System.Drawing substitutes a default family rather than
    ''' throwing, so the layouts below keep working but may measure differently.
    ''' </summary>
    Public SmallFont As Font = New Font("MS UI Gothic", 9)
    Public BodyFont As Font = New Font("MS UI Gothic", 10)
    Public ListFont As Font = New Font("MS UI Gothic", 11)
    Public MediumFont As Font = New Font("MS UI Gothic", 12)
    Public LargeFont As Font = New Font("MS UI Gothic", 13)
    Public HeadingFont As Font = New Font("MS UI Gothic", 14)
    Public BoldHeadingFont As Font = New Font("MS UI Gothic", 14, FontStyle.Bold)
    Public TitleFont As Font = New Font("MS UI Gothic", 16)
    Public BoldTitleFont As Font = New Font("MS UI Gothic", 16, FontStyle.Bold)
    Public HugeBoldFont As Font = New Font("MS UI Gothic", 18, FontStyle.Bold)

    ''' <summary>
    ''' IslandCatalog serves the static lookup records (Find* methods and lists such as GuildList
    ''' and SkillList) that the drawing routines join against the live state objects.
    ''' </summary>
    Public IslandCatalog As GameDataStore = New GameDataStore
    Public Roster As RecordStore = New RecordStore

    Public Sub LogTrace(ByVal message As String, Optional ByVal detail As String = "")
        Dim trace As New System.Diagnostics.StackTrace
    End Sub

    ''' <summary>
    ''' Paints the 1120x40 strip at the top of g: an optional background crop, the maininfo frame, a
    ''' season icon, then two rows of values at fixed x positions, the first near y 2-4 and the
    ''' second at y 22. Values are collected as TextLine items and drawn together at the end, so the
    ''' order of .Add calls only decides which text is painted over which.
    ''' </summary>
    Public Sub DrawStatusBar(ByRef g As System.Drawing.Graphics, Optional ByVal backgroundKey As String = "")
        ' With the source rectangle starting at (0,0), the background's own top-left 1120x40 area
        ' is copied, which lines up because the strip itself sits at the origin. The season icon
        ' that follows is keyed by the index, so index 2 gives "season2".
        If backgroundKey <> "" Then
            g.DrawImage(ImageStore.GetBitmap(backgroundKey), 0, 0, New Rectangle(0, 0, 1120, 40), GraphicsUnit.Pixel)
        End If
        g.DrawImage(ImageStore.GetBitmap("maininfo"), 0, 0, New Rectangle(0, 0, 1120, 40), GraphicsUnit.Pixel)

        '季節
        g.DrawImage(ImageStore.GetBitmap("season" & CompanyState.GetSeasonIndex), 0, 0, New Rectangle(0, 0, 40, 40), GraphicsUnit.Pixel)

        Dim lines As New Collection
        ' Lines in the first row sit at y 2 or 4 and those in the second row at y 22. Alignment
        ' Far right-aligns a number inside its box, so growing values keep their right edge fixed
        ' against the frame.
        With lines
            '日付
            Dim yearLine As TextLine = New TextLine(CompanyState.GetYear, 40, 4, 30, 16)
            yearLine.Alignment = StringAlignment.Far
            .Add(yearLine)
            Dim turnLine As TextLine = New TextLine(CompanyState.GetTurnOfYear, 105, 4, 25, 16)
            turnLine.Alignment = StringAlignment.Far
            .Add(turnLine)

            'お金
            Dim goldLine As TextLine = New TextLine(CompanyState.Gold.ToString("#,0"), 200, 2, 80, 16)
            ' The "#,0" format adds group separators and drops decimals, so a Gold of 1234567 is
            ' shown as 1,234,567.
            goldLine.Alignment = StringAlignment.Far
            .Add(goldLine)

            '維持費
            Dim upkeepLine As TextLine = New TextLine(CompanyState.CalculateScore.ToString("#,0"), 290, 2, 60, 16)
            ' The value turns red whenever it exceeds the current gold; for example a score of
            ' 5,000 against 4,000 gold is red, while equal values stay in the default colour.
            ' CalculateScore is evaluated twice, once for the text and once for this comparison.
            If CompanyState.CalculateScore > CompanyState.Gold Then
                upkeepLine.BaseColorHex = "ff0000"
            End If
            .Add(upkeepLine)

            Dim energyLine As TextLine = New TextLine(CompanyState.Energy, 360, 2, 35, 16)
            energyLine.Alignment = StringAlignment.Far
            .Add(energyLine)

            Dim capacityLine As TextLine = New TextLine(CompanyState.GetCapacity(15), 405, 2, 35, 16)
            .Add(capacityLine)
            Dim fameLine As TextLine = New TextLine(CompanyState.Fame, 460, 2, 35, 16)
            fameLine.Alignment = StringAlignment.Far
            .Add(fameLine)
            Dim bonusLine As TextLine = New TextLine(FleetState.SumModuleBonus, 505, 2, 35, 16)
            .Add(bonusLine)
            Dim pointsLine As TextLine = New TextLine(FleetState.CalculateFleetPoints, 560, 2, 35, 16)
            pointsLine.Alignment = StringAlignment.Far
            .Add(pointsLine)

            Dim levelLine As TextLine = New TextLine(CompanyState.Level, 605, 2, 35, 16)
            .Add(levelLine)
            Dim hammersLine As TextLine = New TextLine(CompanyState.Hammers, 660, 2, 35, 16)
            .Add(hammersLine)
            Dim lumberLine As TextLine = New TextLine(CompanyState.Lumber, 720, 2, 60, 16)
            .Add(lumberLine)

            Dim membersLine As TextLine = New TextLine(Finance.CountActiveMembers, 800, 2, 40, 16)
            .Add(membersLine)

            Dim activeLine As TextLine = New TextLine(WorldState.CountActive, 860, 2, 40, 16)
            .Add(activeLine)

            ' A nonzero WorldState.Gold is used as an event id. Its record supplies a slot
            ' (StartDay) and an action (TriggerX), which are joined with "の" into a single line in
            ' the smaller ListFont at x 900.
            If WorldState.Gold > 0 Then
                Dim mount As EventRecord = IslandCatalog.FindMount(WorldState.Gold)
                Dim mountText As String = WorldState.GetSlotDisplayName(mount.StartDay) & "の" & Labels.FacilityActionLabel(mount.TriggerX)
                Dim mountLine As TextLine = New TextLine(mountText, 900, 2, 220, 16)
                mountLine.SetFont(ListFont)
                .Add(mountLine)
            End If

            Dim climateLine As TextLine = New TextLine(Labels.QualityRankLabel(CompanyState.Climate), 75, 22, 40, 16)
            climateLine.Alignment = StringAlignment.Center
            .Add(climateLine)
            ' A Health of 0 is shown as the literal なし; any other value is converted to text
            ' through Labels.TagKindLabel.
            If WorldState.Health = 0 Then
                Dim noTagLine As TextLine = New TextLine("なし", 180, 22, 70, 16)
                .Add(noTagLine)
            Else
                Dim tagLine As TextLine = New TextLine(Labels.TagKindLabel(WorldState.Health), 180, 22, 70, 16)
                .Add(tagLine)
            End If

            Dim i As Integer
            ' The loop runs downward, so index 4 lands leftmost: x = 360 + (4 - i) * 60 puts i = 4
            ' at 360 and i = 0 at 600. The workshop loop below uses the same scheme from 660 to
            ' 900.
            For i = 4 To 0 Step -1
                Dim valueLine As TextLine = New TextLine(CompanyState(i), 360 + (4 - i) * 60, 22, 40, 16)
                .Add(valueLine)
            Next

            Dim w As Integer
            For w = 4 To 0 Step -1
                Dim workshopLine As TextLine = New TextLine(CompanyState.GetWorkshopLevel(w), 660 + (4 - w) * 60, 22, 40, 16)
                .Add(workshopLine)
            Next

            Dim requestLine As TextLine = New TextLine(WorldState.GetRequestCount, 960, 22, 40, 16)
            .Add(requestLine)

            Dim line As TextLine
            ' Each TextLine supplies its own text, font, bounds, colour and alignment, so any
            ' SetFont or Alignment set earlier takes effect only here.
            For Each line In lines
                With line
                    GraphicsHelpers.DrawRichText(g, .GetDisplayText, .GetFont, .GetBounds, .GetColor, .Alignment, True)
                End With
            Next
        End With
    End Sub

    ''' <summary>
    ''' Ids outside 1 to 20 draw nothing at all, not even the background. The panel is 360x260 at
    ''' (x, y) and layers the frame image, the island name, five large figures, a weather icon, a
    ''' 14-cell production grid, an optional specialty icon and two counts in the bottom-right
    ''' corner.
    ''' </summary>
    Public Sub DrawIslandPanel(ByRef g As System.Drawing.Graphics, ByVal islandId As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal backgroundKey As String = "")
        If islandId >= 1 AndAlso islandId <= 20 Then
            If backgroundKey <> "" Then
                ' The source rectangle starts at (x, y) rather than (0, 0), so the crop comes from
                ' the part of the background that sits under the panel, which makes the panel
                ' appear drawn over the scene. Other routines here crop their backgrounds the same
                ' way.
                g.DrawImage(ImageStore.GetBitmap(backgroundKey), x, y, New Rectangle(x, y, 360, 260), GraphicsUnit.Pixel)
            End If
            g.DrawImage(ImageStore.GetBitmap("島情報"), x, y, New Rectangle(0, 0, 360, 260), GraphicsUnit.Pixel)

            Dim counters As ProfileCounters = WorldState.GetCounters(islandId)

            Dim island As UnitRecord2 = IslandCatalog.FindWeapon(islandId)
            Dim guilds As Collection = IslandCatalog.GuildList

            '名称
            CommonUtils.DrawText(g, island.UnitName, BoldTitleFont, New RectangleF(70 + x, y + 0, 250, 40), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            Dim lines As Collection = New Collection
            Dim line1 As TextLine = New TextLine(counters.Value3, 310 + x, 75 + y + 10, 50, 35)
            line1.SetFont(HugeBoldFont)
            lines.Add(line1)
            Dim line2 As TextLine = New TextLine(counters.Value4, 40 + x, 75 + y, 70, 35)
            line2.SetFont(HugeBoldFont)
            line2.Alignment = StringAlignment.Far
            lines.Add(line2)
            Dim line3 As TextLine = New TextLine(WorldState.GetOffset(counters.Value3), 135 + x, 75 + y + 10, 81, 35)
            line3.SetFont(HugeBoldFont)
            lines.Add(line3)
            Dim line4 As TextLine = New TextLine(WorldState.CalculateValue(counters.Value1, GameLabels.TerrainType.Plain), 240 + x, 40 + y + 10, 100, 35)
            line4.SetFont(HugeBoldFont)
            lines.Add(line4)

            Dim line5 As TextLine = New TextLine(counters.Value5, 105 + x, 40 + y + 5, 40, 35)
            line5.Alignment = StringAlignment.Far
            line5.SetFont(HugeBoldFont)
            lines.Add(line5)

            Dim line As TextLine
            For Each line In lines
                With line
                    GraphicsHelpers.DrawRichText(g, .GetDisplayText, .GetFont, .GetBounds, .GetColor, .Alignment, True)
                End With
            Next

            '天気
            g.DrawImage(ImageStore.GetBitmap("天気"), 10 + x, 40 + y, New Rectangle(0, (counters.Value2 - 1) * 40, 40, 40), GraphicsUnit.Pixel)

            ' The weather icon drawn just above takes row Value2 - 1 of a sheet made of 40-pixel
            ' rows, so Value2 1 reads y 0 and Value2 3 reads y 80. The loop then lays out 14 cells
            ' in rows of 5: i = 1 gives (x+47, y+110), i = 6 gives (x+47, y+160) and i = 14 gives
            ' (x+263, y+210).
            Dim i As Integer
            For i = 1 To 14
                Dim px As Integer = ((i - 1) Mod 5 + 1) * 72 - 25 + x
                Dim py As Integer = 110 + ((i - 1) \ 5) * 50 + y

                Dim rate As FourIntSetRecord
                ' Only the first guild record whose Value2 equals the island's Value1 and whose
                ' Value3 equals the cell number picks the production icon; cells with no match get
                ' none. The icon key is 生産量 followed by Value4.
                For Each rate In guilds
                    With rate
                        If .Value2 = counters.Value1 AndAlso .Value3 = i Then
                            g.DrawImage(ImageStore.GetBitmap("生産量" & CStr(.Value4)), px, py, New Rectangle(0, 0, 25, 27), GraphicsUnit.Pixel)
                            Exit For
                        End If
                    End With
                Next

                '数
                Dim capacityText As String = CompanyState.GetCapacity(i)
                ' Each cell's count is drawn right-aligned just below its icon, and the same text
                ' is then passed back through SetCapacity for that cell.
                CommonUtils.DrawText(g, capacityText, BoldHeadingFont, New RectangleF(px - 5, py + 25, 30, 30), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                CompanyState.SetCapacity(i, capacityText)
            Next

            ' The specialty icon appears only when the island names a resource and the capacity
            ' count at the resource's Speed index has reached its Defense value; otherwise the
            ' corner stays empty.
            If island.Endurance > 0 Then
                Dim resource As ProfileRecord = IslandCatalog.FindEnemy(island.Endurance)
                If CompanyState.GetCapacity(resource.Speed) >= resource.Defense Then
                    '背景
                    g.DrawImage(ImageStore.GetBitmap("枠特産品"), x + 304, y + 0, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                    '品物
                    g.DrawImage(ImageStore.GetBitmap(WorldState.FormatTurnCode(resource.RecordId)), x + 307, y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                End If
            End If

            ' Both counts are drawn near-aligned in 25x25 boxes stacked at y+210 and y+235 on the
            ' right edge.
            CommonUtils.DrawText(g, WorldState.CountMerchants(islandId), BoldHeadingFont, New RectangleF(x + 320, y + 210, 25, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            CommonUtils.DrawText(g, WorldState.CountSales(islandId), BoldHeadingFont, New RectangleF(x + 320, y + 235, 25, 25), Color.White, StringAlignment.Near, StringAlignment.Center, False)

        End If

    End Sub

    ''' <summary>
    ''' Draws one 130x130 map tile at pos in layers: background crop, terrain, specialty icon,
    ''' facility overlays, star row and a white border. Slots for which HasSlot is False are skipped
    ''' entirely. The layer order matters because each DrawImage paints over the previous ones.
    ''' </summary>
    Public Sub DrawTile(ByRef g As System.Drawing.Graphics, ByVal col As Integer, ByVal row As Integer, ByVal pos As Point, ByVal backgroundKey As String, Optional ByVal terrainOverride As Integer = 0)

        '範囲外なら
        If WorldState.HasSlot(col, row) = False Then Exit Sub

        Dim slotKey As Integer = WorldState.GetSlotKey(col, row)
        Dim slot As ExtendedCounters = WorldState.FindSlot(slotKey)

        ' Crops the background at the tile's own position (pos.X, pos.Y), so the tile blends with
        ' the scene behind it. The terrain layer that follows uses slot.Value5 unless
        ' terrainOverride is nonzero, in which case the override is passed to GetTerrainName
        ' instead.
        g.DrawImage(ImageStore.GetBitmap(backgroundKey), pos.X, pos.Y, New Rectangle(pos.X, pos.Y, 130, 130), GraphicsUnit.Pixel)

        '地質別背景タイル
        If terrainOverride = 0 Then
            g.DrawImage(ImageStore.GetBitmap(WorldState.GetTerrainName(slot.Value4, slot.Value5)), pos.X, pos.Y, New Rectangle(0, 0, 130, 130), GraphicsUnit.Pixel)
        Else
            g.DrawImage(ImageStore.GetBitmap(WorldState.GetTerrainName(slot.Value4, terrainOverride)), pos.X, pos.Y, New Rectangle(0, 0, 130, 130), GraphicsUnit.Pixel)
        End If

        ' A nonzero Value8 puts the specialty frame in the top-right corner: 130 - 56 = 74 pixels
        ' from the left. The item image is inset by 3 pixels inside that frame.
        If slot.Value8 > 0 Then
            '背景
            g.DrawImage(ImageStore.GetBitmap("枠特産品"), pos.X + 130 - 56, pos.Y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
            '品物
            g.DrawImage(ImageStore.GetBitmap(WorldState.FormatTurnCode(slot.Value8)), pos.X + 130 - 53, pos.Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
        End If

        Dim current As ExtendedCounters = slot
        ' Facility overlays apply only when Value5 is nonzero; the stage record's Level is cast to
        ' the facility kind that drives the Select Case.
        If current.Value5 > 0 Then
            Dim stage As CharacterRecord2 = IslandCatalog.FindStage(current.Value5)
            Dim kind As GameLabels.FacilityType = CType(stage.Level, GameLabels.FacilityType)

            Select Case kind
                Case GameLabels.FacilityType.Labyrinth
                    ' The Labyrinth branch links the tile (through current.Value1) to an explorer
                    ' id, whose catalog record and live progress are read separately.
                    Dim explorerId As Integer = Expedition.FindEquipmentId(current.Value1)
                    Dim site As TenFieldRecord = IslandCatalog.FindCharacter(explorerId)
                    Dim explorer As ResourceBlock = Expedition.GetExplorer(explorerId)
                    ' An unexplored site is covered with the 立ち入り禁止 image instead of showing
                    ' stars. The treasure icon check further down runs either way.
                    If Expedition.IsExplorerFound(explorerId) = False Then
                        g.DrawImage(ImageStore.GetBitmap("立ち入り禁止"), pos.X, pos.Y, New Rectangle(0, 0, 130, 130), GraphicsUnit.Pixel)
                    Else
                        Dim s As Integer
                        For s = 1 To site.Value2

                            ' Stars fill rows of 5 from the bottom up, 20 pixels apart: s = 1 is
                            ' at (15, 110) inside the tile, s = 5 at (95, 110) and s = 6 wraps to
                            ' (15, 90).
                            Dim starX As Integer = pos.X + 15 + ((s - 1) Mod 5) * 20
                            Dim starY As Integer = pos.Y + 110 - ((s - 1) \ 5) * 20

                            '星
                            g.DrawImage(ImageStore.GetBitmap("星gold15"), starX, starY, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
                        Next
                    End If

                    ' A locked explorer shows the treasure item in the top-right frame, keyed "ti"
                    ' plus site.Value4 padded to three digits, so 7 becomes ti007. It uses the
                    ' same corner as the specialty icon and is drawn after it, so it covers that
                    ' icon.
                    If explorer.IsLocked = True Then
                        '枠
                        g.DrawImage(ImageStore.GetBitmap("枠空欄"), pos.X + 130 - 56, pos.Y, New Rectangle(0, 0, 56, 56), GraphicsUnit.Pixel)
                        '品物
                        g.DrawImage(ImageStore.GetBitmap("ti" & site.Value4.ToString("000")), pos.X + 130 - 53, pos.Y + 3, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    End If

            End Select

            ' Value9 and Value12 above zero add small corner markers. The first sits at the
            ' bottom-left above the star row and the second at the bottom-right.
            If current.Value9 > 0 Then
                g.DrawImage(ImageStore.GetBitmap("建物不満"), pos.X + 5, pos.Y + 130 - 25 - 20, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
            End If

            If current.Value12 > 0 Then
                g.DrawImage(ImageStore.GetBitmap("建物ダメージ"), pos.X + 130 - 25, pos.Y + 130 - 20 - 20, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
            End If

        End If

        ' This star row runs along the tile's bottom edge, one 15-pixel star every 20 pixels from
        ' x+15. It sits outside the Value5 check, so any slot with a positive Value7 shows it.
        If current.Value7 > 0 Then
            Dim star As Integer
            For star = 1 To current.Value7
                g.DrawImage(ImageStore.GetBitmap("星gold15"), pos.X + 15 + (star - 1) * 20, pos.Y + 130 - 20, New Rectangle(0, 0, 15, 15), GraphicsUnit.Pixel)
            Next

        End If

        current = Nothing

        CommonUtils.DrawBorder(g, New Rectangle(pos.X, pos.Y, 130, 130), 1, Color.White)
    End Sub

    ''' <summary>
    ''' Fills a 200x150 half-dark panel at (x, y) with the slot name and lines chosen by slot state.
    ''' A facility that is not flagged gets kind-specific details. A flagged facility gets build,
    ''' upgrade and operating figures. An empty slot gets its price and purchase state. All lines
    ''' are finally drawn in BodyFont and left-aligned, whatever font or alignment each TextLine
    ''' holds.
    ''' </summary>
    Public Sub DrawTileInfo(ByRef g As System.Drawing.Graphics, ByVal slotKey As Integer, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0)

        '背景
        Dim slot As ExtendedCounters = WorldState.FindSlot(slotKey)
        CommonUtils.OverlayColorOnGraphics(g, New Point(x, y), New Size(200, 150), Color.Black, 50)

        '名称
        CommonUtils.DrawText(g, WorldState.GetSlotDisplayName(slotKey), MediumFont, New Rectangle(x, y, 200, 20), Color.White, StringAlignment.Center, StringAlignment.Center, False)

        Dim lines As Collection = New Collection
        Dim current As ExtendedCounters = slot
        If current.Value5 > 0 Then
            Dim stage As CharacterRecord2 = IslandCatalog.FindStage(current.Value5)
            Dim kind As GameLabels.FacilityType = CType(stage.Level, GameLabels.FacilityType)

            ' For a slot with a facility, Flag1 False selects the per-kind information below,
            ' while Flag1 True selects the construction and operating figures in the Else branch.
            If current.Flag1 = False Then

                Select Case kind

                    Case GameLabels.FacilityType.Labyrinth
                        ' The explorer is looked up from slotKey itself here, whereas DrawTile
                        ' passes the slot's Value1.
                        Dim explorerId As Integer = Expedition.FindEquipmentId(slotKey)
                        Dim site As TenFieldRecord = IslandCatalog.FindCharacter(explorerId)
                        Dim explorer As ResourceBlock = Expedition.GetExplorer(explorerId)

                        ' The size and difficulty lines share y+20 and are placed 100 pixels
                        ' apart. The cost line below appends J to the amount returned by
                        ' CalcUpgradeCost.
                        Dim sizeLine As TextLine = New TextLine("大きさ " & site.Value3, x, y + 20, 60, 15)
                        lines.Add(sizeLine)
                        Dim difficultyLine As TextLine = New TextLine("難易度 " & site.Value2, x + 100, y + 20, 60, 15)
                        lines.Add(difficultyLine)

                        Dim costLine As TextLine = New TextLine("探索費用 " & Expedition.CalcUpgradeCost(explorerId) & "J", x, y + 35, 80, 15)
                        lines.Add(costLine)

                        ' An active explorer shows progress: rate in percent, treasure name once
                        ' IsLocked is set (otherwise 未発見), and two counters. An inactive one shows
                        ' what is required instead.
                        If explorer.IsActive = True Then
                            Dim rateLine As TextLine = New TextLine("探索率 " & explorer.Capacity & "%", x, y + 50, 200, 15)
                            lines.Add(rateLine)

                            Dim treasureLine As TextLine = New TextLine("", x, y + 65, 200, 15)
                            If explorer.IsLocked = True Then
                                treasureLine.Template = "財宝 " & Finance.GetPersonName(site.Value4)
                            Else
                                treasureLine.Template = "財宝 未発見"
                            End If
                            lines.Add(treasureLine)

                            Dim triesLine As TextLine = New TextLine("探索回数 " & explorer.Cooldown & "回", x, y + 80, 100, 15)
                            lines.Add(triesLine)

                            Dim completedLine As TextLine = New TextLine("探索完了回数 " & explorer.Reserve & "回", x, y + 95, 100, 15)
                            lines.Add(completedLine)
                        Else
                            Dim grade As Integer = 0
                            Dim count As Integer = 0
                            ' ResolveSkillSlot fills grade and count through its ByRef arguments;
                            ' both start at 0, so those are the values shown if it leaves them
                            ' unchanged.
                            Expedition.ResolveSkillSlot(explorerId, grade, count)
                            Dim permitLine As TextLine = New TextLine(Labels.TicketGradeLabel(grade) & count & "枚で許可", x, y + 50, 200, 15)
                            lines.Add(permitLine)
                            ' The required total level comes first, followed by the current
                            ' Finance.SumLevels in parentheses for comparison.
                            Dim requiredLine As TextLine = New TextLine("必要な合計Lv" & Expedition.GetExplorerPower(explorerId) & "(" & Finance.SumLevels & ")", x, y + 70, 200, 15)
                            lines.Add(requiredLine)
                        End If

                    Case GameLabels.FacilityType.Workshop
                        Dim weaponGroup As GameLabels.WeaponGroup = Finance.GetFacilityKind(current.Value2)
                        ' -10000 is AddTextItem's sentinel for no numeric value, and the two empty
                        ' strings keep the default colours.
                        AddTextItem(lines, "作成アイテム " & Labels.WeaponGroupLabel(weaponGroup), -10000, "", "", x, y + 20, 60, 15, StringAlignment.Near)

                    ' A Market adds no lines, so only the name header appears for it.
                    Case GameLabels.FacilityType.Market

                    Case Else
                        ' When CanPlace returns True, only an Arena adds lines and any other kind
                        ' shows just the name. When it returns False, the buyout state is shown
                        ' instead.
                        If WorldState.CanPlace(current.Value5, False) = True Then
                            If kind = GameLabels.FacilityType.Arena Then
                                ' Once the rank is unlocked, the tournament details use MirrorRow
                                ' of the current turn of the year as the entrant count and read
                                ' that ranking's plot for the entry and win counts; AutoExplore
                                ' True shows 参加済み instead.
                                If Expedition.IsRankUnlocked = True Then
                                    If Expedition.AutoExplore = False Then
                                        Dim info As String = "ランク" & current.Value7 & "大会開催" & vbCrLf & "参加可能人数 " & Expedition.MirrorRow(CompanyState.GetTurnOfYear) & "人" & vbCrLf
                                        Dim plot As SextetStatus = Expedition.GetPlot(current.Value7, Expedition.MirrorRow(CompanyState.GetTurnOfYear))
                                        info &= "参加回数 " & plot.Fourth & "回" & vbCrLf
                                        info &= "優勝回数 " & plot.Fifth & "回"
                                        Dim infoLine As TextLine = New TextLine(info, x, y + 20, 200, 15)
                                        lines.Add(infoLine)
                                    Else
                                        Dim joinedLine As TextLine = New TextLine("参加済み", x, y + 20, 200, 15)
                                        lines.Add(joinedLine)
                                    End If
                                Else
                                    ' Without the unlock, a five-line schedule for turns 4 to 8 is
                                    ' built. The test t < firstTurn + 5 holds for every t in the
                                    ' loop, so each line, the last one included, ends with vbCrLf.
                                    Dim firstTurn As Integer = 4
                                    Dim schedule As String = "今日は休み 開催は" & vbCrLf
                                    Dim t As Integer
                                    For t = firstTurn To firstTurn + 4
                                        schedule &= t & "Turn " & Expedition.MirrorRow(t) & "人用大会"
                                        If t < firstTurn + 5 Then
                                            schedule &= vbCrLf
                                        End If
                                    Next

                                    Dim scheduleLine As TextLine = New TextLine(schedule, x, y + 20, 200, 15)
                                    lines.Add(scheduleLine)
                                End If
                            End If
                        Else
                            ' The buyout check looks up the site for Value1 with 1 as the second
                            ' argument; a claimed site shows the total cost from GetSlotTotalCost
                            ' followed by J.
                            Dim siteId As Integer = WorldState.FindSiteId(current.Value1, 1)

                            If WorldState.IsClaimed(siteId) = True Then
                                Dim totalCost As Integer = WorldState.GetSlotTotalCost(current.Value1)
                                Dim buyLine As TextLine = New TextLine("買収可" & vbCrLf & "買収金額" & totalCost & "J", x, y + 20, 200, 15)
                                lines.Add(buyLine)
                            Else
                                Dim noBuyLine As TextLine = New TextLine("買収不可", x, y + 20, 200, 15)
                                lines.Add(noBuyLine)
                            End If

                        End If

                End Select
            Else
                Dim building As CharacterRecord2 = IslandCatalog.FindStage(current.Value5)
                Dim buildKind As GameLabels.FacilityType = CType(building.Level, GameLabels.FacilityType)
                ' Level 0 shows construction progress as Value11 over the cost for level 1. From
                ' level 1 on, pending progress below level 5 shows renovation toward the next
                ' level; for example Value7 2 with Value11 30 shows 30 over the level-3 cost.
                ' Otherwise the current level's cost is shown twice, which reads as complete.
                If current.Value7 = 0 Then
                    Dim buildLine As TextLine = New TextLine("建設 " & current.Value11 & " / " & WorldState.GetBuildCost(current.Value5, current.Value7 + 1), x, y + 20, 200, 15)
                    lines.Add(buildLine)
                Else

                    If current.Value11 > 0 AndAlso current.Value7 < 5 Then
                        Dim upgradeLine As TextLine = New TextLine("改修 " & current.Value11 & " / " & WorldState.GetBuildCost(current.Value5, current.Value7 + 1), x, y + 20, 200, 15)
                        lines.Add(upgradeLine)
                    Else
                        Dim builtLine As TextLine = New TextLine("建設 " & WorldState.GetBuildCost(current.Value5, current.Value7) & " / " & WorldState.GetBuildCost(current.Value5, current.Value7), x, y + 20, 200, 15)
                        lines.Add(builtLine)
                    End If

                    ' The operating figures always fill y+35 to y+80; only the output line at y+95
                    ' and the destination line at y+110 are optional.
                    Dim manageLine As TextLine = New TextLine("経営 " & current.Value10 & " / " & WorldState.GetLevelExpThreshold(current.Value5, current.Value7), x, y + 35, 200, 15)
                    lines.Add(manageLine)

                    Dim damageLine As TextLine = New TextLine("ダメージ " & current.Value12, x, y + 50, 200, 15)
                    lines.Add(damageLine)
                    Dim complaintLine As TextLine = New TextLine("不満 " & current.Value9, x, y + 65, 200, 15)
                    lines.Add(complaintLine)
                    Dim skillLine As TextLine = New TextLine("熟練度 " & current.Value13, x, y + 80, 200, 15)
                    lines.Add(skillLine)

                    ' A Tavern shows profit in J whether or not Value8 is set. Other kinds show
                    ' output in units only when Value8 is positive. Both read GetExtraValue(0),
                    ' the same value DrawScheduleBoard shows as the newest history entry.
                    If current.Value8 > 0 AndAlso buildKind <> GameLabels.FacilityType.Tavern Then
                        Dim outputLine As TextLine = New TextLine("生産量 " & current.GetExtraValue(0) & "個", x, y + 95, 200, 15)
                        lines.Add(outputLine)
                    ElseIf buildKind = GameLabels.FacilityType.Tavern Then
                        Dim profitLine As TextLine = New TextLine("利益 " & current.GetExtraValue(0) & "J", x, y + 95, 200, 15)
                        lines.Add(profitLine)
                    End If
                    If current.Value15 > 0 Then
                        Dim destinationLine As TextLine = New TextLine("輸送先 " & WorldState.GetSlotDisplayName(current.Value15), x, y + 110, 200, 15)
                        lines.Add(destinationLine)
                    End If
                End If
            End If
        Else
            ' An empty slot's price comes from CalculateValue(Value2, Value4) and is followed by
            ' its purchase state on the next line.
            Dim priceLine As TextLine = New TextLine("タイルの値段 " & WorldState.CalculateValue(current.Value2, current.Value4) & "J", x, y + 20, 200, 18)
            lines.Add(priceLine)

            If current.Flag1 = True Then
                Dim boughtLine As TextLine = New TextLine("購入済み", x, y + 40, 200, 18)
                lines.Add(boughtLine)
            Else
                Dim notBoughtLine As TextLine = New TextLine("未購入", x, y + 40, 200, 18)
                lines.Add(notBoughtLine)
            End If
        End If
        current = Nothing

        ' BodyFont and StringAlignment.Near are passed explicitly instead of the TextLine's own
        ' font and alignment.
        If lines.Count > 0 Then
            For Each line As TextLine In lines
                With line
                    GraphicsHelpers.DrawRichText(g, .GetDisplayText, BodyFont, .GetBounds, .GetColor, StringAlignment.Near, True)
                End With
            Next
        End If

    End Sub

    ''' <summary>
    ''' Redraws each card PictureBox for the vessel at fleet order i + 1 (orders are 1-based,
    ''' indexes 0-based). Every card is hidden first, and only cards with a vessel are shown again,
    ''' so unused cards stay hidden. Each card's Image must already hold a bitmap, because
    ''' Graphics.FromImage draws into it in place.
    ''' </summary>
    Public Sub RefreshShipCards(ByRef cards As System.Windows.Forms.PictureBox(), ByVal background As System.Windows.Forms.PictureBox, Optional ByVal selected() As Boolean = Nothing)
        Dim i As Integer
        Dim lastIndex As Integer = cards.Count - 1
        For i = 0 To lastIndex
            cards(i).Visible = False
            If FleetState.HasVesselAtOrder(i + 1) = True Then
                Dim vessel As CounterBlock = FleetState.GetVesselByOrder(i + 1)
                Dim entry As RecordEntry = IslandCatalog.FindMap(vessel.Attack)

                ' The bar starts at x 55 and leaves a 5-pixel right margin, so a 200-pixel card
                ' gets a 140-pixel bar.
                Dim barWidth As Integer = cards(i).Width - 60

                Using cardGraphics As Graphics = Graphics.FromImage(cards(i).Image)
                    '背景
                    cardGraphics.DrawImage(background.Image, 0, 0, New Rectangle(cards(i).Left, cards(i).Top, cards(i).Width, cards(i).Height), GraphicsUnit.Pixel)
                    CommonUtils.OverlayColorOnGraphics(cardGraphics, New Point(0, 0), New Size(cards(i).Width, cards(i).Height), Color.Black, 50)

                    cardGraphics.DrawImage(ImageStore.GetBitmap(entry.RecordName), 0, 0, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                    '母港
                    CommonUtils.DrawText(cardGraphics, FleetState.GetVesselHarborLabel(vessel.HitPoints), MediumFont, New RectangleF(50, 2, cards(i).Width - 50, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                    ' The order badge is keyed by the 1-based position, for example 1番艦 for the
                    ' first card, and is drawn at the origin over the ship model image.
                    cardGraphics.DrawImage(ImageStore.GetBitmap(i + 1 & "番艦"), 0, 0, New Rectangle(3, 3, 50, 50), GraphicsUnit.Pixel)

                    CommonUtils.DrawText(cardGraphics, vessel.Score & " / " & entry.Evade, MediumFont, New RectangleF(50, 22, cards(i).Width - 50, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                    cardGraphics.DrawLine(Pens.White, New Point(55, 42), New Point(55 + barWidth, 42))
                    ' The "/" operator gives a Double before Fix truncates it; with barWidth 140,
                    ' Evade 80 and Score 40 this is 140 / 80 * 40 = 70 pixels. An Evade of 0 makes
                    ' the quotient infinite or NaN, and CInt then throws.
                    Dim fill As Integer = CInt(Fix((barWidth / entry.Evade) * vessel.Score))
                    cardGraphics.DrawLine(Pens.Aqua, New Point(55, 42), New Point(55 + fill, 42))

                    ' When selected is passed it must have an entry for every card index; a True
                    ' entry adds an aqua border around the whole card.
                    If Not IsNothing(selected) Then
                        If selected(i) = True Then
                            CommonUtils.DrawBorder(cardGraphics, New Rectangle(0, 0, cards(i).Width, cards(i).Height), 1, Color.Aqua)
                        End If
                    End If
                End Using
                ' Refresh is needed because the drawing went into the Image object directly, which
                ' the PictureBox does not notice on its own.
                With cards(i)
                    .Refresh()
                    .Visible = True
                End With
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Draws a 200x150 ship card at (x, y). The top rows hold the model image, order badge, home
    ''' port, a score bar and four stats. Below them is a two-row grid of up to four 50-pixel
    ''' modules per row, followed by any cargo overlays. When marks is given the card shows labels
    ''' from marks in place of the prices, loads and capacities shown without it.
    ''' </summary>
    Public Sub DrawShipCard(ByRef g As System.Drawing.Graphics, ByVal vesselId As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal selectedSlot As Integer = 0, Optional ByRef backgroundKey As String = "", Optional ByRef cargoSlots As Collection = Nothing, Optional ByVal supplyRank As Integer = 0, Optional ByRef marks As Collection = Nothing)

        Dim vessel As CounterBlock = FleetState.GetVessel(vesselId)
        Dim model As RecordEntry = IslandCatalog.FindMap(vessel.Attack)

        '背景
        If backgroundKey <> "" Then
            g.DrawImage(ImageStore.GetBitmap(backgroundKey), x, y, New Rectangle(x, y, 200, 150), GraphicsUnit.Pixel)
        End If

        CommonUtils.OverlayColorOnGraphics(g, New Point(x, y), New Size(200, 150), Color.Black, 50)

        g.DrawImage(ImageStore.GetBitmap(model.RecordName), x, y, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

        ' The badge here is keyed by vessel.Luck, while RefreshShipCards uses the card's position.
        g.DrawImage(ImageStore.GetBitmap(vessel.Luck & "番艦"), x, y, New Rectangle(3, 3, 50, 50), GraphicsUnit.Pixel)

        CommonUtils.DrawText(g, model.RecordName, BodyFont, New RectangleF(x, y, 50, 50), Color.White, StringAlignment.Center, StringAlignment.Far, False)

        '母港
        CommonUtils.DrawText(g, FleetState.GetVesselHarborLabel(vessel.HitPoints), BodyFont, New RectangleF(50 + x, 0 + y, 150, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)

        If Not IsNothing(marks) Then
            Dim mark As TripleStats
            For Each mark In marks
                With mark
                    ' A mark whose First is this vesselId and whose Second is 0 labels the ship
                    ' itself in red over the model image; only the first such mark is used.
                    If .First = vesselId AndAlso .Second = 0 Then
                        CommonUtils.DrawText(g, .Third, HugeBoldFont, New RectangleF(x, y, 50, 50), Color.Red, StringAlignment.Center, StringAlignment.Center, False)
                        Exit For
                    End If
                End With
            Next
        End If

        Dim barLength As Integer = 140

        g.DrawLine(Pens.White, New Point(55 + x, 16 + y), New Point(55 + barLength + x, 16 + y))
        ' Same proportion as in RefreshShipCards but with a fixed 140-pixel bar: Evade 100 with
        ' Score 50 gives 70 pixels. An Evade of 0 would again make CInt throw.
        Dim fill As Integer = CInt(Fix((barLength / model.Evade) * vessel.Score))
        g.DrawLine(Pens.Aqua, New Point(55 + x, 16 + y), New Point(55 + fill + x, 16 + y))

        ' Each stat shows its current value, plus the gain over the model's base value when there
        ' is one. For example Defense 12 on a model whose Level is 10 reads 船速12(+2), and a value
        ' at or below the base shows no suffix.
        Dim stats As String() = New String(3) {}
        With vessel
            stats(0) = "船速" & .Defense
            If .Defense > model.Level Then stats(0) = stats(0) & "(+" & CStr(.Defense - model.Level) & ")"
            stats(1) = "安定" & .Speed
            If .Speed > model.Gold Then stats(1) = stats(1) & "(+" & CStr(.Speed - model.Gold) & ")"
            stats(2) = "人気" & .Stamina
            If .Stamina > model.Speed Then stats(2) = stats(2) & "(+" & CStr(.Stamina - model.Speed) & ")"
            stats(3) = "信頼" & .Agility
            If .Agility > model.Magic Then stats(3) = stats(3) & "(+" & CStr(.Agility - model.Magic) & ")"
        End With

        Dim s As Integer
        For s = 0 To stats.Count - 1
            ' Mod binds looser than * and \ in VB, but the parentheses make this ((s Mod 2) * 150)
            ' \ 2, which is 0 or 75. The four stats therefore form a 2x2 block at x+50 and x+125,
            ' on rows y+16 and y+32.
            CommonUtils.DrawText(g, stats(s), BodyFont, New RectangleF(x + 50 + (s Mod 2) * 150 \ 2, y + 16 + (s \ 2) * 16, 75, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        Next

        Dim slotX As Integer = 0
        Dim slot As Integer
        ' Slots are numbered 1 through Attack + Defense and each is resolved to its crew record by
        ' the vessel's HitPoints and the slot number. The model's Attack is the upper row's width
        ' and Defense the lower row's width.
        For slot = 1 To model.Attack + model.Defense
            Dim member As Crew = FleetState.FindCrew(vessel.HitPoints, slot)
            Dim slotY As Integer = y + 50

            With member
                ' Rows are right-aligned in a 4-column grid: the column is 4 - rowWidth +
                ' SectionNo - 1. With a row width of 2, section 1 lands in column 2 (x+100) and
                ' section 2 in column 3 (x+150). The lower row sits at y+100 and the upper row at
                ' y+50.
                If .IsUpperRow = False Then
                    slotY += 50
                    slotX = 4 - model.Defense + .SectionNo - 1
                    slotX = slotX * 50 + x
                Else
                    slotX = 4 - model.Attack + .SectionNo - 1
                    slotX = slotX * 50 + x
                End If

                Dim roomKind As GameLabels.RoomType = CType(member.Work, GameLabels.RoomType)
                g.DrawImage(ImageStore.GetBitmap(Labels.RoomTypeLabel(roomKind)), slotX, slotY, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                ' An occupied slot shows its item icon over the room image; the detail text that
                ' follows depends on whether marks was passed.
                If .ProjectNo > 0 Then
                    Dim cargo As ProfileRecord = IslandCatalog.FindEnemy(member.ProjectNo)
                    g.DrawImage(ImageStore.GetBitmap(WorldState.FormatTurnCode(member.ProjectNo)), slotX, slotY, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)

                    If IsNothing(marks) Then
                        '輸送量
                        CommonUtils.DrawText(g, member.WorkAmount * cargo.Wisdom & "/" & FleetState.GetModuleStatForType(model.Rank, roomKind) & "kg", SmallFont, New RectangleF(slotX, slotY, 50, 16), GetStatusColor(.ProjectNo), StringAlignment.Far, StringAlignment.Center, False)

                        CommonUtils.DrawText(g, .WorkAmount, MediumFont, New RectangleF(slotX, slotY + 18, 50, 16), GetStatusColor(.ProjectNo), StringAlignment.Far, StringAlignment.Center, False)

                        ' Durability is drawn only below 100, left-aligned on the same line as the
                        ' right-aligned amount.
                        If .Durability < 100 Then
                            CommonUtils.DrawText(g, .Durability, MediumFont, New RectangleF(slotX, slotY + 18, 50, 16), GetStatusColor(.ProjectNo), StringAlignment.Near, StringAlignment.Center, False)
                        End If

                        ' A supplyRank of 0 means none was passed, so the sale price falls back to
                        ' CompanyState.CurrentIsland.
                        Dim rank As Integer = supplyRank
                        If rank = 0 Then
                            rank = CompanyState.CurrentIsland
                        End If

                        '単価
                        CommonUtils.DrawText(g, WorldState.CalculateSalePrice(.ProjectNo, rank, .SortType) & "J", MediumFont, New RectangleF(slotX, slotY + 32, 50, 16), GetStatusColor(.ProjectNo), StringAlignment.Far, StringAlignment.Center, False)

                    Else

                        ' In marks mode only the amount is drawn. A mark whose First equals
                        ' vessel.HitPoints and whose Second equals this slot is written in red
                        ' across the cell. Ship-level marks instead match vesselId with Second 0.
                        CommonUtils.DrawText(g, .WorkAmount, MediumFont, New RectangleF(slotX, slotY + 32, 50, 16), GetStatusColor(.ProjectNo), StringAlignment.Far, StringAlignment.Center, False)

                        Dim mark As TripleStats
                        For Each mark In marks
                            If mark.First = vessel.HitPoints AndAlso mark.Second = slot Then
                                CommonUtils.DrawText(g, mark.Third, BoldTitleFont, New RectangleF(slotX, slotY, 50, 50), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
                                Exit For
                            End If
                        Next
                    End If
                Else
                    ' Empty cargo rooms show their capacity only when no cargoSlots overlay is
                    ' passed. Empty passenger rooms can show two things: a supply price when
                    ' supplyRank is set, and occupancy against module capacity when marks is set.
                    ' Other room types show only their image.
                    Select Case roomKind
                        Case GameLabels.RoomType.Cabin, GameLabels.RoomType.Fridge, GameLabels.RoomType.Safe
                            If IsNothing(cargoSlots) Then
                                '積載量
                                CommonUtils.DrawText(g, FleetState.GetModuleStatForType(model.Rank, roomKind) & "kg", SmallFont, New RectangleF(slotX, slotY, 50, 16), Color.White, StringAlignment.Far, StringAlignment.Center, False)
                            End If

                        Case GameLabels.RoomType.SecondClassRoom, GameLabels.RoomType.FirstClassRoom, GameLabels.RoomType.SuiteRoom
                            If supplyRank > 0 Then
                                CommonUtils.DrawText(g, FleetState.CalculateSupply(supplyRank, CompanyState.CurrentIsland, roomKind) & "J", MediumFont, New RectangleF(slotX, slotY, 50, 50), Color.White, StringAlignment.Center, StringAlignment.Near, False)
                            End If

                            If Not IsNothing(marks) Then
                                CommonUtils.DrawText(g, .WorkAmount & "/" & FleetState.GetModuleStat(model.Rank, roomKind), MediumFont, New RectangleF(slotX, slotY, 50, 50), Color.White, StringAlignment.Center, StringAlignment.Far, False)
                            End If
                    End Select
                End If

                ' selectedSlot defaults to 0, which matches no slot because numbering starts at 1,
                ' so no arrow is drawn unless a slot is chosen.
                If slot = selectedSlot Then
                    g.DrawImage(ImageStore.GetBitmap("矢印3右下"), slotX - 15, slotY - 15, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
                End If
            End With
        Next slot
        ' Pending cargo is drawn after the whole grid so it covers the slot contents. It uses the
        ' same column and row formulas as the loop above and draws only entries for this vesselId
        ' with a positive ItemCode.
        If Not IsNothing(cargoSlots) Then
            Dim cargoSlot As CrewSlot
            For Each cargoSlot In cargoSlots
                With cargoSlot
                    If vesselId = .ShipId AndAlso .ItemCode > 0 Then
                        If .IsUpperRow = True Then
                            slotX = x + (4 - model.Attack + .SectionNo - 1) * 50
                        Else
                            slotX = x + (4 - model.Defense + .SectionNo - 1) * 50
                        End If
                        Dim rowY As Integer = y + 50
                        If .IsUpperRow = False Then
                            rowY += 50
                        End If

                        g.DrawImage(ImageStore.GetBitmap(WorldState.FormatTurnCode(.ItemCode)), slotX, rowY, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                    End If
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Paints an empty darkened card for fleet order + 1 (order is 0-based). If no vessel holds
    ''' that order, the target is left hidden. BringToFront puts it above its sibling controls once
    ''' shown.
    ''' </summary>
    Public Sub DrawShipSlot(ByRef target As System.Windows.Forms.PictureBox, ByVal order As Integer, ByRef source As System.Windows.Forms.PictureBox)
        target.Visible = False

        If FleetState.HasVesselAtOrder(order + 1) = False Then Exit Sub

        Dim vessel As CounterBlock = FleetState.GetVesselByOrder(order + 1)
        ' The background comes from GraphicsHelpers.CaptureControlsImage(source) and is cropped at
        ' the target's own position. The snapshot is disposed once the Using block has finished
        ' with it.
        Dim snapshot As Bitmap = GraphicsHelpers.CaptureControlsImage(source)
        Using canvas As Graphics = System.Drawing.Graphics.FromImage(target.Image)
            '背景
            canvas.DrawImage(snapshot, 0, 0, New Rectangle(target.Left, target.Top, target.Width, target.Height), GraphicsUnit.Pixel)
            CommonUtils.OverlayColorOnGraphics(canvas, New Point(0, 0), New Size(target.Width, target.Height), Color.Black, 50)
        End Using

        snapshot.Dispose()
        With target
            .Refresh()
            .Visible = True
            .BringToFront()
        End With
    End Sub

    ''' <summary>
    ''' Lists a producing slot's trade data on a 280x135 panel: sale price, delivery destination and
    ''' up to three ingredients, each with its supplier slot or market purchase. The panel is hidden
    ''' when the slot has no facility (Value5 0) or no product (Value8 0).
    ''' </summary>
    Public Sub DrawTradePanel(ByRef target As System.Windows.Forms.PictureBox, ByVal slotKey As Integer, ByRef source As System.Windows.Forms.PictureBox)
        Dim slot As ExtendedCounters = WorldState.FindSlot(slotKey)
        With slot
            If .Value5 = 0 OrElse .Value8 = 0 Then
                target.Visible = False
                Exit Sub
            End If
        End With

        Using canvas As Graphics = System.Drawing.Graphics.FromImage(target.Image)
            '背景
            canvas.DrawImage(source.Image, 0, 0, New Rectangle(target.Left, target.Top, target.Width, target.Height), GraphicsUnit.Pixel)
            CommonUtils.OverlayColorOnGraphics(canvas, New Point(0, 0), New Size(280, 135), Color.Black, 50)

            Dim lines As Collection = New Collection
            Dim stage As CharacterRecord2 = IslandCatalog.FindStage(slot.Value5)
            Dim kind As GameLabels.FacilityType = CType(stage.Level, GameLabels.FacilityType)
            With slot
                Dim product As ProfileRecord = IslandCatalog.FindEnemy(.Value8)
                AddTextItem(lines, "売値 " & product.Vitality & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)

                If .Value15 > 0 Then
                    AddTextItem(lines, "輸送先 " & WorldState.GetSlotDisplayName(.Value15), -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                Else
                    AddTextItem(lines, "輸送先 なし", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If

                ' An ingredient line appears only when the product names that ingredient (Tier,
                ' Power, Agility). The slot's default indexer at 0, 1 and 2 gives the supplier for
                ' ingredient 1, 2 and 3, and a value of 0 means it is bought at market.
                If product.Tier > 0 Then
                    AddTextItem(lines, "原料1 " & WorldState.GetItemName(product.Tier) & " 価格" & WorldState.GetItemPrice(product.Tier) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    If slot(0) > 0 Then
                        AddTextItem(lines, " " & WorldState.GetSlotDisplayName(slot(0)) & "から輸送", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Else
                        AddTextItem(lines, "市場で調達", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    End If
                End If

                If product.Power > 0 Then
                    AddTextItem(lines, "原料2 " & WorldState.GetItemName(product.Power) & " 価格" & WorldState.GetItemPrice(product.Power) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    If slot(1) > 0 Then
                        AddTextItem(lines, " " & WorldState.GetSlotDisplayName(slot(1)) & "から輸送", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Else
                        AddTextItem(lines, "市場で調達", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    End If
                End If

                If product.Agility > 0 Then
                    AddTextItem(lines, "原料3 " & WorldState.GetItemName(product.Agility) & " 価格" & WorldState.GetItemPrice(product.Agility) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    If slot(2) > 0 Then
                        AddTextItem(lines, " " & WorldState.GetSlotDisplayName(slot(2)) & "から輸送", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Else
                        AddTextItem(lines, " 市場で調達", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    End If
                End If

            End With
            ' Each TextLine is resized to 280x15 and drawn at row * 15, ignoring the coordinates
            ' given to AddTextItem. The eight possible lines fill 120 pixels of the 135-pixel
            ' panel.
            If lines.Count > 0 Then
                Dim row As Integer = 0
                Dim line As TextLine
                For Each line In lines
                    With line
                        .BoxWidth = 280
                        .BoxHeight = 15
                        GraphicsHelpers.DrawRichText(canvas, .GetDisplayText, MediumFont, .GetBoundsAt(0, row * 15), Color.White, StringAlignment.Near, True)
                    End With
                    row += 1
                Next
            End If
        End Using

        With target
            .Refresh()
            .Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Shows the slot's value history for up to the last eight turns, newest first, on a 280x120
    ''' panel. Unlike DrawTradePanel, it hides the target only when both Value5 and Value8 are zero.
    ''' </summary>
    Public Sub DrawScheduleBoard(ByRef target As System.Windows.Forms.PictureBox, ByVal slotKey As Integer, ByRef source As System.Windows.Forms.PictureBox)
        Dim slot As ExtendedCounters = WorldState.FindSlot(slotKey)
        With slot
            If .Value5 = 0 AndAlso .Value8 = 0 Then
                target.Visible = False
                Exit Sub
            End If
        End With

        Using canvas As Graphics = System.Drawing.Graphics.FromImage(target.Image)
            '背景
            canvas.DrawImage(source.Image, 0, 0, New Rectangle(target.Left, target.Top, target.Width, target.Height), GraphicsUnit.Pixel)
            CommonUtils.OverlayColorOnGraphics(canvas, New Point(0, 0), New Size(280, 120), Color.Black, 50)

            Dim lines As Collection = New Collection
            Dim stage As CharacterRecord2 = IslandCatalog.FindStage(slot.Value5)
            Dim kind As GameLabels.FacilityType = CType(stage.Level, GameLabels.FacilityType)
            Dim n As Integer
            For n = 0 To 7
                ' n counts back from the current turn and GetExtraValue(n) is the value n turns
                ' ago. Turns before 0 are skipped, so early in a game there are fewer than eight
                ' lines.
                Dim turn As Integer = CompanyState.Turns - n
                If turn >= 0 Then
                    ' A year is 32 turns, made of four 8-turn seasons. Turn 45 gives 45 \ 32 + 1 =
                    ' year 2, season (45 \ 8) Mod 4 = 1 (夏) and turn 45 Mod 8 + 1 = 6, so the line
                    ' reads 2年夏6turn.
                    Dim text As String = CType(turn \ 32 + 1, String) & "年"

                    Select Case (turn \ 8) Mod 4
                        Case 0
                            text &= "春"
                        Case 1
                            text &= "夏"
                        Case 2
                            text &= "秋"
                        Case 3
                            text &= "冬"
                    End Select

                    text &= CStr(turn Mod 8 + 1)
                    text &= "turn " & CStr(slot.GetExtraValue(n))
                    ' Taverns report money and are suffixed J; every other kind reports units and
                    ' is suffixed 個.
                    If kind = GameLabels.FacilityType.Tavern Then
                        text &= "J"
                    Else
                        text &= "個"
                    End If
                    AddTextItem(lines, text, -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If

            Next

            If lines.Count > 0 Then
                Dim row As Integer = 0
                Dim line As TextLine
                For Each line In lines
                    With line
                        ' Lines are drawn 15 pixels apart in boxes 135 wide, narrower than the
                        ' 280-pixel overlay.
                        .BoxWidth = 135
                        .BoxHeight = 15
                        GraphicsHelpers.DrawRichText(canvas, .GetDisplayText, MediumFont, .GetBoundsAt(0, row * 15), Color.White, StringAlignment.Near, True)
                    End With
                    row += 1
                Next

            End If
        End Using

        With target
            .Refresh()
            .Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Draws a 160x160 character card: face, status icons, order badge, name, level, HP and
    ''' experience bars, fatigue, an 11-stat grid with optional modifiers, the special skill and two
    ''' role lines. It only calls Refresh and never changes Visible, so the caller decides whether
    ''' the card is shown.
    ''' </summary>
    Public Sub DrawShipDetail(ByRef target As System.Windows.Forms.PictureBox, ByVal characterId As Integer, ByRef source As System.Windows.Forms.PictureBox, Optional ByVal highlighted As Boolean = False, Optional ByVal order As Integer = 0, Optional ByVal focusStat As GameLabels.SkillKind = GameLabels.SkillKind.None, Optional ByVal modifiers As Collection = Nothing, Optional ByVal showAilments As Boolean = True)
        Dim person As PlayerSave = Finance.FindCharacter(characterId)
        Dim profile As CharacterRecord = IslandCatalog.FindDialog(characterId)

        Using canvas As Graphics = System.Drawing.Graphics.FromImage(target.Image)
            '背景
            canvas.DrawImage(source.Image, 0, 0, New Rectangle(target.Left, target.Top, target.Width, target.Height), GraphicsUnit.Pixel)
            ' The face drawn after this scales the full 192x192 source into a 50x50 box at (2, 2);
            ' its key is kg plus the character id padded to three digits, so 7 becomes kg007.
            CommonUtils.OverlayColorOnGraphics(canvas, New Point(0, 0), New Size(160, 160), Color.Black, 50)

            '顔
            canvas.DrawImage(ImageStore.GetBitmap("kg" & characterId.ToString("000")), New Rectangle(2, 2, 50, 50), New Rectangle(0, 0, 192, 192), GraphicsUnit.Pixel)

            If showAilments = True Then
                Dim iconCount As Integer = 0
                Dim ailment As Integer
                ' Status icons fill rows of three from (0, 30) upward: the first is at (0, 30),
                ' the third at (40, 30) and the fourth wraps to (0, 10).
                For ailment = 0 To 6
                    If Finance.HasStatusEffect(characterId, ailment) = True Then
                        canvas.DrawImage(ImageStore.GetBitmap("sick" & ailment), (iconCount Mod 3) * 20 + 0, 30 - (iconCount \ 3) * 20, New Rectangle(0, 0, 20, 20), GraphicsUnit.Pixel)
                        iconCount += 1
                    End If
                Next
            End If

            If order > 0 Then
                canvas.DrawImage(ImageStore.GetBitmap(order & "番艦"), 0, 0, New Rectangle(3, 3, 50, 50), GraphicsUnit.Pixel)
            End If
            '名前
            CommonUtils.DrawText(canvas, profile.Label, MediumFont, New RectangleF(53, 2, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            'レベル
            CommonUtils.DrawText(canvas, "Lv" & person.Mana, BodyFont, New RectangleF(100, 2, 60, 20), Color.White, StringAlignment.Far, StringAlignment.Center, False)

            'hp
            Dim hpLine As TextLine = New TextLine("HP value/" & person(0), person.Turns, 53, 18, 100, 20)
            ' person(0) is the HP maximum and Turns the current HP. For example 30 of 200 is 15%
            ' and turns red, 90 of 200 is 45% (orange), 150 of 200 is 75% (green), and above 80%
            ' the default colour stays. A maximum of 0 gives an infinite or NaN ratio.
            Dim ratio As Double = CType(person.Turns, Double) / CType(person(0), Double) * 100.0

            If ratio <= 20.0 Then
                hpLine.ValueColorHex = "ff0000"
            ElseIf ratio <= 50.0 Then
                hpLine.ValueColorHex = "ffa500"
            ElseIf ratio <= 80.0 Then
                hpLine.ValueColorHex = "00ff00"
            End If

            GraphicsHelpers.DrawRichText(canvas, hpLine.GetDisplayText, BodyFont, hpLine.GetBounds, hpLine.GetColor, StringAlignment.Near, True)

            'exp bp
            CommonUtils.DrawText(canvas, "Exp " & person.Stamina, SmallFont, New RectangleF(53, 35, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            CommonUtils.DrawText(canvas, "BP " & person.Gold, SmallFont, New RectangleF(108, 35, 100, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            'hp exp バー
            Dim barLength As Integer = 100
            Dim hpBarY As Integer = 35
            ' The literal 100 equals barLength, so 50 of 200 HP fills 25 pixels. An HP maximum of
            ' 0 would make CInt throw here.
            Dim hpFill As Integer = CInt(Fix((100 / person(0)) * person.Turns))
            canvas.DrawLine(Pens.White, New Point(55, hpBarY), New Point(55 + barLength, hpBarY))
            canvas.DrawLine(Pens.Aqua, New Point(55, hpBarY), New Point(55 + hpFill, hpBarY))

            ' Experience fills the bar against the amount GetExpForLevel returns for the current
            ' level (Mana).
            Dim expFill As Integer = CInt(Fix((barLength / Finance.GetExpForLevel(person.Mana)) * person.Stamina))
            Dim expBarY As Integer = 52
            canvas.DrawLine(Pens.White, New Point(55, expBarY), New Point(55 + barLength, expBarY))
            canvas.DrawLine(Pens.Aqua, New Point(55, expBarY), New Point(55 + expFill, expBarY))

            Dim leftX As Integer = 1
            Dim topY As Integer = 55
            Dim columns As Integer = 3
            Dim labelWidth As Integer = 29
            Dim gap As Integer = 20
            Dim rowHeight As Integer = 15
            Dim valueShift As Integer = 4

            CommonUtils.DrawText(canvas, "疲労", SmallFont, New RectangleF(leftX, topY, labelWidth, rowHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            ' Fatigue is coloured white below 40, yellow below 60, orange below 80 and red from 80
            ' up.
            Select Case person.Experience
                Case Is < 40
                    CommonUtils.DrawText(canvas, person.Experience, SmallFont, New RectangleF(leftX + labelWidth - valueShift, topY, labelWidth, rowHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                Case Is < 60
                    CommonUtils.DrawText(canvas, person.Experience, SmallFont, New RectangleF(leftX + labelWidth - valueShift, topY, labelWidth, rowHeight), Color.Yellow, StringAlignment.Near, StringAlignment.Center, False)
                Case Is < 80
                    CommonUtils.DrawText(canvas, person.Experience, SmallFont, New RectangleF(leftX + labelWidth - valueShift, topY, labelWidth, rowHeight), Color.Orange, StringAlignment.Near, StringAlignment.Center, False)
                Case Else
                    CommonUtils.DrawText(canvas, person.Experience, SmallFont, New RectangleF(leftX + labelWidth - valueShift, topY, labelWidth, rowHeight), Color.Red, StringAlignment.Near, StringAlignment.Center, False)
            End Select

            Dim cellColor As Color = Color.White
            ' Index 0 (None) is never drawn because the loop starts at 1; it only keeps grid
            ' positions aligned. Cell k goes to column k Mod 3 and row k \ 3, so k = 1 is row 0
            ' column 1 (next to the fatigue cell), k = 3 starts row 1 and k = 11 is row 3 column
            ' 2.
            Dim kinds() As GameLabels.SkillKind = New GameLabels.SkillKind(11) {}
            kinds(0) = GameLabels.SkillKind.None
            kinds(1) = GameLabels.SkillKind.Attack
            kinds(2) = GameLabels.SkillKind.Defense
            kinds(3) = GameLabels.SkillKind.Evasion
            kinds(4) = GameLabels.SkillKind.Hp
            kinds(5) = GameLabels.SkillKind.Speed
            kinds(6) = GameLabels.SkillKind.Luck
            kinds(7) = GameLabels.SkillKind.Negotiation
            kinds(8) = GameLabels.SkillKind.Research
            kinds(9) = GameLabels.SkillKind.Accuracy
            kinds(10) = GameLabels.SkillKind.WorkPoints
            kinds(11) = GameLabels.SkillKind.Observation
            Dim kind As GameLabels.SkillKind
            Dim k As Integer
            For k = 1 To 11
                ' The focus cell is the one whose kind is focusStat.
                If kinds(k) = focusStat Then
                    ' Only the label uses the focus colour: both branches of the modifier check
                    ' below reset cellColor before the value is drawn.
                    cellColor = Color.Aqua
                Else
                    cellColor = Color.White
                End If

                kind = kinds(k)
                CommonUtils.DrawText(canvas, Labels.SkillKindLabel(kind), SmallFont, New Rectangle(leftX + (labelWidth + gap) * (k Mod columns), topY + rowHeight * (k \ columns), labelWidth, rowHeight), cellColor, StringAlignment.Near, StringAlignment.Center, False)

                Dim value As Integer = 0
                ' Accuracy comes from its own getter; every other stat is read from person using
                ' the enum value as the index, so those enum values must match person's layout.
                If kind = GameLabels.SkillKind.Accuracy Then
                    value = Finance.GetBaseAccuracy(characterId)
                Else
                    value = person(CInt(kind))
                End If

                ' Every modifier whose BaseValue equals this stat is applied in turn, and the last
                ' nonzero one decides the colour. For Accuracy each point is worth 3, so +2 adds 6
                ' and -1 subtracts 3. Other stats go through ApplyMarkup or ApplyDiscount with the
                ' amount and ten times the amount.
                If Not IsNothing(modifiers) Then
                    cellColor = Color.White
                    Dim modifier As Accumulator
                    For Each modifier In modifiers
                        With modifier
                            If .BaseValue = CInt(kind) Then
                                If kind = GameLabels.SkillKind.Accuracy Then
                                    If .CurrentValue > 0 Then
                                        value += (.CurrentValue * 3)
                                        cellColor = Color.Aqua
                                    ElseIf .CurrentValue < 0 Then
                                        value -= (.CurrentValue * -3)
                                        cellColor = Color.Red
                                    End If
                                ElseIf .CurrentValue > 0 Then
                                    value = GraphicsHelpers.ApplyMarkup(value, .CurrentValue, .CurrentValue * 10, True)
                                    cellColor = Color.Aqua
                                ElseIf .CurrentValue < 0 Then
                                    value = GraphicsHelpers.ApplyDiscount(value, Math.Abs(.CurrentValue), Math.Abs(.CurrentValue) * 10, True)
                                    cellColor = Color.Red
                                End If
                            End If
                        End With
                    Next modifier
                Else
                    cellColor = Color.White
                End If

                CommonUtils.DrawText(canvas, value, SmallFont, New Rectangle(leftX + (labelWidth + gap) * (k Mod columns) + (labelWidth - valueShift), topY + (rowHeight * (k \ columns)), labelWidth, rowHeight), cellColor, StringAlignment.Near, StringAlignment.Center, False)
            Next

            '特殊スキル
            CommonUtils.DrawText(canvas, "特殊スキル " & Labels.PerkLabel(profile.Stat19), SmallFont, New Rectangle(leftX, topY + (rowHeight * 4), 160, rowHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            ' The special skill takes row 4 (y 115) and the two role lines take rows 5 and 6. Each
            ' role line adds the quest title and reward only when the matching Level or Rank id is
            ' positive.
            Dim skillY As Integer = topY + (rowHeight * 5)
            If person.Level > 0 Then
                Dim boss As QuestRecord = IslandCatalog.FindBoss(person.Level)
                CommonUtils.DrawText(canvas, Finance.GetPrimaryRole(characterId) & ":" & boss.QuestTitle & " " & boss.Reward, SmallFont, New Rectangle(leftX, skillY, 400, rowHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                CommonUtils.DrawText(canvas, Finance.GetPrimaryRole(characterId) & ":", SmallFont, New Rectangle(leftX, skillY, 400, rowHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
            If person.Rank > 0 Then
                Dim boss As QuestRecord = IslandCatalog.FindBoss(person.Rank)
                CommonUtils.DrawText(canvas, Finance.GetSecondaryRole(characterId) & ":" & boss.QuestTitle & " " & boss.Reward, SmallFont, New Rectangle(leftX, skillY + rowHeight, 400, rowHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                CommonUtils.DrawText(canvas, Finance.GetSecondaryRole(characterId) & ":", SmallFont, New Rectangle(leftX, skillY + rowHeight, 400, rowHeight), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            End If
            '枠
            If highlighted Then
                CommonUtils.DrawBorder(canvas, New Rectangle(0, 0, 160, 160), 1, Color.Aqua)
            End If

        End Using

        With target
            .Refresh()
        End With
    End Sub

    ''' <summary>
    ''' Draws a character's skill sheet on a 400x230 panel: skill name, its condition, then detail
    ''' rows from BuildSkillDetails. The target is hidden while drawing and shown at the end.
    ''' </summary>
    Public Sub DrawAssignmentPanel(ByRef target As System.Windows.Forms.PictureBox, ByRef source As System.Windows.Forms.PictureBox, ByVal characterId As Integer)
        target.Visible = False

        Dim colX As Integer = 0
        Dim rowY As Integer = 0

        Dim snapshot As System.Drawing.Bitmap = GraphicsHelpers.CaptureControlsImage(source)
        Using canvas As Graphics = System.Drawing.Graphics.FromImage(target.Image)
            '背景
            canvas.DrawImage(snapshot, 0, 0, New Rectangle(target.Left, target.Top, target.Width, target.Height), GraphicsUnit.Pixel)
            CommonUtils.OverlayColorOnGraphics(canvas, New Point(0, 0), New Size(400, 230), Color.Black, 50)

            Dim profile As CharacterRecord = IslandCatalog.FindDialog(characterId)
            'スキル名
            CommonUtils.DrawText(canvas, Labels.PerkLabel(profile.Stat19), SmallFont, New RectangleF(0, 0, 400, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            'スキル発生条件
            CommonUtils.DrawText(canvas, Finance.GetAbilityDescription(profile.Stat19), SmallFont, New RectangleF(20, 16, 400, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            Dim details As Collection = Finance.BuildSkillDetails(characterId)
            ' Detail rows are drawn only when there are at least four, so three or fewer leave
            ' just the two header lines. The Collection is 1-based, so details(1) is the first
            ' row.
            If details.Count > 3 Then
                Dim cellText As String
                Dim r As Integer
                For r = 1 To 3
                    Dim detailRow As Row = CType(details(r), Row)

                    ' Rows 1 to 3 take two cells each at y 43, 61 and 79, with the second cell at
                    ' x 220.
                    rowY = 25 + r * 18
                    colX = 0

                    cellText = detailRow.GetText(0)
                    CommonUtils.DrawText(canvas, cellText, SmallFont, New RectangleF(colX, rowY, 400, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    detailRow.SetText(0, cellText)
                    cellText = detailRow.GetText(1)
                    CommonUtils.DrawText(canvas, cellText, SmallFont, New RectangleF(colX + 220, rowY, 400, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    detailRow.SetText(1, cellText)
                Next

                Dim n As Integer
                For n = 4 To details.Count
                    Dim detailRow As Row = CType(details(n), Row)

                    ' From row 4 on, details pair up two per line: n = 4 goes to (0, 100), n = 5
                    ' to (200, 100) and n = 7 to (200, 116). Each has three cells at offsets 0, 70
                    ' and 110.
                    rowY = 100 + ((n - 4) \ 2) * 16
                    colX = ((n - 4) Mod 2) * 200

                    cellText = detailRow.GetText(0)
                    CommonUtils.DrawText(canvas, cellText, SmallFont, New RectangleF(colX, rowY, 400, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    detailRow.SetText(0, cellText)
                    cellText = detailRow.GetText(1)
                    CommonUtils.DrawText(canvas, cellText, SmallFont, New RectangleF(colX + 70, rowY, 400, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    detailRow.SetText(1, cellText)
                    cellText = detailRow.GetText(2)
                    CommonUtils.DrawText(canvas, cellText, SmallFont, New RectangleF(colX + 110, rowY, 400, 16), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                    detailRow.SetText(2, cellText)
                Next n
            End If
        End Using
        snapshot.Dispose()

        With target
            .Refresh()
            .Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Draws a 250x100 request card at the origin of g. Attribute02 of 0 means a delivery request
    ''' on blue, with destination, deadline and an optional fee. Otherwise it is a facility job on
    ''' black, built from the event record that Attribute02 names. The reward line at y+64 is drawn
    ''' in both cases.
    ''' </summary>
    Public Sub DrawDeliveryPanel(ByRef g As System.Drawing.Graphics, ByRef request As AttributeStats, Optional ByVal hideFee As Boolean = False)
        Dim detail As String = ""

        With request
            If .Attribute02 = 0 Then
                CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(250, 100), Color.Blue, 50)

                Dim reward As GameLabels.RewardItem = CType(.Attribute03, GameLabels.RewardItem)

                '依頼文面作成
                Dim title As String = WorldState.DescribeRequest(.Attribute03, .Attribute06, .Attribute10)
                CommonUtils.DrawText(g, title, MediumFont, New RectangleF(0, 0, 250, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                If hideFee = False Then
                    detail = "配達先 " & WorldState.GetUnitName(.Attribute05) & vbCrLf & "期限" & .Attribute04 & "turn　手数料" & .Attribute11 & "J"
                Else
                    detail = "配達先 " & WorldState.GetUnitName(.Attribute05) & vbCrLf & "期限" & .Attribute04 & "turn"
                End If
                CommonUtils.DrawText(g, detail, BodyFont, New RectangleF(0, 0 + 20, 250, 36), Color.White, StringAlignment.Near, StringAlignment.Center, False)
            Else
                CommonUtils.OverlayColorOnGraphics(g, New Point(0, 0), New Size(250, 100), Color.Black, 50)
                Dim mount As EventRecord = IslandCatalog.FindMount(.Attribute02)
                Dim targetSlot As ExtendedCounters = WorldState.FindSlot(mount.StartDay)
                Dim action As GameLabels.FacilityAction = CType(mount.TriggerX, GameLabels.FacilityAction)

                Dim text As String = WorldState.GetSlotDisplayName(targetSlot.Value1)
                Dim level As Integer = targetSlot.Value7

                Dim requested As GameLabels.FacilityAction = CType(.Attribute03, GameLabels.FacilityAction)
                ' A renovation request looks up the effect for the level after the slot's current
                ' one. The effect is then taken as a percentage of Attribute10: an effect of 40
                ' with Attribute10 150 gives 60.
                If requested = GameLabels.FacilityAction.Renovation Then
                    level += 1
                End If
                Dim effect As Integer = WorldState.GetImprovementEffect(targetSlot.Value5, level, .Attribute03)
                effect = CInt(Fix((effect / 100.0) * .Attribute10))

                ' The suffix is chosen from the event record's TriggerX, while the level step
                ' above follows the request's Attribute03. An action outside these four cases
                ' leaves only the slot name.
                Select Case action
                    Case GameLabels.FacilityAction.ComplaintResolution
                        text = text & "の不満解消(" & effect & ")"
                    Case GameLabels.FacilityAction.Management
                        text = text & "の経営(" & effect & ")"
                    Case GameLabels.FacilityAction.Renovation
                        text = text & "の改修(" & effect & ")"
                    Case GameLabels.FacilityAction.Restoration
                        text = text & "の修復(" & effect & ")"
                End Select

                CommonUtils.DrawText(g, text, MediumFont, New RectangleF(0, 0, 250, 18), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                detail = "依頼先 " & WorldState.GetUnitName(.Attribute05) & vbCrLf & "期限なし　手数料なし"
                CommonUtils.DrawText(g, detail, BodyFont, New RectangleF(0, 0 + 20, 250, 36), Color.White, StringAlignment.Near, StringAlignment.Center, False)

            End If
            '報酬
            Dim rewardText As String = "報酬　" & WorldState.DescribeRewardAmount(.Attribute07, .Attribute08, .Attribute09)
            CommonUtils.DrawText(g, rewardText, BodyFont, New RectangleF(0, 0 + 64, 250, 36), Color.White, StringAlignment.Near, StringAlignment.Center, False)
        End With
    End Sub

    ''' <summary>
    ''' The optional detail string is stored in Detail next to the menu label.
    ''' </summary>
    Public Sub AddMenuEntry(ByRef entries As Collection, ByVal text As String, Optional ByVal detail As String = "")
        Dim entry As New LabelHolder
        With entry
            .Detail = detail
            .Label = text
        End With
        entries.Add(entry)
    End Sub

    '文字列追加
    Public Sub AddTextItem(ByRef lines As Collection, ByVal text As String, Optional ByVal numericValue As Integer = -10000, Optional ByVal baseColor As String = "", Optional ByVal valueColor As String = "", Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0, Optional ByVal width As Integer = 300, Optional ByVal height As Integer = 20, Optional ByVal alignment As StringAlignment = StringAlignment.Near)
        ' The TextLine keeps its defaults for any argument left at its sentinel: -10000 for the
        ' number and an empty string for either colour. This lets callers such as DrawTradePanel
        ' pass only the text.
        Dim line As New TextLine(text, x, y, width, height)
        With line
            If numericValue <> -10000 Then
                .NumericValue = numericValue
            End If
            If valueColor <> "" Then
                .ValueColorHex = valueColor
            End If
            .Alignment = alignment
            If baseColor <> "" Then
                .BaseColorHex = baseColor
            End If
        End With
        lines.Add(line)
    End Sub

    '矢印名称
    Private Function ArrowImageName(ByRef px As Integer, ByRef py As Integer, Optional ByVal [variant] As Integer = 0) As String
        ' Picks a corner arrow image from the point's quadrant relative to (125, 75), the centre
        ' of the 250x150 minimap. On the right or lower side it moves px or py back 25 pixels
        ' through ByRef, so the 25-pixel icon sits toward the centre. For example (200, 40) gives
        ' 矢印右上 with px 175, and variant 1 or 2 inserts 2 or 3 after 矢印.
        Dim name As String = ""
        If (px <= 125) Then
            If (py <= 75) Then
                name = "矢印左上"
            Else
                name = "矢印左下"
                py -= 25
            End If
        Else
            If (py <= 75) Then
                name = "矢印右上"
                px -= 25
            Else
                name = "矢印右下"
                px -= 25
                py -= 25
            End If
        End If
        If [variant] = 1 Then
            name = name.Replace("矢印", "矢印2")
        ElseIf [variant] = 2 Then
            name = name.Replace("矢印", "矢印3")
        End If
        Return name
    End Function

    'ミニマップ描画
    Public Sub DrawMiniMap(ByRef g As System.Drawing.Graphics, ByVal x As Integer, ByVal y As Integer, ByVal currentIsland As Integer, Optional ByVal targetIsland As Integer = 0, Optional ByVal backgroundKey As String = "", Optional ByVal kind As Integer = 0)
        ' Draws the 250x150 minimap at (x, y) in a fixed order: background crop, map image and
        ' current-island arrow, variant-2 arrows for every slot of the given kind, then the target
        ' arrow last so it sits on top.
        Dim width As Integer = 250
        Dim height As Integer = 150
        Dim arrow As String = ""

        If backgroundKey <> "" Then
            '背景
            g.DrawImage(ImageStore.GetBitmap(backgroundKey), x, y, New Rectangle(x, y, width, height), GraphicsUnit.Pixel)
        End If

        Dim ax As Integer
        Dim ay As Integer
        ' The ミニマップ base image is drawn only when currentIsland is set; with 0, arrows for kind
        ' and target can still appear over the bare background.
        If currentIsland > 0 Then
            g.DrawImage(ImageStore.GetBitmap("ミニマップ"), x, y, New Rectangle(0, 0, width, height), GraphicsUnit.Pixel)
            '現在地
            Dim island As UnitRecord2 = IslandCatalog.FindWeapon(currentIsland)
            ' World coordinates shrink by 20 after removing an origin of (200, 100): Strength 2700
            ' and Intellect 1600 map to (125, 75), the minimap centre.
            ax = (island.Strength - 200) \ 20
            ay = (island.Intellect - 100) \ 20

            arrow = ArrowImageName(ax, ay, 0)
            g.DrawImage(ImageStore.GetBitmap(arrow), x + ax, y + ay, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
        End If

        Dim other As UnitRecord2
        If kind > 0 Then
            Dim ids As Collection = WorldState.GetSlotsByKind(kind)
            Dim id As Integer
            For Each id In ids
                other = IslandCatalog.FindWeapon(id)
                ax = (other.Strength - 200) \ 20
                ay = (other.Intellect - 100) \ 20

                arrow = ArrowImageName(ax, ay, 2)

                g.DrawImage(ImageStore.GetBitmap(arrow), x + ax, y + ay, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
            Next

        End If

        If targetIsland > 0 Then
            '最後に指定
            other = IslandCatalog.FindWeapon(targetIsland)
            ax = (other.Strength - 200) \ 20
            ay = (other.Intellect - 100) \ 20

            arrow = ArrowImageName(ax, ay, 1)

            g.DrawImage(ImageStore.GetBitmap(arrow), x + ax, y + ay, New Rectangle(0, 0, 25, 25), GraphicsUnit.Pixel)
        End If

    End Sub

    ''' <summary>
    ''' Returns the screen position of a battle sprite through px and py: px = 540 - 80 * column -
    ''' 20 * row - 100 * size and py = 280 + 50 * row, raised 80 per size step above 1. For column
    ''' 1, row 2 and size 1 this gives (320, 380); size 2 gives (220, 300).
    ''' </summary>
    Public Sub ComputeSlotPosition(ByVal column As Integer, ByVal row As Integer, ByRef px As Integer, ByRef py As Integer, ByVal size As Integer)
        Dim baseX As Integer = 500
        px = baseX - column * 80 - size * 100 + 40 - row * 20
        py = 300 + row * 50 - 20

        If size > 1 Then
            py -= (size - 1) * 80
        End If
    End Sub

    ''' <summary>
    ''' Draws the opposing units in ascending Fatigue order (0 to Count - 1), so a higher order
    ''' paints over a lower one. It then adds the attacker's caption with any triggered bonuses, and
    ''' finally the red titles. For each order only the first unit with that Fatigue is considered,
    ''' and it is skipped when its Experience is 0 or below or when IsRecruited is set.
    ''' </summary>
    Public Sub DrawAttackLog(ByRef g As System.Drawing.Graphics, ByVal units As Collection, ByRef stats As CharacterStats, ByVal attackerId As Integer, Optional ByVal battle As BattleState = Nothing, Optional ByVal extra As Integer = 0)

        Dim order As Integer
        For order = 0 To (units.Count - 1)

            Dim unit As UnitRecord
            For Each unit In units
                With unit
                    If .Fatigue = order Then
                        If .Experience <= 0 OrElse .IsRecruited = True Then
                            Exit For
                        Else
                            Dim hint As ItemRecord = IslandCatalog.FindHint(.Dexterity)
                            Dim px As Integer = 0
                            Dim py As Integer = 0

                            ComputeSlotPosition(.Charm, .Wisdom, px, py, hint.Value18)
                            Dim imageKey As String = "m" & hint.Value0.ToString("000")

                            g.DrawImage(ImageStore.GetBitmap(imageKey), px, py, New Rectangle(0, 0, hint.Value18 * 100, hint.Value18 * 100), GraphicsUnit.Pixel)
                            Exit For
                        End If
                    End If
                End With
            Next unit
        Next order

        If attackerId > 0 Then
            ' units is keyed by ID followed by the id, so attackerId must match an existing key; a
            ' missing key makes the Collection lookup throw.
            Dim attacker As UnitRecord = CType(units("ID" & CStr(attackerId)), UnitRecord)
            Dim ax As Integer = 0
            Dim ay As Integer = 0
            With attacker
                ComputeSlotPosition(.Charm, .Wisdom, ax, ay, .Constitution)
                ' The caption sits 40 pixels above the sprite's bottom. Size here comes from the
                ' unit's Constitution, while the sprites and titles use the catalog's Value18.
                ay += (.Constitution * 100) - 40

                CommonUtils.DrawText(g, Expedition.GetMonsterName(.Dexterity) & "の攻撃", MediumFont, New Rectangle(ax, ay, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                If Not IsNothing(battle) Then
                    Dim s As Integer
                    For s = 0 To 2
                        If battle.GetSlotValue(s) > 0 Then
                            ay += 20
                            Dim bonus As ItemData = IslandCatalog.FindBonus(battle.GetSlotValue(s))
                            CommonUtils.DrawText(g, bonus.Name & "(Lv" & battle.GetModifier(s) & ")が発動", MediumFont, New Rectangle(ax, ay, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                        End If
                    Next s
                End If
            End With
        End If

        Dim titled As UnitRecord
        ' Titles are drawn for every unit with a non-empty Title, including those skipped in the
        ' sprite pass, centred 40 pixels above the sprite bottom.
        For Each titled In units
            With titled
                If .Title <> "" Then
                    Dim hint As ItemRecord = IslandCatalog.FindHint(.Dexterity)

                    Dim tx As Integer = 0
                    Dim ty As Integer = 0
                    ComputeSlotPosition(.Charm, .Wisdom, tx, ty, hint.Value18)

                    ty += (hint.Value18 * 100) - 40
                    CommonUtils.DrawText(g, .Title, HugeBoldFont, New RectangleF(tx, ty, hint.Value18 * 100, 30), Color.Red, StringAlignment.Center, StringAlignment.Center, False)
                End If

            End With
        Next

    End Sub

    ''' <summary>
    ''' Finds the first SkillList row matching row and column. It sets px = 820 + 50 * Fourth - 10 *
    ''' (4 - Fifth) - 60 * offset and py = 460 - 55 * (4 - Fifth); Fourth 2 and Fifth 3 with offset
    ''' 0 give (910, 405). With no match it returns False and leaves px and py as they were. Callers
    ''' here ignore the result.
    ''' </summary>
    Public Function TryGetShipPosition(ByVal row As Integer, ByVal column As Integer, ByVal offset As Integer, ByRef px As Integer, ByRef py As Integer) As Boolean
        Dim found As Boolean = False
        Dim positions As Collection = IslandCatalog.SkillList
        Dim pos As FiveFieldRow
        For Each pos In positions

            With pos
                If .Second = row AndAlso .Third = column Then
                    px = 820 + (.Fourth * 50) - ((4 - .Fifth) * 10) - (offset * 60)
                    py = 460 - ((4 - .Fifth) * 55)
                    found = True
                    Exit For
                End If
            End With
        Next

        Return found

    End Function

    ''' <summary>
    ''' Draws the character-side units in ascending Fatigue order, each as a 150x150 sprite keyed by
    ''' its two-digit Level, an underscore and a frame chosen by mode. It then adds the Attack-mode
    ''' captions or titles, and for Skill mode with stepIndex above 0 the acting unit's effect
    ''' overlay. A unit with Experience 0 or below always uses frame 4.
    ''' </summary>
    Public Sub DrawSkillEffects(ByRef g As System.Drawing.Graphics, ByRef units As Collection, ByRef stats As CharacterStats, Optional ByVal offset As Integer = 0, Optional ByVal frame As Integer = 0, Optional ByVal mode As DrawMode = DrawMode.Default, Optional ByVal activeId As Integer = 0, Optional ByVal trap As GameLabels.TrapKind = GameLabels.TrapKind.None, Optional ByVal stepIndex As Integer = 0, Optional ByVal battle As BattleState = Nothing)

        Dim positions As Collection = IslandCatalog.SkillList

        Dim order As Integer
        For order = 0 To units.Count - 1
            Dim unit As UnitRecord
            For Each unit In units
                With unit
                    If .Fatigue = order Then
                        Dim px As Integer = 0
                        Dim py As Integer = 0
                        TryGetShipPosition(stats.Health, .MaxLevel, offset, px, py)

                        ' For example Level 3 in Default mode with frame 2 gives 03_2. Attack mode
                        ' gives 6 to the acting unit and 5 to the others; Defense mode gives 3 and
                        ' 0.
                        Dim imageKey As String = .Level.ToString("00") & "_"
                        If .Experience > 0 Then
                            Select Case mode
                                Case DrawMode.Default
                                    imageKey &= frame
                                Case DrawMode.Attack
                                    If .Level = activeId Then
                                        imageKey &= "6"
                                    Else
                                        imageKey &= "5"
                                    End If
                                Case DrawMode.Defense
                                    If .Level = activeId Then
                                        imageKey &= "3"
                                    Else
                                        imageKey &= "0"
                                    End If
                                Case DrawMode.Skill
                                    Dim showIcon As Boolean = True
                                    If .Level = activeId Then
                                        ' BearTrap keeps frame 0 for the acting unit, and its
                                        ' skill icon appears only on step 0. From step 1 on,
                                        ' only the effect overlay below is shown.
                                        If trap = GameLabels.TrapKind.BearTrap Then
                                            imageKey &= "0"
                                            If stepIndex > 0 Then
                                                showIcon = False
                                            End If
                                        End If
                                        If showIcon = True Then
                                            ' The skill icon is keyed sw plus the two-digit trap
                                            ' kind and drawn at (px + 50, py + 100), below and
                                            ' right of the sprite's origin.
                                            Dim iconIndex As Integer = CInt(trap)
                                            g.DrawImage(ImageStore.GetBitmap("sw" & iconIndex.ToString("00")), px + 50, py + 100, New Rectangle(0, 0, 50, 50), GraphicsUnit.Pixel)
                                            ' TripStone shows frame 4 shifted 50 pixels left on step
                                            ' 0. On later steps it shows frame 0 and resets
                                            ' stepIndex to 0 for the rest of this call, which
                                            ' also keeps the effect pass below from running.
                                            If trap = GameLabels.TrapKind.TripStone Then
                                                If stepIndex = 0 Then
                                                    imageKey &= "4"
                                                    px -= 50
                                                Else
                                                    imageKey &= "0"
                                                    stepIndex = 0
                                                End If
                                            ElseIf trap <> GameLabels.TrapKind.BearTrap Then
                                                ' Trap kinds other than BearTrap and TripStone use
                                                ' frame 0 for the acting unit.
                                                imageKey &= "0"
                                            End If
                                        End If
                                    Else
                                        imageKey &= "0"
                                    End If
                                Case Else
                            End Select
                        Else
                            imageKey &= "4"
                        End If
                        g.DrawImage(ImageStore.GetBitmap(imageKey), px, py, New Rectangle(0, 0, 150, 150), GraphicsUnit.Pixel)
                        Exit For
                    End If
                End With
            Next unit

        Next

        If mode = DrawMode.Attack Then
            Dim ax As Integer = 0
            Dim ay As Integer = 0
            ' With an attacker, its caption and triggered bonuses go 100 pixels below its
            ' position. Without one, every titled unit gets a red title at +130 and every locked
            ' unit its perk name in aqua at +110.
            If activeId > 0 Then
                ' Uses the same ID-keyed lookup as DrawAttackLog, so activeId must be an existing
                ' key.
                Dim attacker As UnitRecord = CType(units("ID" & CStr(activeId)), UnitRecord)
                With attacker
                    TryGetShipPosition(stats.Health, .MaxLevel, offset, ax, ay)
                    ay += 100
                    CommonUtils.DrawText(g, Finance.GetCharacterName(.Level) & "の攻撃", MediumFont, New RectangleF(ax, ay, 150, 30), Color.White, StringAlignment.Near, StringAlignment.Center, False)

                    If Not IsNothing(battle) Then
                        Dim s As Integer
                        For s = 0 To 2

                            If battle.GetSlotValue(s) > 0 Then
                                ay += 20
                                Dim bonus As ItemData = IslandCatalog.FindBonus(battle.GetSlotValue(s))
                                CommonUtils.DrawText(g, bonus.Name & "(Lv" & battle.GetModifier(s) & ")が発動", MediumFont, New Rectangle(ax, ay, 300, 20), Color.White, StringAlignment.Near, StringAlignment.Center, False)
                            End If

                        Next s
                    End If
                End With
            Else
                Dim member As UnitRecord
                For Each member In units

                    With member
                        If .Title <> "" Then
                            TryGetShipPosition(stats.Health, .MaxLevel, offset, ax, ay)
                            ay += 130
                            CommonUtils.DrawText(g, .Title, HugeBoldFont, New RectangleF(ax, ay, 150, 30), Color.Red, StringAlignment.Center, StringAlignment.Center, False)
                        End If
                        If .IsLocked Then
                            TryGetShipPosition(stats.Health, .MaxLevel, offset, ax, ay)
                            ay += 110
                            Dim perkName As String = Labels.PerkLabel(.Rank)
                            CommonUtils.DrawText(g, perkName, HeadingFont, New RectangleF(ax, ay, 150, 30), Color.Aqua, StringAlignment.Center, StringAlignment.Center, False)
                        End If
                    End With
                Next
            End If
        End If

        If mode = DrawMode.Skill Then
            If stepIndex > 0 Then
                Dim member As UnitRecord
                For Each member In units
                    With member

                        If .Level = activeId Then
                            Dim pos As FiveFieldRow
                            ' The position row is matched again here, so a unit without a
                            ' SkillList entry gets no overlay. Inside, the overlay starts at the
                            ' unit's own position and each trap kind sets the source frame size
                            ' and offset.
                            For Each pos In positions
                                If pos.Second = stats.Health AndAlso pos.Third = member.MaxLevel Then
                                    Dim ex As Integer = 0
                                    Dim ey As Integer = 0
                                    TryGetShipPosition(stats.Health, member.MaxLevel, offset, ex, ey)
                                    Dim trapCode As Integer = Integer.Parse(trap).ToString("00")
                                    ' Effect sheets are keyed te plus the two-digit trap kind.
                                    ' BigLandmine adds _ and the zero-based step to pick a separate
                                    ' image per step.
                                    Dim effectKey As String = "te" & Integer.Parse(trap).ToString("00")
                                    Dim srcX As Integer = 0
                                    Dim srcY As Integer = 0
                                    Dim w As Integer = 0
                                    Dim h As Integer = 0
                                    Select Case trap
                                        Case GameLabels.TrapKind.BigLandmine
                                            w = 800
                                            h = 630
                                            effectKey &= ("_" & (stepIndex - 1))
                                            ' BigLandmine is 800 wide and is centred on the 150-pixel
                                            ' unit by moving (800 - 150) \ 2 = 325 left. It is
                                            ' pinned to the top of the screen.
                                            ex -= ((w - 150) \ 2)
                                            ey = 0

                                        Case GameLabels.TrapKind.BigRockfall
                                            w = 300
                                            h = 200
                                            ' The 300-pixel image is centred on the 150-pixel unit
                                            ' by moving 75 pixels left.
                                            ex += ((150 - w) \ 2)
                                            ' BigRockfall starts at the top and comes down in fifths
                                            ' of the unit's y. For ey 400, step 1 is 0, step 3
                                            ' is 160 and step 6 reaches 400.
                                            ey = ((ey + 0) \ 5) * (stepIndex - 1)

                                        Case GameLabels.TrapKind.WoodenArrow, GameLabels.TrapKind.IronArrow, GameLabels.TrapKind.PoisonArrow
                                            ey += 70
                                            h = 20
                                            ' Arrows travel in from the left: steps 1 to 5 place
                                            ' them at stepIndex fifths of ex, so ex 500 gives 200
                                            ' on step 2. Steps 6 to 9 go past by further fifths,
                                            ' so step 7 reaches 700. Step 10 narrows the frame to
                                            ' 25 at ex + 55, and later steps leave w at 0.
                                            If stepIndex < 6 Then
                                                w = 50
                                                ex \= 5
                                                ex *= stepIndex
                                            ElseIf stepIndex < 10 Then
                                                w = 50
                                                ex += ((ex \ 5) * (stepIndex - 5))
                                            ElseIf stepIndex = 10 Then
                                                w = 25
                                                ex += 55
                                            End If

                                        Case GameLabels.TrapKind.SleepGas
                                            w = 240
                                            h = 240
                                            ' The frames lie side by side 240 pixels apart, so
                                            ' step 3 reads x 480. Centring on the unit moves 45
                                            ' pixels left, and the overlay is raised 30.
                                            srcX = (w * (stepIndex - 1))
                                            ex -= ((w - 150) \ 2)
                                            ey -= 30

                                        Case GameLabels.TrapKind.AlarmSwitch
                                            effectKey = ""

                                        Case GameLabels.TrapKind.Landmine
                                            w = 192
                                            h = 192
                                            ' The frames form a grid five wide: step 7 reads (192,
                                            ' 192) and step 11 reads (0, 384). Centring moves 21
                                            ' pixels left.
                                            srcX = w * ((stepIndex - 1) Mod 5)
                                            srcY = h * ((stepIndex - 1) \ 5)
                                            ex -= ((w - 150) \ 2)

                                        Case GameLabels.TrapKind.TripStone
                                            effectKey = ""

                                        Case GameLabels.TrapKind.Curse, GameLabels.TrapKind.Confusion
                                            w = 240
                                            h = 240
                                            ' Uses the same horizontal frame strip as SleepGas but
                                            ' is raised 60 instead of 30.
                                            srcX = w * (stepIndex - 1)
                                            ex -= ((w - 150) \ 2)
                                            ey -= 60

                                        Case GameLabels.TrapKind.Rockfall
                                            w = 50
                                            h = 50
                                            ex += ((150 - w) \ 2)
                                            ' Like BigRockfall, but the 50-pixel stone is centred
                                            ' 50 pixels in and falls toward ey + 100: with ey 400,
                                            ' step 1 is at 0 and step 6 at 500.
                                            ey = ((ey + 100) \ 5) * (stepIndex - 1)

                                        Case GameLabels.TrapKind.Summon
                                            effectKey = ""

                                        Case GameLabels.TrapKind.BearTrap
                                            w = 100
                                            h = 100
                                            ' The 100x100 trap image is placed 25 pixels in and 50
                                            ' pixels down, over the lower middle of the unit.
                                            ex += 25
                                            ey += 50

                                    End Select

                                    ' AlarmSwitch, TripStone and Summon clear the key, so they
                                    ' draw no overlay. Trap kinds without a Case keep w and h at
                                    ' 0.
                                    If effectKey = "" Then
                                        Exit For
                                    End If
                                    g.DrawImage(ImageStore.GetBitmap(effectKey), ex, ey, New Rectangle(srcX, srcY, w, h), GraphicsUnit.Pixel)
                                    Exit For
                                End If
                            Next

                        End If
                    End With
                Next member

            End If

        End If

    End Sub

    ''' <summary>
    ''' Gives black text for the listed item ids and white for all others. DrawShipCard uses it for
    ''' the load, amount and price figures it draws over each slot's item icon.
    ''' </summary>
    Public Function GetStatusColor(ByVal itemId As Integer) As System.Drawing.Color
        Select Case itemId
            Case 2, 9, 10, 16, 19, 32, 39, 41, 42, 43, 52, 55, 67, 70, 82, 85, 91, 93, 94, 95, 98, 100, 106, 107, 109, 110, 148, 150, 180, 186, 202, 209, 220, 233, 236, 237, 238, 244, 260, 263, 295, 320, 321, 330, 344, 347
                Return Color.Black
            Case Else
                Return Color.White
        End Select
    End Function

    ''' <summary>
    ''' Selects how DrawSkillEffects picks sprite frames: Default takes the caller's frame, while
    ''' Attack, Defense and Skill assign fixed frames to the acting unit and the others. Attack also
    ''' adds captions, and Skill adds trap icons and effect overlays.
    ''' </summary>
    Public Enum DrawMode
        [Default] = 0
        Attack = 1
        Skill = 2
        Defense = 3
    End Enum

End Module
