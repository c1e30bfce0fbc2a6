' Scores candidate moves and strikes for the AI by summing unit power on map hexes and comparing
' it against the areas, stacking limits and planned damage that the AI tracks. The defence
' estimators read each unit's cached TempUnitPower, TempX/TempY planned location and TempArtDam
' accumulated damage. The artillery and air scorers add to TempArtDam and set TempAttacked, so
' later calls in the same planning pass see lowered prognosed defence.
' GetCurrentDefendingPowerPointstempdampercent then turns that accumulated damage into the bonus
' percentage that the strike scorers apply. Several estimators share one stacking rule: stack
' points above the rule variable at index 30 shrink the summed power.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns the share of UL's total GetUnitPower that stands in the op HQ's defend or attack
    ''' area, from 0 to 1. Each area is looked up in AreaMatrixNarrow first, with AreaMatrixWide
    ''' used only when the narrow value is 0. For example, units of power 40 inside the areas and 60
    ''' outside give 40 / 100 = 0.4. The result is 0 when the HQ has no defend area, when ix,iy has
    ''' no area, or when the summed power is 0.
    ''' </summary>
    Function IsDefendingAndAttackingAtRightPlace(ByVal ophq As Integer, ByVal ix As Integer, ByVal iy As Integer, ByVal UL As UnitList) As Single
        Dim MoveArea As Integer
        Dim DefArea As Integer
        Dim UnitArea As Integer
        Dim j As Integer
        MoveArea = 0
        If game.Data.UnitObj(ophq).AIAttack > -1 Then
            MoveArea = Me.AreaMatrixNarrow(Me.AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, Me.AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            If MoveArea = 0 Then
                MoveArea = Me.AreaMatrixWide(Me.AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, Me.AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            End If
        End If
        DefArea = 0
        If game.Data.UnitObj(ophq).AIDefend > -1 Then
            DefArea = Me.AreaMatrixNarrow(Me.AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, Me.AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            If DefArea = 0 Then
                DefArea = Me.AreaMatrixWide(Me.AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, Me.AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            End If
        End If
        UnitArea = Me.AreaMatrixNarrow(ix, iy)
        If UnitArea = 0 Then
            UnitArea = Me.AreaMatrixWide(ix, iy)
        End If
        Dim normaldamage As Integer = 0
        Dim rightdamage As Integer = 0
        ' MoveArea stays 0 when the HQ has no attack target, so a unit whose own area lookup also
        ' gives 0 matches it and counts as being in the right place.
        If DefArea > 0 And UnitArea > 0 Then
            Dim i As Integer
            For j = 0 To UL.counter
                i = 0
                i = Me.AreaMatrixNarrow(game.Data.UnitObj(UL.unr(j)).X, game.Data.UnitObj(UL.unr(j)).Y)
                If i = 0 Then
                    i = Me.AreaMatrixWide(game.Data.UnitObj(UL.unr(j)).X, game.Data.UnitObj(UL.unr(j)).Y)
                End If
                If i <> DefArea And i <> MoveArea Then
                    normaldamage = normaldamage + Me.GetUnitPower(UL.unr(j), True, -1, -1, -1, -1, False, 5.0!, False, False, False)
                Else
                    ' Every unit adds to the denominator; only units in the defend or attack area
                    ' also add to the numerator, so the ratio cannot exceed 1.
                    normaldamage = normaldamage + Me.GetUnitPower(UL.unr(j), True, -1, -1, -1, -1, False, 5.0!, False, False, False)
                    rightdamage = rightdamage + Me.GetUnitPower(UL.unr(j), True, -1, -1, -1, -1, False, 5.0!, False, False, False)
                End If
            Next
        End If
        If normaldamage > 0 Then
            Return CSng(rightdamage / normaldamage)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns 0 only when both the defend area and the hex area are known and the hex lies outside
    ''' the defend area and outside a positive attack area. In every other case it returns 1, so a
    ''' missing defend area never blocks a move.
    ''' </summary>
    Function IsMovingAtRightPlace(ByVal ophq As Integer, ByVal ix As Integer, ByVal iy As Integer) As Single
        Dim MoveArea As Integer
        Dim DefArea As Integer
        Dim UnitArea As Integer
        MoveArea = 0
        If game.Data.UnitObj(ophq).AIAttack > -1 Then
            MoveArea = Me.AreaMatrixNarrow(Me.AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, Me.AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            If MoveArea = 0 Then
                MoveArea = Me.AreaMatrixWide(Me.AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, Me.AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            End If
        End If
        DefArea = 0
        If game.Data.UnitObj(ophq).AIDefend > -1 Then
            DefArea = Me.AreaMatrixNarrow(Me.AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, Me.AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            If DefArea = 0 Then
                DefArea = Me.AreaMatrixWide(Me.AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, Me.AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            End If
        End If
        UnitArea = Me.AreaMatrixNarrow(ix, iy)
        If UnitArea = 0 Then
            UnitArea = Me.AreaMatrixWide(ix, iy)
        End If
        If DefArea > 0 And UnitArea > 0 Then
            If UnitArea <> DefArea And Not (UnitArea = MoveArea And MoveArea > 0) Then
                Return 0
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Scores an artillery strike on hex ix,iy. Prognosis selects prognosed or real artillery
    ''' power. With no defending power the score is a flat 100. Otherwise the damage is capped at
    ''' 30000 and spread over the hex's units, then scaled by GetTscore and the accumulated-damage
    ''' bonus. It is returned divided by 8 * CONST_ARTMULTI.
    ''' </summary>
    Function GetScoreForArtAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim TotAttPow As Integer = 0
        Dim TotDefPow As Integer = 0
        Dim i As Integer
        Dim tmppfar As Integer
        Dim ArtDam As Integer = 0
        If Prognosis = True Then
            TotAttPow = TotAttPow + Me.GetPrognosedLandArtAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            tmppfar = Me.GetPrognosedLandArtAttackPowerPointsOn(ix, iy, True, False, False)
            TotAttPow = TotAttPow + Me.GetRealLandArtAttackPowerPointsOn(ix, iy, True)
        End If
        TotDefPow = Me.GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)
        If TotAttPow = 0 And tmppfar > 0 Then
            TotAttPow = TotAttPow
        End If
        If TotAttPow = 0 Then Return 0
        Dim TotPowerLocation As Integer
        Dim Tscore As Integer
        Dim divbonus As Single
        If TotDefPow = 0 Then
            If MakeLog = True Then Me.AddLog("ARTILLERY Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(TotAttPow) & ", Defender =" & Str(TotDefPow))
            If MakeLog = True Then Me.AddLog("No Defenders. Attack gives 100 pts.")

            Return 100
        Else
            ' The cap bounds both the damage recorded on the units and the score itself.
            ArtDam = System.Math.Min(TotAttPow, 30000)
            If ArtDam > 0 Then
                If MakeLog = True Then Me.AddLog("ARTILLERY Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(TotAttPow) & ", Defender =" & Str(TotDefPow))
                If MakeLog = True Then Me.AddLog("ARTILLERY Attack gives " & Str(ArtDam) & " pts.")
                ' The total power on the hex is the denominator for sharing out the damage. For
                ' example, a capped damage of 500 on units of power 300 and 200 adds 300 and 200
                ' to their TempArtDam.
                Dim ReversedTotalDamage As Integer
                For i = 0 To Me.game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                    ReversedTotalDamage = ReversedTotalDamage + Me.GetUnitPower(Me.game.Data.MapObj(0).HexObj(ix, iy).UnitList(i), False, -1, -1, -1, -1, False, 5.0!, False, False, False)
                Next
                For i = 0 To Me.game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                    tmppfar = Me.GetUnitPower(Me.game.Data.MapObj(0).HexObj(ix, iy).UnitList(i), False, -1, -1, -1, -1, False, 5.0!, False, False, False)
                    ' TempArtDam accumulates across calls, so repeated strikes planned on the same
                    ' hex stack their damage into later prognosed defence values.
                    Me.game.Data.UnitObj(Me.game.Data.MapObj(0).HexObj(ix, iy).UnitList(i)).TempArtDam = Me.game.Data.UnitObj(Me.game.Data.MapObj(0).HexObj(ix, iy).UnitList(i)).TempArtDam + CInt(ArtDam * (tmppfar / ReversedTotalDamage))
                    If MakeLog = True Then Me.AddLog(Str(CInt(ArtDam * (tmppfar / ReversedTotalDamage))) & " dam on " & Str(ix) & "," & Str(iy))
                Next
                ' Tscore acts as a percentage here: with ArtDam 500 and Tscore 50 the damage
                ' becomes 250, and a Tscore of 0 or less zeroes the score.
                Tscore = Me.GetTscore(ix, iy, -1, False, False)
                If Tscore > 0 Then
                    ArtDam = (ArtDam * (Tscore / 100))
                Else
                    ArtDam = 0
                End If
                For i = 0 To Me.game.EditObj.TempUnitList.counter
                    game.Data.UnitObj(Me.game.EditObj.TempUnitList.unr(i)).TempAttacked = True
                Next
                ' This runs after TempArtDam has been updated above, so the bonus already includes
                ' this strike's damage. Without Prognosis the percentage is 0 and no bonus
                ' applies. Because it is capped at 160, the damage can grow by at most 60%; for
                ' example, 250 at 120% becomes 300.
                divbonus = Me.GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
                If divbonus > 100 Then
                    ArtDam = ArtDam * (divbonus / 100)
                    If MakeLog = True Then Me.AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(divbonus) & "%")
                End If
            End If
            Return CInt(ArtDam / (8 * CONST_ARTMULTI))
        End If

    End Function

    ''' <summary>
    ''' Scores an air strike on hex ix,iy, following the same flow as the artillery scorer with
    ''' different rules. It returns 0 for a -1 coordinate, for no attack power, for too little
    ''' fighter power and for an empty hex. Damage is capped at 100000 and the result is divided by
    ''' 8 * CONST_AIRMULTI.
    ''' </summary>
    Function GetScoreForAirAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        Dim TotAttPow As Integer = 0
        Dim TotDefPow As Integer = 0
        Dim i As Integer
        Dim tmppfar As Integer
        Dim ArtDam As Integer = 0
        If ix = -1 Or iy = -1 Then Return 0
        If Prognosis = True Then
            TotAttPow = TotAttPow + Me.GetPrognosedAirAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            TotAttPow = TotAttPow + Me.GetRealAirAttackPowerPointsOn(ix, iy, True, False, False)
        End If
        TotDefPow = Me.GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)
        If TotAttPow > 0 Then
            MakeLog = MakeLog
        End If
        If TotAttPow = 0 Then Return 0
        ' The fighter check is stricter for a defending AI. With a FighterMatrix value of 100 and
        ' own fighter power of 60, an attacker passes because 50 is not above 60. A defender fails
        ' because 100 is above 60.
        Dim TotFighPow As Integer = Me.GetPrognosedorRealFighterPowerPointsOn(ix, iy, True, False, False, Prognosis)
        If Me.Attacker = True Then
            If Me.FighterMatrix(ix, iy) * 0.5 > TotFighPow Then
                Return 0
            End If
        Else
            If Me.FighterMatrix(ix, iy) * 1.0 > TotFighPow Then
                Return 0
            End If
        End If
        Dim TotPowerLocation As Integer
        Dim Tscore As Integer
        Dim divbonus As Single
        If TotDefPow = 0 Then
            If MakeLog = True Then Me.AddLog("AIR Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(TotAttPow) & ", Defender =" & Str(TotDefPow))
            If MakeLog = True Then Me.AddLog("No Defenders. Attack gives 100 pts.")

            Return 0
        Else
            ArtDam = Math.Min(TotAttPow, 100000)
            If ArtDam > 0 Then
                If MakeLog = True Then Me.AddLog("AIR Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(TotAttPow) & ", Defender =" & Str(TotDefPow))
                If MakeLog = True Then Me.AddLog("AIR Attack gives " & Str(ArtDam) & " pts.")
                Dim ReversedTotalDamage As Integer
                For i = 0 To Me.game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                    ReversedTotalDamage = ReversedTotalDamage + Me.GetUnitPower(Me.game.Data.MapObj(0).HexObj(ix, iy).UnitList(i), False, -1, -1, -1, -1, False, 5.0!, False, False, False)
                Next
                For i = 0 To Me.game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                    tmppfar = Me.GetUnitPower(Me.game.Data.MapObj(0).HexObj(ix, iy).UnitList(i), False, -1, -1, -1, -1, False, 5.0!, False, False, False)
                    Me.game.Data.UnitObj(Me.game.Data.MapObj(0).HexObj(ix, iy).UnitList(i)).TempArtDam = Me.game.Data.UnitObj(Me.game.Data.MapObj(0).HexObj(ix, iy).UnitList(i)).TempArtDam + CInt(ArtDam * (tmppfar / ReversedTotalDamage))
                    If MakeLog = True Then Me.AddLog(Str(CInt(ArtDam * (tmppfar / ReversedTotalDamage))) & " air dam on " & Str(ix) & "," & Str(iy))
                Next
                ' Here the damage is scaled by 100 / Tscore instead: a Tscore of 50 doubles the
                ' damage, and a Tscore of 0 or less zeroes it.
                Tscore = Me.GetTscore(ix, iy, -1, False, False)
                If Tscore > 0 Then
                    ArtDam = (ArtDam * (100 / Tscore))
                Else
                    ArtDam = 0
                End If
                For i = 0 To Me.game.EditObj.TempUnitList.counter
                    game.Data.UnitObj(Me.game.EditObj.TempUnitList.unr(i)).TempAttacked = True
                Next
                divbonus = Me.GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
                If divbonus > 100 Then
                    ArtDam = ArtDam * (divbonus / 100)
                    If MakeLog = True Then Me.AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(divbonus) & "%")
                End If
            End If
            Return CInt(ArtDam / (8 * CONST_AIRMULTI))
        End If

    End Function

    ''' <summary>
    ''' Returns the average action points left over per unit of the AI's current op group, counting
    ''' only units of the side to move that have PreDef -1. A first pass sums GetPower to get the
    ''' average strength and returns 0 when no unit qualifies. A second pass takes each unit's
    ''' lowest AP and subtracts the MoveMatrix cost to its planned temp location, if it has one.
    ''' </summary>
    Function GetFreeAP(ByVal ModifiedForStrength As Boolean) As Integer
        Dim j As Integer
        Dim tot As Integer
        Dim totalstrength As Integer
        Dim totcounter As Integer
        For j = 0 To Me.game.Data.UnitCounter
            If Me.game.Data.UnitObj(j).PreDef = -1 Then
                If (Me.game.Data.UnitObj(j).AIGroup = OpGroup And Me.game.Data.UnitObj(j).Regime = Me.game.Data.Turn) And Me.game.Data.UnitObj(j).PreDef = -1 Then
                    totalstrength = totalstrength + Me.game.HandyFunctionsObj.GetPower(j, Me.game.Data.Turn, False, False, True, -1, False, False)
                    totcounter = totcounter + 1
                End If
            End If
        Next
        If totcounter < 1 Then Return 0
        Dim avstrength As Integer = Int(totalstrength / totcounter)
        Dim tmp As Integer
        Dim tot2 As Integer
        For j = 0 To Me.game.Data.UnitCounter
            If Me.game.Data.UnitObj(j).PreDef = -1 Then
                If (Me.game.Data.UnitObj(j).AIGroup = OpGroup And Me.game.Data.UnitObj(j).Regime = Me.game.Data.Turn) And Me.game.Data.UnitObj(j).PreDef = -1 Then
                    tmp = Me.game.HandyFunctionsObj.GetLowestAp(j, False)
                    If Me.game.Data.UnitObj(j).TempX > -1 Then
                        tmp = tmp - Me.MoveMatrix(Me.game.Data.UnitObj(j).TempSlot, Me.game.Data.UnitObj(j).TempX, Me.game.Data.UnitObj(j).TempY)
                    Else
                        tmp = tmp
                    End If
                    ' Scaling by power over the average weights strong units more. For example,
                    ' with an average of 100, a unit of power 150 with 40 free AP counts as 60.
                    If ModifiedForStrength = True Then
                        tmp = CInt(CSng(tmp) * CSng(Me.game.HandyFunctionsObj.GetPower(j, Me.game.Data.Turn, False, False, True, -1, False, False) / avstrength))
                    End If
                    tot2 = tot2 + tmp
                End If
            End If
        Next
        Return Int(tot2 / totcounter)
    End Function

    ''' <summary>
    ''' Returns the power-weighted average CombatMatrix factor for attacker subformation type
    ''' attsftype against the defenders at x,y, using Qty * PowerPts as weights. Without
    ''' EnemyVersusTempLocs the defenders are the units on the hex. With it they are the move-matrix
    ''' units whose planned temp location is x,y. The result is 1 when no power is found.
    ''' </summary>
    Function GetAverageCombatScore(ByVal attsftype As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal isArtilleryattack As Boolean = False, Optional ByVal EnemyVersusTempLocs As Boolean = False) As Single
        Dim i, j, k As Integer
        Dim sftype, sfnr As Integer
        Dim tmp As Single = 0.0!
        Dim tot As Single = 0.0!
        Dim tmppow As Integer = 0
        Dim totpow As Integer = 0
        If EnemyVersusTempLocs = False Then
            For i = 0 To Me.game.Data.MapObj(0).HexObj(x, y).UnitCounter
                j = Me.game.Data.MapObj(0).HexObj(x, y).UnitList(i)
                For k = 0 To Me.game.Data.UnitObj(j).SFCount
                    sfnr = Me.game.Data.UnitObj(j).SFList(k)
                    sftype = Me.game.Data.SFObj(sfnr).Type
                    If attsftype = 68 Then
                        sfnr = sfnr
                    End If
                    tmppow = Me.game.Data.SFObj(sfnr).Qty * Me.game.Data.SFTypeObj(sftype).PowerPts
                    tmppow = CSng(tmppow * Me.CombatMatrix(attsftype, sftype))
                    ' Entrenchment weakens artillery effect only in the hex branch: an
                    ' entrenchment of 70 halves the value, because (70+70)/70 = 2.
                    If isArtilleryattack = True Then
                        tmppow = CInt(tmppow / ((Me.game.Data.SFObj(sfnr).CurrentEntrench + 70) / 70))
                    End If
                    ' BackBench types count at a quarter in both the score and the weight. For
                    ' example, a front type of weight 100 at factor 1.5 adds 150. A BackBench type
                    ' of weight 40 at factor 0.5 adds 5 to the score and 10 to the weight, giving
                    ' 155 / 110 ≈ 1.41.
                    If Me.game.Data.SFTypeObj(sftype).BackBench = True Then
                        tot = tot + CInt(tmppow / 4)
                        totpow = totpow + CInt(Me.game.Data.SFObj(sfnr).Qty * Me.game.Data.SFTypeObj(sftype).PowerPts / 4)
                    Else
                        tot = tot + tmppow
                        totpow = totpow + Me.game.Data.SFObj(sfnr).Qty * Me.game.Data.SFTypeObj(sftype).PowerPts
                    End If
                Next
            Next
        Else
            For i = 0 To Me.MoveMatrixCounter
                j = Me.MoveMatrixUnit(i)
                If j > -1 Then
                    If Me.game.Data.UnitObj(j).TempX = x And Me.game.Data.UnitObj(j).TempY = y Then
                        For k = 0 To Me.game.Data.UnitObj(j).SFCount
                            sfnr = Me.game.Data.UnitObj(j).SFList(k)
                            sftype = Me.game.Data.SFObj(sfnr).Type
                            tmppow = Me.game.Data.SFObj(sfnr).Qty * Me.game.Data.SFTypeObj(sftype).PowerPts
                            tmppow = CSng(tmppow * Me.CombatMatrix(attsftype, sftype))
                            If Me.game.Data.SFTypeObj(sftype).BackBench = True Then
                                tot = tot + CInt(tmppow / 4)
                                totpow = totpow + CInt(Me.game.Data.SFObj(sfnr).Qty * Me.game.Data.SFTypeObj(sftype).PowerPts / 4)
                            Else
                                tot = tot + tmppow
                                totpow = totpow + Me.game.Data.SFObj(sfnr).Qty * Me.game.Data.SFTypeObj(sftype).PowerPts
                            End If
                        Next
                    End If
                End If
            Next
        End If
        If totpow = 0 Or tot = 0.0! Then Return 1
        tmp = CSng(tot / totpow)
        Return tmp

    End Function

    ''' <summary>
    ''' Sums GetUnitPower over on-map, non-PreDef units of the side to move that share unr's
    ''' Historical value. A grp of -1 counts every AI group; any other value keeps only that group.
    ''' </summary>
    Function GetDivisionalPower(ByVal unr As Integer, ByVal grp As Integer) As Integer
        Dim j As Integer
        Dim tot As Integer
        For j = 0 To Me.game.Data.UnitCounter
            If Me.game.Data.UnitObj(j).Regime = Me.game.Data.Turn Then
                If Me.game.Data.UnitObj(j).PreDef = -1 Then
                    If Me.game.Data.UnitObj(j).X > -1 Then
                        If Me.game.Data.UnitObj(unr).Historical = Me.game.Data.UnitObj(j).Historical Then
                            If Me.game.Data.UnitObj(j).AIGroup = grp Or grp = -1 Then
                                tot = tot + Me.GetUnitPower(j, False, -1, -1, -1, -1, False, 5.0!, False, False, False)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return tot
    End Function

    ''' <summary>
    ''' Estimates the defending power on hex x,y from each unit there. WithoutEntrench recomputes
    ''' power without entrenchment. Otherwise the cached TempUnitPower is used, and under Prognosis
    ''' it is reduced by planned damage. A stack over the rule-variable limit is scaled down in
    ''' proportion.
    ''' </summary>
    Function GetCurrentDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False, Optional ByVal WithoutEntrench As Boolean = False, Optional ByVal DontCountAir As Boolean = False) As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim pfar As Integer
        Dim pfar2 As Integer
        Dim tmp As Integer
        Dim tmp2 As Integer
        Dim counter As Integer
        Dim divbonus As Single
        For j = 0 To Me.game.Data.MapObj(0).HexObj(x, y).UnitCounter
            unr = Me.game.Data.MapObj(0).HexObj(x, y).UnitList(j)
            tmp = 0
            ' Air units skipped by DontCountAir add no power but still add their stack points
            ' below, so they still count toward the stacking reduction.
            If DontCountAir = False Or Not Me.game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) Then
                If WithoutEntrench = True Then
                    tmp = Me.GetUnitPower(unr, False, -1, -1, -1, -1, False, 5.0!, WithoutEntrench, False, False)
                Else
                    tmp = Me.game.Data.UnitObj(unr).TempUnitPower
                    pfar = tmp
                    ' pfar removes the entrenchment share; for example, power 200 at an average
                    ' entrenchment of 100 gives 100. The floor of 1 prevents a division by zero in
                    ' the ratio below.
                    pfar = pfar / (1 + Me.game.HandyFunctionsObj.GetAverageEntrench(unr) / 100)
                    If pfar <= 0 Then pfar = 1
                    If Prognosis = True Then
                        If Me.game.Data.UnitObj(unr).TempArtDam > 0 Then
                            pfar2 = Me.game.Data.UnitObj(unr).TempArtDam
                            pfar2 = pfar2 / (1 + Me.game.HandyFunctionsObj.GetAverageEntrench(unr) / 100)
                            ' This blends what survives the damage, weighted by the damage ratio.
                            ' For example, tmp 200, pfar 100 and TempArtDam 50 at entrenchment 100
                            ' give d = 25, and (75 * 0.25 * 2 + 175) / 1.5 ≈ 142. The result is
                            ' never allowed below a third of pfar.
                            tmp = (Math.Max(0, pfar - pfar2) * (pfar2 / pfar) * 2 + Math.Max(0, tmp - pfar2) * 1) / (1.0! + 2 * (pfar2 / pfar))
                            If pfar * 0.33 > tmp Then
                                tmp = pfar / 3
                            End If
                        End If
                    End If
                End If
            End If
            tmp2 = tmp2 + tmp
            counter = counter + Me.game.HandyFunctionsObj.GetUnitStackPts(unr)
        Next
        ' Power is scaled by the limit over the stack points: a total of 1000 with 12 stack points
        ' against a limit of 8 gives Int(666.7) = 666.
        If counter > Me.game.Data.RuleVar(30) Then
            tmp2 = Int(tmp2 * (Me.game.Data.RuleVar(30) / counter))
        End If
        Return tmp2
    End Function

    ''' <summary>
    ''' Returns the power-weighted average SupplyConsume of the units on x,y. For example, powers
    ''' 100 and 300 consuming 50 and 150 give 50000 / 400 = 125. An empty or powerless hex returns
    ''' 100, because tot is forced to 1 and tot2 to 100.
    ''' </summary>
    Function GetAverageSupplyConsume(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim pfar As Integer
        Dim tot As Integer = 0
        Dim tot2 As Integer = 0
        For j = 0 To Me.game.Data.MapObj(0).HexObj(x, y).UnitCounter
            unr = Me.game.Data.MapObj(0).HexObj(x, y).UnitList(j)
            pfar = Me.GetUnitPower(unr, False, -1, -1, -1, -1, False, 5.0!, False, False, False)
            tot = tot + pfar
            tot2 = tot2 + pfar * Me.game.Data.UnitObj(unr).SupplyConsume
        Next
        If tot = 0 Then tot = 1
        If tot2 = 0 Then tot2 = 100
        Return CInt(tot2 / tot)
    End Function

    ''' <summary>
    ''' Returns the summed GetUnitStackPts of every unit on x,y, whatever the Prognosis and
    ''' WithoutEntrench settings.
    ''' </summary>
    Function GetCurrentDefendingStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False, Optional ByVal WithoutEntrench As Boolean = False) As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim power As Integer
        Dim pfar As Integer
        Dim pfar2 As Integer
        Dim tmp As Single
        Dim tmp2 As Single
        Dim counter As Integer
        Dim divbonus As Single
        For j = 0 To Me.game.Data.MapObj(0).HexObj(x, y).UnitCounter
            unr = Me.game.Data.MapObj(0).HexObj(x, y).UnitList(j)
            pfar = Me.GetUnitPower(unr, False, -1, -1, -1, -1, False, 5.0!, WithoutEntrench, False, False)
            power = pfar
            power = power / (1 + Me.game.HandyFunctionsObj.GetAverageEntrench(unr) / 100)
            If power <= 1 Then power = 1
            If Prognosis = True Then
                If Me.game.Data.UnitObj(unr).TempArtDam > 0 Then
                    pfar2 = Me.game.Data.UnitObj(unr).TempArtDam
                    If pfar2 > 80 Then pfar2 = pfar2
                    pfar2 = pfar2 / (1 + Me.game.HandyFunctionsObj.GetAverageEntrench(unr) / 2 / 100)
                    pfar = (Math.Max(0, power - pfar2) * (pfar2 / power) * 2 + Math.Max(0, pfar - pfar2) * 1) / (1.0! + 2 * (pfar2 / power))
                    If power * 0.5 > pfar Then
                        pfar = power / 2
                    End If
                End If
            End If
            tmp = tmp + pfar
            counter = counter + Me.game.HandyFunctionsObj.GetUnitStackPts(unr)
        Next
        Return counter
    End Function

    ''' <summary>
    ''' Returns planned damage as a percentage of the power on x,y, where each unit's TempArtDam
    ''' counts double. For example, 150 damage against 500 power gives 60, and 300 against 500 gives
    ''' 120. The value is capped at 160. It is 0 without Prognosis or when the hex has no power, so
    ''' callers apply a bonus only above 100.
    ''' </summary>
    Function GetCurrentDefendingPowerPointstempdampercent(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False) As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim pfar As Integer
        Dim pfar2 As Integer
        Dim tmp As Integer
        Dim tmp2 As Integer
        Dim counter As Integer
        Dim divbonus As Single
        For j = 0 To Me.game.Data.MapObj(0).HexObj(x, y).UnitCounter
            unr = Me.game.Data.MapObj(0).HexObj(x, y).UnitList(j)
            pfar = Me.GetUnitPower(unr, False, -1, -1, -1, -1, False, 5.0!, False, False, False)
            pfar2 = 0
            If Prognosis = True Then
                If Me.game.Data.UnitObj(unr).TempArtDam > 0 Then
                    pfar2 = Me.game.Data.UnitObj(unr).TempArtDam * 2
                End If
            End If
            tmp = tmp + pfar
            tmp2 = tmp2 + pfar2
        Next
        If tmp = 0 Then Return 0
        counter = 100 * (tmp2 / tmp)
        If counter > 160 Then
            counter = 160
        End If
        Return counter
    End Function

    ''' <summary>
    ''' Sums absolute power points of the op group's units of the side to move whose planned temp
    ''' location is x,y, with no stacking or bonus adjustments.
    ''' </summary>
    Function GetPrognosedDefendingPowerPointsOnOnlyPower(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim pfar As Integer
        Dim tmp As Integer
        For j = 0 To Me.game.Data.UnitCounter
            If Me.game.Data.UnitObj(j).PreDef = -1 Then
                If Me.game.Data.UnitObj(j).TempX = x And Me.game.Data.UnitObj(j).TempY = y Then
                    If Me.game.Data.UnitObj(j).AIGroup = OpGroup And Me.GetRegime(Me.game.Data.UnitObj(j).Regime) = Me.GetGameDataTurn Then
                        unr = j
                        pfar = Me.game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
                        tmp = tmp + pfar
                    End If
                End If
            End If

        Next
        Return tmp
    End Function

    ''' <summary>
    ''' Sums absolute power points of every non-PreDef unit whose current location is x,y. No regime
    ''' or group filter is applied.
    ''' </summary>
    Function GetRealDefendingPowerPointsOnOnlyPower(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim pfar As Integer
        Dim tmp As Integer
        For j = 0 To Me.game.Data.UnitCounter
            If Me.game.Data.UnitObj(j).PreDef = -1 Then
                If Me.game.Data.UnitObj(j).X = x And Me.game.Data.UnitObj(j).Y = y Then
                    unr = j
                    pfar = Me.game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
                    tmp = tmp + pfar
                End If
            End If

        Next
        Return tmp
    End Function

    ''' <summary>
    ''' Estimates the defending power at x,y from every non-PreDef unit planned for the hex or
    ''' standing on it, with OnlyUnit restricting the count to one unit. Each unit gets a weight
    ''' mod1: 0 excludes it, 1 counts it in full and 2 counts it at one third.
    ''' </summary>
    Function GetPrognosedDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal WithStack As Boolean = True, Optional ByVal OnlyOpGroup As Boolean = False, Optional ByVal OnlyUnit As Integer = -1, Optional ByVal CounterAttack As Boolean = False) As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim pfar As Integer
        Dim power As Integer
        Dim tmp As Integer
        Dim counter As Integer
        Dim divbonus As Single
        Dim mod1 As Integer
        For j = 0 To Me.game.Data.UnitCounter
            If Me.game.Data.UnitObj(j).PreDef = -1 Then
                If (Me.game.Data.UnitObj(j).TempX = x And Me.game.Data.UnitObj(j).TempY = y) Or (Me.game.Data.UnitObj(j).X = x And Me.game.Data.UnitObj(j).Y = y) Then
                    If OnlyUnit = -1 Or OnlyUnit = j Then
                        mod1 = 0
                        ' With OnlyOpGroup, an op-group unit counts only if its planned location
                        ' is here. A unit of another group counts in full when its AIDefend
                        ' matches this hex's narrow area, and at one third otherwise. HQ units of
                        ' other groups are excluded.
                        If OnlyOpGroup = False Or (Me.game.Data.UnitObj(j).AIGroup = OpGroup And (Me.game.Data.UnitObj(j).TempX = x And Me.game.Data.UnitObj(j).TempY = y)) Then
                            mod1 = 1
                        ElseIf Me.game.Data.UnitObj(j).AIGroup <> OpGroup Then
                            If Me.game.Data.UnitObj(j).AIDefend = Me.AreaMatrixNarrow(x, y) Then
                                mod1 = 1
                            Else
                                mod1 = 2
                            End If
                            If Me.game.Data.UnitObj(j).IsHQ = True Then
                                mod1 = 0
                            End If
                        End If
                        If mod1 >= 1 Then
                            unr = j
                            ' CounterAttack recomputes the power of units that have a planned
                            ' location, using the last GetUnitPower flag; all other units use the
                            ' cached TempUnitPower.
                            If CounterAttack = True And Me.game.Data.UnitObj(unr).TempX > -1 Then
                                pfar = Me.GetUnitPower(unr, False, -1, -1, -1, -1, False, 5.0!, False, False, True)
                            Else
                                pfar = Me.game.Data.UnitObj(unr).TempUnitPower
                            End If
                            If mod1 = 2 Then
                                pfar = pfar / 3
                            End If
                            ' GetDivBonusPrognosis is a percentage added on top, so a bonus of 20
                            ' turns 300 into 360.
                            pfar = pfar * ((100 + Me.game.HandyFunctionsObj.GetDivBonusPrognosis(unr)) / 100)
                            tmp = tmp + pfar
                            counter = counter + Me.game.HandyFunctionsObj.GetUnitStackPts(unr)
                        End If
                    End If
                End If
            End If
        Next
        ' Only 66% of the power is scaled by the stacking ratio, unlike
        ' GetCurrentDefendingPowerPointsOn. For example, 900 power with 12 stack points against a
        ' limit of 8 gives 297 + 396 = 693.
        If counter > Me.game.Data.RuleVar(30) And WithStack = True Then
            tmp = Int(tmp * 0.33) + Int(tmp * 0.66 * (Me.game.Data.RuleVar(30) / counter))
        End If
        Return tmp
    End Function

    ''' <summary>
    ''' Sums prognosed power at x,y for units of the side to move, looking first at move-matrix
    ''' units and then at units on the hex. A unit counts if its planned location is x,y, or if it
    ''' has no planned location (TempX -1) and currently stands there. The second loop uses
    ''' TempUnitPower without the CounterAttack recomputation, and the stacking rule matches
    ''' GetPrognosedDefendingPowerPointsOn.
    ''' </summary>
    Function GetPrognosedAndRealDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal WithStack As Boolean = True, Optional ByVal CounterAttack As Boolean = False) As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim pfar As Integer
        Dim power As Integer
        Dim tmp As Integer
        Dim counter As Integer
        Dim divbonus As Single
        Dim mod1 As Integer
        For j = 0 To Me.MoveMatrixCounter
            unr = Me.MoveMatrixUnit(j)
            If Me.game.Data.UnitObj(unr).PreDef = -1 Then
                If Me.GetRegime(Me.game.Data.UnitObj(unr).Regime) = Me.GetGameDataTurn Then
                    If Me.game.Data.UnitObj(unr).TempX = x And Me.game.Data.UnitObj(unr).TempY = y Then
                        unr = unr
                        If CounterAttack = True And Me.game.Data.UnitObj(unr).TempX > -1 Then
                            pfar = Me.GetUnitPower(unr, False, -1, -1, -1, -1, False, 5.0!, False, False, True)
                        Else
                            pfar = Me.game.Data.UnitObj(unr).TempUnitPower
                        End If
                        pfar = pfar * ((100 + Me.game.HandyFunctionsObj.GetDivBonusPrognosis(unr)) / 100)
                        tmp = tmp + pfar
                        counter = counter + Me.game.HandyFunctionsObj.GetUnitStackPts(unr)
                    ElseIf Me.game.Data.UnitObj(unr).TempX = -1 Then
                        If Me.game.Data.UnitObj(unr).X = x And Me.game.Data.UnitObj(unr).Y = y Then
                            unr = unr
                            If CounterAttack = True And Me.game.Data.UnitObj(unr).TempX > -1 Then
                                pfar = Me.GetUnitPower(unr, False, -1, -1, -1, -1, False, 5.0!, False, False, True)
                            Else
                                pfar = Me.game.Data.UnitObj(unr).TempUnitPower
                            End If
                            pfar = pfar * ((100 + Me.game.HandyFunctionsObj.GetDivBonusPrognosis(unr)) / 100)
                            tmp = tmp + pfar
                            counter = counter + Me.game.HandyFunctionsObj.GetUnitStackPts(unr)
                        End If
                    End If
                End If
            End If
        Next
        For j = 0 To Me.game.Data.MapObj(0).HexObj(x, y).UnitCounter
            unr = Me.game.Data.MapObj(0).HexObj(x, y).UnitList(j)
            If Me.game.Data.UnitObj(unr).PreDef = -1 Then
                If Me.GetRegime(Me.game.Data.UnitObj(unr).Regime) = Me.GetGameDataTurn Then
                    If Me.game.Data.UnitObj(unr).TempX = x And Me.game.Data.UnitObj(unr).TempY = y Then
                        unr = unr
                        pfar = Me.game.Data.UnitObj(unr).TempUnitPower
                        pfar = pfar * ((100 + Me.game.HandyFunctionsObj.GetDivBonusPrognosis(unr)) / 100)
                        tmp = tmp + pfar
                        counter = counter + Me.game.HandyFunctionsObj.GetUnitStackPts(unr)
                    ElseIf Me.game.Data.UnitObj(unr).TempX = -1 Then
                        If Me.game.Data.UnitObj(unr).X = x And Me.game.Data.UnitObj(unr).Y = y Then
                            unr = unr
                            pfar = Me.game.Data.UnitObj(unr).TempUnitPower
                            pfar = pfar * ((100 + Me.game.HandyFunctionsObj.GetDivBonusPrognosis(unr)) / 100)
                            tmp = tmp + pfar
                            counter = counter + Me.game.HandyFunctionsObj.GetUnitStackPts(unr)
                        End If
                    End If
                End If
            End If
        Next
        If counter > Me.game.Data.RuleVar(30) And WithStack = True Then
            tmp = Int(tmp * 0.33) + Int(tmp * 0.66 * (Me.game.Data.RuleVar(30) / counter))
        End If
        Return tmp
    End Function

    ''' <summary>
    ''' Returns the power-weighted average of 1 minus the river type's AttackPenalty for each
    ''' subformation's unit group in unit unr. For example, weights 100 at a penalty of 0.5 and 300
    ''' at a penalty of 0 give (50 + 300) / 400 = 0.875.
    ''' </summary>
    Function GetRiverMod(ByVal unr As Integer, ByVal riv As Integer) As Single
        Dim k As Integer
        Dim i, sftype As Integer
        Dim pfar As Single
        Dim tot As Single
        Dim tot2 As Integer
        For k = 0 To Me.game.Data.UnitObj(unr).SFCount
            ' The value read here is an index into SFObj, not a type; the type is taken from SFObj
            ' on the following lines.
            sftype = Me.game.Data.UnitObj(unr).SFList(k)
            i = Me.game.Data.SFTypeObj(Me.game.Data.SFObj(sftype).Type).UnitGroup
            pfar = 1.0! - Me.game.Data.RiverTypeObj(riv).AttackPenalty(i)
            tot = tot + pfar * Me.game.Data.SFObj(sftype).Qty * Me.game.Data.SFTypeObj(Me.game.Data.SFObj(sftype).Type).PowerPts
            tot2 = tot2 + Me.game.Data.SFObj(sftype).Qty * Me.game.Data.SFTypeObj(Me.game.Data.SFObj(sftype).Type).PowerPts
        Next
        pfar = tot / tot2
        Return pfar
    End Function

End Class
