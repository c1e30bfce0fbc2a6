' Returns surplus subformations from the current regime's units to their supreme HQs, the HQs
' whose historical type is 8, through the LIS network. Pass 1 is always run and covers only
' subformations whose reinforcement category allows a return. Pass 2 runs only in normal mode and
' compares each unit with its predefined template to find everything beyond it. Each pass first
' stores per-unit request and cap lists and then builds pickup-hex maps for units under each
' supreme HQ. It then releases transfers in growing percentage steps, limited by each HQ's LIS
' points, moving troops and their weapon items and charging the trajectory. In swappy mode the
' transfer is an exchange: the unit gets a subformation back from the HQ.
Option Strict Off
Option Explicit On
Partial Public Class ProcessingClass


#Region "LIS_Returns"
    Public Sub LIS_UnitAutoReinforceReturns(ByVal normal As Boolean, ByVal swappy As Boolean)
        ' Step added to CurMaxPercent on each superloop pass, so the outer release cap climbs 20,
        ' 40, 60, 80, 100 and the superloop runs five times.
        Dim time As Integer = 20 'el iteration time 

        Dim Ss As Integer
        Dim Ss2 As Integer
        Dim Ss3 As Integer
        Dim CurrentReinforcementNeed As Integer
        Dim LogNeeded As Integer
        Dim ReinforcementNr As Integer
        Dim Nr As Integer
        Dim SFObjNr As Integer
        Dim SFObjNr2 As Integer
        Dim ReinforcementType As Integer
        Dim ReinforcementType2 As Integer
        Dim HisUnitNr As Integer
        Dim regime As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim SFtype As Integer
        Dim SFtypeto As Integer
        Dim Qty As Integer
        Dim Done As Boolean
        Dim WeaponSystemCounter As Integer

        Dim ReinftypeList As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(412))
        ' Resets the processing log buffer so this run's log, written by WritePLog at the end,
        ' starts empty.
        plogcounter = -1
        AddPLog("LIS_AutoReinforceRETURNS")
        AddPLog("")

        Dim CurMaxPercent As Integer
        Dim SCounter2 As Integer 'super loop counter
        Dim SHQCounter As Integer
        Dim UnitLoop3 As Boolean
        Dim coord As Coordinate


        ' ReinforcementNr is the pass number: pass 1 handles category-driven returns, pass 2
        ' handles surplus over the predefined template.
        ReinforcementNr = 1
        Do

            Done = False
            ' Normal mode runs both passes. Swappy mode runs only pass 1. With both flags False,
            ' no pass runs, but the log is still written and the network is still reset
            ' afterwards.
            If normal = True Then Done = True
            If swappy = True And ReinforcementNr = 1 Then Done = True
            If Done Then
                If normal Then AddPLog("NORMAL PHASE " + ReinforcementNr.ToString)
                If swappy Then AddPLog("SWAPPY PHASE " + ReinforcementNr.ToString)

                AddPLog("")
                ' First phase: rebuilds each unit's tempRequestItems (what it may send back) and
                ' tempMaxItems (cap per reinforcement type) from scratch. Units that fail the
                ' filters keep the empty lists set here.
                For Ss = 0 To game.Data.UnitCounter
                    game.Data.UnitObj(Ss).tempRequestItems = New SimpleList
                    game.Data.UnitObj(Ss).tempMaxItems = New SimpleList

                    HisUnitNr = game.Data.UnitObj(Ss).Historical
                    Dim replenish As Boolean = False

                    ' A historical unit with variable 11 above zero marks the unit as
                    ' replenishing, which blocks category-1 subformations from being returned in
                    ' pass 1.
                    If HisUnitNr > -1 Then
                        If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(11) > 0 Then replenish = True
                    End If

                    ' Only the current regime's non-predefined units that pass the auto-reinforce
                    ' rules are processed. A battlegroup qualifies only when its
                    ' SOReplacementPercent is 0.
                    If game.Data.UnitObj(Ss).Regime = game.Data.Turn And game.Data.UnitObj(Ss).PreDef = -1 And game.HandyFunctionsObj.LIS_AutoReinforceRulesValid(Ss) = True And (game.HandyFunctionsObj.CheckIsBattlegroup(Ss) = False Or game.Data.UnitObj(Ss).SOReplacementPercent = 0) Then
                        'HQ needs LIS replemish if brought in
                        HisUnitNr = game.Data.UnitObj(Ss).Historical
                        If HisUnitNr > -1 Then
                            ' In normal mode, an HQ whose historical TempVar1 is 1 and that has a
                            ' nonzero replacement percent is skipped by clearing HisUnitNr. Swappy
                            ' mode still processes it.
                            If game.Data.UnitObj(Ss).IsHQ And game.Data.HistoricalUnitObj(HisUnitNr).TempVar1 = 1 Then
                                If game.Data.UnitObj(Ss).SOReplacementPercent <> 0 Then
                                    If normal Then HisUnitNr = -1
                                End If
                            End If
                        End If
                        If HisUnitNr > -1 Then
                            ' Lists are built when historical variable 11 is below 1, or
                            ' regardless of it when the numeric value of game.Data.Designer is 220
                            ' or more.
                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(11) < 1 Or CInt(Val(game.Data.Designer)) >= 220 Then

                                'Create Reinforcement list
                                SFObjNr = game.Data.HistoricalUnitObj(HisUnitNr).SubParts(0)
                                SFObjNr = game.HandyFunctionsObj.GetPreDef(SFObjNr)
                                Dim MainHQ As Integer = -1
                                ' MainHQ climbs at most two levels looking for an HQ of historical
                                ' type 8 or higher. If the direct HQ is below 8 and has no parent,
                                ' it stays as is. If both levels are below 8, it becomes -1 and no
                                ' HQ log is written.
                                If game.Data.UnitObj(Ss).HQ > -1 Then MainHQ = game.Data.UnitObj(Ss).HQ
                                If MainHQ > -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(MainHQ).Historical).Type < 8 Then
                                        If game.Data.UnitObj(MainHQ).HQ > -1 Then
                                            MainHQ = game.Data.UnitObj(MainHQ).HQ
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(MainHQ).Historical).Type < 8 Then
                                                MainHQ = -1
                                            End If
                                        End If
                                    End If
                                End If


                                ' AvailableUnits counts subformations that may leave.
                                ' NewDemandList first holds template counts and is later replaced
                                ' by the surplus. demandlist tracks current minus template per
                                ' reinforcement type, including the secondary type.
                                Dim NewDemandList As New SimpleList
                                Dim demandlist As New SimpleList
                                Dim AvailableUnits As New SimpleList

                                HisUnitNr = game.Data.UnitObj(Ss).Historical
                                Dim replaceaffordable1 As Boolean = False
                                Dim replaceaffordable2 As Boolean = False
                                Dim replaceaffordable3 As Boolean = False
                                Dim replaceaffordable4 As Boolean = False

                                If HisUnitNr > -1 Then
                                    If swappy Then

                                        ' In swappy mode a flag is True when its historical
                                        ' variable (42 to 45) is not 1, so the matching category 2
                                        ' to 5 is eligible only when that variable equals 1.
                                        If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(42) <> 1 Then replaceaffordable1 = True
                                        If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(43) <> 1 Then replaceaffordable2 = True
                                        If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(44) <> 1 Then replaceaffordable3 = True
                                        If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(45) <> 1 Then replaceaffordable4 = True

                                    Else
                                        If normal Then


                                            ' In normal mode a flag is True when its variable is 1
                                            ' or less, so categories 2 to 5 are eligible only when
                                            ' the variable is above 1, which is the opposite of
                                            ' swappy.
                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(42) <= 1 Then replaceaffordable1 = True
                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(43) <= 1 Then replaceaffordable2 = True
                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(44) <= 1 Then replaceaffordable3 = True
                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(45) <= 1 Then replaceaffordable4 = True

                                        End If
                                    End If
                                End If

                                If SFObjNr > -1 Then
                                    For Ss2 = 0 To game.Data.UnitObj(Ss).SFCount
                                        SFObjNr2 = game.Data.UnitObj(Ss).SFList(Ss2)
                                        SFtype = game.Data.SFObj(SFObjNr2).Type
                                        ReinforcementType = game.Data.SFTypeObj(SFtype).ReinforcementType
                                        ReinforcementType2 = game.Data.SFTypeObj(SFtype).ReinforcementType2
                                        Qty = game.Data.SFObj(SFObjNr2).Qty

                                        ' Category for this subformation type under this regime,
                                        ' read from column 2 of the string list; it selects which
                                        ' flag below controls eligibility.
                                        Dim ReinfVar As Integer = CInt(game.Data.StringListObj(ReinftypeList).GetData2(1, regime, 0, game.Data.SFTypeObj(SFtype).Id, 2))

                                        Dim Ok As Boolean = False
                                        ' Pass 2 accepts every subformation. Pass 1 accepts a
                                        ' subformation only when its category's blocking condition
                                        ' is False; an unmatched category leaves Ok False.
                                        If ReinforcementNr = 2 Then Ok = True
                                        If ReinforcementNr = 1 And ReinfVar = 1 And replenish = False Then Ok = True 'initial replenishment
                                        If ReinforcementNr = 1 And ReinfVar = 2 And replaceaffordable1 = False Then Ok = True
                                        If ReinforcementNr = 1 And ReinfVar = 3 And replaceaffordable2 = False Then Ok = True
                                        If ReinforcementNr = 1 And ReinfVar = 4 And replaceaffordable3 = False Then Ok = True
                                        If ReinforcementNr = 1 And ReinfVar = 5 And replaceaffordable4 = False Then Ok = True

                                        If Ok = True Then
                                            If ReinforcementType > -1 And Qty > 0 Then
                                                AvailableUnits.AddWeight(ReinforcementType, Qty, game.Data.SFTypeObj(SFtype).Weight2, 0, 0, 0, 0, True, False, False)
                                            End If
                                            If ReinforcementType > -1 And Qty > 0 Then
                                                demandlist.AddWeight(ReinforcementType, Qty, 0, 0, 0, 0, 0, True, False, False)
                                            End If

                                            If ReinforcementType2 > -1 And ReinforcementType <> ReinforcementType2 And Qty > 0 Then
                                                demandlist.AddWeight(ReinforcementType2, Qty, 0, 0, 0, 0, 0, True, False, False)
                                            End If
                                        End If

                                    Next Ss2
                                End If

                                ' Template comparison happens only in pass 2. In pass 1,
                                ' NewDemandList stays empty, so every accepted subformation counts
                                ' as returnable.
                                If SFObjNr > -1 And ReinforcementNr = 2 Then

                                    For Ss2 = 0 To game.Data.UnitObj(SFObjNr).SFCount
                                        SFObjNr2 = game.Data.UnitObj(SFObjNr).SFList(Ss2)
                                        SFtype = game.Data.SFObj(SFObjNr2).Type
                                        ReinforcementType = game.Data.SFTypeObj(SFtype).ReinforcementType
                                        ReinforcementType2 = game.Data.SFTypeObj(SFtype).ReinforcementType2
                                        Qty = game.Data.SFObj(SFObjNr2).Qty
                                        ' A unit with SOReplacementPercent 0 keeps no template
                                        ' quota, so all of its accepted subformations count as
                                        ' surplus.
                                        If game.Data.UnitObj(Ss).SOReplacementPercent = 0 Then
                                            Qty = 0
                                        End If

                                        If ReinforcementType > -1 And Qty > 0 Then
                                            NewDemandList.AddWeight(ReinforcementType, Qty, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                        If ReinforcementType > -1 And Qty > 0 Then
                                            demandlist.RemoveWeight(ReinforcementType, Qty, 0, 0, 0, 0, 0, True, False, True)
                                        End If

                                        If ReinforcementType2 > -1 And ReinforcementType <> ReinforcementType2 And Qty > 0 Then
                                            demandlist.RemoveWeight(ReinforcementType2, Qty, 0, 0, 0, 0, 0, True, False, True)
                                        End If
                                    Next Ss2
                                End If


                                ' Subtracts template counts from current counts and drops types at
                                ' zero or below. For example, 5 of type A held against a template
                                ' of 3 leaves a request of 2, while 2 held against 3 leaves
                                ' nothing.
                                AvailableUnits.RemoveWeight(NewDemandList)
                                AvailableUnits.removeWeight0orLower()
                                demandlist.removeWeight0orLower()
                                ' The surplus is cloned so the request list stored on the unit is
                                ' a separate object from the working list.
                                NewDemandList = AvailableUnits.Clone()


                                If NewDemandList.Counter > -1 Then
                                    game.Data.UnitObj(Ss).tempRequestItems = NewDemandList


                                    For Ss2 = 0 To NewDemandList.Counter
                                        If normal Then
                                            ' In normal mode each surplus type is logged on the
                                            ' unit (code 10) and, when found, on its main HQ (code
                                            ' 18) with the surplus quantity.
                                            game.Data.UnitObj(Ss).AddLog(10, NewDemandList.Id(Ss2), 0, NewDemandList.Weight(Ss2))
                                            If MainHQ > -1 Then
                                                game.Data.UnitObj(MainHQ).AddLog(18, NewDemandList.Id(Ss2), 0, NewDemandList.Weight(Ss2))
                                            End If
                                        End If
                                    Next Ss2

                                End If

                                If demandlist.Counter > -1 Then
                                    game.Data.UnitObj(Ss).tempMaxItems = demandlist
                                End If
                            End If
                        End If
                    End If
                Next Ss

                'LOOP TO SET TEMPCOORDLIST ON SHQ UNITS
                For Ss2 = 0 To game.Data.UnitCounter
                    ' Second phase: clears every unit's pickup maps so only units mapped in this
                    ' pass carry coordinates.
                    game.Data.UnitObj(Ss2).tempCoords = Nothing
                    game.Data.UnitObj(Ss2).tempComplexCoords = Nothing
                Next Ss2


                Dim SHQList As New SimpleList


                For Ss = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(Ss).IsHQ = True And game.Data.UnitObj(Ss).Regime = game.Data.Turn Then
                        SFObjNr = game.Data.UnitObj(Ss).Historical
                        If SFObjNr > -1 Then
                            ' Only HQs of historical type 8 act as return destinations; each one
                            ' collects the units in its HQ chain that have requests.
                            If game.Data.HistoricalUnitObj(SFObjNr).Type = 8 Then


                                Dim AddshipIt As Boolean = False

                                For Ss2 = 0 To game.Data.UnitCounter
                                    If game.HandyFunctionsObj.IsUnitInHQChain(Ss2, Ss) = True And game.Data.UnitObj(Ss2).Historical > -1 And Ss2 <> Ss Then
                                        If game.Data.UnitObj(Ss2).tempRequestItems.Counter > -1 Then

                                            AddshipIt = True
                                            HisUnitNr = game.Data.UnitObj(Ss2).Historical
                                            ' Historical variable 71 sets the movement speed used
                                            ' for the pickup radius, and variable 72 is passed as
                                            ' the maximum range to the prediction.
                                            Dim movemalus As Integer = game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(71)
                                            Dim maxumrange As Integer = game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(72)
                                            Dim movespeedd As Integer = movemalus
                                            Dim ulx As Integer = game.Data.UnitObj(Ss2).X
                                            Dim uly As Integer = game.Data.UnitObj(Ss2).Y
                                            Dim umap As Integer = game.Data.UnitObj(Ss2).Map
                                            game.Data.UnitObj(Ss2).tempCoords = New CoordList
                                            game.Data.UnitObj(Ss2).tempComplexCoords = New ComplexCoordList

                                            ' Predicts movement from the unit's hex out to twice
                                            ' its speed. The grid scan below reads the costs from
                                            ' game.EditObj.TempValue(0) and the predecessor hexes
                                            ' from TempCameFrom(0) right after this call.
                                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, maxumrange, 0, movespeedd * 2, ulx, uly, umap, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                                            Dim tempX As Integer
                                            Dim tempY As Integer

                                            ' Scans only map 0, and the coordinates stored below
                                            ' are recorded with map 0.
                                            For tempX = 0 To game.Data.MapObj(0).MapWidth
                                                For tempY = 0 To game.Data.MapObj(0).MapHeight
                                                    If game.EditObj.TempValue(0).Value(tempX, tempY) <= movespeedd * 2 Then
                                                        Dim Distance As Integer
                                                        Distance = game.EditObj.TempValue(0).Value(tempX, tempY)

                                                        'Percentage Calculator.
                                                        Dim ThisPercentage As Integer
                                                        ThisPercentage = 0
                                                        ' Pickup share: 100 within speed, then falling
                                                        ' linearly to 0 at twice the speed. For example,
                                                        ' with speed 10 and cost 15, the share is 100 -
                                                        ' 100*5/10 = 50, and a cost of exactly 20 gives 0.
                                                        If Distance <= movespeedd Then
                                                            ThisPercentage = 100
                                                        Else
                                                            If Distance < movespeedd * 2 Then
                                                                ThisPercentage = 100 - CInt((100 * (Distance - movespeedd)) / (movespeedd))
                                                            End If
                                                        End If
                                                        Dim templist As New CoordList(True)
                                                        Dim Tempcoord4 As New Coordinate
                                                        Tempcoord4.onmap = True
                                                        Tempcoord4.x = tempX
                                                        Tempcoord4.y = tempY
                                                        ' The path starts from this hex's predecessor,
                                                        ' replacing the values set just above, and follows
                                                        ' predecessors back toward the unit.
                                                        Tempcoord4 = game.EditObj.TempCameFrom(0).Value(tempX, tempY)

                                                        Do While Tempcoord4.onmap
                                                            Dim Distance3 As Integer
                                                            Distance3 = game.EditObj.TempValue(0).Value(Tempcoord4.x, Tempcoord4.y)

                                                            Dim ThisPercentage3 As Integer
                                                            ThisPercentage3 = 0
                                                            If Distance3 <= movespeedd Then
                                                                ThisPercentage3 = 100
                                                            Else
                                                                If Distance3 < movespeedd * 2 Then
                                                                    ThisPercentage3 = 100 - CInt((100 * (Distance3 - movespeedd)) / (movespeedd))
                                                                End If
                                                            End If

                                                            ' Stops the walk when a hex repeats, so a cycle in
                                                            ' the predecessor grid cannot loop forever. An
                                                            ' off-map predecessor also ends it through the loop
                                                            ' condition.
                                                            If templist.FindSlot(Tempcoord4.x, Tempcoord4.y, Tempcoord4.map) = -1 Then
                                                                templist.AddCoord(Tempcoord4.x, Tempcoord4.y, Tempcoord4.map, Distance3, ThisPercentage3)
                                                                Tempcoord4 = game.EditObj.TempCameFrom(0).Value(Tempcoord4.x, Tempcoord4.y)
                                                            Else
                                                                Tempcoord4.onmap = False
                                                            End If
                                                        Loop


                                                        ' tempComplexCoords stores each reachable hex with
                                                        ' its cost, share and path, and tempCoords stores
                                                        ' the same data without the path.
                                                        game.Data.UnitObj(Ss2).tempComplexCoords.AddCoord(tempX, tempY, 0, game.EditObj.TempValue(0).Value(tempX, tempY), ThisPercentage, templist)

                                                        game.Data.UnitObj(Ss2).tempCoords.AddCoord(tempX, tempY, 0, game.EditObj.TempValue(0).Value(tempX, tempY), ThisPercentage)
                                                    End If
                                                Next tempY
                                            Next tempX

                                        End If
                                    End If
                                Next Ss2

                                If AddshipIt = True Then
                                    ' Only HQs with at least one mapped subordinate join SHQList.
                                    ' They get an item list if they have none so weapon items can
                                    ' be moved into them.
                                    If IsNothing(game.Data.UnitObj(Ss).items) Then game.Data.UnitObj(Ss).items = New ItemList

                                    ' Snapshots the HQ hex's LIS history so later code can measure
                                    ' how many points this run has spent at that hex.
                                    game.Data.UnitObj(Ss).tempLisStartHistory = game.Data.MapObj(0).HexObj(game.Data.UnitObj(Ss).X, game.Data.UnitObj(Ss).Y).LIShistory(6)
                                    SHQList.Add(Ss, 1, 0, 0, 0, 0, 0, True, False)

                                End If
                            End If
                        End If
                    End If
                Next Ss


                For Ss = 0 To game.Data.UnitCounter
                    ' tempHandledItems records what each unit has already sent in this pass, so
                    ' higher percentage steps only add the difference.
                    game.Data.UnitObj(Ss).tempHandledItems = New SimpleList
                Next


                Dim SuperLoop2 As Boolean = True

                SCounter2 = 0
                CurMaxPercent = 0

                ' Superloop: each pass raises the global release cap CurMaxPercent by 20 and stops
                ' after the pass at 100.
                Do While SuperLoop2

                    SCounter2 = SCounter2 + 1


                    CurMaxPercent = CurMaxPercent + time


                    SuperLoop2 = False

                    Dim SHQLoop4 As Boolean = True
                    AddPLog(SCounter2.ToString + ".Superloop. CurMaxPercent=" + CurMaxPercent.ToString)

                    SHQCounter = 0

                    Do While SHQLoop4
                        SHQLoop4 = False
                        SHQCounter = SHQCounter + 1

                        AddPLog("ShqLoop")
                        Dim UnitMaxPercent As Integer
                        For Ss = 0 To SHQList.Counter

                            Dim SHQNr As Integer = SHQList.Id(Ss)
                            Dim AvailableLis As Integer
                            ' LIS budget for this HQ step. For example, 500 points at the hex with
                            ' instructions summing to 60% gives 300. Subtracting 100 already spent
                            ' gives 200, and a cap of 40% leaves 80. The divisions convert back to
                            ' Integer with rounding.
                            AvailableLis = game.Data.MapObj(0).HexObj(game.Data.UnitObj(SHQNr).X, game.Data.UnitObj(SHQNr).Y).LISpoints(6)
                            Dim RegimeLisMaxUse As Integer = 0

                            ' The allowed share of the hex's points is the sum of the weights of
                            ' instruction ids 2, 3, 5 and 6, capped at 100 below.
                            RegimeLisMaxUse = game.Data.UnitObj(SHQNr).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) + game.Data.UnitObj(SHQNr).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1) + game.Data.UnitObj(SHQNr).lisInstructions.FindWeight(5, -1, -1, -1, -1, -1) + game.Data.UnitObj(SHQNr).lisInstructions.FindWeight(6, -1, -1, -1, -1, -1)

                            AddPLog("SHQ Max Percentage Allowed " + RegimeLisMaxUse.ToString + "%")

                            If RegimeLisMaxUse > 100 Then RegimeLisMaxUse = 100
                            AvailableLis = AvailableLis * RegimeLisMaxUse / 100


                            Dim PointsAlreadySpend As Integer
                            PointsAlreadySpend = game.Data.MapObj(0).HexObj(game.Data.UnitObj(SHQNr).X, game.Data.UnitObj(SHQNr).Y).LIShistory(6) - game.Data.UnitObj(SHQNr).tempLisStartHistory
                            AvailableLis = AvailableLis - PointsAlreadySpend

                            If AvailableLis < 1 Then AvailableLis = 0
                            If 0 > AvailableLis Then AvailableLis = 0

                            'Calculate actual available LIS
                            AvailableLis = AvailableLis * CurMaxPercent / 100

                            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(SHQNr).X, game.Data.UnitObj(SHQNr).Y, game.Data.UnitObj(SHQNr).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                            AddPLog(SCounter2.ToString + "." + SHQCounter.ToString + ".Shq: " + game.Data.UnitObj(SHQNr).Name + ", CurrentLisAvailable: " + AvailableLis.ToString)

                            UnitLoop3 = True

                            Dim UnitCounter3 As Integer = 0

                            UnitMaxPercent = 0

                            Do While UnitLoop3
                                UnitLoop3 = False

                                UnitCounter3 = UnitCounter3 + 1
                                ' Inner cap UnitMaxPercent climbs 20 to 100. The loop repeats
                                ' while below 100, and after that it repeats only while the last
                                ' pass made a transfer.
                                UnitMaxPercent = UnitMaxPercent + 20
                                If UnitMaxPercent > 100 Then UnitMaxPercent = 100
                                If UnitMaxPercent < 100 Then UnitLoop3 = True

                                For Ss2 = 0 To game.Data.UnitCounter
                                    If game.HandyFunctionsObj.IsUnitInHQChain(Ss2, SHQNr) = True And (game.HandyFunctionsObj.CheckIsBattlegroup(Ss2) = False Or game.Data.UnitObj(Ss2).SOReplacementPercent = 0) Then
                                        Dim found As Boolean = False
                                        ' A unit on the HQ's own hex is marked found. It may still
                                        ' return troops when the budget is empty, and its first
                                        ' cost estimate is zero.
                                        If game.Data.UnitObj(SHQNr).X = game.Data.UnitObj(Ss2).X And game.Data.UnitObj(SHQNr).Y = game.Data.UnitObj(Ss2).Y Then found = True

                                        AddPLog(SCounter2.ToString + "." + SHQCounter.ToString + "." + UnitCounter3.ToString + ".Unit: " + game.Data.UnitObj(Ss2).Name)

                                        For Ss3 = 0 To game.Data.UnitObj(Ss2).tempRequestItems.Counter
                                            If UnitCounter3 = 1 And SHQCounter = 1 And SCounter2 = 1 Then
                                                ReinforcementType = game.Data.UnitObj(Ss2).tempRequestItems.Id(Ss3)
                                                LogNeeded = game.Data.UnitObj(Ss2).tempRequestItems.Weight(Ss3)
                                            End If

                                            ' Requests are served only while LIS points remain,
                                            ' except for units sharing the HQ's hex.
                                            If AvailableLis > 0 Or found = True Then

                                                ReinforcementType = game.Data.UnitObj(Ss2).tempRequestItems.Id(Ss3)
                                                LogNeeded = game.Data.UnitObj(Ss2).tempRequestItems.Weight(Ss3)
                                                Dim MaxOnUnit As Integer = Math.Max(1, game.Data.UnitObj(Ss2).tempRequestItems.Data1(Ss3))

                                                'the logenneded must be reduced for the percentage and missing logs already send.
                                                Nr = game.Data.UnitObj(Ss2).tempHandledItems.FindNr(ReinforcementType, -1, -1, -1, -1, -1)
                                                Dim MissingLogAlreadyHandled As Integer = 0
                                                If Nr > -1 Then MissingLogAlreadyHandled = game.Data.UnitObj(Ss2).tempHandledItems.Weight(Nr)

                                                ' Target is the surplus times both caps, rounded up,
                                                ' with a minimum of 1, less what was already sent.
                                                ' For example, a surplus of 7 at 40% and 60% gives
                                                ' ceil(1.68) = 2; if 1 was already sent, 1 remains.
                                                CurrentReinforcementNeed = System.Math.Ceiling(LogNeeded * (CurMaxPercent / 100) * (UnitMaxPercent / 100))

                                                If LogNeeded > 0 And CurrentReinforcementNeed = 0 Then CurrentReinforcementNeed = 1

                                                CurrentReinforcementNeed = CurrentReinforcementNeed - MissingLogAlreadyHandled


                                                Dim pleas As Integer = MaxOnUnit
                                                If found = True Then pleas = 0

                                                ' When the cost exceeds the budget, the target is
                                                ' scaled down and the cost is capped. For example, a
                                                ' need of 3, a cost of 10 and a budget of 4 give
                                                ' floor(3*4/10) = 1 with a cost of 4.
                                                If pleas > AvailableLis Then
                                                    CurrentReinforcementNeed = Math.Floor(CurrentReinforcementNeed * AvailableLis / pleas)
                                                    pleas = AvailableLis
                                                End If

                                                SFtype = -1
                                                Dim SFObjNr3 As Integer = -1

                                                Dim SFObjNrShipFrom As Integer = -1
                                                Dim SFObjNrShipTo As Integer = -1
                                                ' The eligibility flags are rebuilt for this unit
                                                ' with the same rules as the first phase. Swappy
                                                ' mode also sets HQ-side flags, which are True only
                                                ' when the variable is 0.
                                                If CurrentReinforcementNeed > 0 Then
                                                    Dim replaceaffordable1 As Boolean = False
                                                    Dim replaceaffordable2 As Boolean = False
                                                    Dim replaceaffordable3 As Boolean = False
                                                    Dim replaceaffordable4 As Boolean = False
                                                    Dim replaceaffordable1SH As Boolean = False
                                                    Dim replaceaffordable2SH As Boolean = False
                                                    Dim replaceaffordable3SH As Boolean = False
                                                    Dim replaceaffordable4SH As Boolean = False



                                                    HisUnitNr = game.Data.UnitObj(Ss2).Historical
                                                    If HisUnitNr > -1 Then
                                                        If swappy Then

                                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(42) <> 1 Then replaceaffordable1 = True
                                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(43) <> 1 Then replaceaffordable2 = True
                                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(44) <> 1 Then replaceaffordable3 = True
                                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(45) <> 1 Then replaceaffordable4 = True

                                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(42) = 0 Then replaceaffordable1SH = True
                                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(43) = 0 Then replaceaffordable2SH = True
                                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(44) = 0 Then replaceaffordable3SH = True
                                                            If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(45) = 0 Then replaceaffordable4SH = True

                                                        Else
                                                            If normal Then
                                                                If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(42) <= 1 Then replaceaffordable1 = True
                                                                If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(43) <= 1 Then replaceaffordable2 = True
                                                                If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(44) <= 1 Then replaceaffordable3 = True
                                                                If game.Data.HistoricalUnitObj(HisUnitNr).GiveHisVarValue(45) <= 1 Then replaceaffordable4 = True

                                                            End If
                                                        End If
                                                    End If

                                                    SFObjNr3 = -1
                                                    SFObjNr2 = -1


                                                    ' Picks one subformation of the requested type from
                                                    ' the unit. The last argument is True in pass 1 and
                                                    ' False in pass 2.
                                                    If ReinforcementNr = 1 Then SFObjNr3 = LIS_GetUnitSFObjNrForReturn(Ss2, replaceaffordable1, replaceaffordable2, replaceaffordable3, replaceaffordable4, ReinforcementType, True)
                                                    If ReinforcementNr = 2 Then SFObjNr3 = LIS_GetUnitSFObjNrForReturn(Ss2, replaceaffordable1, replaceaffordable2, replaceaffordable3, replaceaffordable4, ReinforcementType, False)


                                                    ' In swappy mode a return needs a matching HQ
                                                    ' subformation, searched with the returning
                                                    ' subformation's People value. Without one, the
                                                    ' unit's pick is dropped.
                                                    If swappy Then
                                                        If SFObjNr3 > -1 Then 'replacement found case
                                                            SFObjNr2 = LIS_GetSHQSFObjNr(SHQNr, replaceaffordable1SH, replaceaffordable2SH, replaceaffordable3SH, replaceaffordable4SH, ReinforcementType, game.Data.SFObj(SFObjNr3).People)
                                                        Else
                                                            SFObjNr2 = -1
                                                        End If

                                                        If SFObjNr2 = -1 Then SFObjNr3 = -1
                                                    End If

                                                    If SFObjNr3 > -1 Then
                                                        ' A pick whose reinforcement type has no remaining
                                                        ' surplus in the unit's cap list is dropped, so a
                                                        ' unit is never taken below its template by type.
                                                        If game.Data.UnitObj(Ss2).tempMaxItems.FindWeight(game.Data.SFTypeObj(game.Data.SFObj(SFObjNr3).Type).ReinforcementType, -1, -1, -1, -1, -1) < 1 Then
                                                            SFObjNr3 = -1
                                                        End If
                                                    End If

                                                    SFObjNrShipFrom = SFObjNr3
                                                    SFObjNrShipTo = SFObjNr2
                                                    If SFObjNrShipFrom > -1 Then
                                                        SFtype = game.Data.SFObj(SFObjNrShipFrom).Type
                                                    End If
                                                    If SFObjNrShipTo > -1 Then
                                                        SFtypeto = game.Data.SFObj(SFObjNrShipTo).Type
                                                    End If

                                                    ' The LIS cost becomes the Weight2 of the
                                                    ' subformation type that travels to the unit in
                                                    ' swappy mode, or of the returning type in normal
                                                    ' mode. This replaces the earlier estimate,
                                                    ' including the zero for a co-located unit.
                                                    If swappy Then
                                                        If SFtypeto > -1 Then
                                                            pleas = game.Data.SFTypeObj(SFtypeto).Weight2 * 1
                                                        End If
                                                    Else
                                                        If normal Then
                                                            If SFtype > -1 Then
                                                                pleas = game.Data.SFTypeObj(SFtype).Weight2 * 1
                                                            End If
                                                        End If
                                                    End If


                                                    ' Transfers go one subformation at a time. The need
                                                    ' becomes 1 when a subformation was picked and the
                                                    ' surplus is at least 1, and 0 otherwise.
                                                    If SFObjNrShipFrom > -1 Then
                                                        CurrentReinforcementNeed = 1
                                                        If LogNeeded < 1 Then CurrentReinforcementNeed = 0
                                                    Else
                                                        CurrentReinforcementNeed = 0
                                                    End If
                                                End If


                                                If CurrentReinforcementNeed > 0 Then
                                                    ' Chooses the pickup hex from the unit's reachable
                                                    ' hexes, using the HQ position. An off-map result
                                                    ' means the unit has no pickup point.
                                                    coord = LIS_GetUnitBestCoordinate(game.Data.UnitObj(Ss2).tempCoords, CurrentReinforcementNeed, True, game.Data.UnitObj(SHQNr).X, game.Data.UnitObj(SHQNr).Y)
                                                    'check for lis cost
                                                    If coord.onmap Then
                                                        AddPLog("Pickup adress: " + coord.x.ToString + "," + coord.y.ToString)

                                                        ' Nr is the lowest LIS value along the path from the
                                                        ' pickup hex to the HQ. A path that cannot carry the
                                                        ' full cost blocks the transfer.
                                                        Nr = LIS_GetLowestPointsOnTrajectory(coord.x, coord.y, game.Data.UnitObj(SHQNr).X, game.Data.UnitObj(SHQNr).Y, False, 0, 1)


                                                        If Nr < pleas Then
                                                            CurrentReinforcementNeed = 0 'PickupUnit To SHQ LIS goes trough a hex with no LIS left. Don't send
                                                        End If


                                                    Else
                                                        AddPLog("No pickup hex found for unit.")
                                                        CurrentReinforcementNeed = 0 'No pickup hex found for unit.
                                                    End If


                                                End If

                                                If CurrentReinforcementNeed > 0 Then

                                                    AddPLog("ReinfType: ID" + ReinforcementType.ToString + ", Qty=" + CurrentReinforcementNeed.ToString + ", Already transferred: " + MissingLogAlreadyHandled.ToString + "/" + LogNeeded.ToString + ", LogPtsNeed: " + pleas.ToString)
                                                    ' A successful transfer keeps the unit loop running
                                                    ' so the same caps are tried again for further
                                                    ' subformations.
                                                    UnitLoop3 = True


                                                    game.Data.UnitObj(SHQNr).AddLog(8, ReinforcementType, 0, 1)
                                                    game.Data.UnitObj(Ss2).AddLog(3, ReinforcementType, 0, 1)
                                                    If swappy Then
                                                        game.Data.UnitObj(SHQNr).AddLog(18, ReinforcementType, 0, 1)
                                                        game.Data.UnitObj(Ss2).AddLog(10, ReinforcementType, 0, 1)
                                                        game.Data.UnitObj(Ss2).AddLog(1, ReinforcementType, 0, 1)
                                                        game.Data.UnitObj(Ss2).AddLog(2, ReinforcementType, 0, 1)
                                                        game.Data.UnitObj(SHQNr).AddLog(11, ReinforcementType, 0, 1)
                                                        game.Data.UnitObj(SHQNr).AddLog(12, ReinforcementType, 0, 1)

                                                    End If
                                                    'deploy unit at target by making a new unit
                                                    If swappy = False Then
                                                        ' Normal return: adds the subformation type to the
                                                        ' HQ with the departing subformation's people,
                                                        ' experience, readiness, morale and vigor, and only
                                                        ' then removes it from the unit.
                                                        game.HandyFunctionsObj.AddTroops3(SHQNr, SFtype, game.Data.SFObj(SFObjNrShipFrom).People, 1, game.Data.SFObj(SFObjNrShipFrom).Xp, game.Data.SFObj(SFObjNrShipFrom).Rdn, 0, game.Data.SFObj(SFObjNrShipFrom).Mor, -1, 0, 0, 0, -1, 0, game.Data.SFObj(SFObjNrShipFrom).Vigor)
                                                        game.HandyFunctionsObj.RemoveTroops(Ss2, SFtype, game.Data.SFObj(SFObjNrShipFrom).People, 1, -1)
                                                    Else
                                                        If swappy Then
                                                            ' Swap: the HQ receives the unit's type carrying the
                                                            ' stats of the HQ's old subformation, and the unit
                                                            ' receives the HQ's type carrying the stats of its
                                                            ' own old subformation. Each side keeps its stats
                                                            ' while the types trade places.
                                                            game.HandyFunctionsObj.AddTroops3(SHQNr, SFtype, game.Data.SFObj(SFObjNrShipTo).People, 1, game.Data.SFObj(SFObjNrShipTo).Xp, game.Data.SFObj(SFObjNrShipTo).Rdn, 0, game.Data.SFObj(SFObjNrShipTo).Mor, -1, 0, 0, 0, -1, 0, game.Data.SFObj(SFObjNrShipTo).Vigor)
                                                            game.HandyFunctionsObj.RemoveTroops(Ss2, SFtype, game.Data.SFObj(SFObjNrShipFrom).People, 1, -1)
                                                            game.HandyFunctionsObj.AddTroops3(Ss2, SFtypeto, game.Data.SFObj(SFObjNrShipFrom).People, 1, game.Data.SFObj(SFObjNrShipFrom).Xp, game.Data.SFObj(SFObjNrShipFrom).Rdn, 0, game.Data.SFObj(SFObjNrShipFrom).Mor, -1, 0, 0, 0, -1, 0, game.Data.SFObj(SFObjNrShipFrom).Vigor)
                                                            game.HandyFunctionsObj.RemoveTroops(SHQNr, SFtypeto, game.Data.SFObj(SFObjNrShipTo).People, 1, -1)
                                                        End If
                                                    End If
                                                    'remove items A
                                                    Dim t1iems As New SimpleList
                                                    ' Builds the weapon item list of the returning type
                                                    ' from type/count pairs in SFTypeVar 45/52, 47/53
                                                    ' and 50/54; pairs with a count of 0 or less are
                                                    ' skipped.
                                                    Dim WeaponType As Integer = game.Data.SFTypeObj(SFtype).SFTypeVar(45)
                                                    Dim WeaponTypeNr As Integer = game.Data.SFTypeObj(SFtype).SFTypeVar(52)
                                                    If WeaponTypeNr > 0 Then
                                                        t1iems.Add(WeaponType, WeaponTypeNr, 0, 0, 0, 0, 0, True, False)
                                                    End If

                                                    WeaponType = game.Data.SFTypeObj(SFtype).SFTypeVar(47)
                                                    WeaponTypeNr = game.Data.SFTypeObj(SFtype).SFTypeVar(53)
                                                    If WeaponTypeNr > 0 Then
                                                        t1iems.Add(WeaponType, WeaponTypeNr, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                    WeaponType = game.Data.SFTypeObj(SFtype).SFTypeVar(50)
                                                    WeaponTypeNr = game.Data.SFTypeObj(SFtype).SFTypeVar(54)
                                                    If WeaponTypeNr > 0 Then
                                                        t1iems.Add(WeaponType, WeaponTypeNr, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                    ' Items move from the unit to the HQ only when the
                                                    ' unit holds all of them. Otherwise the troops
                                                    ' transfer without their items.
                                                    If game.Data.UnitObj(Ss2).items.list.CanRemoveWeight(t1iems) = True Then
                                                        game.Data.UnitObj(SHQNr).AddLog(110, ReinforcementType, 0, CurrentReinforcementNeed)
                                                        game.Data.UnitObj(Ss2).AddLog(111, ReinforcementType, 0, CurrentReinforcementNeed)
                                                        game.Data.UnitObj(Ss2).items.list.RemoveWeight(t1iems)
                                                        game.Data.UnitObj(SHQNr).items.list.AddWeight(t1iems)
                                                    End If
                                                    If swappy Then
                                                        t1iems = New SimpleList
                                                        WeaponType = game.Data.SFTypeObj(SFtypeto).SFTypeVar(45)
                                                        WeaponTypeNr = game.Data.SFTypeObj(SFtypeto).SFTypeVar(52)
                                                        If WeaponTypeNr > 0 Then
                                                            t1iems.Add(WeaponType, WeaponTypeNr, 0, 0, 0, 0, 0, True, False)
                                                        End If

                                                        WeaponType = game.Data.SFTypeObj(SFtypeto).SFTypeVar(47)
                                                        WeaponTypeNr = game.Data.SFTypeObj(SFtypeto).SFTypeVar(53)
                                                        If WeaponTypeNr > 0 Then
                                                            t1iems.Add(WeaponType, WeaponTypeNr, 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                        WeaponType = game.Data.SFTypeObj(SFtypeto).SFTypeVar(50)
                                                        WeaponTypeNr = game.Data.SFTypeObj(SFtypeto).SFTypeVar(54)
                                                        If WeaponTypeNr > 0 Then
                                                            t1iems.Add(WeaponType, WeaponTypeNr, 0, 0, 0, 0, 0, True, False)
                                                        End If

                                                        ' In swappy mode the outgoing HQ type's weapon items
                                                        ' travel the other way under the same all-or-nothing
                                                        ' check, with one log entry per item type.
                                                        If game.Data.UnitObj(SHQNr).items.list.CanRemoveWeight(t1iems) = True Then
                                                            For WeaponSystemCounter = 0 To t1iems.Counter
                                                                game.Data.UnitObj(Ss2).AddLog(110, t1iems.Id(WeaponSystemCounter), 0, t1iems.Weight(WeaponSystemCounter))
                                                                game.Data.UnitObj(SHQNr).AddLog(111, t1iems.Id(WeaponSystemCounter), 0, t1iems.Weight(WeaponSystemCounter))

                                                            Next WeaponSystemCounter
                                                            game.Data.UnitObj(SHQNr).items.list.RemoveWeight(t1iems)
                                                            game.Data.UnitObj(Ss2).items.list.AddWeight(t1iems)
                                                        End If
                                                    End If

                                                    'Remember the already handled items
                                                    game.Data.UnitObj(Ss2).tempHandledItems.AddWeight(ReinforcementType, CurrentReinforcementNeed, 0, 0, 0, 0, 0, True, False, False)


                                                    ' Charges the cost to this step's budget and to the
                                                    ' trajectory from the pickup hex, and adds organic
                                                    ' points with the hex's data2 value and the unit.
                                                    ' After that, the tempHandledItems entry just above
                                                    ' makes the next percentage step count this
                                                    ' transfer.
                                                    AvailableLis = AvailableLis - pleas
                                                    game.Data.UnitObj(Ss2).AddLog(506, 1, 0, pleas)
                                                    'remove points from start hex to LogTarget
                                                    Dim reached As Boolean = LIS_RemovePointsFromTrajectory(coord.x, coord.y, pleas, -1, 1, 1).OK
                                                    LIS_AddOrganicPointsToTrajectory(coord.x, coord.y, pleas, coord.data2, Ss2)

                                                    AddPLog("--Removed " + pleas.ToString + " from trajectory " + coord.x.ToString + "," + coord.y.ToString + " <> " + game.Data.UnitObj(SHQNr).Name)

                                                    ' When the trajectory removal reports OK (logged as
                                                    ' "0 reached") and a cost was charged, the LIS
                                                    ' prediction from the HQ is run again.
                                                    If reached = True And pleas > 0 Then
                                                        AddPLog("--0 reached--")
                                                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(SHQNr).X, game.Data.UnitObj(SHQNr).Y, game.Data.UnitObj(SHQNr).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                                                    End If

                                                End If

                                            End If
                                        Next Ss3
                                    End If
                                Next Ss2

                            Loop

                        Next Ss
                        If UnitLoop3 = True Then
                            SHQLoop4 = True
                        End If
                    Loop
                    ' The superloop repeats until the global cap reaches 100, so the last pass
                    ' serves requests at full scale.
                    If CurMaxPercent < 100 Then SuperLoop2 = True


                Loop


                'POINT USE CALCULATION
                For Ss = 0 To SHQList.Counter
                    Dim SHQNr As Integer = SHQList.Id(Ss)
                    Dim PointsUse As Integer = game.Data.MapObj(0).HexObj(game.Data.UnitObj(SHQNr).X, game.Data.UnitObj(SHQNr).Y).LIShistory(6) - game.Data.UnitObj(SHQNr).tempLisStartHistory
                    AddPLog("SHQ " + game.Data.UnitObj(SHQNr).Name + " total LIS use " + PointsUse.ToString + " pts.")
                    game.Data.UnitObj(SHQNr).AddLog(506, 1, 0, PointsUse)
                Next


            End If

            ReinforcementNr = ReinforcementNr + 1
        Loop While ReinforcementNr <= 2

        WritePLog("LIS_AutoReinforceRETURNS_Log")

        'Set network
        LIS_SetNetwork(True, False, -1)


        ' Only the path-carrying pickup maps are released at the end. tempCoords stays set on the
        ' mapped units.
        For Ss = 0 To game.Data.UnitCounter
            game.Data.UnitObj(Ss).tempComplexCoords = Nothing
        Next Ss

    End Sub

#End Region

End Class
