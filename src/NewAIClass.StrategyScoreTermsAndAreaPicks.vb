' Scores a candidate area plan for the AI's regime and picks areas for its groups. The scoring
' functions compare start-of-plan totals (AreaStartEnemy, corpsstartStrength, StrOrigAreaOwner)
' with the plan's working values (AreaEnemy, CorpsTempStrength, AreaOwner). All of these are
' class-level arrays that must be filled before the scores are read. GetStartArea places a group
' by combining GetAverageCorpsUnitCoord with the area matrices, falling back to
' GetClosestAreaThroughSupply, which walks back along supply came-from chains. The random pickers
' count valid candidates, draw a position and return the area at that position.
' GetRandomAreaNeighbourFromPreSet_new reads lists that SetRandomAreaNeighbour_new builds, so that
' sub must run first.
Partial Public Class NewAIClass

   







    ''' <summary>
    ''' Finds a representative hex for a group in two steps. First it takes the power-weighted mean
    ''' position of the group's placed, non-predefined units of the current regime, optionally
    ''' limited to one TempCategory. Then it snaps to the unit closest to that mean. Example: units
    ''' at (10,10) with power 100 and (20,10) with power 300 give x = 7000/400 = 17.5, which CInt
    ''' rounds to 18. The nearest unit hex (20,10) is returned. onmap becomes True only when
    ''' ReturnRoadHex is set and a unit on a road is found.
    ''' </summary>
    Function GetAverageCorpsUnitCoord(grp As Integer, Optional CatOnly As Integer = -1, Optional ReturnRoadHex As Boolean = False) As Coordinate
        Dim x As Integer
        Dim c As Integer
        Dim totpow As Integer
        Dim tempcoord As Coordinate

        Dim sl As New SimpleList


        totpow = 0
        Dim upow As Integer

        Dim totx As Integer
        Dim toty As Integer
        Dim r As Integer

        Dim d As Integer
        For r = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(r).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(r).Regime) = GetGameDataTurn() And game.Data.UnitObj(r).AIGroup = grp And game.Data.UnitObj(r).X > -1 Then
                    If game.Data.UnitObj(r).TempCategory = CatOnly Or CatOnly = -1 Then
                        upow = game.HandyFunctionsObj.GetPowerPtsAbsolute(r, False, True)
                        ' An HQ counts at one fifth of its power, so it pulls the mean less than a
                        ' combat unit of equal strength; for example, 12 becomes CInt(2.4) = 2.
                        If game.Data.UnitObj(r).IsHQ Then upow = CInt(upow / 5)
                        totx += game.Data.UnitObj(r).X * upow
                        toty += game.Data.UnitObj(r).Y * upow
                        c += 1
                        ' Only the unit's hex is stored here; the weight is filled in after the
                        ' mean is known.
                        sl.Add(c, 0, game.Data.UnitObj(r).X, game.Data.UnitObj(r).Y, 0, 0, 0, True, False)
                        totpow += upow
                    End If
                End If
            End If
        Next r
        tempcoord.onmap = False
        ' With no matching units, or only units with zero power, this returns before dividing.
        ' onmap is False and x and y are left unset.
        If totpow = 0 Then Return tempcoord
        If sl.Counter = -1 Then Return tempcoord
        tempcoord.x = CInt(totx / totpow)
        tempcoord.y = CInt(toty / totpow)

        'local calculation
        For x = 0 To sl.Counter
            ' Each weight becomes that unit's distance to the weighted mean.
            sl.Weight(x) = game.HandyFunctionsObj.Distance(sl.Data1(x), sl.Data2(x), 0, tempcoord.x, tempcoord.y, 0, 9999)
        Next

        sl.Sort()

        ' Entry 0 after sorting by those distances becomes the result, so the returned hex always
        ' holds one of the group's units rather than the raw mean.
        tempcoord.x = sl.Data1(0)
        tempcoord.y = sl.Data2(0)

        ' The second pass repeats the same unit filter but keeps only units whose hex has a road
        ' on any of its six sides. It weights each by distance to the snapped hex from the first
        ' pass.
        If ReturnRoadHex Then

            sl = New SimpleList

            c = 0
            For r = 0 To game.Data.UnitCounter


                If game.Data.UnitObj(r).PreDef = -1 Then


                    If game.Data.UnitObj(r).AIGroup = grp And game.Data.UnitObj(r).X > -1 Then

                        If GetRegime(game.Data.UnitObj(r).Regime) = GetGameDataTurn() Then

                            If game.Data.UnitObj(r).TempCategory = CatOnly Or CatOnly = -1 Then
                                Dim foundroad As Integer = 0

                                c += 1
                                For d = 0 To 5
                                    ' A RoadType above -1 on any hexside marks the hex as a road
                                    ' hex; one side is enough.
                                    If game.Data.MapObj(0).HexObj(game.Data.UnitObj(r).X, game.Data.UnitObj(r).Y).RoadType(d) > -1 Then foundroad = 1
                                Next d

                                If foundroad = 1 Then sl.Add(c, game.HandyFunctionsObj.Distance(game.Data.UnitObj(r).X, game.Data.UnitObj(r).Y, 0, tempcoord.x, tempcoord.y, 0, 9999), game.Data.UnitObj(r).X, game.Data.UnitObj(r).Y, 0, 0, 0, True, False)

                            End If
                        End If
                    End If
                End If
            Next r

            ' When no unit stands on a road, control falls through and the snapped unit hex is
            ' returned with onmap still False.
            If sl.Counter > -1 Then
                sl.Sort()
                tempcoord.x = sl.Data1(0)
                tempcoord.y = sl.Data2(0)
                tempcoord.onmap = True

                Return tempcoord
            End If
        End If

        Return tempcoord

    End Function




    ''' <summary>
    ''' Returns the ratio of enemy strength removed to own strength lost, capped at 4. totmyVPlost
    ''' holds the current enemy strength summed over areas, not VP. Example: enemy 100 at start and
    ''' 60 now, own 80 at start and 60 now, gives 40 / 20 = 2.0.
    ''' </summary>
    Function GetStrategyScoreForKillRatio() As Single
        Dim j As Integer
        Dim totmyVPlost As Integer

        Dim f As Single
        Dim e As Integer

        Dim totStartOppStrength As Integer
        Dim totStartEnemy As Integer
        Dim totCorpsTempStrength As Integer




        totStartEnemy = 0
        For j = 1 To AreaCount
            totStartEnemy += AreaStartEnemy(j)
            totmyVPlost += AreaEnemy(j)
        Next j
        totCorpsTempStrength = 0
        For j = 0 To GroupCounter
            e = 0
            If GroupType(j) > 5 Then
            End If

            totStartOppStrength += corpsstartStrength(j)
            totCorpsTempStrength += CorpsTempStrength(j)

        Next j

        ' Both clamps keep each side's loss from going negative when current strength exceeds the
        ' start value.
        If totCorpsTempStrength > totStartOppStrength Then totCorpsTempStrength = totStartOppStrength
        If totmyVPlost > totStartEnemy Then totmyVPlost = totStartEnemy

        ' The denominator is at least 1, so a plan with no own losses divides by 1 instead of
        ' zero.
        f = CSng(totStartEnemy - totmyVPlost) / CSng(Math.Max(1, totStartOppStrength - totCorpsTempStrength))
        ' A result of zero, meaning no enemy strength removed, is scored as 1, the same as an even
        ' trade.
        If f = 0 Then f = 1
        If f < 0.25 Then f = f
        If f > 4 Then f = 4

        Return f
    End Function

    ''' <summary>
    ''' Returns the share of the starting enemy strength that the plan has removed: with 200 at
    ''' start and 50 now it gives 1 - 0.25 = 0.75. The division of two Integers with / yields a
    ''' Double, so the fraction is not truncated.
    ''' </summary>
    Function GetStrategyScoreForEnemyLeft() As Single
        Dim j As Integer


        Dim f As Single


        Dim totStartEnemy As Integer
        Dim totmyVPlost As Integer




        totStartEnemy = 0

        For j = 1 To AreaCount
            totStartEnemy += AreaStartEnemy(j)
            totmyVPlost += AreaEnemy(j)
        Next j
        ' No enemy at start scores the best value, 1.
        If totStartEnemy = 0 Then Return 1.0

        ' Current enemy strength above the start value scores 0 rather than a negative share.
        If totmyVPlost > totStartEnemy Then Return 0

        f = 1.0F - CSng(totmyVPlost / totStartEnemy)

        Return f

    End Function

    ''' <summary>
    ''' Scores the share of group strength the plan counts as committed, among groups located in the
    ''' current area group. A group goes into the committed total if it is an air group with no air
    ''' strength assigned, if its strength exceeds its working strength, or if its start area has no
    ''' friendly supply. Every other group adds its strength plus air strength times ROLEARMOUR to
    ''' the unused total and is logged.
    ''' </summary>
    Function GetStrategyScoreForUnusedCorps(makelog As Boolean) As Single
        Dim i As Integer
        Dim dontuse As Integer
        Dim totusestr As Integer
        Dim totnotusestr As Integer
        Dim f As Single

        For i = 0 To GroupCounter
            ' CorpsLoc(i) is used directly as an area index, so each group's location must be a
            ' valid index into AreaGroup.
            If AreaGroup(CorpsLoc(i)) = CurrentAreaGroup Then
                dontuse = 0

                If CorpsStrength(i) > CorpsTempStrength(i) Or GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsLoc(i)).x, AreaCenter(CorpsLoc(i)).y).Regime) <> GetGameDataTurn() Then
                End If

                If CorpsLoc(i) > 0 Then
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsLoc(i)).x, AreaCenter(CorpsLoc(i)).y).Regime) = GetGameDataTurn() Then
                    Else
                    End If
                End If
                If CorpsTarget(i) > 0 Then
                    If GetRegime(AreaOwner(CorpsTarget(i))) = GetGameDataTurn() Then
                    Else
                    End If
                End If


                If GroupType(i) > 5 And CorpsTempAirStrength(i) <= 0 Then dontuse = 1
                If CorpsStrength(i) > CorpsTempStrength(i) Then dontuse = 1

                If StartFriendlySupply(CorpsStartLoc(i)) = 0 Then dontuse = 1
                If dontuse = 1 Then
                    totusestr += CorpsStrength(i)
                Else
                    totnotusestr += 1 * CorpsStrength(i) + CorpsTempAirStrength(i) * ROLEARMOUR
                    If makelog = True Then AddLog(GroupName(i) & " IS NOT USED")
                End If
            End If

        Next i

        ' Example: 300 committed and 100 unused give 300 / 400 = 0.75. Math.Max keeps the divisor
        ' at 1 or more.
        f = totusestr / Math.Max(1, totusestr + totnotusestr)
        ' A zero ratio is returned as 1. This happens both when no group falls in the current area
        ' group and when every counted group is flagged unused.
        If f = 0 Then f = 1
        Return f

    End Function

    ''' <summary>
    ''' Scores the plan's VP changes in thousandths of TempTotVP. An area the plan assigns to this
    ''' regime, whose center hex it does not hold yet, adds its center VP, its AIVP value and its
    ''' AreaExtraVP. A held center that the plan gives away subtracts the same amount. Example: 5 +
    ''' 3 + 2 = 10 VP against a total of 200 is worth 1000 * 10 / 200 = 50 points. Victory or defeat
    ''' thresholds and area ownership changes then adjust the sum.
    ''' </summary>
    Function GetStrategyScoreForVP(makelog As Boolean, round As Integer) As Integer
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer

        Dim myStr As Integer
        Dim myVP As Integer

        Dim TotTotVP As Integer
        Dim TotCurVP As Integer
        TotTotVP = TempTotVP
        TotCurVP = TempCurVP
        Dim VPGain As Integer = 0

        Dim VPGainAdd As Integer
        Dim VPGainRemove As Integer
        Dim VPPrognosis As Integer
        Dim AreasAdded As Integer
        Dim AreasLost As Integer

        Dim victoryreached As Boolean

        If TotTotVP > 0 Then
            For i = 1 To AreaCount
                If AreaGroup(i) = CurrentAreaGroup Then
                    x = AreaCenter(i).x
                    y = AreaCenter(i).y


                    'only score VP, that are not yet secured.
                    If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then
                        ' myVP only gathers VP at centers not yet held by this regime, whatever
                        ' the plan assigns.
                        myVP += game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(x, y)
                        myVP += game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP
                        myVP += AreaExtraVP(i)
                    End If


                    If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then
                        If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then

                            VPGainAdd = CInt(1000 * ((AreaExtraVP(i) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) + game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP) / TotTotVP))
                            VPGain += VPGainAdd
                            If makelog = True Then AddLog(GetAreaName(i, True) & " = + " & Str(VPGainAdd) & " pts. (VP) ( Extra VP= " & Str(AreaExtraVP(i)) & ")")

                        End If
                    Else
                        If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                            If GetRegime(AreaOwner(i)) <> GetGameDataTurn() Then

                                'Vp is defended,. it is already playersVP
                                VPGainRemove = CInt(1000 * ((AreaExtraVP(i) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) + game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP) / TotTotVP))
                                VPGain -= VPGainRemove
                                If makelog = True Then AddLog(GetAreaName(i, True) & " = - " & Str(VPGainRemove) & " pts. (VP) ( Extra VP= " & Str(AreaExtraVP(i)) & ")")
                            End If
                        End If

                    End If
                End If
            Next i
        Else
            ' Without a positive VP total nothing is scored, and none of the later divisions by
            ' TotTotVP happen.
            Return 0
        End If

        Dim enemyhere As Integer

        Dim eHere As Single

        For i = 1 To AreaCount
            If AreaGroup(i) = CurrentAreaGroup Then
                myStr += AreaStrength(i)
                enemyhere += AreaEnemy(i)
            End If
        Next i

        If myStr > 0 Then
            eHere = 1.0F - CSng(CDbl(enemyhere) / myStr)
        Else
            eHere = 0
        End If
        If eHere > 1.0 Then eHere = 1.0
        If eHere < 0.0 Then eHere = 0.0

        VPPrognosis = CInt(350 * CSng(myVP / Math.Max(1, TotTotVP - TotCurVP)) * eHere)

        VPPrognosis = 0

        Dim vpAreaCounter As Integer
        vpAreaCounter = AreaCount

        ' VPPrognosis sums only the map VP at the centers of areas the plan gives to this regime,
        ' whether already held or newly taken. AIVP and extra VP are left out.
        For i = 1 To vpAreaCounter
            If AreaGroup(i) = CurrentAreaGroup Then
                x = AreaCenter(i).x
                y = AreaCenter(i).y

                If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then
                    VPPrognosis += game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP
                End If
            End If
        Next i
        If makelog = True Then AddLog("Our AI has " & Str(VPPrognosis) & " VP prognosed.")

        If Attacker = True Then
            ' RuleVar(266) acts as a threshold only when positive. Reaching it multiplies the
            ' whole gain by STRATEGY_MOVEDIVIDER and marks the plan as decisive, which also blocks
            ' the round-limit penalty below.
            If game.Data.RuleVar(266) > 0 And VPPrognosis >= game.Data.RuleVar(266) Then
                VPGain *= STRATEGY_MOVEDIVIDER 'more than Defender unit val
                victoryreached = True
                If makelog = True Then AddLog("CONSIDERED VICTORY *20")
            End If
        End If

        If Attacker = False Then 'preventing to much loss. thus very low result. still smaller than vp gain
            ' The defender's penalty applies only while there is a single area group, so with
            ' several groups a low prognosis in one of them is not punished here.
            If game.Data.RuleVar(265) > 0 And VPPrognosis <= game.Data.RuleVar(265) And AreaGroupCount = 1 Then
                VPGain -= 2000 'more than Defender unit val
                victoryreached = True
                If makelog = True Then AddLog("CONSIDER LOST. subtracted -2000. ")
            End If
        End If

        ' round is added to the current round so a plan is judged at the round it would finish.
        ' When RuleVar(344)'s limit is passed, an attacker without a decisive result loses 2000. A
        ' defender without a decisive result gets 2000 at once, skipping the area count below.
        If game.Data.Round + round > game.Data.RuleVar(844) And game.Data.RuleVar(844) > 0 Then
            If Attacker = True And victoryreached = False Then
                VPGain -= 2000 'more than Defender unit val
                victoryreached = True
                If makelog = True Then AddLog("CONSIDER LOST DUE TO PAST END OF SCENARIO DURATION. subtracted -2000. ")
            Else
                If Attacker = False And victoryreached = False Then
                    Return 2000
                End If
            End If
        End If

        ' Counts areas, extra areas excluded, whose planned owner differs from the original owner.
        ' Each counted area is worth 1 plus half of AverageVP. Example: 2 areas added with
        ' AverageVP 10 score 2 + CInt(2 * 5) = 12.
        AreasAdded = 0
        AreasLost = 0
        For i = 1 To AreaCount
            If AreaIsExtra(i) = False Then
                If AreaOwner(i) = GetGameDataTurn() And StrOrigAreaOwner(i) <> GetGameDataTurn() Then AreasAdded += 1
                If AreaOwner(i) <> GetGameDataTurn() And StrOrigAreaOwner(i) = GetGameDataTurn() Then AreasLost += 1
            End If
        Next i

        If AreasAdded > 0 Or AreasLost > 0 Then
            AreasAdded += CInt(AreasAdded * (AverageVP / 2))
            AreasLost += CInt(AreasLost * (AverageVP / 2))
            VPGain += AreasAdded
            VPGain -= AreasLost
            If makelog = True Then AddLog("Score for Areas Added " & Str(AreasAdded) & " Score for Areas Lost -" & Str(AreasLost))
        End If

        Return VPGain

    End Function

    ''' <summary>
    ''' Finds the first area, walking back from a unit of the group along the supply came-from
    ''' chain, whose center hex this regime holds. It starts from the unit matching the group's
    ''' historical entry, or else the first unit with that AIGroup. It tries the real supply chain
    ''' first, then the prognosis chain. It returns 0 when nothing is found or any precondition
    ''' fails.
    ''' </summary>
    Function GetClosestAreaThroughSupply(grp As Integer) As Integer
        Dim i As Integer
        Dim UnitDist(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim UnitCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim Areafriend(AreaCount) As Integer

        Dim bestid As Integer = -1

        Dim tunitnr As Integer = -1

        ' A SupplyMatrix with an upper bound below 2 cannot be walked, so the lookup gives up with
        ' 0.
        If SupplyMatrix.GetUpperBound(0) < 2 Then
            Return 0
        End If


        If GroupHis(grp) > -1 Then
            tunitnr = game.HandyFunctionsObj.GetUnitByHistorical(GroupHis(grp))
        Else
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 Then
                    ' Without a historical link, the first non-predefined unit in the group's
                    ' AIGroup stands for the whole group.
                    If game.Data.UnitObj(i).AIGroup = grp Then tunitnr = i : Exit For
                End If
            Next i
        End If

        If tunitnr = -1 Then
            Return 0
        End If
        If game.Data.UnitObj(tunitnr).X < 0 Then
            Return 0
        End If
        Dim hqnr As Integer = game.Data.UnitObj(tunitnr).HQ
        ' A unit without an HQ yields 0 before any walk starts.
        If hqnr = -1 Then
            Return 0
        End If

        Dim temparea As Integer
        Dim tc As Coordinate
        If hqnr > -1 Then
            bestid = -1
            tc.onmap = True
            tc.x = game.Data.UnitObj(tunitnr).X
            tc.y = game.Data.UnitObj(tunitnr).Y
            ' Each step moves to the hex the supply came from. The walk ends at the first
            ' friendly-centered area or when the came-from entry is off map, so it relies on every
            ' chain ending in an off-map entry.
            Do While bestid = -1 And tc.onmap = True
                temparea = AreaMatrixWide(tc.x, tc.y)
                If temparea > 0 Then
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(temparea).x, AreaCenter(temparea).y).Regime) = GetGameDataTurn() Then
                        bestid = temparea
                    End If
                End If
                tc = SupplyMatrixRealCameFrom(tc.x, tc.y)
            Loop

            If bestid = -1 Then
                tc.onmap = True
                tc.x = game.Data.UnitObj(tunitnr).X
                tc.y = game.Data.UnitObj(tunitnr).Y
                Do While bestid = -1 And tc.onmap = True
                    temparea = AreaMatrixWide(tc.x, tc.y)
                    If temparea > 0 Then

                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(temparea).x, AreaCenter(temparea).y).Regime) = GetGameDataTurn() Then
                            bestid = temparea
                        End If
                    End If

                    ' The same walk repeats on the prognosis chain, for units whose real supply
                    ' path crosses no friendly-centered area.
                    tc = SupplyMatrixPrognosisCameFrom(tc.x, tc.y)
                Loop
            End If

        End If
        If bestid = -1 Then bestid = 0


        Return bestid

    End Function

    Function GetStartArea(grp As Integer) As Integer
        Dim hqnr As Integer
        Dim tc As Coordinate

        ' The road-hex variant is requested so that, when possible, the position lies on a road.
        tc = GetAverageCorpsUnitCoord(grp, -1, True)

        Dim tempa As Integer



        If game.Data.Round = 1 Then

            hqnr = GetGroupHQ(grp)
            If hqnr > -1 AndAlso game.Data.UnitObj(hqnr).X > -1 Then
                tempa = AreaMatrixNarrow(game.Data.UnitObj(hqnr).X, game.Data.UnitObj(hqnr).Y)
            End If
        End If

        tempa = 0
        ' The narrow area matrix at the group's position wins when it names an area. Otherwise the
        ' supply walk is tried, and last the wide matrix, which can still give 0.
        If tempa = 0 And AreaMatrixNarrow(tc.x, tc.y) > 0 Then
            tempa = AreaMatrixNarrow(tc.x, tc.y)
        End If

        If tempa = 0 Then
            tempa = GetClosestAreaThroughSupply(grp)
        End If

        If tempa = 0 Then
            tempa = AreaMatrixWide(tc.x, tc.y)
        End If

        Return tempa
    End Function

    ''' <summary>
    ''' Maps a historical area number to the first AI area that records it. Unlike most pickers here
    ''' it returns -1, not 0, when no area matches, so callers must test for -1.
    ''' </summary>
    Function GetHisAreaAsAIArea(hisarea As Integer) As Integer
        Dim i As Integer

        For i = 1 To AreaCount
            If AreaIsHistoricalArea(i) = hisarea Then

                Return i
            End If

        Next i

        Return -1
    End Function


    ''' <summary>
    ''' Totals the VP the AI weighs on the map. An attacker, or any call with OnlyVP, sums hex VP
    ''' plus AIVP unless OnlyVP, over hexes whose wide area is in the current area group, or over
    ''' every hex when CurrentAreaGroup is not positive. A defender instead sums AreaFuzzyVP per
    ''' area from index 0. Extra area VP is added last unless OnlyVP.
    ''' </summary>
    Function GetTotalVPonMap(Optional OnlyVP As Boolean = False) As Integer
        Dim totvp As Integer
        Dim x As Integer
        Dim y As Integer

        If Attacker = True Or OnlyVP = True Then

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If CurrentAreaGroup > 0 Then
                        If AreaMatrixWide(x, y) > 0 Then
                            If AreaGroup(AreaMatrixWide(x, y)) = CurrentAreaGroup Then
                                totvp += game.Data.MapObj(0).HexObj(x, y).VP
                                If OnlyVP = False Then totvp += game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                            End If
                        End If
                    Else
                        totvp += game.Data.MapObj(0).HexObj(x, y).VP
                        If OnlyVP = False Then totvp += game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                    End If
                Next y
            Next x

        Else
            If CurrentAreaGroup > 0 Then
                For x = 0 To AreaCount
                    If AreaGroup(x) = CurrentAreaGroup Then
                        totvp += AreaFuzzyVP(x)
                    End If
                Next x
            Else
                For x = 0 To AreaCount
                    totvp += AreaFuzzyVP(x)
                Next
            End If
        End If
        ' ReDim without Preserve replaces the array with zeros, so when it runs, no extra VP is
        ' added by the loop below.
        If AreaExtraVP.GetUpperBound(0) < AreaCount Then ReDim AreaExtraVP(AreaCount)
        If OnlyVP = False Then
            For x = 0 To AreaCount
                If AreaGroup(x) = CurrentAreaGroup Then
                    totvp += AreaExtraVP(x)
                End If
            Next
        End If
        Return totvp
    End Function
    ''' <summary>
    ''' Computes the same total as GetTotalVPonMap, but counts only hexes, or for a defender area
    ''' centers, that this regime currently holds. Extra VP is also counted only for held centers.
    ''' </summary>
    Function GetStartVPonMap(Optional OnlyVP As Boolean = False) As Integer
        Dim totvp As Integer
        Dim x As Integer
        Dim y As Integer

        If Attacker = True Or OnlyVP = True Then

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                        If CurrentAreaGroup > 0 Then
                            If AreaMatrixWide(x, y) > 0 Then

                                If AreaGroup(AreaMatrixWide(x, y)) = CurrentAreaGroup Then
                                    totvp += game.Data.MapObj(0).HexObj(x, y).VP
                                    If OnlyVP = False Then totvp += game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                                End If
                            End If
                        Else
                            totvp += game.Data.MapObj(0).HexObj(x, y).VP
                            If OnlyVP = False Then totvp += game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If
                Next y
            Next x

        Else
            If CurrentAreaGroup > 0 Then
                For x = 0 To AreaCount
                    If AreaGroup(x) = CurrentAreaGroup Then
                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(x).x, AreaCenter(x).y).Regime) = GetGameDataTurn() Then
                            totvp += AreaFuzzyVP(x)
                        End If
                    End If
                Next x
            Else
                For x = 0 To AreaCount

                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(x).x, AreaCenter(x).y).Regime) = GetGameDataTurn() Then
                        totvp += AreaFuzzyVP(x)
                    End If
                Next
            End If
        End If
        If OnlyVP = False Then

            For x = 0 To AreaCount
                If AreaGroup(x) = CurrentAreaGroup Then
                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(x).x, AreaCenter(x).y).Regime) = GetGameDataTurn() Then
                        totvp += AreaExtraVP(x)
                    End If
                End If
            Next
        End If
        Return totvp
    End Function

    ''' <summary>
    ''' Picks a random area with a held center within 4 steps of area nr, using two passes over the
    ''' same filters. The first pass counts the valid candidates c. Then cid = Int(c * Rnd()) + 1
    ''' lies in 1..c, because Rnd returns values below 1. The second pass returns the cid-th valid
    ''' area. Example: c = 3 and Rnd = 0.5 give cid 2. Both passes must keep identical filters, or
    ''' the drawn position may not exist.
    ''' </summary>
    Function GetRandomFriendlyArea(nr As Integer, Optional not1 As Integer = -1, Optional not2 As Integer = -1, Optional not3 As Integer = -1, Optional not4 As Integer = -1, Optional not5 As Integer = -1, Optional grp As Integer = -1, Optional allowsame As Boolean = False, Optional tAreaGroup As Integer = -1) As Integer
        Dim r As Integer
        Dim c As Integer

        Dim cid As Integer
        Dim valid As Integer

        c = 0 'always starts with 0. if 1, then not a single possibility. bugfix

        For r = 1 To AreaCenter.GetUpperBound(0)

            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime) = GetGameDataTurn() Then
                If tAreaGroup = -1 Or tAreaGroup = AreaGroup(r) Then
                    ' And binds tighter than Or, so this reads as steps below 4, or nr itself when
                    ' allowsame is set. The next line then drops nr unless allowsame is set.
                    If AreaSteps(nr, r) < 4 Or nr = r And allowsame = True Then
                        If nr <> r Or (nr = r And allowsame = True) Then


                            valid = 1
                            If not1 = r Or not2 = r Or not3 = r Or not4 = r Or not5 = r Then
                                valid = 0
                            End If

                            If grp > -1 Then
                                If HisAreaDistance(grp, r) >= 999 Then valid = 0


                                ' When a group is given, nr itself is accepted again even if it
                                ' was excluded by the not-list or by distance. This can only
                                ' happen when allowsame let it through.
                                If nr = r Then valid = 1
                            End If
                            If valid = 1 Then c += 1


                        End If
                    End If
                End If
            End If
        Next r

        ' With no valid candidate the result is 0, which callers must treat as no pick.
        If c > 0 Then
            cid = Int(c * Rnd()) + 1
            c = 0
            For r = 1 To AreaCenter.GetUpperBound(0)
                If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime) = GetGameDataTurn() Then
                    If tAreaGroup = -1 Or tAreaGroup = AreaGroup(r) Then
                        If AreaSteps(nr, r) < 4 Or nr = r And allowsame = True Then
                            If nr <> r Or (nr = r And allowsame = True) Then
                                valid = 1
                                If not1 = r Or not2 = r Or not3 = r Or not4 = r Or not5 = r Then
                                    valid = 0
                                End If

                                If grp > -1 Then
                                    If HisAreaDistance(grp, r) >= 999 Then valid = 0

                                    If nr = r Then valid = 1
                                End If

                                If valid = 1 Then
                                    c += 1
                                    If c = cid Then Return r
                                End If
                            End If
                        End If
                    End If
                End If
            Next r
            Return 0
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Builds, for every area, the list of supply-border neighbours in tareagroup (-1 means any
    ''' group) that a random move may pick. It skips neighbours whose center regime is asleep and
    ''' not hostile to this regime, and neighbours neutral toward the regime holding the area's own
    ''' center. The ReDims clear earlier lists, and a count of -1 marks an area with no entries.
    ''' </summary>
    Sub SetRandomAreaNeighbour_new(tareagroup As Integer)


        ReDim RandomAreaNeighbourCount(AreaCount)
        ReDim RandomAreaNeighbour(AreaCount, AreaCount)

        Dim areanr As Integer

        For areanr = 1 To AreaCount
            RandomAreaNeighbourCount(areanr) = -1
            Dim b As Integer
            Dim bb As Integer


            For b = 0 To AreaSupplyBorderCount(areanr)

                If b = -1 Then
                    bb = areanr
                Else
                    bb = AreaSupplyBorder(areanr, b)
                End If

                If bb > 0 Then
                    If tareagroup = -1 Or tareagroup = AreaGroup(bb) Then
                        ' AndAlso stops evaluation when the center has no regime, so RegimeObj is
                        ' never indexed with -1.
                        If game.Data.MapObj(0).HexObj(AreaCenter(bb).x, AreaCenter(bb).y).Regime > -1 AndAlso game.Data.RegimeObj(game.Data.MapObj(0).HexObj(AreaCenter(bb).x, AreaCenter(bb).y).Regime).Sleep = True AndAlso game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(bb).x, AreaCenter(bb).y).Regime) = False Then
                        Else
                            If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(areanr).x, AreaCenter(areanr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(bb).x, AreaCenter(bb).y).Regime)) = True Then
                            Else
                                RandomAreaNeighbourCount(areanr) += 1
                                RandomAreaNeighbour(areanr, RandomAreaNeighbourCount(areanr)) = bb
                            End If
                        End If

                    End If

                End If
            Next b

        Next areanr


    End Sub

    ''' <summary>
    ''' Picks a random entry from the neighbour list SetRandomAreaNeighbour_new stored for area nr.
    ''' It applies the not-list, the group's HisAreaDistance limit and the bridge rule while
    ''' counting. It returns 0 when the list is empty or the drawn position is not reached.
    ''' </summary>
    Function GetRandomAreaNeighbourFromPreSet_new(nr As Integer, Optional not1 As Integer = -1, Optional not2 As Integer = -1, Optional not3 As Integer = -1, Optional not4 As Integer = -1, Optional not5 As Integer = -1, Optional grp As Integer = -1, Optional allowsame As Boolean = False, Optional tAreaGroup As Integer = -1) As Integer
        Dim r As Integer

        If RandomAreaNeighbourCount(nr) > -1 Then
            Dim cid As Integer

            Dim rr As Integer

            ' cid is drawn over the unfiltered list size, from 1 to the number of entries. When the
            ' filters below remove entries, fewer positions exist and 0 can come back.
            cid = CInt(Int((RandomAreaNeighbourCount(nr) + 1) * Rnd())) + 1

            rr = 0
            Dim areanr As Integer
            For r = 0 To RandomAreaNeighbourCount(nr)
                areanr = RandomAreaNeighbour(nr, r)
                If areanr > 0 Then
                    Dim bb As Integer

                    bb = 1

                    If not1 = areanr Or not2 = areanr Or not3 = areanr Or not4 = areanr Or not5 = areanr Then
                        bb = 0
                    End If

                    If grp > -1 Then
                        If HisAreaDistance(grp, areanr) >= 999 Then bb = 0
                        If CorpsEngineer(grp) = False Then 'engineers can build bridge, but only for present turn. so Only other normal unit can do this.
                            ' A zero AreaBorderNoBridge entry between nr and the candidate rejects
                            ' it for groups that are not engineers.
                            If AreaBorderNoBridge(nr, areanr) = 0 Then bb = 0
                        End If
                        ' The source area itself stays valid for a group even if the filters above
                        ' rejected it.
                        If nr = areanr Then bb = 1
                    End If

                    If bb = 1 Then
                        rr += 1
                        If rr = cid Then
                            Return areanr

                        End If
                    End If
                End If
            Next r
            Return 0
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Uses the same two-pass draw as GetRandomFriendlyArea over areas whose AreaBroadBorder value
    ''' with nr lies between 1 and 98, regardless of who holds them. It skips areas whose center
    ''' regime is asleep and not hostile, and those neutral toward the regime at nr's center. Only
    ''' the not-list filters further; as with the other pickers, 0 means no candidate.
    ''' </summary>
    Function GetRandomAreaNeighbour_broad(nr As Integer, Optional not1 As Integer = -1, Optional not2 As Integer = -1, Optional not3 As Integer = -1, Optional not4 As Integer = -1, Optional not5 As Integer = -1, Optional grp As Integer = -1, Optional allowsame As Boolean = False, Optional tAreaGroup As Integer = -1) As Integer
        Dim r As Integer
        Dim c As Integer

        Dim cid As Integer
        Dim valid As Integer

        c = 0 'always starts with 0. if 1, then not a single possibility. bugfix

        For r = 1 To AreaCenter.GetUpperBound(0)

            If tAreaGroup = -1 Or tAreaGroup = AreaGroup(r) Then
                ' As in GetRandomFriendlyArea, And binds tighter than Or, so nr passes here only
                ' when allowsame is set.
                If AreaBroadBorder(nr, r) > 0 And AreaBroadBorder(nr, r) < 99 Or nr = r And allowsame = True Then
                    If nr <> r Or (nr = r And allowsame = True) Then
                        If (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime) = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime) = False) Then
                        Else
                            If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime)) = True Then
                            Else


                                valid = 1
                                If not1 = r Or not2 = r Or not3 = r Or not4 = r Or not5 = r Then
                                    valid = 0
                                End If
                                If valid = 1 Then c += 1

                            End If
                        End If
                    End If
                End If
            End If
        Next r

        If c > 0 Then
            ' Rnd stays below 1, so cid falls in 1..c and the second pass always reaches it when
            ' its filters match the first pass.
            cid = Int(c * Rnd()) + 1
            c = 0
            For r = 1 To AreaCenter.GetUpperBound(0)
                If tAreaGroup = -1 Or tAreaGroup = AreaGroup(r) Then
                    If AreaBroadBorder(nr, r) > 0 And AreaBroadBorder(nr, r) < 99 Or nr = r And allowsame = True Then
                        If nr <> r Or (nr = r And allowsame = True) Then
                            If (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime) = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime) = False) Then
                            Else
                                If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime)) = True Then
                                Else
                                    valid = 1
                                    If not1 = r Or not2 = r Or not3 = r Or not4 = r Or not5 = r Then
                                        valid = 0
                                    End If

                                    If valid = 1 Then
                                        c += 1
                                        If c = cid Then Return r
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next r
            Return 0
        Else
            Return 0
        End If

    End Function


End Class
