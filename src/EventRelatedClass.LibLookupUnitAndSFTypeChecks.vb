' Gives event scripts read-only queries over the shared game state in game.Data, and every method
' takes four parameters, many of which are never read. The library lookups compare library names
' after trimming and lower-casing both sides. They accept a record when its library id equals the
' requested id, or when that library id is -1 and the record's own id equals it, and return the
' first match in array order or -1. Other groups read commander (historical unit) fields, string
' list sizes, unit and regime averages, map area-code statistics, enemy presence around a hex and
' sub-formation type attributes. Historical units are reached either by slot through a unit's
' Historical field or by ID through GetHistoricalUnitByID, with -1 or an empty string meaning not
' found.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Scans reinforcement slots 0 through ReinfCounter inclusive and returns the slot index of the
    ''' first match. When a slot's library id is -1, its ReinfId is compared with id instead. dat3
    ''' and y2 are not read.
    ''' </summary>
    Public Function CheckGetReinfByLib(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer

        For i = 0 To game.Data.ReinfCounter
            ' Slots with libSlot -1 belong to no library and are skipped, so LibraryObj is never
            ' indexed with -1.
            If game.Data.ReinfLibId(i).libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.ReinfLibId(i).libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.ReinfLibId(i).id = id Or (game.Data.ReinfLibId(i).id = -1 And game.Data.ReinfId(i) = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1

    End Function
    ''' <summary>
    ''' Matches units the same way, but returns the matched unit's PreDef number rather than its
    ''' slot. A matched unit whose PreDef is -1 therefore gives the same result as no match.
    ''' </summary>
    Public Function CheckGetPreDefByLib(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.UnitObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.UnitObj(i).LibId.id = id Or (game.Data.UnitObj(i).LibId.id = -1 And game.Data.UnitObj(i).PreDef = id) Then
                        Return game.Data.UnitObj(i).PreDef
                    End If
                End If
            End If
        Next i
        Return -1

    End Function
    ''' <summary>
    ''' Returns the regime slot, and falls back to comparing the regime's own id when its library id
    ''' is -1.
    ''' </summary>
    Public Function CheckGetRegimeByLib(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer

        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).libId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.RegimeObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.RegimeObj(i).libId.id = id Or (game.Data.RegimeObj(i).libId.id = -1 And game.Data.RegimeObj(i).id = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1

    End Function
    ''' <summary>
    ''' dat3 and y2 are optional here, so callers can pass only the library name and id; the result
    ''' is an event slot index.
    ''' </summary>
    Public Function CheckGetEventByLib(libName As String, id As Integer, Optional dat3 As Integer = 0, Optional y2 As Integer = 0) As Integer

        For i = 0 To game.Data.EventCounter
            If game.Data.EventObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.EventObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.EventObj(i).LibId.id = id Or (game.Data.EventObj(i).LibId.id = -1 And game.Data.EventObj(i).Id = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1

    End Function

    ''' <summary>
    ''' Returns the historical unit's ID, not its slot; pass it through GetHistoricalUnitByID to get
    ''' a slot.
    ''' </summary>
    Public Function CheckGetHistoricalIdByLib(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer

        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.HistoricalUnitObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.HistoricalUnitObj(i).LibId.id = id Or (game.Data.HistoricalUnitObj(i).LibId.id = -1 And game.Data.HistoricalUnitObj(i).ID = id) Then
                        Return game.Data.HistoricalUnitObj(i).ID
                    End If
                End If
            End If
        Next i
        Return -1

    End Function
    ''' <summary>
    ''' Tests two library references on each historical unit in turn. OffLibId must equal id
    ''' exactly, with no -1 fallback, and LibId uses the usual fallback. The first unit in array
    ''' order that matches on either reference wins, and its ID is returned.
    ''' </summary>
    Public Function CheckGetHistoricalIdForCommanderByLib(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer

        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).OffLibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.HistoricalUnitObj(i).OffLibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.HistoricalUnitObj(i).OffLibId.id = id Then
                        Return game.Data.HistoricalUnitObj(i).ID
                    End If
                End If
            End If
            ' Reached only after this same unit's OffLibId failed, so an earlier unit's LibId
            ' match beats a later unit's OffLibId match.
            If game.Data.HistoricalUnitObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.HistoricalUnitObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.HistoricalUnitObj(i).LibId.id = id Or (game.Data.HistoricalUnitObj(i).LibId.id = -1 And game.Data.HistoricalUnitObj(i).ID = id) Then
                        Return game.Data.HistoricalUnitObj(i).ID
                    End If
                End If
            End If
        Next i
        Return -1

    End Function

    ''' <summary>
    ''' The fallback compares the slot index itself with id. For example, with id 12, slot 12
    ''' matches if its library id is -1 and its library name matches.
    ''' </summary>
    Public Function CheckGetSmallPic(libName As String, id As Integer, dat3 As Integer, y2 As Integer) As Integer
        For i = 0 To game.Data.SmallPicCounter
            If game.Data.SmallLibId(i).libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.SmallLibId(i).libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.SmallLibId(i).id = id Or (game.Data.SmallLibId(i).id = -1 And i = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' A dat1 of -1 means look up the historical unit by the ID in dat3; otherwise dat1 is a unit
    ''' slot whose Historical slot is used. dat2 1 to 5 selects TempVar1 to TempVar5, 6 selects
    ''' AIlist, and anything else gives -1. A stored -1 cannot be told apart from "no commander".
    ''' </summary>
    Public Function CheckCommanderTempVar(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim hunr As Integer

        If dat1 = -1 Then
            hunr = game.HandyFunctionsObj.GetHistoricalUnitByID(dat3)
        Else
            hunr = game.Data.UnitObj(dat1).Historical
        End If

        If hunr = -1 Then Return -1
        If dat2 = 1 Then Return game.Data.HistoricalUnitObj(hunr).TempVar1
        If dat2 = 2 Then Return game.Data.HistoricalUnitObj(hunr).TempVar2
        If dat2 = 3 Then Return game.Data.HistoricalUnitObj(hunr).TempVar3
        If dat2 = 4 Then Return game.Data.HistoricalUnitObj(hunr).TempVar4
        If dat2 = 5 Then Return game.Data.HistoricalUnitObj(hunr).TempVar5
        If dat2 = 6 Then Return game.Data.HistoricalUnitObj(hunr).AIlist

        Return -1

    End Function

    ''' <summary>
    ''' Unlike CheckCommanderTempVar, the selector here is dat3 &gt; 0: a positive dat3 is a
    ''' historical ID, otherwise dat1 is a unit slot. dat2 = 1 returns the commander name and any
    ''' other value returns Descript.
    ''' </summary>
    Public Function CheckCommanderDescript(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As String
        Dim hunr As Integer

        If dat3 > 0 Then
            hunr = game.HandyFunctionsObj.GetHistoricalUnitByID(dat3)
        Else
            hunr = game.Data.UnitObj(dat1).Historical
        End If

        If hunr = -1 Then Return ""
        If dat2 = 1 Then Return game.Data.HistoricalUnitObj(hunr).CommanderName
        Return game.Data.HistoricalUnitObj(hunr).Descript
    End Function


    ''' <summary>
    ''' A unit slot in unr takes precedence; hisid is used only when unr is -1 or lower. typ 0 gives
    ''' Xp, typ 1 the deck card counter, typ 2 the deck card at index dat, typ 3 the auto event
    ''' counter and typ 4 the auto event at index dat. Any other typ gives -1.
    ''' </summary>
    Public Function CheckCommanderXP(unr As Integer, hisid As Integer, typ As Integer, dat As Integer) As Integer
        Dim histr As Integer
        If unr > -1 Then
            histr = game.Data.UnitObj(unr).Historical
        Else
            histr = game.HandyFunctionsObj.GetHistoricalUnitByID(hisid)
        End If
        If histr = -1 Then Return -1
        If typ = 0 Then Return game.Data.HistoricalUnitObj(histr).Xp
        If typ = 1 Then Return game.Data.HistoricalUnitObj(histr).DeckCardCounter
        If typ = 2 Then Return game.Data.HistoricalUnitObj(histr).DeckCard(dat)
        If typ = 3 Then Return game.Data.HistoricalUnitObj(histr).AutoEventCounter
        If typ = 4 Then Return game.Data.HistoricalUnitObj(histr).AutoEvent(dat)
        Return -1
    End Function

    Public Function CheckStringListRows(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim slot As Integer

        If id = 15 Or slot = 16 Then
            id = id
        End If

        ' Resolves the string list ID to its array slot; -1 means no list has that ID.
        slot = game.HandyFunctionsObj.GetStringListByID(id)
        If slot > -1 Then
            ' Returns the list's Length as the row count, while CheckStringListCols below returns
            ' its Width.
            Return game.Data.StringListObj(slot).Length
        End If
        Return -1

    End Function
    Public Function CheckStringListCols(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim slot As Integer

        slot = game.HandyFunctionsObj.GetStringListByID(id)
        If slot > -1 Then
            Return game.Data.StringListObj(slot).Width
        End If
        Return -1

    End Function
    ''' <summary>
    ''' Ignores id and reads the ID of the list in the highest slot. StringListCounter is used
    ''' directly as an index, so -1 means there are no lists.
    ''' </summary>
    Public Function CheckStringListLastID(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer

        If game.Data.StringListCounter > -1 Then
            Return game.Data.StringListObj(game.Data.StringListCounter).ID
        End If
        Return -1

    End Function

    ''' <summary>
    ''' These three average helpers take a unit slot in id and return the value computed by
    ''' HandyFunctionsObj unchanged.
    ''' </summary>
    Public Function CheckUnitRdn(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer

        Return game.HandyFunctionsObj.GetAverageRdn(id)

    End Function
    Public Function CheckUnitmor(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer

        Return game.HandyFunctionsObj.GetAverageMor(id)

    End Function
    Public Function CheckUnitEntr(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer

        Return game.HandyFunctionsObj.GetAverageEntrench(id)

    End Function

    ''' <summary>
    ''' Estimates the level the water surface reaches when waterLevel times the map area is poured
    ''' over a terrain whose heights are the area codes in the given slot of map 0. Heights are
    ''' first grouped into buckets of width 10. The method then fills bucket by bucket from the
    ''' lowest, pooling hex counts as each level is submerged, until the volume runs out.
    ''' </summary>
    Public Function CheckAreaslotWaterLevel(slot As Integer, waterLevel As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim SL As New SimpleList
        Dim top As Integer
        Dim h As Integer
        Dim i As Integer, j As Integer, k As Integer
        Dim anyleft As Boolean
        Dim area As Integer
        Dim minarea As Integer
        Dim maxarea As Integer
        Dim newwaterLevel As Integer
        Dim lookup                As Integer()        ' this is used to identify the array id of an area
        Dim data1                 As Integer()

        ' Volume budget in level-times-hex units, using MapWidth times MapHeight as the map area.
        top = waterLevel * game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight

        ' Sentinels that any real area code replaces on the first hex.
        minarea = 9999999
        maxarea = -9999999

        ' identify the min and max value
        For i = 0 To game.Data.MapObj(0).MapWidth
            ' Both loops include MapWidth and MapHeight themselves, matching how HexObj is indexed
            ' elsewhere in this class.
            For j = 0 To game.Data.MapObj(0).MapHeight
                area = game.Data.MapObj(0).HexObj(i, j).AreaCode(slot)
                If area > maxarea Then
                    maxarea = area
                End If
                If area < minarea Then
                    minarea = area
                End If
            Next j
        Next i


        h = maxarea - minarea

        ' lookup is sized by the raw range h, but it is indexed by bucket offsets that never
        ' exceed CInt(h / 10), so every bucket fits. It maps a bucket offset to that bucket's
        ' index in SL.
        ReDim lookup(h + 1)
        For i = 0 To h
            lookup(i) = -1
        Next i

        ' add values into the area list, modify sorting to be  lake%*10
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                area = game.Data.MapObj(0).HexObj(i, j).AreaCode(slot)
                ' Compresses heights into buckets of 10 above minarea; CInt rounds to the nearest
                ' value, so with minarea 0 a code of 37 becomes 4 and 34 becomes 3.
                area = (minarea + CInt((area - minarea) / 10))
                ' The first hex in a bucket creates its SL entry with a count of 1 and records the
                ' entry's index in lookup; later hexes add 1 to that entry's Data1 count.
                If lookup(area - minarea) = -1 Then
                    ' add to list
                    SL.Add(area, area, 1, 0, 0, 0, 0, False, False)
                    lookup(area - minarea) = SL.Counter
                Else
                    data1 = SL.Data1
                    data1(lookup(area - minarea)) += 1
                End If
            Next j
        Next i


        ' now sort it so we can go through it
        anyleft = True
        k = 0

        While anyleft

            ' sort the list in terms of minarea
            SL.SortHighSpeed()
            anyleft = False

            ' do the calculation
            If SL.Counter > -1 Then
                If SL.Counter > k Then
                    ' Volume needed to raise every hex already under water, counted in Data1(k),
                    ' from this bucket's level to the next one.
                    area = SL.Data1(k) * (SL.Weight(k + 1) - SL.Weight(k))
                    If area <= top Then
                        ' we will digest this area completely and move on
                        top -= area
                        data1 = SL.Data1
                        data1(k + 1) += SL.Data1(k)
                        newwaterLevel = SL.Weight(k + 1)
                        k += 1
                        anyleft = True
                    Else
                        ' Only part of the step fits, so the rise is interpolated. Example:
                        ' weights 5 and 9, 30 submerged hexes, top 70 gives area 120, and the
                        ' result is 5 + CInt(4 * 70 / 120) = 7.
                        newwaterLevel = SL.Weight(k) + CInt((SL.Weight(k + 1) - SL.Weight(k)) * (top / area))
                        top = 0
                        anyleft = False
                    End If
                Else
                    ' Past the highest bucket, the remaining volume is spread evenly over the
                    ' whole map area.
                    newwaterLevel = SL.Weight(k) + CInt(top / (game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight))
                    top = 0
                    anyleft = False
                End If
            End If

            If top <= 0 Then
                anyleft = False
            End If

        End While

        ' With waterLevel 0, top is 0 and the first pass returns the lowest bucket's level.
        ' Example: buckets 0 (10 hexes), 5 (20) and 9 (5) with top 120 give 5 after the first step
        ' and 7 after the second.
        Return newwaterLevel

    End Function
    ''' <summary>
    ''' Aggregates the area codes in slot over the event map, either over every hex (slot2 = -1) or
    ''' only over hexes whose code in slot2 equals val2. special 1 gives the maximum, 2 the minimum
    ''' and 3 the mean; any other value, or no matching hex, gives 0.
    ''' </summary>
    Public Function CheckAreaslotSpecial(slot As Integer, special As Integer, slot2 As Integer, val2 As Integer) As Integer
        Dim max As Integer = -999999
        Dim min As Integer = 999999
        Dim val As Integer
        Dim total As Integer
        Dim cnt As Integer

        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If slot2 = -1 Then
                    val = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot)
                    If val > max Then max = val
                    If val < min Then min = val
                    total += val
                    cnt += 1
                Else
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot2) = val2 Or slot2 = -1 Then
                        val = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot)
                        If val > max Then max = val
                        If val < min Then min = val
                        total += val
                        cnt += 1
                    End If
                End If
            Next y
        Next x

        If cnt = 0 Then Return 0
        If special = 1 Then Return max
        If special = 2 Then Return min
        If special = 3 Then
            ' CInt rounds the mean to the nearest integer, with halves going to the even
            ' neighbour, so 2.5 gives 2 and 3.5 gives 4.
            val = CInt(total / cnt)
            Return val
        End If

        Return 0

    End Function
    ''' <summary>
    ''' Counts event-map hexes whose code in slot lies within fromy to too, both ends included; val2
    ''' is not read.
    ''' </summary>
    Public Function CheckAreaCount(slot As Integer, fromy As Integer, too As Integer, val2 As Integer) As Integer
        Dim cnt As Integer

        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot) >= fromy And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot) <= too Then
                    cnt += 1
                End If
            Next y
        Next x

        Return cnt

    End Function

    ''' <summary>
    ''' Looks up the neighbour of hex x, y in the given direction, passing 0 as HexNeighbour's third
    ''' argument. Returns -1 when the neighbour is off the map or mode is not 1 (x) or 2 (y).
    ''' </summary>
    Public Function CheckNeighbour(x As Integer, y As Integer, direction As Integer, mode As Integer) As Integer
        Dim hexy As Coordinate

        hexy = game.HandyFunctionsObj.HexNeighbour(x, y, 0, direction)
        If hexy.onmap = False Then Return -1
        If mode = 1 Then Return hexy.x
        If mode = 2 Then Return hexy.y

        Return -1
    End Function

    ''' <summary>
    ''' Rounds party as a percentage of total, so 1 of 3 gives 33 and 2 of 3 gives 67. A total below
    ''' 1 gives 0 rather than dividing by zero.
    ''' </summary>
    Public Function CheckPercentage(party As Integer, total As Integer, too As Integer, val2 As Integer) As Integer
        If total < 1 Then
            Return 0
        End If
        Dim Loc As Integer = CInt((100 * party) / total)
        Return Loc
    End Function

    ''' <summary>
    ''' Current absolute power as a percentage of start power, capped at 100. A start power of zero
    ''' or less counts as fully intact.
    ''' </summary>
    Public Function CheckUnitIntegrity(unr As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim breakPercent As Single
        Dim currentPower As Single
        Dim maxpower As Single
        Dim i As Integer

        breakPercent = game.HandyFunctionsObj.GetBreakPercent(unr)
        currentPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
        maxpower = game.HandyFunctionsObj.GetStartPower(unr)

        If maxpower <= 0 Then
            i = 100
        Else
            ' Example: current power 45 against a start power of 60 gives CInt(75.0) = 75, and 70
            ' against 60 is capped to 100.
            i = Math.Min(100, CInt(currentPower / maxpower * 100))
        End If

        Return i

    End Function

    ''' <summary>
    ''' dat2 of 1 or less returns the unit's stored SupplyConsume, 2 the supply store from
    ''' UnitSupplyStore with -1 as its second argument, and 3 the maximum fuel reserve. Any other
    ''' value gives 0.
    ''' </summary>
    Public Function CheckUnitSupplyConsumption(unr As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim ret As Integer

        If dat2 <= 1 Then
            Return game.Data.UnitObj(unr).SupplyConsume
        End If

        If dat2 = 2 Then
            ret = game.HandyFunctionsObj.UnitSupplyStore(unr, -1)
            Return ret
        End If

        If dat2 = 3 Then
            ret = game.HandyFunctionsObj.UnitMaximumFuelReserve(unr)
            Return ret
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Returns the lowest Ap among the unit's sub-formations, so the slowest element limits the
    ''' unit.
    ''' </summary>
    Public Function CheckUnitAP(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim min As Integer
        Dim sf As Integer
        Dim i As Integer

        min = 9999

        For i = 0 To game.Data.UnitObj(id).SFCount
            sf = game.Data.UnitObj(id).SFList(i)
            If game.Data.SFObj(sf).Ap < min Then min = game.Data.SFObj(sf).Ap
        Next i

        ' With no sub-formations the loop never runs and min would stay at the 9999 sentinel, so
        ' it is reset to 0.
        If game.Data.UnitObj(id).SFCount = -1 Then min = 0

        Return min

    End Function
    Public Function CheckUnitXP(id As Integer, onlyifstaff As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim max As Integer
        Dim sf As Integer
        Dim i As Integer

        'Return the xp of the SF which has the highest xp.

        max = 0
        For i = 0 To game.Data.UnitObj(id).SFCount
            sf = game.Data.UnitObj(id).SFList(i)
            ' When onlyifstaff is 1 or more, only sub-formations whose type has StaffPts above 0
            ' count. If none qualifies, the result stays 0.
            If onlyifstaff < 1 Or game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts > 0 Then
                If game.Data.SFObj(sf).Xp > max Then max = game.Data.SFObj(sf).Xp
            End If
        Next i

        If game.Data.UnitObj(id).SFCount = -1 Then max = 0

        Return max

    End Function

    ''' <summary>
    ''' activity selects what the unit did this turn: 1 offensive combat, 2 defensive combat, 3 move
    ''' AP spent, 4 both combat values summed, 5 combat plus move AP, and 6 a 1/0 flag for any
    ''' movement. Unknown codes give 0.
    ''' </summary>
    Public Function CheckUnitActivity(slot As Integer, activity As Integer, dat3 As Integer, y2 As Integer) As Integer

        If activity = 1 Then
            ' attacked this turn
            Return game.Data.UnitObj(slot).offensiveCombat
        End If
        If activity = 2 Then
            Return game.Data.UnitObj(slot).defensiveCombat
        End If
        If activity = 3 Then
            ' moved this turn
            Return game.Data.UnitObj(slot).MoveAPSpent
        End If
        If activity = 4 Then
            Return game.Data.UnitObj(slot).defensiveCombat + game.Data.UnitObj(slot).offensiveCombat
        End If
        If activity = 5 Then
            Return game.Data.UnitObj(slot).defensiveCombat + game.Data.UnitObj(slot).MoveAPSpent + game.Data.UnitObj(slot).offensiveCombat
        End If
        If activity = 6 Then
            ' Code 6 reports movement when either AP was spent or DidMove is set.
            If game.Data.UnitObj(slot).MoveAPSpent > 0 Then
                Return 1
            End If
            If game.Data.UnitObj(slot).DidMove = True Then
                Return 1
            End If
        End If

        Return 0


    End Function

    ''' <summary>
    ''' Sums Qty over the unit's sub-formations, keeping those whose type's UnitGroup equals dat2
    ''' and whose type equals dat3. -1 in either makes that filter accept all.
    ''' </summary>
    Public Function CheckUnitSFType(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim num As Integer
        Dim m As Integer
        Dim i As Integer
        Dim theater As Integer
        num = 0

        For i = 0 To game.Data.UnitObj(id).SFCount
            m = game.Data.UnitObj(id).SFList(i)
            theater = game.Data.SFTypeObj(game.Data.SFObj(m).Type).UnitGroup
            If theater = dat2 Or dat2 = -1 Then
                If game.Data.SFObj(m).Type = dat3 Or dat3 = -1 Then
                    num += game.Data.SFObj(m).Qty
                End If
            End If
        Next i

        Return num

    End Function

    ''' <summary>
    ''' Lets a script insert a line break through the same four-parameter call shape.
    ''' </summary>
    Public Function ReturnCRLF(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As String
        Return vbCrLf
    End Function
    Public Function CheckUnitName(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As String
        Return game.Data.UnitObj(id).Name
    End Function

    ''' <summary>
    ''' Power-weighted average morale over every unit of regime reg whose PreDef is -1. Example:
    ''' morale 50 at power 10 and morale 80 at power 30 give 2900 / 40 = 72.5, which CInt rounds to
    ''' 72. A regime with no power gives 0.
    ''' </summary>
    Public Function CheckRegimeUnitsMorale(reg As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim av As Integer
        Dim tot As Integer
        Dim pwr As Integer
        Dim d4 As Integer

        For d4 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(d4).Regime = reg And game.Data.UnitObj(d4).PreDef = -1 Then
                av += game.HandyFunctionsObj.GetAverageMor(d4) * game.HandyFunctionsObj.GetPowerPtsAbsolute(d4, False, True)
                pwr += game.HandyFunctionsObj.GetPowerPtsAbsolute(d4, False, True)
            End If
        Next d4

        If pwr > 0 Then
            tot = CInt(av / pwr)
        Else
            tot = 0
        End If

        Return tot

    End Function

    ''' <summary>
    ''' Same power weighting as the morale version, but over GetAverageXp.
    ''' </summary>
    Public Function CheckRegimeUnitsExperience(reg As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim av As Integer
        Dim tot As Integer
        Dim pwr As Integer
        Dim d4 As Integer

        For d4 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(d4).Regime = reg And game.Data.UnitObj(d4).PreDef = -1 Then
                av += game.HandyFunctionsObj.GetAverageXp(d4) * game.HandyFunctionsObj.GetPowerPtsAbsolute(d4, False, True)
                pwr += game.HandyFunctionsObj.GetPowerPtsAbsolute(d4, False, True)
            End If
        Next d4

        If pwr > 0 Then
            tot = CInt(av / pwr)
        Else
            tot = 0
        End If

        Return tot

    End Function

    ''' <summary>
    ''' Returns the slot of the first unit carrying this PreDef number, or -1.
    ''' </summary>
    Public Function CheckPreDef(predef As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = predef Then Return i
        Next
        Return -1

    End Function

    ''' <summary>
    ''' Returns the unit's PreDef number when it has one, otherwise -1.
    ''' </summary>
    Public Function CheckIsUnitAPreDef(unr As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer

        If game.Data.UnitObj(unr).PreDef > -1 Then Return game.Data.UnitObj(unr).PreDef
        Return -1

    End Function

    ''' <summary>
    ''' Passes predef straight to GetPowerPtsAbsolute as a unit slot, with the same flags the regime
    ''' averages use.
    ''' </summary>
    Public Function CheckUnitPower(predef As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer

        Return game.HandyFunctionsObj.GetPowerPtsAbsolute(predef, False, True)

    End Function

    ''' <summary>
    ''' Returns the value of the first variable whose type equals dat2 on the historical unit with
    ''' ID his. An unknown ID or a missing variable gives 0, and his = -1 returns val, which is
    ''' never assigned and so is 0.
    ''' </summary>
    Public Function CheckHisVar(his As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim val As Integer
        Dim hr As Integer

        If his <> -1 Then
            hr = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
            If hr = -1 Then Return 0
            For i = 0 To game.Data.HistoricalUnitObj(hr).HisVarCount
                If game.Data.HistoricalUnitObj(hr).HisVarType(i) = dat2 Then
                    Return game.Data.HistoricalUnitObj(hr).HisVarValue(i)
                End If
            Next
            Return 0
        End If
        Return val

    End Function
    Public Function CheckTotalHistoricalUnits(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        ' Returns the counter as stored, which the loops in this class treat as the last valid
        ' slot.
        Return game.Data.HistoricalUnitCounter
    End Function
    ''' <summary>
    ''' Turns a historical slot into its ID; negative slots give -1.
    ''' </summary>
    Public Function CheckGetHistoricalUnit(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        If dat1 < 0 Then Return -1
        Return game.Data.HistoricalUnitObj(dat1).ID
    End Function
    ''' <summary>
    ''' Reverse of CheckGetHistoricalUnit: a linear search turning an ID into its slot, or -1.
    ''' </summary>
    Public Function CheckGetHistoricalUnitSlot(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        If dat1 < 0 Then Return -1
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).ID = dat1 Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Gives 1 only when the historical unit with ID dat1 exists and is in the pool, otherwise 0.
    ''' </summary>
    Public Function CheckGetCommanderPool(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim his As Integer
        his = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If his > -1 Then
            If game.Data.HistoricalUnitObj(his).Pool = True Then Return 1
        Else
            Return 0
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Reads from the event map, while the enemy-distance checks below use the selected map.
    ''' </summary>
    Public Function CheckSpecialType(x As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer

        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType

    End Function

    ''' <summary>
    ''' Only commanders attached to a unit are found, since the search runs through units and their
    ''' Historical slots. It returns the historical ID of the first unit in array order whose
    ''' commander name equals namy.
    ''' </summary>
    Public Function CheckFindCommanderName(namy As String, y As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim unr As Integer
        Dim his As Integer

        For unr = 0 To game.Data.UnitCounter
            his = game.Data.UnitObj(unr).Historical
            If his > -1 Then
                If game.Data.HistoricalUnitObj(his).CommanderName = namy Then Return game.Data.HistoricalUnitObj(his).ID
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Returns an empty string when no historical unit has this ID.
    ''' </summary>
    Public Function CheckGetCommanderName(hisID As Integer, y As Integer, dat3 As Integer, y2 As Integer) As String

        Dim hisslot As Integer
        hisslot = game.HandyFunctionsObj.GetHistoricalUnitByID(hisID)
        If hisslot > -1 Then
            Return game.Data.HistoricalUnitObj(hisslot).CommanderName
        End If

        Return ""

    End Function

    Public Function CheckSpecialsprite(x As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer

        Return game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite

    End Function

    ''' <summary>
    ''' The x parameter is a unit slot here; the result is 1 when TempUnitSelectable is set,
    ''' otherwise 0.
    ''' </summary>
    Public Function CheckUnitSelectable(x As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer
        If game.Data.UnitObj(x).TempUnitSelectable = True Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Finds the smallest distance from x, y to a hex on the selected map that has an owner hostile
    ''' to the regime whose turn it is. The hex must also be worth at least aivp, by that regime's
    ''' AI value grid or by the hex's own VP. maxdis -1 searches the whole map; otherwise only hexes
    ''' within maxdis count. Returns 9999 when none is found.
    ''' </summary>
    Public Function CheckDistanceClosestEnemyHex(aivp As Integer, x As Integer, y As Integer, maxdis As Integer) As Integer
        Dim val As Integer = 9999
        Dim xx As Integer
        Dim yy As Integer
        Dim dis As Integer
        Dim xmin As Integer
        Dim xmax As Integer
        Dim ymin As Integer
        Dim ymax As Integer

        If maxdis = -1 Then
            xmin = 0
            xmax = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            ymin = 0
            ymax = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        Else
            ' The square search window reaches one hex past maxdis, and candidates outside the
            ' window's map bounds are skipped. The exact Distance check below decides which hexes
            ' inside count.
            xmin = x - (maxdis + 1)
            xmax = x + (maxdis + 1)
            ymin = y - (maxdis + 1)
            ymax = y + (maxdis + 1)
        End If

        For xx = xmin To xmax
            For yy = ymin To ymax
                If xx >= 0 And xx <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth And yy >= 0 And yy <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                    ' AndAlso makes the value and hostility tests run only for hexes that have an
                    ' owner (Regime > -1).
                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(xx, yy).Regime > -1 AndAlso (game.Data.RegimeObj(game.Data.Turn).AIVP(game.EditObj.MapSelected).Value(xx, yy) >= aivp _
                        Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(xx, yy).VP >= aivp) AndAlso game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(game.EditObj.MapSelected).HexObj(xx, yy).Regime) Then
                        dis = game.HandyFunctionsObj.Distance(x, y, game.EditObj.MapSelected, xx, yy, game.EditObj.MapSelected, 9999)
                        If (dis <= maxdis Or maxdis = -1) And dis < val Then
                            val = dis
                        End If
                    End If
                End If
            Next yy
        Next xx

        Return val

    End Function

    ''' <summary>
    ''' Sums the absolute power of all units standing on hostile-owned hexes within maxdis of x, y,
    ''' or across the whole map when maxdis is -1. Hexes whose units total no power add nothing.
    ''' </summary>
    Public Function CheckEnemyTroopsCloseBy(maxdis As Integer, x As Integer, y As Integer, dismod As Integer) As Integer
        Dim val As Integer = 9999
        Dim xx As Integer
        Dim yy As Integer
        Dim dis As Integer
        Dim i As Integer
        Dim unr As Integer
        Dim power As Integer = 0
        Dim pwrtmp As Integer
        Dim xmin As Integer
        Dim xmax As Integer
        Dim ymin As Integer
        Dim ymax As Integer


        If maxdis = -1 Then
            xmin = 0
            xmax = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            ymin = 0
            ymax = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        Else
            xmin = x - (maxdis + 1)
            xmax = x + (maxdis + 1)
            ymin = y - (maxdis + 1)
            ymax = y + (maxdis + 1)
        End If

        For xx = xmin To xmax
            For yy = ymin To ymax
                If xx >= 0 And xx <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth And yy >= 0 And yy <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(game.EditObj.MapSelected).HexObj(xx, yy).Regime) Then
                        pwrtmp = 0
                        For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(xx, yy).UnitCounter
                            unr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(xx, yy).UnitList(i)
                            pwrtmp += game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)
                        Next i
                        dis = game.HandyFunctionsObj.Distance(x, y, game.EditObj.MapSelected, xx, yy, game.EditObj.MapSelected, 9999)
                        If (dis <= maxdis Or maxdis = -1) And pwrtmp > 0 Then
                            ' With dismod above 0, each hex's power is divided by distance times
                            ' dismod and truncated. For example, 120 power at distance 3 with
                            ' dismod 2 adds Int(120 / 6) = 20. A hex at distance 0 is added
                            ' undivided.
                            If dismod > 0 Then
                                dis *= dismod
                                If dis > 0 Then
                                    pwrtmp = Int(pwrtmp / dis)
                                End If
                            End If
                            power += pwrtmp
                        End If
                    End If
                End If
            Next yy
        Next xx

        Return power

    End Function

    Public Function CheckSFTypeAllHP(nr As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer

        ' Returns the type's DefPower field.
        Return game.Data.SFTypeObj(nr).DefPower

    End Function

    ''' <summary>
    ''' dat 1 returns attack power against target type tar, and dat 2 returns AttackPowerDef for
    ''' tar. Any other dat reaches End Function and yields the Integer default, 0.
    ''' </summary>
    Public Function CheckSFTypePower(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As Integer

        If dat = 1 Then
            Return game.Data.SFTypeObj(nr).AttackPower(tar)
        End If
        If dat = 2 Then
            Return game.Data.SFTypeObj(nr).AttackPowerDef(tar)
        End If

    End Function

    Public Function CheckSFTypedescription(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As String

        Return game.Data.SFTypeObj(nr).Description

    End Function

    ''' <summary>
    ''' Inverts DontShowInList: 1 means the type is shown in lists.
    ''' </summary>
    Public Function CheckSFTypeVisible(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As Integer

        If game.Data.SFTypeObj(nr).DontShowInList = True Then Return 0
        Return 1

    End Function

    ''' <summary>
    ''' mode 1 gives Theater, mode 2 gives UnitGroup, and anything else gives -1.
    ''' </summary>
    Public Function CheckSFTypeTheaterOrGroup(nr As Integer, mode As Integer, dat As Integer, y2 As Integer) As Integer

        If mode = 1 Then Return game.Data.SFTypeObj(nr).Theater
        If mode = 2 Then Return game.Data.SFTypeObj(nr).UnitGroup
        Return -1

    End Function

    Public Function CheckSFTypeCounter(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As Integer

        Return game.Data.SFTypeCounter

    End Function

    Public Function CheckSFTypeName(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As String

        Return game.Data.SFTypeObj(nr).Name

    End Function

    Public Function CheckSFTypelogo(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As String

        ' tar indexes the type's LogoString array.
        Return game.Data.SFTypeObj(nr).LogoString(tar)

    End Function

    Public Function CheckSFTypeMark(nr As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer

        Return game.Data.SFTypeObj(nr).ModelMark

    End Function

    ''' <summary>
    ''' dat 1 returns HitPoints for tar and dat 2 returns HitPointsDef for tar. Other values yield
    ''' the Integer default, 0.
    ''' </summary>
    Public Function CheckSFTypeHP(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As Integer

        If dat = 1 Then
            Return game.Data.SFTypeObj(nr).HitPoints(tar)
        End If
        If dat = 2 Then
            Return game.Data.SFTypeObj(nr).HitPointsDef(tar)
        End If

    End Function

    Public Function CheckSFTypeMoveType(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As Integer

        Return game.Data.SFTypeObj(nr).MoveType

    End Function

    Public Function CheckSFTypeRatio(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As Integer

        Return game.Data.SFTypeObj(nr).Ratio

    End Function

    Public Function CheckSFTypeMoveRedux(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As Integer

        Return game.Data.SFTypeObj(nr).MoveRedux

    End Function

    Public Function CheckSFTypeModelLastState(nr As Integer, tar As Integer, dat As Integer, y2 As Integer) As Integer

        ' tar indexes the type's ModelLastState array.
        Return game.Data.SFTypeObj(nr).ModelLastState(tar)

    End Function

End Class
