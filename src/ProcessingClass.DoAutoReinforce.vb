Option Explicit On
Imports System.IO

Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports SharpDX
Imports System.Net.Http
Imports Newtonsoft.Json

Partial Public Class ProcessingClass
    'AutoReinforce
    'Force (part) reinforcement of units by HQs, then return it again.
    Public Sub DoAutoReinforce()
        '--------------------------------------
        'basic definitions
        '--------------------------------------

        'dim
        Dim b, c, f, cnt, cnt2, cnt3, cnt4, cnt5, cnt6, cnt7, cnt8, cnt9, cnt10, cnt11, cnt13, j As Integer
        Dim searchhq As Integer
        ' Per-unit list of what the unit still lacks in the current pass, keyed by reinforcement
        ' type, move type and people, with power points as weight. It is cleared for all units at
        ' the start of every pass and reduced as elements arrive or are refused, so what is left
        ' after the last pass is what gets passed up to the HQ.
        Dim DynamicSOList() As SimpleList
        ReDim DynamicSOList(game.Data.UnitCounter)
        ' Per-HQ list of needs its direct subordinates could not get, scaled by the HQ's
        ' replacement percent and net of what the HQ still holds spare. It is built in the last
        ' pass for that HQ and read when the HQ's own parent, handled later at a shallower level,
        ' treats it as a receiver.
        Dim HQCapList() As SimpleList
        ReDim HQCapList(game.Data.UnitCounter)
        ' Per-HQ copy of HQCapList taken before the HQ's spare pool is subtracted; the return
        ' phase subtracts it from that HQ's surplus so the HQ keeps what its subordinates could
        ' still absorb.
        Dim HQChainList() As SimpleList
        ReDim HQChainList(game.Data.UnitCounter)
        ' Per-unit total of power points already returned to the HQ during the current return
        ' phase, used so the RuleVar(883) cap holds across repeated return passes.
        Dim GiveList() As SimpleList
        ReDim GiveList(game.Data.UnitCounter)
        ' Per-unit power points that the HQ held but could not send (no capacity or no free slot).
        ' They are subtracted from later requests of that unit and kept back by an HQ returning
        ' surplus. Entries are created on first use, so they stay Nothing for units never handled
        ' as receivers.
        Dim UsedSOList() As SimpleList
        ReDim UsedSOList(game.Data.UnitCounter)

        '--------------------------------------
        'check
        '--------------------------------------
        If game.Data.UnitCounter < 0 Then Exit Sub

        ' Depth of each HQ in the command tree, 0 for top HQs; -1 for any unit not ranked, and
        ' unranked HQs are skipped by the main loop.
        Dim returnarray() As Integer
        ReDim returnarray(game.Data.UnitCounter)
        ' Cost maps from three move predictions out of the HQ hex, one per transport mode, used to
        ' check that the HQ's air, navy or land capacity covers the cost to a receiver times the
        ' element weight.
        Dim MovementPT(game.Data.MapCounter) As MapMatrix2
        Dim RMovementPT(game.Data.MapCounter) As MapMatrix2
        Dim RFMovementPT(game.Data.MapCounter) As MapMatrix2

        ' Cap on the power points counted per element in every weight below. At 999 an element
        ' counts its full PowerPts, so 3 elements of PowerPts 5 weigh 15; with Product 6 the cap
        ' is 1, so the same elements weigh 3 and weights become element counts.
        Dim BaseHealth As Integer = 999
        If game.Data.Product = 6 Then
            BaseHealth = 1
        End If
        Dim bo, uj, PP As Integer
        ' Passed into the HQ move predictions and enables the traffic bookkeeping after each give;
        ' set only when RuleVar(459) is positive and Product is 6 or more.
        Dim weubo As Boolean = False
        If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then
            weubo = True
        End If
        ' Starts at -1 so the first pass of the depth search below works on level 0.
        bo = -1

        '--------------------------------------
        'simulation
        '--------------------------------------
        Dim PriorityCycle, G As Integer
        ' s is the current HQ's spare pool per item key. RemoveSOList, REDA and MinusSOList are
        ' rebuilt for each unit as template target, held-then-deficit (or surplus) amounts, and
        ' the base of the RuleVar(883) cap. RebateList holds the receiving units with their
        ' strength percent as weight.
        Dim s, RemoveSOList, MinusSOList, REDA, DynamicSOList2, RebateList, PList As SimpleList
        Dim SFID, SFTID, reinftype, movetype, people, qty, StaffSOpct, isstaff As Integer
        Dim HistNr, HistSubParts, PredefUnit As Integer
        Dim ReturnAllowed, RebateHQHasTaken, I2, RebatePct, RebatePT, SOReplacementPercent As Integer
        Dim REFIT, reflag As Boolean
        Dim path_possible As Boolean
        Dim pathcnt, pathsubmode, mp7 As Integer
        Dim RR3 As CoordList
        Dim mh7 As Coordinate
        Dim tmpz10, tmpz11 As Integer
        Dim StartPower, minsopool As Integer
        Dim transferwillbe, RegVar, tmp22, preveqty, findex, transferwegaveaway As Integer
        Dim tmp3, prevweight, convamount, removept, ano As Integer
        Dim newamount, newamount2, startparts, baseparts As Integer
        Dim pathhex, nexthex As Coordinate
        Dim FacingIndex, OppenentFacingIndex, LIS1, LIS2, PV, RaveWay, RaveWay2 As Integer
        Dim REWRTHIJP As Boolean
        Dim removeit() As Boolean

        'reset
        For cnt = 0 To game.Data.UnitCounter
            ' Every unit starts unranked, so only HQs reached from a top HQ through the depth
            ' search below get a level.
            returnarray(cnt) = -1
        Next

        'sneak auto reinforce - remove the entries of the regime whose turn it is
        If game.Data.RuleVar(499) > 0 Then
            ' RuleVar(499) holds the ID of a string list; rows whose first column equals the
            ' current turn's regime are taken out before anything else runs.
            findex = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(499))
            If findex > -1 Then
                ' Flags are collected first and the rows are removed in one RemoveMultipleRow
                ' call, so row indexes stay valid while the loop runs.
                ReDim removeit(game.Data.StringListObj(findex).Length)
                For cnt = game.Data.StringListObj(findex).Length To 0 Step -1
                    ' Val turns the first column into a number; text that does not start with
                    ' digits gives 0.
                    j = Val(game.Data.StringListObj(findex).Data(cnt, 0))
                    If j = game.Data.Turn Then
                        removeit(cnt) = True
                    End If
                Next
                game.Data.StringListObj(findex).RemoveMultipleRow(removeit)
            End If
        End If

        'main loop
        PLogCounter = -1
        ' Resets the processing log; WritePLog at the end writes everything added with AddPLog
        ' from here on.
        AddPLog("AUTO-REINFORCE")
        AddPLog("")

        'disband empty units and refund their pp
        For cnt = game.Data.UnitCounter To 0 Step -1
            ' With RuleVar(977) on, a replacement percent of 0 is lifted to 100 and stored on the
            ' unit, so under that rule the unit's own percent no longer marks it as an empty unit
            ' to disband below.
            If game.Data.RuleVar(977) > 0 AndAlso game.Data.UnitObj(cnt).SOReplacementPercent = 0 Then
                game.Data.UnitObj(cnt).SOReplacementPercent = 100
            End If

            ' The percent used is the aggregated request when RuleVar(887) is 1, else the unit's
            ' own setting, capped at 100 either way.
            If game.Data.RuleVar(887) = 1 Then
                SOReplacementPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt, -1))
            Else
                SOReplacementPercent = Math.Min(100, game.Data.UnitObj(cnt).SOReplacementPercent)
            End If

            ' A unit is disbanded only when it has no subformations (SFCount is -1), wants no
            ' replacements, is on the map and belongs to the current regime; of those, only units
            ' with PreDef -1 pass the next test.
            If game.Data.UnitObj(cnt).SFCount = -1 And SOReplacementPercent = 0 And game.Data.UnitObj(cnt).X > -1 And game.Data.UnitObj(cnt).Regime = game.Data.Turn Then
                'return units
                If game.Data.UnitObj(cnt).PreDef = -1 Then
                    ' Refund in production points; it stays 0 unless the historical unit, or its
                    ' model master, has PP.
                    cnt2 = 0
                    If game.Data.UnitObj(cnt).Historical > -1 Then
                        cnt3 = game.Data.UnitObj(cnt).Historical
                        ' A historical unit with a model master takes its PP and subparts from the
                        ' master.
                        If game.Data.HistoricalUnitObj(cnt3).ModelMaster > -1 Then cnt3 = game.Data.HistoricalUnitObj(cnt3).ModelMaster
                        If game.Data.HistoricalUnitObj(cnt3).PP > 0 Then
                            cnt10 = 0
                            ' Counts the used SubParts slots out of ten and splits PP evenly among
                            ' them. Example: PP 30 with three used slots gives 10; PP 25 with two
                            ' slots gives CInt(12.5), which rounds to 12.
                            For cnt6 = 0 To 9
                                If game.Data.HistoricalUnitObj(cnt3).SubParts(cnt6) > -1 Then
                                    cnt10 = cnt10 + 1
                                End If
                            Next
                            'all subparts get same PP refund points
                            cnt2 = CInt(game.Data.HistoricalUnitObj(cnt3).PP / cnt10)
                        End If
                    End If
                    AddPLog("(RETURN) DISBAND EMPTY UNIT = " & game.Data.UnitObj(cnt).Name & " earns " & Str(cnt2) & " pp point as refund.")
                    ' The unit is removed before the points are credited; the refund is not added
                    ' for an AI regime when RuleVar(914) is 1.
                    game.Data.RemoveUnit(cnt, Nothing, False)
                    If Not (game.Data.RegimeObj(game.Data.Turn).AI And game.Data.RuleVar(914) = 1) Then
                        game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + cnt2
                    End If
                End If
            End If
        Next

        'get lowest HQ outposting level of HQ diagram
        Do
            ' cnt9 marks whether this pass ranked any HQ; the loop stops after the first pass that
            ' ranks none.
            cnt9 = 0
            bo = bo + 1
            For cnt = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(cnt).Regime = game.Data.Turn And game.Data.UnitObj(cnt).IsHQ = True And game.Data.UnitObj(cnt).PreDef <= -1 Then

                    ' Level 0 takes HQs with no HQ of their own; each later level takes unranked
                    ' HQs whose HQ got the previous level. Example: top HQ A, B under A and C
                    ' under B give A=0, B=1, C=2; the pass with bo=3 ranks nothing and bo ends as
                    ' 3.
                    If bo = 0 Then
                        If game.Data.UnitObj(cnt).HQ = -1 Then
                            returnarray(cnt) = 0
                            cnt9 = 1
                        End If
                    Else
                        If game.Data.UnitObj(cnt).HQ > -1 And returnarray(cnt) = -1 And game.Data.UnitObj(cnt).PreDef <= -1 Then
                            searchhq = game.Data.UnitObj(cnt).HQ
                            ' An HQ whose parent is not itself a ranked HQ of this regime never
                            ' matches, so it keeps -1 and is not processed.
                            If returnarray(searchhq) = bo - 1 Then
                                cnt9 = 1
                                returnarray(cnt) = bo
                            End If
                        End If
                    End If
                End If
            Next
        Loop Until cnt9 = 0
        ' Steps back over the last, empty pass so bo is the deepest level reached; in the example
        ' above it becomes 2.
        bo = bo - 1
        uj = bo

        ' With RuleVar(887) at 1 only top HQs are processed, because receivers are then collected
        ' through the whole HQ chain rather than from direct subordinates.
        If game.Data.RuleVar(887) = 1 Then
            uj = 0
        End If

        'loop all hq of this level
        For PP = uj To 0 Step -1

            ' The enclosing level loop runs from the deepest level up to 0, so an HQ is handled
            ' after every HQ below it; that order is what makes a lower HQ's HQCapList ready when
            ' its parent treats it as a receiver.
            For cnt = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(cnt).Regime = game.Data.Turn And game.Data.UnitObj(cnt).IsHQ = True And game.Data.UnitObj(cnt).PreDef <= -1 Then
                    If returnarray(cnt) = PP Then

                        AddPLog("")
                        AddPLog("----------------------")
                        AddPLog("----------------------")
                        AddPLog("AUTO-REINFORCE CHECKING FOR " & game.Data.UnitObj(cnt).Name)
                        AddPLog("----------------------")
                        AddPLog("----------------------")
                        AddPLog("")

                        'init
                        If game.Data.RuleVar(340) > -1 Then
                            ' Only when capacity checks are on (RuleVar(340) not -1): three
                            ' predictions from the HQ hex with move types RuleVar(2), RuleVar(1)
                            ' and RuleVar(0) and cost limit RuleVar(339), kept as RMovementPT,
                            ' MovementPT and RFMovementPT in that order. Each result is cloned out
                            ' of game.EditObj.TempValue because the next prediction overwrites it.
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(2), 0, game.Data.RuleVar(339), game.Data.UnitObj(cnt).X, game.Data.UnitObj(cnt).Y, game.Data.UnitObj(cnt).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                            For cnt2 = 0 To game.Data.MapCounter
                                RMovementPT(cnt2) = game.EditObj.TempValue(cnt2).Clone()
                            Next
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(1), 1, game.Data.RuleVar(339), game.Data.UnitObj(cnt).X, game.Data.UnitObj(cnt).Y, game.Data.UnitObj(cnt).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                            For cnt2 = 0 To game.Data.MapCounter
                                MovementPT(cnt2) = game.EditObj.TempValue(cnt2).Clone()
                            Next
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(0), 0, game.Data.RuleVar(339), game.Data.UnitObj(cnt).X, game.Data.UnitObj(cnt).Y, game.Data.UnitObj(cnt).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                            For cnt2 = 0 To game.Data.MapCounter
                                RFMovementPT(cnt2) = game.EditObj.TempValue(cnt2).Clone()
                            Next
                        End If
                        '
                        For PriorityCycle = 1 To 2
                            ' PriorityCycle 1 holds back historical units whose aggregated
                            ' replacement request is below 999, cycle 2 lets them in; G selects
                            ' the first or second reinforcement type of each element. The hand-up
                            ' into HQCapList and the return of surplus happen only in the last
                            ' combination, cycle 2 with G = 1.
                            For G = 0 To 1
                                ' Lets the window process its messages between passes, since a
                                ' full run can take long.
                                Application.DoEvents()
                                ' Clears what every unit lacks, so DynamicSOList holds only this
                                ' pass's figures.
                                For cnt2 = 0 To game.Data.UnitCounter
                                    DynamicSOList(cnt2) = New SimpleList
                                Next
                                'check whether fuzzy owner needs to be enabled and what hexes are allowed
                                If game.Data.RuleVar(455) > 0 Then
                                    game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn, False)
                                    game.HandyFunctionsObj.RedimTempValue3(0)
                                    For cnt2 = 0 To game.Data.MapObj(0).MapWidth
                                        For cnt3 = 0 To game.Data.MapObj(0).MapHeight
                                            game.EditObj.TempValue3(0).Value(cnt2, cnt3) = game.Data.MapObj(0).HexObj(cnt2, cnt3).Regime
                                        Next
                                    Next
                                    game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn, False)
                                End If
                                ' mp7 stays 0 unless SubProduct is positive, in which case
                                ' RuleVar(730) goes in as the last argument of the prediction.
                                If game.Data.SubProduct > 0 Then
                                    mp7 = game.Data.RuleVar(730)
                                End If
                                ' Prediction from the HQ hex with move type RuleVar(99) and limit
                                ' RuleVar(339). Its cost map (TempValue) and came-from map
                                ' (TempCameFrom) are read by the reachability test, the path walk
                                ' and the traffic walk below, so another prediction run before
                                ' those reads replaces what they see.
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(339), game.Data.UnitObj(cnt).X, game.Data.UnitObj(cnt).Y, game.Data.UnitObj(cnt).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, weubo, False, 0, 1.0F, 0, 0, False, 0, mp7)
                                AddPLog("")
                                AddPLog("*********************")
                                AddPLog("FOR HQ: " & game.Data.UnitObj(cnt).Name & " , PRIORITY CYCLE: " & PriorityCycle.ToString & " , REINFORCEMENTTYPE1/2 = " & (G + 1).ToString)
                                AddPLog("*********************")
                                AddPLog("")

                                ' s starts as everything the HQ holds, summed per key of
                                ' reinforcement type, move type and people; Data3 counts the
                                ' elements merged into a key.
                                s = New SimpleList()
                                ' Set to the HQ itself only so the loop below reads the HQ's own
                                ' subformations; it is replaced by the HQ's template right after.
                                PredefUnit = cnt 'first the hq needing reinforcement

                                For cnt3 = 0 To game.Data.UnitObj(PredefUnit).SFCount
                                    SFID = game.Data.UnitObj(PredefUnit).SFList(cnt3)
                                    SFTID = game.Data.SFObj(SFID).Type
                                    ' On the second pass the HQ's elements are grouped under
                                    ' ReinforcementType2, so s then offers them under that type.
                                    If G = 0 Then
                                        reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType
                                    Else
                                        reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType2
                                    End If
                                    movetype = game.Data.SFObj(SFID).MoveType
                                    people = game.Data.SFObj(SFID).People
                                    cnt4 = s.FindNr(reinftype, movetype, people, -1, -1, -1)
                                    If cnt4 > -1 Then
                                        ' Example: 4 elements of PowerPts 10 add 40 to the key's
                                        ' weight when BaseHealth is 999.
                                        s.Weight(cnt4) = s.Weight(cnt4) + game.Data.SFObj(SFID).Qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                        s.Data3(cnt4) = s.Data3(cnt4) + 1
                                    Else
                                        s.Add(reinftype, game.Data.SFObj(SFID).Qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts), movetype, people, 1, 0, 0, False, False)
                                    End If
                                Next

                                'get the predefined unit of the hq's historical sub part
                                HistNr = game.Data.UnitObj(cnt).Historical
                                ' Template lookup: with a model master, the master's SubParts
                                ' entry at the unit's HistoricalSubPart, or none when that index
                                ' is -1; without one, the unit's own SubParts entry at that index,
                                ' or slot 0 when the index is -1. GetPreDef then turns it into a
                                ' unit index, and -1 means no template.
                                If HistNr > -1 Then
                                    If game.Data.HistoricalUnitObj(HistNr).ModelMaster > -1 Then
                                        HistSubParts = game.Data.UnitObj(cnt).HistoricalSubPart
                                        If HistSubParts > -1 Then
                                            PredefUnit = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(HistNr).ModelMaster).SubParts(HistSubParts)
                                        Else
                                            PredefUnit = -1
                                        End If
                                    Else
                                        HistSubParts = game.Data.UnitObj(cnt).HistoricalSubPart
                                        If HistSubParts > -1 Then
                                            PredefUnit = game.Data.HistoricalUnitObj(HistNr).SubParts(HistSubParts)
                                        Else
                                            PredefUnit = game.Data.HistoricalUnitObj(HistNr).SubParts(0)
                                        End If
                                    End If
                                Else
                                    PredefUnit = -1
                                End If
                                PredefUnit = game.HandyFunctionsObj.GetPreDef(PredefUnit)
                                ' Subtracts the HQ's template from its holdings, so s ends as the
                                ' HQ's spare above its own template, the pool it can give from.
                                ' Example: holding 60 against a template of 40 leaves 20.
                                If PredefUnit > -1 Then
                                    'reduce the hq's request by what its predefined unit holds
                                    For cnt3 = 0 To game.Data.UnitObj(PredefUnit).SFCount
                                        SFID = game.Data.UnitObj(PredefUnit).SFList(cnt3)
                                        SFTID = game.Data.SFObj(SFID).Type
                                        reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType
                                        movetype = game.Data.SFObj(SFID).MoveType
                                        people = game.Data.SFObj(SFID).People
                                        ' Template elements are matched under ReinforcementType in
                                        ' both passes.
                                        cnt4 = s.FindNr(reinftype, movetype, people, -1, -1, -1)
                                        ' Staff percent of the template: its staff points over the
                                        ' staff the HQ needs, times 100, with the divisor at least
                                        ' 1. Example: 50 points against 100 needed gives 50.
                                        StaffSOpct = CInt(100 * (game.HandyFunctionsObj.GetStaffPoints(PredefUnit) / Math.Max(1, game.HandyFunctionsObj.GetStaffNeeded(cnt))))
                                        qty = game.Data.SFObj(SFID).Qty
                                        ' While the HQ's staff is below 100 percent, template
                                        ' staff elements are scaled by 100/StaffSOpct so the HQ
                                        ' keeps more of them back; qty 5 at 50 percent becomes 10.
                                        If game.Data.UnitObj(PredefUnit).IsHQ AndAlso game.Data.SFTypeObj(SFTID).StaffPts > 0 AndAlso game.HandyFunctionsObj.GetStaffPercent(cnt, False, 0, 0) < 100 Then
                                            qty = CInt(qty * (100 / StaffSOpct))
                                        End If
                                        ' Template items the HQ does not hold are skipped; a key
                                        ' brought below 1 is removed so the HQ offers none of it.
                                        If cnt4 > -1 Then
                                            s.Weight(cnt4) = s.Weight(cnt4) - qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                            If s.Weight(cnt4) < 1 Then
                                                s.RemoveNr(cnt4)
                                            End If
                                        End If
                                    Next
                                End If

                                'collect the subordinate units that may receive
                                RebateList = New SimpleList
                                ' Collects the units that may receive in this pass: own regime,
                                ' not predefined, and not a battlegroup unless Product is 6.
                                For cnt2 = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(cnt2).PreDef = -1 And game.Data.UnitObj(cnt2).Regime = game.Data.Turn And (game.HandyFunctionsObj.CheckIsBattlegroup(cnt2) = False Or game.Data.Product = 6) Then
                                        ' And binds tighter than Or: a unit qualifies if its HQ is
                                        ' this HQ, or, when RuleVar(887) is 1, if it is anywhere
                                        ' in this HQ's chain.
                                        If game.Data.UnitObj(cnt2).HQ = cnt Or game.Data.RuleVar(887) = 1 And game.HandyFunctionsObj.IsUnitInHQChain(cnt2, cnt) Then
                                            ReturnAllowed = 0
                                            ' Only historical units with a subpart, or HQs, that
                                            ' are on the map; it reads as (historical And subpart)
                                            ' Or HQ, then AndAlso on the map.
                                            If (game.Data.UnitObj(cnt2).Historical > -1 And game.Data.UnitObj(cnt2).HistoricalSubPart > -1 Or game.Data.UnitObj(cnt2).IsHQ) AndAlso game.Data.UnitObj(cnt2).X > -1 Then
                                                ' Reachable means a cost to the unit's hex on map 0
                                                ' within RuleVar(339) in the HQ's prediction.
                                                If game.EditObj.TempValue(0).Value(game.Data.UnitObj(cnt2).X, game.Data.UnitObj(cnt2).Y) <= game.Data.RuleVar(339) Then
                                                    ReturnAllowed = 1
                                                End If
                                                If game.Data.UnitObj(cnt2).Historical > -1 Then
                                                    ' A historical unit without a model master that is
                                                    ' not an HQ needs a SubParts entry at its subpart
                                                    ' index, except a Product 6 battlegroup, which
                                                    ' qualifies anyway.
                                                    If (game.Data.HistoricalUnitObj(game.Data.UnitObj(cnt2).Historical).ModelMaster = -1 And game.Data.UnitObj(cnt2).IsHQ = False) Then
                                                        ReturnAllowed = 0
                                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(cnt2).Historical).SubParts(game.Data.UnitObj(cnt2).HistoricalSubPart) > -1 Then
                                                            ReturnAllowed = 1
                                                        End If
                                                        If game.Data.Product = 6 And game.HandyFunctionsObj.CheckIsBattlegroup(cnt2) Then
                                                            ReturnAllowed = 1
                                                        End If
                                                    End If
                                                    ' In cycle 1 historical units with an aggregated
                                                    ' request below 999 are held back, so units at the
                                                    ' full request get the first share.
                                                    If game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt2, -1) < 999 And PriorityCycle = 1 Then
                                                        ReturnAllowed = 0
                                                    End If
                                                    '
                                                    If game.Data.RuleVar(455) > 0 AndAlso ReturnAllowed = 1 Then
                                                        ' Fuzzy path check: walk the came-from chain from
                                                        ' the unit toward the HQ and look for a hex the
                                                        ' snapshot shows as not owned by this regime. If one
                                                        ' is found, mark it FuzzyBlock, rebuild the fuzzy
                                                        ' owner, rerun the HQ prediction and try again, so
                                                        ' the accepted route avoids such hexes.
                                                        path_possible = True
                                                        pathcnt = 0
                                                        Do While path_possible = True
                                                            pathcnt = pathcnt + 1
                                                            path_possible = False
                                                            RR3 = New CoordList
                                                            mh7.x = game.Data.UnitObj(cnt2).X
                                                            mh7.y = game.Data.UnitObj(cnt2).Y
                                                            mh7.onmap = True
                                                            ' Follows the back pointers until a coordinate with
                                                            ' onmap False ends the chain; RR3 gets the hexes
                                                            ' after the unit's own hex.
                                                            Do While mh7.onmap
                                                                mh7 = game.EditObj.TempCameFrom(0).Value(mh7.x, mh7.y)
                                                                If mh7.onmap Then
                                                                    RR3.AddCoord(mh7.x, mh7.y, 0)
                                                                End If
                                                            Loop
                                                            ' When the chain is empty nothing is blocked and
                                                            ' only the cost test below decides.
                                                            If RR3.counter > -1 Then
                                                                path_possible = False
                                                                ' Scans from the last hex added, the end nearest the
                                                                ' HQ, and blocks only the first foreign hex found
                                                                ' before retrying.
                                                                For cnt3 = RR3.counter To 0 Step -1
                                                                    If game.EditObj.TempValue3(0).Value(RR3.coord(cnt3).x, RR3.coord(cnt3).y) <> game.Data.Turn Then
                                                                        'prevent bypassing this path + find out if this is possible without considering non-fuzzy owner targets
                                                                        game.Data.MapObj(0).HexObj(RR3.coord(cnt3).x, RR3.coord(cnt3).y).FuzzyBlock = 1
                                                                        game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn, False)
                                                                        pathsubmode = 0
                                                                        If game.Data.SubProduct > 0 Then
                                                                            pathsubmode = game.Data.RuleVar(730)
                                                                        End If
                                                                        ' Rerun from the HQ with the block in place; its new
                                                                        ' came-from map is what the next try walks.
                                                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(339), game.Data.UnitObj(cnt).X, game.Data.UnitObj(cnt).Y, game.Data.UnitObj(cnt).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, weubo, False, 0, 1.0F, 0, 0, False, 0, pathsubmode)
                                                                        path_possible = True
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            End If
                                                            ' Once a route needs no more blocking, the unit is
                                                            ' refused if the new prediction puts it beyond
                                                            ' RuleVar(339); this test uses the unit's own map,
                                                            ' while the first reachability test used map 0.
                                                            If Not path_possible AndAlso game.EditObj.TempValue(game.Data.UnitObj(cnt2).Map).Value(game.Data.UnitObj(cnt2).X, game.Data.UnitObj(cnt2).Y) > game.Data.RuleVar(339) Then
                                                                ReturnAllowed = 0
                                                            End If
                                                            ' Gives up after 1000 tries and refuses the unit.
                                                            If pathcnt > 999 Then
                                                                path_possible = False
                                                                ReturnAllowed = 0
                                                            End If
                                                        Loop
                                                    End If
                                                    If ReturnAllowed = 1 Then
                                                        AddPLog("Under command: -" & game.Data.UnitObj(cnt2).Name)
                                                        ' b ends as the unit's strength percent: current
                                                        ' absolute power over start power, times 100, capped
                                                        ' at 100.
                                                        b = game.HandyFunctionsObj.GetBreakPercent(cnt2) 'pp
                                                        f = game.HandyFunctionsObj.GetPowerPtsAbsolute(cnt2, False, True)
                                                        minsopool = game.Data.RuleVar(307) 'minimalsopool
                                                        StartPower = game.HandyFunctionsObj.GetStartPower(cnt2)
                                                        c = CInt(StartPower * (b / 100))
                                                        ' Example: absolute power 300 against a start power
                                                        ' of 400 gives 75; a start power of 0 counts as full
                                                        ' strength, 100.
                                                        If StartPower = 0 Then
                                                            b = 100
                                                        Else
                                                            b = Math.Min(100, CInt((f / StartPower) * 100))
                                                        End If
                                                        ' The strength is stored as the list weight, the
                                                        ' value present when RebateList.Sort runs before
                                                        ' each giving pass; it is refreshed after each
                                                        ' element the unit receives.
                                                        RebateList.Add(cnt2, b, 0, 0, 0, 0, 0, False, False)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                'giving
                                ReturnAllowed = 1
                                ' Giving loop. Each pass rebuilds every receiver's deficit, but
                                ' once one element has been sent, or a refusal recorded,
                                ' ReturnAllowed is 1 and the remaining units of that pass only
                                ' refresh their lists; the loop repeats until a pass sends
                                ' nothing, so elements go out one at a time with the order
                                ' re-sorted after each.
                                I2 = 0
                                Do While ReturnAllowed = 1
                                    I2 = I2 + 1
                                    ReturnAllowed = 0
                                    RebateHQHasTaken = 0
                                    RebateList.Sort()
                                    For cnt2 = 0 To RebateList.Counter
                                        cnt10 = RebateList.Id(cnt2)
                                        ' Created on first use and kept across passes, HQs and
                                        ' cycles, so refusals recorded for a unit keep reducing
                                        ' its later requests.
                                        If IsNothing(UsedSOList(cnt10)) Then
                                            UsedSOList(cnt10) = New SimpleList
                                        End If
                                        RebatePct = RebateList.Weight(cnt2)

                                        ' RebatePT is the share of the template the unit asks for,
                                        ' capped at 100.
                                        If (game.Data.RuleVar(887) = 1) Then
                                            RebatePT = Math.Min(game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt10, -1), 100)
                                        Else
                                            RebatePT = Math.Min(100, game.Data.UnitObj(cnt10).SOReplacementPercent)
                                        End If

                                        ' Same template lookup as for the HQ above, now for the
                                        ' receiver.
                                        HistNr = game.Data.UnitObj(cnt10).Historical
                                        If HistNr > -1 Then
                                            If game.Data.HistoricalUnitObj(HistNr).ModelMaster > -1 Then
                                                HistSubParts = game.Data.UnitObj(cnt10).HistoricalSubPart
                                                If HistSubParts > -1 Then
                                                    PredefUnit = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(HistNr).ModelMaster).SubParts(HistSubParts)
                                                Else
                                                    PredefUnit = -1
                                                End If
                                            Else
                                                HistSubParts = game.Data.UnitObj(cnt10).HistoricalSubPart
                                                If HistSubParts > -1 Then
                                                    PredefUnit = game.Data.HistoricalUnitObj(HistNr).SubParts(HistSubParts)
                                                Else
                                                    PredefUnit = game.Data.HistoricalUnitObj(HistNr).SubParts(0)
                                                End If
                                            End If
                                        Else
                                            PredefUnit = -1
                                        End If

                                        ' RemoveSOList becomes the template target, REDA first
                                        ' what the unit holds of it and then the deficit,
                                        ' MinusSOList a copy of the target used as the base of the
                                        ' RuleVar(883) cap.
                                        RemoveSOList = New SimpleList
                                        REDA = New SimpleList
                                        MinusSOList = New SimpleList

                                        'get so for predef with history
                                        If PredefUnit > -1 Then
                                            ' A receiver without a template skips the deficit and
                                            ' asks for nothing unless it is an HQ with a stored
                                            ' HQCapList.
                                            PredefUnit = game.HandyFunctionsObj.GetPreDef(PredefUnit)

                                            For cnt3 = 0 To game.Data.UnitObj(PredefUnit).SFCount
                                                SFID = game.Data.UnitObj(PredefUnit).SFList(cnt3)
                                                SFTID = game.Data.SFObj(SFID).Type
                                                reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType
                                                movetype = game.Data.SFObj(SFID).MoveType
                                                people = game.Data.SFObj(SFID).People
                                                cnt4 = RemoveSOList.FindNr(reinftype, movetype, people, -1, -1, -1)

                                                'Staff have their own scaling
                                                isstaff = 0
                                                ' Same staff percent as for the HQ, measured against
                                                ' the receiver's staff needed.
                                                StaffSOpct = CInt(100 * (game.HandyFunctionsObj.GetStaffPoints(PredefUnit) / Math.Max(1, game.HandyFunctionsObj.GetStaffNeeded(cnt10))))
                                                qty = game.Data.SFObj(SFID).Qty
                                                ' For an HQ template, staff elements are scaled up
                                                ' while the receiver's staff is below 100 percent
                                                ' and never below the template quantity (qty 4 at 80
                                                ' percent becomes 5), and its other elements keep
                                                ' the template quantity. For any other template
                                                ' every element is scaled by the replacement
                                                ' percent, so 10 at 60 percent becomes 6.
                                                If game.Data.UnitObj(PredefUnit).IsHQ Then
                                                    If game.Data.SFTypeObj(SFTID).StaffPts > 0 Then
                                                        'if staff
                                                        isstaff = 1
                                                        If game.HandyFunctionsObj.GetStaffPercent(cnt10, False, 0, 0) < 100 Then
                                                            'only SO scaling based on Staff Squads Provided if under strength
                                                            qty = CInt(qty * (100 / StaffSOpct))
                                                            If qty < game.Data.SFObj(SFID).Qty Then qty = game.Data.SFObj(SFID).Qty
                                                        End If
                                                    End If
                                                ElseIf game.Data.UnitObj(PredefUnit).IsHQ = False Or game.Data.SFTypeObj(SFTID).StaffPts <= 0 Then
                                                    If game.Data.RuleVar(887) = 1 Then
                                                        SOReplacementPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt10, -1))
                                                    Else
                                                        SOReplacementPercent = Math.Min(100, game.Data.UnitObj(cnt10).SOReplacementPercent)
                                                    End If

                                                    qty = CInt(qty * (SOReplacementPercent / 100))
                                                End If

                                                'defensive line mode
                                                If game.Data.RuleVar(711) > 0 AndAlso game.Data.UnitObj(cnt10).defLineModeHisID <> -1 Then
                                                    ' In defensive line mode a non-negative
                                                    ' defLineModeHisID sets the target to 0, and -2
                                                    ' divides it by the number of entries in the list
                                                    ' from DefensiveLinesHelperGetBaseInfo, rounding
                                                    ' down; qty 9 with three entries gives 3.
                                                    If game.Data.UnitObj(cnt10).defLineModeHisID >= 0 Then
                                                        'put it to base level
                                                        qty = 0
                                                    ElseIf game.Data.UnitObj(cnt10).defLineModeHisID = -2 Then
                                                        'get info of how many sub parts can be placed in the def line
                                                        PList = game.HandyFunctionsObj.DefensiveLinesHelperGetBaseInfo(cnt10, tmpz10, tmpz11)
                                                        qty = CInt(Math.Floor(qty / (PList.Counter + 1)))
                                                    End If
                                                End If

                                                ' Elements scaled to 0 add nothing, so such an item
                                                ' has no target and is not requested; Data5 keeps
                                                ' the staff flag.
                                                If qty > 0 Then
                                                    If cnt4 > -1 Then
                                                        RemoveSOList.Weight(cnt4) = RemoveSOList.Weight(cnt4) + qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                        RemoveSOList.Data3(cnt4) = RemoveSOList.Data3(cnt4) + 1
                                                    Else
                                                        RemoveSOList.Add(reinftype, qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts), movetype, people, 1, 0, isstaff, False, False)
                                                    End If
                                                End If
                                            Next

                                            ' Copy of the target taken before HQCapList is added
                                            ' to RemoveSOList, so the RuleVar(883) cap is based on
                                            ' the template alone.
                                            MinusSOList = New SimpleList
                                            For cnt3 = 0 To RemoveSOList.Counter
                                                MinusSOList.Add(RemoveSOList.Id(cnt3), RemoveSOList.Weight(cnt3), RemoveSOList.Data1(cnt3), RemoveSOList.Data2(cnt3), 0, 0, RemoveSOList.Data5(cnt3), False, False)
                                            Next

                                            'what the unit holds of the wanted items
                                            For cnt3 = 0 To game.Data.UnitObj(cnt10).SFCount
                                                ' Sums what the receiver holds, but only under keys
                                                ' the target has; everything else it holds is
                                                ' ignored here.
                                                SFID = game.Data.UnitObj(cnt10).SFList(cnt3)
                                                SFTID = game.Data.SFObj(SFID).Type
                                                reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType
                                                movetype = game.Data.SFObj(SFID).MoveType
                                                people = game.Data.SFObj(SFID).People
                                                isstaff = 0
                                                If game.Data.SFTypeObj(SFTID).StaffPts > 0 Then
                                                    'if staff
                                                    isstaff = 1
                                                End If
                                                cnt4 = RemoveSOList.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                If cnt4 > -1 Then
                                                    cnt4 = REDA.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                    convamount = game.Data.SFObj(SFID).Qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                    If cnt4 > -1 Then
                                                        REDA.Weight(cnt4) = REDA.Weight(cnt4) + convamount
                                                        REDA.Data3(cnt4) = REDA.Data3(cnt4) + 1
                                                    Else
                                                        REDA.Add(reinftype, convamount, movetype, people, 1, 0, isstaff, False, False)
                                                        cnt4 = REDA.Counter
                                                    End If
                                                End If
                                            Next

                                            'convert held points to the second reinforcement type
                                            For cnt3 = 0 To game.Data.UnitObj(cnt10).SFCount
                                                SFID = game.Data.UnitObj(cnt10).SFList(cnt3)
                                                SFTID = game.Data.SFObj(SFID).Type
                                                reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType
                                                movetype = game.Data.SFObj(SFID).MoveType
                                                people = game.Data.SFObj(SFID).People
                                                isstaff = 0
                                                If game.Data.SFTypeObj(SFTID).StaffPts > 0 Then
                                                    isstaff = 1
                                                End If
                                                ' When the receiver holds more of the first type
                                                ' than the target, the excess (at most this
                                                ' element's points) moves to the ReinforcementType2
                                                ' key, converted by
                                                ' ReinfRatio(type1)/ReinfRatio(type2) when both are
                                                ' positive and differ. Example: target 20, held 50
                                                ' and an element of 40 give 30; with ratios 2 and 4
                                                ' the second key gains 15 and the first loses 30.
                                                If game.Data.SFTypeObj(SFTID).ReinforcementType2 > -1 Then
                                                    tmp3 = RemoveSOList.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                    If tmp3 > -1 Then
                                                        prevweight = RemoveSOList.Weight(tmp3)
                                                    Else
                                                        prevweight = 0
                                                    End If
                                                    cnt4 = REDA.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                    If cnt4 > -1 Then
                                                        cnt8 = REDA.Weight(cnt4)
                                                        ' Nothing converts unless the holding exceeds the
                                                        ' first type's target, so elements filling their own
                                                        ' slot stay where they are.
                                                        If cnt8 > prevweight Then
                                                            convamount = game.Data.SFObj(SFID).Qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                            convamount = Math.Min(convamount, cnt8 - prevweight)
                                                            removept = cnt4
                                                            reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType2
                                                            ano = convamount
                                                            If game.Data.SFTypeObj(SFTID).ReinforcementType > -1 And game.Data.SFTypeObj(SFTID).ReinforcementType2 > -1 AndAlso (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) > 0 And game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) > 0) AndAlso game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) <> game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) Then
                                                                ' Int truncates, so a converted 15.5 becomes 15.
                                                                convamount = CInt(Int(convamount * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2))))
                                                            End If
                                                            cnt4 = REDA.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                            If cnt4 > -1 Then
                                                                REDA.Weight(cnt4) = REDA.Weight(cnt4) + convamount
                                                                REDA.Data3(cnt4) = REDA.Data3(cnt4) + 1
                                                                REDA.Weight(removept) = REDA.Weight(removept) - ano
                                                                If REDA.Weight(removept) <= 0 Then
                                                                    REDA.RemoveNr(removept)
                                                                End If
                                                            Else
                                                                REDA.Add(reinftype, convamount, movetype, people, 1, 0, isstaff, False, False)
                                                                cnt4 = REDA.Counter
                                                                REDA.Weight(removept) = REDA.Weight(removept) - ano
                                                                If REDA.Weight(removept) <= 0 Then
                                                                    REDA.RemoveNr(removept)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next

                                            ' Gives every target key an entry in REDA, at 0 when
                                            ' nothing is held, so the next loop turns all of them
                                            ' into deficits.
                                            For cnt3 = RemoveSOList.Counter To 0 Step -1
                                                cnt4 = REDA.FindNr(RemoveSOList.Id(cnt3), RemoveSOList.Data1(cnt3), RemoveSOList.Data2(cnt3), -1, -1, -1)
                                                If cnt4 = -1 Then
                                                    REDA.Add(RemoveSOList.Id(cnt3), 0, RemoveSOList.Data1(cnt3), RemoveSOList.Data2(cnt3), 0, 0, RemoveSOList.Data5(cnt3), False, False)
                                                End If
                                            Next

                                            'turn held points into the missing points
                                            For cnt3 = REDA.Counter To 0 Step -1
                                                ' Deficit per key: want = Int(target × RebatePT /
                                                ' 100), and the entry becomes want minus held, or is
                                                ' removed when held covers it. Example: target 100
                                                ' and RebatePT 80 give 80; holding 50 leaves 30.
                                                ' Keys not in the target, such as converted amounts,
                                                ' are dropped.
                                                cnt4 = RemoveSOList.FindNr(REDA.Id(cnt3), REDA.Data1(cnt3), REDA.Data2(cnt3), -1, -1, -1)
                                                If cnt4 > -1 Then
                                                    startparts = RemoveSOList.Weight(cnt4)
                                                    baseparts = REDA.Weight(cnt3)
                                                    If baseparts >= CInt(Int(startparts * (RebatePT / 100))) Then
                                                        REDA.RemoveNr(cnt3)
                                                    Else
                                                        REDA.Weight(cnt3) = CInt(Int(startparts * (RebatePT / 100))) - baseparts
                                                    End If
                                                Else
                                                    REDA.RemoveNr(cnt3)
                                                End If
                                            Next
                                        End If

                                        ' Copy of the deficit before the cap and the HQ-offer
                                        ' filter; it becomes the unit's DynamicSOList, is what
                                        ' gets logged, and what is left of it is later passed up
                                        ' as unmet need.
                                        DynamicSOList2 = New SimpleList
                                        For cnt3 = 0 To REDA.Counter
                                            DynamicSOList2.Add(REDA.Id(cnt3), REDA.Weight(cnt3), REDA.Data1(cnt3), REDA.Data2(cnt3), 0, 0, 0, False, False)
                                        Next

                                        'Reducing the pool to simulate contests pull
                                        If game.Data.RuleVar(883) > 0 Then
                                            ' RuleVar(883) limits how much of each item may arrive
                                            ' per turn: at least 1 of target × RuleVar(883) / 100,
                                            ' rounded up for Product 6 with SubProduct 1 or more
                                            ' and rounded to nearest otherwise, minus what the
                                            ' unit's log already records as received (type 2 with
                                            ' the same item and people). Example: target 200 at 25
                                            ' gives 50; 30 already logged leaves 20, so a deficit
                                            ' of 45 drops to 20.
                                            For cnt3 = 0 To MinusSOList.Counter
                                                newamount = MinusSOList.Weight(cnt3)
                                                If game.Data.Product = 6 And game.Data.SubProduct >= 1 Then
                                                    newamount = Math.Max(1, CInt(Math.Ceiling(newamount * (game.Data.RuleVar(883) / 100))))
                                                Else
                                                    newamount = Math.Max(1, CInt(CSng(newamount * (game.Data.RuleVar(883) / 100))))
                                                End If
                                                For cnt5 = 0 To game.Data.UnitObj(cnt10).LogCounter
                                                    If game.Data.UnitObj(cnt10).LogType(cnt5) = 2 AndAlso game.Data.UnitObj(cnt10).LogData1(cnt5) = MinusSOList.Id(cnt3) AndAlso game.Data.UnitObj(cnt10).LogData2(cnt5) = MinusSOList.Data2(cnt3) Then
                                                        newamount = newamount - game.Data.UnitObj(cnt10).LogData3(cnt5)
                                                        If 0 > newamount Then
                                                            newamount = 0
                                                        End If
                                                    End If
                                                Next
                                                For cnt6 = 0 To REDA.Counter
                                                    If REDA.Id(cnt6) = MinusSOList.Id(cnt3) And REDA.Data1(cnt6) = MinusSOList.Data1(cnt3) And REDA.Data2(cnt6) = MinusSOList.Data2(cnt3) Then
                                                        If newamount < REDA.Weight(cnt6) Then
                                                            REDA.Weight(cnt6) = newamount
                                                        End If
                                                    End If
                                                Next
                                            Next
                                        End If
                                        'add what the hq keeps for its own subordinates
                                        'for non historical hqs only !
                                        If game.Data.UnitObj(cnt10).IsHQ = True And game.Data.RuleVar(887) < 1 AndAlso Not IsNothing(HQCapList(cnt10)) Then
                                            ' For an HQ receiver, when RuleVar(887) is below 1,
                                            ' the needs it stored for its own subordinates are
                                            ' added, scaled by RebatePT, to the deficit, to the
                                            ' target (so AutoReinforce_HQwillGive, which is handed
                                            ' RemoveSOList, counts them as wanted) and to the
                                            ' snapshot. Example: 40 stored at 50 percent adds 20.
                                            For cnt3 = 0 To HQCapList(cnt10).Counter
                                                cnt4 = REDA.FindNr(HQCapList(cnt10).Id(cnt3), HQCapList(cnt10).Data1(cnt3), HQCapList(cnt10).Data2(cnt3), -1, -1, -1)
                                                If cnt4 = -1 Then
                                                    REDA.Add(HQCapList(cnt10).Id(cnt3), CInt(Int(HQCapList(cnt10).Weight(cnt3) * (RebatePT / 100))), HQCapList(cnt10).Data1(cnt3), HQCapList(cnt10).Data2(cnt3), 0, 0, 0, False, False)
                                                Else
                                                    REDA.Weight(cnt4) = CInt(REDA.Weight(cnt4) + Int(HQCapList(cnt10).Weight(cnt3) * (RebatePT / 100)))
                                                End If
                                                'to enable give-split-no-doubling: the newcomers are being added also to the so item list
                                                cnt4 = RemoveSOList.FindNr(HQCapList(cnt10).Id(cnt3), HQCapList(cnt10).Data1(cnt3), HQCapList(cnt10).Data2(cnt3), -1, -1, -1)
                                                If cnt4 = -1 Then
                                                    RemoveSOList.Add(HQCapList(cnt10).Id(cnt3), CInt(Int(HQCapList(cnt10).Weight(cnt3) * (RebatePT / 100))), HQCapList(cnt10).Data1(cnt3), HQCapList(cnt10).Data2(cnt3), 0, 0, 0, False, False)
                                                Else
                                                    RemoveSOList.Weight(cnt4) = CInt(RemoveSOList.Weight(cnt4) + Int(HQCapList(cnt10).Weight(cnt3) * (RebatePT / 100)))
                                                End If
                                                cnt4 = DynamicSOList2.FindNr(HQCapList(cnt10).Id(cnt3), HQCapList(cnt10).Data1(cnt3), HQCapList(cnt10).Data2(cnt3), -1, -1, -1)
                                                If cnt4 = -1 Then
                                                    DynamicSOList2.Add(HQCapList(cnt10).Id(cnt3), CInt(Int(HQCapList(cnt10).Weight(cnt3) * (RebatePT / 100))), HQCapList(cnt10).Data1(cnt3), HQCapList(cnt10).Data2(cnt3), 0, 0, 0, False, False)
                                                Else
                                                    DynamicSOList2.Weight(cnt4) = CInt(DynamicSOList2.Weight(cnt4) + Int(HQCapList(cnt10).Weight(cnt3) * (RebatePT / 100)))
                                                End If
                                            Next
                                        End If

                                        'remove what was already used
                                        If (game.Data.RuleVar(887) < 1) Then
                                            ' Takes off what the HQ could not send to this unit
                                            ' earlier, so a refused item is not asked for again on
                                            ' each pass; skipped when RuleVar(887) is 1.
                                            For cnt3 = UsedSOList(cnt10).Counter To 0 Step -1
                                                cnt4 = REDA.FindNr(UsedSOList(cnt10).Id(cnt3), UsedSOList(cnt10).Data1(cnt3), UsedSOList(cnt10).Data2(cnt3), -1, -1, -1)
                                                If cnt4 > -1 Then
                                                    REDA.Weight(cnt4) = REDA.Weight(cnt4) - UsedSOList(cnt10).Weight(cnt3)
                                                    If 1 > REDA.Weight(cnt4) Then
                                                        REDA.RemoveNr(cnt4)
                                                    End If
                                                End If
                                                cnt4 = DynamicSOList2.FindNr(UsedSOList(cnt10).Id(cnt3), UsedSOList(cnt10).Data1(cnt3), UsedSOList(cnt10).Data2(cnt3), -1, -1, -1)
                                                If cnt4 > -1 Then
                                                    DynamicSOList2.Weight(cnt4) = DynamicSOList2.Weight(cnt4) - UsedSOList(cnt10).Weight(cnt3)
                                                    If 1 > DynamicSOList2.Weight(cnt4) Then
                                                        DynamicSOList2.RemoveNr(cnt4)
                                                    End If
                                                End If
                                            Next
                                        End If

                                        ' Fresh copy per pass; a transfer or refusal below reduces
                                        ' it, and after the last pass what is left goes into the
                                        ' HQ's HQCapList.
                                        DynamicSOList(cnt10) = New SimpleList
                                        For cnt3 = 0 To DynamicSOList2.Counter
                                            DynamicSOList(cnt10).Add(DynamicSOList2.Id(cnt3), DynamicSOList2.Weight(cnt3), DynamicSOList2.Data1(cnt3), DynamicSOList2.Data2(cnt3), 0, 0, 0, False, False)
                                        Next

                                        'show the log
                                        If I2 = 1 And G = 0 And (PriorityCycle = 1 Or PriorityCycle = 2 And game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt10, -1) < 999) Then
                                            ' Logs only on the first pass of the first
                                            ' reinforcement type, and in cycle 2 only for units
                                            ' with an aggregated request below 999, so each unit's
                                            ' demand is logged once per HQ rather than on every
                                            ' repeat.
                                            For cnt3 = 0 To REDA.Counter
                                                game.Data.UnitObj(cnt10).AddLog(1, REDA.Id(cnt3), REDA.Data2(cnt3), REDA.Weight(cnt3))
                                                game.Data.UnitObj(cnt).AddLog(5, REDA.Id(cnt3), REDA.Data2(cnt3), REDA.Weight(cnt3))
                                            Next
                                            For cnt3 = 0 To DynamicSOList2.Counter
                                                game.Data.UnitObj(cnt10).AddLog(9, DynamicSOList2.Id(cnt3), DynamicSOList2.Data2(cnt3), DynamicSOList2.Weight(cnt3))
                                            Next
                                        End If

                                        'Only select those items that are in the parts hq wants
                                        For cnt3 = REDA.Counter To 0 Step -1
                                            reinftype = REDA.Id(cnt3)
                                            movetype = REDA.Data1(cnt3)
                                            people = REDA.Data2(cnt3)
                                            ' Keeps only items the HQ has spare in s; whatever
                                            ' else the unit lacks cannot come from this HQ in this
                                            ' pass.
                                            cnt4 = s.FindNr(reinftype, movetype, people, -1, -1, -1)
                                            'the article we're looking at is not part of the hq's request
                                            If cnt4 = -1 Then
                                                REDA.RemoveNr(cnt3)
                                            End If
                                        Next

                                        ' Entries under 1 point, such as those capped to 0 by the
                                        ' log subtraction, are dropped before sorting.
                                        For cnt3 = REDA.Counter To 0 Step -1
                                            If REDA.Weight(cnt3) < 1 Then
                                                REDA.RemoveNr(cnt3)
                                            End If
                                        Next
                                        REDA.Sort()

                                        'check if the hq can give
                                        If ReturnAllowed = 0 Then
                                            ' Tried only while nothing has been sent in this pass;
                                            ' items are taken from the end of the sorted list.
                                            For cnt11 = REDA.Counter To 0 Step -1
                                                ' A result above -1 is used below as an SFObj index
                                                ' of the element to send; -1 means nothing is sent
                                                ' for this item.
                                                transferwillbe = AutoReinforce_HQwillGive(cnt, cnt10, RemoveSOList, REDA.Id(cnt11), REDA.Data1(cnt11), REDA.Data2(cnt11), G)
                                                If transferwillbe > -1 Then

                                                    ' RegVar: -2 means cannot send, -1 means send
                                                    ' without transport, 0, 1 or 2 name the capacity
                                                    ' used; with RuleVar(340) at -1 no capacity is
                                                    ' checked and RegVar starts at -1.
                                                    RegVar = -2
                                                    If game.Data.RuleVar(340) = -1 Then RegVar = -1
                                                    'check transport capacity and reach
                                                    If transferwillbe > -1 AndAlso game.Data.RuleVar(340) > -1 Then
                                                        ' RuleVar(340) at 3 allows all modes and tries air,
                                                        ' then navy, then land; a mode fits when the HQ's
                                                        ' capacity is at least the cost to the receiver's
                                                        ' hex times the element's weight. Example: cost 6
                                                        ' and weight 10 need 60. The fitting cost map is put
                                                        ' into TempValue.
                                                        If (game.Data.RuleVar(340) = 2 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(cnt).AirCap >= RMovementPT(game.Data.UnitObj(cnt10).Map).Value(game.Data.UnitObj(cnt10).X, game.Data.UnitObj(cnt10).Y) * game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Weight Then
                                                            RegVar = 2
                                                            game.EditObj.TempValue = RMovementPT
                                                        ElseIf (game.Data.RuleVar(340) = 1 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(cnt).NavyCap >= MovementPT(game.Data.UnitObj(cnt10).Map).Value(game.Data.UnitObj(cnt10).X, game.Data.UnitObj(cnt10).Y) * game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Weight Then
                                                            RegVar = 1
                                                            game.EditObj.TempValue = MovementPT
                                                        ElseIf (game.Data.RuleVar(340) = 0 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(cnt).LandCap >= RFMovementPT(game.Data.UnitObj(cnt10).Map).Value(game.Data.UnitObj(cnt10).X, game.Data.UnitObj(cnt10).Y) * game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Weight Then
                                                            RegVar = 0
                                                            game.EditObj.TempValue = RFMovementPT
                                                        End If
                                                        ' The current map is kept in TempValue2 while the
                                                        ' element's own prediction, limited by its AP, runs
                                                        ' from the HQ; if it reaches the receiver within its
                                                        ' AP it moves on its own (RegVar -1), even when no
                                                        ' capacity fitted. TempValue is then put back.
                                                        game.EditObj.TempValue2 = DirectCast(game.EditObj.TempValue.Clone(), MapMatrix2())
                                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).MoveType, game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Theater, game.Data.SFObj(transferwillbe).Ap, game.Data.UnitObj(cnt).X, game.Data.UnitObj(cnt).Y, game.Data.UnitObj(cnt).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                                                        If game.EditObj.TempValue(game.Data.UnitObj(cnt10).Map).Value(game.Data.UnitObj(cnt10).X, game.Data.UnitObj(cnt10).Y) <= game.Data.SFObj(transferwillbe).Ap Then RegVar = -1

                                                        game.EditObj.TempValue = game.EditObj.TempValue2
                                                    End If

                                                    ' A refusal: the item's deficit is taken out of the
                                                    ' HQ's pool s and, limited to what s had, out of the
                                                    ' unit's DynamicSOList and into UsedSOList, and
                                                    ' ReturnAllowed is set so the giving loop runs
                                                    ' again. Example: a deficit of 30 against 20 spare
                                                    ' records 20 and removes the key from s.
                                                    If RegVar = -2 Or transferwillbe = -2 Then
                                                        RegVar = -2
                                                        tmp22 = s.FindNr(REDA.Id(cnt11), REDA.Data1(cnt11), REDA.Data2(cnt11), -1, -1, -1)
                                                        If tmp22 > -1 Then
                                                            preveqty = REDA.Weight(cnt11)
                                                            If s.Weight(tmp22) < preveqty Then preveqty = s.Weight(tmp22)
                                                            s.Weight(tmp22) = s.Weight(tmp22) - REDA.Weight(cnt11)
                                                            If 1 > s.Weight(tmp22) Then
                                                                s.RemoveNr(tmp22)
                                                            End If
                                                            findex = DynamicSOList(cnt10).FindNr(REDA.Id(cnt11), REDA.Data1(cnt11), REDA.Data2(cnt11), -1, -1, -1)
                                                            If findex > -1 Then
                                                                DynamicSOList(cnt10).Weight(findex) = DynamicSOList(cnt10).Weight(findex) - preveqty
                                                                If 1 > DynamicSOList(cnt10).Weight(findex) Then
                                                                    DynamicSOList(cnt10).RemoveNr(findex)
                                                                End If
                                                                AddPLog(game.Data.UnitObj(cnt10).Name & " 's HQ has " & Str(preveqty) & " power pts of " & game.Data.ReinfName(REDA.Id(cnt11)) & ", but not the CAP to send! / or target slots full")
                                                                UsedSOList(cnt10).Add(REDA.Id(cnt11), preveqty, REDA.Data1(cnt11), REDA.Data2(cnt11), 0, 0, 0, False, False)
                                                            End If
                                                            ReturnAllowed = 1
                                                        End If
                                                    End If
                                                    ' A refused item is skipped; the next item of the
                                                    ' same unit is still tried.
                                                    If RegVar <= -2 Then Continue For

                                                    ' One element counts as arrived: its capped power
                                                    ' points come off the unit's remaining need under
                                                    ' the type this pass uses.
                                                    If G = 0 Then
                                                        cnt4 = DynamicSOList(cnt10).FindNr(game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).ReinforcementType, game.Data.SFObj(transferwillbe).MoveType, game.Data.SFObj(transferwillbe).People, -1, -1, -1)
                                                    Else
                                                        cnt4 = DynamicSOList(cnt10).FindNr(game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).ReinforcementType2, game.Data.SFObj(transferwillbe).MoveType, game.Data.SFObj(transferwillbe).People, -1, -1, -1)
                                                    End If
                                                    If cnt4 > -1 Then
                                                        DynamicSOList(cnt10).Weight(cnt4) = DynamicSOList(cnt10).Weight(cnt4) - Math.Min(BaseHealth, game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).PowerPts)
                                                        If DynamicSOList(cnt10).Weight(cnt4) <= 0 Then
                                                            DynamicSOList(cnt10).RemoveNr(cnt4)
                                                        End If
                                                    End If
                                                    'also reduce for hq so pool
                                                    If game.Data.UnitObj(cnt10).IsHQ AndAlso Not IsNothing(HQCapList(cnt10)) Then
                                                        ' An HQ receiver's stored need shrinks too, so what
                                                        ' it passes up later does not count the element
                                                        ' twice.
                                                        If G = 0 Then
                                                            cnt4 = HQCapList(cnt10).FindNr(game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).ReinforcementType, game.Data.SFObj(transferwillbe).MoveType, game.Data.SFObj(transferwillbe).People, -1, -1, -1)
                                                        Else
                                                            cnt4 = HQCapList(cnt10).FindNr(game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).ReinforcementType2, game.Data.SFObj(transferwillbe).MoveType, game.Data.SFObj(transferwillbe).People, -1, -1, -1)
                                                        End If
                                                        If cnt4 > -1 Then
                                                            HQCapList(cnt10).Weight(cnt4) = HQCapList(cnt10).Weight(cnt4) - Math.Min(BaseHealth, game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).PowerPts)
                                                            If HQCapList(cnt10).Weight(cnt4) <= 0 Then
                                                                HQCapList(cnt10).RemoveNr(cnt4)
                                                            End If
                                                        End If
                                                    End If
                                                    AddPLog("transfer 1 " & game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Name & " to => " & game.Data.UnitObj(cnt10).Name & ", landcap=" & Str(game.Data.UnitObj(cnt).LandCap) & ", railcap=" & Str(game.Data.UnitObj(cnt).AirCap) & ", seacap=" & Str(game.Data.UnitObj(cnt).NavyCap))

                                                    If IsNothing(HQCapList(cnt)) = False Then
                                                        For cnt13 = 0 To HQCapList(cnt).Counter
                                                            AddPLog("HQRemListHQ(" & game.Data.UnitObj(cnt).Name & ") " & game.Data.ReinfName(HQCapList(cnt).Id(cnt13)) & " (mvtyp=" & HQCapList(cnt).Data1(cnt13).ToString & ",ppl=" & HQCapList(cnt).Data2(cnt13).ToString & ") = " & HQCapList(cnt).Weight(cnt13).ToString)
                                                        Next
                                                    End If
                                                    ' The element's type is read before DoTransfer and
                                                    ' used for the logs after it.
                                                    transferwegaveaway = game.Data.SFObj(transferwillbe).Type

                                                    ' Without transport (RegVar -1) mode 0 is passed
                                                    ' with the sixth argument True; otherwise the chosen
                                                    ' mode with False. One element moves per call.
                                                    If RegVar = -1 Then
                                                        DoTransfer(cnt, cnt10, 0, transferwillbe, 1, True, False, -1, True, False)
                                                    Else
                                                        DoTransfer(cnt, cnt10, RegVar, transferwillbe, 1, False, False, -1, True, False)
                                                    End If
                                                    ' s and the logs are touched only when the HQ's pool
                                                    ' still has the item's key.
                                                    cnt4 = s.FindNr(REDA.Id(cnt11), REDA.Data1(cnt11), REDA.Data2(cnt11), -1, -1, -1)
                                                    If cnt4 > -1 Then
                                                        ' The first pass, or any pass under Product 6, logs
                                                        ' under ReinforcementType, otherwise
                                                        ' ReinforcementType2. The HQ gets type 6; if
                                                        ' TransferLostQty is below 1 the receiver gets type
                                                        ' 2, else the HQ gets type 7.
                                                        If G = 0 Then
                                                            game.Data.UnitObj(cnt).AddLog(6, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts)) 'note: dummy entry for frozen item filter
                                                            If game.EditObj.TransferLostQty < 1 Then
                                                                game.Data.UnitObj(cnt10).AddLog(2, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts))
                                                            Else
                                                                game.Data.UnitObj(cnt).AddLog(7, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts))
                                                            End If
                                                        ElseIf game.Data.Product = 6 Then
                                                            game.Data.UnitObj(cnt).AddLog(6, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts)) 'note: dummy entry for frozen item filter
                                                            If game.EditObj.TransferLostQty < 1 Then
                                                                game.Data.UnitObj(cnt10).AddLog(2, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts))
                                                            Else
                                                                game.Data.UnitObj(cnt).AddLog(7, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts))
                                                            End If
                                                        Else
                                                            game.Data.UnitObj(cnt).AddLog(6, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType2, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts)) 'note: dummy entry for frozen item filter
                                                            If game.EditObj.TransferLostQty < 1 Then
                                                                game.Data.UnitObj(cnt10).AddLog(2, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType2, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts))
                                                            Else
                                                                game.Data.UnitObj(cnt).AddLog(7, game.Data.SFTypeObj(transferwegaveaway).ReinforcementType2, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts))
                                                            End If
                                                        End If
                                                        ' The HQ's spare pool loses the element's capped
                                                        ' points; a key below 1 is removed so it is not
                                                        ' offered again.
                                                        s.Weight(cnt4) = s.Weight(cnt4) - Math.Min(BaseHealth, game.Data.SFTypeObj(transferwegaveaway).PowerPts)
                                                        If s.Weight(cnt4) < 1 Then
                                                            s.RemoveNr(cnt4)
                                                        End If
                                                    End If
                                                    ' Marks that something was sent, which stops other
                                                    ' units from receiving in this pass and makes the
                                                    ' giving loop run again.
                                                    ReturnAllowed = 1

                                                    'refresh the strength of the unit
                                                    b = game.HandyFunctionsObj.GetBreakPercent(cnt10) 'pp
                                                    ' Recomputes the receiver's strength as when it was
                                                    ' collected and stores it at its place in the sorted
                                                    ' list, so the next sort reflects the arrival.
                                                    f = game.HandyFunctionsObj.GetPowerPtsAbsolute(cnt10, False, True)
                                                    minsopool = game.Data.RuleVar(307) 'minimalsopool
                                                    StartPower = game.HandyFunctionsObj.GetStartPower(cnt10)
                                                    c = CInt(StartPower * (b / 100))
                                                    If StartPower = 0 Then
                                                        b = 100
                                                    Else
                                                        b = Math.Min(100, CInt((f / StartPower) * 100))
                                                    End If
                                                    RebateList.Weight(cnt2) = b

                                                    ' Without weubo the item loop ends here; with it,
                                                    ' the route is first charged with traffic.
                                                    If weubo = False Then Exit For
                                                    pathhex.x = game.Data.UnitObj(cnt10).X
                                                    pathhex.y = game.Data.UnitObj(cnt10).Y

                                                    'add traffic along the path
                                                    REWRTHIJP = False
                                                    ' Traffic walk: from the receiver's hex along
                                                    ' TempCameFrom to the start of the route, each step
                                                    ' adds ceil(element weight / RuleVar(33)) to the
                                                    ' LISpoints of both hex sides it crosses that carry
                                                    ' a road. Example: weight 25 and RuleVar(33) 10 add
                                                    ' 3 per side.
                                                    PV = 0
                                                    Do While game.EditObj.TempCameFrom(0).Value(pathhex.x, pathhex.y).onmap = True
                                                        PV = PV + 1
                                                        nexthex = game.EditObj.TempCameFrom(0).Value(pathhex.x, pathhex.y)
                                                        ' FacingIndex is taken as 0 to 5; the neighbour's
                                                        ' side is three along, wrapped, so facing 4 gives
                                                        ' opposite 1.
                                                        FacingIndex = game.HandyFunctionsObj.HexFacing(pathhex.x, pathhex.y, 0, nexthex.x, nexthex.y, 0) - 1
                                                        OppenentFacingIndex = FacingIndex + 3
                                                        If OppenentFacingIndex > 5 Then OppenentFacingIndex = OppenentFacingIndex - 6

                                                        ' The LISpoints before the increase are kept to see
                                                        ' whether this element crossed a traffic threshold.
                                                        LIS1 = game.Data.MapObj(0).HexObj(pathhex.x, pathhex.y).LISpoints(FacingIndex)
                                                        LIS2 = game.Data.MapObj(0).HexObj(nexthex.x, nexthex.y).LISpoints(OppenentFacingIndex)

                                                        PV = game.Data.MapObj(0).HexObj(pathhex.x, pathhex.y).RoadType(FacingIndex)
                                                        ' With RuleVar(723) on, a road whose type has a
                                                        ' blockRailType is not charged when the hex's
                                                        ' blockRail is below 1.
                                                        If PV > -1 And game.Data.RuleVar(723) > 0 AndAlso game.Data.MapObj(0).HexObj(pathhex.x, pathhex.y).blockRail < 1 AndAlso game.Data.RoadTypeObj(PV).blockRailType > -1 Then 'railroads disabled
                                                            PV = -1
                                                        End If
                                                        If PV > -1 Then
                                                            game.Data.MapObj(0).HexObj(pathhex.x, pathhex.y).LISpoints(FacingIndex) = game.Data.MapObj(0).HexObj(pathhex.x, pathhex.y).LISpoints(FacingIndex) + CInt(Math.Ceiling(game.Data.SFTypeObj(transferwegaveaway).Weight * 1 / game.Data.RuleVar(33)))
                                                        End If
                                                        ' Threshold test: floor(LISpoints / trafficPoints)
                                                        ' before and after the charge; a rise sets
                                                        ' REWRTHIJP. Example: trafficPoints 10 with 18
                                                        ' before and 21 after gives 1 and 2.
                                                        If PV > -1 AndAlso game.Data.RoadTypeObj(PV).trafficPoints > 0 Then
                                                            RaveWay = CInt(Math.Floor(LIS1 * 1 / game.Data.RoadTypeObj(PV).trafficPoints))
                                                            RaveWay2 = CInt(Math.Floor(game.Data.MapObj(0).HexObj(pathhex.x, pathhex.y).LISpoints(FacingIndex) * 1 / game.Data.RoadTypeObj(PV).trafficPoints))
                                                            If RaveWay2 > RaveWay Then
                                                                REWRTHIJP = True
                                                            End If
                                                        End If

                                                        ' Same charge and test for the side of the next hex
                                                        ' that faces back.
                                                        PV = game.Data.MapObj(0).HexObj(nexthex.x, nexthex.y).RoadType(OppenentFacingIndex)
                                                        If PV > -1 And game.Data.RuleVar(723) > 0 AndAlso game.Data.MapObj(0).HexObj(nexthex.x, nexthex.y).blockRail < 1 AndAlso game.Data.RoadTypeObj(PV).blockRailType > -1 Then 'railroads disabled
                                                            PV = -1
                                                        End If
                                                        If PV > -1 Then
                                                            game.Data.MapObj(0).HexObj(nexthex.x, nexthex.y).LISpoints(OppenentFacingIndex) = game.Data.MapObj(0).HexObj(nexthex.x, nexthex.y).LISpoints(OppenentFacingIndex) + CInt(Math.Ceiling(game.Data.SFTypeObj(transferwegaveaway).Weight * 1 / game.Data.RuleVar(33)))
                                                        End If
                                                        If PV > -1 AndAlso game.Data.RoadTypeObj(PV).trafficPoints > 0 Then
                                                            RaveWay = CInt(Math.Floor(LIS2 * 1 / game.Data.RoadTypeObj(PV).trafficPoints))
                                                            RaveWay2 = CInt(Math.Floor(game.Data.MapObj(0).HexObj(nexthex.x, nexthex.y).LISpoints(OppenentFacingIndex) * 1 / game.Data.RoadTypeObj(PV).trafficPoints))
                                                            If RaveWay2 > RaveWay Then
                                                                REWRTHIJP = True
                                                            End If
                                                        End If
                                                        'After the above so the last point is also taken into account
                                                        pathhex = game.EditObj.TempCameFrom(0).Value(pathhex.x, pathhex.y)
                                                        If PV > 999 Then Exit Do
                                                    Loop

                                                    ' The HQ prediction is rerun only when some
                                                    ' threshold was crossed, so later passes read costs
                                                    ' and routes that include the new traffic.
                                                    If REWRTHIJP = True Then
                                                        Dim dme As Integer = 0
                                                        If game.Data.SubProduct > 0 Then
                                                            dme = game.Data.RuleVar(730)
                                                        End If
                                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(339), game.Data.UnitObj(cnt).X, game.Data.UnitObj(cnt).Y, game.Data.UnitObj(cnt).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, weubo, False, 0, 1.0F, 0, 0, False, 0, dme)
                                                    End If

                                                    ' One element per pass: leave the item loop after a
                                                    ' successful send.
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                        If ReturnAllowed = 1 And RebateHQHasTaken = 1 Then
                                            Exit For
                                        End If
                                    Next
                                    RebateHQHasTaken = 1

                                    'pass what subordinates could not get on to the hq
                                    If ReturnAllowed = 0 And G = 1 And PriorityCycle = 2 Then
                                        ' After the last giving pass of cycle 2 with G = 1,
                                        ' rebuilds this HQ's stored need from what its direct
                                        ' subordinates still lack, scaled by the HQ's own
                                        ' replacement percent. Only units whose HQ is this HQ
                                        ' count, even when RuleVar(887) pulled in the wider chain.
                                        HQCapList(cnt) = New SimpleList
                                        For cnt2 = 0 To RebateList.Counter
                                            cnt10 = RebateList.Id(cnt2)
                                            If game.Data.UnitObj(cnt10).HQ = cnt Then
                                                For cnt3 = DynamicSOList(cnt10).Counter To 0 Step -1
                                                    If (game.Data.RuleVar(887) = 1) Then
                                                        SOReplacementPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt, -1))
                                                    Else
                                                        SOReplacementPercent = Math.Min(100, game.Data.UnitObj(cnt).SOReplacementPercent)
                                                    End If
                                                    ' Int rounds down, so 25 at 50 percent gives 12;
                                                    ' entries that reach 0 or have no item type are
                                                    ' removed from the unit's list instead of passed on.
                                                    DynamicSOList(cnt10).Weight(cnt3) = CInt(Int(DynamicSOList(cnt10).Weight(cnt3) * (SOReplacementPercent / 100)))
                                                    If DynamicSOList(cnt10).Weight(cnt3) > 0 And DynamicSOList(cnt10).Id(cnt3) > -1 Then
                                                        AddPLog(game.Data.UnitObj(cnt10).Name & " could not get " & Str(DynamicSOList(cnt10).Weight(cnt3)) & " power pts of " & game.Data.ReinfName(DynamicSOList(cnt10).Id(cnt3)) & " (" & Str(DynamicSOList(cnt10).Data1(cnt3)) & "," & Str(DynamicSOList(cnt10).Data2(cnt3)) & ") passed on to " & game.Data.UnitObj(cnt).Name)
                                                        cnt4 = HQCapList(cnt).FindNr(DynamicSOList(cnt10).Id(cnt3), DynamicSOList(cnt10).Data1(cnt3), DynamicSOList(cnt10).Data2(cnt3), -1, -1, -1)
                                                        If cnt4 = -1 Then
                                                            HQCapList(cnt).Add(DynamicSOList(cnt10).Id(cnt3), DynamicSOList(cnt10).Weight(cnt3), DynamicSOList(cnt10).Data1(cnt3), DynamicSOList(cnt10).Data2(cnt3), 0, 0, 0, False, False)
                                                        Else
                                                            HQCapList(cnt).Weight(cnt4) = HQCapList(cnt).Weight(cnt4) + DynamicSOList(cnt10).Weight(cnt3)
                                                        End If
                                                        If IsNothing(HQCapList(cnt)) = False Then
                                                            For cnt13 = 0 To HQCapList(cnt).Counter
                                                                AddPLog("HQRemListHQ(" & game.Data.UnitObj(cnt).Name & ") " & game.Data.ReinfName(HQCapList(cnt).Id(cnt13)) & " (mvtyp=" & HQCapList(cnt).Data1(cnt13).ToString & ",ppl=" & HQCapList(cnt).Data2(cnt13).ToString & ") = " & HQCapList(cnt).Weight(cnt13).ToString)
                                                            Next
                                                        End If
                                                    Else
                                                        DynamicSOList(cnt10).RemoveNr(cnt3)
                                                    End If
                                                Next
                                            End If
                                        Next

                                        ' Snapshot of the need before the HQ's own spare is
                                        ' subtracted; the return phase uses it so this HQ keeps
                                        ' back what its subordinates could still take.
                                        HQChainList(cnt) = New SimpleList()

                                        If IsNothing(HQCapList(cnt)) = False Then
                                            For cnt3 = 0 To HQCapList(cnt).Counter
                                                HQChainList(cnt).Add(HQCapList(cnt).Id(cnt3), HQCapList(cnt).Weight(cnt3), HQCapList(cnt).Data1(cnt3), HQCapList(cnt).Data2(cnt3), HQCapList(cnt).Data3(cnt3), 0, 0, False, False)
                                            Next
                                        End If
                                        'reduce pool by pts which is "offered" to subordinates
                                        For cnt2 = 0 To s.Counter
                                            ' What the HQ still has spare of an item comes off its
                                            ' stored need, as it does not have to ask its parent
                                            ' for it. Example: a need of 30 with 10 spare leaves
                                            ' 20.
                                            If s.Id(cnt2) > -1 Then
                                                cnt4 = HQCapList(cnt).FindNr(s.Id(cnt2), s.Data1(cnt2), s.Data2(cnt2), -1, -1, -1)
                                                If cnt4 <> -1 Then
                                                    HQCapList(cnt).Weight(cnt4) = HQCapList(cnt).Weight(cnt4) - s.Weight(cnt2)
                                                    If HQCapList(cnt).Weight(cnt4) < 1 Then HQCapList(cnt).RemoveNr(cnt4)
                                                End If
                                            End If
                                        Next
                                    End If

                                Loop

                                ' Return phase, only after the last give pass: units send surplus
                                ' above their template back to the HQ until a pass returns
                                ' nothing.
                                If G = 1 And PriorityCycle = 2 Then
                                    'return surplus to the hq
                                    AddPLog("RETURN CHECKING FOR " & game.Data.UnitObj(cnt).Name)
                                    ReturnAllowed = 1
                                    I2 = 0
                                    ' Each pass lets every unit return at most one element, since
                                    ' a unit's item loop exits after its first return.
                                    Do While ReturnAllowed = 1
                                        ReturnAllowed = 0
                                        I2 = I2 + 1
                                        For cnt2 = 0 To RebateList.Counter
                                            cnt10 = RebateList.Id(cnt2)
                                            SOReplacementPercent = game.Data.UnitObj(cnt10).SOReplacementPercent
                                            RebatePct = RebateList.Weight(cnt2)
                                            RebatePT = RebateList.Data1(cnt2)
                                            ' GiveList is reset only on the first pass, so it
                                            ' totals returns across the phase for the RuleVar(883)
                                            ' cap.
                                            If I2 = 1 Then
                                                GiveList(cnt10) = New SimpleList
                                            End If
                                            REFIT = False
                                            ' A battlegroup under Product 6 is a refit case: its
                                            ' cap base becomes its full surplus instead of its
                                            ' template.
                                            If game.HandyFunctionsObj.CheckIsBattlegroup(cnt10) And game.Data.Product = 6 Then
                                                REFIT = True
                                            End If
                                            'get the reinforcement list for the predef unit that the given unit can give to
                                            HistNr = game.Data.UnitObj(cnt10).Historical
                                            If HistNr > -1 Then
                                                If game.Data.HistoricalUnitObj(HistNr).ModelMaster > -1 Then
                                                    HistSubParts = game.Data.UnitObj(cnt10).HistoricalSubPart
                                                    If HistSubParts > -1 Then
                                                        PredefUnit = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(HistNr).ModelMaster).SubParts(HistSubParts)
                                                    Else
                                                        PredefUnit = -1
                                                    End If
                                                Else
                                                    HistSubParts = game.Data.UnitObj(cnt10).HistoricalSubPart
                                                    If HistSubParts > -1 Then
                                                        PredefUnit = game.Data.HistoricalUnitObj(HistNr).SubParts(HistSubParts)
                                                    Else
                                                        PredefUnit = game.Data.HistoricalUnitObj(HistNr).SubParts(0)
                                                    End If
                                                End If
                                            Else
                                                PredefUnit = -1
                                            End If

                                            RemoveSOList = New SimpleList
                                            REDA = New SimpleList
                                            MinusSOList = New SimpleList
                                            ' reflag is cleared only for a unit without a template
                                            ' whose replacement percent is above 0, which then
                                            ' returns nothing; with percent 0 and no template,
                                            ' everything it holds counts as surplus.
                                            reflag = True
                                            If PredefUnit > -1 Then
                                                PredefUnit = game.HandyFunctionsObj.GetPreDef(PredefUnit)

                                                ' RemoveSOList is the amount to keep, newamount,
                                                ' which drops to 0 when the replacement percent is 0
                                                ' so everything can go back; MinusSOList uses
                                                ' newamount2, which a 0 percent does not clear, as
                                                ' the base of the cap.
                                                For cnt3 = 0 To game.Data.UnitObj(PredefUnit).SFCount
                                                    SFID = game.Data.UnitObj(PredefUnit).SFList(cnt3)
                                                    SFTID = game.Data.SFObj(SFID).Type
                                                    reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType
                                                    movetype = game.Data.SFObj(SFID).MoveType
                                                    people = game.Data.SFObj(SFID).People
                                                    cnt4 = RemoveSOList.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                    cnt5 = MinusSOList.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                    newamount = game.Data.SFObj(SFID).Qty
                                                    newamount2 = game.Data.SFObj(SFID).Qty
                                                    ' Here the HQ test is on the returning unit itself,
                                                    ' not on its template.
                                                    If game.Data.UnitObj(cnt10).IsHQ Then

                                                        If game.Data.SFTypeObj(SFTID).StaffPts > 0 Then
                                                            ' For an HQ's staff elements the staff percent is
                                                            ' 100 when no staff is needed; at 100 or less both
                                                            ' amounts are scaled by 100/StaffSOpct plus 1, so 4
                                                            ' at 80 percent keeps 6.
                                                            If game.HandyFunctionsObj.GetStaffNeeded(cnt10) <= 0 Then StaffSOpct = 100 Else StaffSOpct = CInt(100 * (game.HandyFunctionsObj.GetStaffPoints(PredefUnit) / game.HandyFunctionsObj.GetStaffNeeded(cnt10)))
                                                            If StaffSOpct <= 100 Then
                                                                newamount = CInt(newamount * (100 / StaffSOpct)) + 1
                                                                newamount2 = CInt(newamount2 * (100 / StaffSOpct)) + 1

                                                                If game.Data.RuleVar(887) = 1 Then
                                                                    SOReplacementPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt10, -1))
                                                                Else
                                                                    SOReplacementPercent = Math.Min(100, game.Data.UnitObj(cnt10).SOReplacementPercent)
                                                                End If
                                                                If SOReplacementPercent = 0 Then newamount = 0
                                                            Else
                                                                If game.Data.RuleVar(887) = 1 Then
                                                                    SOReplacementPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt10, -1))
                                                                Else
                                                                    SOReplacementPercent = Math.Min(100, game.Data.UnitObj(cnt10).SOReplacementPercent)
                                                                End If
                                                                If SOReplacementPercent = 0 Then newamount = 0
                                                            End If
                                                        Else
                                                            If game.Data.RuleVar(887) = 1 Then
                                                                SOReplacementPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt10, -1))
                                                            Else
                                                                SOReplacementPercent = Math.Min(100, game.Data.UnitObj(cnt10).SOReplacementPercent)
                                                            End If
                                                            If SOReplacementPercent = 0 Then newamount = 0
                                                        End If

                                                    ElseIf game.Data.UnitObj(cnt10).IsHQ = False Or game.Data.SFTypeObj(SFTID).StaffPts <= 0 Then

                                                        If game.Data.RuleVar(887) = 1 Then
                                                            SOReplacementPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt10, -1))
                                                        Else
                                                            SOReplacementPercent = Math.Min(100, game.Data.UnitObj(cnt10).SOReplacementPercent)
                                                        End If
                                                        If SOReplacementPercent = 0 Then newamount = 0
                                                    End If
                                                    If newamount > 0 Then
                                                        ' Staff elements get their capped power points added
                                                        ' as extra elements before the amount becomes
                                                        ' points; 6 elements of PowerPts 3 become 9
                                                        ' elements, 27 points.
                                                        If game.Data.SFTypeObj(SFTID).StaffPts > 0 Then newamount = newamount + Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                        If cnt4 > -1 Then
                                                            RemoveSOList.Weight(cnt4) = RemoveSOList.Weight(cnt4) + newamount * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                            RemoveSOList.Data3(cnt4) = RemoveSOList.Data3(cnt4) + 1
                                                        Else
                                                            RemoveSOList.Add(reinftype, newamount * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts), movetype, people, 1, 0, 0, False, False)
                                                        End If
                                                    End If
                                                    If newamount2 > 0 Then
                                                        If game.Data.SFTypeObj(SFTID).StaffPts > 0 Then newamount2 = newamount2 + Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                        If cnt5 > -1 Then
                                                            MinusSOList.Weight(cnt5) = MinusSOList.Weight(cnt5) + newamount2 * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                            MinusSOList.Data3(cnt5) = MinusSOList.Data3(cnt5) + 1
                                                        Else
                                                            MinusSOList.Add(reinftype, newamount2 * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts), movetype, people, 1, 0, 0, False, False)
                                                        End If
                                                    End If
                                                Next
                                            Else
                                                ' Without a template the amount is only a marker: 1
                                                ' clears reflag, 0 leaves it set.
                                                newamount = 1
                                                If game.Data.RuleVar(887) = 1 Then
                                                    SOReplacementPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(cnt10, -1))
                                                Else
                                                    SOReplacementPercent = Math.Min(100, game.Data.UnitObj(cnt10).SOReplacementPercent)
                                                End If
                                                If SOReplacementPercent = 0 Then newamount = 0
                                                If newamount > 0 Then
                                                    reflag = False
                                                End If

                                            End If

                                            If reflag Then
                                                'what the unit holds
                                                For cnt3 = 0 To game.Data.UnitObj(cnt10).SFCount
                                                    SFID = game.Data.UnitObj(cnt10).SFList(cnt3)
                                                    SFTID = game.Data.SFObj(SFID).Type
                                                    reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType
                                                    movetype = game.Data.SFObj(SFID).MoveType
                                                    people = game.Data.SFObj(SFID).People
                                                    cnt4 = REDA.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                    ' Held items exclude elements marked
                                                    ' DontReturnFromHQ on an HQ with a replacement
                                                    ' percent above 0, and all elements of theater 1, so
                                                    ' those never count as surplus.
                                                    If Not (game.Data.SFTypeObj(SFTID).DontReturnFromHQ And game.Data.UnitObj(cnt10).IsHQ And game.Data.UnitObj(cnt10).SOReplacementPercent > 0) AndAlso game.Data.SFTypeObj(SFTID).Theater <> 1 Then
                                                        If cnt4 > -1 Then
                                                            REDA.Weight(cnt4) = REDA.Weight(cnt4) + game.Data.SFObj(SFID).Qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                        Else
                                                            REDA.Add(reinftype, game.Data.SFObj(SFID).Qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts), movetype, people, 1, 0, 0, False, False)
                                                        End If
                                                    End If
                                                Next

                                                'convert held points to the second reinforcement type
                                                For cnt3 = 0 To game.Data.UnitObj(cnt10).SFCount
                                                    SFID = game.Data.UnitObj(cnt10).SFList(cnt3)
                                                    SFTID = game.Data.SFObj(SFID).Type
                                                    reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType
                                                    movetype = game.Data.SFObj(SFID).MoveType
                                                    people = game.Data.SFObj(SFID).People

                                                    ' Conversion for returns is limited by room: the
                                                    ' moved amount is at most this element's points, the
                                                    ' excess above the first type's target, and the
                                                    ' space left under the second type's target; without
                                                    ' a second-type target nothing converts.
                                                    If game.Data.SFTypeObj(SFTID).ReinforcementType2 > -1 Then
                                                        tmp3 = RemoveSOList.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                        If tmp3 > -1 Then
                                                            prevweight = RemoveSOList.Weight(tmp3)
                                                        Else
                                                            prevweight = 0
                                                        End If
                                                        cnt4 = REDA.FindNr(reinftype, movetype, people, -1, -1, -1)

                                                        If cnt4 > -1 Then
                                                            cnt8 = REDA.Weight(cnt4)
                                                            If cnt8 > prevweight Then
                                                                convamount = game.Data.SFObj(SFID).Qty * Math.Min(BaseHealth, game.Data.SFTypeObj(SFTID).PowerPts)
                                                                convamount = Math.Min(convamount, cnt8 - prevweight)
                                                                removept = cnt4
                                                                reinftype = game.Data.SFTypeObj(SFTID).ReinforcementType2
                                                                cnt4 = REDA.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                                tmp3 = RemoveSOList.FindNr(reinftype, movetype, people, -1, -1, -1)
                                                                If tmp3 > -1 Then
                                                                    prevweight = RemoveSOList.Weight(tmp3)
                                                                    If cnt4 > -1 Then
                                                                        cnt8 = REDA.Weight(cnt4)
                                                                        ' Example: excess 30, element 40, and a second-type
                                                                        ' target of 50 with 40 held leave room 10, so 10
                                                                        ' moves; with ratios 2 and 4 the second key gains 5
                                                                        ' and the first loses 10.
                                                                        convamount = Math.Min(convamount, prevweight - cnt8)
                                                                        ano = convamount
                                                                        If game.Data.SFTypeObj(SFTID).ReinforcementType > -1 And game.Data.SFTypeObj(SFTID).ReinforcementType2 > -1 AndAlso (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) > 0 And game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) > 0) AndAlso game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) <> game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) Then
                                                                            convamount = CInt(Int(convamount * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2))))
                                                                            ' When the ratio pushes the converted amount over
                                                                            ' the room, it is clamped and the amount taken from
                                                                            ' the first type is recomputed backwards and rounded
                                                                            ' up. Example: ratios 4 and 2 turn 10 into 20,
                                                                            ' clamped to 10, with 5 taken from the first type.
                                                                            If convamount > prevweight - cnt8 Then
                                                                                convamount = Math.Min(convamount, prevweight - cnt8)
                                                                                ano = CInt(Int(convamount * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType))))
                                                                                If ano < convamount * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType)) Then
                                                                                    ano = ano + 1
                                                                                End If
                                                                            End If
                                                                        End If
                                                                        ' A result of 0 or less, as when the second-type
                                                                        ' target is already filled, leaves both keys
                                                                        ' unchanged.
                                                                        If convamount > 0 Then
                                                                            REDA.Weight(cnt4) = REDA.Weight(cnt4) + convamount
                                                                            REDA.Data3(cnt4) = REDA.Data3(cnt4) + 1
                                                                            REDA.Weight(removept) = REDA.Weight(removept) - ano
                                                                            If REDA.Weight(removept) <= 0 Then
                                                                                REDA.RemoveNr(removept)
                                                                            End If
                                                                        End If
                                                                    Else
                                                                        ' No held amount yet under the second type, so the
                                                                        ' room is that type's whole target.
                                                                        cnt8 = 0
                                                                        convamount = Math.Min(convamount, prevweight - cnt8)
                                                                        ano = convamount
                                                                        If game.Data.SFTypeObj(SFTID).ReinforcementType > -1 And game.Data.SFTypeObj(SFTID).ReinforcementType2 > -1 AndAlso (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) > 0 And game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) > 0) AndAlso game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) <> game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) Then
                                                                            convamount = CInt(Int(convamount * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2))))
                                                                            If convamount > prevweight - cnt8 Then
                                                                                convamount = Math.Min(convamount, prevweight - cnt8)
                                                                                ano = CInt(Int(convamount * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType))))
                                                                                If ano < convamount * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType2) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFTID).ReinforcementType)) Then
                                                                                    ano = ano + 1
                                                                                End If
                                                                            End If
                                                                        End If
                                                                        ' A new second-type key is added only for a positive
                                                                        ' amount.
                                                                        If convamount > 0 Then
                                                                            REDA.Add(reinftype, convamount, movetype, people, 1, 0, 0, False, False)
                                                                            cnt4 = REDA.Counter
                                                                            REDA.Weight(removept) = REDA.Weight(removept) - ano
                                                                            If REDA.Weight(removept) <= 0 Then
                                                                                REDA.RemoveNr(removept)
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next

                                                'what is held above the template can be returned
                                                For cnt3 = 0 To RemoveSOList.Counter
                                                    ' Subtracting the keep amount leaves the surplus;
                                                    ' keys the template does not have stay whole, so all
                                                    ' of them are surplus.
                                                    cnt4 = REDA.FindNr(RemoveSOList.Id(cnt3), RemoveSOList.Data1(cnt3), RemoveSOList.Data2(cnt3), -1, -1, -1)
                                                    If cnt4 > -1 Then
                                                        REDA.Weight(cnt4) = REDA.Weight(cnt4) - RemoveSOList.Weight(cnt3)
                                                        If 1 > REDA.Weight(cnt4) Then
                                                            REDA.RemoveNr(cnt4)
                                                        End If
                                                    End If
                                                Next
                                                ' Data5 is cleared here to serve as the
                                                ' has-a-cap-base flag in the cap below.
                                                DynamicSOList2 = New SimpleList
                                                For cnt3 = 0 To REDA.Counter
                                                    REDA.Data5(cnt3) = 0
                                                    DynamicSOList2.Add(REDA.Id(cnt3), REDA.Weight(cnt3), REDA.Data1(cnt3), REDA.Data2(cnt3), 0, 0, 0, False, False)
                                                Next

                                                If game.Data.RuleVar(883) > 0 Then
                                                    ' For a refit, the cap base is the surplus itself.
                                                    If REFIT Then MinusSOList = REDA.Clone()
                                                    For cnt3 = 0 To MinusSOList.Counter
                                                        newamount = MinusSOList.Weight(cnt3)
                                                        ' And binds tighter than Or: rounding up applies to
                                                        ' a Product 6 refit or to Product 6 with SubProduct
                                                        ' 1. Each matching surplus key is flagged and
                                                        ' limited to at least 1 of base × RuleVar(883) /
                                                        ' 100, so a base of 200 at 25 percent limits a
                                                        ' surplus of 70 to 50.
                                                        If REFIT And game.Data.Product = 6 Or game.Data.Product = 6 And game.Data.SubProduct = 1 Then
                                                            newamount = Math.Max(1, CInt(Math.Ceiling(newamount * (game.Data.RuleVar(883) / 100))))
                                                        Else
                                                            newamount = Math.Max(1, CInt(CSng(newamount * (game.Data.RuleVar(883) / 100))))
                                                        End If
                                                        For cnt6 = 0 To REDA.Counter
                                                            If REDA.Id(cnt6) = MinusSOList.Id(cnt3) And REDA.Data1(cnt6) = MinusSOList.Data1(cnt3) And REDA.Data2(cnt6) = MinusSOList.Data2(cnt3) Then
                                                                REDA.Data5(cnt6) = 1
                                                                If newamount < REDA.Weight(cnt6) Then
                                                                    REDA.Weight(cnt6) = newamount
                                                                End If
                                                            End If
                                                        Next
                                                    Next

                                                    For cnt6 = 0 To REDA.Counter
                                                        'only those who are not in the template
                                                        If REDA.Data5(cnt6) = 0 AndAlso REDA.Weight(cnt6) > 1 Then
                                                            ' Surplus keys without a base are scaled directly:
                                                            ' 40 at 25 percent becomes 10; a weight of 1 is left
                                                            ' as is.
                                                            REDA.Weight(cnt6) = Math.Max(1, CInt(CSng(REDA.Weight(cnt6) * (game.Data.RuleVar(883) / 100))))
                                                        End If
                                                    Next
                                                    'removing must be last
                                                    For cnt3 = 0 To GiveList(cnt10).Counter
                                                        ' Under RuleVar(883) only, what was already returned
                                                        ' comes off after capping, keeping the cap on the
                                                        ' phase total: cap 50 with 20 returned leaves 30.
                                                        For cnt6 = REDA.Counter To 0 Step -1
                                                            If REDA.Id(cnt6) = GiveList(cnt10).Id(cnt3) And REDA.Data1(cnt6) = GiveList(cnt10).Data1(cnt3) And REDA.Data2(cnt6) = GiveList(cnt10).Data2(cnt3) Then
                                                                REDA.Weight(cnt6) = REDA.Weight(cnt6) - GiveList(cnt10).Weight(cnt3)
                                                                If REDA.Weight(cnt6) < 1 Then
                                                                    REDA.RemoveNr(cnt6)
                                                                End If
                                                            End If
                                                        Next
                                                    Next
                                                End If
                                                ' An HQ returning surplus keeps back what it could
                                                ' not send to its direct subordinates, as recorded
                                                ' in their UsedSOList.
                                                If game.Data.UnitObj(cnt10).IsHQ Then
                                                    For cnt7 = 0 To game.Data.UnitCounter
                                                        'subtract so that hqs with remaining list would keep it
                                                        If game.Data.UnitObj(cnt7).HQ = cnt10 AndAlso Not IsNothing(UsedSOList(cnt7)) Then
                                                            For cnt3 = 0 To UsedSOList(cnt7).Counter
                                                                cnt4 = REDA.FindNr(UsedSOList(cnt7).Id(cnt3), UsedSOList(cnt7).Data1(cnt3), UsedSOList(cnt7).Data2(cnt3), -1, -1, -1)
                                                                If cnt4 > -1 Then
                                                                    REDA.Weight(cnt4) = REDA.Weight(cnt4) - UsedSOList(cnt7).Weight(cnt3)
                                                                    If 1 > REDA.Weight(cnt4) Then
                                                                        REDA.RemoveNr(cnt4)
                                                                    End If
                                                                End If
                                                                cnt4 = DynamicSOList2.FindNr(UsedSOList(cnt7).Id(cnt3), UsedSOList(cnt7).Data1(cnt3), UsedSOList(cnt7).Data2(cnt3), -1, -1, -1)
                                                                If cnt4 > -1 Then
                                                                    DynamicSOList2.Weight(cnt4) = DynamicSOList2.Weight(cnt4) - UsedSOList(cnt7).Weight(cnt3)
                                                                    If 1 > DynamicSOList2.Weight(cnt4) Then
                                                                        DynamicSOList2.RemoveNr(cnt4)
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                End If
                                                'this is the framework by which a HQ will only pass along so points the subordinate could absorb
                                                If game.Data.UnitObj(cnt10).IsHQ AndAlso Not IsNothing(HQChainList(cnt10)) Then
                                                    ' Also keeps back the need its subordinates passed
                                                    ' up, from the snapshot taken before its spare was
                                                    ' subtracted.
                                                    For cnt3 = 0 To HQChainList(cnt10).Counter
                                                        cnt4 = REDA.FindNr(HQChainList(cnt10).Id(cnt3), HQChainList(cnt10).Data1(cnt3), HQChainList(cnt10).Data2(cnt3), -1, -1, -1)
                                                        If cnt4 > -1 Then
                                                            REDA.Weight(cnt4) = REDA.Weight(cnt4) - HQChainList(cnt10).Weight(cnt3)
                                                            If 1 > REDA.Weight(cnt4) Then
                                                                REDA.RemoveNr(cnt4)
                                                            End If
                                                        End If
                                                        cnt4 = DynamicSOList2.FindNr(HQChainList(cnt10).Id(cnt3), HQChainList(cnt10).Data1(cnt3), HQChainList(cnt10).Data2(cnt3), -1, -1, -1)
                                                        If cnt4 > -1 Then
                                                            DynamicSOList2.Weight(cnt4) = DynamicSOList2.Weight(cnt4) - HQChainList(cnt10).Weight(cnt3)
                                                            If 1 > DynamicSOList2.Weight(cnt4) Then
                                                                DynamicSOList2.RemoveNr(cnt4)
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                                ' Logs the returnable surplus as type 10 once, on
                                                ' the first return pass.
                                                If I2 = 1 Then
                                                    For cnt4 = DynamicSOList2.Counter To 0 Step -1
                                                        game.Data.UnitObj(cnt10).AddLog(10, DynamicSOList2.Id(cnt4), DynamicSOList2.Data2(cnt4), DynamicSOList2.Weight(cnt4))
                                                    Next
                                                End If

                                                For cnt11 = REDA.Counter To 0 Step -1
                                                    ' Picks one of the unit's subformations to send back
                                                    ' for this item; a result above -1 is an SFObj
                                                    ' index.
                                                    transferwillbe = AutoReinforce_UnitWillGive(cnt10, REDA.Id(cnt11), REDA.Data1(cnt11), REDA.Data2(cnt11))
                                                    If transferwillbe > -1 Then

                                                        ' Same capacity and own-reach test as when giving,
                                                        ' measured from the HQ to the returning unit's hex.
                                                        RegVar = -2
                                                        If game.Data.RuleVar(340) = -1 Then RegVar = -1

                                                        'check transport capacity and reach
                                                        If game.Data.RuleVar(340) > -1 Then
                                                            If (game.Data.RuleVar(340) = 2 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(cnt).AirCap >= RMovementPT(game.Data.UnitObj(cnt10).Map).Value(game.Data.UnitObj(cnt10).X, game.Data.UnitObj(cnt10).Y) * game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Weight Then
                                                                RegVar = 2
                                                                game.EditObj.TempValue = RMovementPT
                                                            ElseIf (game.Data.RuleVar(340) = 1 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(cnt).NavyCap >= MovementPT(game.Data.UnitObj(cnt10).Map).Value(game.Data.UnitObj(cnt10).X, game.Data.UnitObj(cnt10).Y) * game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Weight Then
                                                                RegVar = 1
                                                                game.EditObj.TempValue = MovementPT
                                                            ElseIf (game.Data.RuleVar(340) = 0 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(cnt).LandCap >= RFMovementPT(game.Data.UnitObj(cnt10).Map).Value(game.Data.UnitObj(cnt10).X, game.Data.UnitObj(cnt10).Y) * game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Weight Then
                                                                RegVar = 0
                                                                game.EditObj.TempValue = RFMovementPT
                                                            End If

                                                            game.EditObj.TempValue2 = DirectCast(game.EditObj.TempValue.Clone(), MapMatrix2())
                                                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).MoveType, game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Theater, game.Data.SFObj(transferwillbe).Ap, game.Data.UnitObj(cnt).X, game.Data.UnitObj(cnt).Y, game.Data.UnitObj(cnt).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                                                            If game.EditObj.TempValue(game.Data.UnitObj(cnt10).Map).Value(game.Data.UnitObj(cnt10).X, game.Data.UnitObj(cnt10).Y) <= game.Data.SFObj(transferwillbe).Ap Then RegVar = -1

                                                            game.EditObj.TempValue = game.EditObj.TempValue2
                                                        End If
                                                        ' A return is recorded in GiveList with the
                                                        ' element's capped power points before DoTransfer,
                                                        ' so the cap on later passes counts it.
                                                        If RegVar > -2 Then
                                                            AddPLog("(RETURN) transfer 1 " & game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).Name & " FROM " & game.Data.UnitObj(cnt10).Name & ", landcap=" & Str(game.Data.UnitObj(cnt).LandCap) & ", railcap=" & Str(game.Data.UnitObj(cnt).AirCap) & ", seacap=" & Str(game.Data.UnitObj(cnt).NavyCap))
                                                            cnt9 = GiveList(cnt10).FindNr(REDA.Id(cnt11), REDA.Data1(cnt11), REDA.Data2(cnt11), -1, -1, -1)
                                                            If cnt9 > -1 Then
                                                                GiveList(cnt10).Weight(cnt9) = GiveList(cnt10).Weight(cnt9) + Math.Min(BaseHealth, game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).PowerPts)
                                                            Else
                                                                GiveList(cnt10).Add(REDA.Id(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(game.Data.SFObj(transferwillbe).Type).PowerPts), REDA.Data1(cnt11), REDA.Data2(cnt11), 0, 0, 0, True, False)
                                                            End If

                                                            cnt9 = game.Data.SFObj(transferwillbe).Type

                                                            ' Moves one element from the unit back to the HQ;
                                                            ' with a transport mode the HQ index is also passed
                                                            ' as the eighth argument.
                                                            If RegVar = -1 Then
                                                                DoTransfer(cnt10, cnt, 0, transferwillbe, 1, True, False, -1, True, True)
                                                            Else
                                                                DoTransfer(cnt10, cnt, RegVar, transferwillbe, 1, False, False, cnt, True, True)
                                                            End If
                                                            ' Logs types 3 and 8 if TransferLostQty is below 1,
                                                            ' otherwise type 4 on the unit.
                                                            If game.EditObj.TransferLostQty < 1 Then
                                                                game.Data.UnitObj(cnt10).AddLog(3, game.Data.SFTypeObj(cnt9).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(cnt9).PowerPts)) 'note: dummy entry for frozen item filter
                                                                game.Data.UnitObj(cnt).AddLog(8, game.Data.SFTypeObj(cnt9).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(cnt9).PowerPts)) 'note: dummy entry for frozen item filter
                                                            Else
                                                                game.Data.UnitObj(cnt10).AddLog(4, game.Data.SFTypeObj(cnt9).ReinforcementType, REDA.Data2(cnt11), Math.Min(BaseHealth, game.Data.SFTypeObj(cnt9).PowerPts)) 'note: dummy entry for frozen item filter
                                                            End If
                                                            ' Marks a return so another pass runs, then leaves
                                                            ' this unit's item loop for the next unit.
                                                            ReturnAllowed = 1
                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Loop

                                End If
                            Next
                        Next
                    End If
                End If
            Next
        Next

        ' Re-dimensions the temporary maps the predictions used, then the collected log is written
        ' under the name autoreinforcelog.
        game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
        game.HandyFunctionsObj.RedimTempValue2(9999)
        WritePLog("autoreinforcelog")

    End Sub


End Class
