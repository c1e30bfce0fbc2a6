' Turns each AI group's chosen strategy records into orders on its units: defend, attack, followup
' and fallback areas plus an attack style. The orders go onto every on-map, non-predefined unit of
' the current side in that group. BestStrategy is searched with three keys: the group index finds
' a path of up to five target areas, the index plus 99000 finds the attack style, and the index
' plus 199000 names a group that takes over this group's air units. The per-group results are then
' normalised across all units and copied into CorpsSource and CorpsTarget. They may be pulled back
' to last round's orders when the inertia rule variable is set, and are finally used to lend units
' from weaker groups to stronger groups with the same start area and orders. All decisions read
' AreaCenter, the wide and narrow area matrices and the supply came-from matrices, so these must
' hold current data when this runs.
Option Strict Off
Partial Public Class NewAIClass


    ''' <summary>
    ''' tlog only switches logging through AddLog on and off; it changes none of the orders.
    ''' </summary>
    Sub ImplementBestStrategy(ByVal tlog As Boolean)
        ' CorpsSource is reallocated without Preserve, so every entry starts at 0, and a group
        ' without an HQ keeps that 0 because it is only filled for groups with one.
        ReDim CorpsSource(GroupCounter)
        If tlog = True Then
            AddLog("")
            AddLog("IMPLEMENT BEST STRATEGY")
            AddLog("")
        End If
        Dim i As Integer
        For i = 0 To GroupCounter
            ' A group with no HQ (-1) gets no orders and no attack style in this loop.
            TempGroupHQ(i) = GetGroupHQ(i)
            If TempGroupHQ(i) > -1 Then
                If tlog = True Then
                    AddLog("")
                    If tlog = True Then AddLog(GroupName(i) & ":")
                End If
                ' The path record holds the ordered target areas in Data1 to Data5, and -1 marks
                ' an unused step.
                Dim BestString As Integer = BestStrategy.FindNr(i, -1, -1, -1, -1, -1)
                If BestString > -1 Then
                    Dim l As Integer
                    ' All orders of the group's units are cleared first so nothing from an earlier
                    ' pass survives. The unit filter used throughout is: not predefined, on the
                    ' map (X > -1), in group i and owned by the side whose turn it is.
                    For l = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(l).PreDef = -1 Then
                            If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(l).AIDefend = -1
                                game.Data.UnitObj(l).AIAttack = -1
                                game.Data.UnitObj(l).AIFollowup = -1
                                game.Data.UnitObj(l).AIFallback = -1
                                game.Data.UnitObj(l).AIRightFlank = -1
                                game.Data.UnitObj(l).AILeftFlank = -1
                            End If
                        End If
                    Next l
                    Dim hexcoord As Coordinate
                    Dim j As Integer
                    Dim x As Integer
                    Dim r As Integer
                    Dim t As Integer
                    Dim FilledDefend As Boolean
                    ' Picks the area to defend before any attack. It is the group's start area if
                    ' that area is friendly, else the first friendly area met while tracing the
                    ' prognosis supply path back from the HQ hex, else the wide area under the
                    ' last traced hex.
                    x = GetGroupHQ(i)
                    If x > -1 Then
                        r = -1
                        hexcoord.onmap = True
                        hexcoord.x = game.Data.UnitObj(x).X
                        hexcoord.y = game.Data.UnitObj(x).Y
                        ' CorpsStartLoc is used again in the step loop, where it stands for the
                        ' area before the first target and marks the pure defensive case.
                        t = GetStartArea(i)
                        CorpsStartLoc(i) = t
                        If t > 0 Then
                            ' An area counts as friendly when the regime owning its centre hex
                            ' passes IsAlliedOrSelf against the side whose turn it is; the same
                            ' test is used for every area below.
                            If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(t).x, AreaCenter(t).y).Regime), GetGameDataTurn, False) = True Then
                                r = t
                                If tlog = True Then AddLog("CorpsStartLoc is friendly = " & GetAreaName(r, True))
                            End If
                        End If
                        If r = -1 Then
                            hexcoord.onmap = True
                            l = GetGroupHQ(i)
                            hexcoord.x = game.Data.UnitObj(l).X
                            hexcoord.y = game.Data.UnitObj(l).Y
                            ' Each pass moves one hex back along SupplyMatrixPrognosisCameFrom.
                            ' The loop ends at the first friendly area or once the returned
                            ' coordinate is off the map.
                            While r = -1 And hexcoord.onmap
                                t = AreaMatrixWide(hexcoord.x, hexcoord.y)
                                If t > 0 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(t).x, AreaCenter(t).y).Regime), GetGameDataTurn, False) = True Then
                                        r = t
                                        If tlog = True Then AddLog("First Friendly Area we can trace SupplyMatrixPrognosisCameFrom came from: " & GetAreaName(r, True))
                                    End If
                                End If
                                hexcoord = SupplyMatrixPrognosisCameFrom(hexcoord.x, hexcoord.y)
                            End While


                        End If
                        If r = -1 Then
                            ' Reached only when no friendly area was found, so the area under the
                            ' hex where the trace stopped is taken whatever its owner.
                            t = AreaMatrixWide(hexcoord.x, hexcoord.y)
                            If t > 0 Then
                                r = t
                                If tlog = True Then AddLog("Just set to current AreaMatrixWide = " & GetAreaName(r, True))
                            End If
                        End If
                        ' Every group unit gets this area as defend before any target is looked
                        ' at, so a group whose path yields no area still keeps it.
                        If r > -1 Then
                            Dim q2x As Integer = hexcoord.x
                            Dim q2y As Integer = hexcoord.y
                            For l = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                    game.Data.UnitObj(l).AIDefend = r
                                End If
                            Next
                            t = r
                            r = -1

                        Else
                            If tlog = True Then
                                AddLog("Defend has not been set.")
                            End If
                        End If
                    End If
                    x = 0
                    ' FilledDefend records whether one of the steps or the all-friendly block
                    ' below settled the group's orders.
                    FilledDefend = False
                    Dim moves As Integer = GetGroupHQ(i)
                    ' By default all five path steps are examined. Attack style 1 on the HQ limits
                    ' this to the first three, so such a group can never be given an attack on
                    ' steps 4 or 5.
                    Dim maxcounter As Integer = 5
                    If game.Data.UnitObj(moves).AIAttackStyle = 2 Then
                        x = x
                    End If
                    If game.Data.UnitObj(moves).AIAttackStyle = 1 Then
                        maxcounter = 3
                    End If
                    ' Each step j looks at the target r = Data j, the next target t = Data j+1 and
                    ' the previous area x = Data j-1. CorpsStartLoc serves as the area before step
                    ' 1, and there is no next target after step 5.
                    For j = 1 To maxcounter
                        If tlog = True Then AddLog("For-Next Step " & j.ToString & "/" & maxcounter.ToString)
                        r = -1
                        t = -1
                        x = -1
                        If j = 1 Then
                            r = BestStrategy.Data1(BestString)
                            t = BestStrategy.Data2(BestString)
                            x = CorpsStartLoc(i)
                        End If
                        If j = 1 And CorpsFirstAreaBattle(i) = BestStrategy.Data1(BestString) Then
                            maxcounter = 6
                        End If
                        If j = 2 Then
                            r = BestStrategy.Data2(BestString)
                            t = BestStrategy.Data3(BestString)
                            x = BestStrategy.Data1(BestString)
                        End If
                        If j = 2 And CorpsFirstAreaBattle(i) = BestStrategy.Data2(BestString) Then
                            maxcounter = 6
                        End If
                        If j = 3 Then
                            r = BestStrategy.Data3(BestString)
                            t = BestStrategy.Data4(BestString)
                            x = BestStrategy.Data2(BestString)
                        End If
                        If j = 3 And CorpsFirstAreaBattle(i) = BestStrategy.Data3(BestString) Then
                            maxcounter = 6
                        End If
                        If j = 4 Then
                            r = BestStrategy.Data4(BestString)
                            t = BestStrategy.Data5(BestString)
                            x = BestStrategy.Data3(BestString)
                        End If
                        If j = 4 And CorpsFirstAreaBattle(i) = BestStrategy.Data4(BestString) Then
                            maxcounter = 6
                        End If
                        If j = 5 Then
                            r = BestStrategy.Data5(BestString)
                            t = -1
                            x = BestStrategy.Data4(BestString)
                        End If
                        ' If the first target is the start area itself the plan is pure defence.
                        ' The defend area chosen above stays, and attack and followup are cleared.
                        If j = 1 And r = CorpsStartLoc(i) Then
                            For l = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(l).PreDef = -1 Then
                                    If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(l).AIAttack = -1
                                        game.Data.UnitObj(l).AIFollowup = -1
                                    End If
                                End If
                            Next
                            FilledDefend = True
                            If tlog = True Then AddLog("FIRST Target Area == CorpsStartLoc => Pure defensive. No Attack or Followup.")
                            If tlog = True Then
                                AddLog("Exit For")
                            End If
                            Exit For
                        End If
                        ' A friendly target that is repeated in the next step ends the path there,
                        ' so the group holds it. Example: Data2 = Data3 = 14 with area 14 allied
                        ' makes step 2 set defend to 14 and leave the loop.
                        If r = t And game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime), GetGameDataTurn, False) Then
                            For l = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(l).PreDef = -1 Then
                                    If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(l).AIDefend = r
                                        game.Data.UnitObj(l).AIAttack = -1
                                        game.Data.UnitObj(l).AIFollowup = -1
                                    End If
                                End If
                            Next
                            If tlog = True Then AddLog("Current step Target == Next step Target & FRIENDLY AREA => defensive on this target.")
                            If tlog = True Then
                                AddLog("Exit For")
                            End If
                            FilledDefend = True
                            Exit For
                        End If
                        ' The first enemy-held target becomes the attack. The area before it is
                        ' defended, and the next area is kept as followup when it is enemy-held.
                        If r > 0 Then
                            ' Friendly targets fall through to the next step, so the first
                            ' non-friendly area in the path is the one attacked.
                            If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(r).x, AreaCenter(r).y).Regime), GetGameDataTurn, False) Then
                                For l = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(l).PreDef = -1 Then
                                        If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(l).AIFollowup = -1
                                            If tlog = True Then AddLog("A target area thats enemy")
                                            ' A followup is only kept when the next step is also
                                            ' non-friendly; otherwise it stays -1 from the reset
                                            ' above.
                                            If t > -1 Then
                                                If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(t).x, AreaCenter(t).y).Regime), GetGameDataTurn, False) Then
                                                    game.Data.UnitObj(l).AIFollowup = t
                                                    If tlog = True Then AddLog("Set follow up to next target = " & GetAreaName(t, True))
                                                End If
                                            End If
                                            game.Data.UnitObj(l).AIAttack = r
                                            ' Defend becomes the area just before the target in
                                            ' the path, which for step 1 is CorpsStartLoc.
                                            game.Data.UnitObj(l).AIDefend = x
                                            If tlog = True Then AddLog("Set attack to current target = " & GetAreaName(r, True))
                                            If tlog = True Then AddLog("Set defend to corps location = " & GetAreaName(x, True))
                                        End If
                                    End If
                                Next
                                ' Leaving the loop here means a later step can never replace the
                                ' attack chosen at the first enemy-held target.
                                FilledDefend = True
                                If tlog = True Then
                                    AddLog("Exit För")
                                End If
                                Exit For
                            End If
                        End If
                    Next
                    ' Reached when no step produced an attack or a hold, so each step examined was
                    ' friendly or empty; the group then defends one path area chosen below.
                    If FilledDefend = False Then
                        If tlog = True Then AddLog("Not found yet... but must be only friendly targets in list")
                        ' Scanning runs from Data5 back to Data1. An empty step falls back to the
                        ' step before it, and a step equal to CorpsFirstAreaBattle replaces the
                        ' choice, so the earliest matching step wins over the furthest set step.
                        ' Example: Data1..5 = 10, 12, 15, -1, -1 with first battle 12 gives r = 15
                        ' at step 3, then 12 at step 2; without the match r stays 15.
                        r = BestStrategy.Data5(BestString)
                        If tlog = True Then AddLog("Move Target step 5: " & GetAreaName(r, True))
                        If r > -1 And CorpsFirstAreaBattle(i) = BestStrategy.Data4(BestString) Then
                            r = BestStrategy.Data4(BestString)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(r, True))
                        End If
                        If r = -1 Then
                            r = BestStrategy.Data4(BestString)
                            If tlog = True Then AddLog("Move Target step 4: " & GetAreaName(r, True))
                        End If
                        If r > -1 And CorpsFirstAreaBattle(i) = BestStrategy.Data3(BestString) Then
                            r = BestStrategy.Data3(BestString)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(r, True))
                        End If
                        If r = -1 Then
                            r = BestStrategy.Data3(BestString)
                            If tlog = True Then AddLog("Move Target step 3: " & GetAreaName(r, True))
                        End If
                        If r > -1 And CorpsFirstAreaBattle(i) = BestStrategy.Data2(BestString) Then
                            r = BestStrategy.Data2(BestString)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(r, True))
                        End If
                        If r = -1 Then
                            r = BestStrategy.Data2(BestString)
                            If tlog = True Then AddLog("Move Target step 2: " & GetAreaName(r, True))
                        End If
                        If r > -1 And CorpsFirstAreaBattle(i) = BestStrategy.Data1(BestString) Then
                            r = BestStrategy.Data1(BestString)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(r, True))
                        End If
                        If r = -1 Then
                            r = BestStrategy.Data1(BestString)
                            If tlog = True Then AddLog("Move Target step 1: " & GetAreaName(r, True))
                        End If
                        ' Fallback is cleared because it is recomputed below from the new defend
                        ' area. An r of 0 or -1 leaves the earlier defend in place.
                        If r > 0 Then
                            For l = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(l).PreDef = -1 Then
                                    If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(l).AIFallback = -1
                                        game.Data.UnitObj(l).AIDefend = r
                                        game.Data.UnitObj(l).AIAttack = -1
                                        If tlog = True Then AddLog("attack=-1 and defend has been set to: " & GetAreaName(r, True))
                                        FilledDefend = True
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Any attack target whose centre hex is allied or own is turned into a defend
                    ' of that area, and the followup is dropped.
                    For l = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(l).PreDef = -1 Then
                            If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                If game.Data.UnitObj(l).AIAttack > -1 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(l).AIAttack).x, AreaCenter(game.Data.UnitObj(l).AIAttack).y).Regime), GetGameDataTurn, False) Then
                                        If tlog = True Then AddLog("Error found. Attacking friendly. Attack set to -1, Defend to " & GetAreaName(game.Data.UnitObj(l).AIAttack, True))
                                        game.Data.UnitObj(l).AIDefend = game.Data.UnitObj(l).AIAttack
                                        game.Data.UnitObj(l).AIAttack = -1
                                        game.Data.UnitObj(l).AIFollowup = -1
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If tlog = True Then AddLog("finding fallback...")
                    If GroupName(i) = "6th Army" Then i = i
                    ' The fallback search starts at the centre of the HQ's defend area and looks
                    ' for a friendly area other than that one. It tries SupplyMatrixRealCameFrom
                    ' with the narrow area map first, then SupplyMatrixPrognosisCameFrom with the
                    ' wide area map.
                    Dim HQPos As Integer = GetGroupHQ(i)
                    If HQPos > -1 Then
                        If game.Data.UnitObj(HQPos).AIDefend > -1 Then
                            hexcoord.onmap = True
                            hexcoord.x = AreaCenter(game.Data.UnitObj(HQPos).AIDefend).x
                            hexcoord.y = AreaCenter(game.Data.UnitObj(HQPos).AIDefend).y
                            r = -1
                            ' t holds the defend area so neither trace can return it as its own
                            ' fallback.
                            t = game.Data.UnitObj(HQPos).AIDefend
                            While r = -1 And hexcoord.onmap
                                x = AreaMatrixNarrow(hexcoord.x, hexcoord.y)
                                If x > 0 And x <> t Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(x).x, AreaCenter(x).y).Regime), GetGameDataTurn, False) = True Then
                                        r = x
                                        If tlog = True Then AddLog("tracing back over friendly hexes through supplymatrixrealcamefrom we found fallback region = " & GetAreaName(r, True))
                                    End If
                                End If
                                hexcoord = SupplyMatrixRealCameFrom(hexcoord.x, hexcoord.y)
                            End While
                            If r = -1 Then
                                hexcoord.onmap = True
                                hexcoord.x = AreaCenter(game.Data.UnitObj(HQPos).AIDefend).x
                                hexcoord.y = AreaCenter(game.Data.UnitObj(HQPos).AIDefend).y
                                r = -1
                                While r = -1 And hexcoord.onmap
                                    x = AreaMatrixWide(hexcoord.x, hexcoord.y)
                                    If x > 0 And x <> t Then
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(x).x, AreaCenter(x).y).Regime), GetGameDataTurn, False) = True Then
                                            r = x
                                            If tlog = True Then AddLog("tracing back over ENEMY hexes through supplymatrixprognosiscamefrom we found fallback region = " & GetAreaName(r, True))
                                        End If
                                    End If
                                    hexcoord = SupplyMatrixPrognosisCameFrom(hexcoord.x, hexcoord.y)
                                End While
                            End If


                            ' When neither trace finds a friendly area the fallback stays -1 from
                            ' the earlier resets.
                            If r > -1 Then
                                For l = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(l).PreDef = -1 Then
                                        If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(l).AIFallback = r
                                        End If
                                    End If
                                Next l
                            End If
                        End If
                    End If
                End If

                Dim l3 As Integer
                ' The attack style defaults to 2 for each group unit, whether or not a path record
                ' was found, and is replaced below when a style record exists.
                For l3 = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(l3).PreDef = -1 Then
                        If game.Data.UnitObj(l3).X > -1 And game.Data.UnitObj(l3).AIGroup = i And GetRegime(game.Data.UnitObj(l3).Regime) = GetGameDataTurn() Then
                            game.Data.UnitObj(l3).AIAttackStyle = 2
                        End If
                    End If
                Next l3
                ' Style records are keyed by the group index plus 99000, keeping them apart from
                ' path records; Data1 holds the style value.
                BestString = BestStrategy.FindNr(i + 99000, -1, -1, -1, -1, -1)
                If BestString > -1 Then
                    Dim l4 As Integer
                    For l4 = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(l4).PreDef = -1 Then
                            If game.Data.UnitObj(l4).X > -1 And game.Data.UnitObj(l4).AIGroup = i And GetRegime(game.Data.UnitObj(l4).Regime) = GetGameDataTurn() Then
                                ' Each unit of the group takes the same style here; the
                                ' normalisation below may then change it per unit.
                                game.Data.UnitObj(l4).AIAttackStyle = BestStrategy.Data1(BestString)
                                If tlog = True Then AddLog("Attack Style = " & game.Data.UnitObj(l4).AIAttackStyle.ToString)
                            End If
                        End If
                    Next
                End If
            End If


        Next

        Dim l2 As Integer
        ' In the normalisation pass, current-side non-predefined units with a non-friendly attack
        ' target and style 1 switch to style 3, and those with no attack get style 1. The checks
        ' after this block run for every unit in the list, whatever its side or group.
        For l2 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(l2).PreDef = -1 And GetRegime(game.Data.UnitObj(l2).Regime) = GetGameDataTurn() Then
                If game.Data.UnitObj(l2).AIAttack > -1 Then
                    Dim temp As Integer = game.Data.UnitObj(l2).AIAttack
                    If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(temp).x, AreaCenter(temp).y).Regime), GetGameDataTurn, False) Then
                        If game.Data.UnitObj(l2).AIAttackStyle = 1 Then
                            If tlog = True Then AddLog("Switched attack style from defensive to offensive because the group is ordered to attack enemy hex instead of hold own.")
                            game.Data.UnitObj(l2).AIAttackStyle = 3
                        End If
                    End If
                Else
                    If tlog = True Then AddLog("No Attack target specified so style is overriden with defensive.")
                    game.Data.UnitObj(l2).AIAttackStyle = 1
                End If
            End If
            ' Style 1 never keeps an attack. The attack area becomes defend if no defend was set,
            ' then attack and followup are cleared.
            If game.Data.UnitObj(l2).AIAttackStyle = 1 Then
                If tlog = True Then AddLog("If defensive style then remove attack target.")
                If game.Data.UnitObj(l2).AIAttack > -1 And game.Data.UnitObj(l2).AIDefend = -1 Then
                    game.Data.UnitObj(l2).AIDefend = game.Data.UnitObj(l2).AIAttack
                End If
                game.Data.UnitObj(l2).AIAttack = -1
                game.Data.UnitObj(l2).AIFollowup = -1
            End If
            ' Followup is cleared when it equals defend, fallback or attack, and fallback when it
            ' equals defend. Attack and defend are never compared with each other.
            If game.Data.UnitObj(l2).AIFollowup = game.Data.UnitObj(l2).AIDefend Then
                game.Data.UnitObj(l2).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as defend area")
            End If
            If game.Data.UnitObj(l2).AIFollowup = game.Data.UnitObj(l2).AIFallback Then
                game.Data.UnitObj(l2).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as fallback area")
            End If
            If game.Data.UnitObj(l2).AIFollowup = game.Data.UnitObj(l2).AIAttack Then
                game.Data.UnitObj(l2).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as attack area")
            End If
            If game.Data.UnitObj(l2).AIFallback = game.Data.UnitObj(l2).AIDefend Then
                If tlog = True Then AddLog("removed fallback because it was same as defend area")
                game.Data.UnitObj(l2).AIFallback = -1
            End If
        Next
        ' CorpsSource and CorpsTarget mirror the HQ's final defend and attack. A group without a
        ' defend area uses its start area as source.
        For i = 0 To GroupCounter
            Dim moves As Integer = GetGroupHQ(i)
            If moves > -1 Then
                If tlog = True Then AddLog(GroupName(i) & " ... FALLBACK = " & GetAreaName(game.Data.UnitObj(moves).AIFallback, True) & ", DEF = " & GetAreaName(game.Data.UnitObj(moves).AIDefend, True) & ", ATTACK = " & GetAreaName(game.Data.UnitObj(moves).AIAttack, True) & ", FOLLOWUP= " & GetAreaName(game.Data.UnitObj(moves).AIFollowup, True) & ", STANCE = " & Str(game.Data.UnitObj(moves).AIAttackStyle))
                CorpsSource(i) = game.Data.UnitObj(moves).AIDefend
                CorpsTarget(i) = game.Data.UnitObj(moves).AIAttack
                If CorpsSource(i) = -1 Then CorpsSource(i) = GetStartArea(i)
            End If
        Next

        Dim TopGroupDefID(GroupCounter) As Boolean
        Dim TopGroupAttID(GroupCounter) As Boolean
        For i = 0 To GroupCounter
            TopGroupDefID(i) = True
            TopGroupAttID(i) = True
            If GroupType(i) <= 5 And CorpsStartLoc(i) > 0 Then
                Dim j As Integer
                For j = 0 To GroupCounter
                    If GroupType(j) <= 5 And CorpsStartLoc(j) = CorpsStartLoc(i) Then
                        If CorpsStrength(j) > CorpsStrength(i) Then
                            TopGroupDefID(i) = False
                        End If
                    End If
                    If GroupType(j) <= 5 And game.Data.UnitObj(i).AIAttack = game.Data.UnitObj(j).AIAttack Then
                        If CorpsStrength(j) > CorpsStrength(i) Then
                            TopGroupAttID(i) = False
                        End If
                    End If
                Next
            End If
        Next


        Dim OutOfWayArea As New SimpleList
        ' AirAssigned marks units already moved, so a unit moved into a later group is not moved
        ' again when that group's own pass comes up.
        Dim AirAssigned(game.Data.UnitCounter) As Boolean
        For i = 0 To GroupCounter
            Dim Target As Integer
            Dim HQ As Integer
            ' Air transfer records are keyed by the group index plus 199000, with Data1 naming the
            ' group that receives this group's air units.
            Dim BestString As Integer = BestStrategy.FindNr(i + 199000, -1, -1, -1, -1, -1)
            If BestString > -1 Then
                If BestStrategy.Data1(BestString) > -1 Then
                    Target = BestStrategy.Data1(BestString)
                    WriteLog()
                    If Target > -1 Then
                        Dim HighVPArea As Integer = -1
                        HQ = GetGroupHQ(Target)
                        If HQ > -1 Then
                            ' If the receiving group's HQ lookup returns a unit that is not an HQ,
                            ' that unit's own HQ is used; a -1 there cancels the transfer.
                            If game.Data.UnitObj(HQ).IsHQ = False Then HQ = game.Data.UnitObj(HQ).HQ
                            If HQ > -1 Then
                                Dim l As Integer
                                For l = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(l).PreDef = -1 Then
                                        If AirAssigned(l) = False And game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() And game.Data.UnitObj(l).X > -1 Then
                                            ' Only units for which HasUnitAirSF returns True are
                                            ' moved. Each is attached to the receiving HQ and its
                                            ' AIGroup changed, but its area orders from the old
                                            ' group stay as they are.
                                            If game.HandyFunctionsObj.HasUnitAirSF(l, False, False, False) = True Then
                                                HighVPArea = GetHighestFuzzyVPGroup(i)
                                                game.ProcessingObj.SetUnitHq(l, HQ, False, False)
                                                If tlog = True Then AddLog("Air from " & GroupName(i) & " too " & GroupName(Target))
                                                game.Data.UnitObj(l).AIGroup = Target
                                                AirAssigned(l) = True
                                            End If
                                        End If
                                    End If
                                Next l
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Inertia applies when rule variable 832 is above 0 and the round is past 1. A group whose
        ' previous attack area is still hostile keeps last round's orders instead of switching to
        ' a new attack.
        If game.Data.RuleVar(832) > 0 And game.Data.Round > 1 Then
            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("INERTIA:")
            If tlog = True Then AddLog("")
            For i = 0 To GroupCounter
                Dim moves As Integer = GetGroupHQ(i)
                If moves > -1 Then
                    ' The freshly computed HQ orders are saved before any restore and are what get
                    ' stored in the Group arrays at the end. The next round therefore compares
                    ' against this round's computed plan, not the restored one.
                    Dim TempAttack As Integer = game.Data.UnitObj(moves).AIAttack
                    Dim TempDefend As Integer = game.Data.UnitObj(moves).AIDefend
                    Dim TempFollowup As Integer = game.Data.UnitObj(moves).AIFollowup
                    Dim TempFallback As Integer = game.Data.UnitObj(moves).AIFallback
                    ' Restoring needs all of these: a previous attack, a new attack that differs
                    ' from it, a group that is offensive (style 3) or has Attacker set, and a new
                    ' attack that is not last round's followup, since that would mean the group
                    ' advanced as planned. Example: last attack 8 with followup 9 and new attack 9
                    ' leaves the new orders.
                    If GroupAttack(i) > 0 And GroupAttack(i) <> game.Data.UnitObj(moves).AIAttack And (game.Data.UnitObj(moves).AIAttackStyle = 3 Or Attacker = True) And GroupAttack(i) <= AreaCount And game.Data.UnitObj(moves).AIAttack <> GroupFollowUp(i) Then
                        If AreaIsExtra(GroupAttack(i)) = False Then
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(AreaCenter(GroupAttack(i)).x, AreaCenter(GroupAttack(i)).y).Regime, game.Data.Turn) = True Then
                                Dim l As Integer
                                For l = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(l).PreDef = -1 Then
                                        If game.Data.UnitObj(l).AIGroup = i And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() And game.Data.UnitObj(l).X > -1 Then
                                            ' All four stored areas must lie within AreaCount
                                            ' before they are written back; otherwise this unit
                                            ' keeps its new orders.
                                            If GroupAttack(i) <= AreaCount And GroupDefend(i) <= AreaCount And GroupFollowUp(i) <= AreaCount And GroupFallBack(i) <= AreaCount Then
                                                If tlog = True Then AddLog("Inertia called on " & GroupName(i) & ". new defend=" & GetAreaName(GroupDefend(i), True) & ", new attack=" & GetAreaName(GroupAttack(i), True))
                                                game.Data.UnitObj(l).AIAttack = GroupAttack(i)
                                                game.Data.UnitObj(l).AIDefend = GroupDefend(i)
                                                game.Data.UnitObj(l).AIFollowup = GroupFollowUp(i)
                                                game.Data.UnitObj(l).AIFallback = GroupFallBack(i)
                                            Else
                                                l = l
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    moves = GetGroupHQ(i)
                    GroupAttack(i) = TempAttack
                    GroupDefend(i) = TempDefend
                    GroupFollowUp(i) = TempFollowup
                    GroupFallBack(i) = TempFallback
                End If
            Next
        Else
            ' This branch is reached with the rule variable at 1 only when the round is 1 or less.
            ' The Group arrays are seeded from the HQ orders so the next round has something to
            ' compare against.
            If game.Data.RuleVar(832) = 1 Then
                If tlog = True Then AddLog("")
                If tlog = True Then AddLog("INERTIA: active. but this is round 1")
                If tlog = True Then AddLog("")
                For i = 0 To GroupCounter
                    Dim moves As Integer = GetGroupHQ(i)
                    If moves > -1 Then
                        GroupAttack(i) = game.Data.UnitObj(moves).AIAttack
                        GroupDefend(i) = game.Data.UnitObj(moves).AIDefend
                        GroupFollowUp(i) = game.Data.UnitObj(moves).AIFollowup
                        GroupFallBack(i) = game.Data.UnitObj(moves).AIFallback
                    End If
                Next
            Else
                If tlog = True Then AddLog("")
                If tlog = True Then AddLog("INERTIA: not active. you can set with rulevar if you want.")
                If tlog = True Then AddLog("")
            End If
        End If
        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("TEMPORARY TRANSFERS:")
        If tlog = True Then AddLog("")
        Dim l5 As Integer
        ' TempGroup is reset for all units on each call, so it only records transfers made during
        ' this call.
        For l5 = 0 To game.Data.UnitCounter
            game.Data.UnitObj(l5).TempGroup = -1
        Next l5


        ' Every ordered pair of groups with HQs, the same start area and identical HQ attack,
        ' defend and followup is compared. Units of k, the group with lower CorpsLandStrength,
        ' move to the stronger group i. A group never pairs with itself because its strength is
        ' never greater than its own.
        For i = 0 To GroupCounter
            Dim k As Integer
            For k = 0 To GroupCounter
                Dim GroupHQI As Integer = GetGroupHQ(i)
                Dim GroupHQK As Integer = GetGroupHQ(k)

                If GroupHQI > -1 And GroupHQK > -1 Then
                    If CorpsStartLoc(i) = CorpsStartLoc(k) Then
                        If game.Data.UnitObj(GroupHQI).AIAttack = game.Data.UnitObj(GroupHQK).AIAttack Then
                            If game.Data.UnitObj(GroupHQI).AIDefend = game.Data.UnitObj(GroupHQK).AIDefend Then
                                If game.Data.UnitObj(GroupHQI).AIFollowup = game.Data.UnitObj(GroupHQK).AIFollowup Then
                                    If CorpsLandStrength(i) > CorpsLandStrength(k) Then
                                        Dim l As Integer
                                        For l = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(l).AIGroup = k And GetRegime(game.Data.UnitObj(l).Regime) = GetGameDataTurn() Then
                                                If game.Data.UnitObj(l).X > -1 And game.Data.UnitObj(l).PreDef = -1 Then
                                                    ' Moves continue while GetGroupUnits(i) is below
                                                    ' STRATEGY_MINIMUMEPATURN for units whose
                                                    ' TempCategory is not 2 or 3, or below 60 for those
                                                    ' whose TempCategory is 2 or 3.
                                                    If GetGroupUnits(i) < STRATEGY_MINIMUMEPATURN And Not (game.Data.UnitObj(l).TempCategory = 2 Or game.Data.UnitObj(l).TempCategory = 3) Then
                                                        ' k's HQ unit is kept in k when it really is an HQ,
                                                        ' so group k still has its HQ after the transfer.
                                                        If l <> GroupHQK Or Not game.Data.UnitObj(GroupHQK).IsHQ Then
                                                            game.Data.UnitObj(l).AIGroup = i
                                                            ' TempGroup keeps the first group a unit came from,
                                                            ' so a unit moved on again from i to a further group
                                                            ' still reports k as its origin.
                                                            If game.Data.UnitObj(l).TempGroup = -1 Then game.Data.UnitObj(l).TempGroup = k
                                                            If tlog = True Then AddLog("TEMPORARILY TRANSFER " & game.Data.UnitObj(l).Name & ", ORIGNAL FROM= " & GroupName(game.Data.UnitObj(l).TempGroup) & ", NOW FROM " & GroupName(k) & " TO " & GroupName(i))
                                                        End If
                                                    ElseIf GetGroupUnits(i) < 60 _
                                                        And (game.Data.UnitObj(l).TempCategory = 2 Or game.Data.UnitObj(l).TempCategory = 3) Then
                                                        If l <> GroupHQK Or Not game.Data.UnitObj(GroupHQK).IsHQ Then
                                                            game.Data.UnitObj(l).AIGroup = i
                                                            If game.Data.UnitObj(l).TempGroup = -1 Then game.Data.UnitObj(l).TempGroup = k
                                                            If tlog = True Then AddLog("TEMPORARILY TRANSFER " & game.Data.UnitObj(l).Name & ", ORIGNAL FROM= " & GroupName(game.Data.UnitObj(l).TempGroup) & ", NOW FROM " & GroupName(k) & " TO " & GroupName(i))
                                                        End If

                                                    End If
                                                End If
                                            End If

                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next k

        Next i


    End Sub

End Class
