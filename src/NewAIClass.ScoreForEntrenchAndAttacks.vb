' Scores a candidate plan for the operational group whose HQ comes from GetGroupHQ(OpGroup), using
' three parts: hex occupation, entrenchment and attacks. GetScoreForHexOccupationAndHQ2 clears the
' shared per-hex matrices (HexOccupyMatrix, ptemp, ptemp2, TempOwner). It then runs setmove, hq,
' enemydistance and movemarkers in that order, passing one running score through each step.
' GetScoreForEntrench walks the units in MoveMatrixUnit, adds predicted entrenchment gain and
' subtracts a stacking penalty. GetScoreForAttacks clears every unit's attack flags and scores
' each distinct target hex from the air, artillery and normal marker lists; attack and containment
' scoring set TempAttacked, which GetScoreForEntrench reads, so the entrench score depends on
' whether attacks were scored first.
Partial Public Class NewAIClass


    ''' <summary>
    ''' Adds a marker bonus to pts and returns the new total. The HQ's AIAttackStyle picks one of
    ''' two exclusive branches: style 1 scores only entrenchment markers (Weight 3), and any other
    ''' style scores only move markers (Weight 2). Both take the square root of the marker's Data5,
    ''' so Data5 400 adds 20.
    ''' </summary>
    Function getscoreforhexoccupation_movemarkers(ByVal pts As Integer, ByVal makelog As Boolean) As Integer
        'check for move target markers
        Dim j As Integer
        Dim i As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim e As Integer
        Dim m As Integer
        Dim hq As Integer
        Dim tp As Coordinate
        Dim pp As Integer

        Dim tstr() As String

        hq = GetGroupHQ(OpGroup)

        'move targets
        If game.Data.UnitObj(hq).AIAttackStyle <> 1 Then ' not for narrow AI
            For i = 0 To MarkerList.Counter
                If MarkerList.Weight(i) = 2 Then 'move marker
                    tp.x = MarkerList.Data1(i)
                    tp.y = MarkerList.Data2(i)
                    ' A move marker counts only if the hex's owner regime differs from the current
                    ' turn and HexOccupyMatrix is positive there; that matrix is reset and
                    ' refilled earlier in GetScoreForHexOccupationAndHQ2.
                    If GetRegime(game.Data.MapObj(0).HexObj(tp.x, tp.y).Regime) <> GetGameDataTurn() AndAlso HexOccupyMatrix(tp.x, tp.y) > 0 Then  'OUTHOSTILE!!!
                        ' Assigning the Double from Math.Sqrt to an Integer rounds it, so Data5 50
                        ' gives 7.07, stored as 7.
                        pp = Math.Sqrt(MarkerList.Data5(i))
                        ' If RuleVar(266) is set and our regime VP plus this hex's VP would pass
                        ' it, the hex gets a large boost: pp 7 becomes (7 + 200) * 10 = 2070.
                        If game.Data.RuleVar(266) > 0 _
                        AndAlso (game.HandyFunctionsObj.GetRegimeVP(GetGameDataTurn()) + game.Data.MapObj(0).HexObj(tp.x, tp.y).VP > game.Data.RuleVar(266)) Then
                            pp += 200
                            pp = pp * 10
                        End If

                        If game.Data.RuleVar(359) > 0 Then
                            ' RuleVar(359) is a percentage scale, applied after the VP boost: with
                            ' 150, 2070 becomes 3105.
                            pp = pp * game.Data.RuleVar(359) / 100
                        End If
                        pts += pp
                        ' The log shows the raw Data5, not the scaled pp that was added.
                        If makelog = True Then AddLog("(" & Str(tp.x) & "," & Str(tp.y) & ") = " & Str(MarkerList.Data5(i)) & " pts")
                    End If
                End If
            Next i
        End If

        ' ptemp is reused below as a per-hex "already scored" flag, so it must start at zero here.
        For b = 0 To game.Data.MapObj(0).MapWidth
            For c = 0 To game.Data.MapHeight
                ptemp(b, c) = 0
            Next c
        Next b

        'entrenchment targets
        If game.Data.UnitObj(hq).AIAttackStyle = 1 Then ' for narrow AI
            For i = 0 To MarkerList.Counter
                If MarkerList.Weight(i) = 3 Then 'movetarget marker entrenchment!
                    tp.x = MarkerList.Data1(i)
                    tp.y = MarkerList.Data2(i)
                    'search for unit here!
                    If ptemp(tp.x, tp.y) = 0 Then
                        For e = 1 To MoveMatrixCounter
                            m = MoveMatrixUnit(e)
                            ' A unit matches when its planned position (TempX, TempY) is the
                            ' marker hex; once ptemp is set, later units on the same hex no longer
                            ' match.
                            If ptemp(tp.x, tp.y) = 0 AndAlso (game.Data.UnitObj(m).TempX = tp.x And game.Data.UnitObj(m).TempY = tp.y) Then
                                pp = Math.Sqrt(MarkerList.Data5(i))
                                If game.Data.RuleVar(360) > 0 Then
                                    ' RuleVar(360) scales entrenchment-marker points as a
                                    ' percentage, e.g. 50 halves them.
                                    pp = pp * game.Data.RuleVar(360) / 100
                                End If
                                pts += pp
                                ptemp(tp.x, tp.y) = 1
                                If makelog = True Then AddLog("(" & Str(tp.x) & "," & Str(tp.y) & ") = " & Str(MarkerList.Data5(i)) & " SQRT")
                            End If
                        Next e
                    End If
                End If
            Next i
        End If

        Return pts
    End Function


    ''' <summary>
    ''' Builds the occupation score from zero. It grows HexOccupyMatrix if it is smaller than the
    ''' map, resets the per-hex working matrices, then passes pts through four helpers in a fixed
    ''' order.
    ''' </summary>
    Function GetScoreForHexOccupationAndHQ2(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer

        ' ReDim without Preserve discards contents, which is harmless because the loop below
        ' zeroes every cell. Only HexOccupyMatrix is resized here, so ptemp, ptemp2 and TempOwner
        ' must already cover the map.
        If UBound(HexOccupyMatrix, 1) < game.Data.MapObj(0).MapWidth Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ElseIf UBound(HexOccupyMatrix, 2) < game.Data.MapObj(0).MapHeight Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If

        Dim pts As Integer
        Dim orighexscore As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim j As Integer
        Dim hq As Integer

        pts = 0

        hq = GetGroupHQ(OpGroup)

        'initialize
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                HexOccupyMatrix(x, y) = 0
                ptemp(x, y) = 0
                ptemp2(x, y) = 0
                ' TempOwner starts as the real hex owner. GetScoreForAttack can later overwrite it
                ' with the current turn when a prognosed attack would take the hex.
                TempOwner(x, y) = game.Data.MapObj(0).HexObj(x, y).Regime
            Next y
        Next x

        ' setmove runs before the scoring helpers, and each helper takes the running pts and
        ' returns it increased.
        getscoreforhexoccupation_setmove()

        pts = getscoreforhexoccupation_hq(pts, makelog)

        pts = getscoreforhexoccupation_enemydistance(pts, makelog)

        pts = getscoreforhexoccupation_movemarkers(pts, makelog)

        Return pts
    End Function


    ''' <summary>
    ''' Returns the total entrenchment gain, minus stacking penalties, for units 1 to
    ''' MoveMatrixCounter of MoveMatrixUnit. Only TempCategory 1 or 2 units earn entrenchment, but
    ''' every listed unit can take a stacking penalty.
    ''' </summary>
    Function GetScoreForEntrench(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim j As Integer
        Dim b As Integer
        Dim c As Integer
        Dim e As Integer
        Dim m As Integer
        Dim ptennow As Integer
        Dim ptsdivider As Integer
        Dim x2 As Integer
        Dim y2 As Integer
        Dim dist As Integer
        Dim startx As Integer
        Dim starty As Integer

        ' ptemp2 becomes the running entrenchment gain per start hex, so it must be zeroed before
        ' the unit loop.
        If UBound(HexOccupyMatrix, 1) < game.Data.MapObj(0).MapWidth Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If
        For b = 0 To game.Data.MapObj(0).MapWidth
            For c = 0 To game.Data.MapObj(0).MapHeight
                HexOccupyMatrix(b, c) = 0
                ptemp(b, c) = 0
                ptemp2(b, c) = 0
            Next c
        Next b

        Dim avnow As Integer
        Dim avnow2 As Integer
        Dim averagedef As Integer
        Dim averageatt As Integer

        Dim hq As Integer

        hq = GetGroupHQ(OpGroup)

        Dim entrenchtotal As Integer
        entrenchtotal = 0


        avnow = GetAverageEnemyUnitPowerPointsAbsolute()
        ' avnow2 is the divisor that scales each unit's points by its power relative to the
        ' average unit.
        avnow2 = GetAverageUnitPowerPointsAbsolute()

        For i = 1 To MoveMatrixCounter
            j = i
            If j > -1 Then
                m = MoveMatrixUnit(j)
                startx = game.Data.UnitObj(m).TempX
                starty = game.Data.UnitObj(m).TempY
                ' A TempX of -1 makes the unit's current X/Y serve as the start hex.
                If startx = -1 Then
                    startx = game.Data.UnitObj(m).X
                    starty = game.Data.UnitObj(m).Y
                End If
                If game.Data.UnitObj(m).TempCategory = 1 Or game.Data.UnitObj(m).TempCategory = 2 Then
                    x2 = game.Data.UnitObj(m).X
                    y2 = game.Data.UnitObj(m).Y

                    ' If the current position equals the planned one, the unit stays put and is
                    ' predicted with the True argument, unless it also attacks; moving or
                    ' attacking units use False.
                    If x2 = startx And y2 = starty Then 'unit not moving, can entrench this turn!
                        ptennow = game.HandyFunctionsObj.GetAverageEntrenchPredict(m, True)
                        If game.Data.UnitObj(m).TempAttacked = True Then 'unit attacked, can get less entrenchment
                            ptennow = game.HandyFunctionsObj.GetAverageEntrenchPredict(m, False)
                        End If
                    Else
                        ptennow = game.HandyFunctionsObj.GetAverageEntrenchPredict(m, False)
                    End If

                    If GetAverageUnitPowerPointsAbsolute() > 0 Then
                        ' Scales by relative power: a unit with 300 power points against an
                        ' average of 150 doubles its predicted entrenchment.
                        ptennow = ptennow * (game.HandyFunctionsObj.GetPowerPtsAbsolute(m, False, True) / avnow2)
                    End If

                    ' Subtracting the current entrenchment leaves only the gain, which can be zero
                    ' or negative.
                    ptennow = ptennow - game.HandyFunctionsObj.GetAverageEntrench(m)

                    ' Hexes with tArea 2 or 6 keep the full gain. Elsewhere the gain is divided by
                    ' twice DistToTArea (distance 3 divides by 6), and a distance of 0 or less
                    ' zeroes it.
                    If tArea(startx, starty) = 2 Or tArea(startx, starty) = 6 Then 'primary target hex
                    Else 'number must fall!
                        If DistToTArea(startx, starty) > 0 Then
                            ptennow = ptennow / (2 * DistToTArea(startx, starty))
                        Else
                            ptennow = 0
                        End If
                    End If

                    If ptennow > 0 Then
                        ' Soft cap of 200 per hex. Any part above 200 is reduced to its 0.75
                        ' power. Example: ptemp2 150, ptennow 100 gives b 50, and the other 50
                        ' becomes 50^0.75 ≈ 19, so ptennow is 69. If the hex already holds 200 or
                        ' more, 100 becomes 100^0.75 ≈ 32.
                        If ptemp2(startx, starty) + ptennow > 200 Then
                            If ptemp2(startx, starty) < 200 Then
                                b = 200 - ptemp2(startx, starty)
                                ptennow = b + CInt(Math.Sqrt((Math.Max(0, (ptennow - b))) ^ 1.5))
                            Else
                                ptennow = Math.Sqrt(ptennow) ^ 1.5
                            End If
                        End If
                        ' Adding to ptemp2 makes later units on the same hex hit the cap sooner.
                        ptemp2(startx, starty) = ptemp2(startx, starty) + ptennow
                    End If

                    ' For AIAttackStyle 3 the gain is scaled by RuleVar(377)%, or 10% if unset. It
                    ' is then reduced further when CounterAttackPossible is under 100: ptennow 40
                    ' with CounterAttackPossible 50 becomes 10 + 30 * 0.5 = 25.
                    If game.Data.UnitObj(hq).AIAttackStyle = 3 Then 'for strategy cowardly
                        If game.Data.RuleVar(377) > 0 Then
                            ptennow = ptennow * game.Data.RuleVar(377) / 100
                        Else
                            ptennow = ptennow * (1 / 10)
                        End If
                        If Me.CounterAttackPossible(startx, starty) < 100 Then
                            ptennow = CInt(ptennow * (1 / 4)) + CInt(ptennow * (3 / 4) * (Me.CounterAttackPossible(startx, starty) / 100))
                        End If
                    Else
                        ' For other styles the gain is scaled by RuleVar(378)%, or halved if that
                        ' is unset.
                        If game.Data.RuleVar(378) > 0 Then
                            ptennow = ptennow * game.Data.RuleVar(378) / 100
                        Else
                            ptennow = ptennow * (5 / 10)
                        End If
                    End If

                    ' TempEncircled 1 cuts the gain to an eighth, and 2 removes it.
                    If game.Data.UnitObj(m).TempEncircled = 1 Then
                        ptennow = ptennow / 8
                    End If
                    If game.Data.UnitObj(m).TempEncircled = 2 Then
                        ptennow = 0
                    End If

                    If makelog = True Then Me.AddLog("<" & game.Data.UnitObj(m).Name & "> get " & Str(ptennow) & " for entrenchment")
                    entrenchtotal = entrenchtotal + ptennow
                End If


                ' This check sits outside the category test, so every listed unit is checked for
                ' stacking at its start hex.
                e = game.HandyFunctionsObj.GetHexStackPtsPrognosed(startx, starty, game.Data.Turn)
                ' The penalty is the excess of prognosed stack points over RuleVar(30) * 1.33.
                ' Example: RuleVar(30) 100 and stack 183 give excess 50; an average-power unit
                ' then takes 50 / 5 = 10.
                If e > game.Data.RuleVar(30) * 1.33 Then
                    ptennow = e - game.Data.RuleVar(30) * 1.33
                    If avnow2 > 0 Then
                        ptennow = ptennow * (game.HandyFunctionsObj.GetPowerPtsAbsolute(m, False, True) / avnow2)
                    End If
                    ptennow = ptennow / 5
                    If ptennow > 0 Then
                        ' The penalty applies only when the unit's planned position equals its
                        ' final position.
                        If game.Data.UnitObj(m).TempX = game.Data.UnitObj(m).FinalX And game.Data.UnitObj(m).TempY = game.Data.UnitObj(m).FinalY Then
                            If game.Data.RuleVar(379) > 0 Then
                                ' RuleVar(379) scales the stacking penalty as a percentage.
                                ptennow = ptennow * game.Data.RuleVar(379) / 100
                            End If
                            If makelog = True Then Me.AddLog("PENALTY <" & game.Data.UnitObj(m).Name & "> get " & Str(ptennow) & " for stacking")
                            entrenchtotal = entrenchtotal - ptennow
                        End If
                    End If
                End If

            End If
        Next i

        GetScoreForEntrench = entrenchtotal

    End Function

    ''' <summary>
    ''' Sums attack scores over three marker lists: air, artillery and normal. Each list is scored
    ''' with its own scorer, and ptemp3 makes each target hex count once per list. The Prognosis
    ''' flag is passed through to every scorer.
    ''' </summary>
    Function GetScoreForAttacks(ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer

            Dim j As Integer
            Dim b As Integer
            Dim c As Integer
            Dim e As Integer
            Dim totalpts As Integer
            Dim m As Integer
            Dim pts As Integer
            Dim mpts As Integer
            Dim p As Coordinate

            ' Resets TempArtDam and TempAttacked for every unit, because the scorers below set
            ' TempAttacked again for the units they use.
            For j = 0 To game.Data.UnitCounter
                game.Data.UnitObj(j).TempArtDam = 0
                game.Data.UnitObj(j).TempAttacked = False
            Next j

            For b = 0 To game.Data.MapObj(0).MapWidth
                For c = 0 To game.Data.MapObj(0).MapHeight
                    ptemp3(b, c) = 0
                Next c
            Next b

            'search air attack markers
            For j = 0 To AirMarkerList.Counter
                If AirMarkerList.Weight(j) = 1 Then
                    p.x = AirMarkerList.Data3(j)
                    p.y = AirMarkerList.Data4(j)
                    ' Air markers with a negative target coordinate are skipped.
                    If p.x > -1 And p.y > -1 Then
                        If ptemp3(p.x, p.y) = 0 Then
                            ptemp3(p.x, p.y) = 1
                            pts = GetScoreForAirAttack(p.x, p.y, Prognosis, MakeLog)
                            ' Data5 works as a percentage weight: a score of 80 with Data5 50 adds
                            ' 40.
                            pts = pts * (AirMarkerList.Data5(j) / 100)
                            If pts > 0 Then
                                If MakeLog = True Then Me.AddLog("After score modifcation air= " & Str(pts))
                            End If
                            totalpts = totalpts + pts
                        End If
                    End If
                End If
            Next j


            ' ptemp3 is cleared between lists, so one hex can be scored once by air, once by
            ' artillery and once by normal attack.
            For b = 0 To game.Data.MapObj(0).MapWidth
                For c = 0 To game.Data.MapObj(0).MapHeight
                    ptemp3(b, c) = 0
                Next c
            Next b
            'search artillery attack markers
            For j = 0 To ArtMarkerList.Counter
                If ArtMarkerList.Weight(j) = 1 Then
                    p.x = ArtMarkerList.Data3(j)
                    p.y = ArtMarkerList.Data4(j)
                    If ptemp3(p.x, p.y) = 0 Then
                        ptemp3(p.x, p.y) = 1
                        pts = GetScoreForArtAttack(p.x, p.y, Prognosis, MakeLog)
                        pts = pts * (ArtMarkerList.Data5(j) / 100)
                        If pts > 0 And MakeLog = True Then Me.AddLog("After score modifcation art= " & Str(pts))
                        totalpts = totalpts + pts
                    End If
                End If
            Next j

            For b = 0 To game.Data.MapObj(0).MapWidth
                For c = 0 To game.Data.MapObj(0).MapHeight
                    ptemp3(b, c) = 0
                Next c
            Next b
            'search normal attack markers
            For j = 0 To MarkerList.Counter
                ' Normal attack markers also need a positive Data5 weight.
                If MarkerList.Weight(j) = 1 AndAlso MarkerList.Data5(j) > 0 Then
                    p.x = MarkerList.Data3(j)
                    p.y = MarkerList.Data4(j)
                    If ptemp3(p.x, p.y) = 0 Then
                        ptemp3(p.x, p.y) = 1
                        pts = GetScoreForAttack(p.x, p.y, Prognosis, MakeLog)
                        ' If a real attack scores 0, but enemy supply at the hex is above
                        ' RuleVar(3) and average supply consumption is over 90, the containment
                        ' score is used instead, and every unit in game.EditObj.TempUnitList is
                        ' flagged as attacking.
                        If pts = 0 And Me.SupplyMatrixEnemyReal(p.x, p.y) > game.Data.RuleVar(3) And GetAverageSupplyConsume(p.x, p.y) > 90 Then
                            pts = GetScoreForContainment(p.x, p.y, MakeLog)
                            For e = 0 To game.EditObj.TempUnitList.counter
                                game.Data.UnitObj(game.EditObj.TempUnitList.unr(e)).TempAttacked = True
                            Next e
                        End If
                        If pts > 0 Then
                            ' The marker weight is compressed above 300 (400 becomes 310), raised
                            ' to at least 30, and given 75 extra when AreaMatrixNarrow marks an
                            ' extra area.
                            mpts = MarkerList.Data5(j)
                            If mpts > 300 Then
                                mpts = 300 + CInt(Math.Sqrt(mpts - 300))
                            End If
                            If mpts < 30 Then
                                mpts = 30
                            End If
                            If Me.AreaMatrixNarrow(p.x, p.y) > 0 AndAlso AreaIsExtra(AreaMatrixNarrow(p.x, p.y)) = True Then
                                mpts = mpts + 75
                            End If

                            ' The weight scales the score and also adds half of itself: pts 60
                            ' with mpts 100 becomes 60 + 50 = 110.
                            pts = CInt(pts * (mpts / 100)) + CInt(mpts / 2)

                            If pts > 0 And MakeLog = True Then Me.AddLog("After score modifcation norm= " & Str(pts))
                            totalpts = totalpts + pts
                        End If
                    End If
                End If

            Next j

            Return totalpts

    End Function


    ''' <summary>
    ''' Scores a hypothetical containing attack from 0 to 50. It gives 50 when attack power at least
    ''' equals defence, scales down proportionally below that, and gives 0 if either side is zero.
    ''' </summary>
    Function GetScoreForContainment(ByVal ix As Integer, ByVal iy As Integer, ByVal makelog As Boolean) As Integer
        Dim cg As Integer
        Dim averagedef As Integer
        Dim averageatt As Integer
        Dim giv As Integer

        giv = 0
        averageatt = GetPrognosedLandAttackPowerPointsOn(ix, iy, 0, True, True)
        averagedef = GetCurrentDefendingPowerPointsOn(ix, iy, 0, True, False)
        cg = GetGroupHQ(OpGroup)

        If averageatt > 0 And averagedef > 0 Then
            ' Example: attack 30 against defence 60 gives min(1, 0.5) * 50 = 25.
            giv = Math.Min(1, (averageatt / averagedef)) * 50
            If makelog = True Then
                Me.AddLog("Containment on Hex <" & Str(ix) & "," & Str(iy) & ">, Att= " & Str(averageatt) & ", Def= " & Str(averagedef) & _
                ". Gave points for hypothetical attack = " & Str(giv))
            End If
        End If
        GetScoreForContainment = giv
    End Function

    ''' <summary>
    ''' Scores a land attack on a hex. It returns 0 without attackers, a flat 100 for an empty
    ''' undefended hex, and otherwise a ratio-based score scaled by many modifiers. If that score
    ''' misses the minimum it returns 0. Successful scoring flags the units in TempUnitList as
    ''' attacking and, in prognosis, may mark the hex conquered in TempOwner.
    ''' </summary>
    Function GetScoreForAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim picknumber3 As Integer
        Dim picknumber5 As Integer
        Dim pts As Integer
        Dim s2 As Integer
        Dim ptsdf As Integer
        Dim unix As Integer
        Dim DefenderPointsHex As Integer
        Dim defdampercent As Integer
        Dim MinAttackRatio As Single
        Dim MinAttackRatio2 As Single
        Dim pts2 As Integer
        Dim ptesig As Integer
        Dim inp As Integer
        Dim depth As Integer
        Dim currentdepth As String
        Dim pwdiff As Integer
        Dim minattack As Integer
        Dim minattack2 As Integer
        Dim bonusminattack As Integer
        Dim bonusdivider As Integer
        Dim tst As Integer
        Dim DefenderStack As Integer
        Dim AttackerPointsHex As Integer
        Dim hq As Integer
        Dim BigUnits As Integer
        Dim BigCategory As Integer
        Dim z As Integer
        Dim s As Integer
        Dim v As Integer
        Dim nativedefpts As Integer
        Dim dd As Integer
        Dim p As Coordinate
        Dim AttackerStack As Coordinate

        DefenderPointsHex = 0
        pts = 0
        ptsdf = 0

        'find #1 pick the hq
        hq = GetGroupHQ(OpGroup)

        'find attacker value:
        If Prognosis = True Then
            ' Prognosis chooses predicted attacker figures; otherwise the real current figures are
            ' used.
            AttackerPointsHex = GetPrognosedLandAttackPowerPointsOn(ix, iy, True, False, False)
            AttackerStack = GetPrognosedLandAttackStackOn(ix, iy, True, False, False)
            BigUnits = GetPrognosedLandAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            AttackerPointsHex = GetRealLandAttackPowerPointsOn(ix, iy, True)
            AttackerStack = GetRealLandAttackStackOn(ix, iy, True)
            BigUnits = GetRealLandAttackPowerPointsOn(ix, iy, True)
        End If


        'find defender value:
        DefenderPointsHex = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)
        nativedefpts = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, True, False)
        DefenderStack = GetCurrentDefendingStackOn(ix, iy, Prognosis, False)

        ' The early return keeps a zero attacker from reaching the ratio below.
        If AttackerPointsHex = 0 Then
            Return 0
        End If

        ' Attacks into an extra area get 1.5 times the attacker points.
        If Me.AreaMatrixNarrow(ix, iy) > 0 AndAlso AreaIsExtra(AreaMatrixNarrow(ix, iy)) = True Then
            AttackerPointsHex = AttackerPointsHex * (3 / 2)
        End If

        ' When Attacker is set, prior damage above 100% raises attacker points: 150% multiplies
        ' them by 1.5.
        If Attacker = True Then
            defdampercent = GetCurrentDefendingPowerPointstempdampercent(ix, iy, True)
            If defdampercent > 100 Then
                AttackerPointsHex = AttackerPointsHex * (defdampercent / 100)
            End If
        End If

        ' A hex with no defence points and no units is simply moved into and always scores 100.
        If DefenderPointsHex = 0 And game.Data.MapObj(0).HexObj(ix, iy).UnitCounter = -1 Then
            'no defenders at the location, just move in...
            If MakeLog = True Then Me.AddLog("Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttackerPointsHex) & ", Defender =" & Str(DefenderPointsHex))
            If MakeLog = True Then AddLog("No Defenders. Attack gives 100 pts.")
            Return 100
        End If


        ' ReDim Preserve grows CorpsTopRatio to GroupCounter while keeping existing values, so
        ' reading it by OpGroup works when OpGroup does not exceed GroupCounter.
        ReDim Preserve Me.CorpsTopRatio(Me.GroupCounter)
        If Attacker = True AndAlso Me.CorpsTopRatio(OpGroup) > 1 Then
            ' A high CorpsTopRatio lowers effective defence, but never below the larger of two
            ' values: the average with native defence, and defence / sqrt(ratio). Defence 100,
            ' native 60, ratio 4 gives max(80, 50) = 80.
            DefenderPointsHex = Math.Max((DefenderPointsHex + nativedefpts) / 2, DefenderPointsHex / Math.Sqrt(Me.CorpsTopRatio(OpGroup)))
        End If


        ' Ratios above 1.5 grow only by their square root: 3.5 becomes 1.5 + sqrt(2) ≈ 2.91, so
        ' pts = Int(58.2) = 58.
        MinAttackRatio = AttackerPointsHex / DefenderPointsHex
        If MinAttackRatio > 1.5 Then
            MinAttackRatio = 1.5 + CSng(Math.Sqrt(MinAttackRatio - 1.5))
        End If
        ' The cap holds pts at 160 or below. A zero defence with units present gives an infinite
        ' ratio, which this cap also turns into 160.
        If MinAttackRatio > 8 Then
            MinAttackRatio = 8
        End If

        pts = Int(MinAttackRatio * 20)


        ' pts2 uses the same shape with its knee at 2.5 and is used only for the conquest check in
        ' prognosis.
        MinAttackRatio2 = BigUnits / DefenderPointsHex
        If MinAttackRatio2 > 2.5 Then
            MinAttackRatio2 = 2.5 + Math.Sqrt(MinAttackRatio2 - 2.5)
        End If
        If MinAttackRatio2 > 8 Then
            MinAttackRatio2 = 8
        End If

        pts2 = Int(MinAttackRatio2 * 20)


        minattack = Me.ATTACK_MINIMUM_ACTUAL_ATTACK
        minattack2 = GetGroupHQ(OpGroup)
        If game.Data.UnitObj(minattack2).AIAttackStyle = 1 Then 'narrowAI
            minattack = ATTACK_MINIMUM_ACTUAL_ATTACK 'gameExtraVar1
        End If
        If game.Data.UnitObj(minattack2).AIAttackStyle = 3 Then 'cowardly
            minattack = ATTACK_MINIMUM_ACTUAL_ATTACK 'gameExtraVar1
        End If

        ' When Attacker is set, pts rises by 20%, 40% or 60% as GetPercentTempUnits passes 20, 40
        ' or 60.
        If Attacker = True Then
            If Me.GetPercentTempUnits() > 60 Then
                pts = pts * 1.6
            ElseIf Me.GetPercentTempUnits() > 40 Then
                pts = pts * 1.4
            ElseIf Me.GetPercentTempUnits() > 20 Then
                pts = pts * 1.2
            End If
        End If

        If Attacker = True AndAlso Me.CorpsTopRatio(OpGroup) > 1 Then
            ' A high CorpsTopRatio lowers the minimum by sqrt of the ratio capped at 9: ratio 4
            ' halves it, and ratio 9 or more divides it by 3.
            minattack = minattack / Math.Sqrt(Math.Min(9, Me.CorpsTopRatio(OpGroup)))
        End If

        ' Low supply lowers the bar further: at 30% supply the threshold is 0.4 * minattack, and
        ' supply above 75% never raises it.
        If pts >= Math.Min(minattack, CInt(minattack * (Me.AverageSupplyPercentage / 75))) Then
            If Attacker = True Then
                ' The two checks in each tier run one after the other, so a score that crosses the
                ' minimum after the first multiply also gets the second. With a minimum of 40 and
                ' ratio over 10, pts 30 becomes 90 and then 450.
                If Me.CorpsTopRatio(OpGroup) > 10 Then
                    If pts < Me.ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        pts = pts * 3
                    End If
                    If pts >= Me.ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        pts = pts * 5
                    End If
                ElseIf Me.CorpsTopRatio(OpGroup) > 7 Then
                    If pts < Me.ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        pts = pts * 2
                    End If
                    If pts >= Me.ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        pts = pts * 4
                    End If
                ElseIf Me.CorpsTopRatio(OpGroup) > 5 Then
                    If pts < Me.ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        pts = pts * 2
                    End If
                    If pts >= Me.ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        pts = pts * 2
                    End If
                ElseIf Me.CorpsTopRatio(OpGroup) > 3 Then
                    If pts < Me.ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        pts = pts * 1.25
                    End If
                    If pts >= Me.ATTACK_MINIMUM_ACTUAL_ATTACK Then
                        pts = pts * 2
                    End If
                End If
            End If


            ' If the attacker's stack x exceeds y and supply is above STRATEGY_MINIMUMEPATURN, pts
            ' keeps 20% plus 80% scaled by y/x: pts 100 with x 10 and y 5 gives 20 + 40 = 60.
            If AttackerStack.x > AttackerStack.y AndAlso Me.AverageSupplyPercentage > Me.STRATEGY_MINIMUMEPATURN Then
                If MakeLog = True Then Me.AddLog("Stacking mod " & Str(AttackerStack.y / AttackerStack.x))
                pts = CInt(0.2 * pts) + CInt(0.8 * (pts * (AttackerStack.y / AttackerStack.x)))
            End If

            If MakeLog = True Then GetPrognosedLandUnitOn(ix, iy)
            If MakeLog = True Then Me.AddLog("Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttackerPointsHex) & ", Defender =" & Str(DefenderPointsHex))
            If MakeLog = True Then Me.AddLog("Attack gives " & Str(pts) & " pts.")

            ' The multipliers add up per unit on the target hex, so two HQ units multiply pts by
            ' 4.
            For s = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                z = game.Data.MapObj(0).HexObj(ix, iy).UnitList(s)
                If game.Data.UnitObj(z).TempCategory = 2 Or game.Data.UnitObj(z).TempCategory = 4 Then
                    pts = pts * 1.25
                    If MakeLog = True Then Me.AddLog("Attack pts *1.25 cause artillery here")
                End If
                If game.Data.UnitObj(z).TempCategory = 3 Then
                    pts = pts * 2
                    If MakeLog = True Then Me.AddLog("Attack pts *2 cause air here")
                End If
                If game.Data.UnitObj(z).IsHQ = True Then
                    pts = pts * 2
                    If MakeLog = True Then Me.AddLog("Attack pts *2 cause HQ here")
                End If
            Next s


            ' Damage above 100% already dealt by artillery or air support scales pts up
            ' proportionally.
            defdampercent = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If defdampercent > 100 Then
                pts = pts * (defdampercent / 100)
                If MakeLog = True Then Me.AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(defdampercent) & "%")
            End If

            ' defdampercent now holds the defender's power alone. It is compared with
            ' bonusdivider, which is 80 or RuleVar(384). At 160 the score doubles. Below divider/8
            ' or divider/4 the score drops to a fifth, but is kept at least minattack + 3 or + 1.
            defdampercent = Me.GetRealDefendingPowerPointsOnOnlyPower(ix, iy)

            bonusdivider = 80

            If game.Data.RuleVar(384) > 0 Then
                bonusdivider = game.Data.RuleVar(384)
            End If

            If defdampercent > bonusdivider Then
                pts = pts * (defdampercent / bonusdivider)
                If MakeLog = True Then Me.AddLog("Large Target Bonus. " & Str((((defdampercent / bonusdivider) * 100) - 100)) & "% extra pts!")
            ElseIf defdampercent < bonusdivider / (8) Then
                pts = Math.Max(minattack + 3, (pts * (1 / 5)))
                If MakeLog = True Then Me.AddLog("Super small bigunit/8 unit. -80% of pts. ")
            ElseIf defdampercent < bonusdivider / (4) Then
                pts = Math.Max(minattack + 1, (pts * (1 / 5)))
                If MakeLog = True Then Me.AddLog("small bigunit/4 unit. -50% of pts. ")
            End If

            'multiply in total
            If Me.DistanceFromSuppliedHex(ix, iy) <= 1 Then
                If Me.AverageSupplyPercentage < 10 Then
                    pts = pts * 8
                    If MakeLog = True Then Me.AddLog("points multiplied due to out of supply situation *8")
                ElseIf Me.AverageSupplyPercentage < 30 Then
                    pts = pts * 4
                    If MakeLog = True Then Me.AddLog("points multiplied due to out of supply situation *4")
                ElseIf Me.AverageSupplyPercentage < 50 Then
                    pts = pts * 2
                    If MakeLog = True Then Me.AddLog("points multiplied due to out of supply situation *2")
                End If
            ElseIf Me.DistanceFromSuppliedHex(ix, iy) <= 2 Then
                If Me.AverageSupplyPercentage < 10 Then
                    pts = pts * 4
                    If MakeLog = True Then Me.AddLog("points multiplied due to out of supply situation *4")
                ElseIf Me.AverageSupplyPercentage < 30 Then
                    pts = pts * 2
                    If MakeLog = True Then Me.AddLog("points multiplied due to out of supply situation *2")
                End If
            ElseIf Me.DistanceFromSuppliedHex(ix, iy) <= 3 Then
                If Me.AverageSupplyPercentage < 10 Then
                    pts = pts * 2
                    If MakeLog = True Then Me.AddLog("points multiplied due to out of supply situation *2")
                End If
            End If

            If MakeLog = True Then Me.AddLog("Attack after mods gives " & Str(pts) & " pts.")
            If pts = 0 Then
                If MakeLog = True Then Me.AddLog("ATTACK CANCELLED. 0 PTS.")
            End If

            ' Flags every unit in game.EditObj.TempUnitList as attacking; GetScoreForEntrench
            ' reads this flag.
            For v = 0 To game.EditObj.TempUnitList.counter
                unix = game.EditObj.TempUnitList.unr(v)
                game.Data.UnitObj(unix).TempAttacked = True
            Next v
            'white flag prognosis
            If Prognosis = True Then
                ' In prognosis the hex counts as taken when pts2 reaches 1.5 * minattack, e.g. 60
                ' for a minimum of 40. This sets TempOwner to the current turn.
                If pts2 >= minattack * (3 / 2) Then
                    Me.TempOwner(ix, iy) = GetGameDataTurn()
                    If MakeLog = True Then Me.AddLog("****** attack leads to conquest of hex!")
                End If
            End If
        Else
            'no attack at all on the hex
            If pts > 0 Then
                If MakeLog = True Then Me.AddLog("To little forces for attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttackerPointsHex) & ", Defender =" & Str(DefenderPointsHex))
                For dd = 0 To game.EditObj.TempUnitList.counter
                    If MakeLog = True Then Me.AddLog("-" & game.Data.UnitObj(game.EditObj.TempUnitList.unr(dd)).Name)
                Next dd
            End If
            ' Below the threshold the attack scores 0 and no unit is flagged as attacking.
            pts = 0
        End If

        GetScoreForAttack = pts

    End Function

End Class
