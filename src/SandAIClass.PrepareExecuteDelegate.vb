' Rebuilds the sand-area plan for the regime whose turn it is and turns it into fronts on
' game.DC2AIObj. PrepareExecuteDelegate classifies every hex by owner and derives frontier,
' barrier and supply matrices from that. It prunes dead and duplicated units from the areas, then
' traces routes from every area objective and collects expansion hexes. For each top-level area it
' carves objective zones, sends engineers to bridges, scores units against the zones and splits
' them off as new subfront areas inside a clone of sandState, which is stored as subFrontState.
' From that clone it builds frontMatrix, one AIFront per area in a freshly created masterPlan
' (plus engineer, escape and reserve fronts), and rebuilds the supply and distance matrices the
' fronts read.
Imports System.Math

Imports Newtonsoft.Json
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Runtime.Serialization.Formatters.Binary



Partial Public Class SandAIClass
    Implements ISerializable


    ''' <summary>
    ''' setReadyForExecute selects the execution pass. Only then is didRun set, higherHQassignments
    ''' called, debug screenshots taken and units standing away from their area split into escape or
    ''' reserve fronts, and the log is written under the EXEC name instead of Prep. Both kinds of
    ''' call rebuild masterPlan, subFrontState, frontMatrix and the supply matrices, so each call
    ''' starts over from the sandState it finds and does not build on the fronts of an earlier call.
    ''' </summary>
    Public Sub PrepareExecuteDelegate(ByVal setReadyForExecute As Boolean)
        Dim hq As Integer = 1

        Dim executeLive As Boolean = True
        If setReadyForExecute = True Then
            ' Set only by execution passes; a preparation pass leaves didRun as it was.
            didRun = True
        End If

        '***  Pg 2: declares - resets and pre-necessary actions
        '****************************************************************************************************
        If setReadyForExecute = False And executeLive = False Then
            If setReadyForExecute = False Then
                Me.subFrontState = Me.sandState.Clone
            End If
            Exit Sub
        End If

        ' Debug snapshot of the area layout as it stands before any pruning or splitting, taken
        ' only on execution passes.
        If debug = True And setReadyForExecute = True Then
            ai.Screenshot("Sand_Setup_State_AreaMatrix2", Me.sandState.sandAreaMatrix.Value, True, 0, 0)
        End If
        ' Init is called before map.MapWidth, map.MapHeight and the other map values are read
        ' below.
        Init()

        '***  Pg 3: Make variables
        '****************************************************************************************************

        Dim mapWidth As Integer = map.MapWidth
        ' Every scan below runs from 0 to mapWidth and from 0 to mapHeight inclusive, so both
        ' values serve as the highest valid index, not as a count.
        Dim mapHeight As Integer = map.MapHeight
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim d As Integer
        Dim k As Integer
        Dim unr As Integer
        Dim objNr As Integer
        Dim listNr As Integer
        Dim listNr2 As Integer
        Dim listNr3 As Integer
        Dim coor As Coordinate
        ' reSubId stays 0 until the front-building loop near the end reuses it for each unit's
        ' sub-part. Engineer fronts created during the subfront split therefore get IDs with a
        ' sub-part offset of 0.
        Dim reSubId As Integer = 0
        Dim oldState As SandStateClass


        If setReadyForExecute = True Then
            ' Called only on execution passes, and before oldState is taken from sandState below.
            Me.higherHQassignments()
        End If


        ' oldState first refers to sandState for the dead-unit pruning below; the subfront step
        ' later replaces it with sandState.Clone, and every matrix, subfront and front built after
        ' that reads from the clone.
        oldState = sandState


        '***  Pg 4: make temporary variables with certain beneeded data
        '****************************************************************************************************
        Dim friendlyMatrix As New AIMatrix(ai)
        ' friendlyMatrix codes each hex: 1 for the current regime, 2 for a regime whose RegimeRel
        ' to the current one is 0, and 0 for any other regime and for hexes with no owner (Regime
        ' -1). Every later test for hostile ground reads the value 2, so a regime at relation 0 is
        ' treated as the enemy throughout this method.
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If map.HexObj(x, y).Regime = data.Turn Then
                    friendlyMatrix.Value(x, y) = 1
                Else
                    If map.HexObj(x, y).Regime > -1 Then
                        If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                            friendlyMatrix.Value(x, y) = 2
                        Else
                            friendlyMatrix.Value(x, y) = 0
                        End If
                    Else
                        friendlyMatrix.Value(x, y) = 0
                    End If
                End If
            Next
        Next

        '***  Pg 5: get 2nd tier map data
        '****************************************************************************************************

        '***  Pg 5B: get occupied/empty areas - Matrix
        '******************************

        'Marks all terhexes (yes only the ones on the edge) of the sandArea
        'Use this for frontline expansion: only the outer terhexes that touch non-sandAreaHexes will be considered for expansion: all others are 'closed'

        Dim outerAreaFrontier As New AIMatrix(ai)
        ' A hex is marked as frontier only if it is friendly, belongs to some area in oldState
        ' (value above 0), and at least one of its six on-map neighbours is hostile (2) or lies
        ' outside every area (below 1). Off-map neighbours count for neither, so a map edge alone
        ' does not make a frontier. A friendly area hex next to unassigned friendly ground is
        ' marked even when no enemy is near.
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If friendlyMatrix.Value(x, y) = 1 And oldState.sandAreaMatrix.Value(x, y) > 0 Then
                    Dim isFrontHex As Integer = 0
                    d = 1
                    Do
                        ' Directions are numbered 1 to 6; onmap False means the neighbour lies off
                        ' the map and is skipped.
                        coor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                        If coor.onmap = True Then

                            If friendlyMatrix.Value(coor.x, coor.y) = 2 Then
                                isFrontHex = 1
                            ElseIf oldState.sandAreaMatrix.Value(coor.x, coor.y) < 1 Then
                                isFrontHex = 1
                            End If
                        End If
                        d = d + 1
                    Loop Until d = 6 + 1
                    If isFrontHex = 1 Then
                        outerAreaFrontier.Value(x, y) = 1
                    End If
                End If
            Next
        Next

        Dim tnr As Integer
        ' UnitCounter is used as the last valid unit index, since the loop below runs from 0 up to
        ' it inclusive.
        Dim unitCounter As Integer = game.Data.UnitCounter

        '***  Pg 5C: get occupied/empty areas - Matrix
        '******************************
        Dim tempEnemyMatrix As New AIMatrix(ai)
        ' Sums, per hex, a blended power of every unit not belonging to the current regime that
        ' has PreDef -1, a Historical index and an X position of 0 or more. Units of non-hostile
        ' foreign regimes are included as well as enemies.
        For tnr = 0 To unitCounter
            If game.Data.UnitObj(tnr).Regime <> game.Data.Turn Then
                If game.Data.UnitObj(tnr).PreDef = -1 And game.Data.UnitObj(tnr).Historical > -1 And game.Data.UnitObj(tnr).X > -1 Then
                    ' The blend is 66% of TempUnitPower plus 33% of TempUnitPowerAbs, each rounded
                    ' on its own. Example: TempUnitPower 100 and TempUnitPowerAbs 300 add 66 + 99
                    ' = 165; two such units on one hex give 330.
                    tempEnemyMatrix.Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) += CInt(game.Data.UnitObj(tnr).TempUnitPower * 0.66)
                    tempEnemyMatrix.Value(game.Data.UnitObj(tnr).X, game.Data.UnitObj(tnr).Y) += CInt(game.Data.UnitObj(tnr).TempUnitPowerAbs * 0.33)
                End If
            End If
        Next
        ' unitMatrix keeps a copy of this power map; it later seeds the smoothed enemy-pressure
        ' matrix used to value objective zones, while tempEnemyMatrix itself is read when choosing
        ' the hex the parent area keeps.
        Dim unitMatrix As AIMatrix = tempEnemyMatrix.Clone

        '***  Pg 5E: get occupied/empty areas - Matrix
        '******************************
        Dim enemyBarrierMatrix As AIMatrix = friendlyMatrix.Clone
        ' The two barrier matrices come from the same three calls and differ only in the mask
        ' value given to RemoveValuesByMask (2 here, 1 for friendlyBarrierMatrix). Later code
        ' reads their values as small step counts: enemyBarrierMatrix under 4 decides which enemy
        ' units count toward a front's enemyPower and above 9 shrinks an objective hex's value
        ' quadratically; friendlyBarrierMatrix at 1, 2 or 3 raises a unit's distance score, and
        ' under 10 bounds an area's box.
        enemyBarrierMatrix.RemoveValuesByMask(friendlyMatrix, 2, -1)
        enemyBarrierMatrix.SetAllValuesHigherThenXTo(0, 1)
        enemyBarrierMatrix.ExpandAndAddValueForAnyRegime(199, False, 9999, False)
        Dim friendlyBarrierMatrix As AIMatrix = friendlyMatrix.Clone
        friendlyBarrierMatrix.RemoveValuesByMask(friendlyMatrix, 1, -1)
        friendlyBarrierMatrix.SetAllValuesHigherThenXTo(0, 1)
        friendlyBarrierMatrix.ExpandAndAddValueForAnyRegime(199, False, 9999, False)

        '***  Pg 6: reset temporary variables
        '****************************************************************************************************
        game.DC2AIObj.CustomCalls = New CustomDC2AICalls(game.DC2AIObj)
        ' Custom calls, variables and temporaries on game.DC2AIObj are reset before any supply
        ' matrix or front is built on it. masterPlan is replaced by a new AIFrontList, so every
        ' AddFront later in this call lands in an empty plan.
        game.DC2AIObj.SetVars()
        game.DC2AIObj.SetTemp()

        game.DC2AIObj.masterPlan = New AIFrontList(game.DC2AIObj)

        '***  Pg 6B: clear AI log
        '********************************************************************************************
        ai.ClearLog()
        ' The log is cleared here and written out near the end under a name chosen by
        ' setReadyForExecute, then cleared again.
        ai.AddLog("SAND_ExecuteDelegate")
        ai.AddLog("")

        '***  Pg 6C: get temporary supply matrices
        '********************************************************************************************
        game.DC2AIObj.MakeFriendlySupplyMatrix()
        ' Both supply matrices are built once here and once more at the end, after frontMatrix has
        ' been trimmed. The code in between compares their values only with the VAR_SUPPLY_25, 50
        ' and 75 PERCENT_RANGE thresholds; a value above the 25-percent range is the test used for
        ' pockets, escape fronts and the division bonus.
        game.DC2AIObj.MakeEnemySupplyMatrix()

        '***  Pg 6D: get special temporary supply matrices (ugly thing)
        '********************************************************************************************
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                ' Zero entries are lifted to 1 first, so that after this loop 0 is free to serve
                ' as a marker in the steps that follow.
                If game.DC2AIObj.enemySupplyMatrix.Value(x, y) = 0 Then
                    game.DC2AIObj.enemySupplyMatrix.Value(x, y) = 1
                End If
            Next
        Next
        ' unitSupplyMatrix is copied before the marker edits below, so it keeps the enemy supply
        ' values as they stand after the lift; it is read later to split the enemy unit count of a
        ' new subfront into units beyond and within the 25-percent range.
        Dim unitSupplyMatrix As AIMatrix = game.DC2AIObj.enemySupplyMatrix.Clone
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                ' Friendly hexes that enemy supply does not reach (9999 or more) become 0. The
                ' route search below uses the resulting game.DC2AIObj.enemySupplyMatrix when an
                ' objective is already friendly, and the expansion step uses it for hostile route
                ' hexes.
                If friendlyMatrix.Value(x, y) = 1 AndAlso game.DC2AIObj.enemySupplyMatrix.Value(x, y) >= 9999 Then
                    game.DC2AIObj.enemySupplyMatrix.Value(x, y) = 0
                End If
            Next
        Next
        ' After ExpandValueForAnyRegime(4, -1, False), every hex still holding the 0 marker is set
        ' to 9999 by the next call.
        game.DC2AIObj.enemySupplyMatrix.ExpandValueForAnyRegime(4, -1, False)
        game.DC2AIObj.enemySupplyMatrix.SetValueXToValueY(0, 9999)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If unitSupplyMatrix.Value(x, y) = 0 Then
                    game.DC2AIObj.enemySupplyMatrix.Value(x, y) = 0
                End If
            Next
        Next


        '***  Pg 9: remove dead units
        '************************************************************************************************************************************
        Dim areaCounter As Integer
        Dim area As SandAreaClass
        Dim otherArea As SandAreaClass
        Dim otherNr As Integer
        Dim prevNr As Integer
        Dim shiftNr As Integer
        Dim hisId As Integer
        Dim subID As Integer
        Dim readHistorical As Integer
        Dim unit As Integer
        Dim hisId2 As Integer
        Dim subId2 As Integer
        Dim readHistorical2 As Integer
        Dim unit2 As Integer
        ' Pruning visits every area in index order. For each entry it resolves the stored
        ' historical ID and sub-part to a unit; an entry that resolves to -1 is removed from its
        ' area. A live unit also makes this loop drop every earlier entry in the same area and
        ' every entry in the other areas that resolves to the same unit, so a unit listed by
        ' several areas is kept by the area visited first.
        For areaCounter = 0 To oldState.sandAreaCounter
            area = oldState.sandArea(areaCounter)
            For unr = area.unitCounter To 0 Step -1
                ' Removals during earlier iterations can shrink unitCounter below unr, so an index
                ' past the current end is skipped.
                If unr <= area.unitCounter Then
                    hisId = area.unitListHisID(unr)
                    subID = area.unitListHisSubPart(unr)
                    ' Entries are stored as historical ID plus sub-part; GetHistoricalUnitByID and
                    ' GetUnitByHistorical turn them into a unit index, and -1 from the second call
                    ' is treated as a dead unit.
                    readHistorical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                    unit = game.HandyFunctionsObj.GetUnitByHistorical(readHistorical, subID)
                    If unit = -1 Then
                        area.removeUnr(hisId, subID)
                    Else
                        For prevNr = unr - 1 To 0 Step -1
                            hisId2 = area.unitListHisID(prevNr)
                            subId2 = area.unitListHisSubPart(prevNr)
                            readHistorical2 = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId2)
                            unit2 = game.HandyFunctionsObj.GetUnitByHistorical(readHistorical2, subId2)
                            If unit = unit2 Then
                                ' Shifting every later entry down one slot and decrementing
                                ' unitCounter removes the duplicate while keeping the order of the
                                ' others; the old last slot keeps its values but now lies beyond
                                ' the counter.
                                For shiftNr = prevNr To area.unitCounter - 1
                                    area.unitListHisID(shiftNr) = area.unitListHisID(shiftNr + 1)
                                    area.unitListHisSubPart(shiftNr) = area.unitListHisSubPart(shiftNr + 1)
                                Next
                                area.unitCounter = area.unitCounter - 1
                            End If

                        Next
                        ' Units are matched across areas by resolved unit index, so two entries
                        ' with different stored IDs that resolve to the same unit still count as
                        ' duplicates.
                        For otherNr = 0 To oldState.sandAreaCounter
                            otherArea = oldState.sandArea(otherNr)
                            If otherArea.id <> area.id Then
                                For d = 0 To otherArea.unitCounter
                                    hisId2 = otherArea.unitListHisID(d)
                                    subId2 = otherArea.unitListHisSubPart(d)
                                    readHistorical2 = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId2)
                                    unit2 = game.HandyFunctionsObj.GetUnitByHistorical(readHistorical2, subId2)
                                    If unit2 = unit Then
                                        For shiftNr = d To otherArea.unitCounter - 1
                                            otherArea.unitListHisID(shiftNr) = otherArea.unitListHisID(shiftNr + 1)
                                            otherArea.unitListHisSubPart(shiftNr) = otherArea.unitListHisSubPart(shiftNr + 1)
                                        Next
                                        otherArea.unitCounter = otherArea.unitCounter - 1
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Next
        Next

        '***  Pg 10:
        '************************************************************************************************************************************
        If executeLive = True Or setReadyForExecute = True Then
            Dim unitNr As Integer
            For unitNr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unitNr).Regime = game.Data.Turn Then
                    game.Data.UnitObj(unitNr).sandAISubfront = -1
                End If
            Next

            ' From here on, subfront areas, moved objectives and unit-list changes go into
            ' oldState, which is copied into subFrontState once the split is done.
            oldState = sandState.Clone
            ' Running objective number across all areas and both passes of the hq loop; it tags
            ' each traced route in objectiveProjectedIdMatrix, so routes from different objectives
            ' carry different numbers.
            Dim sandAreaObjectiveCounter As Integer = 0
            ' objectiveMatrix holds the area id along traced routes (0 elsewhere);
            ' objectiveProjectedX and objectiveProjectedY hold, for every route hex, the objective
            ' hex that route leads to; objectiveProjectedIdMatrix holds the route's running
            ' number.
            Dim objectiveMatrix As New AIMatrix(ai)
            Dim objectiveProjectedIdMatrix As New AIMatrix(ai)
            Dim objectiveProjectedX As New AIMatrix(ai)
            Dim objectiveProjectedY As New AIMatrix(ai)
            Dim sandArea As SandAreaClass
            Dim objectiveSet As Boolean
            Dim objX As Integer
            Dim objY As Integer
            Dim lowestHex As Coordinate
            Dim lowestNeighbour As Coordinate
            Dim nextCoor As Coordinate

            ' Route tracing runs twice over all areas. Hexes stamped into objectiveMatrix by
            ' earlier routes, from either pass, are closed in every new cost matrix, and
            ' objectives in the second pass get new running numbers.
            For hq = 1 To 2

                For n = 0 To oldState.sandAreaCounter
                    sandArea = oldState.sandArea(n)

                    '***  Pg 11E: make special front temporary objective matrix
                    '****************************************************************************
                    Dim objectiveRoutesMatrix As New AIMatrix(ai)

                    ' Step costs for this area's route search: 0 (closed) outside the area; 1 for
                    ' friendly frontier hexes within the 50-percent friendly supply range; 2 for
                    ' friendly interior hexes within it, for friendly frontier hexes beyond it and
                    ' for area hexes that are not friendly; 3 for friendly interior hexes beyond
                    ' it.
                    For i = 0 To mapWidth
                        For j = 0 To mapHeight

                            If oldState.sandAreaMatrix.Value(i, j) <> sandArea.id Then
                                objectiveRoutesMatrix.Value(i, j) = 0
                            Else
                                If friendlyMatrix.Value(i, j) = 1 Then

                                    If game.DC2AIObj.friendlySupplyMatrix.Value(i, j) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                        If outerAreaFrontier.Value(i, j) = 1 Then
                                            objectiveRoutesMatrix.Value(i, j) = 1
                                        Else
                                            objectiveRoutesMatrix.Value(i, j) = 2
                                        End If
                                    Else
                                        If outerAreaFrontier.Value(i, j) = 1 Then
                                            objectiveRoutesMatrix.Value(i, j) = 2
                                        Else
                                            objectiveRoutesMatrix.Value(i, j) = 3
                                        End If
                                    End If
                                Else
                                    objectiveRoutesMatrix.Value(i, j) = 2
                                End If
                            End If
                            'hexes already on the route of another objective are closed
                            If objectiveMatrix.Value(i, j) > 0 Then
                                objectiveRoutesMatrix.Value(i, j) = 0
                            End If
                        Next
                    Next


                    '***  Pg 11E2: make special front temporary objectives (FOR 'ALL' OBJECTIVES !)
                    '****************************************************************
                    For objNr = 0 To oldState.sandArea(n).objectiveCounter
                        ' Each objective of the area gets its own search. objectiveSet records
                        ' whether the objective hex is already friendly; that flips the start hex
                        ' search to enemy-held hexes and to game.DC2AIObj.enemySupplyMatrix below.
                        sandAreaObjectiveCounter = sandAreaObjectiveCounter + 1
                        objX = oldState.sandArea(n).objective(objNr).x
                        objY = oldState.sandArea(n).objective(objNr).y
                        objectiveSet = False
                        If friendlyMatrix.Value(objX, objY) = 1 Then
                            objectiveSet = True
                        End If
                        Dim tempObjectiveMatrix As New AIMatrix(ai)
                        ' Only the objective hex starts at 0 and every other hex at 9999. The walk
                        ' further down follows strictly falling values of this matrix after the
                        ' expansion call, so it treats them as distances that reach 0 at the
                        ' objective.
                        tempObjectiveMatrix.SetAllValuesTo(9999)
                        tempObjectiveMatrix.Value(objX, objY) = 0
                        ' The objective's own route cost is forced to 1, so it stays open even
                        ' when it lies outside the area or on an earlier route.
                        objectiveRoutesMatrix.Value(objX, objY) = 1
                        ' The objective hex is stamped with its own projection first, so it
                        ' carries these values even if no route is traced to it.
                        objectiveProjectedIdMatrix.Value(objX, objY) = sandAreaObjectiveCounter
                        objectiveProjectedX.Value(objX, objY) = objX
                        objectiveProjectedY.Value(objX, objY) = objY

                        tempObjectiveMatrix.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed_WithMask(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, friendlyMatrix, 1, objectiveRoutesMatrix, True, True, True, 9999, 4, 5, 999, True)
                        Dim lowestValue As Integer = 9999
                        Dim searchType As Integer = 1
                        Dim supplyMatrix As AIMatrix = Nothing

                        'SearchType: owner of the hexes searched (1 = friendly, 2 = enemy)
                        If objectiveSet = False Then
                            searchType = 1
                        Else
                            searchType = 2
                        End If

                        If objectiveSet = False Then
                            ' friendlySupplyMatrix is used for a hostile or neutral objective and
                            ' the marker-edited enemySupplyMatrix for a friendly one, matching the
                            ' owner searched for.
                            supplyMatrix = game.DC2AIObj.friendlySupplyMatrix
                        Else
                            supplyMatrix = game.DC2AIObj.enemySupplyMatrix
                        End If
                        ' Picks the start hex of the route among hexes held by searchType: the
                        ' distance is scaled by 1 when the hex passes the 75-percent supply test,
                        ' by 2 for the 50-percent test and by 3 for the 25-percent test, and the
                        ' smallest scaled value over all tests and hexes wins. Example: a hex at
                        ' distance 4 passing only the 25-percent test scores 12 and loses to a hex
                        ' at distance 5 passing the 75-percent test, which scores 5. Hexes passing
                        ' none of the tests are never chosen.
                        For i = 0 To mapWidth
                            For j = 0 To mapHeight
                                If tempObjectiveMatrix.Value(i, j) < lowestValue AndAlso friendlyMatrix.Value(i, j) = searchType AndAlso supplyMatrix.Value(i, j) < ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                    lowestValue = tempObjectiveMatrix.Value(i, j)
                                    lowestHex.x = i
                                    lowestHex.y = j
                                End If
                                If 2 * tempObjectiveMatrix.Value(i, j) < lowestValue AndAlso friendlyMatrix.Value(i, j) = searchType AndAlso supplyMatrix.Value(i, j) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                    lowestValue = 2 * tempObjectiveMatrix.Value(i, j)
                                    lowestHex.x = i
                                    lowestHex.y = j
                                End If
                                If 3 * tempObjectiveMatrix.Value(i, j) < lowestValue AndAlso friendlyMatrix.Value(i, j) = searchType AndAlso supplyMatrix.Value(i, j) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    lowestValue = 3 * tempObjectiveMatrix.Value(i, j)
                                    lowestHex.x = i
                                    lowestHex.y = j
                                End If

                            Next
                        Next

                        Dim pathLength As Integer = 0
                        ' lowestValue stays 9999 when no hex qualified, and then nothing is traced
                        ' for this objective.
                        If lowestValue < 9999 Then
                            coor.onmap = True
                            coor.x = lowestHex.x
                            coor.y = lowestHex.y
                            ' Walks downhill from the start hex. Every hex visited is stamped with
                            ' the area id, the objective's coordinates and its running number, and
                            ' the next hex is the neighbour with the strictly lowest value.
                            Do Until coor.onmap = False
                                objectiveMatrix.Value(coor.x, coor.y) = sandArea.id
                                objectiveProjectedX.Value(coor.x, coor.y) = objX
                                objectiveProjectedY.Value(coor.x, coor.y) = objY
                                objectiveProjectedIdMatrix.Value(coor.x, coor.y) = sandAreaObjectiveCounter

                                ' The walk ends when no neighbour is lower than the current hex,
                                ' which happens at the objective (value 0) or at a local minimum;
                                ' lowestNeighbour.onmap then stays False and ends the Do.
                                Dim lowestStep As Integer = tempObjectiveMatrix.Value(coor.x, coor.y)
                                lowestNeighbour.onmap = False
                                For k = 1 To 6
                                    nextCoor = game.HandyFunctionsObj.HexNeighbour(coor.x, coor.y, 0, k)
                                    If nextCoor.onmap = True Then
                                        If tempObjectiveMatrix.Value(nextCoor.x, nextCoor.y) < lowestStep Then
                                            lowestStep = tempObjectiveMatrix.Value(nextCoor.x, nextCoor.y)
                                            lowestNeighbour = nextCoor
                                        End If
                                    End If
                                Next
                                coor = lowestNeighbour
                                pathLength = pathLength + 1

                                ' The 300-step cap shows a message box and ends the walk, so a
                                ' route never stamps more than 300 hexes.
                                If pathLength > 299 Then
                                    MsgBox("Error in Re-Setup")
                                    Exit Do
                                End If
                            Loop
                        End If
                    Next


                Next
            Next


            '***  Pg 11F: expand the borders of the expand-sandAreas
            '****************************************************************************
            Dim expandAreaHexList As New SimpleList
            Dim owner As Integer
            Dim expandArea As Integer
            Dim isProcessed As Boolean
            Dim dirNr As Integer
            ' Collects the hexes from which each area expands. Each entry stores the area id found
            ' at the hex as Id, weight 1, and the hex as Data1 and Data2; hexes outside every area
            ' (id 0) are never added.
            For x = 0 To mapWidth
                For y = 0 To mapHeight
                    If objectiveMatrix.Value(x, y) > 0 Then

                        ' owner is the ownership code of the objective hex this route leads to,
                        ' not of the route hex itself.
                        owner = friendlyMatrix.Value(objectiveProjectedX.Value(x, y), objectiveProjectedY.Value(x, y))

                        ' A route to a hostile objective contributes every friendly route hex
                        ' within the 25-percent friendly supply range.
                        If owner = 2 Then
                            If friendlyMatrix.Value(x, y) = 1 Then
                                If game.DC2AIObj.friendlySupplyMatrix.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    expandArea = oldState.sandAreaMatrix.Value(x, y)
                                    If expandArea > 0 Then
                                        expandAreaHexList.Add(expandArea, 1, x, y, 0, 0, 0, False, False)
                                    End If
                                End If
                            End If
                        ElseIf friendlyMatrix.Value(x, y) = 2 AndAlso game.DC2AIObj.enemySupplyMatrix.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            ' A route to a non-hostile objective contributes a hostile route hex
                            ' within the 25-percent range of the marker-edited enemy supply
                            ' matrix, or, in its place, the first neighbour that satisfies the
                            ' road test below.
                            expandArea = oldState.sandAreaMatrix.Value(x, y)
                            If expandArea > 0 Then
                                isProcessed = False
                                dirNr = 1
                                Do
                                    coor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dirNr)
                                    ' The neighbour must be on the map, in the same area, friendly
                                    ' and carry a road, and only the first such neighbour is used;
                                    ' isProcessed blocks the rest.
                                    If coor.onmap = True And isProcessed = False AndAlso oldState.sandAreaMatrix.Value(x, y) = oldState.sandAreaMatrix.Value(coor.x, coor.y) Then
                                        If friendlyMatrix.Value(coor.x, coor.y) = 1 Then
                                            If game.HandyFunctionsObj.HasHexRoad(coor.x, coor.y, 0) Then
                                                ' RoadType is indexed 0 to 5, one below the 1-to-6
                                                ' direction number, so the road slot read is the one
                                                ' for the same direction as the neighbour; its road
                                                ' type's MoveCostOverrule(5) must be under 24.
                                                If game.Data.MapObj(0).HexObj(x, y).RoadType(dirNr - 1) > -1 Then
                                                    If game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(x, y).RoadType(dirNr - 1)).MoveCostOverrule(5) < 24 Then
                                                        isProcessed = True

                                                        ' The neighbour takes over the route's objective
                                                        ' coordinates, area id and running number, so the
                                                        ' duplicate thinning and the zone growth below treat
                                                        ' it as part of the same route.
                                                        objectiveProjectedX.Value(coor.x, coor.y) = objectiveProjectedX.Value(x, y)
                                                        objectiveProjectedY.Value(coor.x, coor.y) = objectiveProjectedY.Value(x, y)
                                                        objectiveMatrix.Value(coor.x, coor.y) = objectiveMatrix.Value(x, y)
                                                        objectiveProjectedIdMatrix.Value(coor.x, coor.y) = objectiveProjectedIdMatrix.Value(x, y)
                                                        expandAreaHexList.Add(expandArea, 1, coor.x, coor.y, 0, 0, 0, False, False)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    dirNr = dirNr + 1
                                Loop Until dirNr = 6 + 1

                                ' With no road-linked friendly neighbour the hostile hex itself
                                ' becomes the expansion point.
                                If isProcessed = False Then
                                    expandAreaHexList.Add(expandArea, 1, x, y, 0, 0, 0, False, False)
                                End If
                            End If
                        End If
                    End If

                Next
            Next


            Dim m As Integer
            ' Thins the list: of two entries for the same area within 4 hexes of each other that
            ' lead to the same objective hex, only the one with the lower friendly supply value is
            ' kept, where a hex with a road counts its value divided by 4. On a tie the outer
            ' entry m is dropped.
            For m = expandAreaHexList.Counter To 0 Step -1
                For n = expandAreaHexList.Counter To 0 Step -1
                    If m <> n AndAlso expandAreaHexList.Id(m) = expandAreaHexList.Id(n) Then
                        Dim distance As Integer
                        distance = game.HandyFunctionsObj.Distance(expandAreaHexList.Data1(m), expandAreaHexList.Data2(m), 0, expandAreaHexList.Data1(n), expandAreaHexList.Data2(n), 0, 9999)
                        If distance <= 4 AndAlso objectiveProjectedX.Value(expandAreaHexList.Data1(m), expandAreaHexList.Data2(m)) = objectiveProjectedX.Value(expandAreaHexList.Data1(n), expandAreaHexList.Data2(n)) AndAlso objectiveProjectedY.Value(expandAreaHexList.Data1(m), expandAreaHexList.Data2(m)) = objectiveProjectedY.Value(expandAreaHexList.Data1(n), expandAreaHexList.Data2(n)) Then
                            Dim supplyValue1 As Integer
                            Dim supplyValue2 As Integer
                            supplyValue1 = game.DC2AIObj.friendlySupplyMatrix.Value(expandAreaHexList.Data1(m), expandAreaHexList.Data2(m))
                            If game.HandyFunctionsObj.HasHexRoad(expandAreaHexList.Data1(m), expandAreaHexList.Data2(m), 0) = True Then
                                ' Example: supply 40 on a road becomes CInt(40 / 4) = 10 and beats
                                ' an off-road entry at 12.
                                supplyValue1 = CInt(supplyValue1 / 4)
                            End If
                            supplyValue2 = game.DC2AIObj.friendlySupplyMatrix.Value(expandAreaHexList.Data1(n), expandAreaHexList.Data2(n))
                            If game.HandyFunctionsObj.HasHexRoad(expandAreaHexList.Data1(n), expandAreaHexList.Data2(n), 0) = True Then
                                supplyValue2 = CInt(supplyValue2 / 4)
                            End If
                            ' When n is removed below m, m is moved down one so it still names the
                            ' same entry; when m is removed, Exit For ends the inner loop and the
                            ' outer loop moves on.
                            If supplyValue1 < supplyValue2 Then
                                expandAreaHexList.RemoveNr(n)
                                If n < m Then m -= 1
                            Else
                                expandAreaHexList.RemoveNr(m)
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next


            ' The block below splits each top-level area into subfronts; the front builder after
            ' it reads the result through oldState.
            If executeLive = True Then

                '***  define which enemy-areas contain a LOA (Line Of Attack)
                '*********************************************

                Dim temporaryFunctionMatrix As New AIMatrix(ai)
                ' Labels connected hostile regions: each hostile hex still at 0 starts a new
                ' label, which ExpandValueForSameRegimeWithinSpecificMask is given with
                ' friendlyMatrix value 2 as its mask. The scan repeats until a full pass places no
                ' label, which can only happen once every hostile hex carries a non-zero label, so
                ' areasCounter ends as the number of labels and is 0 when the map has no hostile
                ' hex.
                Dim areasCounter As Integer = 0
                Dim areasCounterChanged As Boolean = True
                Do While areasCounterChanged = True
                    areasCounterChanged = False
                    For x = 0 To mapWidth
                        For y = 0 To mapHeight
                            If temporaryFunctionMatrix.Value(x, y) = 0 AndAlso friendlyMatrix.Value(x, y) = 2 Then
                                areasCounter = areasCounter + 1
                                temporaryFunctionMatrix.Value(x, y) = areasCounter
                                temporaryFunctionMatrix.ExpandValueForSameRegimeWithinSpecificMask(friendlyMatrix, 2, 9999)
                                areasCounterChanged = True
                            End If
                        Next
                    Next
                Loop
                ' Lookups below read the label at objective centres, which can be friendly hexes;
                ' only a value above 0 there is treated as belonging to an enemy region.
                temporaryFunctionMatrix.ExpandValueForAnyRegime(199, -1, False)

                '*  prepare lowest enemy supply per enemy area
                Dim enemyAreaSupply(areasCounter + 10) As Integer
                ' enemyAreaSupply holds, per label, the lowest ai.enemySupplyMatrix value over
                ' that region's hostile hexes, or 9999 when no hex is lower. A label whose value
                ' is above the 25-percent range is treated as a pocket by isPocket, tempIsPocket
                ' and the executor search. The array has ten spare slots past areasCounter.
                For x = 0 To areasCounter
                    enemyAreaSupply(x) = 9999
                Next

                'filters out the smallest values per enemy area
                Dim enemyAreaNr As Integer
                For x = 0 To mapWidth
                    For y = 0 To mapHeight
                        If temporaryFunctionMatrix.Value(x, y) > 0 AndAlso friendlyMatrix.Value(x, y) = 2 Then
                            enemyAreaNr = temporaryFunctionMatrix.Value(x, y)
                            If ai.enemySupplyMatrix.Value(x, y) < enemyAreaSupply(enemyAreaNr) Then
                                enemyAreaSupply(enemyAreaNr) = ai.enemySupplyMatrix.Value(x, y)
                            End If
                        End If
                    Next
                Next

                '*  prepare the bounding box per sandArea
                Dim highestAreaId As Integer = oldState.GetHighestAreaId
                ' Per-area bounding boxes indexed by area id from 0 to GetHighestAreaId. Starting
                ' left and top beyond the map and right and bottom at 0 means the first hex added
                ' sets all four edges.
                Dim areaLeft(highestAreaId + 1) As Integer
                Dim areaRight(highestAreaId + 1) As Integer
                Dim areaTop(highestAreaId + 1) As Integer
                Dim areaBottom(highestAreaId + 1) As Integer

                For n = 0 To highestAreaId
                    areaLeft(n) = mapWidth + 1
                    areaRight(n) = 0
                    areaTop(n) = mapHeight + 1
                    areaBottom(n) = 0
                Next

                ' First source: friendly hexes of the area whose friendlyBarrierMatrix value is
                ' under 10.
                For x = 0 To mapWidth
                    For y = 0 To mapHeight
                        If oldState.sandAreaMatrix.Value(x, y) > 0 Then
                            n = oldState.sandAreaMatrix.Value(x, y)
                            If n > 0 And n <= highestAreaId AndAlso friendlyMatrix.Value(x, y) = 1 AndAlso friendlyBarrierMatrix.Value(x, y) < 10 Then
                                If x < areaLeft(n) Then
                                    areaLeft(n) = x
                                End If
                                If y < areaTop(n) Then
                                    areaTop(n) = y
                                End If
                                If x > areaRight(n) Then
                                    areaRight(n) = x
                                End If
                                If y > areaBottom(n) Then
                                    areaBottom(n) = y
                                End If
                            End If
                        End If
                    Next
                Next

                Dim areaNr As Integer
                ' The box is also widened to every objective of the area and then to every
                ' expansion hex, so the local indexes taken later for objectives and expansion
                ' hexes (x - mapLeft, y - mapTop) fall inside the local matrices.
                For n = 0 To oldState.sandAreaCounter
                    area = oldState.sandArea(n)
                    For objNr = 0 To area.objectiveCounter
                        x = area.objective(objNr).x
                        y = area.objective(objNr).y
                        areaNr = area.id
                        If x < areaLeft(areaNr) Then
                            areaLeft(areaNr) = x
                        End If
                        If y < areaTop(areaNr) Then
                            areaTop(areaNr) = y
                        End If
                        If x > areaRight(areaNr) Then
                            areaRight(areaNr) = x
                        End If
                        If y > areaBottom(areaNr) Then
                            areaBottom(areaNr) = y
                        End If
                    Next
                Next
                For listNr = 0 To expandAreaHexList.Counter
                    If expandAreaHexList.Id(listNr) > 0 Then
                        areaNr = expandAreaHexList.Id(listNr)
                        x = expandAreaHexList.Data1(listNr)
                        y = expandAreaHexList.Data2(listNr)
                        If x < areaLeft(areaNr) Then
                            areaLeft(areaNr) = x
                        End If
                        If y < areaTop(areaNr) Then
                            areaTop(areaNr) = y
                        End If
                        If x > areaRight(areaNr) Then
                            areaRight(areaNr) = x
                        End If
                        If y > areaBottom(areaNr) Then
                            areaBottom(areaNr) = y
                        End If
                    End If
                Next

                ' Fallback for an area whose box is still empty after the three sources: it is
                ' built from all of the area's friendly hexes, whatever their barrier value.
                For x = 0 To mapWidth
                    For y = 0 To mapHeight
                        If oldState.sandAreaMatrix.Value(x, y) > 0 Then
                            n = oldState.sandAreaMatrix.Value(x, y)
                            If n > 0 And n <= highestAreaId And (areaLeft(n) > mapWidth Or areaTop(n) > mapHeight) AndAlso friendlyMatrix.Value(x, y) = 1 Then
                                If x < areaLeft(n) Then
                                    areaLeft(n) = x
                                End If
                                If y < areaTop(n) Then
                                    areaTop(n) = y
                                End If
                                If x > areaRight(n) Then
                                    areaRight(n) = x
                                End If
                                If y > areaBottom(n) Then
                                    areaBottom(n) = y
                                End If
                            End If
                        End If
                    Next
                Next

                ' Pads each box by 10 hexes on every side and clamps it to the map. The loop
                ' starts at 1, so the id 0 slot is left unpadded.
                For n = 1 To highestAreaId
                    areaLeft(n) = areaLeft(n) - 10
                    areaRight(n) = areaRight(n) + 10
                    ' Adding 2 before Mod does not change the parity, so this tests whether the
                    ' padded left edge is even; an even edge moves one column right. Example: left
                    ' 26 pads to 16 and becomes 17; left 4 pads to -6, becomes -5 and is then
                    ' clamped to 0.
                    If (areaLeft(n) + 2) Mod 2 = 0 Then
                        areaLeft(n) += 1
                    End If
                    If areaLeft(n) < 0 Then
                        areaLeft(n) = 0
                    End If
                    If areaRight(n) > mapWidth Then
                        areaRight(n) = mapWidth
                    End If
                    areaTop(n) = areaTop(n) - 10
                    areaBottom(n) = areaBottom(n) + 10
                    If areaTop(n) < 0 Then
                        areaTop(n) = 0
                    End If
                    If areaBottom(n) > mapHeight Then
                        areaBottom(n) = mapHeight
                    End If
                Next


                '***  define specific objectives with LOA for all the enemy-areas in the sandArea box
                '********************************************************************************************************************************************************
                For areaCounter = 0 To oldState.sandAreaCounter
                    area = oldState.sandArea(areaCounter)
                    ' Only areas at level 5 or below that are not subfronts (subFrontNr and
                    ' subFrontForId below 1) are split. The For bound is read once when the loop
                    ' starts, so areas appended by AddArea during this loop are not visited.
                    If area.level <= 5 And area.subFrontNr < 1 And area.subFrontForId < 1 Then

                        '*  set some temporary variables
                        Dim mapLeft As Integer = areaLeft(area.id)
                        Dim mapRight As Integer = areaRight(area.id)
                        Dim mapTop As Integer = areaTop(area.id)
                        Dim mapBottom As Integer = areaBottom(area.id)
                        ' Local width and height are the highest local indexes; the box spans
                        ' localWidth + 1 columns.
                        Dim localWidth As Integer = mapRight - mapLeft
                        Dim localHeight As Integer = mapBottom - mapTop
                        ' Local matrices cover the padded box; local cell (x, y) stands for map
                        ' hex (x + mapLeft, y + mapTop), which is how every loop below converts
                        ' between the two.
                        Dim areaHexMatrix As New AIMatrix(ai, localWidth, localHeight, mapTop, mapLeft)
                        Dim areaHexMatrix2 As New AIMatrix(ai, localWidth, localHeight, mapTop, mapLeft)
                        Dim sandAreaObjectiveIdMatrix As New AIMatrix(ai, localWidth, localHeight, mapTop, mapLeft)
                        For x = 0 To localWidth
                            For y = 0 To localHeight
                                ' areaHexMatrix marks the area's hexes; areaHexMatrix2 marks the
                                ' same hexes without the hostile ones.
                                If oldState.sandAreaMatrix.Value(x + mapLeft, y + mapTop) <> area.id Then
                                    areaHexMatrix.Value(x, y) = 0
                                    areaHexMatrix2.Value(x, y) = 0
                                Else
                                    areaHexMatrix.Value(x, y) = 1
                                    areaHexMatrix2.Value(x, y) = 1
                                    If friendlyMatrix.Value(x + mapLeft, y + mapTop) = 2 Then
                                        areaHexMatrix2.Value(x, y) = 0
                                    End If
                                End If
                            Next
                        Next

                        ' Each expansion hex of this area becomes an LOA objective with id (listNr
                        ' + 1) * 1000 * projected X + projected Y. Example: entry 2 leading to
                        ' objective (12, 7) gets 3 * 1000 * 12 + 7 = 36007.
                        Dim actualObjectiveTargetList As New SimpleList
                        Dim actualObjectiveValueList As New SimpleList
                        For listNr = 0 To expandAreaHexList.Counter
                            If expandAreaHexList.Id(listNr) = area.id Then
                                ' The id is stamped on the expansion hex. The target list stores
                                ' it with weight 1 and the objective hex as Data1, Data2; the
                                ' value list stores the expansion hex itself, which is used as the
                                ' objective's centre in the distance and pocket tests below.
                                sandAreaObjectiveIdMatrix.Value(expandAreaHexList.Data1(listNr) - mapLeft, expandAreaHexList.Data2(listNr) - mapTop) = (listNr + 1) * 1000 * objectiveProjectedX.Value(expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr)) + objectiveProjectedY.Value(expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr))
                                actualObjectiveTargetList.Add((listNr + 1) * 1000 * objectiveProjectedX.Value(expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr)) + objectiveProjectedY.Value(expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr)), 1, objectiveProjectedX.Value(expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr)), objectiveProjectedY.Value(expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr)), 0, 0, 0, False, False)
                                actualObjectiveValueList.Add((listNr + 1) * 1000 * objectiveProjectedX.Value(expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr)) + objectiveProjectedY.Value(expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr)), 1, expandAreaHexList.Data1(listNr), expandAreaHexList.Data2(listNr), 0, 0, 0, False, False)
                            End If
                        Next


                        '*  add all objectives from enemy zones
                        '*****************************************************
                        Dim objectiveZoneMatrix As New AIMatrix(ai, localWidth, localHeight, mapTop, mapLeft)
                        For x = 0 To localWidth
                            For y = 0 To localHeight
                                ' Grows each LOA stamp back along its traced route:
                                ' ExpandSpecificValueForAnyRegimeWithSpecificMaskThatsBigger gets
                                ' objectiveProjectedIdMatrix with the route's running number as
                                ' mask and the hex's id as the value to spread.
                                If objectiveMatrix.Value(x + mapLeft, y + mapTop) > 0 And objectiveProjectedIdMatrix.Value(x + mapLeft, y + mapTop) > 0 And objectiveZoneMatrix.Value(x, y) = 0 And sandAreaObjectiveIdMatrix.Value(x, y) > 0 Then
                                    sandAreaObjectiveIdMatrix.ExpandSpecificValueForAnyRegimeWithSpecificMaskThatsBigger(objectiveProjectedIdMatrix, objectiveProjectedIdMatrix.Value(x + mapLeft, y + mapTop), sandAreaObjectiveIdMatrix.Value(x, y), 199, False)

                                    For i = 0 To localWidth
                                        For j = 0 To localHeight
                                            If sandAreaObjectiveIdMatrix.Value(i, j) = sandAreaObjectiveIdMatrix.Value(x, y) Then
                                                ' Every local hex now holding the same id is flagged
                                                ' in objectiveZoneMatrix, so it cannot start another
                                                ' spread in this scan.
                                                objectiveZoneMatrix.Value(i, j) = 1
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        Next


                        '*  check for new objectives (enemy zones)
                        '*********************************************
                        Dim recheckObjective As AIMatrix = sandAreaObjectiveIdMatrix.Clone
                        ' recheckObjective keeps the stamps as they were before these three
                        ' spreading passes over the area masks. The flank search below counts a
                        ' hex as uncovered only when neither copy has an id on it.
                        sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMask_TwoTimes(areaHexMatrix, 1, temporaryFunctionMatrix, 2, -1, False)
                        sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMask_TwoTimes(areaHexMatrix2, 1, temporaryFunctionMatrix, 4, -1, False)
                        sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMask_TwoTimes(areaHexMatrix, 1, temporaryFunctionMatrix, 3, -1, False)
                        Dim newObjectiveCounter As Integer = 0
                        Dim newObjectiveChangedState As Boolean = True
                        Dim maxNewObjectives As Integer = 0
                        Dim targetEnemyZoneMatrix As Integer = 0
                        Dim isNewObjective As Boolean
                        Dim lowestSup As Integer
                        Dim canAddObjective As Boolean
                        targetEnemyZoneMatrix = 1
                        ' Adds flank objectives on friendly frontier hexes of the area that no
                        ' zone covers and that have a hostile neighbour. Round 1
                        ' (targetEnemyZoneMatrix 1) accepts only hexes whose lowest neighbouring
                        ' ai.enemySupplyMatrix value is at or beyond the 25-percent range, round 2
                        ' only those below it.
                        Do
                            newObjectiveChangedState = True
                            Do While newObjectiveChangedState = True
                                newObjectiveChangedState = False
                                newObjectiveCounter = 0
                                For x = 0 To localWidth
                                    For y = 0 To localHeight
                                        ' A candidate must be in this area, on the frontier,
                                        ' friendly, and carry no id in either recheckObjective or
                                        ' the spread matrix.
                                        If oldState.sandAreaMatrix.Value(x + mapLeft, y + mapTop) = area.id AndAlso (outerAreaFrontier.Value(x + mapLeft, y + mapTop) = 1 And friendlyMatrix.Value(x + mapLeft, y + mapTop) = 1) AndAlso (recheckObjective.Value(x, y) < 1 And sandAreaObjectiveIdMatrix.Value(x, y) < 1) Then
                                            isNewObjective = True
                                            lowestSup = 9999
                                            canAddObjective = False
                                            ' lowestSup is the best enemy supply among the
                                            ' neighbours and canAddObjective whether any of them
                                            ' is hostile; a hex without a hostile neighbour is
                                            ' never taken.
                                            For d = 1 To 6
                                                coor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                                                If coor.onmap And coor.x + mapLeft <= mapWidth And coor.y + mapTop <= mapHeight Then
                                                    If ai.enemySupplyMatrix.Value(coor.x + mapLeft, coor.y + mapTop) < lowestSup Then
                                                        lowestSup = ai.enemySupplyMatrix.Value(coor.x + mapLeft, coor.y + mapTop)
                                                    End If

                                                    If friendlyMatrix.Value(coor.x + mapLeft, coor.y + mapTop) = 2 Then
                                                        canAddObjective = True
                                                    End If
                                                End If
                                            Next

                                            If targetEnemyZoneMatrix = 1 Then
                                                If lowestSup < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    isNewObjective = False
                                                End If
                                            ElseIf targetEnemyZoneMatrix = 2 AndAlso lowestSup >= ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                isNewObjective = False
                                            End If

                                            If canAddObjective = False Then
                                                isNewObjective = False
                                            End If
                                            If isNewObjective = True Then
                                                newObjectiveCounter = newObjectiveCounter + 1
                                                maxNewObjectives = maxNewObjectives + 1
                                                ' Accepted hexes get id 900 + maxNewObjectives and
                                                ' weight 2 in the target list, and the value list
                                                ' keeps the round number as Data3; round-1
                                                ' objectives are later named GUARD.
                                                actualObjectiveTargetList.Add(900 + maxNewObjectives, 2, x + mapLeft, y + mapTop, 0, 0, 0, False, False)
                                                actualObjectiveValueList.Add(900 + maxNewObjectives, 1, x + mapLeft, y + mapTop, targetEnemyZoneMatrix, 0, 0, False, False)
                                                recheckObjective.Value(x, y) = 900 + maxNewObjectives
                                                ' The new id is stamped on the hex and spread with
                                                ' range argument 1 in recheckObjective, so the
                                                ' frontier hexes next to it are no longer uncovered
                                                ' candidates.
                                                recheckObjective.ExpandSpecificValueForAnyRegime(900 + maxNewObjectives, 1, True)
                                                newObjectiveChangedState = True
                                            End If
                                        End If
                                        ' After one acceptance the scan stops, the ids are
                                        ' respread from recheckObjective and a fresh scan starts,
                                        ' so each new objective sees the coverage of the ones
                                        ' before it.
                                        If newObjectiveCounter > 0 Then
                                            Exit For
                                        End If
                                    Next
                                    If newObjectiveCounter > 0 Then
                                        Exit For
                                    End If
                                Next
                                ' The cap is checked only after a scan: round 1 stops at 10 new
                                ' objectives and round 2 can then still add one, so at most 11
                                ' flank objectives are created per area.
                                If maxNewObjectives > 9 Then
                                    Exit Do
                                End If
                                If newObjectiveChangedState = False Then
                                    Exit Do
                                End If

                                sandAreaObjectiveIdMatrix = recheckObjective.Clone
                                sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMask_TwoTimes(areaHexMatrix2, 1, temporaryFunctionMatrix, 3, -1, False)
                                sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMask_TwoTimes(areaHexMatrix, 1, temporaryFunctionMatrix, 2, -1, False)
                            Loop
                            targetEnemyZoneMatrix = targetEnemyZoneMatrix + 1
                        Loop Until targetEnemyZoneMatrix = 2 + 1

                        '***  list the units of the sandArea that already have a target
                        '*****************************************************
                        Dim unitTargetList As New SimpleList
                        ' Keys 1000 * target X + target Y for area units that already carry a
                        ' target with both coordinates above 0. Only its Counter is used, compared
                        ' with the number of objective zones to decide how hard small zones are
                        ' pruned.
                        For unr = 0 To area.unitCounter
                            hisId = area.unitListHisID(unr)
                            subID = area.unitListHisSubPart(unr)
                            readHistorical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                            unit = game.HandyFunctionsObj.GetUnitByHistorical(readHistorical, subID)
                            If unit > -1 AndAlso (game.Data.UnitObj(unit).sandAItargetX > 0 And game.Data.UnitObj(unit).sandAItargetY > 0) Then
                                unitTargetList.AddWeight(1000 * game.Data.UnitObj(unit).sandAItargetX + game.Data.UnitObj(unit).sandAItargetY, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        Next

                        '*  get the free area hexes (free of enemy) per objective
                        '**********************************************************************************************************
                        Dim sandFreeAreaHexList As New SimpleList
                        ' Counts free hexes per objective: each friendly area hex holding an id
                        ' and either close to the friendly side (friendlyBarrierMatrix 2 or less)
                        ' or on the frontier adds weight 1 under its id, and later code reads each
                        ' Weight as that zone's size.
                        For x = 0 To localWidth
                            For y = 0 To localHeight
                                ' Ids on hexes outside the area are cleared from the local matrix
                                ' in the same pass.
                                If oldState.sandAreaMatrix.Value(x + mapLeft, y + mapTop) <> area.id Then
                                    sandAreaObjectiveIdMatrix.Value(x, y) = 0
                                ElseIf sandAreaObjectiveIdMatrix.Value(x, y) > 0 AndAlso friendlyMatrix.Value(x + mapLeft, y + mapTop) = 1 AndAlso (friendlyBarrierMatrix.Value(x + mapLeft, y + mapTop) <= 2 Or outerAreaFrontier.Value(x + mapLeft, y + mapTop) = 1) Then
                                    sandFreeAreaHexList.AddWeight(sandAreaObjectiveIdMatrix.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Next
                        Next


                        ' Sorted so that Weight(0) is read as the largest zone; the pruning loop
                        ' stops at index 1 and so never removes it.
                        sandFreeAreaHexList.ReverseSortHighSpeed(False)
                        Dim onlyAreaUnitsInObjective As Boolean = False

                        ' Small zones are dropped. With targets the unitTargetList.Counter and
                        ' zones the running countryTargetsCounter: while targets + 1 < zones, a
                        ' zone under 33% of the largest or 65% of the mean goes; while targets <
                        ' zones, 25% and 45%; otherwise 20% and 33%. An empty unitTargetList
                        ' (Counter -1) always uses the last rule. The mean keeps the original
                        ' count.
                        Dim countryTargetsCounter As Integer = sandFreeAreaHexList.Counter
                        If sandFreeAreaHexList.Counter >= 1 Then

                            Dim biggestValue As Integer = sandFreeAreaHexList.Weight(0)
                            Dim totalValue As Integer = sandFreeAreaHexList.totalWeight()

                            For listNr = sandFreeAreaHexList.Counter To 1 Step -1
                                Dim canRemoveObjective As Boolean = False
                                ' Example: sizes 40, 20, 10, 5 (Counter 3, mean 18.75) with
                                ' unitTargetList.Counter 0: 5 and then 10 fall under the first
                                ' rule, the counter drops to 1, and 20 survives the second rule,
                                ' which needs under 10 or 8.4.
                                If unitTargetList.Counter + 1 < countryTargetsCounter And unitTargetList.Counter > -1 Then
                                    If biggestValue * 0.33 > sandFreeAreaHexList.Weight(listNr) Then
                                        canRemoveObjective = True
                                    End If
                                    If totalValue / (sandFreeAreaHexList.Counter + 1) * 0.65 > sandFreeAreaHexList.Weight(listNr) Then
                                        canRemoveObjective = True
                                    End If
                                ElseIf unitTargetList.Counter < countryTargetsCounter And unitTargetList.Counter > -1 Then
                                    If biggestValue * 0.25 > sandFreeAreaHexList.Weight(listNr) Then
                                        canRemoveObjective = True
                                    End If
                                    If totalValue / (sandFreeAreaHexList.Counter + 1) * 0.45 > sandFreeAreaHexList.Weight(listNr) Then
                                        canRemoveObjective = True
                                    End If
                                Else
                                    If biggestValue * 0.2 > sandFreeAreaHexList.Weight(listNr) Then
                                        canRemoveObjective = True
                                    End If
                                    If totalValue / (sandFreeAreaHexList.Counter + 1) * 0.33 > sandFreeAreaHexList.Weight(listNr) Then
                                        canRemoveObjective = True
                                    End If
                                End If
                                If canRemoveObjective = True Then
                                    countryTargetsCounter = countryTargetsCounter - 1
                                    onlyAreaUnitsInObjective = True
                                    ' Removal takes the id out of the target list and off the
                                    ' matrix; onlyAreaUnitsInObjective then triggers two more
                                    ' spreading passes so the freed hexes are filled again.
                                    actualObjectiveTargetList.Remove(sandFreeAreaHexList.Id(listNr))
                                    sandAreaObjectiveIdMatrix.SetValueXToValueY(sandFreeAreaHexList.Id(listNr), 0)
                                End If
                            Next
                        End If

                        If onlyAreaUnitsInObjective = True Then
                            sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMask_TwoTimes(areaHexMatrix, 1, temporaryFunctionMatrix, 3, -1, False)
                            sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMask_TwoTimes(areaHexMatrix, 1, temporaryFunctionMatrix, 2, -1, False)
                        End If

                        ' Final zone shaping: the first call uses the frontier as mask with
                        ' argument 10, the second uses friendlyMatrix value 2 with argument 19.
                        ' The enemy counts of new subfronts and the pocket centre search later
                        ' look for zone ids on hostile hexes.
                        sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMaskWithBiggerMask(outerAreaFrontier, 1, 10, 0, False)
                        sandAreaObjectiveIdMatrix.ExpandValueForAnyRegimeSpecificMaskWithBiggerMask(friendlyMatrix, 2, 19, -1, False)

                        ' Local enemy-pressure map: unitMatrix's power is copied in, passed
                        ' through AverageValuesForAnyRegime with argument 7, AddValueFromBigger
                        ' with unitMatrix and ExpandValueForAnyRegimeOverRoadOnly_Dc4version.
                        Dim temporaryAreaRegimeMatrix As New AIMatrix(game.DC2AIObj, localWidth, localHeight, mapTop, mapLeft)
                        temporaryAreaRegimeMatrix.CopyValuesFrom(unitMatrix)
                        temporaryAreaRegimeMatrix = temporaryAreaRegimeMatrix.AverageValuesForAnyRegime(7, False, False)
                        temporaryAreaRegimeMatrix.AddValueFromBigger(unitMatrix, 1)
                        '*  calculate objective values
                        temporaryAreaRegimeMatrix.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.7F, Nothing, 0.4F, False)
                        For x = 0 To localWidth
                            For y = 0 To localHeight
                                If temporaryAreaRegimeMatrix.Value(x, y) > 1 Then
                                    ' Every value above 1 is compressed to CInt(v * 0.2) +
                                    ' CInt(Sqrt(v)) * 30. Example: 400 becomes 80 + 600 = 680 and
                                    ' 10000 becomes 2000 + 3000 = 5000, so large concentrations
                                    ' grow far more slowly than small ones.
                                    temporaryAreaRegimeMatrix.Value(x, y) = CInt(temporaryAreaRegimeMatrix.Value(x, y) * 0.2) + CInt(Sqrt(temporaryAreaRegimeMatrix.Value(x, y))) * 30
                                End If

                            Next
                        Next


                        Dim sandAreatotalObjectiveValue As Integer = 0
                        Dim objectiveId As Integer
                        Dim objectiveValue As Integer
                        Dim totalObjectiveUnitcounter As Integer
                        Dim tempqfV As Integer
                        Dim diff As Integer

                        ' Values each objective by the enemy pressure on its zone hexes. Data3
                        ' receives that value, Data5 the number of the area's own objectives lying
                        ' in the zone, and the sum over all entries goes to
                        ' sandAreatotalObjectiveValue.
                        For listNr = 0 To actualObjectiveTargetList.Counter
                            objectiveId = actualObjectiveTargetList.Id(listNr)
                            objectiveValue = 0
                            totalObjectiveUnitcounter = 0
                            For x = 0 To localWidth
                                For y = 0 To localHeight
                                    If oldState.sandAreaMatrix.Value(x + mapLeft, y + mapTop) = area.id AndAlso sandAreaObjectiveIdMatrix.Value(x, y) = objectiveId Then

                                        ' Hexes with pressure 0 still count area objectives for
                                        ' Data5 but add nothing to the value.
                                        tempqfV = temporaryAreaRegimeMatrix.Value(x, y)
                                        For objNr = 0 To area.objectiveCounter
                                            If area.objective(objNr).x = x + mapLeft And area.objective(objNr).y = y + mapTop Then
                                                totalObjectiveUnitcounter += 1
                                            End If
                                        Next

                                        ' Frontier hexes add the full pressure with a road and
                                        ' half without; interior hexes add it divided by their
                                        ' enemyBarrierMatrix value when that is 1 to 9, and
                                        ' nothing when it is 0.
                                        If tempqfV > 0 Then
                                            '***  frontier hexes
                                            If outerAreaFrontier.Value(x + mapLeft, y + mapTop) = 1 Then

                                                If game.HandyFunctionsObj.HasHexRoad(x + mapLeft, y + mapTop, 0) Then
                                                    objectiveValue += tempqfV * 1
                                                Else
                                                    objectiveValue += CInt(tempqfV * 0.5)
                                                End If

                                            Else
                                                '***  normal
                                                If enemyBarrierMatrix.Value(x + mapLeft, y + mapTop) > 9 Then
                                                    diff = enemyBarrierMatrix.Value(x + mapLeft, y + mapTop)
                                                    ' Beyond 9 the divisor grows quadratically: 9 + (b -
                                                    ' 9)^2. Example: pressure 680 at barrier 12 adds
                                                    ' CInt(680 / 18) = 38, where barrier 9 would add 76.
                                                    diff = 9 + (diff - 9) * (diff - 9)
                                                    objectiveValue += CInt(tempqfV / diff)
                                                ElseIf enemyBarrierMatrix.Value(x + mapLeft, y + mapTop) > 0 Then
                                                    objectiveValue += CInt(tempqfV / Max(1, enemyBarrierMatrix.Value(x + mapLeft, y + mapTop)))
                                                End If

                                            End If
                                        End If

                                    End If
                                Next
                            Next
                            sandAreatotalObjectiveValue += objectiveValue
                            actualObjectiveTargetList.Data5(listNr) = totalObjectiveUnitcounter
                            actualObjectiveTargetList.Data3(listNr) = objectiveValue
                        Next

                        ' Appends the catch-all entry: id 0, weight 3, coordinates 0. Weight-3
                        ' entries are offered to units only in the fourth assignment round, never
                        ' become subfronts, and their units get target (0, 0) from Data1 and
                        ' Data2.
                        actualObjectiveTargetList.Add(0, 3, 0, 0, 0, 0, 0, True, False)


                        '***  find which objectives touch each other
                        '*****************************************************
                        Dim neighbourObjectiveList As New SimpleList
                        ' Records, in both directions, every pair of different zone ids above 1
                        ' that meet on adjacent friendly hexes; ids 0 and 1 are left out by the
                        ' test.
                        For x = 0 To localWidth
                            For y = 0 To localHeight
                                If sandAreaObjectiveIdMatrix.Value(x, y) > 1 AndAlso friendlyMatrix.Value(x + mapLeft, y + mapTop) = 1 Then
                                    For d = 1 To 6
                                        coor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                                        If (coor.onmap And coor.x <= localWidth And coor.y <= localHeight) AndAlso sandAreaObjectiveIdMatrix.Value(coor.x, coor.y) > 1 AndAlso friendlyMatrix.Value(coor.x + mapLeft, coor.y + mapTop) = 1 AndAlso sandAreaObjectiveIdMatrix.Value(coor.x, coor.y) <> sandAreaObjectiveIdMatrix.Value(x, y) Then
                                            neighbourObjectiveList.AddWeight(sandAreaObjectiveIdMatrix.Value(x, y), 1, sandAreaObjectiveIdMatrix.Value(coor.x, coor.y), 0, 0, 0, 0, True, True, False)
                                            neighbourObjectiveList.AddWeight(sandAreaObjectiveIdMatrix.Value(coor.x, coor.y), 1, sandAreaObjectiveIdMatrix.Value(x, y), 0, 0, 0, 0, True, True, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next

                        ' supplyRealLinkageList starts as a copy of the direct adjacency, then
                        ' gains every two-step link A-C from pairs A-B and B-C in both directions,
                        ' skipping C = A.
                        Dim supplyRealLinkageList As New SimpleList
                        For listNr = 0 To neighbourObjectiveList.Counter
                            supplyRealLinkageList.AddWeight(neighbourObjectiveList.Id(listNr), neighbourObjectiveList.Weight(listNr), neighbourObjectiveList.Data1(listNr), 0, 0, 0, 0, True, True, False)
                        Next
                        Dim linkFrom As Integer
                        Dim linkTo As Integer
                        Dim linkFrom2 As Integer
                        Dim linkTo2 As Integer
                        For listNr = 0 To neighbourObjectiveList.Counter
                            linkFrom = neighbourObjectiveList.Id(listNr)
                            linkTo = neighbourObjectiveList.Data1(listNr)
                            For listNr2 = 0 To neighbourObjectiveList.Counter
                                If listNr2 <> listNr Then
                                    linkFrom2 = neighbourObjectiveList.Id(listNr2)
                                    linkTo2 = neighbourObjectiveList.Data1(listNr2)
                                    If linkTo = linkFrom2 And Not (linkTo2 = linkFrom) Then
                                        supplyRealLinkageList.AddWeight(linkFrom, 1, linkTo2, 0, 0, 0, 0, True, True, False)
                                        supplyRealLinkageList.AddWeight(linkTo2, 1, linkFrom, 0, 0, 0, 0, True, True, False)
                                    End If
                                End If
                            Next
                        Next
                        Dim linkPass As Integer
                        ' Five passes then add A-C for every chain A-B, B-C already in the list. A
                        ' For bound is fixed when the loop starts, so entries added during a pass
                        ' are only followed in the next pass. The result decides which objectives
                        ' a unit standing in one zone may be sent to.
                        For linkPass = 1 To 5
                            For listNr = 0 To supplyRealLinkageList.Counter
                                linkFrom = supplyRealLinkageList.Id(listNr)
                                linkTo = supplyRealLinkageList.Data1(listNr)
                                For listNr2 = 0 To supplyRealLinkageList.Counter
                                    linkFrom2 = supplyRealLinkageList.Id(listNr2)
                                    linkTo2 = supplyRealLinkageList.Data1(listNr2)
                                    If linkTo = linkFrom2 Then
                                        supplyRealLinkageList.AddWeight(linkFrom, 1, linkTo2, 0, 0, 0, 0, True, True, False)
                                    End If
                                Next
                            Next
                        Next

                        '***  engineers: blow or repair bridges depending on the stance of the area
                        '*****************************************************
                        Dim assignedList As New SimpleList
                        Dim blowBridges As Boolean = True
                        Dim repairBridges As Boolean = True
                        ' Stance 3 or below repairs bridges only, 4 does neither, 5 to 7 blow
                        ' bridges only, 8 and above do neither. Every stance value falls into
                        ' exactly one branch, so the True defaults never survive together.
                        If area.stance <= 3 Then
                            blowBridges = False
                            repairBridges = True
                        End If
                        If area.stance = 4 Then
                            blowBridges = False
                            repairBridges = False
                        End If
                        If area.stance >= 5 And area.stance <= 7 Then
                            blowBridges = True
                            repairBridges = False
                        End If
                        If area.stance >= 8 Then
                            blowBridges = False
                            repairBridges = False
                        End If
                        ' Engineers are area units with TempCategory 4 standing on a hex of this
                        ' area in oldState; each gets weight TempUnitPowerAbs, and Data5 is set to
                        ' 1 once it is given a bridge.
                        Dim engineerCount As Integer = 0
                        Dim engineerList As New SimpleList
                        Dim engineer As Integer
                        For unr = 0 To area.unitCounter
                            hisId = area.unitListHisID(unr)
                            subID = area.unitListHisSubPart(unr)
                            readHistorical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                            engineer = game.HandyFunctionsObj.GetUnitByHistorical(readHistorical, subID)
                            If engineer > -1 AndAlso game.Data.UnitObj(engineer).TempCategory = 4 AndAlso oldState.sandAreaMatrix.Value(game.Data.UnitObj(engineer).X, game.Data.UnitObj(engineer).Y) = area.id Then
                                engineerCount += 1
                                engineerList.Add(engineer, game.Data.UnitObj(engineer).TempUnitPowerAbs, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next
                        If engineerCount > 0 Then
                            engineerList.ReverseSortHighSpeed(False)
                            Dim bridgeMatrix As New AIMatrix(ai, localWidth, localHeight, mapTop, mapLeft)
                            bridgeMatrix = sandAreaObjectiveIdMatrix.Clone
                            ' bridgeMatrix starts from the zone ids as changed by
                            ' SetAllValuesHigherThenXTo(0, 1) and is then cut down by the passes
                            ' below.
                            bridgeMatrix.SetAllValuesHigherThenXTo(0, 1)
                            Dim isBorderHex As Integer
                            For i = 0 To localWidth
                                For j = 0 To localHeight
                                    x = i + mapLeft
                                    y = j + mapTop
                                    isBorderHex = 0
                                    ' Only own hexes with an on-map neighbour of any other regime
                                    ' count as border hexes; all other hexes, foreign ones
                                    ' included, are zeroed.
                                    If map.HexObj(x, y).Regime = game.Data.Turn Then
                                        For d = 1 To 6
                                            coor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                                            If coor.onmap AndAlso map.HexObj(coor.x, coor.y).Regime <> game.Data.Turn Then
                                                isBorderHex = 1
                                            End If
                                        Next
                                    End If
                                    If isBorderHex = 0 Then
                                        bridgeMatrix.Value(i, j) = 0
                                    End If
                                Next
                            Next
                            For i = 0 To localWidth
                                For j = 0 To localHeight
                                    x = i + mapLeft
                                    y = j + mapTop
                                    ' A foreign hex whose ai.enemySupplyMatrix value is exactly
                                    ' 9999 zeroes itself and its neighbours. Hexes without a zone
                                    ' id are zeroed, and while blowing bridges so are all foreign
                                    ' hexes and values above 1.
                                    If ai.enemySupplyMatrix.Value(x, y) = 9999 And Not (map.HexObj(x, y).Regime = game.Data.Turn) Then
                                        bridgeMatrix.Value(i, j) = 0
                                        For d = 1 To 6
                                            coor = game.HandyFunctionsObj.HexNeighbour(i, j, 0, d)
                                            If (coor.onmap And coor.x >= 0 And coor.y >= 0 And coor.x <= localWidth And coor.y <= localHeight) AndAlso bridgeMatrix.Value(coor.x, coor.y) > 0 Then
                                                bridgeMatrix.Value(coor.x, coor.y) = 0
                                            End If
                                        Next
                                    End If
                                    If sandAreaObjectiveIdMatrix.Value(i, j) < 1 Then
                                        bridgeMatrix.Value(i, j) = 0
                                    End If
                                    If Not (map.HexObj(x, y).Regime = game.Data.Turn) And blowBridges Then
                                        bridgeMatrix.Value(i, j) = 0
                                    End If
                                    If bridgeMatrix.Value(i, j) > 1 And blowBridges Then
                                        bridgeMatrix.Value(i, j) = 0
                                    End If
                                Next
                            Next
                            Dim bridgeList As New SimpleList
                            Dim bridgeObjective As Integer
                            Dim bridgeObjectiveNr As Integer
                            For i = 0 To localWidth
                                For j = 0 To localHeight
                                    x = i + mapLeft
                                    y = j + mapTop
                                    ' A remaining hex with a zone id becomes a bridge job: an
                                    ' intact bridge when blowing (Data3 1) or a broken bridge when
                                    ' repairing (Data3 2), keyed x * 1000 + y with the hex in
                                    ' Data1 and Data2. Own hexes with bridgeMatrix above 5 are
                                    ' skipped.
                                    If sandAreaObjectiveIdMatrix.Value(i, j) > 0 AndAlso (bridgeMatrix.Value(i, j) > 0 And Not (map.HexObj(x, y).Regime = game.Data.Turn And bridgeMatrix.Value(i, j) > 5)) Then
                                        If blowBridges And game.HandyFunctionsObj.HasHexBridge(x, y, 0) Then
                                            ' Job weight is 10 minus the hex's bridgeMatrix value;
                                            ' the next lines add 5 when the zone is an LOA
                                            ' objective (weight 1). Example: bridgeMatrix 1 on an
                                            ' LOA zone gives 10 - 1 + 5 = 14.
                                            bridgeList.Add(x * 1000 + y, 10 - bridgeMatrix.Value(i, j), x, y, 1, 0, 0, False, False)
                                            bridgeObjective = sandAreaObjectiveIdMatrix.Value(i, j)
                                            bridgeObjectiveNr = actualObjectiveTargetList.FindNr(bridgeObjective, -1, -1, -1, -1, -1)
                                            If bridgeObjectiveNr > -1 AndAlso actualObjectiveTargetList.Weight(bridgeObjectiveNr) = 1 Then
                                                bridgeList.Weight(bridgeList.Counter) = bridgeList.Weight(bridgeList.Counter) + 5
                                            End If
                                        End If
                                        If repairBridges And game.HandyFunctionsObj.HasHexBrokenBridge(x, y, 0) Then
                                            bridgeList.Add(x * 1000 + y, 10 - bridgeMatrix.Value(i, j), x, y, 2, 0, 0, False, False)
                                            bridgeObjective = sandAreaObjectiveIdMatrix.Value(i, j)
                                            bridgeObjectiveNr = actualObjectiveTargetList.FindNr(bridgeObjective, -1, -1, -1, -1, -1)
                                            If bridgeObjectiveNr > -1 AndAlso actualObjectiveTargetList.Weight(bridgeObjectiveNr) = 1 Then
                                                bridgeList.Weight(bridgeList.Counter) = bridgeList.Weight(bridgeList.Counter) + 5
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                            Dim closestDistance As Integer
                            Dim engineerDistance As Integer
                            If bridgeList.Counter > -1 Then
                                ' Each job loses weight by the distance of its nearest engineer:
                                ' over 80 hexes -18, over 40 -15, over 20 -12, over 15 -9, over 10
                                ' -6, over 5 -3, over 2 -2, 2 or less nothing. Example: the LOA
                                ' job at 14 with its nearest engineer 12 hexes away drops to 8.
                                For listNr = 0 To bridgeList.Counter
                                    closestDistance = 999
                                    For listNr2 = 0 To engineerList.Counter
                                        engineer = engineerList.Id(listNr2)
                                        engineerDistance = game.HandyFunctionsObj.Distance(game.Data.UnitObj(engineer).X, game.Data.UnitObj(engineer).Y, 0, bridgeList.Data1(listNr), bridgeList.Data2(listNr), 0, 9999)
                                        If closestDistance > engineerDistance Then
                                            closestDistance = engineerDistance
                                        End If
                                    Next
                                    If closestDistance > 80 Then
                                        bridgeList.Weight(listNr) = bridgeList.Weight(listNr) - 18
                                    ElseIf closestDistance > 40 Then
                                        bridgeList.Weight(listNr) = bridgeList.Weight(listNr) - 15
                                    ElseIf closestDistance > 20 Then
                                        bridgeList.Weight(listNr) = bridgeList.Weight(listNr) - 12
                                    ElseIf closestDistance > 15 Then
                                        bridgeList.Weight(listNr) = bridgeList.Weight(listNr) - 9
                                    ElseIf closestDistance > 10 Then
                                        bridgeList.Weight(listNr) = bridgeList.Weight(listNr) - 6
                                    ElseIf closestDistance > 5 Then
                                        bridgeList.Weight(listNr) = bridgeList.Weight(listNr) - 3
                                    ElseIf closestDistance > 2 Then
                                        bridgeList.Weight(listNr) = bridgeList.Weight(listNr) - 2
                                    End If
                                Next
                            End If
                            bridgeList.ReverseSortHighSpeed(False)
                            If bridgeList.Counter > -1 Then
                                Dim reachDistance As Integer = 0
                                Dim engineerFront As AIFront
                                ' Assigns engineers to the top job in widening rings. The reach
                                ' grows 0, 3, ..., 24; on the pass where it would be 27 it becomes
                                ' 999, so the last pass takes any free engineer, and 999 + 3 then
                                ' ends the loop.
                                Do
                                    If reachDistance >= 27 Then
                                        reachDistance = 999
                                    End If
                                    For listNr = 0 To engineerList.Counter
                                        If engineerList.Data5(listNr) < 1 Then
                                            engineer = engineerList.Id(listNr)
                                            engineerDistance = game.HandyFunctionsObj.Distance(game.Data.UnitObj(engineer).X, game.Data.UnitObj(engineer).Y, 0, bridgeList.Data1(0), bridgeList.Data2(0), 0, 9999)
                                            If engineerDistance <= reachDistance AndAlso bridgeList.Counter > -1 Then
                                                ' Each engineer gets its own AIFront, constructed
                                                ' with 6, holding the bridge hex with flag 0 to blow
                                                ' or 1 to repair.
                                                engineerFront = New AIFront(ai, 6)
                                                If bridgeList.Data3(0) = 1 Then
                                                    engineerFront.AddCoord(bridgeList.Data1(0), bridgeList.Data2(0), 0)
                                                    ai.AddLog("Add unit (engineer)" + game.Data.UnitObj(engineer).Name + " to blow bridge " + bridgeList.Data1(0).ToString + "," + bridgeList.Data2(0).ToString + " in area #" + area.id.ToString)
                                                ElseIf bridgeList.Data3(0) = 2 Then
                                                    engineerFront.AddCoord(bridgeList.Data1(0), bridgeList.Data2(0), 1)
                                                    ai.AddLog("Add unit (engineer)" + game.Data.UnitObj(engineer).Name + " to repair bridge " + bridgeList.Data1(0).ToString + "," + bridgeList.Data2(0).ToString + " in area #" + area.id.ToString)
                                                End If
                                                ' Each engineer sent costs the job 10 weight and the
                                                ' list is re-sorted, so further engineers go to the
                                                ' next job once it outranks this one; the job is
                                                ' never removed, so one bridge can draw several
                                                ' engineers.
                                                bridgeList.Weight(0) = bridgeList.Weight(0) - 10
                                                engineerList.Data5(listNr) = 1
                                                ' The engineer leaves the area's unit list and joins
                                                ' masterPlan, so the assignment rounds and the area
                                                ' front below no longer see it.
                                                area.removeUnr(engineer)
                                                engineerFront.AddUnit(engineer)
                                                game.DC2AIObj.masterPlan.AddFront(engineerFront, True)
                                                ' FrontID is the highest area id plus Historical *
                                                ' 10 plus reSubId, which is still 0 here; AIGroup
                                                ' ties the unit to that front.
                                                engineerFront.FrontID = oldState.GetHighestAreaId + (game.Data.UnitObj(engineer).Historical * 10 + reSubId)
                                                game.Data.UnitObj(engineer).AIGroup = engineerFront.FrontID
                                                bridgeList.ReverseSort()
                                            End If
                                        End If
                                    Next
                                    reachDistance += 3
                                Loop While reachDistance <= 27
                            End If
                            ' Engineers left without a job are relabelled TempCategory 1, so the
                            ' assignment rounds treat them as ordinary executors instead of
                            ' skipping them as category 4.
                            For listNr = 0 To engineerList.Counter
                                If engineerList.Data5(listNr) < 1 Then
                                    engineer = engineerList.Id(listNr)
                                    game.Data.UnitObj(engineer).TempCategory = 1
                                    ai.AddLog("Add unit (engineer)" + game.Data.UnitObj(engineer).Name + " to regular fighting forces of area #" + area.id.ToString)
                                End If
                            Next
                        End If

                        ' Units are split off only when the target list has more than two entries,
                        ' that is at least two objectives besides the catch-all. Data4 then
                        ' accumulates the TempUnitPowerAbs assigned to each objective.
                        If actualObjectiveTargetList.Counter > 1 Then
                            For listNr = 0 To actualObjectiveTargetList.Counter
                                actualObjectiveTargetList.Data4(listNr) = 0
                            Next
                            ' areaUnitPower sums TempUnitPowerAbs over the live units still listed
                            ' in the area, after engineers with jobs have left it.
                            Dim areaUnitPower As Integer = 0
                            Dim assignedPower As Integer = 0
                            For unr = 0 To area.unitCounter
                                hisId = area.unitListHisID(unr)
                                subID = area.unitListHisSubPart(unr)
                                readHistorical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                                unit = game.HandyFunctionsObj.GetUnitByHistorical(readHistorical, subID)
                                If unit > -1 Then
                                    areaUnitPower += game.Data.UnitObj(unit).TempUnitPowerAbs
                                End If
                            Next

                            '***  create a list of the offensive executors (in sandArea-units)
                            '*****************************************************
                            Dim supSandInflation As Boolean = False
                            ' Lists the plain offensive executors: TempCategory 1 units that are
                            ' not TempTopUnit and have UnitOffensiveModifier under 0.5, keyed by
                            ' historical unit.
                            Dim executorList2main As New SimpleList
                            For unr = 0 To area.unitCounter
                                hisId = area.unitListHisID(unr)
                                subID = area.unitListHisSubPart(unr)
                                readHistorical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                                unit = game.HandyFunctionsObj.GetUnitByHistorical(readHistorical, subID)
                                If unit > -1 AndAlso game.Data.UnitObj(unit).TempCategory = 1 AndAlso (game.Data.UnitObj(unit).TempTopUnit = False And UnitOffensiveModifier(unit) < 0.5) Then
                                    executorList2main.AddWeight(readHistorical, 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Next

                            ' supSandInflation turns on when this list has more entries than the
                            ' target list; then a chosen executor is scored with the summed power
                            ' of its free siblings and brings them along when assigned.
                            If executorList2main.Counter >= actualObjectiveTargetList.Counter + 1 Then
                                supSandInflation = True
                            End If

                            Dim actualExecutorStance As Integer
                            ' Four assignment rounds: 1 takes TempCategory 1 units with at least
                            ' one free sibling of the same historical unit, 2 takes lone
                            ' TempCategory 1 units, 3 takes categories 2, 4 and 5, and 4 takes
                            ' anyone left but only for weight-3 entries.
                            For actualExecutorStance = 1 To 4
                                Dim executorCount As Integer = 0
                                ' Each round repeats unitCounter + 1 times. Each repetition scores
                                ' every free unit against every allowed objective and assigns only
                                ' the single best unit, together with its siblings when group mode
                                ' is on.
                                For executorCount = 1 To area.unitCounter + 1
                                    Dim executorList As New SimpleList
                                    For unr = 0 To area.unitCounter
                                        Dim tempId As Integer = area.unitListHisID(unr)
                                        Dim tempSubId As Integer = area.unitListHisSubPart(unr)
                                        Dim tempHisUnit As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(tempId)
                                        Dim tempUnit As Integer = game.HandyFunctionsObj.GetUnitByHistorical(tempHisUnit, tempSubId)
                                        If tempUnit > -1 Then
                                            ' A unit already in assignedList, or still
                                            ' TempCategory 4, is not scored.
                                            Dim existsAlready As Boolean = False
                                            For listNr = 0 To assignedList.Counter
                                                If assignedList.Data1(listNr) = tempUnit Then existsAlready = True
                                            Next

                                            Dim outsideArea As Boolean = False
                                            ' outsideArea tests the padded box, not the area's
                                            ' hexes; it decides which distance modifiers apply
                                            ' below.
                                            If game.Data.UnitObj(tempUnit).X < mapLeft Or game.Data.UnitObj(tempUnit).Y < mapTop Or game.Data.UnitObj(tempUnit).X > mapRight Or game.Data.UnitObj(tempUnit).Y > mapBottom Then
                                                outsideArea = True
                                            End If
                                            If game.Data.UnitObj(tempUnit).TempCategory = 4 Then
                                                existsAlready = True
                                            End If

                                            If existsAlready = False Then
                                                ' An HQ is entered in assignedList with objective id
                                                ' 0 the first time it is seen, so it is never scored
                                                ' and ends among the catch-all's units.
                                                If game.Data.UnitObj(tempUnit).IsHQ = True Then
                                                    assignedList.Add(0, 0, tempUnit, 0, 0, 0, 0, False, False)
                                                Else

                                                    '***  count the units of the same historical unit that are still free
                                                    Dim executorCounter As Integer = 1
                                                    ' Only category 1 counts as an executor for rounds 1
                                                    ' and 2; categories 2, 4 and 5 set allowAdd, which
                                                    ' selects them for round 3 and enables the
                                                    ' enemy-pocket bonus.
                                                    Dim anExecutor As Boolean = False
                                                    Dim allowAdd As Boolean = False
                                                    Dim executorPower As Integer = game.Data.UnitObj(tempUnit).TempUnitPowerAbs

                                                    If game.Data.UnitObj(tempUnit).TempCategory = 1 Then
                                                        anExecutor = True
                                                    End If
                                                    If game.Data.UnitObj(tempUnit).TempCategory = 4 Then
                                                        allowAdd = True
                                                    End If
                                                    If game.Data.UnitObj(tempUnit).TempCategory = 2 Then
                                                        allowAdd = True
                                                    End If
                                                    If game.Data.UnitObj(tempUnit).TempCategory = 5 Then
                                                        allowAdd = True
                                                    End If
                                                    ' executorCounter counts this unit plus every other
                                                    ' live area unit of the same historical unit not yet
                                                    ' assigned, and executorPower sums their
                                                    ' TempUnitPowerAbs.
                                                    For listNr = 0 To area.unitCounter
                                                        Dim secondHisId As Integer = area.unitListHisID(listNr)
                                                        Dim secondSubId As Integer = area.unitListHisSubPart(listNr)
                                                        Dim secondHisUnit As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(secondHisId)
                                                        Dim secondUnit As Integer = game.HandyFunctionsObj.GetUnitByHistorical(secondHisUnit, secondSubId)
                                                        If (tempUnit <> secondUnit And tempHisUnit = secondHisUnit And secondUnit > -1) AndAlso assignedList.FindNr(-1, secondUnit, -1, -1, -1, -1) = -1 Then
                                                            executorCounter = executorCounter + 1
                                                            executorPower = executorPower + game.Data.UnitObj(secondUnit).TempUnitPowerAbs
                                                        End If
                                                    Next

                                                    '********************************************************************************
                                                    '***  add
                                                    '********************************************************************************
                                                    Dim isAdd As Boolean = False

                                                    ' Round 1 needs executorCounter of 2 or more, round
                                                    ' 2 exactly 1; round 3 needs allowAdd and round 4
                                                    ' takes every unit.
                                                    If executorCounter >= 2 And actualExecutorStance = 1 And anExecutor = True Then
                                                        isAdd = True
                                                    End If
                                                    If executorCounter = 1 And actualExecutorStance = 2 And anExecutor = True Then
                                                        isAdd = True
                                                    End If
                                                    If actualExecutorStance = 3 And allowAdd = True Then
                                                        isAdd = True
                                                    End If
                                                    If actualExecutorStance = 4 Then
                                                        isAdd = True
                                                    End If

                                                    If isAdd = True Then
                                                        Dim location As New SimpleList
                                                        Dim location10 As New SimpleList
                                                        Dim location20 As New SimpleList
                                                        Dim location3 As New SimpleList
                                                        Dim location4 As New SimpleList

                                                        For listNr2 = 0 To actualObjectiveTargetList.Counter
                                                            Dim canAdd As Boolean = False
                                                            ' Weight-3 entries are offered only in round 4 and
                                                            ' weights 1 and 2 only in rounds 1 to 3.
                                                            If actualObjectiveTargetList.Weight(listNr2) = 3 And actualExecutorStance = 4 Then
                                                                canAdd = True
                                                            End If
                                                            If actualObjectiveTargetList.Weight(listNr2) < 3 And actualExecutorStance < 4 Then
                                                                canAdd = True
                                                            End If

                                                            '*  only objectives linked to the one the unit stands in
                                                            If (game.Data.UnitObj(tempUnit).X - mapLeft >= 0 And game.Data.UnitObj(tempUnit).X - mapLeft <= sandAreaObjectiveIdMatrix.Width) AndAlso (game.Data.UnitObj(tempUnit).Y - mapTop >= 0 And game.Data.UnitObj(tempUnit).Y - mapTop <= sandAreaObjectiveIdMatrix.Height) AndAlso sandAreaObjectiveIdMatrix.Value(game.Data.UnitObj(tempUnit).X - mapLeft, game.Data.UnitObj(tempUnit).Y - mapTop) > 0 Then
                                                                Dim origArea As Integer = sandAreaObjectiveIdMatrix.Value(game.Data.UnitObj(tempUnit).X - mapLeft, game.Data.UnitObj(tempUnit).Y - mapTop)
                                                                Dim origObjective As Integer = actualObjectiveTargetList.Id(listNr2)
                                                                ' A unit standing on a zone inside the box may only
                                                                ' be offered its own zone, the catch-all (id 0) or a
                                                                ' zone linked to its own in supplyRealLinkageList in
                                                                ' either direction.
                                                                If (origArea <> origObjective And origObjective > 0) AndAlso (supplyRealLinkageList.FindWeight(origArea, origObjective, -1, -1, -1, -1) < 1 And supplyRealLinkageList.FindWeight(origObjective, origArea, -1, -1, -1, -1) < 1) Then
                                                                    canAdd = False
                                                                End If
                                                            End If

                                                            '*  only clear pockets
                                                            Dim isEnemyPocket As Boolean = False
                                                            ' For support units on real objectives,
                                                            ' isEnemyPocket is set when the units already
                                                            ' assigned there include no more TempCategory 1
                                                            ' units than others, which also holds when none is
                                                            ' assigned yet.
                                                            If allowAdd = True And actualObjectiveTargetList.Id(listNr2) <> 0 Then
                                                                Dim areaCount As Integer = 0
                                                                Dim pocketCount As Integer = 0
                                                                For listNr3 = 0 To assignedList.Counter
                                                                    If assignedList.Id(listNr3) = actualObjectiveTargetList.Id(listNr2) Then
                                                                        If game.Data.UnitObj(assignedList.Data1(listNr3)).TempCategory = 1 Then
                                                                            areaCount = areaCount + 1
                                                                        Else
                                                                            pocketCount = pocketCount + 1
                                                                        End If
                                                                    End If
                                                                Next
                                                                If areaCount <= pocketCount Then
                                                                    isEnemyPocket = True
                                                                End If
                                                            End If


                                                            ' Number of units of the same historical unit
                                                            ' already assigned to this objective; the location20
                                                            ' weight is divided by that count plus 1 further
                                                            ' down.
                                                            Dim executorDoubleCount As Integer = 0
                                                            For listNr3 = 0 To assignedList.Counter
                                                                If assignedList.Id(listNr3) = actualObjectiveTargetList.Id(listNr2) AndAlso game.Data.UnitObj(assignedList.Data1(listNr3)).Historical = game.Data.UnitObj(tempUnit).Historical Then
                                                                    executorDoubleCount = executorDoubleCount + 1
                                                                End If
                                                            Next
                                                            If canAdd = True Then
                                                                Dim itemValue As Integer
                                                                Dim sandObjectiveX As Integer
                                                                Dim sandObjectiveY As Integer

                                                                ' location scores distance: to the unit's current
                                                                ' target when sandAItargetX is 0 or more (Distance
                                                                ' called with last argument 19), else to the
                                                                ' objective centre (last argument 99).
                                                                If game.Data.UnitObj(tempUnit).sandAItargetX > -1 Then
                                                                    itemValue = game.HandyFunctionsObj.Distance(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y, 0, game.Data.UnitObj(tempUnit).sandAItargetX, game.Data.UnitObj(tempUnit).sandAItargetY, 0, 19)
                                                                Else
                                                                    sandObjectiveX = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(listNr2), 1)
                                                                    sandObjectiveY = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(listNr2), 2)
                                                                    itemValue = game.HandyFunctionsObj.Distance(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y, 0, sandObjectiveX, sandObjectiveY, 0, 99)
                                                                End If
                                                                Dim divisionBonusSet As Boolean = False
                                                                Dim pocketBonusSet As Boolean = False
                                                                If outsideArea = False Then

                                                                    ' Inside the box, standing on this objective's own
                                                                    ' zone divides the distance by 1.4, and a hex beyond
                                                                    ' the 25-percent friendly range also sets
                                                                    ' divisionBonus. Otherwise, and outside the box,
                                                                    ' friendlyBarrierMatrix 1, 2 or 3 multiplies it by
                                                                    ' 2, 1.66 or 1.33. Example: distance 10 at barrier 2
                                                                    ' scores CInt(16.6) = 17.
                                                                    If sandAreaObjectiveIdMatrix.Value(game.Data.UnitObj(tempUnit).X - mapLeft, game.Data.UnitObj(tempUnit).Y - mapTop) = actualObjectiveTargetList.Id(listNr2) Then
                                                                        itemValue = CInt(itemValue / 1.4)
                                                                        If ai.friendlySupplyMatrix.Value(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                            divisionBonusSet = True
                                                                        End If

                                                                    ElseIf friendlyBarrierMatrix.Value(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y) <= 1 Then
                                                                        itemValue = itemValue * 2
                                                                    ElseIf friendlyBarrierMatrix.Value(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y) <= 2 Then
                                                                        itemValue = CInt(itemValue * 1.66)
                                                                    ElseIf friendlyBarrierMatrix.Value(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y) <= 3 Then
                                                                        itemValue = CInt(itemValue * 1.33)
                                                                    End If
                                                                Else
                                                                    If friendlyBarrierMatrix.Value(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y) <= 1 Then
                                                                        itemValue = itemValue * 2
                                                                    ElseIf friendlyBarrierMatrix.Value(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y) <= 2 Then
                                                                        itemValue = CInt(itemValue * 1.66)
                                                                    ElseIf friendlyBarrierMatrix.Value(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y) <= 3 Then
                                                                        itemValue = CInt(itemValue * 1.33)
                                                                    End If
                                                                End If

                                                                location.Add(actualObjectiveTargetList.Id(listNr2), itemValue, 0, 0, 0, 0, 0, True, False)
                                                                sandObjectiveX = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(listNr2), 1)
                                                                sandObjectiveY = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(listNr2), 2)
                                                                ' location10 holds the plain distance from the unit
                                                                ' to the objective centre.
                                                                itemValue = game.HandyFunctionsObj.Distance(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y, 0, sandObjectiveX, sandObjectiveY, 0, 99)
                                                                If ai.friendlySupplyMatrix.Value(sandObjectiveX, sandObjectiveY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                    pocketBonusSet = True
                                                                End If

                                                                ' location4 is 0 or 1: 0 with divisionBonus, 1 when
                                                                ' the objective centre or else the unit's own hex
                                                                ' lies beyond the 25-percent friendly range,
                                                                ' otherwise 0.
                                                                If divisionBonusSet = True Then
                                                                    location4.Add(actualObjectiveTargetList.Id(listNr2), 0, 0, 0, 0, 0, 0, True, False)
                                                                ElseIf pocketBonusSet = True Then
                                                                    location4.Add(actualObjectiveTargetList.Id(listNr2), 1, 0, 0, 0, 0, 0, True, False)
                                                                ElseIf ai.friendlySupplyMatrix.Value(game.Data.UnitObj(tempUnit).X, game.Data.UnitObj(tempUnit).Y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                    location4.Add(actualObjectiveTargetList.Id(listNr2), 1, 0, 0, 0, 0, 0, True, False)
                                                                Else
                                                                    location4.Add(actualObjectiveTargetList.Id(listNr2), 0, 0, 0, 0, 0, 0, True, False)
                                                                End If

                                                                location10.Add(actualObjectiveTargetList.Id(listNr2), itemValue, 0, 0, 0, 0, 0, True, False)

                                                                Dim itemValue3 As Integer
                                                                ' Baseline demand of one objective: total objective
                                                                ' value spread over three times the target Counter,
                                                                ' plus 200. Example: total 6000 with Counter 3 gives
                                                                ' CInt(6000 / 9) + 200 = 867.
                                                                itemValue3 = CInt(sandAreatotalObjectiveValue / (Max(1, actualObjectiveTargetList.Counter) * 3)) + 200

                                                                '*  50% 1000 : relative potential enemy power
                                                                '*  50% power : our own power

                                                                Dim eXX As Integer
                                                                Dim eYY As Integer
                                                                eXX = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(listNr2), 1)
                                                                eYY = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(listNr2), 2)
                                                                Dim isPocket As Boolean = False
                                                                Dim realTempUnit As Integer = executorPower

                                                                ' isPocket: the objective centre lies in an enemy
                                                                ' region whose best supply is beyond the 25-percent
                                                                ' range. In a pocket, or when supSandInflation is
                                                                ' off, the unit's own power replaces its group
                                                                ' power.
                                                                If temporaryFunctionMatrix.Value(eXX, eYY) > 0 Then
                                                                    Dim pocketAreaNr As Integer = temporaryFunctionMatrix.Value(eXX, eYY)
                                                                    If enemyAreaSupply(pocketAreaNr) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                        isPocket = True
                                                                        realTempUnit = game.Data.UnitObj(tempUnit).TempUnitPowerAbs
                                                                    End If
                                                                End If
                                                                If supSandInflation = False Then
                                                                    realTempUnit = game.Data.UnitObj(tempUnit).TempUnitPowerAbs
                                                                End If


                                                                ' Weights the unit twice and its group once.
                                                                ' Example: own 300 with group 900 gives (300 + 300 +
                                                                ' 900) / 3 = 500.
                                                                Dim unitPowerValue As Integer = CInt((game.Data.UnitObj(tempUnit).TempUnitPowerAbs + game.Data.UnitObj(tempUnit).TempUnitPowerAbs + realTempUnit) / 3)

                                                                ' Share, in percent, of the objective's demand
                                                                ' covered by the power already assigned plus this
                                                                ' unit; demand is itemValue3 plus the objective's
                                                                ' value plus areaUnitPower / (5 + 2 * entries).
                                                                ' Example: nothing assigned, unitPowerValue 500,
                                                                ' itemValue3 867, value 2000, area power 3000 and 4
                                                                ' entries: 50000 / (867 + 2000 + 230.8) = about
                                                                ' 16.1.
                                                                Dim distance100Percent As Single = CSng((actualObjectiveTargetList.Data4(listNr2) + unitPowerValue) * 100 / (itemValue3 + actualObjectiveTargetList.Data3(listNr2) + areaUnitPower / (5 + 2 * (actualObjectiveTargetList.Counter + 1))))

                                                                Dim doubleCount As Boolean = True

                                                                ' The priority flags are withheld when the area's
                                                                ' total objective value is under a tenth of its unit
                                                                ' power.
                                                                If sandAreatotalObjectiveValue < areaUnitPower * 0.1 Then
                                                                    doubleCount = False
                                                                End If

                                                                ' Area-wide cover in percent: area power over total
                                                                ' objective value plus areaUnitPower / (10 + 4 *
                                                                ' entries), capped at 100. Example: 3000 / (6000 +
                                                                ' 3000 / 26) = about 49.1.
                                                                Dim bigRealPercent As Single = 100.0F * CSng(Max(1, areaUnitPower) / Max(sandAreatotalObjectiveValue + areaUnitPower / (10 + 4 * (actualObjectiveTargetList.Counter + 1)), 1.0))
                                                                If bigRealPercent > 100.0F Then
                                                                    bigRealPercent = 100.0F
                                                                End If

                                                                Dim addPrio As Boolean = False
                                                                Dim addDoublePrio As Boolean = False
                                                                Dim addTriplePrio As Boolean = False
                                                                '*  bonus calculations
                                                                '************************************
                                                                If distance100Percent > bigRealPercent And actualObjectiveTargetList.Data4(listNr2) > 0 And doubleCount = True Then
                                                                    addPrio = True
                                                                End If
                                                                If distance100Percent > bigRealPercent * 2.0F And actualObjectiveTargetList.Data4(listNr2) > 0 And doubleCount = True Then
                                                                    addDoublePrio = True
                                                                End If
                                                                If distance100Percent > 80.0F And actualObjectiveTargetList.Data4(listNr2) > 0 And doubleCount = True Then
                                                                    addTriplePrio = True
                                                                End If

                                                                ' Compresses cover above 100 percent in steps: slope
                                                                ' 0.75 above 100, then 0.5 above 200, 0.25 above 400
                                                                ' and 0.1 above 800, capped at 1000. Each step acts
                                                                ' on the previous result; example: 300 becomes 250,
                                                                ' which the next step turns into 225.
                                                                If distance100Percent > 100.0F Then
                                                                    distance100Percent = CSng(100.0 + (distance100Percent - 100.0F) * 0.75)
                                                                End If
                                                                If distance100Percent > 200.0F Then
                                                                    distance100Percent = CSng(200.0 + (distance100Percent - 200.0F) * 0.5)
                                                                End If
                                                                If distance100Percent > 400.0F Then
                                                                    distance100Percent = CSng(400.0 + (distance100Percent - 400.0F) * 0.25)
                                                                End If
                                                                If distance100Percent > 800.0F Then
                                                                    distance100Percent = CSng(800.0 + (distance100Percent - 800.0F) * 0.1)
                                                                End If
                                                                If distance100Percent > 1000.0F Then
                                                                    distance100Percent = 1000.0F
                                                                End If

                                                                ' Cover against demand without the objective's own
                                                                ' value, multiplied by the compressed cover and then
                                                                ' square-rooted. Example: 500 * 100 / (867 + 3000) =
                                                                ' 12.9, times 16.1 is about 208, whose root is about
                                                                ' 14.4.
                                                                Dim reduceValue As Single = CSng((actualObjectiveTargetList.Data4(listNr2) + unitPowerValue) * 100 / (itemValue3 + areaUnitPower))
                                                                Dim product As Single = reduceValue * distance100Percent

                                                                '*  second bonus calculations (getting to big numbers)
                                                                '******************************************************
                                                                product = CSng(Sqrt(product))
                                                                ' The tiered caps only act on roots above 50000, and
                                                                ' the result is capped at 800000 before being scaled
                                                                ' by 100; the example gives CInt(14.4) * 100 = 1400.
                                                                If product > 50000.0F Then
                                                                    product = CSng(50000.0 + (product - 50000.0F) / 1.5)
                                                                End If
                                                                If product > 100000.0F Then
                                                                    product = 100000.0F + (product - 100000.0F) / 2.0F
                                                                End If
                                                                If product > 200000.0F Then
                                                                    product = 200000.0F + (product - 200000.0F) / 4.0F
                                                                End If
                                                                If product > 400000.0F Then
                                                                    product = 400000.0F + (product - 400000.0F) / 8.0F
                                                                End If
                                                                If product > 800000.0F Then
                                                                    product = 800000.0F
                                                                End If

                                                                itemValue = CInt(product)
                                                                itemValue = itemValue * 100

                                                                '*  do add bonusses
                                                                '*******************************************************************************
                                                                Dim isDoubleCountCheck As Boolean = False
                                                                ' In a pocket, units with UnitOffensiveModifier of
                                                                ' 0.5 or more and units outside category 1 get (v +
                                                                ' 300) * 20 and are marked as handled.
                                                                If isPocket = True Then
                                                                    If UnitOffensiveModifier(tempUnit) >= 0.5 Then
                                                                        itemValue += 300
                                                                        itemValue = itemValue * 20
                                                                        isDoubleCountCheck = True
                                                                    ElseIf game.Data.UnitObj(tempUnit).TempCategory <> 1 Then
                                                                        itemValue += 300
                                                                        itemValue = itemValue * 20
                                                                        isDoubleCountCheck = True
                                                                    End If
                                                                End If


                                                                ' Then a pocket with addDoublePrio gives (v + 100) *
                                                                ' 20, with addPrio (v + 10) * 10; any other pocket
                                                                ' is divided by 20 unless addTriplePrio or the first
                                                                ' pocket bonus applied.
                                                                If isPocket = True And addDoublePrio = True Then
                                                                    itemValue += 100
                                                                    itemValue = itemValue * 20
                                                                ElseIf isPocket = True And addPrio = True Then
                                                                    itemValue += 10
                                                                    itemValue = itemValue * 10
                                                                ElseIf isPocket = True And addTriplePrio = False And isDoubleCountCheck = False Then
                                                                    itemValue = CInt(itemValue / 20)
                                                                End If
                                                                ' LOA objectives (weight 1) take 75 percent of the
                                                                ' value.
                                                                If actualObjectiveTargetList.Weight(listNr2) = 1 Then
                                                                    itemValue = CInt(itemValue * 0.75)
                                                                End If

                                                                ' An objective with nothing assigned yet takes 20
                                                                ' percent; one that already has power takes three
                                                                ' times the value.
                                                                If actualObjectiveTargetList.Data4(listNr2) < 1 Then
                                                                    itemValue = CInt(itemValue * 0.2)
                                                                Else
                                                                    itemValue = itemValue * 3
                                                                End If

                                                                ' In round 3, an objective that appears nowhere in
                                                                ' assignedList is tripled again; support units on an
                                                                ' enemy-pocket objective take five times.
                                                                If actualExecutorStance = 3 And assignedList.FindNr(actualObjectiveTargetList.Id(listNr2), -1, -1, -1, -1, -1) = -1 Then
                                                                    itemValue = itemValue * 3
                                                                End If

                                                                If allowAdd = True And isEnemyPocket = True Then
                                                                    itemValue *= 5
                                                                End If
                                                                If executorDoubleCount > 0 Then
                                                                    itemValue = CInt(itemValue / ((executorDoubleCount + 1) * 1))
                                                                End If
                                                                If itemValue > -1 Then
                                                                    location20.Add(actualObjectiveTargetList.Id(listNr2), itemValue, 0, 0, 0, 0, 0, True, False)
                                                                End If

                                                                ' location3: the share, in percent, of the power
                                                                ' already on this objective that comes from units
                                                                ' under the same HQ as this unit, or 100 when
                                                                ' nothing is assigned yet. Example: 400 of 1000
                                                                ' gives 40.
                                                                Dim tempUnitPower As Integer = 0
                                                                Dim tempUnitPowerTotal As Integer = 0

                                                                For listNr3 = 0 To assignedList.Counter
                                                                    If assignedList.Id(listNr3) = actualObjectiveTargetList.Id(listNr2) Then
                                                                        '*  total power of units already assigned to the objective
                                                                        tempUnitPowerTotal += game.Data.UnitObj(assignedList.Data1(listNr3)).TempUnitPowerAbs
                                                                        '*  power of those units under the same HQ
                                                                        If game.Data.UnitObj(assignedList.Data1(listNr3)).HQ = game.Data.UnitObj(tempUnit).HQ Then
                                                                            tempUnitPower += game.Data.UnitObj(assignedList.Data1(listNr3)).TempUnitPowerAbs
                                                                        End If
                                                                    End If
                                                                Next

                                                                itemValue = 100
                                                                If tempUnitPowerTotal > 0 Then
                                                                    itemValue = CInt(100 * tempUnitPower / tempUnitPowerTotal)
                                                                End If

                                                                location3.Add(actualObjectiveTargetList.Id(listNr2), itemValue, 0, 0, 0, 0, 0, True, False)
                                                            End If
                                                        Next


                                                        ' While the top location20 weight is more than 20
                                                        ' times the runner-up it is divided by 3, so after
                                                        ' this loop no top weight is above 20 times the
                                                        ' runner-up. Example: 90000 against 1000 becomes
                                                        ' 30000, then 10000, and stops. With only one
                                                        ' positive entry the runner-up is 0 and the top is
                                                        ' divided until it reaches 0.
                                                        Dim counterChange As Boolean = True
                                                        Do Until counterChange = False
                                                            counterChange = False
                                                            Dim topWeight As Integer = 0
                                                            Dim secondTopWeight As Integer = 0
                                                            Dim topPos As Integer = -1
                                                            For listNr2 = 0 To location20.Counter
                                                                If location20.Weight(listNr2) > topWeight Then
                                                                    secondTopWeight = topWeight
                                                                    topWeight = location20.Weight(listNr2)
                                                                    topPos = listNr2
                                                                Else
                                                                    If location20.Weight(listNr2) > secondTopWeight Then
                                                                        secondTopWeight = location20.Weight(listNr2)
                                                                    End If
                                                                End If
                                                            Next
                                                            If topWeight > secondTopWeight * 20 Then
                                                                location20.Weight(topPos) = CInt(location20.Weight(topPos) / 3)
                                                                counterChange = True
                                                            End If
                                                        Loop

                                                        '***  percentise secondary locations with special weight
                                                        '*******************************************************************
                                                        location.PercentifyHighPrecision100thousands()
                                                        ' All five lists pass through
                                                        ' PercentifyHighPrecision100thousands before they
                                                        ' are combined; the division by 100000 below pairs
                                                        ' with that scale.
                                                        location10.PercentifyHighPrecision100thousands()
                                                        location20.PercentifyHighPrecision100thousands()
                                                        location3.PercentifyHighPrecision100thousands()
                                                        location4.PercentifyHighPrecision100thousands()

                                                        ' Combined score per objective: 3 * location, scaled
                                                        ' by location3 / 100000, plus location10, plus 3 *
                                                        ' location20, plus 9 * location4.
                                                        For listNr2 = 0 To location.Counter
                                                            location.Weight(listNr2) += 2 * location.Weight(listNr2)
                                                            ' The product goes through CLng because 300000 *
                                                            ' 100000 would overflow a 32-bit Integer.
                                                            location.Weight(listNr2) = CInt(CLng(location.Weight(listNr2)) * location3.Weight(location3.FindNr(location.Id(listNr2), -1, -1, -1, -1, -1)) / 100000)
                                                            location.Weight(listNr2) += location10.Weight(location10.FindNr(location.Id(listNr2), -1, -1, -1, -1, -1))
                                                            location.Weight(listNr2) += 3 * location20.Weight(location20.FindNr(location.Id(listNr2), -1, -1, -1, -1, -1))
                                                            ' location4 is read by position rather than by
                                                            ' FindNr; both lists receive an entry in the same
                                                            ' iteration for every offered objective.
                                                            location.Weight(listNr2) += 9 * location4.Weight(listNr2)
                                                        Next

                                                        location.PercentifyHighPrecision100thousands()

                                                        ' Rescaled once more and sorted; the entry
                                                        ' SortHighSpeed puts first becomes this unit's
                                                        ' candidate, stored as objective id, score and unit
                                                        ' index in Data1.
                                                        location.SortHighSpeed()

                                                        '***  add the sandArea units
                                                        '*****************************************************
                                                        If location.Counter > -1 Then
                                                            executorList.Add(location.Id(0), location.Weight(0), tempUnit, 0, 0, 0, 0, True, True)
                                                        End If

                                                    End If  '* end if isAdd = true

                                                End If
                                            End If  '* end if existsAlready = False
                                        End If
                                    Next
                                    ' The candidate SortHighSpeed puts first across all scored
                                    ' units is the one assigned in this repetition.
                                    executorList.SortHighSpeed()
                                    If executorList.Counter > -1 Then
                                        ' Group mode starts from supSandInflation but is switched
                                        ' off when some real objective's centre lies in a supplied
                                        ' enemy region while the chosen objective's centre lies in
                                        ' a pocket, so then only the chosen unit goes to the
                                        ' pocket.
                                        Dim tempExtraSearching As Boolean = supSandInflation
                                        Dim executor As Integer = executorList.Data1(0)
                                        Dim anySpecificExecutorsFound2 As Boolean = False
                                        Dim supExecutorType As Integer
                                        Dim supX As Integer
                                        Dim supY As Integer

                                        For listNr = 0 To actualObjectiveTargetList.Counter
                                            If actualObjectiveTargetList.Weight(listNr) <> 3 Then
                                                supX = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(listNr), 1)
                                                supY = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(listNr), 2)
                                                If temporaryFunctionMatrix.Value(supX, supY) > 0 Then
                                                    supExecutorType = temporaryFunctionMatrix.Value(supX, supY)
                                                    If enemyAreaSupply(supExecutorType) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                        anySpecificExecutorsFound2 = True
                                                    End If
                                                End If
                                            End If
                                        Next

                                        If anySpecificExecutorsFound2 = True Then
                                            supX = actualObjectiveValueList.FindData(executorList.Id(0), 1)
                                            supY = actualObjectiveValueList.FindData(executorList.Id(0), 2)
                                            If temporaryFunctionMatrix.Value(supX, supY) > 0 Then
                                                supExecutorType = temporaryFunctionMatrix.Value(supX, supY)
                                                If enemyAreaSupply(supExecutorType) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    tempExtraSearching = False
                                                End If
                                            End If
                                        End If

                                        Dim historicalUnit As Integer
                                        Dim relevantUnit As Integer
                                        Dim relevantHisId As Integer
                                        Dim relevantSubId As Integer
                                        Dim objectiveNr As Integer
                                        For unr = 0 To area.unitCounter
                                            relevantHisId = area.unitListHisID(unr)
                                            relevantSubId = area.unitListHisSubPart(unr)
                                            historicalUnit = game.HandyFunctionsObj.GetHistoricalUnitByID(relevantHisId)
                                            relevantUnit = game.HandyFunctionsObj.GetUnitByHistorical(historicalUnit, relevantSubId)
                                            ' Assigns either every free live area unit of the
                                            ' executor's historical unit (group mode) or the
                                            ' executor alone. Each adds its TempUnitPowerAbs to
                                            ' the objective's Data4, which raises that objective's
                                            ' cover in the next repetition's scoring.
                                            If ((game.Data.UnitObj(executor).Historical = historicalUnit And relevantUnit > -1 And tempExtraSearching = True) Or (tempExtraSearching = False And executor = relevantUnit)) AndAlso assignedList.FindNr(-1, relevantUnit, -1, -1, -1, -1) = -1 Then
                                                assignedList.Add(executorList.Id(0), 1, relevantUnit, 0, 0, 0, 0, False, False)
                                                objectiveNr = actualObjectiveTargetList.FindNr(executorList.Id(0), -1, -1, -1, -1, -1)
                                                actualObjectiveTargetList.Data4(objectiveNr) = actualObjectiveTargetList.Data4(objectiveNr) + game.Data.UnitObj(relevantUnit).TempUnitPowerAbs
                                                assignedPower += game.Data.UnitObj(relevantUnit).TempUnitPowerAbs
                                            End If
                                        Next
                                    End If

                                Next
                            Next


                            ' Finds the area hex with the lowest cost: 100 plus enemy power, times
                            ' 20, 10 or 5 when friendly supply is beyond the 25, 50 or 75 percent
                            ' range (first match wins), halved on a road. Example: enemy power 50
                            ' failing the first test but beyond the 50-percent range gives 1500,
                            ' or 750 with a road.
                            Dim bestValue As Integer = 9999999
                            Dim bestX As Integer = -1
                            Dim bestY As Integer = -1
                            Dim hexValue As Integer
                            For x = 0 To localWidth
                                For y = 0 To localHeight
                                    If oldState.sandAreaMatrix.Value(x + mapLeft, y + mapTop) = area.id Then
                                        hexValue = 100 + tempEnemyMatrix.Value(x + mapLeft, y + mapTop)
                                        If ai.friendlySupplyMatrix.Value(x + mapLeft, y + mapTop) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            hexValue = hexValue * 20
                                        ElseIf ai.friendlySupplyMatrix.Value(x + mapLeft, y + mapTop) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                            hexValue = hexValue * 10
                                        ElseIf ai.friendlySupplyMatrix.Value(x + mapLeft, y + mapTop) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                            hexValue = hexValue * 5
                                        End If
                                        If game.HandyFunctionsObj.HasHexRoad(x + mapLeft, y + mapTop, 0) Then
                                            hexValue = CInt(hexValue / 2)
                                        End If
                                        If hexValue < bestValue Then
                                            bestValue = hexValue
                                            bestX = x
                                            bestY = y
                                        End If
                                    End If
                                Next
                            Next

                            ' Clearing that hex's zone id keeps it with the parent area, since
                            ' only hexes carrying a subfront's id are moved out below.
                            If bestX > -1 Then
                                sandAreaObjectiveIdMatrix.Value(bestX, bestY) = 0
                            End If


                            Dim executorListCounter As Integer = 0
                            For n = 0 To actualObjectiveTargetList.Counter
                                ' Each objective with weight 1 or 2 becomes a new SandAreaClass;
                                ' weight-3 entries take the Else branch instead.
                                If actualObjectiveTargetList.Weight(n) < 3 Then
                                    Dim tempDirectFront As SandAreaClass
                                    tempDirectFront = New SandAreaClass
                                    ' The id is GetHighestAreaId + 1, read again after every
                                    ' AddArea, so successive subfronts get successive ids.
                                    tempDirectFront.id = oldState.GetHighestAreaId + 1

                                    ' Assigned units move from the parent to the subfront, get
                                    ' sandAISubfront set to its id and target the entry's Data1,
                                    ' Data2: the traced objective hex for an LOA, the frontier hex
                                    ' for a flank.
                                    For listNr = 0 To assignedList.Counter
                                        If assignedList.Id(listNr) = actualObjectiveTargetList.Id(n) Then
                                            tempDirectFront.AddUnit(assignedList.Data1(listNr))
                                            area.removeUnr(assignedList.Data1(listNr))
                                            game.Data.UnitObj(assignedList.Data1(listNr)).sandAISubfront = tempDirectFront.id
                                            game.Data.UnitObj(assignedList.Data1(listNr)).sandAItargetX = actualObjectiveTargetList.Data1(n)
                                            game.Data.UnitObj(assignedList.Data1(listNr)).sandAItargetY = actualObjectiveTargetList.Data2(n)
                                        End If
                                    Next

                                    ' The parent's objectives lying in this zone move to the
                                    ' subfront with their data1. The loop runs backwards because
                                    ' removeObjective changes the parent's list, and the box was
                                    ' widened to every objective, so the local index lies inside
                                    ' the matrix.
                                    For objNr = area.objectiveCounter To 0 Step -1
                                        If sandAreaObjectiveIdMatrix.Value(area.objective(objNr).x - mapLeft, area.objective(objNr).y - mapTop) = actualObjectiveTargetList.Id(n) Then
                                            tempDirectFront.AddObjective(area.objective(objNr).x, area.objective(objNr).y)
                                            tempDirectFront.objective(tempDirectFront.objectiveCounter).data1 = area.objective(objNr).data1
                                            area.removeObjective(area.objective(objNr).x, area.objective(objNr).y)
                                        End If
                                    Next

                                    tempDirectFront.stance = area.stance
                                    tempDirectFront.level = area.level
                                    ' Name suffix by kind: LOA for weight 1, FLANK for weight 2,
                                    ' overridden by GUARD for flank objectives found in the first
                                    ' search round (value-list Data3 of 1).
                                    tempDirectFront.name = area.name + " Subfront #" + actualObjectiveTargetList.Id(n).ToString
                                    If actualObjectiveTargetList.Weight(n) = 1 Then tempDirectFront.name = area.name + " LOA #" + actualObjectiveTargetList.Id(n).ToString
                                    If actualObjectiveTargetList.Weight(n) = 2 Then tempDirectFront.name = area.name + " FLANK #" + actualObjectiveTargetList.Id(n).ToString
                                    Dim objectiveType As Integer
                                    objectiveType = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(n), 3)
                                    If objectiveType = 1 Then tempDirectFront.name = area.name + " GUARD #" + actualObjectiveTargetList.Id(n).ToString
                                    ' Short name is the parent's short name, a dot and the entry's
                                    ' position + 1, e.g. '.3' for the third entry.
                                    tempDirectFront.shortname = area.shortname + "." + (n + 1).ToString
                                    tempDirectFront.stance = area.stance
                                    tempDirectFront.priority = area.priority
                                    tempDirectFront.subFrontForId = area.id
                                    tempDirectFront.tempSubfrontOrigID = actualObjectiveTargetList.Id(n)
                                    tempDirectFront.tempSubfrontCenterX = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(n), 1)
                                    tempDirectFront.tempSubfrontCenterY = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(n), 2)
                                    executorListCounter = executorListCounter + 1
                                    ' subFrontNr numbers the subfronts of this area from 1 in
                                    ' creation order, and subFrontForId links each to its parent.
                                    tempDirectFront.subFrontNr = executorListCounter
                                    Dim supportX As Integer = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(n), 1)
                                    Dim supportY As Integer = actualObjectiveValueList.FindData(actualObjectiveTargetList.Id(n), 2)
                                    ' Marked as a pocket when its centre lies in an enemy region
                                    ' whose best supply is beyond the 25-percent range; the front
                                    ' builder then sets PocketCleaning and may add a weighted
                                    ' centre hex.
                                    If temporaryFunctionMatrix.Value(supportX, supportY) > 0 Then
                                        Dim supportArea As Integer = temporaryFunctionMatrix.Value(supportX, supportY)
                                        If enemyAreaSupply(supportArea) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            tempDirectFront.tempIsPocket = True
                                        End If
                                    End If
                                    oldState.AddArea(tempDirectFront)
                                    Dim enemyCountSup As Integer = 0
                                    Dim enemyCount As Integer = 0
                                    Dim unitcount As Integer = 0
                                    Dim unitcountSup As Integer = 0
                                    ' Moves the zone's hexes from the parent to the subfront in
                                    ' the area matrix and counts the units on them.
                                    For x = 0 To localWidth
                                        For y = 0 To localHeight
                                            If oldState.sandAreaMatrix.Value(x + mapLeft, y + mapTop) = area.id AndAlso sandAreaObjectiveIdMatrix.Value(x, y) = actualObjectiveTargetList.Id(n) Then

                                                oldState.sandAreaMatrix.Value(x + mapLeft, y + mapTop) = tempDirectFront.id
                                                If game.Data.MapObj(0).HexObj(x + mapLeft, y + mapTop).UnitCounter > -1 Then

                                                    If friendlyMatrix.Value(x + mapLeft, y + mapTop) = 2 Then

                                                        If unitSupplyMatrix.Value(x + mapLeft, y + mapTop) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                            ' Enemy units on hostile hexes are split by
                                                            ' unitSupplyMatrix beyond or within the 25-percent
                                                            ' range; 1 + UnitCounter is the number of units,
                                                            ' UnitCounter being the last list index.
                                                            enemyCount = enemyCount + 1 + game.Data.MapObj(0).HexObj(x + mapLeft, y + mapTop).UnitCounter
                                                        Else
                                                            enemyCountSup = enemyCountSup + 1 + game.Data.MapObj(0).HexObj(x + mapLeft, y + mapTop).UnitCounter
                                                        End If
                                                    Else

                                                        ' On other hexes only units already tagged with this
                                                        ' subfront's id are counted, split by friendly
                                                        ' supply.
                                                        For listNr = 0 To game.Data.MapObj(0).HexObj(x + mapLeft, y + mapTop).UnitCounter
                                                            Dim sandAreaUnit As Integer = game.Data.MapObj(0).HexObj(x + mapLeft, y + mapTop).UnitList(listNr)
                                                            If game.Data.UnitObj(sandAreaUnit).sandAISubfront = tempDirectFront.id Then
                                                                If ai.friendlySupplyMatrix.Value(x + mapLeft, y + mapTop) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                    unitcountSup = unitcountSup + 1
                                                                Else
                                                                    unitcount = unitcount + 1
                                                                End If
                                                            End If
                                                        Next

                                                    End If
                                                End If
                                            End If
                                        Next
                                    Next

                                    ' Mostly cut-off enemies (more than twice those still
                                    ' supplied) lower stances 4 to 6 by 3; otherwise, if own units
                                    ' beyond the 25-percent range are at least twice those within
                                    ' it and there is at least one, the subfront takes stance 9.
                                    ' Example: 7 cut-off and 3 supplied enemies turn stance 5 into
                                    ' 2.
                                    If enemyCount > enemyCountSup * 2 Then
                                        If tempDirectFront.stance >= 4 And tempDirectFront.stance <= 6 Then
                                            tempDirectFront.stance = tempDirectFront.stance - 3
                                        End If
                                    ElseIf unitcountSup >= unitcount * 2 And unitcountSup > 0 Then
                                        tempDirectFront.stance = 9
                                    End If
                                Else
                                    For listNr = 0 To assignedList.Counter
                                        If assignedList.Id(listNr) = actualObjectiveTargetList.Id(n) Then
                                            '*  units on the area-wide objective keep moving to the calculated target
                                            game.Data.UnitObj(assignedList.Data1(listNr)).sandAItargetX = actualObjectiveTargetList.Data1(n)
                                            game.Data.UnitObj(assignedList.Data1(listNr)).sandAItargetY = actualObjectiveTargetList.Data2(n)
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            ' The split result, including every new subfront, is published as subFrontState;
            ' everything below keeps reading oldState.
            Me.subFrontState = oldState.Clone
        End If

        ' The zone slot is cleared and the strength, retreat, superfront and zone matrices are
        ' recreated at full map size before the fronts are rebuilt.
        game.EventRelatedObj.ExecClearMatrix(game.DC2AIObj.VAR_ZONES_AREASLOT, 0, 0, 0, "")

        game.DC2AIObj.VAR_MATRIX_STRENGTH = New AIMatrix(game.DC2AIObj, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)
        game.DC2AIObj.VAR_MATRIX_RETREAT = New AIMatrix(game.DC2AIObj, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)
        game.DC2AIObj.VAR_MATRIX_SUPERFRONT = New AIMatrix(game.DC2AIObj, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)
        game.DC2AIObj.VAR_MATRIX_ZONES = New AIMatrix(game.DC2AIObj, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)

        ' Arrays indexed by area id with 100 spare slots past the highest id; each keeps the best
        ' hex of its area for stance 21 and 31 fronts.
        Dim maxDistanceByFrontID(oldState.GetHighestAreaId + 100) As Integer
        Dim maxDistanceCoordinateByFrontID(oldState.GetHighestAreaId + 100) As Coordinate
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                ' friendlyMatrix is recomputed with the same ownership rule as at the start,
                ' because the earlier pass left it unchanged but the front code below needs it
                ' alongside the new area ids.
                If map.HexObj(x, y).Regime = data.Turn Then
                    friendlyMatrix.Value(x, y) = 1
                Else
                    If map.HexObj(x, y).Regime > -1 Then
                        If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                            friendlyMatrix.Value(x, y) = 2
                        Else
                            friendlyMatrix.Value(x, y) = 0
                        End If
                    Else
                        friendlyMatrix.Value(x, y) = 0
                    End If
                End If
                If oldState.sandAreaMatrix.Value(x, y) > 0 Then
                    ' Hex score is 10 plus 10 per road plus 100 per VP; a strictly higher score
                    ' replaces the stored hex, so ties keep the first hex scanned. Example: two
                    ' roads and 3 VP score 330.
                    Dim frontValue As Integer = oldState.sandAreaMatrix.Value(x, y)
                    Dim hexScore As Integer = 10
                    hexScore += game.HandyFunctionsObj.HexRoadCount(x, y, 0) * 10
                    hexScore += 100 * game.Data.MapObj(0).HexObj(x, y).VP

                    If hexScore > maxDistanceByFrontID(frontValue) Then
                        maxDistanceByFrontID(frontValue) = hexScore
                        maxDistanceCoordinateByFrontID(frontValue).x = x
                        maxDistanceCoordinateByFrontID(frontValue).y = y
                        maxDistanceCoordinateByFrontID(frontValue).onmap = True
                    End If
                End If
            Next
        Next

        game.DC2AIObj.frontMatrix = New AIMatrix(game.DC2AIObj)

        Dim frontLinesMatrix As New AIMatrix(game.DC2AIObj)
        Dim friendlyTerritoryMatrix As New AIMatrix(game.DC2AIObj)
        Dim properRegimeMatrix As New AIMatrix(game.DC2AIObj)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                ' Negative area values are cleared to 0 in oldState itself before frontMatrix
                ' copies the ids.
                If oldState.sandAreaMatrix.Value(x, y) < 0 Then
                    oldState.sandAreaMatrix.Value(x, y) = 0
                End If
                game.DC2AIObj.frontMatrix.Value(x, y) = oldState.sandAreaMatrix.Value(x, y)
                If friendlyMatrix.Value(x, y) = 2 Then
                    frontLinesMatrix.Value(x, y) = 1
                End If
                If friendlyMatrix.Value(x, y) = 1 Then
                    friendlyTerritoryMatrix.Value(x, y) = 1
                End If
                ' properRegimeMatrix marks own hexes outside every area; the first front-line
                ' spread below is given it as a mask.
                If friendlyMatrix.Value(x, y) = 1 AndAlso game.DC2AIObj.frontMatrix.Value(x, y) = 0 Then
                    properRegimeMatrix.Value(x, y) = 1
                End If
            Next
        Next

        '* if front is empty, then sit at the edge of front
        For areaCounter = 0 To oldState.sandAreaCounter
            ' Objective hexes are also seeded as front lines, so every area with objectives
            ' contributes seeds even when no hostile hex touches it.
            With oldState.sandArea(areaCounter)
                For i = 0 To .objectiveCounter
                    frontLinesMatrix.Value(.objective(i).x, .objective(i).y) = 1
                Next
            End With
        Next
        frontLinesMatrix.ExpandAndAddValueForAnyRegimeMask(99, properRegimeMatrix, True, 9999, False)
        frontLinesMatrix.ExpandAndAddValueForAnyRegime(3, False, 9999, False)
        friendlyTerritoryMatrix.ExpandAndAddValueForAnyRegime(3, False, 9999, False)

        ' frontMatrix keeps only hexes where both the front-line spread and the 3-step spread of
        ' own territory left a value of 1 or more.
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If frontLinesMatrix.Value(x, y) < 1 Or friendlyTerritoryMatrix.Value(x, y) < 1 Then
                    game.DC2AIObj.frontMatrix.Value(x, y) = 0
                End If
            Next
        Next

        ai.AddLog("")

        For areaCounter = 0 To oldState.sandAreaCounter
            Dim actualSandArea As SandAreaClass = oldState.sandArea(areaCounter)
            Dim startHexes As Integer = 1
            ' Every area in oldState, parents and new subfronts alike, gets an AIFront with the
            ' same id; the defaults set here remain for stance values the table below does not
            ' list.
            Dim actualFront As New AIFront(game.DC2AIObj, startHexes)
            actualFront.FrontID = actualSandArea.id

            actualFront.strengthModifier = 100
            actualFront.UnitCountRatio = 1.0F
            actualFront.enemyPower = 100
            actualFront.Stance = 3
            actualFront.AverageStrength = 3.0F
            actualFront.OrigAverageStrength = 3.0F
            actualFront.sandUsage = True
            Dim sssticky As AIMatrix = New AIMatrix(ai)
            sssticky.MapMatrix2import(oldState.sandAreaMatrix)

            ' After the two value rewrites and ExpandAndAddValueForAnyRegime(2, ...), a unit whose
            ' hex reads below 1 in sssticky is treated as standing away from this area.
            sssticky.SetAllValuesNotValueXTo(0, actualFront.FrontID)
            sssticky.SetValueXToValueY(actualFront.FrontID, 1)

            sssticky.ExpandAndAddValueForAnyRegime(2, True, 9999, False)


            '*  if the actual area is an assault area, then make it an assault front !
            If actualSandArea.stance = 1 Then
                ' Sand stances map to front stance and strength: 1, 2, 3 give stance 3 at 5.0,
                ' 4.6, 4.0; 4 or 0 give 2 at 3.5; 5 gives 2 at 3.0; 6 gives 2 at 2.0 with
                ' unit-count ratio 0.75; 7 gives 1 at 2.0; 8 gives 4 at 1.5; 9 adds FrontType 12;
                ' 21 and 31 become FrontType 10 at stance 2, aimed at the area's best-scored hex.
                actualFront.Stance = 3
                actualFront.AverageStrength = 5.0F
            ElseIf actualSandArea.stance = 2 Then
                actualFront.Stance = 3
                actualFront.AverageStrength = 4.6F
            ElseIf actualSandArea.stance = 3 Then
                actualFront.Stance = 3
                actualFront.AverageStrength = 4.0F
            ElseIf actualSandArea.stance = 4 Or actualSandArea.stance = 0 Then
                actualFront.Stance = 2
                actualFront.AverageStrength = 3.5F
            ElseIf actualSandArea.stance = 5 Then
                actualFront.Stance = 2
                actualFront.AverageStrength = 3.0F
            ElseIf actualSandArea.stance = 6 Then
                actualFront.Stance = 2
                actualFront.AverageStrength = 2.0F
                actualFront.UnitCountRatio = 0.75F
            ElseIf actualSandArea.stance = 7 Then
                actualFront.Stance = 1
                actualFront.AverageStrength = 2.0F
            ElseIf actualSandArea.stance = 8 Then
                actualFront.Stance = 4
                actualFront.AverageStrength = 1.5F
            ElseIf actualSandArea.stance = 9 Then
                actualFront.FrontType = 12
                actualFront.Stance = 4
                actualFront.AverageStrength = 1.5F
            ElseIf actualSandArea.stance = 21 Or actualSandArea.stance = 31 Then
                actualFront.FrontType = 10
                actualFront.Stance = 2
                actualFront.targetX = maxDistanceCoordinateByFrontID(actualFront.FrontID).x
                actualFront.targetY = maxDistanceCoordinateByFrontID(actualFront.FrontID).y
            End If
            ' OrigAverageStrength is reset to whatever strength the stance table chose.
            actualFront.OrigAverageStrength = actualFront.AverageStrength

            ai.AddLog("")
            ai.AddLog("Front ID#" + actualSandArea.id.ToString + ", Stance: " + actualSandArea.stance.ToString)

            '*  Clean unexisting units
            For unr = actualSandArea.unitCounter To 0 Step -1
                ' A second dead-entry sweep over oldState, which now includes the new subfronts;
                ' only entries that resolve to a live unit reach the front.
                Dim reHistoricalID As Integer = actualSandArea.unitListHisID(unr)
                reSubId = actualSandArea.unitListHisSubPart(unr)
                Dim reHisUnit As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(reHistoricalID)
                Dim reUnit As Integer = game.HandyFunctionsObj.GetUnitByHistorical(reHisUnit, reSubId)
                If reUnit = -1 Then
                    actualSandArea.removeUnr(reHistoricalID, reSubId)
                End If
            Next

            '*  prepare (transfer) units

            For unr = 0 To actualSandArea.unitCounter
                Dim reHistoricalID As Integer = actualSandArea.unitListHisID(unr)
                reSubId = actualSandArea.unitListHisSubPart(unr)
                Dim reHisUnit As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(reHistoricalID)
                Dim reUnit As Integer = game.HandyFunctionsObj.GetUnitByHistorical(reHisUnit, reSubId)
                If reUnit > -1 AndAlso game.Data.UnitObj(reUnit).IsHQ = False Then
                    Dim temp As Integer = sssticky.Value(game.Data.UnitObj(reUnit).X, game.Data.UnitObj(reUnit).Y)

                    ' Only on execution passes is a unit away from its area split off: beyond the
                    ' 25-percent friendly range it gets an escape front, constructed with 12 and
                    ' set to stance 4; otherwise a reserve front, constructed with 2, whose
                    ' TargetFrontID is this area.
                    If temp < 1 And setReadyForExecute = True Then

                        If ai.friendlySupplyMatrix.Value(game.Data.UnitObj(reUnit).X, game.Data.UnitObj(reUnit).Y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then

                            Dim tempFront As AIFront = New AIFront(ai, 12)
                            tempFront.Stance = 4
                            tempFront.AddUnit(reUnit)
                            ' FrontID is the highest area id plus Historical * 10 plus the
                            ' sub-part, distinct for sub-parts 0 to 9. Example: highest id 14,
                            ' Historical 37 and sub-part 2 give 386.
                            tempFront.FrontID = oldState.GetHighestAreaId + (game.Data.UnitObj(reUnit).Historical * 10 + reSubId)
                            game.DC2AIObj.masterPlan.AddFront(tempFront, True)
                            game.Data.UnitObj(reUnit).AIGroup = tempFront.FrontID
                            ai.AddLog("-" + game.Data.UnitObj(reUnit).Name + " [[ ESCAPE FRONT added ]]")
                            ' Setting reUnit to -1 keeps the split-off unit out of the area front
                            ' built below.
                            reUnit = -1
                        Else

                            Dim tempFront As AIFront = New AIFront(ai, 2)
                            tempFront.AddUnit(reUnit)
                            tempFront.FrontID = oldState.GetHighestAreaId + (game.Data.UnitObj(reUnit).Historical * 10 + reSubId)
                            tempFront.TargetFrontID = actualSandArea.id
                            game.DC2AIObj.masterPlan.AddFront(tempFront, True)
                            game.Data.UnitObj(reUnit).AIGroup = tempFront.FrontID
                            ai.AddLog("-" + game.Data.UnitObj(reUnit).Name + " [[ RESERVE FRONT moving in ]]")
                            reUnit = -1

                        End If
                    End If
                End If
                If reUnit > -1 Then
                    If game.Data.UnitObj(reUnit).IsHQ = False Then
                        ' Non-HQ units of TempCategory 2 join as artillery unless the front has
                        ' FrontType 12 (sand stance 9); all other non-HQ units join as regular
                        ' units.
                        If game.Data.UnitObj(reUnit).TempCategory = 2 And actualFront.FrontType <> 12 Then

                            actualFront.AddArtUnit(reUnit)
                            ai.AddLog("-" + game.Data.UnitObj(reUnit).Name + " (artillery)")

                        Else
                            actualFront.AddUnit(reUnit)
                            ai.AddLog("-" + game.Data.UnitObj(reUnit).Name + " (reg)")
                        End If
                    Else
                        ai.AddLog("-" + game.Data.UnitObj(reUnit).Name + " (is HQ, but not included in actual unitList)")
                    End If

                    ' HQ units are only logged, not added, but still get this front's AIGroup.
                    game.Data.UnitObj(reUnit).AIGroup = actualFront.FrontID

                End If

            Next
            ' Objectives are copied to the front; onebyteEnemy notes whether any of them lies on a
            ' hostile hex.
            Dim onebyteEnemy As Boolean = False
            For objNr = 0 To actualSandArea.objectiveCounter
                actualFront.AddObjective(actualSandArea.objective(objNr))
                If friendlyMatrix.Value(actualSandArea.objective(objNr).x, actualSandArea.objective(objNr).y) = 2 Then
                    onebyteEnemy = True
                End If

            Next
            ' A subfront with no hostile objective that is either a stance-3 front without
            ' objectives or a pocket gets a centre objective: the highest-valued hostile hex of
            ' its area.
            If onebyteEnemy = False And actualSandArea.tempSubfrontOrigID > 0 And ((actualFront.Stance = 3 And actualSandArea.objectiveCounter = -1) Or actualSandArea.tempIsPocket = True) Then

                Dim highestValue As Integer = 0
                Dim highestCoord As Coordinate
                Dim hexValue As Integer
                highestCoord.onmap = False
                For x = 0 To mapWidth
                    For y = 0 To mapHeight
                        If oldState.sandAreaMatrix.Value(x, y) = actualSandArea.id And friendlyMatrix.Value(x, y) = 2 Then
                            ' Base value is the enemyBarrierMatrix value when under 5, else 8
                            ' minus it and never below 0.
                            If enemyBarrierMatrix.Value(x, y) < 5 Then
                                hexValue = enemyBarrierMatrix.Value(x, y)
                            Else
                                hexValue = 8 - enemyBarrierMatrix.Value(x, y)
                                If hexValue < 0 Then
                                    hexValue = 0
                                End If
                            End If
                            If actualSandArea.tempIsPocket Then
                                ' A pocket multiplies by UnitCounter + 2, a road by 1.5 and a
                                ' bridge on it by 2 more, a city level above 1 by that level, and
                                ' VP by Sqrt(VP + 1). Example: barrier 2 in a pocket hex with 3
                                ' units gives 8, a road makes 12, 3 VP make 24. A strict
                                ' comparison keeps the first best hex and never picks one valued
                                ' 0.
                                hexValue *= game.Data.MapObj(0).HexObj(x, y).UnitCounter + 2
                            End If
                            If game.HandyFunctionsObj.HasHexRoad(x, y, 0) Then
                                hexValue = CInt(hexValue * 1.5)
                                If game.HandyFunctionsObj.HasHexBridge(x, y, 0) Then
                                    hexValue *= 2
                                End If
                            End If
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).cityLevel > 1 Then
                                hexValue *= game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).cityLevel
                            End If
                            If game.Data.MapObj(0).HexObj(x, y).VP > 0 Then
                                hexValue = CInt(hexValue * Sqrt(game.Data.MapObj(0).HexObj(x, y).VP + 1))
                            End If
                            If hexValue > highestValue Then
                                highestValue = hexValue
                                highestCoord.x = x
                                highestCoord.y = y
                                highestCoord.onmap = True
                            End If
                        End If
                    Next
                Next

                ' The chosen hex is stored as the subfront's centre and added as an objective with
                ' both data fields 0.
                If highestCoord.onmap = True Then
                    actualSandArea.tempSubfrontCenterX = highestCoord.x
                    actualSandArea.tempSubfrontCenterY = highestCoord.y
                    coor.x = actualSandArea.tempSubfrontCenterX
                    coor.y = actualSandArea.tempSubfrontCenterY
                    coor.onmap = True
                    coor.data2 = 0
                    coor.data1 = 0
                    actualFront.AddObjective(coor)
                End If

            End If

            actualFront.PocketCleaning = actualSandArea.tempIsPocket
            If actualSandArea.tempIsPocket = True Then
                ai.AddLog("==> IS POCKET !")
            End If

            ' Area fronts are added with False as the second argument, unlike the engineer, escape
            ' and reserve fronts above.
            game.DC2AIObj.masterPlan.AddFront(actualFront, False)

        Next


        ' Enemy figures are recomputed for every front in masterPlan, engineer and unit fronts
        ' included; a front whose FrontID matches no area id finds no hexes and keeps zeros.
        For areaCounter = 0 To game.DC2AIObj.masterPlan.Counter
            Dim actualFront As AIFront
            actualFront = game.DC2AIObj.masterPlan.Front(areaCounter)
            actualFront.enemyPower = 0
            actualFront.FrontHexes = 0
            actualFront.addedFictivePower = 0
            Dim tempSandAreaExtraPower As Integer
            Dim tempSandAreaExtraHexes As Integer
            tempSandAreaExtraPower = 0
            tempSandAreaExtraHexes = 0
            For x = 0 To mapWidth
                For y = 0 To mapHeight
                    If oldState.sandAreaMatrix.Value(x, y) = actualFront.FrontID Then
                        ' FrontHexes counts the area's frontier hexes from the start of this call,
                        ' not frontier hexes of the new subfront layout.
                        If outerAreaFrontier.Value(x, y) = 1 Then
                            actualFront.FrontHexes = actualFront.FrontHexes + 1
                        End If
                        If friendlyMatrix.Value(x, y) <> 1 AndAlso game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                            For unr = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                Dim reUnit As Integer = game.Data.MapObj(0).HexObj(x, y).UnitList(unr)
                                ' enemyPower sums units on non-own hexes with enemyBarrierMatrix
                                ' under 4; the extra power and the extra count take every unit on
                                ' non-own hexes, and the count goes up once per unit, not once per
                                ' hex.
                                If enemyBarrierMatrix.Value(x, y) < 4 Then
                                    actualFront.enemyPower = actualFront.enemyPower + game.Data.UnitObj(reUnit).TempUnitPowerAbs
                                End If
                                tempSandAreaExtraPower += game.Data.UnitObj(reUnit).TempUnitPowerAbs
                                tempSandAreaExtraHexes += 1
                            Next
                        End If
                    End If
                Next
            Next

            ' addedFictivePower is the mean power of those units times Sqrt(units.counter + 2),
            ' and UnitCountRatio is Max(1, units.counter) over their number. Example: 1200 over 4
            ' units with units.counter 3 gives 300 * Sqrt(5) = 671 and a ratio of 0.75. With no
            ' such units, addedFictivePower stays 0 and UnitCountRatio keeps the stance table's
            ' value.
            If tempSandAreaExtraHexes > 0 Then
                Dim fictivePower As Integer
                fictivePower = CInt(tempSandAreaExtraPower / tempSandAreaExtraHexes)
                fictivePower = CInt(fictivePower * Sqrt(actualFront.units.counter + 2))
                actualFront.addedFictivePower = fictivePower
                actualFront.UnitCountRatio = CSng(Max(1, actualFront.units.counter) / tempSandAreaExtraHexes)
            End If
        Next

        ' The log name tells execution and preparation passes apart.
        If setReadyForExecute = True Then
            ai.WriteLog("SAND_ExecuteDelegateEXEC")
        End If
        If setReadyForExecute = False Then
            ai.WriteLog("SAND_ExecuteDelegatePrep")
        End If

        ai.ClearLog()

        ' extendedMatrix keeps the full area ids after the split, before frontMatrix is trimmed to
        ' a band below.
        game.DC2AIObj.extendedMatrix = New AIMatrix(game.DC2AIObj)
        game.DC2AIObj.extendedMatrix.MapMatrix2import(oldState.sandAreaMatrix)


        Dim dynamicExtendedSandAreaMatrix As New AIMatrix(game.DC2AIObj)


        For x = 0 To mapWidth
            For y = 0 To mapHeight
                ' Seeds a band on own front hexes that touch a hostile hex or a hex outside
                ' frontMatrix.
                If friendlyMatrix.Value(x, y) = 1 And game.DC2AIObj.frontMatrix.Value(x, y) > 0 Then
                    Dim tempCheck As Integer = 0

                    For d = 1 To 6
                        coor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                        If coor.onmap = True Then
                            If friendlyMatrix.Value(coor.x, coor.y) = 2 Then
                                tempCheck = 1
                            Else
                                If game.DC2AIObj.frontMatrix.Value(coor.x, coor.y) < 1 Then
                                    tempCheck = 1
                                End If
                            End If
                        End If

                    Next
                    If tempCheck = 1 Then
                        dynamicExtendedSandAreaMatrix.Value(x, y) = 1
                    End If

                End If
            Next
        Next

        ' The band is spread inside frontMatrix up to VAR_FRONTLINE_DEPTH and then applied to
        ' frontMatrix through RemoveValuesByMask with value 0; frontlinesMatrix keeps a copy of
        ' the result.
        dynamicExtendedSandAreaMatrix.ExpandValueForAnyRegimeWithinMask(game.DC2AIObj.frontMatrix, game.DC2AIObj.VAR_FRONTLINE_DEPTH)
        game.DC2AIObj.frontMatrix.RemoveValuesByMask(dynamicExtendedSandAreaMatrix, 0, -1)
        game.DC2AIObj.frontlinesMatrix = game.DC2AIObj.frontMatrix.Clone
        ' Both supply matrices are rebuilt after frontMatrix has changed, enemy first this time.
        game.DC2AIObj.MakeEnemySupplyMatrix()
        game.DC2AIObj.MakeFriendlySupplyMatrix()
        game.DC2AIObj.ProbablyOutOfSupply = New AIMatrix(game.DC2AIObj)

        ' probableOwner is the final ownership map; friendlyDistance is built like the barrier
        ' matrices, but with 39 as the first expansion argument, and is then masked again with
        ' value 1.
        game.DC2AIObj.probableOwner = friendlyMatrix.Clone()
        game.DC2AIObj.friendlyDistance = friendlyMatrix.Clone
        game.DC2AIObj.friendlyDistance.RemoveValuesByMask(friendlyMatrix, 2, -1)


        game.DC2AIObj.friendlyDistance.ExpandAndAddValueForAnyRegime(39, False, 9999, False)
        game.DC2AIObj.friendlyDistance.RemoveValuesByMask(friendlyMatrix, 1, -1)

        '***  log fronts
        '********************************************************************************************

        If debug = True And setReadyForExecute = True Then
            ai.Screenshot("Sand_DC2Ai_frontMatrix", game.DC2AIObj.frontMatrix.Value, True, 0, 0)
        End If
        ' ai.frontList receives a clone of ai.masterPlan; the debug front log is written only on
        ' execution passes.
        ai.frontList = ai.masterPlan.Clone
        If debug = True And setReadyForExecute = True Then
            game.DC2AIObj.LogFronts("Sand_DC2Ai_FrontsLog")
        End If

    End Sub


End Class
