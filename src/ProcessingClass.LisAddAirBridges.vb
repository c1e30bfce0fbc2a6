' Runs the Air Bridge step for the regime whose turn it is. It clears old rows from a message
' list, collects that regime's units whose historical variable 55 is above zero, and drops bridge
' rows that no such unit serves. Then, for each remaining bridge row of the regime, it sends every
' qualifying unit into a simulated combat at the target hex. The combat result sets the carry
' points, damage percentage and maximum size written back into the row, and adds the carry points
' to the LIS points of both end hexes. testList is built once and links unit state to bridge rows
' through the four coordinates source x, source y, target x, target y.
Option Explicit On

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Bridge rows hold the regime id in column 0, the source hex in columns 1-2, the target hex in
    ''' columns 3-4, a value in column 8 that is copied into every message row, and a status in
    ''' column 9. The status comment in the code names 0, 1 and -1.
    ''' </summary>
    Sub LIS_AddAirBridges(ByVal preview As Boolean)
        'check all Air Bridge missions
        Dim xa As Integer
        Dim yr As Integer
        Dim xz As Integer
        Dim xzr As Integer
        Dim x As Integer
        Dim W As Integer
        Dim y As Integer
        Dim z As Integer
        Dim a As Integer
        Dim b As Integer
        Dim d As Integer
        Dim f As Integer
        Dim g As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim n As Integer
        Dim p As Integer
        Dim q As Integer
        Dim b1 As Integer
        Dim t As String
        Dim v As String

        ' A1 is the bridge list, stringlistnr receives the messages, and factstringlist supplies
        ' per-type values for the air point size calculation further down.
        Dim A1 As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))
        Dim stringlistnr As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 535, 0, 0))
        Dim factstringlist As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 363, 0, 0))

        ' Only the bridge list is checked. The whole step is skipped when its index is below 1.
        If A1 < 1 Then Exit Sub

        ' regN is the regime's id, not its index. The string lists store ids, while Data.Turn is
        ' an index.
        Dim regN As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Walks backward so that RemoveRow only shifts rows that have already been visited.
        i = game.Data.StringListObj(stringlistnr).Length
        Do Until i < 0
            xa = Val(game.Data.StringListObj(stringlistnr).Data(i, 0))
            yr = game.HandyFunctionsObj.GetRegimeByID(xa)
            If yr = -1 Then
                game.Data.StringListObj(stringlistnr).RemoveRow(i)
            Else
                ' Message rows of regimes that no longer exist, of AI regimes, and of the current
                ' regime are dropped. The current regime's messages are rebuilt by this run.
                If game.Data.RegimeObj(yr).AI Or yr = game.Data.Turn Then game.Data.StringListObj(stringlistnr).RemoveRow(i)
            End If
            i -= 1
        Loop

        'get all the units with Air Bridge active
        Dim testList As New SimpleList()
        Dim d1 As Integer
        Dim e1 As Integer
        Dim d2 As Integer
        Dim l2 As Integer
        Dim sft As Integer
        ' stringliststep is 0. It serves as the start of the unit scan and as the lower bound of
        ' the bridge loop.
        Dim stringliststep As Integer = 0

        i = stringliststep
        ' Only units of the current regime whose historical unit has variable 55 above zero are
        ' collected.
        Do Until i > game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                j = game.Data.UnitObj(i).Historical
                If j > -1 Then
                    If game.Data.HistoricalUnitObj(j).GiveHisVarValue(55) > 0 Then
                        xzr = game.Data.UnitObj(i).X
                        y = game.Data.UnitObj(i).Y
                        xz = game.Data.HistoricalUnitObj(j).GiveHisVarValue(56)
                        x = game.Data.HistoricalUnitObj(j).GiveHisVarValue(57)
                        ' testList entry: Id is the historical ID and Data1 to Data4 are the
                        ' unit's current hex and the target from historical variables 56 and 57. A
                        ' unit counts as serving a bridge only while it stands on that bridge's
                        ' source hex.
                        testList.Add(game.Data.HistoricalUnitObj(j).ID, 1, xzr, y, xz, x, 0, True, False)
                    End If
                End If
            End If
            i += 1
        Loop

        i = game.Data.StringListObj(A1).Length
        Do Until i < 0
            ' Only rows of the current regime are checked for units that serve them. Rows of other
            ' regimes are only checked for whether their regime still exists.
            If CInt(Val(game.Data.StringListObj(A1).Data(i, 0))) = regN Then
                xa = Val(game.Data.StringListObj(A1).Data(i, 1))
                yr = Val(game.Data.StringListObj(A1).Data(i, 2))
                xz = Val(game.Data.StringListObj(A1).Data(i, 3))
                xzr = Val(game.Data.StringListObj(A1).Data(i, 4))
                b1 = Val(game.Data.StringListObj(A1).Data(i, 9)) '0 = needs setting up, 1 = active , -1 is to be closed

                'check if it still exists (be it because of escort ending mission), if not, make it inactive
                If testList.FindNr(-1, xa, yr, xz, xzr, -1) <= -1 Then b1 = -1
                ' b1 was already forced to -1 when no testList entry matches all four coordinates.
                ' Such rows are removed, and then variables 55 to 59 are reset on every
                ' predefined-free unit of this regime standing at the source with the same target.
                If b1 = -1 Then
                    game.Data.StringListObj(A1).RemoveRow(i)
                    j = 0
                    Do Until j > game.Data.UnitCounter
                        If game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).PreDef = -1 Then
                            k = game.Data.UnitObj(j).Historical
                            If k > -1 AndAlso game.Data.HistoricalUnitObj(k).GiveHisVarValue(55) > 0 Then
                                x = game.Data.UnitObj(j).X
                                y = game.Data.UnitObj(j).Y
                                a = game.Data.HistoricalUnitObj(k).GiveHisVarValue(56)
                                b = game.Data.HistoricalUnitObj(k).GiveHisVarValue(57)
                                ' Uses the same four-coordinate match as testList, but this scan
                                ' also requires PreDef = -1.
                                If x = xa And y = yr And a = xz And b = xzr Then
                                    game.Data.HistoricalUnitObj(k).SetHisVarValue(55, 0) '1 = ab active
                                    game.Data.HistoricalUnitObj(k).SetHisVarValue(56, 0) 'i1
                                    game.Data.HistoricalUnitObj(k).SetHisVarValue(57, 0) 'i2
                                    game.Data.HistoricalUnitObj(k).SetHisVarValue(58, 0) 'i3
                                    game.Data.HistoricalUnitObj(k).SetHisVarValue(59, 0) 'i4
                                End If
                            End If
                        End If
                        j += 1
                    Loop
                End If

            Else
                'remove ab missions of regimes that no longer exist
                xa = Val(game.Data.StringListObj(A1).Data(i, 0))
                ' Rows of other regimes stay untouched as long as GetRegimeByID still finds the
                ' regime.
                yr = game.HandyFunctionsObj.GetRegimeByID(xa)
                If yr = -1 Then game.Data.StringListObj(A1).RemoveRow(i)
            End If
            i -= 1
        Loop

        'loop through all of the active Bridges
        i = game.Data.StringListObj(A1).Length
        ' No rows are removed in this loop, so the backward index i stays valid for the write-back
        ' into columns 5 to 11 at the end.
        Do Until i < stringliststep
            If CInt(Val(game.Data.StringListObj(A1).Data(i, 0))) = regN Then
                'get start and end location
                xa = Val(game.Data.StringListObj(A1).Data(i, 1))
                yr = Val(game.Data.StringListObj(A1).Data(i, 2))
                xz = Val(game.Data.StringListObj(A1).Data(i, 3))
                xzr = Val(game.Data.StringListObj(A1).Data(i, 4))
                ' z goes into column 1 of every message row, so each message is tied to its
                ' bridge.
                z = Val(game.Data.StringListObj(A1).Data(i, 8))
                b1 = Val(game.Data.StringListObj(A1).Data(i, 9)) '0 = needs setting up, 1 = active , -1 is to be closed

                game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, "Attempting to execute Air Bridge")

                'select forces that need to fly
                Dim ul As New SimpleList
                j = 0
                ' Each testList entry with the bridge's four coordinates is tried. Units that fail
                ' a check are only reported and do not take part.
                Do Until j > testList.Counter
                    If testList.Data1(j) = xa And testList.Data2(j) = yr And testList.Data3(j) = xz And testList.Data4(j) = xzr Then
                        'found one
                        k = game.HandyFunctionsObj.GetHistoricalUnitByID(testList.Id(j))
                        If k > -1 Then
                            w = game.HandyFunctionsObj.GetUnitByHistorical(k)
                            ' q is the lowest air readiness, d is the lowest air AP rule, which is
                            ' used as the AP cost per hex, and p is the lowest air AP.
                            q = game.HandyFunctionsObj.GetLowestAirRdn(w, False)
                            d = game.HandyFunctionsObj.GetLowestAirApRule(w)
                            p = game.HandyFunctionsObj.GetLowestAirAp(w)

                            Dim minimumAirfieldSource As Integer = game.HandyFunctionsObj.SE1_GetUnitMinimumAirfieldLevel(w)
                            Dim actualAirfieldSource As Integer = 0
                            Dim actualAirfieldTarget As Integer = 0
                            ' A hex without a location counts as airfield level 0.
                            If game.Data.MapObj(0).HexObj(xa, yr).Location > -1 Then
                                actualAirfieldSource = game.Data.LocObj(game.Data.MapObj(0).HexObj(xa, yr).Location).tempAirfieldLevel
                            End If
                            If game.Data.MapObj(0).HexObj(xz, xzr).Location > -1 Then
                                actualAirfieldTarget = game.Data.LocObj(game.Data.MapObj(0).HexObj(xz, xzr).Location).tempAirfieldLevel
                            End If


                            ' The usable AP is limited by readiness. The capped p is only used to
                            ' compute the range g.
                            If p > q Then p = q

                            ' Example: AP 40, readiness 30 and rule 10 give p = 30 and a range of
                            ' g = 3. A bridge at distance f = 4 then fails.
                            g = Math.Floor(p / d) 'total number of hexes
                            f = game.HandyFunctionsObj.Distance(xa, yr, 0, xz, xzr, 0, 9999)

                            ' Checks are made in order: source airfield, then target airfield,
                            ' then range. The target is also compared against the unit's minimum
                            ' level taken from its source requirement.
                            If minimumAirfieldSource > actualAirfieldSource Then
                                game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, game.Data.UnitObj(w).Name & " source Hex Airbase Level was not high enough.", "Current Level is " & actualAirfieldSource.ToString & " instead of " & minimumAirfieldSource.ToString & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            ElseIf minimumAirfieldSource > actualAirfieldTarget Then
                                game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, game.Data.UnitObj(w).Name & " target Hex Airbase Level was not high enough.", "Current Level is " & actualAirfieldTarget.ToString & " instead of " & minimumAirfieldSource.ToString & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            ElseIf g >= f Then
                                'unit is able to join
                                p = game.HandyFunctionsObj.GetLowestAirAp(w)
                                game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, game.Data.UnitObj(w).Name & " is ready (ap=" & p.ToString & ",rdn=" & q.ToString & ") and joins mission.")
                                ' ul entry: Data1 holds the uncapped AP and Data2 holds the unit
                                ' index. Data2 is later matched against each combat individual's
                                ' IUnr.
                                ul.Add(game.Data.HistoricalUnitObj(k).ID, 1, p, w, 0, 0, 0, True, False)
                            Else
                                ' p is read again without the readiness cap to decide which limit
                                ' stopped the unit. In the example, q = 30 < 40, so readiness is
                                ' reported.
                                p = game.HandyFunctionsObj.GetLowestAirAp(w)
                                If q < p Then
                                    'not enough Rdn
                                    game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, game.Data.UnitObj(w).Name & " did not have enough Readiness (" & q.ToString & ") to join mission.", "Current maximum range is " & g.ToString & " instead of " & f.ToString & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                Else
                                    'not enough AP
                                    game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, game.Data.UnitObj(w).Name & " did not have enough Action Points (" & p.ToString & ") to join mission.", "Current maximum range is " & g.ToString & " instead of " & f.ToString & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            End If
                        End If
                    End If
                    j += 1
                Loop
                ' The combat only runs when at least one unit joined. Otherwise the row keeps its
                ' previous columns 5 to 11 and its status.
                If ul.Counter > -1 Then
                    game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, "Executing Air Bridge")
                    Dim carryTonn As Integer = 0
                    Dim damagePerc As Integer = 0

                    'mission with team: execute
                    game.TempCombat = New CombatClass(game, False)
                    ' The combat is placed at the target hex, and the joining units are passed in
                    ' through EditObj.TempUnitList.
                    Dim TempLoc As New Coordinate
                    TempLoc.x = xz : TempLoc.y = xzr
                    game.EditObj.TempUnitList = New UnitList
                    Dim temptot As Integer = 0
                    j = 0
                    Do Until j > ul.Counter
                        k = game.HandyFunctionsObj.GetHistoricalUnitByID(ul.Id(j))
                        If k > -1 Then
                            w = game.HandyFunctionsObj.GetUnitByHistorical(k)
                            game.EditObj.TempUnitList.add(w, -1, -1, -1)
                        End If
                        j += 1
                    Loop
                    ' Mode 55 and the flags are handed to CombatClass as they are. Carry points
                    ' and damage percentage come back through the se1 fields after DoBattle.
                    game.TempCombat.Init(TempLoc, 1, game.EditObj.TempUnitList, 55, True, False, False)

                    game.TempCombat.DoBattle()
                    carryTonn = game.TempCombat.se1carryPointsDelivered
                    damagePerc = game.TempCombat.se1damagePercentage

                    Dim enemyDef As New SimpleList
                    Dim SFLost As New SimpleList
                    Dim SFSurv As New SimpleList
                    Dim SFAvoid As New SimpleList
                    Dim templ As Integer = 0
                    Dim slost As Integer = 0
                    Dim sab As Integer = 0
                    Dim qt As Integer = 0

                    ' Each individual of a joined unit adds its type's CarryCap to temptot,
                    ' whatever its fate. Its type Ratio then goes into exactly one of three
                    ' counts.
                    j = 0
                    Do Until j > ul.Counter
                        k = 0
                        Do Until k > game.TempCombat.ICounter
                            If game.TempCombat.IList(k).IUnr = ul.Data2(j) Then
                                temptot += game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).CarryCap
                                ' Killed individuals are counted into templ and SFLost.
                                If game.TempCombat.IList(k).IKilled > 0 Then
                                    'killed
                                    templ += game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).Ratio
                                    SFLost.AddWeight(game.TempCombat.IList(k).ISFType, game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).Ratio, 0, 0, 0, 0, 0, True, False, False)
                                Else
                                    ' Unkilled individuals with retreat mode 0 or 2 are counted
                                    ' into slost. The messages report slost as the aircraft that
                                    ' established the bridge.
                                    If game.TempCombat.IList(k).IKilled = 0 And (game.TempCombat.IList(k).IRetreatMode = 2 Or game.TempCombat.IList(k).IRetreatMode = 0) Then
                                        slost += game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).Ratio
                                        SFAvoid.AddWeight(game.TempCombat.IList(k).ISFType, game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).Ratio, 0, 0, 0, 0, 0, True, False, False)
                                    Else
                                        ' All other unkilled individuals go into sab, which is
                                        ' reported as retreated.
                                        sab += game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).Ratio
                                        SFSurv.AddWeight(game.TempCombat.IList(k).ISFType, game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).Ratio, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            End If
                            k += 1
                        Loop
                        j += 1
                    Loop

                    k = 0
                    Do Until k > game.TempCombat.ICounter
                        ' Defenders count as interceptors only when their type's Theater is 2.
                        ' Other defending individuals are not counted.
                        If game.TempCombat.IList(k).IAttacker = 0 Then
                            sft = game.TempCombat.IList(k).ISFType
                            If game.Data.SFTypeObj(sft).Theater = 2 Then
                                qt += game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).Ratio
                                enemyDef.AddWeight(game.TempCombat.IList(k).ISFType, game.Data.SFTypeObj(game.TempCombat.IList(k).ISFType).Ratio, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                        k += 1
                    Loop

                    ' The interception message is written only if some interceptor was counted,
                    ' with one detail line per type of nonzero weight.
                    If qt > 0 Then
                        'air defense
                        t = "Our mission was intercepted by " & qt.ToString & " enemy aircraft."
                        v = ""
                        j = 0
                        Do Until j > enemyDef.Counter
                            If enemyDef.Weight(j) > 0 Then
                                If v.Length > 0 Then v &= vbNewLine
                                v &= enemyDef.Weight(j).ToString & "x " & game.Data.SFTypeObj(enemyDef.Id(j)).Name & " were intercepting."
                            End If
                            j += 1
                        Loop
                        game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, t, v, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If

                    ' Success is judged by whether any aircraft counted into slost, independent of
                    ' the carry points delivered.
                    If slost > 0 Then
                        t = slost.ToString & " aircraft established Air Bridge. " & sab.ToString & " air retreated. " & templ.ToString & " air lost."
                    Else
                        t = "Failure to establish Air Bridge. " & sab.ToString & " air retreated. " & templ.ToString & " air lost."
                    End If
                    v = ""
                    j = 0
                    Do Until j > SFLost.Counter
                        If SFLost.Weight(j) > 0 Then
                            If v.Length > 0 Then v &= vbNewLine
                            v &= SFLost.Weight(j).ToString & "x " & game.Data.SFTypeObj(SFLost.Id(j)).Name & " were killed in action."
                        End If
                        j += 1
                    Loop
                    game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, t, v, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    ' All reads of TempCombat.IList come before EndBattle.
                    game.TempCombat.EndBattle()

                    'make the units unready
                    j = 0
                    ' Helper_MakeListForUnitRequests is called with each joined unit's historical
                    ' ID, after the combat has ended.
                    Do Until j > ul.Counter
                        k = game.HandyFunctionsObj.GetHistoricalUnitByID(ul.Id(j))
                        If k > -1 Then
                            w = game.HandyFunctionsObj.GetUnitByHistorical(k)
                            If w > -1 Then
                                game.EventRelatedObj.Helper_MakeListForUnitRequests("SE_Data", game.Data.HistoricalUnitObj(k).ID, False, False, False)
                            End If
                        End If

                        j += 1
                    Loop

                    'add the air points
                    Dim avT As Integer = 0
                    Dim avA As Integer = 0
                    ' The Designer field, read as a number, selects the calculation. At 82 or
                    ' above a per-type volume from the faction list is used, otherwise type
                    ' variable 22.
                    If CInt(Val(game.Data.Designer)) >= 82 Then
                        j = 0
                        Do Until j > ul.Counter
                            k = game.HandyFunctionsObj.GetHistoricalUnitByID(ul.Id(j))
                            If k > -1 Then
                                w = game.HandyFunctionsObj.GetUnitByHistorical(k)
                                If w > -1 Then
                                    n = 0
                                    Do Until n > game.Data.UnitObj(w).SFCount
                                        d1 = game.Data.UnitObj(w).SFList(n)
                                        e1 = game.Data.SFObj(d1).Type
                                        d2 = game.Data.SFTypeObj(e1).SFTypeVar(81)
                                        If d2 > 0 Then
                                            ' Only subformations whose type has variable 81 above
                                            ' zero count. l2 is read from the faction list using
                                            ' that value and the key 503.
                                            l2 = Val(game.Data.StringListObj(factstringlist).GetData2(0, d2, 1, 503, 2)) '503/504 are volume industrial ,  498/499 is volume military
                                            avA += game.Data.SFObj(d1).Qty
                                            avT += game.Data.SFObj(d1).Qty * l2
                                        End If
                                        n += 1
                                    Loop
                                End If
                            End If
                            j += 1
                        Loop
                        ' Example: quantity 2 at 3000 and quantity 1 at 6000 give 12000 / 3 =
                        ' 4000. Then 4000 / 1000 = 4, the square root is 2, and avT = 2.
                        If avA > 0 Then avT = Math.Floor(avT / avA)
                        ' With no qualifying subformations avT stays 0, the square root is 0, and
                        ' the floor below raises avT to 1.
                        avT = Math.Ceiling(Math.Sqrt(Math.Ceiling(avT / 1000)))
                        If avT < 1 Then avT = 1

                    Else
                        ' Here every subformation counts. Example: quantity 3 at 5 and quantity 1
                        ' at 2 give 17 / 4 = 4.25, which is floored to 4.
                        j = 0
                        Do Until j > ul.Counter
                            k = game.HandyFunctionsObj.GetHistoricalUnitByID(ul.Id(j))
                            If k > -1 Then
                                w = game.HandyFunctionsObj.GetUnitByHistorical(k)
                                If w > -1 Then
                                    n = 0
                                    Do Until n > game.Data.UnitObj(w).SFCount
                                        d1 = game.Data.UnitObj(w).SFList(n)
                                        e1 = game.Data.SFObj(d1).Type
                                        l2 = game.Data.SFTypeObj(e1).SFTypeVar(22)
                                        avA += game.Data.SFObj(d1).Qty
                                        avT += game.Data.SFObj(d1).Qty * l2
                                        n += 1
                                    Loop
                                End If
                            End If
                            j += 1
                        Loop
                        avT = Math.Floor(avT / avA)
                        If avT < 1 Then avT = 1
                    End If

                    ' Columns 5 and 6 both start at the delivered carry points, column 7 holds the
                    ' damage percentage, and the status becomes 1 even when nothing was delivered.
                    game.Data.StringListObj(A1).Data(i, 5) = carryTonn.ToString
                    game.Data.StringListObj(A1).Data(i, 6) = carryTonn.ToString
                    game.Data.StringListObj(A1).Data(i, 7) = damagePerc.ToString
                    game.Data.StringListObj(A1).Data(i, 9) = "1" 'set active
                    game.Data.StringListObj(A1).Data(i, 10) = avT.ToString
                    game.Data.StringListObj(A1).Data(i, 11) = temptot.ToString

                    ' LISpoints(6) of the source and target hex are each raised by the full carry
                    ' points.
                    game.Data.MapObj(0).HexObj(xa, yr).LISpoints(6) += carryTonn
                    game.Data.MapObj(0).HexObj(xz, xzr).LISpoints(6) += carryTonn

                    ' The established message is written only for positive carry points. It
                    ' reports the size and damage just stored in columns 10 and 7.
                    If carryTonn > 0 Then
                        t = "Air Bridge established with " & carryTonn.ToString & " Air Points."
                        v = "Maximum Size for Air Bridge usage is " & avT.ToString & "." & vbNewLine & "Damage that will be taken by usage is " & damagePerc.ToString & "%."
                        game.Data.StringListObj(stringlistnr).AddRowWithData(regN.ToString, z.ToString, t, v, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If

                End If

            End If
            i -= 1
        Loop

    End Sub


End Class
