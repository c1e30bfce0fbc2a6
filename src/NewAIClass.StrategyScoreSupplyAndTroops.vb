' Scores supply reach and troop placement for the strategic AI over map areas, and estimates how
' fast its corps can move. The two supply routines flood outward from supply sources, level by
' level, through area borders and shared seas. They write per-area flags (EnemySupply,
' FriendlySupply, StrLandEnemySupply) that the troop and corps routines later read.
' GetStrategyScore_Prepare_TroopsPlace must run before GetStrategyScore_TroopsPlace, because it
' fills TempTroops with the hex entries that the latter consumes. GetStrategyScore_CorpsTarget
' turns a strategy list into per-corps targets, move progress and entrenchment, using the speed
' helpers at the top of the file.
Partial Public Class NewAIClass


    ''' <summary>
    ''' Averages the road-type-0 move cost over the group's eligible units, then turns that average
    ''' into a hexes-per-100-points figure. Units count only if they have PreDef -1, match grp as
    ''' AIGroup, have TempTheater 0 and are not HQs. Returns 0 when no unit qualifies.
    ''' </summary>
    Public Function GetAverageHexSpeedofCorpsUnit(ByVal grp As Integer, ByVal friendlyter As Boolean) As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim ter As Integer
        Dim temp As Integer

        ter = 0
        temp = 0

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).AIGroup = grp Then
                    If game.Data.UnitObj(i).TempTheater = 0 Then
                        If game.Data.UnitObj(i).IsHQ = False Then
                            i2 = game.Data.UnitObj(i).TempType
                            i3 = game.Data.SFTypeObj(i2).MoveType
                            ' The cost is taken from the road overrule table indexed by the unit
                            ' type's MoveType, so the terrain under the unit plays no part.
                            ter += game.Data.RoadTypeObj(0).MoveCostOverrule(i3)
                            If friendlyter = False Then
                                ' Outside friendly territory every unit pays 10 extra, which
                                ' lowers the resulting speed.
                                ter += 10
                            End If
                            temp += 1
                        End If
                    End If
                End If
            End If
        Next i

        If temp = 0 Then
            Return 0
        Else
            ' The division is floating point and the result is rounded into the Integer. Example:
            ' friendly costs 10 and 20 give 30/2 = 15, and Int(100/15) = 6. With the hostile
            ' penalty the costs are 20 and 30, giving 50/2 = 25 and a speed of 4.
            ter = ter / temp
            Return Int(100 / ter)
        End If
    End Function

    ''' <summary>
    ''' Finds the move type that carries the most unit power in the group, using the same unit
    ''' filter as the speed average. Power from GetUnitPower is summed into one bucket per MoveType
    ''' index, from 0 to 99.
    ''' </summary>
    Public Function GetAverageMoveTypeCorpsUnit(ByVal grp As Integer) As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim ter As Integer
        Dim temp As Integer
        Dim tempar() As Integer

        ter = 0
        temp = 0

        ReDim tempar(99)

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).AIGroup = grp Then
                    If game.Data.UnitObj(i).TempTheater = 0 Then
                        If game.Data.UnitObj(i).IsHQ = False Then
                            i2 = game.Data.UnitObj(i).TempType
                            i3 = game.Data.SFTypeObj(i2).MoveType
                            ' MoveType is used directly as an index into the 100-slot tally, so it
                            ' must lie between 0 and 99.
                            tempar(i3) += GetUnitPower(i, True, -1, -1, -1, -1, False, 5, False, False, False)
                        End If
                    End If
                End If
            End If
        Next i

        ter = -1
        ' The comparison is strict, so on a tie the lowest move type index wins, and buckets with
        ' zero or negative power are never chosen.
        For i = 0 To 99
            If tempar(i) > temp Then
                temp = tempar(i)
                ter = i
            End If
        Next i

        ' If no bucket held positive power, for example an empty group, the function falls back to
        ' move type 3.
        If ter = -1 Then
            ter = 3
        End If

        Return ter
    End Function

    ''' <summary>
    ''' Single-unit form of GetAverageHexSpeedofCorpsUnit. Here i is a unit index, and the HQ and
    ''' group filters are not applied. Example: a friendly cost of 10 gives Int(100/10) = 10.
    ''' </summary>
    Public Function GetHexSpeedofUnit(ByVal i As Integer, ByVal friendlyter As Boolean) As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim ter As Integer
        Dim temp As Integer

        ter = 0
        temp = 0

        ' Returns 0 when the unit is not in theater 0 or has no TempType (-1).
        If game.Data.UnitObj(i).TempTheater = 0 Then
            i2 = game.Data.UnitObj(i).TempType

            If i2 > -1 Then
                i3 = game.Data.SFTypeObj(i2).MoveType
                ter += game.Data.RoadTypeObj(0).MoveCostOverrule(i3)
                If friendlyter = False Then
                    ter += 10
                End If
                temp += 1
            End If
        End If

        If temp = 0 Then
            Return 0
        Else
            ter = ter / temp
            Return Int(100 / ter)
        End If
    End Function

    ''' <summary>
    ''' Two areas count as sea-connected when some sea from 1 to SeaCount has a positive SeaBorder
    ''' entry with both of them.
    ''' </summary>
    Public Function AreaSeaConnect(ByVal nr As Integer, ByVal nr2 As Integer) As Boolean
        Dim i As Integer

        For i = 1 To SeaCount
            If SeaBorder(i, nr) > 0 And SeaBorder(i, nr2) > 0 Then
                Return True
            End If
        Next i

        Return False
    End Function

    ''' <summary>
    ''' Same test as AreaSeaConnect, but it returns the first matching sea index, or -1 when no sea
    ''' touches both areas.
    ''' </summary>
    Public Function AreaSeaConnectSeaNumber(ByVal nr As Integer, ByVal nr2 As Integer) As Integer
        Dim i As Integer

        For i = 1 To SeaCount
            If SeaBorder(i, nr) > 0 And SeaBorder(i, nr2) > 0 Then
                Return i
            End If
        Next i

        Return -1
    End Function


    ''' <summary>
    ''' Runs two floods for every regime other than the one whose turn it is. The first labels
    ''' StrLandEnemySupply: 9999 for areas reached over land from a source, or the number of the sea
    ''' through which supply arrived. The second sets EnemySupply to 1 for every area reachable over
    ''' narrow borders or shared seas. Finally it weakens enemy strength that has stayed unsupplied.
    ''' </summary>
    Public Sub GetStrategyScore_EnemySupply()
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim tempcheck As Integer
        Dim tempcheck2 As Integer
        Dim temp As Integer
        Dim temp2 As Integer

        ' Makes sure EnemySupply can be indexed up to AreaCount before the clearing loop writes to
        ' it.
        If EnemySupply.GetUpperBound(0) <= AreaCount Then
            ReDim Preserve EnemySupply(AreaCount)
        End If

        For i = 0 To AreaCount
            atemp(i) = 0
            atemp2(i) = 0
            StrLandEnemySupply(i) = 0
            EnemySupply(i) = 0
        Next i


        For i2 = 0 To game.Data.RegimeCounter

            If GetRegime(i2) <> GetGameDataTurn() Then
                OpGroup = -1


                Dim locrel As Integer = GetRegime(i2)


                ' When rule variable 335 is positive, sources come from four regime slot groups of
                ' four slots each, starting at that slot number. Offsets 0 and 1 give a map x and
                ' y, and offset 3 must be positive for the group to be used.
                If game.Data.RuleVar(335) > 0 Then

                    Dim j As Integer

                    tempcheck = 0
                    For j = 0 To 3
                        If game.Data.RegimeObj(locrel).RegimeSlot(game.Data.RuleVar(335) + 3 + j * 4) > 0 And game.Data.RegimeObj(locrel).RegimeSlot(game.Data.RuleVar(335) + 0 + j * 4) > -1 Then
                            ' The hex is mapped to its area, and that area becomes a level-1
                            ' source only if it exists and the regime owning it matches locrel.
                            temp = AreaMatrixWide(game.Data.RegimeObj(locrel).RegimeSlot(game.Data.RuleVar(335) + 0 + j * 4), game.Data.RegimeObj(locrel).RegimeSlot(game.Data.RuleVar(335) + 1 + j * 4))

                            If temp > 0 Then
                                If GetRegime(AreaOwner(temp)) = locrel Then
                                    tempcheck = 1
                                    atemp2(temp) = 1
                                    StrLandEnemySupply(temp) = 9999
                                End If
                            End If

                            tempcheck2 = 0

                        End If
                    Next j

                Else

                    For i = 0 To AreaCount
                        If IsAreaSupplySource(i, i2) = True Then
                            tempcheck = 1
                            atemp2(i) = 1
                            StrLandEnemySupply(i) = 9999
                        End If
                    Next i

                End If


                ' atemp2 holds the flood level of each area. Each pass expands only the areas at
                ' level tempcheck2 and gives newly reached neighbours the next level. The loop
                ' ends after a pass that reached nothing new.
                tempcheck2 = 0
                Do While tempcheck = 1
                    tempcheck = 0
                    tempcheck2 += 1

                    For i = 1 To AreaCount
                        If atemp2(i) = tempcheck2 Then

                            For i3 = 0 To AreaSupplyBorderCount(i)
                                If AreaSupplyBorder(i, i3) > 0 And AreaSupplyBorder(i, i3) <> i Then

                                    temp2 = AreaSupplyBorder(i, i3)

                                    ' And binds tighter than Or here. A neighbour qualifies either
                                    ' when locrel owns it and it is still unvisited, or when it
                                    ' already carries a sea label (1 to 9998) that differs from
                                    ' the current area's label. In the second case it is
                                    ' relabelled and placed on the next level.
                                    If GetRegime(AreaOwner(temp2)) = locrel And atemp2(temp2) = 0 Or StrLandEnemySupply(temp2) < 9999 And StrLandEnemySupply(temp2) > 0 And StrLandEnemySupply(temp2) <> StrLandEnemySupply(i) Then
                                        'make i as land supply source if same region
                                        atemp2(temp2) = atemp2(i) + 1
                                        tempcheck = 1
                                        StrLandEnemySupply(temp2) = StrLandEnemySupply(i)
                                    End If

                                End If

                                ' A border slot with no land neighbour but a sea neighbour is
                                ' followed only from areas with direct land supply (9999). Sea
                                ' supply therefore crosses one sea at a time.
                                If AreaSupplyBorder(i, i3) = 0 And AreasupplyborderSea(i, i3) > 0 Then
                                    'no land supply link, but a sea link

                                    If StrLandEnemySupply(i) = 9999 Then
                                        temp2 = AreasupplyborderSea(i, i3)
                                        If i <> temp2 Then


                                            If GetRegime(AreaOwner(temp2)) = locrel And atemp2(temp2) = 0 Then
                                                'make i as land supply source if same region
                                                atemp2(temp2) = atemp2(i) + 1
                                                tempcheck = 1
                                                ' Areas reached across water are labelled with the
                                                ' connecting sea's number instead of 9999, and their
                                                ' land neighbours inherit that label through the
                                                ' branch above.
                                                StrLandEnemySupply(temp2) = AreaSeaConnectSeaNumber(i, temp2)
                                            End If
                                        End If
                                    End If
                                End If

                            Next i3
                        End If
                    Next i

                Loop


            End If
        Next i2


        ' The level array is cleared again so the second flood starts from scratch.
        ' StrLandEnemySupply is kept for its callers.
        For i = 0 To AreaCount
            atemp(i) = 0
            atemp2(i) = 0
            EnemySupply(i) = 0
        Next i


        ' This pass skips regimes by comparing the regime index with game.Data.Turn, while the
        ' first pass compared GetRegime results.
        For i2 = 0 To game.Data.RegimeCounter
            If game.Data.Turn <> i2 Then
                OpGroup = -1

                Dim locrel As Integer = GetRegime(i2)

                If game.Data.RuleVar(335) > 0 Then

                    Dim j As Integer

                    tempcheck = 0
                    For j = 0 To 3
                        If game.Data.RegimeObj(locrel).RegimeSlot(game.Data.RuleVar(335) + 3 + j * 4) > 0 And game.Data.RegimeObj(locrel).RegimeSlot(game.Data.RuleVar(335) + 0 + j * 4) > -1 Then
                            temp = AreaMatrixWide(game.Data.RegimeObj(locrel).RegimeSlot(game.Data.RuleVar(335) + 0 + j * 4), game.Data.RegimeObj(locrel).RegimeSlot(game.Data.RuleVar(335) + 1 + j * 4))

                            If temp > 0 Then
                                If GetRegime(AreaOwner(temp)) = locrel Then
                                    tempcheck = 1
                                    atemp2(temp) = 1
                                    EnemySupply(temp) = 1
                                End If
                            End If

                            tempcheck2 = 0

                        End If
                    Next j

                Else

                    If game.Data.Turn <> i2 Then
                        For i = 0 To AreaCount
                            If IsAreaSupplySource(i, i2) = True Then
                                tempcheck = 1
                                atemp2(i) = 1
                                EnemySupply(i) = 1
                            End If
                        Next i
                    End If
                End If

                tempcheck2 = 0
                Do While tempcheck = 1
                    tempcheck = 0
                    tempcheck2 += 1

                    For i = 1 To AreaCount
                        If atemp2(i) = tempcheck2 Then
                            For i3 = 0 To AreaSupplyBorderCount(i)
                                temp2 = AreaSupplyBorderEither(i, i3)
                                ' A step is allowed across a narrow border or a shared sea. The
                                ' target area must differ from the current one, belong to locrel
                                ' and still be at level 0.
                                If (AreaNarrowBorder(i, temp2) > 0 Or (AreaSeaConnect(i, temp2) = True)) AndAlso i <> temp2 AndAlso GetRegime(AreaOwner(temp2)) = locrel And atemp2(temp2) = 0 Then
                                    atemp2(temp2) = atemp2(i) + 1
                                    tempcheck = 1
                                    EnemySupply(temp2) = 1
                                End If
                            Next i3
                        End If
                    Next i

                Loop


            End If
        Next i2

        'reduce enemy strength in areas that are no longer under supply
        For i = 0 To AreaCount
            ' EnemySupplyGone counts consecutive calls in which an occupied area stayed
            ' unsupplied. Example: AreaEnemy 100 is unchanged on the first call (count 1), becomes
            ' 50 on the second and 25 on the third. The count resets as soon as supply returns.
            If AreaEnemy(i) > 0 Then
                If EnemySupply(i) = 0 Then
                    EnemySupplyGone(i) += 1
                    If EnemySupplyGone(i) > 1 Then AreaEnemy(i) = 0.5 * AreaEnemy(i)
                Else
                    EnemySupplyGone(i) = 0
                End If
            End If
        Next i


    End Sub

    ''' <summary>
    ''' Floods supply for the regime whose turn it is, setting FriendlySupply to 1 for reached areas
    ''' with the same border rules as the second enemy pass. When tround is positive, it then cuts
    ''' the temporary strength of corps left out of supply. With tlog set, it logs the result per
    ''' area.
    ''' </summary>
    Public Sub GetStrategyScore_FriendlySupply(ByVal tlog As Boolean, ByVal tround As Integer)
        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim tempcheck As Integer
        Dim tempcheck2 As Integer
        Dim temp2 As Integer

        If tlog = True Then
            AddLog("")
            AddLog("FRIENDLY SUPPLY")
            AddLog("")
        End If

        For i = 0 To AreaCount
            atemp(i) = 0
            FriendlySupply(i) = 0
        Next i

        ' ReDim clears every level in atemp2, so each area starts unvisited.
        ReDim atemp2(AreaCount)

        ' Source selection follows the same regime slot layout as in GetStrategyScore_EnemySupply,
        ' but here the slots come from the current regime.
        If game.Data.RuleVar(335) > 0 Then

            Dim j As Integer

            tempcheck = 0
            For j = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + j * 4) > 0 AndAlso game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + j * 4) > -1 Then
                    temp2 = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + j * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + j * 4))
                    If temp2 > 0 Then
                        If GetRegime(AreaOwner(temp2)) = GetGameDataTurn() Then
                            tempcheck = 1
                            atemp2(temp2) = 1
                            FriendlySupply(temp2) = 1
                        End If
                    End If

                    tempcheck2 = 0

                End If
            Next j

        Else
            For i = 0 To AreaCount
                If IsAreaSupplySource(i, game.Data.Turn) = True Then
                    tempcheck = 1
                    atemp2(i) = 1
                    FriendlySupply(i) = 1
                End If
            Next i
        End If

        ' Level-by-level flood. An area is expanded only when its level equals the pass counter,
        ' so each area is expanded once.
        Do While tempcheck = 1
            tempcheck = 0
            tempcheck2 += 1

            For i = 1 To AreaCount
                If atemp2(i) = tempcheck2 Then
                    For i3 = 0 To AreaSupplyBorderCount(i)

                        temp2 = AreaSupplyBorderEither(i, i3)

                        If atemp2(temp2) = 0 AndAlso (AreaNarrowBorder(i, temp2) > 0 Or (AreaSeaConnect(i, temp2) = True)) AndAlso i <> temp2 AndAlso GetRegime(AreaOwner(temp2)) = GetGameDataTurn() Then
                            atemp2(temp2) = atemp2(i) + 1
                            tempcheck = 1
                            FriendlySupply(temp2) = 1
                        End If

                    Next i3
                End If
            Next i

        Loop
        ' A corps is spared the cut when it stands in an unsupplied area but is heading for a
        ' supplied target.
        If tround > 0 Then
            For i2 = 0 To GroupCounter

                tempcheck = 0

                ' CorpsLoc and CorpsTarget index FriendlySupply directly, so they must be valid
                ' area numbers.
                If FriendlySupply(CorpsLoc(i2)) = 0 Then
                    If CorpsTarget(i2) > 0 Then
                        If FriendlySupply(CorpsTarget(i2)) = 1 Then
                            tempcheck = 1
                        End If
                    End If
                End If


                ' The cut deepens with the round: 2 multiplies by 0.66, 3 by 0.5 and 4 or more by
                ' 0.33. Example: strength 300 at round 3 becomes 150. Supplied corps are never
                ' cut.
                If tempcheck = 0 Then
                    If tround >= 2 Then
                        If tround = 2 Then
                            If FriendlySupply(CorpsLoc(i2)) = 0 Then
                                CorpsTempStrength(i2) = CorpsTempStrength(i2) * 0.66
                            End If
                        Else
                            If tround = 3 Then
                                If FriendlySupply(CorpsLoc(i2)) = 0 Then
                                    CorpsTempStrength(i2) = CorpsTempStrength(i2) * 0.5
                                End If
                            Else
                                If FriendlySupply(CorpsLoc(i2)) = 0 Then
                                    CorpsTempStrength(i2) = CorpsTempStrength(i2) * 0.33
                                End If
                            End If
                        End If
                    End If
                Else
                    If tround >= 3 Then
                        If tround = 2 Then
                            If FriendlySupply(CorpsLoc(i2)) = 0 Then
                                CorpsTempStrength(i2) = CorpsTempStrength(i2) * 0.8
                            End If
                        End If
                    End If
                End If

            Next i2
        End If
        ' The log skips area 0, matching the flood loops, which also start at 1.
        If tlog = True Then
            For i = 1 To AreaCount
                AddLog(GetAreaName(i, True) + " = " + FriendlySupply(i).ToString)
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Applies the TempTroops entries built by GetStrategyScore_Prepare_TroopsPlace. Kind 1 adds
    ''' projected enemy reinforcements to enemy areas, kind 2 shares own reinforcements among the
    ''' closest corps, and kind 3 records negative power on own areas. Data1 and Data2 are the hex,
    ''' Data3 the kind and Data4 the amount.
    ''' </summary>
    Public Sub GetStrategyScore_TroopsPlace(ByVal round As Integer, ByVal makelog As Boolean)
        Dim i As Integer
        Dim i4 As Integer
        Dim j As Integer
        Dim tbx As Integer
        Dim tby As Integer
        Dim tregime2 As Integer
        Dim tstr As Integer
        Dim tarea As Integer

        Dim best As Integer
        Dim bestnr As Integer
        Dim numbercount As Integer
        Dim points As Integer

        For i4 = 1 To AreaCount
            StrAreaNegPow(i4) = 0

            ' When attacking, each supplied enemy area gains 40 entrenchment per call, up to a cap
            ' of 200.
            If AreaEnemy(i4) > 0 And Attacker = True Then
                If EnemySupply(i4) > 0 Then
                    StrAreaEntrench(i4) += 40
                    If StrAreaEntrench(i4) > 200 Then
                        StrAreaEntrench(i4) = 200
                    End If
                End If
            End If
        Next i4

        ' TempTroops holds one entry per hex. Entries whose hex maps to no area or to an unowned
        ' area are ignored.
        For j = 0 To TempTroops.Counter
            tbx = TempTroops.Data1(j)
            tby = TempTroops.Data2(j)

            If tbx > -1 And tby > -1 Then
                tarea = AreaMatrixWide(tbx, tby)

                If tarea > -1 Then
                    If AreaOwner(tarea) > -1 Then
                        If TempTroops.Data3(j) = 1 And AreaOwner(tarea) > -1 AndAlso GetRegime(AreaOwner(tarea)) <> GetGameDataTurn() Then
                            'enemy influence
                            tstr = TempTroops.Data4(j)
                            If tstr > 0 Then

                                If makelog = True Then AddLog(GetAreaName(tarea, True) + " RECEIVES " + Str(tstr) + " REINFORCEMENTS (1PROJECTED)")

                                ' New troops count with entrenchment 1 in a strength-weighted
                                ' average, so this must run before AreaEnemy grows. Example: 100
                                ' enemy at entrench 80 plus 50 new gives (8000 + 50) / 150 ≈ 53.7.
                                StrAreaEntrench(tarea) = (AreaEnemy(tarea) * StrAreaEntrench(tarea) + tstr) / (AreaEnemy(tarea) + tstr)

                                AreaEnemy(tarea) += tstr
                                AreaStartEnemy(tarea) += tstr
                            End If
                        ElseIf TempTroops.Data3(j) = 2 And AreaOwner(tarea) > -1 AndAlso GetRegime(AreaOwner(tarea)) = GetGameDataTurn() Then
                            'Corps influence
                            If game.Data.RegimeObj(GetRegime(AreaOwner(tarea))).AIPower(0).Value(tbx, tby) > 0 Then

                                'find free corps in area with least movecost to area

                                best = 999
                                ' Finds the lowest corps cost to this area: steps from the corps
                                ' location (0 if it is already there), plus 9 when GroupType is
                                ' above 5, plus 3 when its target holds no enemy.
                                bestnr = -1

                                For i = 0 To GroupCounter
                                    If CorpsLoc(i) = tarea Then
                                        tregime2 = 0
                                    Else
                                        tregime2 = AreaSteps(CorpsLoc(i), tarea)
                                    End If

                                    If GroupType(i) > 5 Then tregime2 += 9
                                    If CorpsTarget(i) > -1 Then
                                        If AreaEnemy(CorpsTarget(i)) <= 0 Then
                                            tregime2 += 3
                                        End If
                                    End If

                                    If tregime2 < best Then
                                        best = tregime2
                                        bestnr = i
                                    End If
                                Next i

                                ' Counts the corps that tie at the lowest cost. CorpsPowerLeft is
                                ' not checked here, so corps without power left still reduce each
                                ' share.
                                numbercount = 0

                                For i = 0 To GroupCounter
                                    If CorpsLoc(i) = tarea Then
                                        tregime2 = 0
                                    Else
                                        tregime2 = AreaSteps(CorpsLoc(i), tarea)
                                    End If

                                    If CorpsTarget(i) > -1 Then
                                        If AreaEnemy(CorpsTarget(i)) <= 0 Then
                                            tregime2 += 3
                                        End If
                                    End If

                                    If GroupType(i) > 5 Then tregime2 += 9
                                    If tregime2 = best Then
                                        numbercount += 1
                                    End If
                                Next i

                                points = best

                                ' bestnr only shows that some corps was found. The loop below
                                ' hands out the amount to every tied corps that still has power
                                ' left.
                                If bestnr > -1 Then
                                    tstr = TempTroops.Data4(j)
                                    If tstr > 0 Then
                                        Dim l1 As Integer

                                        For l1 = 0 To GroupCounter
                                            If CorpsPowerLeft(l1) > 0 Then
                                                If CorpsLoc(l1) = tarea Then
                                                    tregime2 = 0
                                                Else
                                                    tregime2 = AreaSteps(CorpsLoc(l1), tarea)
                                                End If

                                                If CorpsTarget(l1) > -1 Then
                                                    If AreaEnemy(CorpsTarget(l1)) <= 0 Then
                                                        tregime2 += 3
                                                    End If
                                                End If

                                                If GroupType(l1) > 5 Then tregime2 += 9

                                                If tregime2 = points Then
                                                    bestnr = l1
                                                    If makelog = True Then AddLog(GroupName(bestnr) + " RECEIVES " + Str(CInt(tstr / numbercount)) + " REINFORCEMENTS (2PROJECTED)")

                                                    ' Reinforcements enter with zero entrenchment, which
                                                    ' dilutes it. Example: strength 100 at entrench 50
                                                    ' receiving 90 split among 3 gives 30 each and an
                                                    ' entrench of 5000/130 ≈ 38. The strength is updated
                                                    ' after this line.
                                                    CorpsEntrench(bestnr) = (CorpsTempStrength(bestnr) * CorpsEntrench(bestnr)) / (CorpsTempStrength(bestnr) + CInt(tstr / numbercount))
                                                    CorpsTempStrength(bestnr) += CInt(tstr / numbercount)
                                                    corpsstartStrength(bestnr) += CInt(tstr / numbercount)

                                                    ' CorpsPowerLeft is reduced by the same share, which
                                                    ' can push it to zero or below and exclude the corps
                                                    ' from later entries.
                                                    CorpsPowerLeft(bestnr) -= CInt(tstr / numbercount)
                                                End If
                                            End If
                                        Next l1

                                    End If
                                End If
                            End If
                        ElseIf TempTroops.Data3(j) = 3 And AreaOwner(tarea) > -1 AndAlso GetRegime(AreaOwner(tarea)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(tarea))).AIPower(0).Value(tbx, tby) < 0 Then
                            'Negative Power
                            tstr = TempTroops.Data4(j)
                            If makelog = True Then AddLog(GetAreaName(tarea, True) + " GETS" + Str(Math.Abs(tstr)) + " NEGATIVE POWER.")
                            ' The magnitude is assigned rather than added, so when several hexes
                            ' in one area carry negative power, the last one processed is kept.
                            StrAreaNegPow(tarea) = Math.Abs(tstr)
                        End If
                    End If
                End If
            End If
        Next j
    End Sub

    Public Sub GetStrategyScore_Prepare_TroopsPlace()
        Dim i As Integer
        Dim i2 As Integer
        Dim tregime As Integer
        Dim tstr As Integer
        Dim tarea As Integer
        Dim tempcounter As Integer

        TempTroops = New SimpleList
        tempcounter = 0

        'add player's troops first

        For i = 0 To game.Data.MapObj(0).MapWidth
            For i2 = 0 To game.Data.MapObj(0).MapHeight
                ' Every map hex is visited, and its area and AIPower value from the owning regime
                ' decide which kind of entry, if any, is added.
                tarea = AreaMatrixWide(i, i2)
                If tarea > -1 Then
                    If AreaOwner(tarea) > -1 Then
                        ' A hex in another regime's area with positive power of that regime
                        ' becomes kind 1 (enemy).
                        If AreaOwner(tarea) > -1 AndAlso GetRegime(AreaOwner(tarea)) <> GetGameDataTurn() Then
                            tregime = game.Data.RegimeObj(GetRegime(AreaOwner(tarea))).AIPower(0).Value(i, i2)
                            If tregime > 0 Then
                                tempcounter += 1
                                ' A running counter is passed as the first argument, giving each
                                ' entry its own number.
                                TempTroops.Add(tempcounter, 1, i, i2, 1, tregime, 0, True, False)
                            End If
                        ElseIf AreaOwner(tarea) > -1 AndAlso GetRegime(AreaOwner(tarea)) = GetGameDataTurn() AndAlso game.Data.RegimeObj(GetRegime(AreaOwner(tarea))).AIPower(0).Value(i, i2) > 0 Then
                            tregime = game.Data.RegimeObj(GetRegime(AreaOwner(tarea))).AIPower(0).Value(i, i2)
                            If tregime > 0 Then
                                tempcounter += 1
                                TempTroops.Add(tempcounter, 1, i, i2, 2, tregime, 0, True, False)
                            End If
                        ElseIf AreaOwner(tarea) > -1 AndAlso GetRegime(AreaOwner(tarea)) = GetGameDataTurn() AndAlso game.Data.RegimeObj(GetRegime(AreaOwner(tarea))).AIPower(0).Value(i, i2) < 0 Then
                            ' A hex in one of the current regime's areas becomes kind 2 when its
                            ' power is positive and kind 3 when it is negative. Kind 3 stores the
                            ' absolute value.
                            tstr = game.Data.RegimeObj(GetRegime(AreaOwner(tarea))).AIPower(0).Value(i, i2)
                            tempcounter += 1
                            TempTroops.Add(tempcounter, 1, i, i2, 3, Math.Abs(tstr), 0, True, False)
                        End If
                    End If
                End If
            Next i2
        Next i
    End Sub

    ''' <summary>
    ''' For each corps starting in the current area group, reads the step of its route in straty
    ''' chosen by CorpsMove and makes that step CorpsTarget. It then updates consistency counters,
    ''' entrenchment and move progress from the target's owner and the corps speed.
    ''' </summary>
    Public Sub GetStrategyScore_CorpsTarget(ByRef straty As SimpleList, ByVal round As Integer, ByVal makelog As Boolean)
        Dim i As Integer
        Dim i3 As Integer
        Dim temp As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim temp4 As Integer

        For i = 0 To GroupCounter
            ' CorpsTarget is reset to 0 for every corps handled here. It stays 0 when straty has
            ' no entry for the corps.
            If CurrentAreaGroup = AreaGroup(CorpsStartLoc(i)) Then
                CorpsTarget(i) = 0

                ' Entries are looked up by corps index. Data1 to Data5 are the areas on the corps
                ' route, in order.
                temp = straty.FindNr(i, -1, -1, -1, -1, -1)

                If temp > -1 Then
                    temp2 = 0
                    temp3 = 0
                    temp4 = 0
                    ' CorpsMove k takes step k as the target, step k-1 (or the start area) as the
                    ' previous one, and step k-2 as the one before that. Example: CorpsMove 2 with
                    ' start 4, Data1 7 and Data2 9 gives target 9, previous 7, before 4.
                    If CorpsMove(i) = 1 Then
                        temp2 = straty.Data1(temp)
                        temp3 = CorpsStartLoc(i)
                        temp4 = -1
                    End If
                    If CorpsMove(i) = 2 Then
                        temp2 = straty.Data2(temp)
                        temp3 = straty.Data1(temp)
                        temp4 = CorpsStartLoc(i)
                    End If
                    If CorpsMove(i) = 3 Then
                        temp2 = straty.Data3(temp)
                        temp3 = straty.Data2(temp)
                        temp4 = straty.Data1(temp)
                    End If
                    If CorpsMove(i) = 4 Then
                        temp2 = straty.Data4(temp)
                        temp3 = straty.Data3(temp)
                        temp4 = straty.Data2(temp)
                    End If
                    If CorpsMove(i) = 5 Then
                        temp2 = straty.Data5(temp)
                        temp3 = straty.Data4(temp)
                        temp4 = straty.Data3(temp)
                    End If

                    ' When the route stalls (target equals previous, or previous equals the step
                    ' before it), the target becomes -1 and the corps counts as not moving this
                    ' step.
                    If temp3 = temp2 Then
                        temp2 = -1
                    End If
                    If temp4 = temp3 Then
                        temp2 = -1
                    End If
                    CorpsTarget(i) = temp2

                    temp3 = 0

                    temp4 = TempGroupHQ(i)

                    ' Only in round 1, and only when the corps HQ has an attack or defend area, is
                    ' the plan compared with the HQ orders.
                    If temp4 > -1 And round = 1 AndAlso (game.Data.UnitObj(temp4).AIAttack > -1 Or game.Data.UnitObj(temp4).AIDefend > -1) Then
                        ' The plan counts as the same when the HQ attacks this target, has no
                        ' attack, has this target as follow-up, or attacks an area the current
                        ' regime already owns.
                        If CorpsMove(i) = 1 And game.Data.UnitObj(temp4).AIAttack <= AreaCount And game.Data.UnitObj(temp4).AIDefend <= AreaCount Then
                            temp = 0
                            If game.Data.UnitObj(temp4).AIAttack = CorpsTarget(i) Then
                                temp = 1
                            ElseIf game.Data.UnitObj(temp4).AIAttack = -1 Then
                                temp = 1
                            ElseIf game.Data.UnitObj(temp4).AIFollowup = CorpsTarget(i) Then
                                temp = 1
                            End If
                            If game.Data.UnitObj(temp4).AIAttack > -1 Then
                                If GetRegime(AreaOwner(game.Data.UnitObj(temp4).AIAttack)) = GetGameDataTurn() Then
                                    temp = 1
                                End If
                            End If
                            If temp = 1 Then
                                If makelog = True Then AddLog(GroupName(i) + " IS SAME")
                                StrConsistSame += 1
                            End If
                            If temp = 0 Then
                                If makelog = True Then AddLog(GroupName(i) + " IS DIFFERENT")
                                StrConsistDifferent += 1
                            End If
                        End If
                    End If

                    ' Defending corps with no valid target dig in by ROLESTRATEGICBOMBER each
                    ' call, up to 100.
                    If CorpsTarget(i) <= 0 And Attacker = False Then
                        CorpsEntrench(i) += ROLESTRATEGICBOMBER
                        If CorpsEntrench(i) > 100 Then
                            CorpsEntrench(i) = 100
                        End If
                    End If

                    ' Corps index i is passed as the group number, so the speed comes from units
                    ' whose AIGroup equals i.
                    If CorpsMove(i) > 0 And CorpsTarget(i) > 0 Then
                        If GetRegime(AreaOwner(CorpsTarget(i))) = GetGameDataTurn() Then
                            If CorpsStance(i) = 2 Then
                                ' Stance 2 moves at a third of friendly speed, at least 2, and
                                ' keeps its entrenchment.
                                CorpsMoveProgress(i) += Math.Max(2, CInt(GetAverageHexSpeedofCorpsUnit(i, True) * 0.33))
                            Else
                                CorpsMoveProgress(i) += Math.Max(3, GetAverageHexSpeedofCorpsUnit(i, True))

                                ' Counts own areas bordering the target that have enemy
                                ' neighbours. With none, the move is treated as a quiet rear move
                                ' and gains up to 2 extra.
                                temp3 = 0
                                For i3 = 1 To AreaCount
                                    If AreaBorder(i3, CorpsTarget(i)) > 0 Then
                                        If GetRegime(AreaOwner(i3)) = GetGameDataTurn() AndAlso GetAreaEnemyNeighbourCount(i3) > 0 Then
                                            temp3 += 1
                                        End If
                                    End If
                                Next i3

                                'no neighbour = move faster
                                If temp3 = 0 Then
                                    CorpsMoveProgress(i) += Math.Min(2, CInt(GetAverageHexSpeedofCorpsUnit(i, True) / 3))
                                End If

                                ' A positive rule variable 811 adds its value times the friendly
                                ' speed, with the speed taken as at least 5.
                                If game.Data.RuleVar(811) > 0 Then
                                    CorpsMoveProgress(i) += CInt(game.Data.RuleVar(811) * Math.Max(5, GetAverageHexSpeedofCorpsUnit(i, True)))
                                End If

                                CorpsEntrench(i) = 0
                            End If
                        Else


                            If GetRegime(AreaOwner(CorpsTarget(i))) = -1 Then

                                ' Unowned targets gain one and a half times the friendly speed,
                                ' with the speed taken as at least 5. Example: speed 8 gives 8 + 4
                                ' = 12.
                                CorpsMoveProgress(i) += Math.Max(5, GetAverageHexSpeedofCorpsUnit(i, True))
                                CorpsMoveProgress(i) += CInt(Math.Max(5, GetAverageHexSpeedofCorpsUnit(i, True)) / 2)
                            Else
                                ' Enemy-held targets use the hostile speed, which includes the +10
                                ' cost per unit, with a floor of 4. Any move toward a target not
                                ' owned by the current regime also clears entrenchment.
                                CorpsMoveProgress(i) += Math.Max(4, GetAverageHexSpeedofCorpsUnit(i, False))
                            End If
                            CorpsEntrench(i) = 0
                        End If
                    End If
                    If makelog = True Then AddLog(GroupName(i) + " ENTRENCH = " + Str(CorpsEntrench(i)))
                End If
            End If
        Next i

    End Sub


End Class
