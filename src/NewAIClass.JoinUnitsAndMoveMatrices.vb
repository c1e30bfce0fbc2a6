' Gathers the AI's own units for planned land, artillery and air attacks on a target hex,
' estimates the attack stack and power they can bring, and builds per-unit movement matrices for
' the current operational group (OpGroup) and for nearby enemy units. MakeMoveMatrix fills
' numbered slots (MoveMatrixUnit, MoveMatrix, MoveMatrixCameFrom) and writes each unit's slot into
' its TempSlot, resetting MoveMatrixUnitMarker to -1. The join and power methods depend on
' IsUnitPartOfMarker, which only matches a unit after its MoveMatrixUnitMarker entry holds an
' index into the marker list for its category. MakeEnemyMoveMatrix reads MoveMatrixCounter, so it
' relies on MakeMoveMatrix having run first; it then calls SetEnemyMatrixUnits to pick the enemy
' units that get slots. The power methods leave their chosen units in game.EditObj.TempUnitList.
Option Strict Off
Option Explicit On

Imports System.Math
Partial Public Class NewAIClass

    ''' <summary>
    ''' Checks the six hexes adjacent to (x,y) for non-HQ land units (TempCategory 1) of OpGroup
    ''' that have a move-matrix slot, have (x,y) as their marker target, are ready enough or have no
    ''' supply, and have enough AP to step onto the target. The result is a Coordinate used as a
    ''' pair of numbers: x is their summed stack points plus the stack already fighting on the hex
    ''' this turn, and y is the value from maxAttackStackPrognosis. The gathered units are left in
    ''' game.EditObj.TempUnitList.
    ''' </summary>
    Public Function GetRealLandAttackStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Coordinate
        Dim tempf As Single
        Dim Counter As Integer
        Dim tx, ty As Integer
        Dim newc As Coordinate
        Dim temp As Integer
        Dim tempattack As Integer
        Dim ttemp As UnitList
        Dim nap As Integer
        Dim tempattack2 As Integer
        ttemp = New UnitList
        tempattack = 0
        ttemp = New UnitList
        Counter = 1
        Do
            ' Counter runs 1 to 6, once for each neighbour direction; off-map neighbours are
            ' skipped.
            newc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Counter)
            If newc.onmap Then
                For ty = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(ty).PreDef = -1 Then
                        If game.Data.UnitObj(ty).X = newc.x And game.Data.UnitObj(ty).Y = newc.y Then
                            If game.Data.UnitObj(ty).TempSlot > -1 Then
                                If IsUnitPartOfMarker(ty, x, y) And Not game.Data.UnitObj(ty).IsHQ Then
                                    If game.Data.UnitObj(ty).AIGroup = OpGroup And game.Data.UnitObj(ty).TempCategory = 1 Then
                                        ' The regime's AIConservative value sets the readiness
                                        ' needed to join. RuleVar(813) equal to 0 or 2 forces it
                                        ' to 1.
                                        tempf = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then
                                            tempf = 1
                                        End If
                                        ' The readiness threshold is 70 * (1 + Min(1, tempf)) / 2.
                                        ' For example, tempf 1 or more gives 70, tempf 0.5 gives
                                        ' 52.5 and tempf 0 gives 35. A unit with SupplyIn 0 joins
                                        ' whatever its readiness.
                                        If game.HandyFunctionsObj.GetAverageRdn(ty) >= 70 * ((1 + Min(1, tempf)) / 2) Or game.Data.UnitObj(ty).SupplyIn = 0 Then
                                            ' The .x of MoveApCostPreview is the AP cost of moving
                                            ' from this neighbour into (x,y). The unit's lowest AP
                                            ' has to cover that cost.
                                            If game.HandyFunctionsObj.GetLowestAp(ty, False) >= game.HandyFunctionsObj.MoveApCostPreview(ty, newc.x, newc.y, newc.x, newc.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x Then
                                                ttemp.add(ty, -1, -1, -1)
                                                ' Counter - 1 passes the zero-based index of the
                                                ' neighbour the unit attacks from.
                                                tempattack2 = GetUnitPower(ty, True, x, y, Counter - 1, -1, False, 5.0F, False, False, False)
                                                temp += game.HandyFunctionsObj.GetUnitStackPts(ty)
                                                ' With adjustedforap, power is scaled by the share
                                                ' of the lowest AP left above ROLEARMOUR. A unit at
                                                ' or below ROLEARMOUR adds nothing, and a unit with
                                                ' AP equal to twice ROLEARMOUR adds half its power.
                                                If adjustedforap Then
                                                    nap = game.HandyFunctionsObj.GetLowestAp(ty, False)
                                                    If nap <= ROLEARMOUR Then
                                                        tempattack2 = 0
                                                    Else
                                                        tempattack2 = CInt(tempattack2 * ((nap - ROLEARMOUR) / nap))
                                                    End If
                                                End If
                                                tempattack += tempattack2
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            Counter += 1
        Loop Until Counter > 6
        ' The target hex and the gathered list stay on the shared game.EditObj after this method
        ' returns.
        game.EditObj.TargetX = x : game.EditObj.TargetY = y
        game.EditObj.TempUnitList = ttemp
        tempattack2 = game.HandyFunctionsObj.maxAttackStackPrognosis(False)
        ' Adds the stack points already committed against this hex in the current turn, so the
        ' returned x is the total stack on the target.
        temp += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
        ' onmap in the returned value is whatever the sixth neighbour lookup left there. Only x
        ' and y carry the result.
        newc.x = temp
        newc.y = tempattack2
        Return newc
    End Function
    ''' <summary>
    ''' Estimates artillery power against (x,y) from the planned positions (TempX/TempY) of units in
    ''' the move matrix, not their current positions. It looks at every hex one or two steps from
    ''' the target. Units that can art-attack the target and keep at least ROLEARMOUR AP after
    ''' moving are counted once each. The total is then reduced when the artillery stack limit in
    ''' RuleVar(834) is exceeded. The counted units are written to game.EditObj.TempUnitList.
    ''' </summary>
    Public Function GetPrognosedLandArtAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer
        Dim dp As Integer
        Dim tempc As Coordinate
        Dim dx, dy As Integer
        Dim tempc2 As Coordinate
        Dim Counter2 As Integer
        Dim Counter As Integer
        Dim tx As Integer
        Dim nap, cap As Integer
        Dim temp As Integer
        Dim tempattack As Integer
        Dim tt As UnitList
        Dim tempcl4 As Coordinate
        Dim tempint As Integer
        Dim tempattack2 As Integer
        tempcl4.onmap = True : tempcl4.x = x : tempcl4.y = y
        tt = New UnitList
        tempattack = 0
        ' ptempb is a shared per-unit flag array. It is cleared here so that a unit reached
        ' through several neighbour-of-neighbour paths is counted only once in this call.
        For tx = 0 To game.Data.UnitCounter
            ptempb(tx) = False
        Next
        Counter = 1
        Do
            tempc2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Counter)
            If tempc2.onmap Then
                Counter2 = 1
                Do
                    tempc = game.HandyFunctionsObj.HexNeighbour(tempc2.x, tempc2.y, 0, Counter2)
                    If tempc.onmap Then
                        For tx = 1 To Me.MoveMatrixCounter
                            tempint = MoveMatrixUnit(tx)
                            If tempint > -1 Then
                                ' A unit qualifies when it plans to stand either on the outer-ring
                                ' hex tempc or on the inner-ring hex tempc2.
                                If (game.Data.UnitObj(tempint).TempX = tempc.x And game.Data.UnitObj(tempint).TempY = tempc.y) Or (game.Data.UnitObj(tempint).TempX = tempc2.x And game.Data.UnitObj(tempint).TempY = tempc2.y) Then
                                    If Not ptempb(tempint) Then
                                        If IsUnitPartOfMarker(tempint, x, y) And game.Data.UnitObj(tempint).TempSlot > -1 And game.Data.UnitObj(tempint).TempCategory = 2 Then
                                            If game.Data.UnitObj(tempint).AIGroup = OpGroup And game.HandyFunctionsObj.CanDoArtAttack(tempint, tempcl4, True) Then
                                                If Not FullAp Then
                                                    ' Available AP is the lowest artillery AP at the
                                                    ' unit's maximum range, minus the move-matrix cost
                                                    ' for this unit's slot to reach tempc. For example,
                                                    ' 60 AP and a move cost of 25 leave cap at 35.
                                                    cap = game.HandyFunctionsObj.GetLowestlandartAp(tempint, game.HandyFunctionsObj.GetMaxArtRange(tempint, 0)) - MoveMatrix(game.Data.UnitObj(tempint).TempSlot, tempc.x, tempc.y)
                                                Else
                                                    ' With FullAp, the unit's SupplyConsume value is
                                                    ' used as its AP budget and movement cost is
                                                    ' ignored.
                                                    cap = game.Data.UnitObj(tempint).SupplyConsume
                                                End If
                                                nap = ROLEARMOUR
                                                If cap >= nap Then
                                                    tempattack2 = GetUnitPower(tempint, True, x, y, -1, -1, True, 5.0F, False, False, False)
                                                    ptempb(tempint) = True
                                                    If AdjustedForAp Then
                                                        ' The AP adjustment here treats cap as a percentage.
                                                        ' For example, cap 50 halves the power, and cap 100
                                                        ' keeps it whole.
                                                        tempattack2 = CInt(tempattack2 * (cap / 100))
                                                    End If
                                                    tempattack += tempattack2
                                                    tt.add(tempint, -1, -1, -1)
                                                    temp += game.HandyFunctionsObj.GetUnitartStackPts(tempint)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    Counter2 += 1
                Loop Until Counter2 > 6
            End If
            Counter += 1
        Loop Until Counter > 6
        dp = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        dp = CInt(dp / 2)
        ' When RuleVar(834) sets an artillery stack limit and the stack points here plus the
        ' artillery already fighting on the hex this turn exceed it, only 30% of the power is kept
        ' in full. The other 70% is scaled by limit / stack. For example, power 1000, limit 10 and
        ' stack 20 give 300 + 350 = 650.
        If tempattack > 0 And temp > 0 Then
            If game.Data.RuleVar(834) > 0 Then
                tempint = CInt(game.Data.RuleVar(834))
                temp += game.Data.MapObj(0).HexObj(x, y).BattleStackArt(game.Data.Turn)
                If temp > tempint Then
                    tempattack = CInt(0.3 * tempattack + 0.7 * tempattack * (tempint / temp))
                End If
            End If
        End If
        ' Replaces game.EditObj.TempUnitList with the units counted here.
        game.EditObj.TempUnitList = tt
        Return tempattack
    End Function

    ''' <summary>
    ''' Estimates artillery power against (x,Y) from the units' current X/Y positions, scanning
    ''' every unit for each hex in the second ring of neighbours. Each unit needs at least
    ''' ROLEARMOUR lowest AP and must be within distance 2 of the target. It applies the same
    ''' RuleVar(834) stack reduction as the prognosed version, and its units are left in
    ''' game.EditObj.TempUnitList.
    ''' </summary>
    Public Function GetRealLandArtAttackPowerPointsOn(ByVal x As Integer, ByVal Y As Integer, Optional ByVal adjustedforap As Boolean = False) As Integer
        Dim dp As Integer
        Dim tempc As Coordinate
        Dim tempc2 As Coordinate
        Dim Counter2 As Integer
        Dim Counter As Integer
        Dim tunit() As Boolean
        Dim ty, tx As Integer
        Dim nap, tempint3 As Integer
        Dim temp As Integer
        Dim tempattack As Integer
        Dim tt As UnitList
        Dim tempattack2 As Integer
        tt = New UnitList
        tempattack = 0
        ' tunit is a local per-unit flag array, sized to UnitCounter. It stops a unit seen from
        ' several inner-ring hexes from being counted twice.
        ReDim tunit(game.Data.UnitCounter)
        Counter = 1
        Do
            tempc2 = game.HandyFunctionsObj.HexNeighbour(x, Y, 0, Counter)
            If tempc2.onmap Then
                Counter2 = 1
                Do
                    tempc = game.HandyFunctionsObj.HexNeighbour(tempc2.x, tempc2.y, 0, Counter2)
                    If tempc.onmap Then
                        For ty = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(ty).PreDef = -1 Then
                                If game.Data.UnitObj(ty).X = tempc.x And game.Data.UnitObj(ty).Y = tempc.y Then
                                    If game.Data.UnitObj(ty).TempSlot > -1 Then
                                        If game.Data.UnitObj(ty).TempCategory = 2 Then
                                            If IsUnitPartOfMarker(ty, x, Y) Then
                                                If Not tunit(ty) Then
                                                    If game.Data.UnitObj(ty).AIGroup = OpGroup Then
                                                        nap = game.HandyFunctionsObj.GetLowestAp(ty, False)
                                                        tempint3 = ROLEARMOUR
                                                        If nap >= tempint3 And game.HandyFunctionsObj.Distance(x, Y, 0, tempc.x, tempc.y, 0, 9999) <= 2 Then
                                                            tunit(ty) = True
                                                            tempattack2 = GetUnitPower(ty, True, x, Y, -1, -1, True, 5.0F, False, False, False)
                                                            temp += game.HandyFunctionsObj.GetUnitartStackPts(ty)
                                                            If adjustedforap Then
                                                                ' The AP adjustment treats lowest AP as a percentage
                                                                ' of full power. For example, AP 80 keeps 80% of the
                                                                ' unit's power.
                                                                tempattack2 = CInt(tempattack2 * (nap / 100))
                                                            End If
                                                            tempattack += tempattack2
                                                            tt.add(ty, -1, -1, -1)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    Counter2 += 1
                Loop Until Counter2 > 6
            End If
            Counter += 1
        Loop Until Counter > 6
        dp = GetCurrentDefendingPowerPointsOn(x, Y, False, False, False)
        dp = CInt(dp / 2)
        If tempattack > 0 And temp > 0 Then
            If game.Data.RuleVar(834) > 0 Then
                tempint3 = CInt(game.Data.RuleVar(834))
                temp += game.Data.MapObj(0).HexObj(x, Y).BattleStackArt(game.Data.Turn)
                If temp > tempint3 Then
                    tempattack = CInt(0.3 * tempattack + 0.7 * tempattack * (tempint3 / temp))
                End If
            End If
        End If
        game.EditObj.TempUnitList = tt
        Return tempattack
    End Function
    ''' <summary>
    ''' Appends to the caller's list every land unit (TempCategory 1) of OpGroup next to (x,y) whose
    ''' marker targets (x,y) and whose lowest AP covers the cost of moving onto it. Unlike
    ''' GetRealLandAttackStackOn, it applies no readiness or HQ filter.
    ''' </summary>
    Public Function JoinUnitsInLandAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim tempc As Coordinate
        Dim Counter As Integer
        Dim ty As Integer
        Dim temp As Integer
        Counter = 1
        Do
            tempc = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Counter)
            If tempc.onmap Then
                For ty = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(ty).PreDef = -1 Then
                        If game.Data.UnitObj(ty).X = tempc.x And game.Data.UnitObj(ty).Y = tempc.y Then
                            If IsUnitPartOfMarker(ty, x, y) Then
                                If game.Data.UnitObj(ty).TempSlot > -1 Then
                                    If game.Data.UnitObj(ty).AIGroup = OpGroup Then
                                        If game.Data.UnitObj(ty).TempCategory = 1 Then
                                            ' This is the same AP-versus-move-cost test as in
                                            ' GetRealLandAttackStackOn, so the two methods pick
                                            ' the same land units apart from the readiness and HQ
                                            ' conditions.
                                            If game.HandyFunctionsObj.GetLowestAp(ty, False) >= game.HandyFunctionsObj.MoveApCostPreview(ty, tempc.x, tempc.y, tempc.x, tempc.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x Then
                                                TempUnitList.add(ty, -1, -1, -1)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            Counter += 1
        Loop Until Counter > 6
        ' temp is never assigned, so the return value is 0. The result is the list passed ByRef.
        Return temp
    End Function

    ''' <summary>
    ''' Appends to the caller's list the artillery units (TempCategory 2) of OpGroup standing one or
    ''' two hexes out that target (x,y). Each needs at least ROLEARMOUR lowest AP, and the
    ''' inner-ring hex it was reached through must be within distance 2 of the target. Returns 0;
    ''' the result is the ByRef list.
    ''' </summary>
    Public Function JoinUnitsArtilleryAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim tempc As Coordinate
        Dim Counter As Integer
        Dim tempc2 As Coordinate
        Dim Counter2 As Integer
        Dim ty As Integer
        Dim temp As Integer
        Counter = 1
        Do
            tempc2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, Counter)
            If tempc2.onmap Then
                Counter2 = 1
                Do
                    tempc = game.HandyFunctionsObj.HexNeighbour(tempc2.x, tempc2.y, 0, Counter2)
                    If tempc.onmap Then
                        For ty = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(ty).PreDef = -1 Then
                                If game.Data.UnitObj(ty).X = tempc.x And game.Data.UnitObj(ty).Y = tempc.y Then
                                    If IsUnitPartOfMarker(ty, x, y) Then
                                        If game.Data.UnitObj(ty).TempSlot > -1 Then
                                            If game.Data.UnitObj(ty).AIGroup = OpGroup Then
                                                If game.Data.UnitObj(ty).TempCategory = 2 Then
                                                    If game.HandyFunctionsObj.GetLowestAp(ty, False) >= ROLEARMOUR And game.HandyFunctionsObj.Distance(tempc2.x, tempc2.y, 0, x, y, 0, 9999) <= 2 Then
                                                        ' The same unit can be reached through several
                                                        ' inner-ring hexes, so CheckIfPresent keeps each
                                                        ' unit in the list once.
                                                        If Not TempUnitList.CheckIfPresent(ty) Then
                                                            TempUnitList.add(ty, -1, -1, -1)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    Counter2 += 1
                Loop Until Counter2 > 6
            End If
            Counter += 1
        Loop Until Counter > 6
        Return temp
    End Function
    ''' <summary>
    ''' Appends to the caller's list every air unit (TempCategory 3) of OpGroup targeting (x,y),
    ''' wherever it stands, if its lowest air AP covers the distance to the target times its slowest
    ''' air speed. For example, distance 4 at speed 10 needs 40 AP. Returns 0; the result is the
    ''' ByRef list.
    ''' </summary>
    Public Function JoinUnitsAirAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim ty As Integer
        Dim temp As Integer
        For ty = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ty).PreDef = -1 Then
                If IsUnitPartOfMarker(ty, x, y) Then
                    If game.Data.UnitObj(ty).TempSlot > -1 Then
                        If game.Data.UnitObj(ty).AIGroup = OpGroup Then
                            If game.Data.UnitObj(ty).TempCategory = 3 Then
                                If game.HandyFunctionsObj.GetLowestAirAp(ty) >= game.HandyFunctionsObj.Distance(game.Data.UnitObj(ty).X, game.Data.UnitObj(ty).Y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(ty) Then
                                    If Not TempUnitList.CheckIfPresent(ty) Then
                                        TempUnitList.add(ty, -1, -1, -1)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return temp
    End Function
    ''' <summary>
    ''' Tells whether unit unr, through its move-matrix slot, is assigned to a marker whose
    ''' Data3/Data4 coordinate equals (x,y). The marker list used depends on TempCategory: 1 uses
    ''' MarkerList, 2 and 5 use ArtMarkerList, 3 uses AirMarkerList, and 4 uses EngineerMarkerList,
    ''' or MarkerList when the engineer list has no entries.
    ''' </summary>
    Public Function IsUnitPartOfMarker(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim tx As Integer
        ' Units of any regime other than the one whose turn it is never match.
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return False
        For tx = 1 To MoveMatrixCounter
            If MoveMatrixUnit(tx) = unr Then
                If MoveMatrixUnitMarker(tx) > -1 Then
                    If game.Data.UnitObj(unr).TempCategory = 1 Then
                        ' A marker index past the end of the category's list ends the search with
                        ' False rather than reading out of range.
                        If MoveMatrixUnitMarker(tx) > MarkerList.Counter Then Return False
                        If MarkerList.Data3(MoveMatrixUnitMarker(tx)) = x Then
                            If MarkerList.Data4(MoveMatrixUnitMarker(tx)) = y Then Return True
                        End If
                    ElseIf game.Data.UnitObj(unr).TempCategory = 2 Or game.Data.UnitObj(unr).TempCategory = 5 Then
                        If MoveMatrixUnitMarker(tx) > ArtMarkerList.Counter Then Return False
                        If ArtMarkerList.Data3(MoveMatrixUnitMarker(tx)) = x Then
                            If ArtMarkerList.Data4(MoveMatrixUnitMarker(tx)) = y Then Return True
                        End If
                    ElseIf game.Data.UnitObj(unr).TempCategory = 3 Then
                        If MoveMatrixUnitMarker(tx) > AirMarkerList.Counter Then Return False
                        If AirMarkerList.Data3(MoveMatrixUnitMarker(tx)) = x Then
                            If AirMarkerList.Data4(MoveMatrixUnitMarker(tx)) = y Then Return True
                        End If
                    ElseIf game.Data.UnitObj(unr).TempCategory = 4 Then
                        ' Engineers fall back to the land marker list when
                        ' EngineerMarkerList.Counter is -1, matching the same choice in
                        ' MarkerHasCoord.
                        If EngineerMarkerList.Counter > -1 Then
                            If MoveMatrixUnitMarker(tx) > EngineerMarkerList.Counter Then Return False
                            If EngineerMarkerList.Data3(MoveMatrixUnitMarker(tx)) = x Then
                                If EngineerMarkerList.Data4(MoveMatrixUnitMarker(tx)) = y Then Return True
                            End If
                        Else
                            If MoveMatrixUnitMarker(tx) > MarkerList.Counter Then Return False
                            If MarkerList.Data3(MoveMatrixUnitMarker(tx)) = x Then
                                If MarkerList.Data4(MoveMatrixUnitMarker(tx)) = y Then Return True
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the Data1/Data2 coordinate of the marker assigned to move-matrix slot `slot`,
    ''' picking the marker list by the unit's TempCategory in the same way as IsUnitPartOfMarker.
    ''' onmap is False when slot is -1, when no marker is assigned, or when the category is not 1 to
    ''' 5.
    ''' </summary>
    Public Function MarkerHasCoord(ByVal slot As Integer) As Coordinate
        Dim tempc As Coordinate
        Dim tunit As Integer
        tempc.onmap = False
        ' Slot -1 is the value a unit's TempSlot holds when it has no slot, so it is handled
        ' before MoveMatrixUnit is indexed.
        If slot = -1 Then Return tempc
        tunit = MoveMatrixUnit(slot)
        If MoveMatrixUnitMarker(slot) > -1 Then
            If game.Data.UnitObj(tunit).TempCategory = 1 Then
                tempc.x = MarkerList.Data1(MoveMatrixUnitMarker(slot))
                tempc.y = MarkerList.Data2(MoveMatrixUnitMarker(slot))
                tempc.onmap = True
                Return tempc
            ElseIf game.Data.UnitObj(tunit).TempCategory = 2 Or game.Data.UnitObj(tunit).TempCategory = 5 Then
                tempc.x = ArtMarkerList.Data1(MoveMatrixUnitMarker(slot))
                tempc.y = ArtMarkerList.Data2(MoveMatrixUnitMarker(slot))
                tempc.onmap = True
                Return tempc
            ElseIf game.Data.UnitObj(tunit).TempCategory = 3 Then
                tempc.x = AirMarkerList.Data1(MoveMatrixUnitMarker(slot))
                tempc.y = AirMarkerList.Data2(MoveMatrixUnitMarker(slot))
                tempc.onmap = True
                Return tempc
            ElseIf game.Data.UnitObj(tunit).TempCategory = 4 Then
                If EngineerMarkerList.Counter > -1 Then
                    tempc.x = EngineerMarkerList.Data1(MoveMatrixUnitMarker(slot))
                    tempc.y = EngineerMarkerList.Data2(MoveMatrixUnitMarker(slot))
                    tempc.onmap = True
                    Return tempc
                Else
                    tempc.x = MarkerList.Data1(MoveMatrixUnitMarker(slot))
                    tempc.y = MarkerList.Data2(MoveMatrixUnitMarker(slot))
                    tempc.onmap = True
                    Return tempc
                End If
            End If
        End If
        tempc.onmap = False
        Return tempc
    End Function
    ''' <summary>
    ''' Rebuilds the move matrix for all on-map OpGroup units of the current regime, storing each
    ''' unit's cost map and came-from map in a numbered slot starting at 1. The two flags filter on
    ''' units that have no attack order and stand inside their own defend area. With neither flag
    ''' set, every unit is included. OnlyOutside leaves such units out, and OnlyInside keeps only
    ''' them. With both flags set, no unit is included.
    ''' </summary>
    Public Sub MakeMoveMatrix(ByVal OnlyOutside As Boolean, ByVal OnlyInside As Boolean)
        Dim SlotCounter As Integer
        Dim tx As Integer
        Dim hx As Integer
        Dim ty As Integer
        Dim tunit() As Boolean
        Dim temp As Integer
        Dim tempbounds As Integer
        Dim tempc As Coordinate
        SlotCounter = 0
        ' Slots are limited by the array's upper bound. Units beyond it get no slot and no matrix.
        tempbounds = MoveMatrixUnit.GetUpperBound(0)
        MoveMatrixCounter = 0
        For tx = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tx).PreDef = -1 Then
                If game.Data.UnitObj(tx).AIGroup = OpGroup And game.Data.UnitObj(tx).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(tx).X > -1 Then
                        ' temp = 1 means the unit gets a slot. OnlyInside starts every unit
                        ' excluded, and only the defend-area test below can include it.
                        temp = 1
                        If OnlyInside Then temp = 0
                        ' A unit counts as inside its defend area when it has no attack area and
                        ' the narrow area matrix at its hex equals its defend area.
                        If game.Data.UnitObj(tx).AIAttack = -1 And game.Data.UnitObj(tx).AIDefend > -1 Then
                            If Me.AreaMatrixNarrow(game.Data.UnitObj(tx).X, game.Data.UnitObj(tx).Y) = game.Data.UnitObj(tx).AIDefend Then
                                temp = 0
                                If Not OnlyOutside Then temp = 1
                            End If
                        End If
                        If temp = 1 Then
                            If SlotCounter < tempbounds Then
                                SlotCounter += 1 : MoveMatrixCounter += 1
                                MoveMatrixUnit(SlotCounter) = tx
                                ' TempSlot links the unit back to its slot. IsUnitPartOfMarker,
                                ' the power estimates and MoveMatrix lookups all depend on it.
                                game.Data.UnitObj(tx).TempSlot = SlotCounter
                                MoveMatrixUnitMarker(SlotCounter) = -1
                                If game.Data.UnitObj(tx).IsHQ Then
                                    tx = tx
                                End If
                                ' Only strategic units get a nearby friendly road hex looked up.
                                ' The result is kept per slot in MoveMatrixCloseRoad.
                                If game.Data.UnitObj(tx).TempStrategic Then
                                    tempc = GetCloseFriendlyRoadHex(game.Data.UnitObj(tx).X, game.Data.UnitObj(tx).Y, 4, -1)
                                End If
                                MoveMatrixCloseRoad(SlotCounter) = tempc

                                ' The prediction writes into game.EditObj.TempValue(0) and
                                ' TempCameFrom(0), which the next prediction overwrites. That is
                                ' why the maps are copied into this unit's slot straight away.
                                game.HandyFunctionsObj.MakeMovePrediction3(tx, game.Data.UnitObj(tx).X, game.Data.UnitObj(tx).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing, Nothing)
                                For hx = 0 To game.Data.MapObj(0).MapWidth
                                    For ty = 0 To game.Data.MapObj(0).MapHeight
                                        ' MoveMatrix holds the predicted cost to each hex, and
                                        ' MoveMatrixCameFrom holds the previous hex on the path,
                                        ' field by field.
                                        MoveMatrix(SlotCounter, hx, ty) = game.EditObj.TempValue(0).Value(hx, ty)
                                        MoveMatrixCameFrom(SlotCounter, hx, ty).x = game.EditObj.TempCameFrom(0).Value(hx, ty).x
                                        MoveMatrixCameFrom(SlotCounter, hx, ty).y = game.EditObj.TempCameFrom(0).Value(hx, ty).y
                                        MoveMatrixCameFrom(SlotCounter, hx, ty).map = game.EditObj.TempCameFrom(0).Value(hx, ty).map
                                        MoveMatrixCameFrom(SlotCounter, hx, ty).onmap = game.EditObj.TempCameFrom(0).Value(hx, ty).onmap
                                        If game.EditObj.TempCameFrom(0).Value(hx, ty).onmap Then
                                            hx = hx
                                        End If
                                    Next
                                Next
                                ' Units with air subformations keep the raw prediction;
                                ' CompleteMoveMatrix is run only for the others.
                                If Not game.HandyFunctionsObj.HasUnitAirSF(tx, False, False, False) Then
                                    CompleteMoveMatrix(SlotCounter)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds movement matrices for enemy units near the AI group. First it clears the slot and
    ''' planned position of every unit not of the current regime. It then chooses a search depth and
    ''' lets SetEnemyMatrixUnits assign slots. Finally it runs two predictions per slotted enemy,
    ''' storing one in EnemyMatrix and the other in EnemyMatrix2, each with its came-from map.
    ''' </summary>
    Public Sub MakeEnemyMoveMatrix()
        Dim SlotCounter As Integer
        Dim tx As Integer
        Dim hx As Integer
        Dim ty, tz As Integer
        Dim temp As Integer
        SlotCounter = 0
        temp = EnemyMatrixUnit.GetUpperBound(0)
        EnemyMatrixCounter = 0
        ' Clearing TempSlot first matters because only enemy units given a new slot by
        ' SetEnemyMatrixUnits are processed below.
        For tx = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tx).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(tx).Regime) <> GetGameDataTurn() Then
                    game.Data.UnitObj(tx).TempSlot = -1
                    game.Data.UnitObj(tx).TempX = -1
                    game.Data.UnitObj(tx).TempY = -1
                End If
            End If
        Next
        ' Depends on MoveMatrixCounter from the latest MakeMoveMatrix. A group of type 5 or above
        ' with at most one slotted unit searches to depth 4.
        If GroupType(OpGroup) >= 5 And MoveMatrixCounter <= 1 Then
            SetEnemyMatrixUnits(4)
        Else
            ' Otherwise the regime's ProdBonus picks the depth: 250 or more passes
            ' ROLETRANSPORTER, 100 or more passes ROLEARMOUR, and anything lower passes 8.
            If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
                SetEnemyMatrixUnits(ROLETRANSPORTER)
            ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
                SetEnemyMatrixUnits(ROLEARMOUR)
            Else
                SetEnemyMatrixUnits(8)
            End If
        End If
        For tx = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tx).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(tx).Regime) <> GetGameDataTurn() Then
                    If game.Data.UnitObj(tx).TempSlot > -1 Then
                        SlotCounter = game.Data.UnitObj(tx).TempSlot
                        For ty = 0 To game.Data.UnitObj(tx).SFCount
                            ' Sets the stored AP of every subformation of this enemy unit to 0
                            ' before predicting. This changes live game data, not a copy.
                            game.Data.SFObj(game.Data.UnitObj(tx).SFList(ty)).Ap = 0
                        Next


                        ' The prediction is passed the smaller of the unit's SupplyConsume and
                        ' average readiness. Its maps are then copied into the enemy slot.
                        game.HandyFunctionsObj.MakeMovePrediction3(tx, game.Data.UnitObj(tx).X, game.Data.UnitObj(tx).Y, 0, True, False, False, False, True, Min(game.Data.UnitObj(tx).SupplyConsume, game.HandyFunctionsObj.GetAverageRdn(tx)), False, False, False, False, False, False, False, 999999, 0, Nothing, 9999, Nothing, Nothing)


                        For hx = 0 To game.Data.MapObj(0).MapWidth
                            For ty = 0 To game.Data.MapObj(0).MapHeight
                                EnemyMatrix(SlotCounter, hx, ty) = game.EditObj.TempValue(0).Value(hx, ty)
                                EnemyMatrixCameFrom(SlotCounter, hx, ty).x = game.EditObj.TempCameFrom(0).Value(hx, ty).x
                                EnemyMatrixCameFrom(SlotCounter, hx, ty).y = game.EditObj.TempCameFrom(0).Value(hx, ty).y
                                EnemyMatrixCameFrom(SlotCounter, hx, ty).map = game.EditObj.TempCameFrom(0).Value(hx, ty).map
                                EnemyMatrixCameFrom(SlotCounter, hx, ty).onmap = game.EditObj.TempCameFrom(0).Value(hx, ty).onmap
                            Next
                        Next
                        ' CompleteEnemyMoveMatrix is applied to the first matrix only.
                        ' EnemyMatrix2 keeps the raw output of the second prediction.
                        CompleteEnemyMoveMatrix(SlotCounter)
                        ' The second prediction differs from the first only in passing
                        ' ROLESTRATEGICBOMBER in place of 0.
                        game.HandyFunctionsObj.MakeMovePrediction3(tx, game.Data.UnitObj(tx).X, game.Data.UnitObj(tx).Y, 0, True, False, False, False, True, Min(game.Data.UnitObj(tx).SupplyConsume, game.HandyFunctionsObj.GetAverageRdn(tx)), False, False, False, False, False, False, False, 999999, ROLESTRATEGICBOMBER, Nothing, 9999, Nothing, Nothing)
                        For hx = 0 To game.Data.MapObj(0).MapWidth
                            For ty = 0 To game.Data.MapObj(0).MapHeight
                                EnemyMatrix2(SlotCounter, hx, ty) = game.EditObj.TempValue(0).Value(hx, ty)
                                EnemyMatrix2CameFrom(SlotCounter, hx, ty).x = game.EditObj.TempCameFrom(0).Value(hx, ty).x
                                EnemyMatrix2CameFrom(SlotCounter, hx, ty).y = game.EditObj.TempCameFrom(0).Value(hx, ty).y
                                EnemyMatrix2CameFrom(SlotCounter, hx, ty).map = game.EditObj.TempCameFrom(0).Value(hx, ty).map
                                EnemyMatrix2CameFrom(SlotCounter, hx, ty).onmap = game.EditObj.TempCameFrom(0).Value(hx, ty).onmap
                            Next
                        Next
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Gives enemy-matrix slots to non-air units of other regimes standing near the AI group.
    ''' DistMap is flooded outward in hex steps from seed hexes. The seeds are OpGroup units that
    ''' are HQs or stand where tArea is positive, plus the centres of the group HQ's defend and
    ''' fallback areas. Returns True at once, with no enemy slotted, when the group has no HQ.
    ''' Otherwise tempb is never set, so the result is False.
    ''' </summary>
    Public Function SetEnemyMatrixUnits(ByVal dist As Integer) As Boolean
        Dim tempbounds As Integer
        Dim tx, ty, tz As Integer
        Dim tic() As Integer
        Dim tcounter As Integer
        Dim tcounter2 As Integer
        Dim tempdist As Integer
        Dim tempb As Boolean
        Dim tempt, tc As Coordinate
        Dim tempresult As Integer
        Dim YtoGive As Integer
        Dim tempnap As Integer
        Dim enemygroup As Integer
        Dim hqnr As Integer
        Dim DistMap(,) As Integer
        ' DistMap holds -1 for hexes not yet reached, and otherwise the number of steps from the
        ' nearest seed.
        ReDim DistMap(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tic(99)
        tempbounds = EnemyMatrixUnit.GetUpperBound(0)
        For tx = 0 To game.Data.MapObj(0).MapWidth
            For ty = 0 To game.Data.MapObj(0).MapHeight
                DistMap(tx, ty) = -1
            Next
        Next
        For tx = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tx).PreDef = -1 And game.Data.UnitObj(tx).X > -1 Then
                If GetRegime(game.Data.UnitObj(tx).Regime) = GetGameDataTurn Then
                    If game.Data.UnitObj(tx).AIGroup = OpGroup And (game.Data.UnitObj(tx).IsHQ Or tArea(game.Data.UnitObj(tx).X, game.Data.UnitObj(tx).Y) > 0) Then DistMap(game.Data.UnitObj(tx).X, game.Data.UnitObj(tx).Y) = 0
                End If
            End If
        Next
        hqnr = GetGroupHQ(OpGroup)
        If hqnr = -1 Then Return True
        ' The HQ's defend and fallback area centres are seeds even when no unit stands there.
        If game.Data.UnitObj(hqnr).AIDefend > -1 Then
            DistMap(Me.AreaCenter(game.Data.UnitObj(hqnr).AIDefend).x, Me.AreaCenter(game.Data.UnitObj(hqnr).AIDefend).y) = 0
        End If
        If game.Data.UnitObj(hqnr).AIFallback > -1 Then
            DistMap(Me.AreaCenter(game.Data.UnitObj(hqnr).AIFallback).x, Me.AreaCenter(game.Data.UnitObj(hqnr).AIFallback).y) = 0
        End If
        ' tcounter is set to 1 whenever a pass reaches a new hex. The loop therefore stops one
        ' pass after a pass adds nothing, or once tempdist reaches dist. Steps are labelled up to
        ' dist + 1; for example, dist 4 runs passes 0 to 4 and labels up to 5.
        tcounter = 1
        tempdist = -1
        Do While tcounter >= 0 And tempdist < dist
            tcounter -= 1
            tempdist += 1
            For tx = 0 To game.Data.MapObj(0).MapWidth
                For ty = 0 To game.Data.MapObj(0).MapHeight
                    If DistMap(tx, ty) = tempdist Then
                        For tz = 1 To 6
                            tc = game.HandyFunctionsObj.HexNeighbour(tx, ty, 0, tz)
                            If tc.onmap Then
                                If DistMap(tc.x, tc.y) = -1 Then
                                    ' Both branches give tempdist + 1, so a road on the hexside
                                    ' does not change the step count.
                                    If game.Data.MapObj(0).HexObj(tx, ty).RoadType(tz - 1) > -1 Then
                                        DistMap(tc.x, tc.y) = tempdist + 1
                                    Else
                                        DistMap(tc.x, tc.y) = tempdist + 1
                                    End If
                                    tcounter = 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop
        For tx = 0 To game.Data.MapObj(0).MapWidth
            For ty = 0 To game.Data.MapObj(0).MapHeight
                ' Only hexes with a positive distance are searched, so enemies on a seed hex get
                ' no slot.
                If DistMap(tx, ty) > 0 Then
                    For tz = 0 To game.Data.MapObj(0).HexObj(tx, ty).UnitCounter
                        tcounter2 = game.Data.MapObj(0).HexObj(tx, ty).UnitList(tz)
                        ' Units of other regimes with air subformations are left out, as are any
                        ' units once the slot array is full.
                        If Not GetRegime(game.Data.UnitObj(tcounter2).Regime) = GetGameDataTurn And Not game.HandyFunctionsObj.HasUnitAirSF(tcounter2, False, False, False) Then
                            If EnemyMatrixCounter < tempbounds Then
                                If game.Data.UnitObj(tcounter2).TempType > -1 Then
                                    ' Virtual units get a temporary movement type before their
                                    ' move cost is read.
                                    If game.Data.UnitObj(tcounter2).IsVirtual Then MakeTempMovementType(tcounter2)
                                    ' tempnap is the move cost, for the unit's movement type, of
                                    ' the landscape type whose index is RuleVar(38).
                                    tempnap = game.Data.LandscapeTypeObj(CInt(game.Data.RuleVar(38))).MoveCost(game.Data.SFTypeObj(game.Data.UnitObj(tcounter2).TempType).MoveType)
                                    ' The allowed distance is 60 + dist * 5 / tempnap. For
                                    ' example, dist 8 and tempnap 2 give 80. With a positive
                                    ' tempnap it is never below 60.
                                    YtoGive = CInt(60 + (dist * 5) / tempnap)
                                    If DistMap(tx, ty) <= YtoGive Then
                                        EnemyMatrixCounter += 1
                                        EnemyMatrixUnit(EnemyMatrixCounter) = tcounter2
                                        game.Data.UnitObj(tcounter2).TempSlot = EnemyMatrixCounter
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
        Return tempb
    End Function

End Class
