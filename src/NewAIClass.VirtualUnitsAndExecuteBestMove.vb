' Runs several AI steps that act on the live game and on data prepared elsewhere in the class,
' such as AreaMatrixNarrow, MoveMatrix and the marker lists. AddVirtualUnits places copies of
' hostile units, flagged IsVirtual, on hexes bordering an area until a power budget runs out, and
' removevirtualUnits later deletes every unit carrying that flag. MaybeeExecuteAttackMarkers
' fights pending air, artillery and land attacks from three marker lists, in that order.
' ExecuteBestMove carries out a list of chosen moves, covering road redirection, air moves and
' engineer bridge building, and then lets some units of a defending group blow bridges. After each
' combat, MakeTempMovementTypes is called again before the next marker is scored.
Partial Public Class NewAIClass

    '----------------------- RELEVANT FOR ATTACKING GROUP




    Public Sub AddVirtualUnits(ByVal area As Integer, ByVal power As Integer, ByVal tlog As Boolean)
        Dim TempRegime As Integer
        Dim x As Integer
        Dim y As Integer
        Dim h As Integer
        Dim i As Integer
        Dim tlist As CoordList
        Dim index As Integer
        Dim FoundEnemy As Integer
        Dim tlist1 As Integer
        Dim HostileCorpsRegime As Integer
        Dim TempArea As Integer
        Dim tcoor As Coordinate

        ' Per-hex grid holding the regime a virtual unit may be placed for, with -1 meaning none;
        ' VB ReDim bounds are inclusive, so both dimensions cover index 0 through the map width or
        ' height.
        Dim VariableCoor(,) As Integer
        ReDim VariableCoor(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        Dim RegimeNr As Integer = -1
        Dim Hex As sCoordinate

        ' ReDim fills the grid with 0, which is a valid regime index, so every hex is reset to -1
        ' before any hex is marked.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                VariableCoor(x, y) = -1
            Next
        Next

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("VIRTUAL UNITS:")
        ' When slot 1 of AreaCounterDirections holds 0 for this area, one hostile regime is chosen
        ' and sea hexes are marked; otherwise the neighbouring-area slots decide which regime each
        ' border hex gets.
        If AreaCounterDirections(area, 1) = 0 Then
            HostileCorpsRegime = -1
            ' Picks the first awake regime, in index order, that is neither the current turn's
            ' regime nor allied with it; if none qualifies, HostileCorpsRegime stays -1, nothing
            ' is marked and no units are added.
            For i = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).Sleep = False And Not game.HandyFunctionsObj.IsAlliedOrSelf(GetGameDataTurn(), i, False) = True Then
                    HostileCorpsRegime = i
                    Exit For
                End If
            Next

            If HostileCorpsRegime > -1 Then
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        ' Only hexes of the area that carry a Location are checked, and Exit For
                        ' marks at most one sea neighbour per such hex, the first found in
                        ' direction order 1 to 6.
                        If AreaMatrixNarrow(x, y) = area And game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                            For h = 1 To 6
                                tcoor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                                If tcoor.onmap = True Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tcoor.x, tcoor.y).LandscapeType).IsSea = True Then
                                        VariableCoor(tcoor.x, tcoor.y) = HostileCorpsRegime
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Else
            ' Every on-map neighbour of an area hex whose narrow area equals one of slots 1 to 9
            ' gets that slot's regime. For example, if slot 3 holds area 12 and
            ' AreaCounterRegime(area, 3) is 5, a neighbour lying in area 12 is marked 5. A hex
            ' reached from several area hexes is simply overwritten with the same result.
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If AreaMatrixNarrow(x, y) = area Then
                        For h = 1 To 6
                            tcoor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                            If tcoor.onmap = True Then
                                FoundEnemy = 0
                                TempArea = AreaMatrixNarrow(tcoor.x, tcoor.y)
                                For i = 1 To 9
                                    If AreaCounterDirections(area, i) = TempArea Then
                                        FoundEnemy = 1
                                        HostileCorpsRegime = AreaCounterRegime(area, i)
                                        Exit For
                                    End If
                                Next
                                If FoundEnemy = 1 Then
                                    VariableCoor(tcoor.x, tcoor.y) = HostileCorpsRegime
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End If


        ' Collects the marked hexes in column-major order, so the random picks below draw
        ' uniformly from this list.
        tlist = New CoordList

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If VariableCoor(x, y) > -1 Then
                    tlist.AddCoord(x, y, 0)
                End If
            Next
        Next

        Dim tstrength As Integer
        i = 0

        ' A counter of -1 means no hex was marked, and the loop is skipped.
        If tlist.counter > -1 Then
            ' Stops after STRATEGY_MINIMUMEPATURN attempts, once the power budget is used up, or
            ' after more than three times MoveMatrixCounter attempts. Failed picks also count as
            ' attempts, so the loop always ends.
            Do Until i >= STRATEGY_MINIMUMEPATURN Or power <= 0 Or i > MoveMatrixCounter * 3
                i += 1
                ' Rnd is in [0, 1), and converting the product to Integer rounds it, so index runs
                ' from 0 to tlist.counter inclusive. With counter 4 and Rnd 0.9, for example, 3.6
                ' rounds to 4.
                index = tlist.counter * Rnd()
                tcoor = tlist.coord(index)
                If tcoor.onmap = True Then
                    TempRegime = VariableCoor(tcoor.x, tcoor.y)
                    ' A template unit of the hex's regime is chosen; -1 means the regime has no
                    ' usable unit, and the attempt is wasted.
                    tlist1 = GetRandomUnit(TempRegime)
                    If tlist1 > -1 Then
                        ' AddUnit appends the new unit at index UnitCounter, so every following
                        ' line edits that last index.
                        game.Data.AddUnit(tcoor.x, tcoor.y, 0)
                        game.HandyFunctionsObj.CopyUnit(game.Data.UnitCounter, tlist1, True)
                        ' The IsVirtual flag lets removevirtualUnits delete the copy, and it keeps
                        ' GetRandomUnit's random search from picking a copy as a template.
                        game.Data.UnitObj(game.Data.UnitCounter).IsVirtual = True
                        ' The copy is given the marked regime, the chosen hex and map 0,
                        ' independent of what the template held.
                        game.Data.UnitObj(game.Data.UnitCounter).Regime = VariableCoor(tcoor.x, tcoor.y)
                        game.Data.UnitObj(game.Data.UnitCounter).X = tcoor.x
                        game.Data.UnitObj(game.Data.UnitCounter).Y = tcoor.y
                        game.Data.UnitObj(game.Data.UnitCounter).TempType = game.Data.UnitObj(game.Data.UnitCounter).TempType
                        game.Data.UnitObj(game.Data.UnitCounter).TempCategory = game.Data.UnitObj(game.Data.UnitCounter).TempCategory
                        game.Data.UnitObj(game.Data.UnitCounter).TempTypeRoad = game.Data.UnitObj(game.Data.UnitCounter).TempTypeRoad
                        game.Data.UnitObj(game.Data.UnitCounter).Map = 0
                        ' Power is reduced by the template's absolute power points, and the loop
                        ' stops once power is 0 or below. The last unit added can therefore take
                        ' the total past the requested amount.
                        power -= game.HandyFunctionsObj.GetPowerPtsAbsolute(tlist1, False, True)
                        game.Data.UnitObj(game.Data.UnitCounter).Name = "VIRTUAL " & game.Data.UnitObj(game.Data.UnitCounter).Name
                        If tlog Then AddLog("Copy of " & game.Data.UnitObj(tlist1).Name & " added on " & tcoor.x.ToString & "," & tcoor.y.ToString)
                        ' Builds the temporary movement type of the new unit before its
                        ' subformations are set.
                        MakeTempMovementType(game.Data.UnitCounter)
                        Dim sfu As Integer
                        ' Sets readiness and action points to 100 on every SFObj entry listed in
                        ' the copy's SFList, indices 0 through SFCount.
                        For sfu = 0 To game.Data.UnitObj(game.Data.UnitCounter).SFCount
                            tstrength = game.Data.UnitObj(game.Data.UnitCounter).SFList(sfu)
                            game.Data.SFObj(tstrength).Rdn = 100
                            game.Data.SFObj(tstrength).Ap = 100
                        Next
                    End If
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Deletes every unit flagged IsVirtual, scanning from the highest unit index down to 0.
    ''' </summary>
    Public Sub removevirtualUnits()

        Dim counter As Integer

        For counter = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(counter).IsVirtual = True Then
                game.Data.RemoveUnit(counter, Nothing, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a unit index to copy for regime regnr, or -1. Up to 100 random draws across all
    ''' units come first; a draw is accepted only if the unit belongs to that regime, is not an HQ,
    ''' has PreDef -1, is not virtual, and has no air or navy subformations.
    ''' </summary>
    Public Function GetRandomUnit(ByVal regnr As Integer) As Integer
        Dim tloop As Integer
        Dim tlist As Integer
        Do While tloop < 100
            tloop += 1
            ' Rnd times UnitCounter is rounded on conversion, giving an index from 0 to
            ' UnitCounter inclusive.
            tlist = (Rnd() * game.Data.UnitCounter)
            If game.Data.UnitObj(tlist).Regime = regnr And game.Data.UnitObj(tlist).IsHQ = False And game.Data.UnitObj(tlist).PreDef = -1 And game.Data.UnitObj(tlist).IsVirtual = False AndAlso (game.HandyFunctionsObj.HasUnitAirSF(tlist, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(tlist) = False) Then Return tlist
        Loop

        ' If all random draws fail, a linear scan returns the first non-HQ unit of the regime
        ' without air or navy subformations whose PreDef is above -1. This scan does not check
        ' IsVirtual.
        For tloop = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tloop).Regime = regnr And game.Data.UnitObj(tloop).IsHQ = False AndAlso (game.HandyFunctionsObj.HasUnitAirSF(tloop, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(tloop) = False) Then
                If game.Data.UnitObj(tloop).PreDef > -1 And game.Data.UnitObj(tloop).Regime = regnr Then Return tloop
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns True if at least one combat was fought. Air markers are handled first, then
    ''' artillery markers, then land markers, and each combat finishes before the next marker is
    ''' scored.
    ''' </summary>
    Public Function MaybeeExecuteAttackMarkers() As Boolean

        Dim success As Boolean
        Dim tstr As String
        Dim TotalScore As Integer
        Dim tloop As Integer
        Dim tloop0 As Integer
        Dim MinimumAttack As Integer
        Dim HQUnit As Integer

        For tloop = 0 To AirMarkerList.Counter
            ' Weight 1 marks a pending air attack, and Data3 and Data4 hold the target hex; a
            ' negative Data3 means there is no target.
            If AirMarkerList.Weight(tloop) = 1 And AirMarkerList.Data3(tloop) > -1 Then
                ' A score of 0 or below means the attack is not worth making, and the marker is
                ' left untouched.
                TotalScore = GetScoreForAirAttack(AirMarkerList.Data3(tloop), AirMarkerList.Data4(tloop), False, True)
                If TotalScore > 0 Then
                    game.TempCombat = New CombatClass(game, False)
                    Dim tcoorint As Coordinate
                    tcoorint.x = AirMarkerList.Data3(tloop)
                    tcoorint.y = AirMarkerList.Data4(tloop)

                    ' A fresh list is given to JoinUnitsAirAttack so that only the participants of
                    ' this attack reach the combat.
                    game.EditObj.TempUnitList = New UnitList


                    JoinUnitsAirAttack(tcoorint.x, tcoorint.y, game.EditObj.TempUnitList)


                    AddLog("AIR ATTACK ON " & Str(tcoorint.x) & "," & Str(tcoorint.y) & " with points score = " & Str(TotalScore))
                    tstr = "PARTICIPANTS: "
                    For tloop0 = 0 To game.EditObj.TempUnitList.counter
                        If tloop0 > 0 Then tstr = tstr & ", "
                        tstr = tstr & game.Data.UnitObj(game.EditObj.TempUnitList.unr(tloop0)).Name
                    Next tloop0
                    AddLog(tstr)

                    ' The combat is started on the target hex with the participant list and the
                    ' ROLETACTICALBOMBER role, then fought and closed before the combat object is
                    ' released.
                    game.TempCombat.Init(tcoorint, 1, game.EditObj.TempUnitList, ROLETACTICALBOMBER, False, False, False)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()

                    success = True
                    game.TempCombat = Nothing
                    ' Recomputes the temporary movement types of all units after the combat,
                    ' before later markers are scored.
                    MakeTempMovementTypes(False)

                    ' Clears the weight of this marker and of every later marker with the same
                    ' target hex, so each hex is attacked at most once in this pass. Earlier
                    ' markers have already been visited.
                    For tloop0 = tloop To AirMarkerList.Counter
                        If AirMarkerList.Data3(tloop0) = AirMarkerList.Data3(tloop) And AirMarkerList.Data4(tloop0) = AirMarkerList.Data4(tloop) Then
                            AirMarkerList.Weight(tloop0) = 0
                        End If
                    Next tloop0
                End If
            End If
        Next tloop

        tloop = tloop

        ' Artillery markers follow the same path as the air markers, but without the Data3 check,
        ' with JoinUnitsArtilleryAttack and with the ROLEPARATROOP role passed to Init.
        For tloop = 0 To ArtMarkerList.Counter
            If ArtMarkerList.Weight(tloop) = 1 Then
                TotalScore = GetScoreForArtAttack(ArtMarkerList.Data3(tloop), ArtMarkerList.Data4(tloop), False, True)
                If TotalScore > 0 Then
                    game.TempCombat = New CombatClass(game, False)
                    Dim tcoorint As Coordinate
                    tcoorint.x = ArtMarkerList.Data3(tloop)
                    tcoorint.y = ArtMarkerList.Data4(tloop)

                    game.EditObj.TempUnitList = New UnitList


                    JoinUnitsArtilleryAttack(tcoorint.x, tcoorint.y, game.EditObj.TempUnitList)


                    AddLog("ARTILLERY ATTACK ON " & Str(tcoorint.x) & "," & Str(tcoorint.y) & " with points score = " & Str(TotalScore))
                    tstr = "PARTICIPANTS: "
                    For tloop0 = 0 To game.EditObj.TempUnitList.counter
                        If tloop0 > 0 Then tstr = tstr & ", "
                        tstr = tstr & game.Data.UnitObj(game.EditObj.TempUnitList.unr(tloop0)).Name
                    Next tloop0
                    AddLog(tstr)

                    game.TempCombat.Init(tcoorint, 1, game.EditObj.TempUnitList, ROLEPARATROOP, False, False, False)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()

                    success = True
                    game.TempCombat = Nothing
                    MakeTempMovementTypes(False)

                    For tloop0 = tloop To ArtMarkerList.Counter
                        If ArtMarkerList.Data3(tloop0) = ArtMarkerList.Data3(tloop) And ArtMarkerList.Data4(tloop0) = ArtMarkerList.Data4(tloop) Then
                            ArtMarkerList.Weight(tloop0) = 0
                        End If
                    Next tloop0
                End If
            End If
        Next tloop

        ' Land markers must also reach a minimum score, and a combat is fought only if at least
        ' one unit joins.
        For tloop = 0 To MarkerList.Counter
            If MarkerList.Weight(tloop) = 1 Then
                AddLog("CHECK")
                TotalScore = GetScoreForAttack(MarkerList.Data3(tloop), MarkerList.Data4(tloop), False, True)
                If TotalScore > 0 Then
                    AddLog("REAL TRY")
                    ' The minimum starts at ATTACK_MINIMUM_ACTUAL_ATTACK, and the HQ's attack
                    ' styles 1 and 3 assign that same value.
                    MinimumAttack = ATTACK_MINIMUM_ACTUAL_ATTACK
                    HQUnit = GetGroupHQ(OpGroup)
                    If game.Data.UnitObj(HQUnit).AIAttackStyle = 1 Then MinimumAttack = ATTACK_MINIMUM_ACTUAL_ATTACK
                    If game.Data.UnitObj(HQUnit).AIAttackStyle = 3 Then MinimumAttack = ATTACK_MINIMUM_ACTUAL_ATTACK
                    If game.Data.UnitObj(HQUnit).Name = "X Corps" Then
                        HQUnit = HQUnit
                    End If
                    ' For an attacking group, the minimum is divided by the square root of
                    ' CorpsTopRatio, capped at 9, and then multiplied by 0.9. With a minimum of
                    ' 100 and a ratio of 4, this gives 100 / 2 = 50 and then 45. With a ratio of
                    ' 16, the cap applies: 100 / 3 gives 33, and 33 × 0.9 = 29.7 rounds to 30.
                    If Attacker = True Then
                        If CorpsTopRatio(OpGroup) > 1 Then
                            MinimumAttack /= Math.Sqrt(Math.Min(9, CorpsTopRatio(OpGroup)))
                        End If
                        MinimumAttack *= 0.9
                    End If

                    If TotalScore >= MinimumAttack Then
                        game.TempCombat = New CombatClass(game, False)
                        Dim tcoorint As Coordinate
                        tcoorint.x = MarkerList.Data3(tloop)
                        tcoorint.y = MarkerList.Data4(tloop)

                        ' OrderType is set to 2 before JoinUnitsInLandAttack fills the participant
                        ' list.
                        game.EditObj.OrderType = 2
                        game.EditObj.TempUnitList = New UnitList
                        JoinUnitsInLandAttack(tcoorint.x, tcoorint.y, game.EditObj.TempUnitList)

                        ' If no unit joins, no combat is fought and the marker keeps weight 1.
                        If game.EditObj.TempUnitList.counter > -1 Then

                            AddLog("ATTACK ON " & Str(tcoorint.x) & "," & Str(tcoorint.y) & " with points score = " & Str(TotalScore))
                            tstr = "PARTICIPANTS: "
                            For tloop0 = 0 To game.EditObj.TempUnitList.counter
                                If tloop0 > 0 Then tstr = tstr & ", "
                                tstr = tstr & game.Data.UnitObj(game.EditObj.TempUnitList.unr(tloop0)).Name
                            Next tloop0
                            AddLog(tstr)

                            ' A land combat is started with role value 2, and then all markers on
                            ' this hex from here onward are cleared, as for air attacks.
                            game.TempCombat.Init(tcoorint, 1, game.EditObj.TempUnitList, 2, False, False, False)
                            game.TempCombat.DoBattle()

                            game.TempCombat.EndBattle()
                            success = True
                            game.TempCombat = Nothing
                            MakeTempMovementTypes(False)
                            For tloop0 = tloop To MarkerList.Counter
                                If MarkerList.Data3(tloop0) = MarkerList.Data3(tloop) And MarkerList.Data4(tloop0) = MarkerList.Data4(tloop) Then
                                    MarkerList.Weight(tloop0) = 0
                                End If
                            Next tloop0
                        End If

                    End If
                End If
            End If
        Next tloop


        Return success
    End Function

    ''' <summary>
    ''' Carries out each entry of TempMove with weight 1 or more. Data1 is a MoveMatrix index naming
    ''' the unit, Data2 indexes the marker lists, and Data3 and Data4 give the destination. Each
    ''' unit moves at most once: an HQ only when ot is 0, categories 2, 3 and 5 when ot is 1, and
    ''' categories 1, 4 and 0 or below when ot is 2. Other categories never move.
    ''' </summary>
    Public Sub ExecuteBestMove(ByRef TempMove As SimpleList, ByVal IsSimulation As Boolean)
        Dim TotalDist As Integer
        Dim tloop As Integer
        Dim FoundRealMove As Integer
        Dim InfraMarkerIndex As Integer
        Dim ot As Integer
        Dim x As Integer
        Dim y As Integer
        Dim temp As Integer
        Dim Hex As sCoordinate
        Dim tUnit As Integer
        Dim InfraHex As Coordinate
        Dim temppoint As Coordinate
        Dim tx As Integer
        Dim tIndex As Integer
        Dim ty As Integer
        Dim tx2 As Integer
        Dim ty2 As Integer
        Dim tMarker1 As Integer
        Dim tmarker2 As Integer

        ' Clears TempX and TempY on every unit before any move is executed.
        For tloop = 0 To game.Data.UnitCounter
            game.Data.UnitObj(tloop).TempX = -1
            game.Data.UnitObj(tloop).TempY = -1
        Next tloop

        For tloop = 0 To TempMove.Counter
            If TempMove.Weight(tloop) >= 1 Then
                InfraMarkerIndex = TempMove.Data1(tloop)
                If InfraMarkerIndex > -1 Then

                    tUnit = MoveMatrixUnit(InfraMarkerIndex)

                    For ot = 0 To 2
                        FoundRealMove = 0
                        If ot = 0 And game.Data.UnitObj(tUnit).IsHQ = True Then FoundRealMove = 1
                        If ot = 1 And game.Data.UnitObj(tUnit).TempCategory = 3 Then FoundRealMove = 1
                        If ot = 1 And game.Data.UnitObj(tUnit).TempCategory = 2 Then FoundRealMove = 1
                        If ot = 1 And game.Data.UnitObj(tUnit).TempCategory = 5 Then FoundRealMove = 1
                        If ot = 2 And game.Data.UnitObj(tUnit).TempCategory = 1 Then FoundRealMove = 1
                        If ot = 2 And game.Data.UnitObj(tUnit).TempCategory = 4 Then FoundRealMove = 1
                        If ot = 2 And game.Data.UnitObj(tUnit).TempCategory <= 0 Then FoundRealMove = 1

                        If ot > 0 And game.Data.UnitObj(tUnit).IsHQ = True Then FoundRealMove = 0
                        If FoundRealMove = 1 Then
                            tx = game.Data.UnitObj(tUnit).X
                            ty = game.Data.UnitObj(tUnit).Y
                            tx2 = TempMove.Data3(tloop)
                            ty2 = TempMove.Data4(tloop)
                            ' A non-HQ, non-air unit that is marked strategic and can be
                            ' transferred is sent to a nearby friendly road hex instead.
                            ' GetCloseFriendlyRoadHex searches from the unit's current hex with
                            ' range argument 4, and the redirect applies only if it returns an
                            ' on-map hex.
                            If game.Data.UnitObj(tUnit).TempStrategic = True AndAlso game.Data.UnitObj(tUnit).TempCategory <> 3 AndAlso game.Data.UnitObj(tUnit).IsHQ = False AndAlso CanBeStrategiclyTransferred(tUnit) Then
                                temppoint = GetCloseFriendlyRoadHex(game.Data.UnitObj(tUnit).X, game.Data.UnitObj(tUnit).Y, 4, InfraMarkerIndex)
                                If temppoint.onmap = True Then
                                    tx2 = temppoint.x
                                    ty2 = temppoint.y
                                End If

                            End If
                            If game.Data.UnitObj(tUnit).IsHQ = True Then
                                tUnit = tUnit
                            End If

                            ' Air units take their destination from the AirMarkerList entry named
                            ' by Data2. They move only if they are not already there and the fresh
                            ' prediction gives the marker hex a cost below 9999.
                            If game.Data.UnitObj(tUnit).TempCategory = 3 Then
                                tMarker1 = AirMarkerList.Data1(TempMove.Data2(tloop))
                                tmarker2 = AirMarkerList.Data2(TempMove.Data2(tloop))
                                If tx <> tMarker1 Or ty <> tmarker2 Then
                                    ' MakeMovePrediction fills game.EditObj.TempValue(0) and
                                    ' TempCameFrom(0) for the unit's current position. The checks
                                    ' below read these arrays for reachability this turn.
                                    game.HandyFunctionsObj.MakeMovePrediction(tUnit, game.Data.UnitObj(tUnit).X, game.Data.UnitObj(tUnit).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, False, False, Nothing)

                                    If game.EditObj.TempValue(0).Value(tMarker1, tmarker2) < 9999 Then
                                        AddLog("AIR MOVING " & game.Data.UnitObj(tUnit).Name & " TO <" & Str(tMarker1) & "," & Str(tmarker2) & ">")
                                        game.ProcessingObj.ExecuteMovement(tUnit, tx, ty, 0, tMarker1, tmarker2, 0, False, False)
                                    End If
                                End If
                            Else

                                temp = 0


                                ' A MoveMatrix cost of 9999 or more means the planner found no
                                ' path at all, and only a log line is written.
                                If MoveMatrix(InfraMarkerIndex, tx2, ty2) < 9999 Then
                                    game.HandyFunctionsObj.MakeMovePrediction(tUnit, game.Data.UnitObj(tUnit).X, game.Data.UnitObj(tUnit).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, False, False, Nothing)
                                    If tx <> tx2 Or ty <> ty2 Then
                                        ' Walks back from the destination along MoveMatrixCameFrom
                                        ' until reaching a hex the fresh prediction has a
                                        ' came-from entry for, or the unit's own hex. For a
                                        ' planned path A-B-C-D-E that this turn's prediction
                                        ' reaches only up to C, the walk goes E, D, C and stops. A
                                        ' self-linked (0,0) entry, or 200 steps, also end the
                                        ' walk.
                                        Do Until game.EditObj.TempCameFrom(0).Value(tx2, ty2).onmap = True Or (tx = tx2 And ty = ty2)
                                            temp += 1
                                            Hex = MoveMatrixCameFrom(InfraMarkerIndex, tx2, ty2)
                                            InfraHex.x = Hex.x
                                            InfraHex.y = Hex.y
                                            InfraHex.onmap = Hex.onmap
                                            If tx2 = 0 And ty2 = 0 And InfraHex.x = 0 And InfraHex.y = 0 Then Exit Do
                                            tx2 = InfraHex.x
                                            ty2 = InfraHex.y
                                            If temp > 199 Then Exit Do
                                        Loop
                                        ' Moves only if the walk stopped somewhere other than the
                                        ' start and the prediction gives that hex a cost below
                                        ' 9999.
                                        If tx <> tx2 Or ty <> ty2 Then
                                            If game.EditObj.TempValue(0).Value(tx2, ty2) < 9999 Then
                                                AddLog("MOVING " & game.Data.UnitObj(tUnit).Name & " TO <" & Str(tx2) & "," & Str(ty2) & ">")
                                                game.ProcessingObj.ExecuteMovement(tUnit, tx, ty, 0, tx2, ty2, 0, False, False)
                                                If game.Data.MapObj(0).HexObj(tx2, ty2).UnitCounter > ROLESTRATEGICBOMBER Then tx2 = tx2
                                            End If
                                            ' Bridge building is tried only if the unit really
                                            ' stands on the intended hex after moving. An engineer
                                            ' (category 4) uses its EngineerMarkerList entry's
                                            ' Data3 and Data4 as the far end of the bridge.
                                            If game.Data.UnitObj(tUnit).X = tx2 And game.Data.UnitObj(tUnit).Y = ty2 Then
                                                If game.Data.UnitObj(tUnit).TempCategory = 4 And EngineerMarkerList.Counter > -1 Then
                                                    game.HandyFunctionsObj.InfraHexHighlight(tx2, ty2, 0, tUnit)
                                                    tMarker1 = EngineerMarkerList.Data3(TempMove.Data2(tloop))
                                                    tmarker2 = EngineerMarkerList.Data4(TempMove.Data2(tloop))
                                                    If tMarker1 > -1 Then

                                                        ' HexFacing gives a direction numbered from 1, so
                                                        ' subtracting 1 makes it the 0-based index used by
                                                        ' BuildInfra; a result below 0 skips building.
                                                        temp = game.HandyFunctionsObj.HexFacing(tx2, ty2, 0, tMarker1, tmarker2, 0) - 1
                                                        ' After InfraHexHighlight, the marker hex must read
                                                        ' 0 in TempValue(0) before the bridge is built.
                                                        If game.EditObj.TempValue(0).Value(tMarker1, tmarker2) = 0 And temp >= 0 Then
                                                            game.ProcessingObj.BuildInfra(tUnit, tx2, ty2, 0, temp)
                                                            AddLog("ENGINEER " & game.Data.UnitObj(tUnit).Name & " BUILD BRIDGE FROM <" & Str(tx2) & "," & Str(ty2) & "> to <" & Str(tMarker1) & "," & Str(tmarker2))
                                                        End If
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    AddLog(game.Data.UnitObj(tUnit).Name & " DID NOT MOVE. Because move prognosis thinks it can never reach that point. ")
                                End If


                            End If
                        End If
                    Next ot
                End If
            End If
        Next tloop
        ' For a defending group, some units standing at a bridge end blow the bridge toward an
        ' area held by a hostile regime. These are own-regime units of OpGroup with PreDef -1,
        ' AIAttackStyle 1, category 1 or 4, and AIAttack -1. TotalDist is reused as the unit
        ' index, tloop as the area, and temp as the bridge record index.
        If Attacker = False Then
            For TotalDist = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(TotalDist).PreDef = -1 AndAlso (game.Data.UnitObj(TotalDist).Regime = game.Data.Turn And game.Data.UnitObj(TotalDist).AIGroup = OpGroup) AndAlso (game.Data.UnitObj(TotalDist).AIAttackStyle = 1 And (game.Data.UnitObj(TotalDist).TempCategory = 1 Or game.Data.UnitObj(TotalDist).TempCategory = 4)) Then
                    tloop = AreaMatrixNarrow(game.Data.UnitObj(TotalDist).X, game.Data.UnitObj(TotalDist).Y)
                    If tloop > 0 And game.Data.UnitObj(TotalDist).AIAttack = -1 AndAlso AreaBridges(tloop).Counter > -1 Then
                        For temp = 0 To AreaBridges(tloop).Counter
                            tIndex = AreaBridges(tloop).Id(temp)
                            ' A record qualifies if its Id is above 0, either of its two ends is
                            ' the unit's hex, and the centre hex of area Id belongs to a regime
                            ' hostile to the current turn.
                            If tIndex > 0 AndAlso (AreaBridges(tloop).Data1(temp) = game.Data.UnitObj(TotalDist).X And AreaBridges(tloop).Data2(temp) = game.Data.UnitObj(TotalDist).Y Or AreaBridges(tloop).Data3(temp) = game.Data.UnitObj(TotalDist).X And AreaBridges(tloop).Data4(temp) = game.Data.UnitObj(TotalDist).Y) AndAlso game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(tIndex).x, AreaCenter(tIndex).y).Regime)) Then
                                game.EditObj.OrderX = game.Data.UnitObj(TotalDist).X
                                game.EditObj.OrderY = game.Data.UnitObj(TotalDist).Y
                                ' The far end is whichever end of the record is not the unit's
                                ' hex. Its coordinates go into tMarker1 and ty, and tmarker2
                                ' becomes the 0-based facing toward it.
                                If AreaBridges(tloop).Data1(temp) = game.Data.UnitObj(TotalDist).X And AreaBridges(tloop).Data2(temp) = game.Data.UnitObj(TotalDist).Y Then
                                    tMarker1 = AreaBridges(tloop).Data3(temp)
                                    ty = AreaBridges(tloop).Data4(temp)
                                Else
                                    tMarker1 = AreaBridges(tloop).Data1(temp)
                                    ty = AreaBridges(tloop).Data2(temp)
                                End If
                                tmarker2 = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, 0, tMarker1, ty, 0) - 1
                                ' Blows only if a bridge exists on that side of the unit's hex and
                                ' rule variables 505 and 809 are both 0. OrderX and OrderY hold
                                ' the unit's hex during the call and are reset to -1 afterwards.
                                If tmarker2 >= 0 AndAlso game.Data.MapObj(0).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(tmarker2) = True AndAlso (game.Data.RuleVar(505) = 0 And game.Data.RuleVar(809) = 0) Then
                                    AddLog("BLOW BRIDGE ATTEMPT TOWARDS " & Str(tMarker1) & "," & Str(ty))
                                    game.ProcessingObj.BlowBridge(TotalDist, game.EditObj.OrderX, game.EditObj.OrderY, 0, tmarker2)
                                End If
                                game.EditObj.OrderX = -1
                                game.EditObj.OrderY = -1
                            End If
                        Next temp
                    End If
                End If
            Next TotalDist
        End If

    End Sub

    ''' <summary>
    ''' Returns the index of the first entry in tlist whose Data1 and Data2 equal the unit's current
    ''' X and Y, or -1 if there is none. An empty list, with Counter -1, returns -1.
    ''' </summary>
    Public Function GetSameCoordinateMarker(ByVal unr As Integer, ByVal tlist As SimpleList) As Integer
        Dim tloop As Integer
        For tloop = 0 To tlist.Counter
            If (tlist.Weight(tloop) = 5 Or tlist.Data3(tloop) = -1) And tlist.Data1(tloop) = game.Data.UnitObj(unr).X And tlist.Data2(tloop) = game.Data.UnitObj(unr).Y Then Return tloop
            If tlist.Data1(tloop) = game.Data.UnitObj(unr).X And tlist.Data2(tloop) = game.Data.UnitObj(unr).Y Then Return tloop
        Next tloop
        Return -1
    End Function

End Class
