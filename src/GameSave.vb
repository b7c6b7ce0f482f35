''' <summary>
''' Holds the player's saved progress as seven Collections of small records plus three ProtectedLong
''' counters, and turns it into one string and back. Serialize writes nine fields separated by "/"
''' in a fixed order, with the items of each list separated by ":", and Deserialize reads the same
''' positions back, so the two methods must change together. InitializeSave builds a fresh save from
''' the Painter.IslandCatalog master lists, with each entry keyed "ID" plus a number that the Get
''' methods rebuild for lookups. The game methods combine this state with catalog records to compute
''' levels, rewards, encounter grids and display rows, and push gains into Painter.CompanyState,
''' Painter.Finance or Painter.FleetState. Lookups that miss a key return a new unstored record
''' instead of raising, so writes to such a record are not kept.
''' </summary>
Public Class GameSave
    ''' <summary>プレイヤー王国状態データリスト</summary>
    Private explorerList As New Collection
    ''' <summary>王国スキルデータリスト</summary>
    Private characterList As New Collection
    ''' <summary>国土データリスト</summary>
    Private slotList As New Collection
    ''' <summary>王国施設データリスト</summary>
    Private gateList As New Collection
    ''' <summary>現在のID</summary>
    Private suppliesValue As New ProtectedLong("王国見聞録Ⅲ", 0, "")
    ''' <summary>作物データリスト</summary>
    Private stockList As New Collection
    ''' <summary>季節データリスト</summary>
    Private plotList As New Collection
    ''' <summary>探索可能フラグ</summary>
    Private autoExploreValue As New ProtectedLong("王国見聞録Ⅲ", 0, "")
    ''' <summary>
    ''' Hammer count, read and written only through the Hammers property and saved as the ninth
    ''' field of Serialize.
    ''' </summary>
    Private hammersValue As New ProtectedLong("王国見聞録Ⅲ", 0, "")

    ''' <summary>現在のID</summary>
    Public Property Supplies As Integer
        Get
            Return suppliesValue.GetValue
        End Get
        Set(value As Integer)
            suppliesValue.SetValue(value)
        End Set
    End Property

    ''' <summary>探索可能にする</summary>
    Public Property AutoExplore As Boolean
        Get
            Dim bFlg As Boolean = False
            ' Only a stored value of exactly 1 reads as True; 0, or any other number loaded from
            ' field 7 of a save, reads as False.
            If autoExploreValue.GetValue = 1 Then bFlg = True
            Return bFlg
        End Get
        Set(value As Boolean)
            If value = True Then
                ' The flag is stored as 1 or 0 so that Serialize can write it as a plain number in
                ' field 7.
                autoExploreValue.SetValue(1)
            Else
                autoExploreValue.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Integer view of hammersValue; ClearData resets it to 0 and Deserialize fills it from field 8
    ''' when that field exists.
    ''' </summary>
    Public Property Hammers As Integer
        Get
            Return hammersValue.GetValue
        End Get
        Set(value As Integer)
            hammersValue.SetValue(value)
        End Set
    End Property

#Region "初期化"
    ''' <summary>
    ''' データクリア
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearData()
        ' Every list is emptied before it is refilled, because Collection.Add raises on a key that
        ' is already present.
        explorerList.Clear()
        characterList.Clear()
        slotList.Clear()
        gateList.Clear()
        ' Supplies resets to 2, not 0, so a save string without field 4 loads with 2.
        suppliesValue.SetValue(2)
        stockList.Clear()
        plotList.Clear()
        autoExploreValue.SetValue(0)
        hammersValue.SetValue(0)
    End Sub
#End Region

#Region "セーブ&ロード"
    ''' <summary>
    ''' セーブ
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Serialize() As String
        ' Nine slots, indexes 0 to 8, one for each field; they start as Nothing, and "&=" on
        ' Nothing behaves like appending to an empty string.
        Dim tResult() As String = New String(8) {}
        Dim tItem As ResourceBlock
        For Each tItem In explorerList
            With tItem
                ' Each item's own Serialize text is followed by ":", so the text is only safe to
                ' split if no item text itself contains ":" or "/".
                tResult(0) &= .Serialize & ":"
            End With
        Next
        ' Drops the trailing ":" left by the loop so that Deserialize does not see an extra empty
        ' item.
        tResult(0) = CommonUtils.TrimLastChar(tResult(0))
        Dim tItem01 As LevelBlock
        For Each tItem01 In characterList
            With tItem01
                tResult(1) &= .Serialize & ":"
            End With
        Next
        tResult(1) = CommonUtils.TrimLastChar(tResult(1))
        Dim tItem02 As ProgressBlock
        For Each tItem02 In slotList
            With tItem02
                tResult(2) &= .Serialize & ":"
            End With
        Next
        tResult(2) = CommonUtils.TrimLastChar(tResult(2))
        Dim tItem03 As PairRecord
        For Each tItem03 In gateList
            With tItem03
                tResult(3) &= .Serialize & ":"
            End With
        Next
        tResult(3) = CommonUtils.TrimLastChar(tResult(3))
        ' Counters are stored as their numeric text, which Deserialize reads back with CInt.
        tResult(4) = suppliesValue.GetValue
        Dim tItem04 As PairedStatus
        For Each tItem04 In stockList
            With tItem04
                tResult(5) &= .Serialize & ":"
            End With
        Next
        tResult(5) = CommonUtils.TrimLastChar(tResult(5))
        Dim tItem05 As SextetStatus
        For Each tItem05 In plotList
            With tItem05
                tResult(6) &= .Serialize & ":"
            End With
        Next
        tResult(6) = CommonUtils.TrimLastChar(tResult(6))
        ' Field 7 holds the raw 1/0 flag value rather than True/False text.
        tResult(7) = autoExploreValue.GetValue
        tResult(8) = hammersValue.GetValue
        ' Example: one explorer serialized as X, every other list empty, supplies 2 and both
        ' counters 0 give "X////2///0/0".
        Return Join(tResult, "/")
    End Function

    ''' <summary>
    ''' ロード
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Deserialize(ByVal ileStr As String)
        ' Splitting on "/" restores the nine positions written by Serialize; a shorter string from
        ' an older save yields fewer elements, and each block below checks UBound first.
        Dim tData() As String = ileStr.Split("/")
        Dim tWork() As String
        ' Clearing first means every field absent from the string keeps its reset value, such as 2
        ' for supplies.
        ClearData()
        '王国状態データ
        If UBound(tData) >= 0 AndAlso tData(0) <> "" Then
            ' List fields are only parsed when non-empty, because splitting "" would give one
            ' empty item text and create a blank record.
            tWork = tData(0).Split(":")
            Dim tItem As ResourceBlock
            For i As Integer = 0 To tWork.Length - 1
                tItem = New ResourceBlock("王国見聞録Ⅲ", tWork(i))
                ' The key is rebuilt from the parsed item's Count, the same key GetExplorer uses;
                ' two items with the same Count make Add raise and stop the load partway through.
                explorerList.Add(tItem, "ID" & tItem.Count)
            Next
        End If
        '王国スキルデータ
        If UBound(tData) >= 1 AndAlso tData(1) <> "" Then
            tWork = tData(1).Split(":")
            Dim tItem As LevelBlock
            For i As Integer = 0 To tWork.Length - 1
                tItem = New LevelBlock("王国見聞録Ⅲ", tWork(i))
                characterList.Add(tItem, "ID" & tItem.Total)
            Next
        End If
        '国土データ
        If UBound(tData) >= 2 AndAlso tData(2) <> "" Then
            tWork = tData(2).Split(":")
            Dim tItem As ProgressBlock
            For i As Integer = 0 To tWork.Length - 1
                tItem = New ProgressBlock("王国見聞録Ⅲ", tWork(i))
                slotList.Add(tItem, "ID" & tItem.First)
            Next
        End If
        '王国施設データ
        If UBound(tData) >= 3 AndAlso tData(3) <> "" Then
            tWork = tData(3).Split(":")
            Dim tItem As PairRecord
            For i As Integer = 0 To tWork.Length - 1
                tItem = New PairRecord("王国見聞録Ⅲ", tWork(i))
                gateList.Add(tItem, "ID" & tItem.Primary)
            Next
        End If
        '現在のID
        If UBound(tData) >= 4 Then
            ' Unlike the list fields there is no empty check here, so an empty or non-numeric
            ' field 4 makes CInt raise.
            suppliesValue.SetValue(CInt(tData(4)))
        End If
        '作物データリスト
        If UBound(tData) >= 5 AndAlso tData(5) <> "" Then
            tWork = tData(5).Split(":")
            Dim tItem As PairedStatus
            For i As Integer = 0 To tWork.Length - 1
                tItem = New PairedStatus("王国見聞録Ⅲ", tWork(i))
                ' Stock entries are keyed by First here, but this class only reaches stockList by
                ' iterating it, so the key matters only in that Add rejects duplicates.
                stockList.Add(tItem, "ID" & tItem.First)
            Next
        End If
        '季節データリスト
        If UBound(tData) >= 6 AndAlso tData(6) <> "" Then
            tWork = tData(6).Split(":")
            Dim tItem As SextetStatus
            For i As Integer = 0 To tWork.Length - 1
                tItem = New SextetStatus("王国見聞録Ⅲ", tWork(i))
                plotList.Add(tItem, "ID" & tItem.First)
            Next
        End If
        '探索可能
        If UBound(tData) >= 7 Then
            ' Whatever number is stored is kept as is; only 1 later reads as True through
            ' AutoExplore.
            autoExploreValue.SetValue(CInt(tData(7)))
        End If
        If UBound(tData) >= 8 Then
            hammersValue.SetValue(CInt(tData(8)))
        End If

    End Sub
#End Region

#Region "ゲーム"
    ''' <summary>
    ''' 探索可能フラグの解除
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisableAutoExplore()
        '探索可能フラグを折る
        AutoExplore = False
    End Sub

    ''' <summary>
    ''' 秋か？
    ''' </summary>
    ''' <remarks></remarks>
    Public Function IsRankUnlocked() As Boolean
        Dim bFlg As Boolean = False
        ' Returns True from the fourth turn of the year onward; the turn count comes from
        ' Painter.CompanyState.
        If Painter.CompanyState.GetTurnOfYear >= 4 Then
            bFlg = True
        End If
        Return bFlg
    End Function

    ''' <summary>
    ''' 今年度の数
    ''' </summary>
    ''' <param name="ileNumber"></param>
    ''' <remarks></remarks>
    Public Function MirrorRow(ByVal ileNumber As Integer) As Integer
        Dim tResult As Integer = 0
        ' Maps turns 4 to 8 onto terms 5 to 1 (turn plus term equals 9), e.g. turn 6 gives 3;
        ' every other turn gives 0, which matches no plot key, so GetPlot then falls back.
        Select Case ileNumber
            Case 4 : tResult = 5
            Case 5 : tResult = 4
            Case 6 : tResult = 3
            Case 7 : tResult = 2
            Case 8 : tResult = 1
        End Select
        Return tResult
    End Function

    ''' <summary>
    ''' IDの取得
    ''' </summary>
    ''' <param name="ileSeasonID"></param>
    ''' <param name="ileTerm"></param>
    ''' <remarks></remarks>
    Public Function ToPlotIndex(ByVal ileSeasonID As Integer, ByVal ileTerm As Integer) As Integer
        Dim tResult As Integer = 0
        ' Five terms per season: season 2, term 3 gives (2 - 1) * 5 + 3 = 8, and inputs 1 to 5
        ' cover keys 1 to 25 as built by InitializeSave. Nothing here checks the range.
        tResult = (ileSeasonID - 1) * 5 + ileTerm
        Return tResult
    End Function

    ''' <summary>
    ''' 季節のデータを返す
    ''' </summary>
    ''' <param name="ileSeasonID"></param>
    ''' <param name="ileTerm"></param>
    ''' <remarks></remarks>
    Public Function GetPlot(ByVal ileSeasonID As Integer, ByVal ileTerm As Integer) As SextetStatus
        Dim tResult As SextetStatus
        Try
            ' A missing key makes the Collection indexer raise; the catch returns a new
            ' SextetStatus that is not added to plotList, so changes to it are not saved.
            tResult = plotList("ID" & ToPlotIndex(ileSeasonID, ileTerm))
        Catch ex As Exception
            Dim tIDtemp As String = "王国見聞録Ⅲ"
            tResult = New SextetStatus(tIDtemp)
        End Try
        Return tResult
    End Function

    ''' <summary>
    ''' セクター情報
    ''' </summary>
    ''' <param name="ileType">種別</param>
    ''' <param name="ileNumber">セクター番号</param>
    ''' <remarks></remarks>
    Public Function RollEncounterId(ByVal ileType As Integer, ByVal ileNumber As Integer) As Integer
        Dim tResult As Integer = 0

        ' The encounter pool is every PuzzleList record whose Value2 equals the requested type;
        ' only their Value1 ids are kept.
        Dim tBefor As Collection = Painter.IslandCatalog.PuzzleList
        Dim tAfter As New Collection
        '条件に一致する陣形を抽出
        For Each tItem As IntIntStringRecord In tBefor
            With tItem
                If .Value2 = ileType Then
                    tAfter.Add(.Value1)
                End If
            End With
        Next
        ' With no matching record the result stays 0, which BuildTileGrid treats as "no grid".
        If tAfter.Count > 0 Then
            Dim tNumbers() As Integer
            ' CreateRandomSample draws from 1 to the pool size, matching the 1-based Collection
            ' positions, seeded with the company seed. ileNumber picks one entry of the returned
            ' array, so it must be a valid index into that array.
            tNumbers = CommonUtils.CreateRandomSample(3, 1, tAfter.Count, Painter.CompanyState.Seed)
            tResult = tAfter(tNumbers(ileNumber))
        End If
        Return tResult
    End Function

    ''' <summary>
    ''' 季節データ
    ''' </summary>
    ''' <param name="ileType"></param>
    ''' <param name="ileNumber"></param>
    ''' <remarks></remarks>
    Public Function BuildTileGrid(ByVal ileType As Integer, ByVal ileNumber As Integer) As Collection
        Dim tResult As New Collection
        Dim tID As Integer
        ' CodeList rows tie an encounter id (Value1) to a monster id (Value4) and a grid cell
        ' (Value2 as x, Value3 as y).
        Dim tBefor As Collection = Painter.IslandCatalog.CodeList
        tID = RollEncounterId(ileType, ileNumber)
        If tID > 0 Then
            Dim tCount As Integer = 1
            '条件に一致する陣形を抽出
            For Each tItem As FourIntEntryRecord In tBefor
                With tItem
                    ' Each matching row becomes a boss-strength unit (CreateUnit with ileBoss True
                    ' forces Turns to 5), keyed ID1, ID2 and so on in catalog order.
                    If .Value1 = tID Then
                        Dim tData As UnitRecord = CreateUnit(tCount, .Value4, True)
                        tData.Charm = .Value2
                        tData.Wisdom = .Value3
                        tResult.Add(tData, "ID" & tCount)
                        tCount += 1
                    End If
                End With
            Next
            '座標付加
            tCount = 0
            ' This second pass walks the 5 by 5 grid row by row, y outer and x inner, and numbers
            ' units in that reading order through Fatigue, whatever their catalog order was.
            Dim tX As Integer = 0
            Dim tY As Integer = 0
            Do
                tX = 0
                Do
                    For Each tItem As UnitRecord In tResult
                        With tItem
                            ' Example: units at (3,0) and (1,2) get Fatigue 0 and 1. Only the
                            ' first unit found on a cell is numbered before the jump, and units
                            ' outside 0 to 4 are never numbered.
                            If .Wisdom = tY AndAlso .Charm = tX Then
                                .Fatigue = tCount
                                tCount += 1
                                GoTo TMP_NEXT
                            End If
                        End With
                    Next
TMP_NEXT:
                    tX += 1
                Loop While tX <= 4
                tY += 1
            Loop While tY <= 4
        End If
        Return tResult
    End Function

    ''' <summary>
    ''' 作物成長
    ''' </summary>
    ''' <param name="ileTerm"></param>
    ''' <remarks></remarks>
    Public Sub MarkPlotHarvested(ByVal ileTerm As Integer)
        Dim tItem As SextetStatus
        ' ileTerm is passed as the season argument and the mirrored turn as the term, e.g. season
        ' 2 in turn 5 gives term 4 and plot key 9.
        tItem = GetPlot(ileTerm, MirrorRow(Painter.CompanyState.GetTurnOfYear))
        tItem.AddToFourth(1)
    End Sub

    ''' <summary>
    ''' 優勝チェック
    ''' </summary>
    ''' <param name="ileTerm"></param>
    ''' <remarks></remarks>
    Public Function HarvestPrize(ByVal ileTerm As Integer) As String
        ' The prize text is built from the same season and mirrored-term pair that selects the
        ' plot and the reward below.
        Dim tResult As String = "優勝賞品として、" & DescribeReward(ileTerm, MirrorRow(Painter.CompanyState.GetTurnOfYear)) & "を貰いました"
        Dim tItem01 As SextetStatus
        tItem01 = GetPlot(ileTerm, MirrorRow(Painter.CompanyState.GetTurnOfYear))
        ' Raising Fifth is what AnyPlotReady later looks for.
        tItem01.AddToFifth(1)
        Dim tEstate As SixIntTableRecord = GetRewardEntry(ileTerm, MirrorRow(Painter.CompanyState.GetTurnOfYear))
        ' Value4 holds the reward kind, Value5 the grade or recipe id, and Value6 the amount; an
        ' unmatched kind grants nothing, though the message is still returned.
        Select Case tEstate.Value4
            Case Is = GameLabels.RequestReward.Bounty
                Painter.CompanyState.AddGold(tEstate.Value6, True)
            Case Is = GameLabels.RequestReward.Resource
                Painter.CompanyState.AddWorkshopLevel(tEstate.Value5, tEstate.Value6)
            Case Is = GameLabels.RequestReward.Ticket
                Painter.CompanyState.AddUpgradeLevel(tEstate.Value5, tEstate.Value6)
            Case Is = GameLabels.RequestReward.Medicine
                Painter.Finance.AddCraftedStock(tEstate.Value5, tEstate.Value6)
        End Select
        Return tResult
    End Function

    ''' <summary>成長度合%</summary>
    Default Public Property PlotGrowth(ByVal ileSeasonID As Integer, ByVal ileTerm As Integer) As Integer
        Get
            ' Default property, so instance(season, term) reads or writes the plot's Sixth value;
            ' for a missing plot the setter changes only an unstored fallback object.
            Dim tItem01 As SextetStatus
            tItem01 = GetPlot(ileSeasonID, ileTerm)
            Return tItem01.Sixth
        End Get
        Set(value As Integer)
            Dim tItem01 As SextetStatus
            tItem01 = GetPlot(ileSeasonID, ileTerm)
            tItem01.Sixth = value
        End Set
    End Property

    ''' <summary>施設作成費用</summary>
    ''' <param name="ileRank"></param>
    ''' <remarks></remarks>
    Public Function GetPriceTier(ByVal ileRank As Integer) As Integer
        ' Ranks 1 to 5 map to rising prices; any other rank keeps the starting value of 1000.
        Dim tMoney As Integer = 1000
        Select Case ileRank
            Case 1 : tMoney = 1000
            Case 2 : tMoney = 2000
            Case 3 : tMoney = 4000
            Case 4 : tMoney = 6000
            Case 5 : tMoney = 10000
        End Select
        Return tMoney
    End Function

    ''' <summary>
    ''' 種族契約が成功していた場合、True
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AnyPlotReady() As Boolean
        Dim bFlg As Boolean = False
        Dim tItem As SextetStatus
        For Each tItem In plotList
            With tItem
                ' Second holds the season number set in InitializeSave, so this only looks at the
                ' season 5 row and is True once any plot there has had HarvestPrize applied.
                If .Second = 5 AndAlso .Fifth > 0 Then
                    bFlg = True
                    Exit For
                End If
            End With
        Next

        Return bFlg
    End Function

    ''' <summary>秋イベントの一覧を返す</summary>
    ''' <param name="ileSeasonID"></param>
    ''' <param name="ileTerm"></param>
    ''' <remarks></remarks>
    Private Function GetRewardEntry(ByVal ileSeasonID As Integer, ByVal ileTerm As Integer) As SixIntTableRecord
        Dim tResult As SixIntTableRecord
        ' Same season-and-term formula as ToPlotIndex, so reward zones share the plot numbering 1
        ' to 25.
        Dim tID As Integer = (ileSeasonID - 1) * 5 + ileTerm
        Try
            ' If FindZone raises, a new empty record is returned so that callers can still run
            ' their Select Case.
            tResult = Painter.IslandCatalog.FindZone(tID)
        Catch ex As Exception
            tResult = New SixIntTableRecord
            Dim tST As New System.Diagnostics.StackTrace()
        End Try
        Return tResult
    End Function

    ''' <summary>追加賞金・賞品テキスト</summary>
    ''' <param name="ileSeasonID"></param>
    ''' <param name="ileTerm"></param>
    ''' <remarks></remarks>
    Public Function DescribeReward(ByVal ileSeasonID As Integer, ByVal ileTerm As Integer) As String
        Dim tResult As String = ""
        Dim tEstate As SixIntTableRecord = GetRewardEntry(ileSeasonID, ileTerm)
        ' Example: a Bounty record with Value6 500 gives "賞金500J"; an unmatched kind leaves the
        ' text empty.
        Select Case tEstate.Value4
            Case Is = GameLabels.RequestReward.Bounty
                tResult = "賞金" & tEstate.Value6 & "J"
            Case Is = GameLabels.RequestReward.Resource
                tResult = Painter.Labels.ResourceGradeLabel(tEstate.Value5) & tEstate.Value6 & "個"
            Case Is = GameLabels.RequestReward.Ticket
                tResult = Painter.Labels.TicketGradeLabel(tEstate.Value5) & tEstate.Value6 & "枚"
            Case Is = GameLabels.RequestReward.Medicine
                tResult = Painter.Finance.GetRecipeName(tEstate.Value5) & tEstate.Value6 & "個"
        End Select
        Return tResult
    End Function

    ''' <summary>
    ''' 施設状態を返す
    ''' </summary>
    ''' <param name="ileType">種別</param>
    ''' <param name="ileKind">種類</param>
    ''' <param name="ileForce">強制表示フラグ</param>
    ''' <remarks></remarks>
    Public Function BuildGateOptions(ByVal ileType As Integer, ByVal ileKind() As Integer, ByVal ileForce As Integer) As System.Collections.ArrayList
        Dim tResult As New System.Collections.ArrayList
        Dim tData As Row
        ' The first row is always a fixed blank choice, so the returned list is never empty and
        ' index 0 means "none".
        tData = New Row(3)
        With tData
            .SetText(0, 0)
            .SetText(1, "")
            .SetText(2, 0)
            .SetText(3, 0)
        End With
        tResult.Add(tData)
        For Each tDataitem As PairRecord In gateList
            With tDataitem
                ' Only gates that are already open are offered.
                Dim tSet As Boolean = .IsReady
                If tSet = True Then
                    For i As Integer = 0 To ileKind.Count - 1
                        ' A gate is hidden when it is already chosen in another position of
                        ' ileKind; the position ileForce is exempt so that it keeps its own
                        ' choice. Example: ileKind {3,7,0} with ileForce 1 hides gate 3 but keeps
                        ' gate 7.
                        If ileKind(i) = .Primary AndAlso i <> ileForce Then tSet = False
                    Next
                End If
                If tSet = True Then
                    tData = New Row(3)
                    Dim tItem As IntStringIntRecord = Painter.IslandCatalog.FindMonster(.Primary)
                    With tData
                        .SetText(0, 0)
                        .SetText(1, tItem.Label)
                        .SetText(2, tItem.Value2)
                        .SetText(3, tItem.Value1)
                    End With
                    tResult.Add(tData)
                End If
            End With
        Next
        Return tResult
    End Function

    ''' <summary>
    ''' 施設ID
    ''' </summary>
    ''' <param name="ileKind"></param>
    ''' <remarks></remarks>
    Public Function IsGateOpen(ByVal ileKind As Integer) As Boolean
        Dim bFlg As Boolean = False
        For Each tItem As PairRecord In gateList
            With tItem
                ' Stops at the first record with this id; an id with no record returns False.
                If .Primary = ileKind Then
                    bFlg = .IsReady
                    Exit For
                End If
            End With
        Next
        Return bFlg
    End Function

    ''' <summary>
    ''' 施設ID
    ''' </summary>
    ''' <param name="ileKind"></param>
    ''' <remarks></remarks>
    Public Sub SetGateOpen(ByVal ileKind As Integer, ByVal value As Boolean)
        For Each tItem As PairRecord In gateList
            With tItem
                ' An id with no record leaves every gate unchanged.
                If .Primary = ileKind Then
                    .IsReady = value
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Reads Duration from the explorer entry; an unknown kind reads a new unstored entry.
    ''' </summary>
    Public Function GetMemberRank(ByVal ileKind As Integer) As Integer
        Dim tItem02 As ResourceBlock
        tItem02 = GetExplorer(ileKind)
        Return tItem02.Duration
    End Function

    ''' <summary>
    ''' Writes Duration through GetExplorer, so the value is lost for a kind that has no stored
    ''' entry.
    ''' </summary>
    Public Sub SetMemberRank(ByVal ileKind As Integer, ByVal value As Integer)
        Dim tItem02 As ResourceBlock
        tItem02 = GetExplorer(ileKind)
        tItem02.Duration = value
    End Sub

    ''' <summary>スキルチェック</summary>
    ''' <param name="ileType"></param>
    ''' <remarks></remarks>
    Public Function GetCharacter(ByVal ileType As Integer) As LevelBlock
        Dim tResult As LevelBlock
        Try
            ' Keys match "ID" & Total from InitializeSave and Deserialize; a miss returns a new
            ' unstored LevelBlock.
            tResult = characterList("ID" & ileType)
        Catch ex As Exception
            Dim tIDtemp As String = "王国見聞録Ⅲ"
            Dim tST As System.Diagnostics.StackTrace
            tResult = New LevelBlock(tIDtemp)
            tST = New System.Diagnostics.StackTrace()
        End Try
        Return tResult
    End Function

    ''' <summary>
    ''' 傭兵リストの取得
    ''' </summary>
    ''' <param name="ileType">種族</param>
    ''' <param name="ileSameID">同一ID_ここの人は外す、もしくは表示を変える</param>
    ''' <param name="ileAllFlg">現状の階数に関わらず全員表示</param>
    ''' <remarks></remarks>
    Public Function BuildCharacterRows(ByVal ileType As Integer, Optional ByVal ileSameID As Integer = 0, Optional ByVal ileAllFlg As Boolean = False) As System.Collections.ArrayList
        Dim tResult As New System.Collections.ArrayList
        Dim tItem01 As LevelBlock
        Dim tItem02 As FourteenFieldRecord
        Dim tData As Row
        For Each tItem01 In characterList
            With tItem01
                tItem02 = Painter.IslandCatalog.FindItem(.Total)
                ' Only enabled characters are listed, and tier and name come from the catalog
                ' record with the same Total.
                If .IsEnabled = True Then
                    ' Without ileAllFlg, tiers up to and including ileType are listed; with it,
                    ' only the exact tier. Example: ileType 3 lists tiers 1 to 3, or only tier 3
                    ' with the flag.
                    If tItem02.Value2 = ileType OrElse (ileAllFlg = False AndAlso tItem02.Value2 < ileType) Then
                        '追加
                        tData = New Row(8)
                        tData.SetText(0, "0")
                        ' Column 0 is "1" only for the row whose id equals ileSameID, so the
                        ' caller can mark that row.
                        If .Total = ileSameID Then tData.SetText(0, "1")
                        tData.SetText(1, tItem02.Label)
                        tData.SetText(2, tItem02.Value2)
                        tData.SetText(3, .Ammo)
                        tData.SetText(4, GetCharacterValue(.Total))
                        tData.SetText(5, tItem02.Value9)
                        tData.SetText(6, tItem02.Value10)
                        ' Column 7 shows 6 minus Value11, the same inversion used by
                        ' BuildLocationRows; column 8 carries the id so that a chosen row can be
                        ' mapped back.
                        tData.SetText(7, 6 - tItem02.Value11)
                        tData.SetText(8, .Total)
                        tResult.Add(tData)
                    End If
                End If
            End With
        Next
        Return tResult
    End Function

    ''' <summary>
    ''' 王国スキルの傭兵心得
    ''' </summary>
    ''' <param name="ileSkill">スキルID</param>
    ''' <remarks></remarks>
    Public Function GetCharacterValue(ByVal ileSkill As Integer) As Integer
        Dim tResult As Integer
        Dim tItem02 As FourteenFieldRecord = Painter.IslandCatalog.FindItem(ileSkill)
        Dim tItem01 As LevelBlock = GetCharacter(ileSkill)
        ' Uses the character's current level (Ammo) from the save.
        tResult = CalcCharacterValue(ileSkill, tItem01.Ammo)
        Return tResult
    End Function

    ''' <summary>傭兵心得</summary>
    ''' <param name="ileSkill">スキルID</param>
    ''' <param name="ileLv">現在のレベル</param>
    ''' <remarks></remarks>
    Public Function CalcCharacterValue(ByVal ileSkill As Integer, ByVal ileLv As Integer) As Integer
        Dim tResult As Integer
        Dim tItem02 As FourteenFieldRecord = Painter.IslandCatalog.FindItem(ileSkill)
        ' Example: Value7 10, Value8 2 and level 3 give 10 + 3 * 2 * 5 = 40.
        tResult = tItem02.Value7 + ileLv * tItem02.Value8 * 5
        Return tResult
    End Function

    ''' <summary>レベルアップ処理</summary>
    ''' <param name="ileType"></param>
    ''' <remarks></remarks>
    Public Function PlanCharacterLevelUp(ByVal ileType As Integer, ByVal ileGrow As Integer) As ResourceStock
        Dim tResult As ResourceStock
        Dim tItem01 As LevelBlock = GetCharacter(ileType)
        Dim tWork As Integer = 0
        tResult = New ResourceStock()
        ' Stone keeps the level before the gain so that Herbs can report the value increase
        ' afterwards.
        tResult.Stone = tItem01.Ammo
        Dim tItem02 As TenFieldRecord
        tItem02 = Painter.IslandCatalog.FindCharacter(ileGrow)
        Dim tMaxLP As Integer
        With tItem01
            ' Evaluated as 5 + (Value2 ^ 2 \ 2); Value2 4 gives 5 + 8 = 13.
            tMaxLP = 5 + (tItem02.Value2 + 0) ^ 2 \ 2
            Dim tBonus As Integer = Painter.CompanyState.GetCapacity(17)
            If tBonus > 0 Then
                ' Each capacity point adds 5 percent, truncated: 13 with capacity 2 adds Fix(1.3)
                ' = 1, giving 14.
                tMaxLP = tMaxLP + Fix(tMaxLP / 100 * (tBonus * 5))
            End If

            'LP
            .AddMana(tMaxLP)
            ' Ore reports the experience granted, which has already been added to Mana.
            tResult.Ore = tMaxLP
            ' The threshold is recomputed after each level, so one large gain can raise several
            ' levels, and the leftover Mana carries over.
            Do While .Mana >= GetExpThreshold(.Ammo)
                .RemoveMana(GetExpThreshold(.Ammo))
                .AddAmmo(1)
                tWork += 1
            Loop
            ' Gems is the experience still needed for the next level.
            tResult.Gems = GetExpThreshold(.Ammo) - .Mana
        End With

        ' The unlock checks run only when at least one level was gained, because TryUnlockChild
        ' may enable a character and TryOpenGate may open a gate; both change saved state.
        If tWork > 0 Then
            With tResult
                .Coal = tWork
                .Iron = GetCharacterValue(ileType)
                .Wood = ileType
                .Cloth = TryUnlockChild(ileType)
                .Grain = TryOpenGate(ileType)
                .Herbs = CalcCharacterValue(ileType, tItem01.Ammo) - CalcCharacterValue(ileType, .Stone)
            End With
        End If
        Return tResult
    End Function

    ''' <summary>
    ''' 傭兵心得
    ''' </summary>
    ''' <param name="ileSkill"></param>
    ''' <remarks></remarks>
    Private Function TryOpenGate(ByVal ileSkill As Integer) As Integer
        Dim tItem As FourteenFieldRecord = Painter.IslandCatalog.FindItem(ileSkill)
        Dim tItem01 As LevelBlock = GetCharacter(ileSkill)
        Dim tOpen01 As IntStringIntRecord
        Dim tOpen02 As IntStringIntRecord
        Dim tOpen03 As IntStringIntRecord
        Dim tOpenFlg As Boolean
        Dim tOpenLv As Integer
        Dim tOpenNumber As Integer = 0
        tOpenFlg = False
        tOpenLv = 0
        ' The character's catalog record names up to three gates in Value4 to Value6, checked in
        ' that order; at most one gate opens per call.
        If tItem.Value4 > 0 Then
            tOpen01 = Painter.IslandCatalog.FindMonster(tItem.Value4)
            If IsGateOpen(tItem.Value4) = False Then
                If tOpen01.Value2 <= tItem01.Ammo Then
                    tOpenFlg = True
                    tOpenNumber = tItem.Value4
                End If
            Else
                ' An already open gate adds its required level to the threshold for the later
                ' gates; a closed gate that cannot open yet adds nothing.
                tOpenLv += tOpen01.Value2
            End If
        End If
        If tOpenFlg = False AndAlso tItem.Value5 > 0 Then
            tOpen02 = Painter.IslandCatalog.FindMonster(tItem.Value5)
            If IsGateOpen(tItem.Value5) = False Then
                ' Example: first gate open with requirement 3, second gate requiring 2: the second
                ' opens once the character reaches level 5.
                If tOpen02.Value2 + tOpenLv <= tItem01.Ammo Then
                    tOpenFlg = True
                    tOpenNumber = tItem.Value5
                End If
            Else
                tOpenLv += tOpen02.Value2
            End If
        End If
        If tOpenFlg = False AndAlso tItem.Value6 > 0 Then
            tOpen03 = Painter.IslandCatalog.FindMonster(tItem.Value6)
            If IsGateOpen(tItem.Value6) = False Then
                If tOpen03.Value2 + tOpenLv <= tItem01.Ammo Then
                    tOpenFlg = True
                    tOpenNumber = tItem.Value6
                End If
            End If
        End If
        ' The chosen gate is opened here and its id returned; 0 means nothing opened.
        If tOpenNumber > 0 Then
            SetGateOpen(tOpenNumber, True)
        End If
        Return tOpenNumber
    End Function

    ''' <summary>
    ''' 習得可能？
    ''' </summary>
    ''' <param name="ileType"></param>
    ''' <remarks></remarks>
    Private Function IsCharacterEnabled(ByVal ileType As Integer) As Boolean
        Dim tItem01 As LevelBlock = GetCharacter(ileType)
        Dim bFlg As Boolean = tItem01.IsEnabled
        Return bFlg
    End Function

    ''' <summary>
    ''' 王国スキル
    ''' </summary>
    ''' <param name="ileParentID"></param>
    ''' <remarks></remarks>
    Private Function TryUnlockChild(ByVal ileParentID As Integer) As Integer
        Dim tResult As Integer = 0
        Dim tAllData As Collection = Painter.IslandCatalog.ItemList
        Dim tOpens As Collection
        tOpens = Painter.IslandCatalog.PetList
        Dim tData As New Collection
        For Each tItem01 As ThreeIntPairRecord In tOpens
            With tItem01
                ' PetList rows link a parent id (Value3) to a child id (Value2); this gathers
                ' every child of the levelled parent.
                If .Value3 = ileParentID Then
                    tData.Add(.Value2)
                End If
            End With
        Next
        Dim tFlg As Boolean
        Dim tData01 As New Collection
        For Each tIndex As Integer In tData
            ' A child is a candidate only while it is still disabled and every parent listed for
            ' it in PetList is enabled.
            If IsCharacterEnabled(tIndex) = False Then
                tFlg = True
                For Each tItem01 As ThreeIntPairRecord In tOpens
                    With tItem01
                        If .Value2 = tIndex AndAlso IsCharacterEnabled(.Value3) = False Then
                            tFlg = False
                            Exit For
                        End If
                    End With
                Next
                '未所持スキルがあった場合、候補に
                If tFlg = True Then tData01.Add(tIndex)
            End If
        Next

        '所持スキルを元に候補にレートをつけチェック
        If tData01.Count > 0 Then
            For Each tIndex As Integer In tData01
                Dim tRate As Integer = 0
                Dim tChoose As Boolean = True
                Dim tItem01 As FourteenFieldRecord = Painter.IslandCatalog.FindItem(tIndex)
                Dim tRateCoeiffcient As Integer = 0   'レート係数
                ' The rate grows with how far each parent's level exceeds the child's Value3
                ' threshold; parents below the threshold add nothing.
                For Each tItem02 As ThreeIntPairRecord In tOpens
                    With tItem02
                        If .Value2 = tIndex Then
                            Dim tData02 As LevelBlock = GetCharacter(.Value3)
                            If tData02.Ammo >= tItem01.Value3 Then tRateCoeiffcient += tData02.Ammo - tItem01.Value3
                        End If
                    End With
                Next
                If tChoose = True AndAlso tRateCoeiffcient > 0 Then
                    ' Example: a total excess of 1 gives a 50 percent chance, and an excess of 4
                    ' gives 110, which always succeeds.
                    tRate = 30 + tRateCoeiffcient * 20
                    ' The seed adds the child and parent ids to the company seed total, so
                    ' different pairs roll separately.
                    If CommonUtils.NextSeededRandom(1, 100, Painter.CompanyState.GetSeedTotal + tIndex + ileParentID) <= tRate Then
                        tResult = tIndex
                        Dim tData02 As LevelBlock = GetCharacter(tResult)
                        tData02.IsEnabled = True
                    End If
                End If
                ' The first candidate that succeeds is enabled and returned; later candidates are
                ' not rolled.
                If tResult > 0 Then Exit For
            Next
        End If

        Return tResult
    End Function

    ''' <summary>
    ''' 傭兵レベルアップ費用
    ''' </summary>
    ''' <param name="ileLv"></param>
    ''' <remarks></remarks>
    Public Function GetExpThreshold(ByVal ileLv As Integer) As Integer
        Dim tPrice As Integer
        ' Example: level 0 needs 80 + Fix(4 / 10 * 50) = 100, level 1 needs 125, level 3 needs
        ' 205.
        tPrice = 80 + Fix((ileLv + 2) ^ 2 / 10 * 50)
        Return tPrice
    End Function

    ''' <summary>名前の取得</summary>
    ''' <param name="ileID"></param>
    ''' <remarks></remarks>
    Public Function GetLocationName(ByVal ileID As Integer) As String
        Dim tResult As String
        Dim tItem As FourteenFieldRecord = Painter.IslandCatalog.FindItem(ileID)
        tResult = tItem.Label
        Return tResult
    End Function

    ''' <summary>レベルの取得</summary>
    ''' <param name="ileID">0ならば0を返す</param>
    ''' <remarks></remarks>
    Public Function GetLocationTier(ByVal ileID As Integer) As Integer
        Dim tResult As Integer = 0
        ' An id of 0 or less returns 0 without a catalog lookup.
        If ileID > 0 Then
            Dim tItem As FourteenFieldRecord = Painter.IslandCatalog.FindItem(ileID)
            tResult = tItem.Value2
        End If
        Return tResult
    End Function

    ''' <summary>国土データ</summary>
    ''' <param name="ileX"></param>
    ''' <param name="ileY"></param>
    ''' <remarks></remarks>
    Public Function FindSearchSlot(ByVal ileX As Integer, ByVal ileY As Integer) As ProgressBlock
        ' If no slot matches, a new unstored slot is returned, never Nothing.
        Dim tResult As New ProgressBlock("王国見聞録Ⅲ")
        For Each tItem As ProgressBlock In slotList
            With tItem
                ' Slots from InitializeSave carry the item id in Second and the position 1 to 5 in
                ' Third, so the coordinates are matched against those.
                If .Second = ileX AndAlso .Third = ileY Then
                    tResult = tItem
                    Exit For
                End If
            End With
        Next
        Return tResult
    End Function

    ''' <summary>許可・不許可</summary>
    ''' <param name="ileSkill"></param>
    ''' <remarks></remarks>
    Public Function HasRequirement(ByVal ileSkill As Integer, ByVal ileAllow As Integer) As Boolean
        Dim tResult As Boolean = False
        If ileSkill > 0 Then
            Dim tUnlock As FourteenFieldRecord = Painter.IslandCatalog.FindItem(ileSkill)
            ' ileAllow 1, 2 or 3 selects Value4, Value5 or Value6; any other value, or a skill id
            ' of 0 or less, gives False.
            Select Case ileAllow
                Case Is = 1
                    If tUnlock.Value4 > 0 Then tResult = True
                Case Is = 2
                    If tUnlock.Value5 > 0 Then tResult = True
                Case Is = 3
                    If tUnlock.Value6 > 0 Then tResult = True
            End Select
        End If
        Return tResult
    End Function

    ''' <summary>作物取得</summary>
    ''' <param name="ileID"></param>
    ''' <remarks></remarks>
    Public Sub MarkStockUsed(ByVal ileID As Integer)
        Dim tItem As PairedStatus
        For Each tItem In stockList
            With tItem
                If .First = ileID Then
                    ' Only the first entry with this id is incremented; an unknown id changes
                    ' nothing.
                    .IncreaseSecond(1)
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>名前の取得</summary>
    ''' <param name="ileID"></param>
    ''' <remarks></remarks>
    Public Function GetMonsterName(ByVal ileID As Integer) As String
        Dim tResult As String
        Dim tItem As ItemRecord = Painter.IslandCatalog.FindHint(ileID)
        tResult = tItem.Name
        Return tResult
    End Function

    ''' <summary>モンスターコマに変換</summary>
    ''' <param name="ileNumber"></param>
    ''' <param name="ileMonsterID"></param>
    ''' <remarks></remarks>
    Private Function CreateUnit(ByVal ileNumber As Integer, ByVal ileMonsterID As Integer, Optional ByVal ileBoss As Boolean = False, Optional ByVal ileBias As Integer = 0) As UnitRecord
        Dim tResult As UnitRecord
        Dim tItem As ItemRecord
        tResult = New UnitRecord("王国見聞録Ⅲ")
        tItem = Painter.IslandCatalog.FindHint(ileMonsterID)
        With tResult
            ' Level is the unit's sequence number and becomes its key in BuildTileLoot; Dexterity
            ' keeps the monster id, which later lookups of the size use.
            .Level = ileNumber
            .Dexterity = ileMonsterID
            '大きさ抽出
            .Constitution = tItem.Value18
            '練度抽出
            .Turns = tItem.Value19
        End With
        ' Bosses always get Turns 5; other units add the bias and are held to 0 to 5, e.g. Value19
        ' 4 plus bias 3 gives 5.
        If ileBoss Then '強制MAXレベル
            tResult.Turns = 5
        Else
            tResult.Turns += ileBias

            If tResult.Turns < 0 Then
                tResult.Turns = 0
            ElseIf tResult.Turns > 5 Then
                tResult.Turns = 5
            End If
        End If

        With tResult
            .Morale = tItem.Value9 '必要人間数抽出

            ' Three skill slots, each taking its limit and bonus from consecutive catalog values,
            ' the same pairs DescribeSkills reads.
            .SetLimit(0, tItem.Value10)
            .SetBonus(0, tItem.Value11)
            .SetLimit(1, tItem.Value12)
            .SetBonus(1, tItem.Value13)
            .SetLimit(2, tItem.Value14)
            .SetBonus(2, tItem.Value15)

            '初期位置
            .Hunger = 90
            'サイズと練度を加味してHP設定
            If tItem.IsEnabled3 = True Then
                ' Records with IsEnabled3 use Value4 as HP directly; the others compute it from
                ' size and rank, and Experience then copies whichever HP was set.
                tResult(0) = tItem.Value4
            Else
                tResult(0) = CalcStat(ileMonsterID, tItem.Value2, tItem.Value4, GameLabels.SkillKind.HP)
            End If
            'HP検証
            .Experience = tResult(0)
            ' Indexes 7, 8, 11 and 10 hold attack, accuracy, evasion and defense; BuildMonsterRows
            ' reads them back in that order.
            tResult(7) = CalcStat(ileMonsterID, tItem.Value2, tItem.Value5, GameLabels.SkillKind.Attack)
            tResult(8) = CalcStat(ileMonsterID, tItem.Value2, tItem.Value6, GameLabels.SkillKind.Accuracy)
            tResult(11) = CalcStat(ileMonsterID, tItem.Value2, tItem.Value7, GameLabels.SkillKind.Evasion)
            tResult(10) = CalcStat(ileMonsterID, tItem.Value2, tItem.Value8, GameLabels.SkillKind.Defense)

        End With
        Return tResult
    End Function

    ''' <summary>数値計算</summary>
    ''' <param name="ileID"></param>
    ''' <param name="ileSize"></param>
    ''' <param name="ileLankHP"></param>
    ''' <param name="ileType"></param>
    ''' <remarks></remarks>
    Private Function CalcStat(ByVal ileID As Integer, ByVal ileSize As Integer, ByVal ileLankHP As Integer, ByVal ileType As GameLabels.SkillKind) As Integer
        Dim tResult As Integer = 0
        If ileType = GameLabels.SkillKind.HP Then
            ' Fix is applied before multiplying by the rank: size 4 gives Fix(Sqrt(7)) = 2, so HP
            ' is 10 + 20 * rank, and rank 3 gives 70.
            tResult = 10 + Fix(Math.Sqrt(ileSize * 1.75)) * 10 * ileLankHP
        Else
            ' Size 4 gives Fix(2 * 2.5) = 5, so the stat is 5 + 5 * rank, and rank 3 gives 20.
            tResult = 5 + Fix(Math.Sqrt(ileSize) * 2.5) * ileLankHP
        End If
        Return tResult
    End Function

    Public Function BuildTileLoot(ByVal ileID As Integer, ByVal ileSeed As Integer, ByVal ileBias As Integer) As Collection
        Dim tList As TenFieldRecord = Painter.IslandCatalog.FindCharacter(ileID)
        Dim tResult As New Collection
        Dim tMonsterList01 As New Collection
        Dim tEstates As Collection = Painter.IslandCatalog.RewardList
        ' The monster pool is every RewardList row for this location with a monster id in Value3.
        For Each tEstate As ThreeIntTableRecord In tEstates
            With tEstate
                If .Value1 = ileID Then
                    If .Value3 > 0 Then
                        tMonsterList01.Add(Painter.IslandCatalog.FindHint(.Value3))
                    End If
                End If
            End With
        Next
        ' A 4 percent seeded roll adds one fixed extra monster chosen by the location tier
        ' (Value2) for tiers 3 to 10; other tiers add none.
        If CommonUtils.NextSeededRandom(1, 100, ileSeed) <= 4 Then
            Select Case tList.Value2
                Case Is = 3
                    tMonsterList01.Add(Painter.IslandCatalog.FindHint(4))
                Case Is = 4
                    tMonsterList01.Add(Painter.IslandCatalog.FindHint(5))
                Case Is = 5
                    tMonsterList01.Add(Painter.IslandCatalog.FindHint(6))
                Case Is = 6
                    tMonsterList01.Add(Painter.IslandCatalog.FindHint(112))
                Case Is = 7
                    tMonsterList01.Add(Painter.IslandCatalog.FindHint(113))
                Case Is = 8
                    tMonsterList01.Add(Painter.IslandCatalog.FindHint(114))
                Case Is = 9
                    tMonsterList01.Add(Painter.IslandCatalog.FindHint(114))
                Case Is = 10
                    tMonsterList01.Add(Painter.IslandCatalog.FindHint(114))
            End Select
        End If
        If tMonsterList01.Count > 0 Then
            Dim tMonster As ItemRecord
            Dim tData As UnitRecord
            Dim tMinNumber As Integer = 5
            Dim tMaxNumber As Integer = 1
            ' The unit cap is 2 for tier 1, 3 for tier 2, 4 for tiers of 4 or less, and 5
            ' otherwise; the count is then drawn between 1 and that cap.
            Select Case tList.Value2
                Case Is = 1 : tMinNumber = 2
                Case Is = 2 : tMinNumber = 3
                Case Is <= 4 : tMinNumber = 4
            End Select
            Dim tMonsterNumber As Integer = CommonUtils.NextRandom(tMaxNumber, tMinNumber)
            Dim tCount As Integer = 0
            Dim tSetOK As Boolean
            Dim tX As Integer = 0
            Dim tY As Integer = 0
            Do
                tX = 0
                Do
                    tSetOK = True
                    If tCount >= tMonsterNumber Then tSetOK = False
                    If tSetOK Then
                        ' Each cell is skipped on a roll of 80 or less, so most cells stay empty,
                        ' and no cell is filled once the drawn count is reached.
                        If CommonUtils.NextRandom(1, 100) <= 80 Then tSetOK = False
                    End If
                    If tSetOK Then
                        '既に配置したモンスターに当たった？
                        For Each tItem As UnitRecord In tResult
                            With tItem
                                Dim tMonsterData As ItemRecord = Painter.IslandCatalog.FindHint(.Dexterity)
                                ' A cell is refused when both its x and y are no greater than the
                                ' far edge (position plus size minus 1) of any unit already
                                ' placed.
                                If tX <= .Charm + tMonsterData.Value18 - 1 AndAlso tY <= .Wisdom + tMonsterData.Value18 - 1 Then
                                    tSetOK = False
                                    Exit For
                                End If
                            End With
                        Next
                    End If
                    If tSetOK = True Then
                        tMonster = tMonsterList01(CommonUtils.NextRandom(1, tMonsterList01.Count))
                        ' A monster that would extend past column or row 4 is not placed, and that
                        ' cell does not count toward the total.
                        If tX + tMonster.Value18 - 1 <= 4 AndAlso tY + tMonster.Value18 - 1 <= 4 Then
                            '大きさオーバーしてない
                            tData = CreateUnit(tCount + 1, tMonster.Value0, False, ileBias)
                            ' Fatigue records placement order, and the key uses Level, which is
                            ' the count plus 1.
                            With tData
                                .Charm = tX
                                .Wisdom = tY
                                .Fatigue = tCount
                            End With
                            tResult.Add(tData, "ID" & tData.Level)
                            tCount += 1
                        End If
                    End If
                    tX += 1
                Loop While tX <= 4
                tY += 1
            Loop While tY <= 4
            ' When the pool is not empty but every cell was skipped, one unbiased monster is
            ' placed at (0,0), so only an empty pool returns an empty Collection.
            If tResult.Count = 0 Then
                Dim tMonster01 As ItemRecord
                Dim tData01 As UnitRecord
                tMonster01 = tMonsterList01(CommonUtils.NextRandom(1, tMonsterList01.Count))
                tData01 = CreateUnit(1, tMonster01.Value0, False)
                With tData01
                    .Charm = 0
                    .Wisdom = 0
                    .Fatigue = 0
                End With
                tResult.Add(tData01, "ID1")
            End If
        End If
        Return tResult
    End Function

    ''' <summary>傭兵キルス</summary>
    Public Function CalcUpgradeCost(ByVal ileID As Integer) As Integer
        Dim tResult As Integer
        Dim tItem As TenFieldRecord = Painter.IslandCatalog.FindCharacter(ileID)
        ' Because * binds tighter than \, the second term is Value3 ^ 2 \ (200 * Value2); Value2 2
        ' and Value3 3 give 2000 + 0 = 2000.
        tResult = tItem.Value2 ^ 2 * 500 + tItem.Value3 ^ 2 \ 2 * (100 * tItem.Value2)
        Return tResult
    End Function

    ''' <summary>傭兵の所持リストから強さIDの取得</summary>
    ''' <param name="ileOriginalID"></param>
    ''' <remarks></remarks>
    Public Function FindEquipmentId(ByVal ileOriginalID As Integer) As Integer
        Dim tResult As Integer = 0
        For Each tItem As TenFieldRecord In Painter.IslandCatalog.CharacterList
            With tItem
                ' Returns the first catalog character whose Value5 matches; no match gives 0.
                If .Value5 = ileOriginalID Then
                    tResult = .Value1
                    Exit For
                End If
            End With
        Next
        Return tResult
    End Function

    ''' <summary>探索</summary>
    Public Function ResolveExploration(ByVal ileSearch As Integer, ByVal ileSeed As Integer, ByRef ileLog As Collection, ByVal ileBias As Integer) As SimpleCounter
        Dim tResult As New SimpleCounter("王国見聞録Ⅲ")
        Dim tData As ResourceBlock = GetExplorer(ileSearch)
        Dim tPerson As TenFieldRecord = Painter.IslandCatalog.FindCharacter(ileSearch)
        With tData
            Dim tEvent As GameLabels.RewardKind
            Dim tRange As Integer
            Dim tText As String
            Dim tLevel As IntStringIntSetRecord
            ' ileSeed is added as progress percent; a discovery happens once progress reaches 100.
            .AddCapacity(ileSeed)
            If .Capacity >= 100 Then
                '発見
                .AddReserve(1)
                ' Only 100 is removed, so any excess carries over: 90 plus 25 leaves 15.
                .RemoveCapacity(100)
                Painter.AddTextItem(ileLog, "探索値が" & .Capacity & "％になりました(+" & ileSeed & ")", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                ' Once the treasure has been found (IsLocked), the range drops to 4 so that event
                ' 5 cannot be rolled again.
                tRange = 5
                If .IsLocked Then tRange -= 1
                tEvent = CommonUtils.NextSeededRandom(1, tRange, ileBias)
                ' For tiers 1 to 3 a second roll can still force the treasure, with chance 20 + (4
                ' - tier) * 20: 80 percent at tier 1, 40 at tier 3.
                If tRange = 5 AndAlso tEvent <> 5 AndAlso tPerson.Value2 <= 3 Then
                    If CommonUtils.NextSeededRandom(1, 100, ileBias) <= 20 + (4 - tPerson.Value2) * 20 Then
                        tEvent = 5
                    End If
                ElseIf tRange = 5 AndAlso .Reserve > 5 Then
                    tEvent = 5
                End If
                ' Width reports the event kind and Height the amount granted, for the caller to
                ' show.
                tResult.Width = CInt(tEvent)
                Painter.AddTextItem(ileLog, "探索値が100％になりました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                tText = ""
                ' After this Select, every discovery also grants hammers equal to the location
                ' tier, whatever the event was.
                Select Case tEvent
                    Case Is = 2
                        ' Grade is (tier - 1) \ 2 and the amount alternates 50 and 100: tier 1
                        ' gives grade 0 with 50, tier 2 grade 0 with 100, tier 3 grade 1 with 50.
                        tResult.Height = ((tPerson.Value2 - 1) Mod 2 + 1) * 50
                        Painter.CompanyState.AddWorkshopLevel((tPerson.Value2 - 1) \ 2, tResult.Height)
                        Painter.AddTextItem(ileLog, tText & Painter.Labels.ResourceGradeLabel((tPerson.Value2 - 1) \ 2) & "を" & tResult.Height & "個入手しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Case Is = 3
                        ' Same grade rule as above, with 1 or 2 tickets instead of 50 or 100
                        ' items.
                        tResult.Height = (tPerson.Value2 - 1) Mod 2 + 1
                        Painter.CompanyState.AddUpgradeLevel((tPerson.Value2 - 1) \ 2, tResult.Height)
                        Painter.AddTextItem(ileLog, tText & Painter.Labels.TicketGradeLabel((tPerson.Value2 - 1) \ 2) & "を" & tResult.Height & "枚入手しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Case Is = 1
                        ' Evaluated as (tier + 1) ^ 2 \ 40, since * binds tighter than \; tier 9
                        ' gives 100 \ 40 = 2.
                        tResult.Height = (tPerson.Value2 + 1) ^ 2 \ 2 * 20
                        Painter.CompanyState.AddLumber(tResult.Height)
                        Painter.AddTextItem(ileLog, tText & "木材を" & tResult.Height & "入手しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Case Is = 5
                        ' Marking the treasure found caps later rolls at 4 and is what
                        ' CountFoundExplorers, IsTreasureFound and the treasure rows check.
                        .IsLocked = True
                        tResult.Height = tPerson.Value4
                        Painter.AddTextItem(ileLog, tText & "財宝" & GetTreasureName(tPerson.Value4) & "を発見しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        tLevel = Painter.IslandCatalog.FindWeather(tPerson.Value4)
                        Painter.CompanyState.AddGold(tLevel.Value2, True)
                        Painter.AddTextItem(ileLog, "褒賞として、" & tLevel.Value2 & "Jを貰いました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Case Is = 4
                        '傭兵の心得のアイテムを発見...
                        Dim tHear As Collection
                        tHear = Painter.IslandCatalog.PartyList
                        Dim tGetHears As New Collection
                        ' Event 4 picks at random one PartyList entry whose Value4 equals the
                        ' tier; when none match, nothing is granted or logged.
                        For Each tItem As LabeledSixRecord In tHear
                            With tItem
                                If .Value4 = tPerson.Value2 Then
                                    tGetHears.Add(tItem)
                                End If
                            End With
                        Next
                        If tGetHears.Count > 0 Then
                            Dim tHear01 As LabeledSixRecord
                            tHear01 = tGetHears(CommonUtils.NextRandom(1, tGetHears.Count))
                            Painter.FleetState.AddStockpile(tHear01.Value1)
                            Painter.AddTextItem(ileLog, tText & tHear01.Label & "を入手しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        End If
                End Select
                '--ハンマー--
                Painter.CompanyState.AddHammers(tPerson.Value2)
                Painter.AddTextItem(ileLog, "ハンマーを" & tPerson.Value2 & "つ入手しました", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
            Else
                Painter.AddTextItem(ileLog, "探索値が" & .Capacity & "％になりました(+" & ileSeed & ")", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
            End If
        End With
        Return tResult
    End Function

    ''' <summary>ハンマー使用</summary>
    Public Sub GrantSearchBonus(ByVal ileID As Integer, ByVal ileNumber As Integer)
        Dim tData As TenFieldRecord = Painter.IslandCatalog.FindCharacter(ileID)
        Dim tBefor As Integer
        ' Uses the same grade rule as exploration rewards: tier 5 gives grade 2.
        tBefor = (tData.Value2 - 1) \ 2
        Painter.CompanyState.AddWorkshopLevel(tBefor, ileNumber)
    End Sub

    ''' <summary>月給</summary>
    Public Function CalcRepairCost(ByVal ileID As Integer) As Integer
        Dim tResult As Integer
        Dim tData As TenFieldRecord = Painter.IslandCatalog.FindCharacter(ileID)
        ' Example: tier 3 with Value3 2 gives 9 * 4 + 4 * 3 * 3 = 72.
        tResult = tData.Value2 ^ 2 * 4 + (6 - tData.Value3) * tData.Value2 * 3
        Return tResult
    End Function

    ''' <summary>探索開放</summary>
    ''' <param name="ileKind"></param>
    ''' <remarks></remarks>
    Public Sub MarkMemberFound(ByVal ileKind As Integer)
        Dim tItem02 As ResourceBlock
        For Each tItem02 In explorerList
            With tItem02
                ' Matches on the entry's Count, the same id used for its key; only the first match
                ' is changed.
                If .Count = ileKind Then
                    .IsLocked = True
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>傭兵取得</summary>
    ''' <param name="ileKind"></param>
    ''' <remarks></remarks>
    Public Sub AddMemberTrait(ByVal ileKind As Integer, ByVal ileID As Integer)
        Dim tItem03 As ResourceBlock
        tItem03 = GetExplorer(ileKind)   '更新
        Dim tCount As Integer = 0
        Do
            ' Three trait slots, 0 to 2: the loop stops if the id is already present and otherwise
            ' fills the first zero slot, so {4,0,0} plus 7 becomes {4,7,0}; with all slots full
            ' nothing changes.
            If tItem03(tCount) = ileID Then
                Exit Do
            ElseIf tItem03(tCount) = 0 Then
                tItem03(tCount) = ileID
                Exit Do
            End If
            tCount += 1
        Loop While tCount <= 2
    End Sub

    ''' <summary>傭兵所持者リスト</summary>
    Public Function BuildMaterialRecipes() As System.Collections.ArrayList
        Dim tResult As New System.Collections.ArrayList
        Dim tDatas As New Collection
        Dim tItem04 As ResourceBlock
        Dim tdata01 As Row
        For Each tItem04 In explorerList
            Dim tOne As Integer = 0
            Dim tCount As Integer = 0
            Dim tDoubleFlg As Boolean
            Dim tData As Row
            Do
                ' Gathers the distinct non-zero trait ids across all explorers in the order first
                ' seen.
                If tItem04(tCount) > 0 Then
                    tOne = tItem04(tCount)
                    '被りがあるか確認
                    tDoubleFlg = False
                    For Each tItem05 As Row In tDatas
                        If CInt(tItem05.GetText(0)) = tOne Then
                            tDoubleFlg = True
                            Exit For
                        End If
                    Next
                    If tDoubleFlg = False Then
                        tData = New Row(1)
                        tData.SetText(0, tOne)
                        tDatas.Add(tData)
                    End If
                End If
                tCount += 1
            Loop While tCount <= 2
        Next
        If tDatas.Count > 0 Then
            For Each tItem06 As Row In tDatas
                ' Each distinct id becomes one row built from its FindBoss record, with the quest
                ' id in the last column.
                Dim tItem07 As QuestRecord = Painter.IslandCatalog.FindBoss(CInt(tItem06.GetText(0)))
                tdata01 = New Row(5)
                With tdata01
                    .SetText(0, 0)
                    .SetText(1, tItem07.QuestTitle)
                    .SetText(2, Painter.Finance.GetStock(tItem07.QuestId))
                    .SetText(3, Painter.Finance.GetResearchProgress(tItem07.QuestId))
                    .SetText(4, Painter.Labels.TicketGradeLabel(tItem07.Duration) & "1枚")
                    ' Column 4 is given the alt text "ff0000" when Painter.CompanyState indexed by
                    ' the record's Duration returns 0.
                    If Painter.CompanyState(tItem07.Duration) = 0 Then .SetAltText(4, "ff0000")
                    .SetText(5, tItem07.QuestId)
                End With
                tResult.Add(tdata01)
            Next
        End If
        Return tResult
    End Function

    Public Function GetExplorer(ByVal ileKind As Integer) As ResourceBlock
        Dim tResult As ResourceBlock
        Try
            ' Keys match "ID" & Count; a miss returns a new unstored ResourceBlock, so callers get
            ' a value but writes to it are lost.
            tResult = explorerList("ID" & ileKind)
        Catch ex As Exception
            Dim tIDtemp As String = "王国見聞録Ⅲ"
            Dim tST As System.Diagnostics.StackTrace
            tResult = New ResourceBlock(tIDtemp)
            tST = New System.Diagnostics.StackTrace()
        End Try
        Return tResult
    End Function

    ''' <summary>傭兵ランク</summary>
    Public Function GetItemRarity(ByVal ileID As Integer) As Integer
        Dim tResult As Integer
        Dim tItem As TenFieldRecord = Painter.IslandCatalog.FindCharacter(ileID)
        tResult = tItem.Value3
        Return tResult
    End Function

    ''' <summary>探索開放</summary>
    Public Function IsExplorerFound(ByVal ileKind As Integer) As Boolean
        Dim tResult As Boolean = False
        Dim tItem02 As ResourceBlock
        tItem02 = GetExplorer(ileKind)
        tResult = tItem02.IsActive
        Return tResult
    End Function

    ''' <summary>施設解放</summary>
    Public Sub TryClaimExplorer(ByVal ileKind As Integer)
        Dim tItem02 As ResourceBlock
        Dim tOpenKind As Integer
        Dim tNowMoney As Integer
        tItem02 = GetExplorer(ileKind)
        tOpenKind = 0
        tNowMoney = 0
        ' ResolveSkillSlot fills the resource kind and cost by reference; for tiers it does not
        ' list, both stay 0, and the check becomes CompanyState(0) >= 0.
        ResolveSkillSlot(ileKind, tOpenKind, tNowMoney)
        ' The explorer is activated and the cost removed only when the resource of that kind
        ' covers the cost.
        If Painter.CompanyState(tOpenKind) >= tNowMoney Then
            tItem02.IsActive = True
            Painter.CompanyState.RemoveUpgradeLevel(tOpenKind, tNowMoney)
        End If
    End Sub

    ''' <summary>探索価格</summary>
    Public Function GetExplorerPower(ByVal ileKind As Integer) As Integer
        Dim tResult As Integer = 0
        Dim tItem As ResourceBlock = GetExplorer(ileKind)
        ' The catalog record is found through the stored entry's Count, which for entries from
        ' InitializeSave equals ileKind.
        Dim tPerson As TenFieldRecord = Painter.IslandCatalog.FindCharacter(tItem.Count)
        tResult = CalcExplorerPrice(tPerson.Value2, tPerson.Value3)
        Return tResult
    End Function

    ''' <param name="ileRank"></param>
    ''' <param name="ileLv"></param>
    Private Function CalcExplorerPrice(ByVal ileRank As Integer, ByVal ileLv As Integer) As Integer
        Dim tResult As Integer
        ' The Double result is rounded into an Integer: rank 3 and level 2 give 40 + 8 + 3 * 2 ^
        ' 1.4, about 55.9, so 56.
        tResult = (ileRank - 1) * 20 + (ileRank - 2) ^ 2 * 8 + (5 - ileLv) * (ileRank - 1) ^ 1.4 * 1
        Return tResult
    End Function

    ''' <summary>施設情報</summary>
    ''' <param name="ileKind"></param>
    ''' <param name="ileKindNumber"></param>
    ''' <param name="ileMoney"></param>
    Public Sub ResolveSkillSlot(ByVal ileKind As Integer, ByRef ileKindNumber As Integer, ByRef ileMoney As Integer)
        Dim tItem As ResourceBlock = GetExplorer(ileKind)
        Dim tPerson As TenFieldRecord = Painter.IslandCatalog.FindCharacter(tItem.Count)
        Dim tFirstRank_Kind2 As Integer = 1
        Dim tFirstRank_Kind7 As Integer = 7
        Dim tFirstRank_Kind0 As Integer = 3
        ' Lower Value3 means a higher cost: Value3 2 adds 4.
        Dim tLvRate As Integer = 6 - tPerson.Value3
        ' Tiers 3 to 10 map to resource kinds 0 to 4 with base costs 3, 1 or 7; e.g. tier 6 with
        ' Value3 2 gives kind 2 and cost 7 + 4 = 11. Other tiers leave both outputs as the caller
        ' set them.
        Select Case tPerson.Value2
            Case Is = 3
                ileKindNumber = 0
                ileMoney = tFirstRank_Kind0 + tLvRate
            Case Is = 4
                ileKindNumber = 1
                ileMoney = tFirstRank_Kind0 + tLvRate
            Case Is = 5
                ileKindNumber = 2
                ileMoney = tFirstRank_Kind2 + tLvRate
            Case Is = 6
                ileKindNumber = 2
                ileMoney = tFirstRank_Kind7 + tLvRate
            Case Is = 7
                ileKindNumber = 3
                ileMoney = tFirstRank_Kind2 + tLvRate
            Case Is = 8
                ileKindNumber = 3
                ileMoney = tFirstRank_Kind7 + tLvRate
            Case Is = 9
                ileKindNumber = 4
                ileMoney = tFirstRank_Kind2 + tLvRate
            Case Is = 10
                ileKindNumber = 4
                ileMoney = tFirstRank_Kind7 + tLvRate
        End Select
    End Sub

    ''' <summary>財宝名</summary>
    ''' <param name="ileKind"></param>
    ''' <remarks></remarks>
    Public Function GetTreasureName(ByVal ileKind As Integer) As String
        Dim tResult As String = ""
        Dim tItem As IntStringIntSetRecord = Painter.IslandCatalog.FindWeather(ileKind)
        tResult = tItem.Label
        Return tResult
    End Function

    ''' <summary>探索済みの探索個所数</summary>
    Public Function CountFoundExplorers() As Integer
        Dim tResult As Integer = 0
        Dim tItem02 As ResourceBlock
        For Each tItem02 In explorerList
            With tItem02
                ' Counts entries whose treasure has been found.
                If .IsLocked Then tResult += 1
            End With
        Next
        Return tResult
    End Function

    ''' <summary>探索済みの施設は？</summary>
    ''' <param name="ileTreasure"></param>
    Public Function IsTreasureFound(ByVal ileTreasure As Integer) As Boolean
        Dim tItem03 As ResourceBlock
        Dim bFlg As Boolean = False
        Dim tStatus As Collection = Painter.IslandCatalog.CharacterList
        For Each tPerson As TenFieldRecord In tStatus
            With tPerson
                ' The treasure is tied to the first catalog character whose Value4 matches; with
                ' no such character the result is False.
                If .Value4 = ileTreasure Then
                    tItem03 = GetExplorer(.Value1)
                    bFlg = tItem03.IsLocked
                    Exit For
                End If
            End With
        Next
        Return bFlg
    End Function

    ''' <summary>傭兵取得個所</summary>
    Public Function CountRecruitedExplorers() As Integer
        Dim tResult As Integer = 0
        Dim tItem03 As ResourceBlock
        For Each tItem03 In explorerList
            With tItem03
                ' Counts entries with a positive Cooldown.
                If .Cooldown > 0 Then tResult += 1
            End With
        Next
        Return tResult
    End Function

    ''' <summary>月給支払い対象者数</summary>
    Public Function CountWorkingExplorers() As Integer
        Dim tResult As Integer = 0
        Dim tItem03 As ResourceBlock
        For Each tItem03 In explorerList
            With tItem03
                ' Reserve rises by one at each discovery in ResolveExploration, so this counts
                ' locations that have had at least one.
                If .Reserve > 0 Then tResult += 1
            End With
        Next
        Return tResult
    End Function

    ''' <summary>傭兵所持者</summary>
    Public Function BuildExplorerRows() As System.Collections.ArrayList
        Dim tResult As New System.Collections.ArrayList
        Dim tDatas As Collection = Painter.IslandCatalog.CharacterList
        Dim tData01 As Row
        Dim tData02 As ResourceBlock
        Dim tData03 As TenFieldRecord
        Dim tData05 As ExtendedCounters
        For Each tData03 In tDatas
            With tData03
                ' One row per catalog character in catalog order, filled column by column through
                ' NextText, so the order of appends fixes the column layout.
                tData01 = New Row(10)
                tData02 = GetExplorer(.Value1)
                tData01.NextText = .Label
                tData01.NextText = .Value2
                tData01.NextText = .Value3
                If tData02.IsActive Then
                    tData01.NextText = "可"
                Else
                    ' The alt text is set just before the "不可" column is appended, for inactive
                    ' entries only.
                    tData01.AltText = "ff0000"
                    tData01.NextText = "不可"
                End If
                tData01.NextText = tData02.Capacity & "%"
                tData01.NextText = tData02.Cooldown
                tData01.NextText = tData02.Reserve
                tData05 = Painter.WorldState.FindSlot(.Value5)
                tData01.NextText = Painter.WorldState.GetUnitName(tData05.Value2)
                ' The treasure name is only shown once it has been found.
                If tData02.IsLocked Then
                    tData01.NextText = GetTreasureName(.Value4)
                Else
                    tData01.NextText = "不明"
                End If
                tData01.NextText = .Value1
                tResult.Add(tData01)
            End With
        Next
        Return tResult
    End Function

    ''' <summary>財宝所持者</summary>
    Public Function BuildTreasureRows() As System.Collections.ArrayList
        Dim tResult As New System.Collections.ArrayList
        Dim tAll As Collection = Painter.IslandCatalog.WeatherList
        Dim tStatus As Collection = Painter.IslandCatalog.CharacterList
        Dim tData01 As Row
        Dim tData02 As IntStringIntSetRecord
        Dim tData03 As ResourceBlock
        Dim tData04 As TenFieldRecord
        Dim tData05 As ExtendedCounters
        For Each tData02 In tAll
            With tData02
                tData01 = New Row(10)
                tData01.NextText = .Value1
                For Each tData04 In tStatus
                    With tData04
                        If .Value4 = tData02.Value1 Then
                            tData03 = GetExplorer(.Value1)
                            ' If the holder's treasure is still unfound the row keeps only its id
                            ' column.
                            If tData03.IsLocked = False Then '見付かっていない
                                Exit For
                            Else
                                tData01.NextText = tData02.Label
                                tData01.NextText = tData02.Value2 & "J"
                                tData01.NextText = tData04.Label
                                tData05 = Painter.WorldState.FindSlot(tData04.Value5)
                                tData01.NextText = Painter.WorldState.GetUnitName(tData05.Value2)
                                tData01.NextText = tData02.Value1
                                ' A found treasure fills its remaining columns once and leaves
                                ' both loops.
                                GoTo TMP_SETOK
                            End If
                        End If
                    End With
                Next
TMP_SETOK:
                ' The group count minus 1 is used as the last column index; rows left empty there
                ' get 0, while found rows end with the treasure id.
                If tData01.GetText(Painter.LocalText.CountGroup("gh財宝") - 1) = "" Then
                    tData01.SetText(Painter.LocalText.CountGroup("gh財宝") - 1, 0)
                End If
                tResult.Add(tData01)
            End With
        Next
        Return tResult
    End Function

    ''' <summary>モンスター所持数</summary>
    ''' <param name="ileID"></param>
    ''' <remarks></remarks>
    Public Function GetStockCount(ByVal ileID As Integer) As Integer
        Dim tResult As Integer = 0
        For Each tItem01 As PairedStatus In stockList
            With tItem01
                ' A monster id with no stock entry gives 0.
                If .First = ileID Then
                    tResult = .Second
                    Exit For
                End If
            End With
        Next
        Return tResult
    End Function

    ''' <summary>図鑑情報</summary>
    Public Function BuildMonsterRows() As System.Collections.ArrayList
        Dim tResult As New System.Collections.ArrayList
        Dim tAll As Collection = Painter.IslandCatalog.HintList
        Dim tData01 As Row
        Dim tData02 As ItemRecord
        Dim tData05 As UnitRecord
        Dim tLevel As Integer
        For Each tData02 In tAll
            With tData02
                tData01 = New Row(20)
                tData01.NextText = .Value0
                tLevel = GetStockCount(.Value0)
                ' Monsters not owned get only the first and last columns, the last set to 0.
                If tLevel > 0 Then
                    '所持している
                    tData01.NextText = .Name
                    tData01.NextText = tLevel
                    tData05 = CreateUnit(1, .Value0)
                    ' Full stats appear only from 10 owned; they come from a non-boss unit with
                    ' bias 0, and fewer owned show six "不明" columns in their place.
                    If tLevel >= 10 Then
                        tData01.NextText = tData05(0)
                        tData01.NextText = tData05(7)
                        tData01.NextText = tData05(8)
                        tData01.NextText = tData05(11)
                        tData01.NextText = tData05(10)
                        tData01.NextText = .Value9
                    Else
                        For i As Integer = 1 To 6
                            tData01.NextText = "不明"
                        Next
                    End If
                    tData01.NextText = .Value0
                Else
                    tData01.SetText(Painter.LocalText.CountGroup("ghモンスター") - 1, 0)
                End If
                tResult.Add(tData01)
            End With
        Next
        Return tResult
    End Function

    ''' <summary>最大３つの名前を返す</summary>
    ''' <param name="ileID"></param>
    Public Function DescribeSkills(ByVal ileID As Integer) As String
        Dim tResult As String
        Dim tItem As ItemRecord = Painter.IslandCatalog.FindHint(ileID)
        tResult = "使用技"
        Dim tSkill(2) As Integer
        Dim tLv(2) As Integer
        ' The three skill ids and their levels come from the same value pairs CreateUnit uses for
        ' skill limits and bonuses.
        tSkill(0) = tItem.Value10 : tSkill(1) = tItem.Value12 : tSkill(2) = tItem.Value14
        tLv(0) = tItem.Value11 : tLv(1) = tItem.Value13 : tLv(2) = tItem.Value15
        Dim tCount As Integer = 0
        Do
            ' A zero skill id is skipped, so the text lists one to three skills, each on its own
            ' line after the heading.
            If tSkill(tCount) > 0 Then
                Dim tItem02 As ItemData = Painter.IslandCatalog.FindBonus(tSkill(tCount))
                tResult = CommonUtils.AppendLine(tResult, tItem02.Name & " Lv" & tLv(tCount))
            End If
            tCount += 1
        Loop While tCount <= 2
        Return tResult
    End Function

    ''' <summary>スキル一覧</summary>
    Public Function BuildLocationRows() As System.Collections.ArrayList
        Dim tResult As New System.Collections.ArrayList
        Dim tAll As Collection = Painter.IslandCatalog.ItemList
        Dim tData01 As FourteenFieldRecord
        Dim tData02 As LevelBlock
        Dim tData03 As Row
        For Each tData01 In tAll
            With tData01
                tData03 = New Row(20)
                tData03.NextText = .Value12
                tData02 = GetCharacter(.Value1)
                ' Only enabled characters get full columns; the value column uses the saved level
                ' (Ammo).
                If tData02.IsEnabled = True Then
                    tData03.NextText = .Label
                    tData03.NextText = .Value2
                    tData03.NextText = tData02.Ammo
                    tData03.NextText = tData02.Mana
                    tData03.NextText = tData02.Health
                    tData03.NextText = CalcCharacterValue(.Value1, tData02.Ammo)
                    tData03.NextText = .Value9
                    tData03.NextText = .Value10
                    tData03.NextText = 6 - .Value11
                    tData03.NextText = .Value1
                Else
                    ' Disabled characters keep the first column and get 0 in the last column only.
                    tData03.SetText(Painter.LocalText.CountGroup("gh陣形") - 1, 0)
                End If
                tResult.Add(tData03)
            End With
        Next
        Return tResult
    End Function

    ''' <summary>作物リスト</summary>
    Public Function BuildPlotRows() As System.Collections.ArrayList
        Dim tResult As New System.Collections.ArrayList
        Dim tData02 As Row
        For Each tItem As SextetStatus In plotList
            With tItem
                tData02 = New Row(10)
                tData02.NextText = .Second
                tData02.NextText = .Third
                tData02.NextText = .Fourth
                tData02.NextText = .Fifth
                tData02.NextText = Painter.WorldState.GetArenaName(.Second)
                ' & binds looser than + and -, so the turn shown is 9 - Third, the reverse of
                ' MirrorRow: term 1 shows 8 and term 5 shows 4.
                tData02.NextText = "各季節" & 5 - .Third + 4 & "Turn目"
                tData02.NextText = DescribeReward(.Second, .Third)
                tResult.Add(tData02)
            End With
        Next
        Return tResult
    End Function

    ''' <summary>基本データの作成</summary>
    Public Sub InitializeSave()
        ' Clearing first lets this run on a used instance without duplicate-key errors on Add.
        ClearData()

        Dim tAllPerson As Collection = Painter.IslandCatalog.CharacterList
        Dim tCaulder As Collection
        For Each tPerson As TenFieldRecord In tAllPerson
            '傭兵
            With tPerson
                ' One explorer per catalog character, keyed by its id, starting active according
                ' to the catalog Flag.
                Dim tItem03 As New ResourceBlock("王国見聞録Ⅲ")
                tItem03.Count = .Value1
                tItem03.IsActive = .Flag
                ' Evaluated as Value2 * 400 + Value3 ^ 2 \ 200: tier 3 with Value3 5 gives 1200 +
                ' 0 = 1200.
                tItem03.Power = .Value2 * 400 + .Value3 ^ 2 \ 200
                explorerList.Add(tItem03, "ID" & tItem03.Count)
            End With
        Next

        '陣形
        tCaulder = Painter.IslandCatalog.ItemList
        For Each tCaulderItem As FourteenFieldRecord In tCaulder
            With tCaulderItem
                Dim tItem01 As New LevelBlock("王国見聞録Ⅲ")
                tItem01.Total = .Value1
                tItem01.IsEnabled = .Flag
                characterList.Add(tItem01, "ID" & tItem01.Total)

                Dim tCount As Integer
                ' Five slots per catalog item; only slots 1 to 3 can carry a gate id, taken from
                ' Value4 to Value6 and marked done when set.
                For tCount = 1 To 5
                    Dim tItem02 As New ProgressBlock("王国見聞録Ⅲ")
                    With tItem02
                        ' First is zero-based within the item: item 2, slot 1 gives 5, and each
                        ' item owns five consecutive keys, one lower than the ToPlotIndex formula
                        ' gives.
                        .First = (tCaulderItem.Value1 - 1) * 5 + tCount - 1
                        .Second = tCaulderItem.Value1
                        .Third = tCount
                        Select Case tCount
                            Case 1
                                If tCaulderItem.Value4 > 0 Then
                                    .Bonus = tCaulderItem.Value4
                                    .IsDone = True
                                End If
                            Case 2
                                If tCaulderItem.Value5 > 0 Then
                                    .Bonus = tCaulderItem.Value5
                                    .IsDone = True
                                End If
                            Case 3
                                If tCaulderItem.Value6 > 0 Then
                                    .Bonus = tCaulderItem.Value6
                                    .IsDone = True
                                End If
                        End Select
                        slotList.Add(tItem02, "ID" & tItem02.First)
                    End With
                Next
            End With
        Next

        Dim tHire As Collection = Painter.IslandCatalog.MonsterList
        For Each tHireItem As IntStringIntRecord In tHire
            ' One gate record per MonsterList entry, keyed by its id and closed until TryOpenGate
            ' opens it.
            Dim tItem04 As New PairRecord("王国見聞録Ⅲ")
            With tItem04
                .Primary = tHireItem.Value1
                .IsReady = False
            End With
            gateList.Add(tItem04, "ID" & tItem04.Primary)
        Next

        Dim tAllDish As Collection = Painter.IslandCatalog.HintList
        Dim tTime As Integer
        Dim tCount02 As Integer
        For Each tItem02 As ItemRecord In tAllDish
            With tItem02
                Dim tItem06 As New PairedStatus("王国見聞録Ⅲ")
                tItem06.First = .Value0
                tItem06.Second = 0
                ' Stock starts at 0 for every monster; entries are added without a key, while
                ' Deserialize keys them by First.
                stockList.Add(tItem06)
            End With
        Next
        ' Builds the 5 by 5 plot table, seasons 1 to 5 by terms 1 to 5.
        For tTime = 1 To 5
            For tCount02 = 1 To 5
                Dim tItem07 As New SextetStatus("王国見聞録Ⅲ")
                With tItem07
                    ' Keyed through ToPlotIndex so that GetPlot finds each plot under keys 1 to
                    ' 25.
                    .First = ToPlotIndex(tTime, tCount02)
                    .Second = tTime
                    .Third = tCount02
                End With
                plotList.Add(tItem07, "ID" & tItem07.First)
            Next
        Next
    End Sub
#End Region
End Class
