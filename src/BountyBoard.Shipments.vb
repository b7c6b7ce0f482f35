Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class BountyBoard

    ''' <summary>
    ''' 輸送中に関連する要素をリスト表示する。
    ''' </summary>
    Sub BuildProductInfo(ByVal key As String, ByVal callback As GraphicsHelpers.ListCallback)

        ' Builds the list for one production slot: the product with its price, the slot's location
        ' and its shipment target, then one block for each of up to three ingredients with the
        ' ingredient's source slot and transport cost. The filled collection always reaches the
        ' callback, so an empty or non-numeric key yields an empty list rather than an error.
        Dim col1 As Collection
        col1 = New Collection

        Dim itmid As Integer = 0
        Dim itmkind As Integer = 0
        Dim wS() As String
        ' The key may be "slot:kind"; for example "12:5" leaves key as "12" and itmkind as 5. A
        ' non-numeric part after the colon makes CInt throw.
        If key <> "" Then
            If key.IndexOf(":") >= 0 Then
                wS = key.Split(":")
                key = wS(0)
                itmkind = CInt(wS(1))
            End If
        End If

        ' Zero and negative slot ids skip every line, so the callback receives an empty
        ' collection.
        If IsNumeric(key) Then
            If Integer.Parse(key) > 0 Then
                itmid = Integer.Parse(key)
                Dim itm As ExtendedCounters
                itm = FindSlot(itmid)

                Dim item As ProfileRecord
                ' The slot's Value8 is the item it produces; that record supplies the label, the
                ' price (Vitality) and the three ingredient ids (Tier, Power, Agility).
                item = Painter.IslandCatalog.FindEnemy(itm.Value8)

                With itm

                    With item
                        Painter.AddTextItem(col1, .Label & " 価格" & .Vitality & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    End With

                    ' After the inner With closes, the leading dot refers to the slot again, so
                    ' Value2 here is the slot's location and not a field of the item record.
                    Painter.AddTextItem(col1, "所在地 " & GetUnitName(.Value2), -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    ' Value15 is the slot this one ships its product to; zero means no target.
                    If .Value15 > 0 Then
                        Painter.AddTextItem(col1, "輸送先 " & GetSlotDisplayName(.Value15), -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Else
                        Painter.AddTextItem(col1, "輸送先 なし", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    End If

                    ' s0 is the colour for the source name; it is reset to white before each
                    ' ingredient block, so only the ingredient whose id equals itmkind is drawn in
                    ' cyan.
                    Dim s0 As String = "ffffff"
                    If item.Tier > 0 Then
                        Painter.AddTextItem(col1, "", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        If item.Tier = itmkind Then
                            s0 = "00ffff"
                        End If
                        Painter.AddTextItem(col1, "原料1 " & GetItemName(item.Tier) & " " & GetItemPrice(item.Tier) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        ' The slot's indexed entries 0, 1 and 2 hold the source slot id for the
                        ' first, second and third ingredient; zero means no source is assigned.
                        If itm(0) = 0 Then
                            Painter.AddTextItem(col1, "輸送元　<color " & s0 & ">なし</color>", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        Else
                            Dim itm1 As ExtendedCounters
                            itm1 = FindSlot(itm(0))
                            ' The cost is from this slot's location (.Value2 of the outer With) to
                            ' the source slot's location. It is zero when both are at the same
                            ' place.
                            Painter.AddTextItem(col1, "輸送元　<color " & s0 & ">" & GetSlotDisplayName(itm(0)) & "</color> 輸送費" & GetTransportCost(.Value2, itm1.Value2) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        End If
                    End If
                    ' Same pattern as the first ingredient, using Power and source entry 1.
                    s0 = "ffffff"
                    If item.Power > 0 Then
                        Painter.AddTextItem(col1, "", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        If item.Power = itmkind Then
                            s0 = "00ffff"
                        End If
                        Painter.AddTextItem(col1, "原料2 " & GetItemName(item.Power) & " " & GetItemPrice(item.Power) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        If itm(1) = 0 Then
                            Painter.AddTextItem(col1, "輸送元　<color " & s0 & ">なし</color>", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        Else
                            Dim itm1 As ExtendedCounters
                            itm1 = FindSlot(itm(1))
                            Painter.AddTextItem(col1, "輸送元　<color " & s0 & ">" & GetSlotDisplayName(itm(1)) & "</color> 輸送費" & GetTransportCost(.Value2, itm1.Value2) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        End If
                    End If
                    ' Same pattern again for the third ingredient, using Agility and source entry
                    ' 2. The blank spacer line is added after the colour check here, which does
                    ' not change the output order.
                    s0 = "ffffff"
                    If item.Agility > 0 Then
                        If item.Agility = itmkind Then
                            s0 = "00ffff"
                        End If
                        Painter.AddTextItem(col1, "", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        Painter.AddTextItem(col1, "原料3 " & GetItemName(item.Agility) & " " & GetItemPrice(item.Agility) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        If itm(2) = 0 Then
                            Painter.AddTextItem(col1, "輸送元　<color " & s0 & ">なし</color>", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        Else
                            Dim itm1 As ExtendedCounters
                            itm1 = FindSlot(itm(2))
                            Painter.AddTextItem(col1, "輸送元　<color " & s0 & ">" & GetSlotDisplayName(itm(2)) & "</color> 輸送費" & GetTransportCost(.Value2, itm1.Value2) & "J", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                        End If
                    End If
                End With

            End If
        End If

        ' Called on every path, including when no slot was found.
        callback(col1)

    End Sub

    ''' <summary>
    ''' 賞味期限・原料を含む
    ''' </summary>
    Sub BuildItemDetails(ByVal key As String, ByVal callback As GraphicsHelpers.ListCallback)

        ' Builds the detail list for one item: its shelf life, its ingredients coloured by whether
        ' a supplier exists, its sale effect and how many other slots produce it.
        Dim col1 As Collection
        col1 = New Collection

        Dim itmid As Integer = 0
        Dim wS() As String
        ' Keys take the form "item:slot"; the part after the colon is a slot id that is passed to
        ' HasSupplyFor and CountOutgoingShipments to exclude or accept that slot.
        If key <> "" Then
            If key.IndexOf(":") >= 0 Then
                wS = key.Split(":")
                key = wS(0)
                itmid = CInt(wS(1))
            End If
        End If

        Dim wI0 As Integer
        If IsNumeric(key) Then
            wI0 = CInt(key)
            Dim h As ProfileRecord
            h = Painter.IslandCatalog.FindEnemy(wI0)

            With h

                ' Morale values of 100 or more are shown as having no shelf life; smaller values
                ' are shown as a turn count.
                If .Morale < 100 Then
                    Painter.AddTextItem(col1, "賞味期限" & h.Morale & "turn", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                Else
                    Painter.AddTextItem(col1, "賞味期限なし", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If

                If .Tier > 0 Then
                    Dim obj As New GraphicsHelpers.TextLine
                    Dim s0 As String = ""
                    ' An ingredient is red when no active slot produces it while also being free
                    ' or already shipping to the given slot, and cyan otherwise. With slot 0, only
                    ' producers with no target count.
                    If HasSupplyFor(.Tier, itmid) = False Then
                        s0 = "<color ff0000>"
                    Else
                        s0 = "<color 00ffff>"
                    End If
                    obj.Template = "原料1 " & s0 & GetItemName(.Tier) & "</color> 価格" & GetItemPrice(.Tier) & "J"
                    col1.Add(obj)
                End If
                If .Power > 0 Then
                    Dim obj As New GraphicsHelpers.TextLine
                    Dim s0 As String = ""
                    If HasSupplyFor(.Power, itmid) = False Then
                        s0 = "<color ff0000>"
                    Else
                        s0 = "<color 00ffff>"
                    End If
                    obj.Template = "原料2 " & s0 & GetItemName(.Power) & "</color> 価格" & GetItemPrice(.Power) & "J"
                    col1.Add(obj)
                End If
                If .Agility > 0 Then
                    Dim obj As New GraphicsHelpers.TextLine
                    Dim s0 As String = ""
                    If HasSupplyFor(.Agility, itmid) = False Then
                        s0 = "<color ff0000>"
                    Else
                        s0 = "<color 00ffff>"
                    End If
                    obj.Template = "原料3 " & s0 & GetItemName(.Agility) & "</color> 価格" & GetItemPrice(.Agility) & "J"
                    col1.Add(obj)
                End If

                Painter.AddTextItem(col1, "", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                ' The sale effect label is shown only once at least one unit is in stock;
                ' otherwise it reads as unknown.
                If GetStockCount(.RecordId) > 0 Then
                    Dim obj As New GraphicsHelpers.TextLine
                    obj.Template = "売却効果 " & GetLevelUpLabel(.RecordId)
                    col1.Add(obj)
                Else
                    Dim obj As New GraphicsHelpers.TextLine
                    obj.Template = "売却効果 不明"
                    col1.Add(obj)
                End If

                Dim itmnum As Integer
                ' Counts the active slots producing this item other than the given slot. For
                ' example, three producers where one is slot itmid gives 2.
                itmnum = CountOutgoingShipments(.RecordId, itmid)

                Dim h1 As New GraphicsHelpers.TextLine
                Painter.AddTextItem(col1, "", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                If itmnum = 0 Then
                    h1.Template = "自社生産していません"
                Else
                    h1.Template = itmnum & "ヶ所で自社生産しています"
                End If
                col1.Add(h1)

            End With

        End If

        ' Called even for a non-numeric key, in which case the list is empty.
        callback(col1)

    End Sub

    ''' <summary>
    ''' Counts active slots whose product is itemId, leaving out the slot whose id (Value1) equals
    ''' slotId. Slot 0 excludes nothing unless a slot has id 0.
    ''' </summary>
    Function CountOutgoingShipments(ByVal itemId As Integer, ByVal slotId As Integer) As Integer

        Dim n As Integer = 0
        For Each itm As ExtendedCounters In _plots
            With itm
                If .Flag1 = False Then Continue For

                ' The empty Then branch is the exclusion; only the Else branch counts.
                If .Value8 = itemId Then
                    If .Value1 = slotId Then
                    Else
                        n += 1
                    End If
                End If
            End With
        Next

        Return n

    End Function

    ''' <summary>
    ''' True when some active slot produces itemId and either ships nowhere (Value15 = 0) or already
    ''' ships to slotId, which means it could supply that slot. The search stops at the first match.
    ''' </summary>
    Function HasSupplyFor(ByVal itemId As Integer, ByVal slotId As Integer) As Boolean

        Dim brc As Boolean = False
        For Each itm As ExtendedCounters In _plots
            With itm
                If .Flag1 = False Then Continue For

                If .Value8 = itemId Then
                    If .Value15 = 0 OrElse .Value15 = slotId Then
                        brc = True
                        Exit For
                    End If
                End If
            End With
        Next


        Return brc

    End Function

    ''' <summary>
    ''' Returns False as soon as the place holds an active, staffed slot (Value5 &gt; 0 and Value7
    ''' &gt; 0) whose facility is not a Market and which has no product set. Otherwise it returns
    ''' True, including when the place has no slots.
    ''' </summary>
    Function HasNoBlockingShipment(ByVal placeId As Integer) As Boolean

        Dim w8 As Boolean = True

        For Each itm As ExtendedCounters In _plots
            With itm
                If .Flag1 = False Then Continue For

                If .Value2 = placeId Then
                    If .Value5 > 0 AndAlso .Value7 > 0 Then
                        Dim rU1 As CharacterRecord2
                        rU1 = Painter.IslandCatalog.FindStage(.Value5)
                        Dim pT As GameLabels.FacilityType
                        pT = rU1.Level
                        ' Market facilities are skipped on purpose by the empty branch; they never
                        ' make the result False however their product is set.
                        If pT = GameLabels.FacilityType.Market Then

                        ElseIf .Value8 = 0 Then
                            w8 = False
                            Exit For
                        End If
                    End If
                End If
            End With
        Next

        Return w8

    End Function

    ''' <summary>
    ''' 指定された所在地に同じ品物を扱う施設が複数ある場合、True
    ''' </summary>
    Function HasDuplicateRoute(ByVal placeId As Integer) As Boolean

        ' Compares each slot at the place that has a product with every later slot at the same
        ' place, and stops at the first pair with the same product. Flag1 is not checked, so
        ' inactive slots take part in the comparison.
        Dim n2 As Boolean = False
        For u1 As Integer = 1 To _plots.Count - 1
            Dim itm1 As ExtendedCounters
            itm1 = _plots(u1)
            If itm1.Value2 = placeId Then
                If itm1.Value8 > 0 Then

                    ' Starting at u1 + 1 means each pair is compared once, and a slot is never
                    ' compared with itself.
                    For u2 As Integer = u1 + 1 To _plots.Count
                        Dim itm2 As ExtendedCounters
                        itm2 = _plots(u2)

                        If itm2.Value2 = placeId Then
                            If itm1.Value8 = itm2.Value8 Then
                                n2 = True
                                Exit For
                            End If
                        End If
                    Next

                End If

                ' Ends the outer loop once a duplicate is found, so the result is decided by the
                ' first matching pair.
                If n2 = True Then
                    Exit For
                End If
            End If
        Next

        Return n2

    End Function

    ''' <summary>
    ''' Counts stock entries holding a positive amount (Value2); entries at zero or below are
    ''' ignored.
    ''' </summary>
    Function CountActiveStocks() As Integer

        Dim n As Integer = 0
        For Each s0 As FlagCounters In StockEntries
            With s0
                If .Value2 > 0 Then
                    n += 1
                End If
            End With
        Next

        Return n

    End Function

    ''' <summary>
    ''' Lists the stock items that the slot's facility could produce. An item must pass every check
    ''' in order: matching facility number, Luck within the slot's Value7, enough capacity for its
    ''' kind, the Mine and Orchard rules, not already produced at the same place, and not the slot's
    ''' current product. Each result row has columns 0 to 8, with the item id in column 8.
    ''' </summary>
    Function GetCandidateRows(ByVal slotId As Integer, ByVal areaId As Integer) As ArrayList

        Dim col1 As New ArrayList

        Dim itm1 As ExtendedCounters
        itm1 = FindSlot(slotId)

        Dim rU1 As CharacterRecord2
        rU1 = Painter.IslandCatalog.FindStage(itm1.Value5)

        Dim pT As GameLabels.FacilityType
        pT = rU1.Level

        Dim col2 As Collection
        col2 = Painter.IslandCatalog.GuildList

        For Each itm As FlagCounters In StockEntries
            Dim item As ProfileRecord
            item = Painter.IslandCatalog.FindEnemy(itm.Value1)

            With item
                ' Charm must equal the facility record's Number; items for other facility numbers
                ' are skipped before any other check.
                If .Charm <> rU1.Number Then Continue For

                ' The item's Luck must not exceed the slot's Value7. For example, with Value7 = 3,
                ' items with Luck 1 to 3 pass and items with Luck 4 fail.
                If .Luck <= itm1.Value7 Then
                    ' GetCapacity is read for the item's Speed (its kind) and must be at least the
                    ' item's Defense.
                    If Painter.CompanyState.GetCapacity(.Speed) >= .Defense Then
                        Dim br As Boolean = True
                        ' A Mine may only offer the single item named by the Endurance field of
                        ' its location's record. An Orchard may only offer items whose Resistance
                        ' equals the slot's Value4. Other facility types have no extra rule.
                        If pT = GameLabels.FacilityType.Mine Then
                            Dim rU2 As UnitRecord2
                            rU2 = Painter.IslandCatalog.FindWeapon(itm1.Value2)
                            If rU2.Endurance <> item.RecordId Then
                                br = False
                            End If
                        ElseIf pT = GameLabels.FacilityType.Orchard Then
                            If .Resistance <> itm1.Value4 Then
                                br = False
                            End If
                        End If

                        ' Rejects an item that any slot at this location already produces, whether
                        ' that slot is active or not.
                        If br = True Then
                            br = HasNoShipmentFor(itm1.Value2, .RecordId)
                        End If

                        '対象が施設の場合、同一ならば生産対象にしてはいけない
                        If br = True Then
                            If itm1.Value8 = .RecordId Then
                                br = False
                            End If
                        End If

                        If br = True Then
                            Dim obj As New Row(8)
                            obj.SetText(0, CStr(0))
                            obj.SetText(1, .Label)
                            obj.SetText(2, CStr(.Wisdom))
                            obj.SetText(3, CStr(.Vitality))
                            obj.SetText(4, CStr(GetStockCount(.RecordId)))
                            obj.SetText(5, CStr(item.Luck))
                            obj.SetText(6, Painter.Labels.TagKindLabel(.Speed))
                            ' Column 7 gets a grade from the first guild entry matching both the
                            ' area and the item's kind. If no entry matches, column 7 stays unset.
                            For Each s2 As FourIntSetRecord In col2
                                If s2.Value2 = areaId AndAlso s2.Value3 = .Speed Then
                                    ' Levels 1 to 4 map to E down to B; any other value, including
                                    ' 0 and anything above 4, shows as A.
                                    Select Case s2.Value4
                                        Case 1
                                            obj.SetText(7, "E")
                                        Case 2
                                            obj.SetText(7, "D")
                                        Case 3
                                            obj.SetText(7, "C")
                                        Case 4
                                            obj.SetText(7, "B")
                                        Case Else
                                            obj.SetText(7, "A")
                                    End Select
                                    Exit For
                                End If
                            Next
                            ' The item id in the last column is what callers read back when a row
                            ' is picked.
                            obj.SetText(8, CStr(.RecordId))
                            col1.Add(obj)
                        End If
                    End If
                End If
            End With
        Next

        Return col1

    End Function

    ''' <summary>
    ''' ある品物を生産できる施設を一覧する
    ''' </summary>
    Function GetIngredientSourceRows(ByVal itemId As Integer, ByVal index As Integer, ByVal addBlank As Integer, ByVal placeId As Integer, Optional ByVal currentPlace As Integer = 0, Optional ByVal targetSlot As Integer = 0) As ArrayList

        ' index picks which ingredient of itemId to look up: 0, 1 or 2 for the Tier, Power and
        ' Agility fields. Any other index, or an item with no ingredient at that position, returns
        ' an empty list with no blank row.
        Dim col1 As New ArrayList
        Dim itmnum As Integer

        Dim item As ProfileRecord
        item = Painter.IslandCatalog.FindEnemy(itemId)
        itmnum = 0
        With item
            Select Case index
                Case 0
                    itmnum = .Tier
                Case 1
                    itmnum = .Power
                Case 2
                    itmnum = .Agility
            End Select
        End With

        If itmnum > 0 Then
            Dim iT As ProfileRecord
            iT = Painter.IslandCatalog.FindEnemy(itmnum)

            ' The optional blank row carries id 0 in column 6, so picking it means no source.
            If addBlank > 0 Then
                Dim obj As Row
                obj = New Row(6)
                With obj
                    .SetText(0, CStr(0))
                    .SetText(1, "")
                    .SetText(6, CStr(0))
                End With
                col1.Add(obj)
            End If

            For Each itm As ExtendedCounters In _plots
                With itm
                    ' Only active slots that produce something are considered. They must also be
                    ' free or already shipping to targetSlot, so a producer tied to another slot
                    ' is not offered.
                    If .Flag1 AndAlso .Value8 > 0 Then
                        If .Value15 = 0 OrElse .Value15 = targetSlot Then

                            Dim pW1 As Boolean = False

                            If .Value8 = itmnum Then
                                pW1 = True
                            End If

                            If pW1 = True Then
                                Dim obj As Row
                                obj = New Row(6)
                                With obj
                                    .SetText(0, CStr(0))
                                    .SetText(1, GetSlotDisplayName(itm.Value1))
                                    .SetText(2, GetUnitName(itm.Value2))
                                    ' When the producer sits at currentPlace, the location cell
                                    ' gets an empty alternate text.
                                    If currentPlace = itm.Value2 Then
                                        .SetAltText(2, "")
                                    End If
                                    .SetText(3, CStr(itm.Value7))
                                    ' The cost is from the requesting placeId to the producer's
                                    ' location. For example, at distance 95 it is 10 + 95 \ 30 =
                                    ' 13, and at the same place it is 0.
                                    .SetText(4, CStr(GetTransportCost(placeId, itm.Value2)))
                                    .SetText(5, CStr(CalculateProductionEfficiency(itm.Value2, itm.Value8, itm.Value7)))
                                    ' Column 6 holds the producer's slot id; callers pass this
                                    ' back as the chosen source.
                                    .SetText(6, CStr(itm.Value1))
                                End With
                                col1.Add(obj)
                            End If
                        End If
                    End If
                End With
            Next
        End If

        Return col1

    End Function

    ''' <summary>
    ''' Lists the active, staffed slots whose product uses itemId as any of its three ingredients.
    ''' These are the possible destinations for a shipment of that item.
    ''' </summary>
    Function GetTransportRows(ByVal itemId As Integer, ByVal slotId As Integer, ByVal placeId As Integer, Optional ByVal mode As Integer = 0) As ArrayList

        Dim col1 As New ArrayList
        Dim num As Integer = 0

        ' A positive slotId adds a leading row with id 0 in column 4 that stands for stopping the
        ' shipment.
        If slotId > 0 Then
            Dim obj As Row
            obj = New Row(6)
            With obj
                .SetText(0, CStr(0))
                .SetText(1, "輸送をやめる")
                .SetText(4, CStr(0))
            End With
            col1.Add(obj)

            Dim itm As ExtendedCounters
            itm = FindSlot(slotId)
            num = itm.Value15
        End If

        For Each itm As ExtendedCounters In _plots
            With itm
                If .Flag1 = True AndAlso .Value5 > 0 AndAlso .Value7 > 0 Then
                    If .Value8 > 0 Then
                        Dim na As Integer = 0
                        ' Checks ingredient positions 0, 1 and 2. Exit Do stops at the first hit,
                        ' so a recipe that uses the same item twice still yields a single row.
                        Do
                            If GetIngredientAt(.Value8, na) = itemId Then
                                Dim obj As Row
                                obj = New Row(6)
                                With obj
                                    .SetText(0, CStr(0))
                                    .SetText(1, GetSlotDisplayName(itm.Value1))
                                    .SetText(2, GetItemName(itm.Value8))
                                    ' The cost is from placeId to the destination slot's location,
                                    ' and is zero when they are the same place.
                                    .SetText(3, CStr(GetTransportCost(placeId, itm.Value2)))
                                    .SetText(4, CStr(itm.Value1))
                                End With
                                col1.Add(obj)
                                Exit Do
                            End If
                            na += 1
                        Loop While na <= 2
                    End If
                End If
            End With

        Next

        Return col1

    End Function

    ''' <summary>
    ''' Sets ingredient position index of slotId to take its supply from sourceId, keeping both
    ''' directions of the link in step. Value15 on a source slot names its target, and the target's
    ''' indexed entry names the source. Flag3 and SetIndexedFlag mark each touched entry as changed.
    ''' </summary>
    Sub AssignSlot(ByVal slotId As Integer, ByVal index As Integer, ByVal sourceId As Integer)

        Dim itm As ExtendedCounters
        itm = FindSlot(slotId)

        Dim g1 As ProfileRecord
        g1 = Painter.IslandCatalog.FindEnemy(itm.Value8)

        With itm
            ' The source being replaced loses its target first, so it is not left pointing at a
            ' slot that no longer lists it.
            If itm(index) > 0 Then
                Dim item As ExtendedCounters
                item = FindSlot(itm(index))
                item.Value15 = 0
                item.Flag3 = True
            End If

            If sourceId > 0 Then
                Dim s2 As ExtendedCounters
                s2 = FindSlot(sourceId)
                ' A new source that already ships elsewhere is removed from its old target's
                ' ingredient entries before being pointed at slotId. Only the first matching entry
                ' is cleared.
                If s2.Value15 > 0 Then
                    Dim s3 As ExtendedCounters
                    s3 = FindSlot(s2.Value15)
                    For nu As Integer = 0 To 2
                        If s3(nu) = sourceId Then
                            s3(nu) = 0
                            s3.SetIndexedFlag(nu, True)
                            Exit For
                        End If
                    Next
                End If

                ' A sourceId of 0 skips this block and only clears the position, which is how a
                ' source is removed.
                s2.Value15 = slotId
                s2.Flag3 = True
            End If

            ' The position is flagged as changed only when its value actually differs, so
            ' reassigning the same source does not flag it.
            If itm(index) <> sourceId Then
                .SetIndexedFlag(index, True)
            End If

            itm(index) = sourceId

        End With

    End Sub

    ''' <summary>
    ''' Switches the slot to a new product. It first detaches every ingredient source and detaches
    ''' the slot from its own target, because the old links belong to the previous recipe. The old
    ''' product is then kept in Value16.
    ''' </summary>
    Sub ChangeShipmentProduct(ByVal slotId As Integer, ByVal itemId As Integer)

        Dim item As ExtendedCounters
        item = FindSlot(slotId)

        With item
            For na As Integer = 0 To 2
                ' Each assigned source gets Value15 = 0 and its entry is cleared; entries that are
                ' already zero are left alone and are not flagged.
                If item(na) > 0 Then
                    Dim itm As ExtendedCounters
                    itm = FindSlot(item(na))
                    itm.Value15 = 0
                    item(na) = 0
                    .SetIndexedFlag(na, True)
                End If
            Next

            If .Value15 > 0 Then
                Dim i2 As ExtendedCounters
                i2 = FindSlot(.Value15)
                For na As Integer = 0 To 2
                    ' The slot is found in the target's entries by its own id (Value1). Value15
                    ' and Flag3 are cleared only when such an entry exists, so a target that does
                    ' not list the slot leaves Value15 as it was.
                    If i2(na) = .Value1 Then
                        i2(na) = 0
                        i2.SetIndexedFlag(na, True)
                        .Value15 = 0
                        .Flag3 = True
                        Exit For
                    End If
                Next
            End If

            ' Value16 is overwritten on each call, so it holds only the product from just before
            ' this change.
            .Value16 = .Value8
            .Value8 = itemId

        End With


    End Sub

    ''' <summary>
    ''' 生産予定
    ''' </summary>
    Sub SetShipmentTarget(ByVal slotId As Integer, ByVal targetId As Integer)

        ' Points this slot's output at targetId, which is zero for none. It first removes the slot
        ' from its old target's entries, then fills the new target's entry for whichever
        ' ingredient matches this slot's product.
        Dim w2 As ExtendedCounters
        w2 = FindSlot(slotId)

        Dim item As ProfileRecord
        item = Painter.IslandCatalog.FindEnemy(w2.Value8)

        With w2

            '元あったところをクリア
            If .Value15 > 0 Then
                Dim s1 As ExtendedCounters
                s1 = FindSlot(.Value15)
                For na As Integer = 0 To 2
                    If s1(na) = slotId Then
                        s1(na) = 0
                        s1.SetIndexedFlag(na, True)
                        Exit For
                    End If
                Next
            End If

            ' Value15 is set even when the new target's recipe does not use this slot's product;
            ' in that case no ingredient entry of the target is filled.
            .Value15 = targetId
            .Flag3 = True

            '輸送元
            If targetId > 0 Then
                Dim s2 As ExtendedCounters
                s2 = FindSlot(targetId)

                Dim itm2 As ProfileRecord
                itm2 = Painter.IslandCatalog.FindEnemy(s2.Value8)

                Dim w4 As Integer = 0
                With itm2
                    ' Positions are tried in order 0, 1, 2 and the first ingredient equal to the
                    ' product wins, so a recipe listing the product twice only uses position 0 or
                    ' 1.
                    If .Tier = item.RecordId Then
                        w4 = s2(0)
                        s2(0) = slotId
                        s2.SetIndexedFlag(0, True)
                    ElseIf .Power = item.RecordId Then
                        w4 = s2(1)
                        s2(1) = slotId
                        s2.SetIndexedFlag(1, True)
                    ElseIf .Agility = item.RecordId Then
                        w4 = s2(2)
                        s2(2) = slotId
                        s2.SetIndexedFlag(2, True)
                    End If

                    ' The source that was displaced from that position has its target cleared, so
                    ' no two slots claim the same entry.
                    If w4 > 0 Then
                        Dim s3 As ExtendedCounters
                        s3 = FindSlot(w4)
                        s3.Value15 = 0
                        s3.Flag3 = True
                    End If
                End With

            End If

        End With

    End Sub

    ''' <summary>
    ''' Lists active, staffed, producing-type slots at places other than placeId whose Value16 is
    ''' zero. Each row holds, in order: a selected flag, name, location, Value7, product name, fee,
    ''' transport cost and slot id.
    ''' </summary>
    Function GetShipmentRows(ByVal placeId As Integer, Optional ByVal selectedId As Integer = 0) As ArrayList

        Dim col1 As New ArrayList

        For Each itm As ExtendedCounters In _plots
            With itm
                If .Flag1 AndAlso .Value7 > 0 AndAlso .Value5 > 0 AndAlso .Value2 <> placeId AndAlso .Value16 = 0 Then
                    Dim rU1 As CharacterRecord2
                    rU1 = Painter.IslandCatalog.FindStage(.Value5)
                    Dim pT As GameLabels.FacilityType
                    pT = rU1.Level
                    Select Case pT
                        ' Only the listed facility types pass; every other type, including Market
                        ' and Mine, is skipped by Continue For.
                        Case GameLabels.FacilityType.Farm, GameLabels.FacilityType.Ranch, GameLabels.FacilityType.GatheringHut, GameLabels.FacilityType.Orchard, GameLabels.FacilityType.Workshop, GameLabels.FacilityType.Factory, GameLabels.FacilityType.ProcessingPlant
                        Case Else
                            Continue For
                    End Select

                    Dim obj As New Row(10)
                    ' NextText appends cells in order, so the sequence of assignments below fixes
                    ' the column layout.
                    If .Value1 = selectedId Then
                        obj.NextText = "1"
                    Else
                        obj.NextText = "0"
                    End If
                    obj.NextText = GetSlotDisplayName(.Value1)
                    obj.NextText = GetUnitName(.Value2)
                    obj.NextText = .Value7
                    If .Value8 > 0 Then
                        obj.NextText = GetItemName(.Value8)
                    Else
                        obj.NextText = ""
                    End If
                    Dim fee As Integer
                    fee = GetFeeEstimate(placeId, .Value2)
                    ' The row gets the red alternate text when the estimated fee is more than the
                    ' company's current gold.
                    If fee > Painter.CompanyState.Gold Then
                        obj.AltText = "ff0000"
                    End If
                    obj.NextText = fee
                    obj.NextText = GetTransportCost(.Value2, placeId)
                    obj.NextText = .Value1
                    col1.Add(obj)
                End If
            End With
        Next

        Return col1

    End Function

    ''' <summary>
    ''' Rewrites a slot in one call: its product, its three ingredient sources from sources(0) to
    ''' sources(2), and its target. sources must have at least three elements. Links on the other
    ''' side are updated in the same way as in AssignSlot and SetShipmentTarget, but no change flags
    ''' are set here.
    ''' </summary>
    Sub ReassignShipment(ByVal slotId As Integer, ByVal itemId As Integer, ByVal sources() As Integer, ByVal targetId As Integer)

        Dim w2 As ExtendedCounters
        w2 = FindSlot(slotId)

        With w2
            ' When the product changes, the slot is removed from its current target first, since
            ' that target's recipe position was chosen for the old product.
            If .Value8 <> itemId AndAlso .Value15 > 0 Then
                Dim s1 As ExtendedCounters
                s1 = FindSlot(.Value15)
                For na As Integer = 0 To 2
                    If s1(na) = .Value1 Then
                        s1(na) = 0
                        Exit For
                    End If
                Next
                .Value15 = 0
            End If

            ' Value16 is set only while it is zero, so repeated changes keep the first earlier
            ' product and not the most recent one.
            If .Value16 = 0 AndAlso .Value8 <> itemId Then
                .Value16 = .Value8
            End If

            ' Value13 is cleared whenever the product really changes.
            If .Value8 <> itemId Then
                .Value13 = 0
            End If

            .Value8 = itemId

            ' Every old source is released before the new id is written. A source listed again is
            ' then linked back to slotId in the same pass.
            For na As Integer = 0 To 2
                If w2(na) > 0 Then
                    Dim s2 As ExtendedCounters
                    s2 = FindSlot(w2(na))
                    s2.Value15 = 0
                End If
                w2(na) = sources(na)
                If w2(na) > 0 Then
                    Dim s3 As ExtendedCounters
                    s3 = FindSlot(w2(na))
                    s3.Value15 = slotId
                End If
            Next

            ' Reached with a non-zero Value15 only when the product did not change. The slot is
            ' then removed from its old target before the new one is set.
            If .Value15 > 0 Then
                Dim s4 As ExtendedCounters
                s4 = FindSlot(.Value15)
                For na As Integer = 0 To 2
                    If s4(na) = slotId Then
                        s4(na) = 0
                        Exit For
                    End If
                Next
            End If

            .Value15 = targetId

            If .Value15 > 0 Then
                Dim s5 As ExtendedCounters
                s5 = FindSlot(targetId)
                For na As Integer = 0 To 2
                    ' The target's entry is chosen by the first recipe position equal to this
                    ' slot's product. If none matches, the target is still stored in Value15 but
                    ' no entry lists the slot.
                    If GetIngredientAt(s5.Value8, na) = .Value8 Then
                        If s5(na) > 0 Then
                            Dim s6 As ExtendedCounters
                            s6 = FindSlot(s5(na))
                            s6.Value15 = 0
                        End If
                        s5(na) = .Value1
                        Exit For
                    End If
                Next
            End If
        End With

    End Sub

    ''' <summary>
    ''' The cost is zero within one place. Otherwise it is 10 plus one for each full 30 distance
    ''' units; for example, distance 95 gives 10 + 3 = 13, and distance 29 gives 10.
    ''' </summary>
    Function GetTransportCost(ByVal fromPlace As Integer, ByVal toPlace As Integer) As Integer

        Dim n As Integer
        If fromPlace = toPlace Then
            n = 0
        Else
            Dim d As Integer = GetDistance(fromPlace, toPlace)
            n = 10 + d \ 30
        End If

        Return n

    End Function

    ''' <summary>
    ''' Rounds the distance down to whole hundreds and adds one more hundred. Distance 250 gives (2
    ''' + 1) × 100 = 300, and distance 0 still gives 100.
    ''' </summary>
    Function GetFeeEstimate(ByVal fromPlace As Integer, ByVal toPlace As Integer) As Integer

        Dim n As Integer = 0
        Dim d As Integer = GetDistance(fromPlace, toPlace)
        n = (d \ 100 + 1) * 100

        Return n

    End Function

    ''' <summary>
    ''' False when any slot at placeId, active or not, produces itemId; True otherwise, including
    ''' when there are no slots.
    ''' </summary>
    Private Function HasNoShipmentFor(ByVal placeId As Integer, ByVal itemId As Integer) As Boolean

        Dim br As Boolean = True
        For Each itm As ExtendedCounters In _plots
            With itm
                If .Value2 = placeId AndAlso .Value8 = itemId Then
                    br = False
                    Exit For
                End If
            End With
        Next

        Return br

    End Function

    ''' <summary>
    ''' The price is the item record's Vitality field.
    ''' </summary>
    Function GetItemPrice(ByVal itemId As Integer) As Integer

        Dim h As ProfileRecord
        Dim n As Integer = 0
        h = Painter.IslandCatalog.FindEnemy(itemId)
        n = h.Vitality

        Return n

    End Function

    ''' <summary>
    ''' Returns the amount of the first stock entry for the item. Item ids of zero or less and items
    ''' with no entry return 0.
    ''' </summary>
    Function GetStockCount(ByVal itemId As Integer) As Integer

        Dim n As Integer = 0
        If itemId > 0 Then
            For Each s0 As FlagCounters In StockEntries
                With s0
                    If .Value1 = itemId Then
                        n = .Value2
                        Exit For
                    End If
                End With
            Next
        End If

        Return n

    End Function

    ''' <summary>
    ''' Maps positions 0, 1 and 2 to the item's Tier, Power and Agility fields; any other index
    ''' returns 0.
    ''' </summary>
    Function GetIngredientAt(ByVal itemId As Integer, ByVal index As Integer) As Integer

        Dim h As ProfileRecord
        Dim n As Integer = 0
        h = Painter.IslandCatalog.FindEnemy(itemId)
        Select Case index
            Case 0
                n = h.Tier
            Case 1
                n = h.Power
            Case 2
                n = h.Agility
        End Select

        Return n

    End Function

    ''' <summary>
    ''' Same lookup as GetStockCount but without the positive-id guard, so an id of 0 can match an
    ''' entry with Value1 = 0.
    ''' </summary>
    Function GetStockAmount(ByVal itemId As Integer) As Integer

        Dim n As Integer = 0
        For Each s0 As FlagCounters In StockEntries
            With s0
                If .Value1 = itemId Then
                    n = .Value2
                    Exit For
                End If
            End With
        Next

        Return n

    End Function

    ''' <summary>
    ''' Returns an empty string for ids of zero or less, so callers can pass an unset id without a
    ''' catalogue lookup.
    ''' </summary>
    Function GetItemName(ByVal itemId As Integer) As String

        Dim s As String = ""
        If itemId > 0 Then
            Dim h As ProfileRecord = Painter.IslandCatalog.FindEnemy(itemId)
            s = h.Label
        End If

        Return s

    End Function

    Function FormatTurnCode(ByVal turn As Integer) As String

        ' Pads to at least three digits: 7 gives "t007", and 1234 gives "t1234".
        Dim s As String = "t" & turn.ToString("000")
        Return s

    End Function

    ''' <summary>
    ''' Subtracts amount from the facility's Value4 counter instead of assigning it, so a negative
    ''' amount raises the value.
    ''' </summary>
    Sub SetFacilityLevel(ByVal facilityId As Integer, ByVal amount As Integer)

        Dim h As ProfileCounters = GetCounters(facilityId)
        h.SubtractFromValue4(amount)

    End Sub

End Class
