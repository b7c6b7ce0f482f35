' Holds one board's state in seven keyed collections of record objects and five ProtectedLong
' numbers, and converts all of it to and from a single text string. Serialize writes the state as
' twelve slots joined by "/", and Deserialize reads those slots back in the same order after Reset
' empties everything. Harvest makes two passes over the plot collection. The first pass turns
' pending counts into a primary total and clears per-plot flags. The second pass computes an
' experience amount for qualifying plots, adds it to the secondary total and records it in that
' plot's history through RecordResult. Harvest ends by switching IsActive off.
Partial Public Class BountyBoard
    Private ResourceEntries As New Collection
    Private _plots As New Collection
    Private StockEntries As New Collection
    ''' <summary>
    ''' Each numeric field is a ProtectedLong that starts at 0 and is built with the same string
    ''' argument; values are read and written only through GetValue, SetValue, Increase and
    ''' Decrease.
    ''' </summary>
    Private _activeFlag As New ProtectedLong("王国見聞録Ⅲ", 0, "")
    Private ItemEntries As New Collection
    Private RequestEntries As New Collection
    Private _calendar As New ProtectedLong("王国見聞録Ⅲ", 0, "")
    Private _offers As New Collection
    Private _decorations As New Collection
    Private _restockSchedule As New ProtectedLong("王国見聞録Ⅲ", 0, "")
    Private _health As New ProtectedLong("王国見聞録Ⅲ", 0, "")
    Private _morale As New ProtectedLong("王国見聞録Ⅲ", 0, "")

    Public Property IsActive() As Boolean
        Get
            ' Only a stored 1 counts as active, so any other value read back by Deserialize, such
            ' as 2 or -1, reads as False.
            If _activeFlag.GetValue = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                _activeFlag.SetValue(1)
            Else
                _activeFlag.SetValue(0)
            End If
        End Set
    End Property

    Public Property Gold() As Integer
        Get
            ' Gold is stored in _calendar, which Serialize writes to slot 6.
            Return _calendar.GetValue
        End Get
        Set(ByVal value As Integer)
            _calendar.SetValue(value)
        End Set
    End Property

    Public Property Stamina() As Integer
        Get
            Return _restockSchedule.GetValue
        End Get
        Set(ByVal value As Integer)
            _restockSchedule.SetValue(value)
        End Set
    End Property
    Public Sub RestoreStamina(ByVal value As Integer)
        ' Stamina lives in _restockSchedule, so these helpers and the Stamina property share one
        ' value (slot 9 when serialized).
        _restockSchedule.Increase(value)
    End Sub
    Public Sub DrainStamina(ByVal value As Integer)
        _restockSchedule.Decrease(value)
    End Sub

    Public Property Health() As Integer
        Get
            Return _health.GetValue
        End Get
        Set(ByVal value As Integer)
            _health.SetValue(value)
        End Set
    End Property
    Public Property Morale() As Integer
        Get
            Return _morale.GetValue
        End Get
        Set(ByVal value As Integer)
            _morale.SetValue(value)
        End Set
    End Property
    Public Sub ChangeMorale(ByVal value As Integer)
        ' This subtracts the argument from the stored morale, so a positive value lowers Morale
        ' and a negative one raises it.
        _morale.Decrease(value)
    End Sub

    ''' <summary>
    ''' Deserialize calls this first, so loaded data replaces the old state instead of merging with
    ''' it. Keyed Add calls would otherwise hit keys that already exist.
    ''' </summary>
    Private Sub Reset()
        ResourceEntries.Clear()
        _plots.Clear()
        StockEntries.Clear()
        _activeFlag.SetValue(0)
        ItemEntries.Clear()
        RequestEntries.Clear()
        _calendar.SetValue(0)
        _offers.Clear()
        _decorations.Clear()
        _restockSchedule.SetValue(0)
        _health.SetValue(0)
        _morale.SetValue(0)
    End Sub

    Public Function Serialize() As String
        ' There is one slot per field: 0–2 and 4–5 and 7–8 hold collections, and 3, 6 and 9–11
        ' hold scalar values. Deserialize depends on this exact index order.
        Dim parts(11) As String
        For Each uaVari As ProfileCounters In ResourceEntries
            With uaVari
                ' Items inside a slot are joined with ":". An item whose own Serialize output
                ' contained ":" or "/" would be split apart when it is read back.
                parts(0) += .Serialize & ":"
            End With
        Next
        ' This removes the trailing ":" left by the loop, so three items give "a:b:c" rather than
        ' "a:b:c:".
        parts(0) = CommonUtils.TrimLastChar(parts(0))
        For Each uaVari As ExtendedCounters In _plots
            With uaVari
                parts(1) += .Serialize & ":"
            End With
        Next
        parts(1) = CommonUtils.TrimLastChar(parts(1))
        For Each uaVari As FlagCounters In StockEntries
            With uaVari
                parts(2) += .Serialize & ":"
            End With
        Next
        parts(2) = CommonUtils.TrimLastChar(parts(2))
        ' Assigning the numeric value to a String slot converts it to its decimal text, which
        ' Deserialize turns back into a number with CInt.
        parts(3) = _activeFlag.GetValue
        For Each uaVari As PlayerStats In ItemEntries
            With uaVari
                parts(4) += .Serialize & ":"
            End With
        Next
        parts(4) = CommonUtils.TrimLastChar(parts(4))
        For Each uaVari As StatusStats In RequestEntries
            With uaVari
                parts(5) += .Serialize & ":"
            End With
        Next
        parts(5) = CommonUtils.TrimLastChar(parts(5))
        parts(6) = _calendar.GetValue
        For Each uaVari As AttributeStats In _offers
            With uaVari
                parts(7) += .Serialize & ":"
            End With
        Next
        parts(7) = CommonUtils.TrimLastChar(parts(7))
        For Each uaVari As AttributeStats In _decorations
            With uaVari
                parts(8) += .Serialize & ":"
            End With
        Next
        parts(8) = CommonUtils.TrimLastChar(parts(8))
        parts(9) = _restockSchedule.GetValue
        parts(10) = _health.GetValue
        parts(11) = _morale.GetValue
        ' Join writes unset slots as empty strings. For example, an empty board with Gold 5 gives
        ' "////…" with "5" in the seventh position.
        Serialize = Join(parts, "/")
    End Function

    Public Sub Deserialize(ByVal data As String)
        ' Splitting happens before Reset, so a call that fails here leaves the current state
        ' unchanged. A failure later on leaves the board partly loaded.
        Dim sections() As String = data.Split("/"c)
        Reset()
        Dim i As Integer
        ' Each slot is read only if the string is long enough to hold it. In shorter data the
        ' remaining fields keep the zero or empty values set by Reset.
        If UBound(sections) >= 0 Then
            ' An empty slot means an empty collection, so it is skipped instead of being parsed
            ' into one blank record.
            If sections(0) <> "" Then
                With sections(0)
                    Dim entries() As String = .Split(":"c)
                    For i = 0 To entries.Length - 1
                        Dim uaVari As New ProfileCounters("王国見聞録Ⅲ", entries(i))
                        ' Each record is keyed by "ID" plus its identifying value. Two entries
                        ' with the same id make Collection.Add throw, and FindSlot-style lookups
                        ' depend on these keys.
                        ResourceEntries.Add(uaVari, "ID" & uaVari.Value1)
                    Next
                End With
            End If
        End If
        If UBound(sections) >= 1 Then
            If sections(1) <> "" Then
                With sections(1)
                    Dim entries() As String = .Split(":"c)
                    For i = 0 To entries.Length - 1
                        Dim uaVari As New ExtendedCounters("王国見聞録Ⅲ", entries(i))
                        _plots.Add(uaVari, "ID" & uaVari.Value1)
                    Next
                End With
            End If
        End If
        If UBound(sections) >= 2 Then
            If sections(2) <> "" Then
                With sections(2)
                    Dim entries() As String = .Split(":"c)
                    For i = 0 To entries.Length - 1
                        Dim uaVari As New FlagCounters("王国見聞録Ⅲ", entries(i))
                        StockEntries.Add(uaVari, "ID" & uaVari.Value1)
                    Next
                End With
            End If
        End If
        If UBound(sections) >= 3 Then
            ' CInt throws on a slot that is empty or not numeric, so scalar slots must always hold
            ' a number.
            _activeFlag.SetValue(CInt(sections(3)))
        End If
        If UBound(sections) >= 4 Then
            If sections(4) <> "" Then
                With sections(4)
                    Dim entries() As String = .Split(":"c)
                    For i = 0 To entries.Length - 1
                        Dim uaVari As New PlayerStats("王国見聞録Ⅲ", entries(i))
                        ' PlayerStats records are keyed by FirstStat, and the StatusStats records
                        ' below by FirstState, rather than by Value1.
                        ItemEntries.Add(uaVari, "ID" & uaVari.FirstStat)
                    Next
                End With
            End If
        End If
        If UBound(sections) >= 5 Then
            If sections(5) <> "" Then
                With sections(5)
                    Dim entries() As String = .Split(":"c)
                    For i = 0 To entries.Length - 1
                        Dim uaVari As New StatusStats("王国見聞録Ⅲ", entries(i))
                        RequestEntries.Add(uaVari, "ID" & uaVari.FirstState)
                    Next
                End With
            End If
        End If
        If UBound(sections) >= 6 Then
            _calendar.SetValue(CInt(sections(6)))
        End If
        If UBound(sections) >= 7 Then
            If sections(7) <> "" Then
                With sections(7)
                    Dim entries() As String = .Split(":"c)
                    For i = 0 To entries.Length - 1
                        Dim uaVari As New AttributeStats("王国見聞録Ⅲ", entries(i))
                        ' The _offers and _decorations collections use the same record type and
                        ' the same Attribute01 key rule, but they are separate slots (7 and 8).
                        _offers.Add(uaVari, "ID" & uaVari.Attribute01)
                    Next
                End With
            End If
        End If
        If UBound(sections) >= 8 Then
            If sections(8) <> "" Then
                With sections(8)
                    Dim entries() As String = .Split(":"c)
                    For i = 0 To entries.Length - 1
                        Dim uaVari As New AttributeStats("王国見聞録Ⅲ", entries(i))
                        _decorations.Add(uaVari, "ID" & uaVari.Attribute01)
                    Next
                End With
            End If
        End If
        If UBound(sections) >= 9 Then
            _restockSchedule.SetValue(CInt(sections(9)))
        End If
        If UBound(sections) >= 10 Then
            _health.SetValue(CInt(sections(10)))
        End If
        If UBound(sections) >= 11 Then
            _morale.SetValue(CInt(sections(11)))
        End If
    End Sub

    Public Function Harvest() As DualLevelStats
        Dim result As New DualLevelStats("王国見聞録Ⅲ")
        For Each plot As ExtendedCounters In _plots
            With plot
                ' First pass: only plots with Flag1 set and with both Value5 and Value7 positive
                ' are processed.
                If .Flag1 = True Then
                    If .Value5 > 0 AndAlso .Value7 > 0 Then
                        If .Value8 > 0 AndAlso .Value14 > 0 Then
                            Dim gain As Integer
                            ' Value16, when set, replaces Value8 as the enemy used for the lookup.
                            ' For example, Vitality 4 with Value14 of 3 adds 12 to the primary
                            ' total.
                            If .Value16 > 0 Then
                                gain = Painter.IslandCatalog.FindEnemy(.Value16).Vitality * .Value14
                            Else
                                gain = Painter.IslandCatalog.FindEnemy(.Value8).Vitality * .Value14
                            End If
                            ' Value14 is zeroed, and Value16 is cleared when it was used, so the
                            ' same gain is not counted again on the next Harvest.
                            .Value14 = 0
                            result.AddToPrimary(gain)
                            If .Value16 > 0 Then
                                .Value16 = 0
                            End If
                        End If
                        ' These flags are cleared for every qualifying plot, even when no gain was
                        ' produced. That includes Flag2, which IsLocked reports.
                        .Flag2 = False
                        .Flag3 = False
                        For i As Integer = 0 To 2
                            .SetIndexedFlag(i, False)
                        Next
                    End If
                End If
            End With
        Next
        ' Second pass: it uses the same plot filter as the first, but only plots whose stage Level
        ' is AgencyOffice get experience.
        For Each plot As ExtendedCounters In _plots
            With plot
                If .Flag1 = True Then
                    If .Value5 > 0 AndAlso .Value7 > 0 Then
                        Dim character As CharacterRecord2 = Painter.IslandCatalog.FindStage(.Value5)
                        ' uaVari is the counter record for the plot's Value2. Its Value5 is
                        ' compared with the item's Quantity, and its Value2 picks the stat bonus.
                        Dim uaVari As ProfileCounters = GetCounters(.Value2)
                        Dim unit As UnitRecord2 = Painter.IslandCatalog.FindWeapon(.Value2)
                        Select Case character.Level
                            Case GameLabels.FacilityType.AgencyOffice
                                Dim rate As Double = 0 '確率を決定する
                                Dim exp As Integer = 0 'EXPを決定する
                                For Each uaVari2 As ItemRecord2 In Painter.IslandCatalog.VehicleList
                                    ' Only the first VehicleList entry whose ItemId matches Value5
                                    ' is used; every branch below reaches an Exit For.
                                    If uaVari2.ItemId = .Value5 Then
                                        '一字一句を確かめる専門学問
                                        exp = uaVari2.SellValue * (((.Value7 + 1) ^ 2) / 2.5)
                                        ' A season index outside 1–4 adds nothing to the rate
                                        ' here.
                                        Select Case Painter.CompanyState.GetSeasonIndex
                                            Case 1
                                                rate += uaVari2.Damage / 10
                                            Case 2
                                                rate += uaVari2.Armor / 10
                                            Case 3
                                                rate += uaVari2.Cooldown / 10
                                            Case 4
                                                rate += uaVari2.Range / 10
                                        End Select
                                        If uaVari2.Quantity > 0 Then
                                            Dim diff As Integer = Math.Abs(uaVari2.Quantity - uaVari.Value5)
                                            If .Value5 = 25 Then '歴史のみ特別補正で加減点
                                                If uaVari2.Quantity <= uaVari.Value5 Then
                                                    ' For example, a counter Value5 of 8 against a
                                                    ' Quantity of 5 adds 3² / 10 = 0.9.
                                                    rate += ((uaVari.Value5 - uaVari2.Quantity) ^ 2) / 10
                                                Else
                                                    If uaVari.Value5 >= 15 Then
                                                        rate -= (uaVari2.Quantity - uaVari.Value5) / 10
                                                    Else
                                                        ' With rate at -100, it stays at or below zero
                                                        ' unless the later bonuses add more than 100, and
                                                        ' then the experience is set to 0.
                                                        rate = -100 '失敗
                                                    End If
                                                End If
                                            Else
                                                Select Case diff
                                                    Case Is <= 2 '0.6～0.9
                                                        rate += CommonUtils.NextRandom(6, 9) / 10
                                                    Case 3 To 5 '0.4～0.8
                                                        rate += CommonUtils.NextRandom(4, 8) / 10
                                                    Case 6 To 10 '0.3～0.6
                                                        rate += CommonUtils.NextRandom(3, 6) / 10
                                                    Case Else '0.1～0.4
                                                        rate += CommonUtils.NextRandom(1, 4) / 10
                                                End Select
                                            End If
                                        End If

                                        Dim statBonus As Integer = 1
                                        ' A counter Value2 outside 1–5 leaves statBonus at 1,
                                        ' which adds 0.1.
                                        Select Case uaVari.Value2
                                            Case 2
                                                statBonus = uaVari2.Weight
                                            Case 3
                                                statBonus = uaVari2.Durability
                                            Case 4
                                                statBonus = uaVari2.Rarity
                                            Case 5
                                                statBonus = uaVari2.Level
                                            Case 1
                                                statBonus = uaVari2.Price
                                        End Select
                                        rate += statBonus / 10

                                        Dim skillBonus As Double = 0 '特技
                                        If .Value13 > 0 Then
                                            ' For example, a Value13 of 150 would give 1.5, so it
                                            ' is capped at 1.
                                            skillBonus += .Value13 / 100
                                            If skillBonus > 1 Then
                                                skillBonus = 1
                                            End If
                                        End If

                                        ' uaVari3 is a multiplier that starts at 1. Half of each
                                        ' Value9/reward and Value12/cost ratio is taken from it.
                                        ' For example, Value9 equal to the reward gives 0.5, and
                                        ' also matching the cost would give 0, which the floor
                                        ' raises to 0.1.
                                        Dim uaVari3 As Double = 1
                                        If .Value9 > 0 Then
                                            Dim reward As Integer = GetLevelExpReward(.Value5, .Value7)
                                            Dim uaVari4 As Double = (.Value9 / reward) / 2
                                            uaVari3 -= uaVari4
                                        End If
                                        If .Value12 > 0 Then
                                            Dim cost As Integer = GetBuildCost(.Value5, .Value7)
                                            Dim costPenalty As Double = (.Value12 / cost) / 2
                                            uaVari3 -= costPenalty
                                        End If
                                        If uaVari3 < 0.1 Then
                                            uaVari3 = 0.1
                                        End If

                                        rate += skillBonus
                                        If rate > 0 Then
                                            ' The seeded draw depends on the company seed total
                                            ' plus the plot id, so the same inputs give the same
                                            ' divisor each time.
                                            rate += ((unit.Charisma + 1) * 100) / CommonUtils.NextSeededRandom(150, 250, Painter.CompanyState.GetSeedTotal + .Value1)
                                            ' Year 1 adds nothing, and each later year adds 3.
                                            rate += (Painter.CompanyState.GetYear * 3) - 3
                                            ' The rate is divided by CountMatchingSlots for this
                                            ' Value2 and Value5 pair, so plots that share the pair
                                            ' each get a smaller part.
                                            rate /= CountMatchingSlots(.Value2, .Value5)
                                            ' Fix truncates toward zero. For example, 36 × (1.2 ×
                                            ' 1) = 43.2 gives 43.
                                            exp = Fix(exp * (rate * uaVari3))
                                        Else
                                            exp = 0
                                        End If
                                        result.AddToSecondary(exp)
                                        ' The amount is stored even when it is 0, so the history
                                        ' always moves forward by one entry on each qualifying
                                        ' harvest.
                                        RecordResult(.Value1, exp) 'EXPを加算
                                        If .Value9 = 0 AndAlso .Value12 = 0 Then
                                            If exp > 0 Then
                                                .AddToValue13(1) '誰かに気づかれる
                                            End If
                                            ' Value10 only grows when Value9 and Value12 are both
                                            ' 0. It rises by a random amount up to Value7 × 3.
                                            .AddToValue10(CommonUtils.NextRandom(1, .Value7 * 3))

                                            ' This branch leaves the scan with Value10 unchanged.
                                            ' The other branch caps Value10 at the level threshold
                                            ' before the scan ends.
                                            If GetLevelExpThreshold(.Value5, .Value7) >= .Value10 Then
                                                Exit For
                                            Else
                                                .Value10 = GetLevelExpThreshold(.Value5, .Value7)
                                            End If
                                        Else
                                            If .Value13 > 0 Then
                                                .SubtractFromValue13(1) '特技保持者に気づかれる
                                            End If
                                        End If
                                        Exit For
                                    End If
                                Next
                        End Select
                    End If
                End If
            End With
        Next
        ' This runs after both passes, whether or not any plot produced a gain.
        IsActive = False
        Return result
    End Function

    ''' <summary>
    ''' Pushes ex onto the front of the plot's history of extra values, indexes 0 to 7, so index 0
    ''' always holds the most recent result.
    ''' </summary>
    Public Sub RecordResult(ByVal idnum As Integer, ByVal ex As Integer)
        Dim plot As ExtendedCounters = FindSlot(idnum)
        With plot
            ' Copying runs from the top down, so each value is moved before it is overwritten. The
            ' old value at index 7 is dropped. Copying bottom-up would fill every index with the
            ' old index 0 value.
            For i As Integer = 6 To 0 Step -1
                .SetExtraValue(i + 1, .GetExtraValue(i))
            Next
            .SetExtraValue(0, ex)
        End With
    End Sub

    ''' <summary>
    ''' Reports the plot's Flag2. Harvest clears this flag for every plot that passes its first
    ''' filter.
    ''' </summary>
    Private Function IsLocked(ByVal idnum As Integer) As Boolean
        Dim locked As Boolean = False
        Dim plot As ExtendedCounters = FindSlot(idnum)
        With plot
            locked = .Flag2
        End With
        Return locked
    End Function

    Public Function GetOffset(ByVal ukey As Integer) As Integer
        ' The offset is linear in the key. For example, ukey 0 gives 30 and ukey 3 gives 42.
        Dim offset As Integer = 30 + (ukey * 4)
        Return offset
    End Function
End Class
