' Plans and then carries out the AI's strategic transfers of units toward their target areas,
' using the land, navy and air capacity of its HQs. InitStrategicTransfers runs a movement
' prediction from each qualifying HQ and ranks far-away units by target-area value over distance.
' It tags the units whose cost fits the HQ's capacity with TempStrategic, TempCapHQ and
' TempCapType. ExecuteStrategicTransfers must run afterwards: it considers only units so tagged,
' re-ranks them and calls DoStrategicTransfer. Both share SupplyMatrixReal and the order fields of
' game.EditObj, which they reset to -1 when done.
Imports System.IO

Partial Public Class NewAIClass


    ''' <summary>
    ''' Writes LogTxt entries to logs/FullAILog_&lt;turn&gt;_&lt;name&gt;.txt under game.AppPath,
    ''' and File.CreateText replaces any existing file of that name. Str puts a leading space before
    ''' a non-negative turn, so turn 5 with name "x" gives "FullAILog_ 5_x.txt".
    ''' </summary>
    Sub WriteLog(name As String)
        Dim a As Integer
        Dim fnum As Integer
        ' The drive prefix is AppPath up to and including the first colon, for example "C:" from
        ' "C:\Game\".
        fnum = game.HandyFunctionsObj.CheckDiskSpace(Left(game.AppPath, InStr(game.AppPath, ":")))

        ' Only a result from 1 to 49 aborts the write; 0 and anything from 50 up let it proceed.
        If fnum > 0 And fnum < 50 Then
            MsgBox("Not of space left to write to disk.")
            Exit Sub
        End If

        Dim mysave As StreamWriter = File.CreateText(game.AppPath & "logs/FullAILog_" & Str(game.Data.Turn) & "_" & name & ".txt")
        ' The loop bound is inclusive, so LogCounter is the index of the last line rather than a
        ' count.
        For a = 0 To LogCounter
            mysave.WriteLine(LogTxt(a))
        Next
        mysave.Close()
    End Sub
    ''' <summary>
    ''' Tells whether hex (ix, iy) belongs to the given area by comparing the area's Code with the
    ''' hex's AreaCode entry at the area's own Slot. An area of -1 gives False before any array is
    ''' indexed.
    ''' </summary>
    Function IsDefinedArea(ix As Integer, iy As Integer, area As Integer) As Boolean
        If area = -1 Then Return False
        If game.Data.AreaObj(area).Code = game.Data.MapObj(0).HexObj(ix, iy).AreaCode(game.Data.AreaObj(area).Slot) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Asks the same question as IsDefinedArea but answers it from AreaMatrixWide instead of the
    ''' map's area codes; an area of -1 again yields False.
    ''' </summary>
    Function IsAIArea(ix As Integer, iy As Integer, area As Integer) As Boolean
        If area = -1 Then Return False
        If AreaMatrixWide(ix, iy) = area Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' First pass: for each capacity type and each HQ of the current regime, forecasts which AI
    ''' units that HQ would move and tags them, without moving anything. Units are ranked by the
    ''' value of their target area divided by half their distance to its nearest road hex. They are
    ''' then accepted in order while the prognosed cost fits the HQ's capacity. The tags and the
    ''' FinalX/FinalY set here are what ExecuteStrategicTransfers later reads.
    ''' </summary>
    Sub InitStrategicTransfers(makelog As Boolean)

        If makelog = True Then AddLog("INIT STRATEGIC TRANSFERS")
        Dim a, u, i, j, x, y, t As Integer
        Dim list As SimpleList
        Dim tzpos As Coordinate
        Dim tztype As Integer
        Dim w As Integer
        Dim capleft, aihq As Integer
        ' Tags are cleared once, before all three passes, so a unit accepted under one capacity
        ' type or HQ is skipped by the TempStrategic test in every later pass and HQ.
        For u = 0 To game.Data.UnitCounter
            game.Data.UnitObj(u).TempStrategic = False
        Next
        ' a selects the capacity type (0 LandCap, 1 NavyCap, 2 AirCap) and is also the RuleVar
        ' index handed to the movement prediction.
        For a = 0 To 2
            If makelog = True Then AddLog("==>CAPTYPE: " & Str(a))
            'GET HIGH HQs
            For u = 0 To game.Data.UnitCounter
                ' Only HQs with PreDef -1 belonging to the regime whose turn it is qualify, and
                ' only with positive capacity of the current type; tztype is 1 for the navy pass
                ' and 0 otherwise.
                If game.Data.UnitObj(u).IsHQ = True And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = game.Data.Turn Then
                    t = 0
                    If a = 0 And game.Data.UnitObj(u).LandCap > 0 Then
                        t = 1
                        tztype = 0
                    End If
                    If a = 1 And game.Data.UnitObj(u).NavyCap > 0 Then
                        t = 1
                        tztype = 1
                    End If
                    If a = 2 And game.Data.UnitObj(u).AirCap > 0 Then
                        t = 1
                        tztype = 0
                    End If
                    If t = 1 Then
                        If makelog = True Then AddLog("==>INIT SHQ: " & game.Data.UnitObj(u).Name)
                        ' Resets every hex to 9999, the value read below as unreachable, before
                        ' the new prediction is copied in.
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = 9999
                            Next
                        Next
                        'Calc supply range
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(a)), tztype, CInt(game.Data.RuleVar(78)), game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                        ' MakeMovePrediction2 leaves its per-hex costs in
                        ' game.EditObj.TempValue(0) and TempCameFrom(0). They are copied out
                        ' because later predictions overwrite them, so SupplyMatrixReal holds
                        ' costs from this HQ's hex until the next HQ is processed.
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                SupplyMatrixRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                            Next
                        Next
                        'init list
                        list = New SimpleList
                        ' Candidates must be untagged, belong to an AI group (AIGroup above 0), be
                        ' on the map, not be predefined and belong to the current regime.
                        For i = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(i).TempStrategic = False Then
                                If game.Data.UnitObj(i).AIGroup > 0 And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then

                                    ' Units with AIAttackStyle 3 head for their attack area and
                                    ' all others for their defend area.
                                    If game.Data.UnitObj(i).AIAttackStyle = 3 Then
                                        w = game.Data.UnitObj(i).AIAttack
                                    Else
                                        w = game.Data.UnitObj(i).AIDefend
                                    End If

                                    ' FinalX/FinalY are set to the area center for every unit
                                    ' passing this range check, whether or not it is later
                                    ' accepted for transfer.
                                    If w > -1 And w <= AreaCount Then
                                        game.Data.UnitObj(i).FinalX = AreaCenter(w).x
                                        game.Data.UnitObj(i).FinalY = AreaCenter(w).y

                                        ' Excludes the HQ itself, units with air or naval
                                        ' subformations, and units already standing on their final
                                        ' hex.
                                        If game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).AIGroup > -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 AndAlso i <> u And Not game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) And Not game.HandyFunctionsObj.HasUnitNavySF(i) AndAlso (game.Data.UnitObj(i).X <> game.Data.UnitObj(i).FinalX Or game.Data.UnitObj(i).Y <> game.Data.UnitObj(i).FinalY) AndAlso (game.Data.UnitObj(i).FinalX > -1) And (game.Data.UnitObj(i).FinalY > -1) Then
                                            'get closest road from    
                                            tzpos = GetCloseFriendlyRoadHex(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 3, -1)
                                            ' The road hex within 3 of the unit only has to exist.
                                            ' tzpos is then replaced by the road hex within 4 of
                                            ' the destination, which the costs and distances below
                                            ' are measured to.
                                            If tzpos.onmap Then
                                                tzpos = GetCloseFriendlyRoadHex(game.Data.UnitObj(i).FinalX, game.Data.UnitObj(i).FinalY, 4, -1)
                                                If tzpos.onmap Then
                                                    'now check distance from "from road" to "to road" - just once - who needs speed...
                                                    y = game.HandyFunctionsObj.Distance(tzpos.x, tzpos.y, 0, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, 9999)
                                                    x = SupplyMatrixReal(tzpos.x, tzpos.y)

                                                    'distance cause of moving strategic
                                                    t = game.HandyFunctionsObj.Distance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, 9999)
                                                    ' j is the HQ's prediction cost to the unit's own
                                                    ' hex; x and j must both be below 9999, so the HQ's
                                                    ' prediction must reach both the unit and its
                                                    ' destination.
                                                    j = SupplyMatrixReal(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)
                                                    If game.Data.UnitObj(i).AIAttackStyle = 3 Then
                                                        w = game.Data.UnitObj(i).AIAttack
                                                    Else
                                                        w = game.Data.UnitObj(i).AIDefend
                                                    End If
                                                    ' A unit qualifies only if y exceeds 3.5 times its
                                                    ' hex speed: speed 4 gives 14, so y must be at least
                                                    ' 15.
                                                    If w > -1 And x < 9999 And j < 9999 And GetHexSpeedofUnit(i, True) * 3.5 < y Then
                                                        ' Priority is the area's fuzzy VP plus the regime's
                                                        ' AIVP and the hex VP at the area center, times
                                                        ' 1000, divided by half the distance. A sum of 6 at
                                                        ' distance 20 gives 6000 / 10 = 600, so nearer and
                                                        ' more valuable targets score higher.
                                                        capleft = AreaFuzzyVP(w) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(AreaCenter(w).x, AreaCenter(w).y) + game.Data.MapObj(0).HexObj(AreaCenter(w).x, AreaCenter(w).y).VP
                                                        capleft = capleft * 1000
                                                        capleft = CInt(capleft / (y / 2))
                                                        list.Add(i, capleft, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' After Sort the list is read from the last entry back to the first, both
                        ' for the log and for the transfers.
                        If list.Counter > -1 Then
                            list.Sort()
                            For i = list.Counter To 0 Step -1
                                If makelog = True Then AddLog(game.Data.UnitObj(list.Id(i)).Name & " , PRIORITY = " & Str(list.Weight(i)))
                            Next 'units
                            'Get capleft
                            If a = 0 Then
                                capleft = game.Data.UnitObj(u).LandCap
                            End If
                            If a = 1 Then
                                capleft = game.Data.UnitObj(u).NavyCap
                            End If
                            If a = 2 Then
                                capleft = game.Data.UnitObj(u).AirCap
                            End If
                            ' A RuleVar(802) of 1 makes capacity effectively unlimited for this
                            ' forecast.
                            If game.Data.RuleVar(802) = 1 Then capleft = 9999999
                            ' aihq counts candidates whose cost did not fit, and the third such
                            ' miss stops this HQ from taking further units.
                            aihq = 0
                            'Do all transfers
                            For i = list.Counter To 0 Step -1
                                w = list.Id(i)
                                ' The destination road hex is looked up again because tzpos was
                                ' overwritten by later candidates in the ranking loop.
                                tzpos = GetCloseFriendlyRoadHex(game.Data.UnitObj(w).FinalX, game.Data.UnitObj(w).FinalY, 4, -1)
                                If tzpos.onmap Then
                                    ' A fresh prediction from the unit's own hex gives the cost of
                                    ' reaching the destination road hex.
                                    DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(u).Regime, CInt(game.Data.RuleVar(a)), tztype, CInt(game.Data.RuleVar(78)), game.Data.UnitObj(w).X, game.Data.UnitObj(w).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, 0, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                                    ' EditObj's target and order fields are filled as for an
                                    ' order, and they are cleared after the loop.
                                    game.EditObj.TargetX = tzpos.x
                                    game.EditObj.TargetY = tzpos.y
                                    game.EditObj.OrderUnit = w
                                    game.EditObj.OrderTarget = u
                                    ' Cost is (prediction cost + RuleVar(351)) times the unit's
                                    ' weight: cost 12, a RuleVar(351) of 3 and weight 4 give 60,
                                    ' which fits a capacity of 100 and leaves 40 for the next
                                    ' unit.
                                    x = game.EditObj.TempValue(0).Value(game.EditObj.TargetX, game.EditObj.TargetY)
                                    x = x + CInt(game.Data.RuleVar(351))
                                    x = x * game.HandyFunctionsObj.GetUnitWeight(w, True, False)
                                    If x <= capleft Then
                                        If makelog = True Then
                                            AddLog(game.Data.UnitObj(w).Name & " PROGNOSED MOVED FROM " & Str(game.Data.UnitObj(w).X) & "," & Str(game.Data.UnitObj(w).Y) & " TO " & Str(game.EditObj.TargetX) & "," & Str(game.EditObj.TargetY))
                                        End If
                                        ' Only the local capleft is reduced here; the HQ's
                                        ' capacity fields are not changed by this forecast.
                                        game.Data.UnitObj(w).TempStrategic = True
                                        game.Data.UnitObj(w).TempCapHQ = u
                                        game.Data.UnitObj(w).TempCapType = a
                                        capleft = capleft - x
                                        If makelog = True Then AddLog("PROGNOSED RAIL CAP LEFT AT HIGHHQ = " & Str(capleft))
                                    Else
                                        'check if next one can be used
                                        aihq = aihq + 1
                                        If aihq > 2 Then Exit For
                                    End If 'cap left
                                End If 'to road close
                            Next 'units
                            ' Clears the shared order fields so that no target or unit from this
                            ' HQ stays in game.EditObj.
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1
                            game.EditObj.OrderTarget = -1
                            game.EditObj.OrderUnit = -1
                        End If
                    End If
                End If
            Next
        Next a
    End Sub

    ''' <summary>
    ''' Second pass: for each capacity type and HQ, re-ranks only the units InitStrategicTransfers
    ''' tagged for that same HQ and type, then hands each accepted one to
    ''' game.ProcessingObj.DoStrategicTransfer. It relies on the tags and FinalX/FinalY left by the
    ''' first pass, and on OpGroup, whose group HQ supplies a fallback destination.
    ''' </summary>
    Sub ExecuteStrategicTransfers(makelog As Boolean)
        If makelog = True Then AddLog("EXECUTE STRATEGIC TRANSFERS")
        Dim a, u, i, j, x, y As Integer
        Dim list As SimpleList
        Dim t, aihq As Integer
        Dim cpos As Coordinate
        Dim tztype As Integer
        Dim w As Integer
        Dim capleft As Integer
        ' The HQ of the current OpGroup is cached here, because its AIDefend area serves as the
        ' fallback destination below.
        TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)
        a = 0
        For a = 0 To 2
            If makelog = True Then AddLog("==>CAPTYPE: " & Str(a))
            'GET HIGH HQs
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).IsHQ = True And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = game.Data.Turn Then
                    t = 0
                    If a = 0 And game.Data.UnitObj(u).LandCap > 0 Then
                        t = 1
                        tztype = 0
                    End If
                    If a = 1 And game.Data.UnitObj(u).NavyCap > 0 Then
                        t = 1
                        tztype = 1
                    End If
                    If a = 2 And game.Data.UnitObj(u).AirCap > 0 Then
                        t = 1
                        tztype = 0
                    End If
                    If t = 1 Then
                        If makelog = True Then AddLog("==>SHQ: " & game.Data.UnitObj(u).Name)
                        list = New SimpleList
                        ' Unlike the first pass, only the costs are copied; TempCameFrom is not
                        ' read here.
                        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(u).Regime, CInt(game.Data.RuleVar(a)), tztype, CInt(game.Data.RuleVar(78)), game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                            Next
                        Next
                        For i = 0 To game.Data.UnitCounter
                            ' Only units tagged by the first pass for this capacity type and this
                            ' HQ are considered.
                            If game.Data.UnitObj(i).TempStrategic = True And game.Data.UnitObj(i).TempCapType = a Then
                                ' Unlike the first pass, both the unit's current hex and its final
                                ' hex must themselves have a road.
                                If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).TempCapHQ = u AndAlso game.Data.UnitObj(i).AIGroup > -1 And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 AndAlso i <> u And Not game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) And Not game.HandyFunctionsObj.HasUnitNavySF(i) AndAlso (game.Data.UnitObj(i).X <> game.Data.UnitObj(i).FinalX Or game.Data.UnitObj(i).Y <> game.Data.UnitObj(i).FinalY) AndAlso game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0) AndAlso (game.Data.UnitObj(i).FinalX > -1) And (game.Data.UnitObj(i).FinalY > -1) AndAlso game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(i).FinalX, game.Data.UnitObj(i).FinalY, 0) Then
                                    'now check distance from "from road" to "to road" - just once - who needs speed...
                                    cpos.x = game.Data.UnitObj(i).FinalX
                                    cpos.y = game.Data.UnitObj(i).FinalY
                                    y = game.HandyFunctionsObj.Distance(cpos.x, cpos.y, 0, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, 9999)
                                    x = SupplyMatrixReal(cpos.x, cpos.y)
                                    ' If the HQ's cost to the final hex is 999 or more and the
                                    ' group HQ has a defend area, that area's center becomes the
                                    ' destination, and the distance and cost are recomputed for
                                    ' it.
                                    If x >= 999 AndAlso game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend > -1 Then
                                        'fallback defend hex as backup
                                        cpos.x = AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).x
                                        cpos.y = AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).y
                                        y = game.HandyFunctionsObj.Distance(cpos.x, cpos.y, 0, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, 9999)
                                        x = SupplyMatrixReal(cpos.x, cpos.y)
                                    End If
                                    'distance cause of moving strategic
                                    t = game.HandyFunctionsObj.Distance(cpos.x, cpos.y, 0, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, 9999)
                                    j = SupplyMatrixReal(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)

                                    If game.Data.UnitObj(i).AIAttackStyle = 3 Then
                                        w = game.Data.UnitObj(i).AIAttack
                                    Else
                                        w = game.Data.UnitObj(i).AIDefend
                                    End If
                                    ' The threshold is twice the unit's hex speed here, lower than
                                    ' the 3.5 of the first pass, and CanBeStrategiclyTransferred
                                    ' must also return True.
                                    If w > -1 And x < 9999 And j < 9999 And GetHexSpeedofUnit(i, True) * 2 < t AndAlso CanBeStrategiclyTransferred(i) Then
                                        capleft = AreaFuzzyVP(w) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(AreaCenter(w).x, AreaCenter(w).y) + game.Data.MapObj(0).HexObj(AreaCenter(w).x, AreaCenter(w).y).VP
                                        ' The outer filter already requires TempStrategic, so
                                        ' every listed unit gets the ROLEARMOUR factor before the
                                        ' same VP-over-half-distance formula.
                                        If game.Data.UnitObj(i).TempStrategic = True Then
                                            capleft = capleft * ROLEARMOUR
                                        End If
                                        capleft = capleft * 1000
                                        capleft = CInt(capleft / (t / 2))
                                        ' The chosen destination, possibly the fallback, is
                                        ' carried with the entry in Data1 and Data2.
                                        list.Add(i, capleft, cpos.x, cpos.y, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        Next
                        If list.Counter > -1 Then
                            list.Sort()
                            For i = list.Counter To 0 Step -1
                                If makelog = True Then AddLog(GroupName(game.Data.UnitObj(list.Id(i)).AIGroup) & " : " & game.Data.UnitObj(list.Id(i)).Name & " , PRIORITY = " & Str(list.Weight(i)))
                            Next 'units
                            aihq = 0
                            'Do all transfers
                            For i = list.Counter To 0 Step -1
                                w = list.Id(i)
                                cpos.x = list.Data1(i)
                                cpos.y = list.Data2(i)
                                cpos.map = 0
                                cpos.onmap = True
                                ' onmap is forced True just above, so here only the hex's unit
                                ' count compared with ROLETACTICALBOMBER can skip a candidate.
                                If cpos.onmap = True AndAlso game.Data.MapObj(0).HexObj(cpos.x, cpos.y).UnitCounter <= ROLETACTICALBOMBER Then
                                    DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(u).Regime, CInt(game.Data.RuleVar(a)), tztype, CInt(game.Data.RuleVar(78)), game.Data.UnitObj(w).X, game.Data.UnitObj(w).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                                    game.EditObj.TargetX = cpos.x
                                    game.EditObj.TargetY = cpos.y
                                    game.EditObj.OrderUnit = w
                                    game.EditObj.OrderTarget = u
                                    x = game.EditObj.TempValue(0).Value(game.EditObj.TargetX, game.EditObj.TargetY)
                                    x = x + CInt(game.Data.RuleVar(351))
                                    x = x * game.HandyFunctionsObj.GetUnitWeight(w, True, False)
                                    ' Capacity is read afresh from the HQ for every candidate, so
                                    ' any change the transfer call makes to LandCap, NavyCap or
                                    ' AirCap is seen by the next candidate.
                                    If a = 0 Then
                                        capleft = game.Data.UnitObj(u).LandCap
                                    End If
                                    If a = 1 Then
                                        capleft = game.Data.UnitObj(u).NavyCap
                                    End If
                                    If a = 2 Then
                                        capleft = game.Data.UnitObj(u).AirCap
                                    End If
                                    ' A RuleVar(802) of 1 also writes 9999999 into all three
                                    ' capacity fields of the HQ, not just into the local value.
                                    If game.Data.RuleVar(802) = 1 Then
                                        capleft = 9999999
                                        game.Data.UnitObj(u).LandCap = capleft
                                        game.Data.UnitObj(u).NavyCap = capleft
                                        game.Data.UnitObj(u).AirCap = capleft
                                    End If
                                    If x <= capleft Then
                                        If makelog = True Then
                                            AddLog(game.Data.UnitObj(w).Name & " MOVED FROM " & Str(game.Data.UnitObj(w).X) & "," & Str(game.Data.UnitObj(w).Y) & " TO " & Str(game.EditObj.TargetX) & "," & Str(game.EditObj.TargetY))
                                        End If
                                        ' Passes HQ u and unit w from the order fields set above,
                                        ' the constant 2, and the target hex.
                                        game.ProcessingObj.DoStrategicTransfer(game.EditObj.OrderTarget, game.EditObj.OrderUnit, 2, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap)
                                        If makelog = True Then
                                            ' The log reads the HQ's capacity fields after the
                                            ' call, and the air pass labels AirCap as rail
                                            ' capacity.
                                            If a = 0 Then
                                                AddLog("LAND-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(u).LandCap))
                                            End If
                                            If a = 1 Then
                                                AddLog("NAVY-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(u).NavyCap))
                                            End If
                                            If a = 2 Then
                                                AddLog("RAIL-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(u).AirCap))
                                            End If
                                        End If
                                    Else
                                        'check if next one can be used
                                        aihq = aihq + 1
                                        If aihq > 2 Then Exit For
                                    End If 'cap left

                                End If
                            Next 'units
                            ' Resets the shared order fields to -1 once this HQ's list is done.
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1
                            game.EditObj.OrderTarget = -1
                            game.EditObj.OrderUnit = -1
                        End If
                    End If
                End If
            Next
        Next a
    End Sub

End Class
