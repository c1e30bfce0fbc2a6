' Area-level helpers for the AI. They pick a random neighbouring area, count or VP-weight hostile
' and friendly neighbours, and build hex-sized matrices for supply and the advance axis. The
' neighbour counters walk each area's AreaSupplyBorder list, while the random picker scans every
' area against AreaBorder. The matrix builders all rely on
' game.HandyFunctionsObj.MakeMovePrediction2 and read game.EditObj.TempValue(0) or TempCameFrom(0)
' straight after each call, before the next prediction runs. Their results are stored in
' class-level arrays (SupplyCounterMatrix, SupplyTempOwnerMatrix, AdvanceAxisMatrix,
' FullAdvanceMatrix, ptemp, ptemp2), which are re-dimensioned to the map size on every call.
Option Strict Off
Option Explicit On

Partial Public Class NewAIClass



    ''' <summary>
    ''' Picks a random qualifying area in two passes. The first pass counts the areas that pass the
    ''' filter. A random rank from 1 to that count is drawn, and the second pass returns the area
    ''' holding that rank. The result is 0 when nothing qualifies, and area 0 is never a candidate
    ''' because both scans start at 1. The not1 to not5 arguments exclude up to five areas,
    ''' tAreaGroup restricts the result to one AreaGroup, and grp turns on the corps-specific
    ''' reachability tests.
    ''' </summary>
    Public Function GetRandomAreaNeighbour(nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer
        Dim in1 As Integer

        Dim counter As Integer
        Dim z As Integer
        Dim target As Integer

        counter = 0

        ' For a corps standing in its own or an allied area that has no friendly supply, the whole
        ' choice is handed to GetRandomAreaNeighbour_broad, with allowsame forced to True.
        If grp > -1 Then
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, AreaOwner(nr), False) = True AndAlso FriendlySupply(nr) = 0 Then
                Return GetRandomAreaNeighbour_broad(nr, not1, not2, not3, not4, not5, grp, True, tAreaGroup)
            End If
        End If


        ' An area is accepted when it is in the requested group, and its AreaBorder value with nr
        ' is from 1 to 98 (or it is nr itself with allowsame set). Its centre hex must not be
        ' sleeping-and-not-hostile, and its centre regime must not be neutral to the regime of
        ' nr's centre. VB's And binds tighter than Or, so the border test reads (>0 And <99) Or
        ' (same and allowed).
        For z = 1 To AreaCenter.GetUpperBound(0)
            If (tAreaGroup = -1 Or tAreaGroup = AreaGroup(z)) AndAlso (AreaBorder(nr, z) > 0 And AreaBorder(nr, z) < 99 Or (nr = z And allowsame = True)) AndAlso Not (allowsame = False And nr = z) AndAlso Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(z).x, AreaCenter(z).y).Regime) = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), game.Data.MapObj(0).HexObj(AreaCenter(z).x, AreaCenter(z).y).Regime) = False) AndAlso Not (game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(z).x, AreaCenter(z).y).Regime))) Then

                in1 = 1

                ' Any of the up to five excluded areas is rejected, but only at this point; the nr
                ' = z step below can still readmit nr.
                If not1 = z Or not2 = z Or not3 = z Or not4 = z Or not5 = z Then
                    in1 = 0
                End If

                If grp > -1 Then

                    ' The distance test runs only when grp is within HisAreaDistance's first
                    ' dimension. A distance of 999 or more then rejects the area.
                    If HisAreaDistance.GetUpperBound(0) >= grp Then
                        If HisAreaDistance(grp, z) >= 999 Then
                            in1 = 0
                        End If
                    End If

                    ' A corps without engineers cannot take a neighbour whose AreaBorderNoBridge
                    ' value with nr is 0.
                    If CorpsEngineer(grp) = False AndAlso AreaBorderNoBridge(nr, z) = 0 Then
                        in1 = 0
                    End If

                    ' With a group given, nr itself always counts, which overrides both the
                    ' exclusion list and the distance test above.
                    If nr = z Then
                        in1 = 1
                    End If

                End If

                If in1 = 1 Then
                    counter += 1
                End If
            End If

        Next

        If counter > 0 Then
            ' Int(counter * Rnd()) + 1 lies in 1..counter. For example, with counter 3 and Rnd
            ' 0.5, Int(1.5) + 1 gives 2, so the second qualifying area is returned.
            target = CInt(Int(counter * Rnd()) + 1)

            counter = 0
            ' The second pass returns the target-th area it accepts.
            For z = 1 To AreaCenter.GetUpperBound(0)
                ' This filter must stay identical to the first pass. If the two disagree, the
                ' drawn rank may never be reached and the function falls through to 0.
                If (tAreaGroup = -1 Or tAreaGroup = AreaGroup(z)) AndAlso (AreaBorder(nr, z) > 0 And AreaBorder(nr, z) < 99 Or (nr = z And allowsame = True)) AndAlso Not (allowsame = False And nr = z) AndAlso Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(z).x, AreaCenter(z).y).Regime) = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), game.Data.MapObj(0).HexObj(AreaCenter(z).x, AreaCenter(z).y).Regime) = False) AndAlso Not (game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(z).x, AreaCenter(z).y).Regime))) Then

                    in1 = 1

                    If not1 = z Or not2 = z Or not3 = z Or not4 = z Or not5 = z Then
                        in1 = 0
                    End If


                    If grp > -1 Then

                        If HisAreaDistance.GetUpperBound(0) >= grp Then
                            If HisAreaDistance(grp, z) >= 999 Then
                                in1 = 0
                            End If
                        End If

                        If CorpsEngineer(grp) = False AndAlso AreaBorderNoBridge(nr, z) = 0 Then
                            in1 = 0
                        End If

                        If nr = z Then
                            in1 = 1
                        End If

                    End If


                    If in1 = 1 Then
                        counter += 1

                        If counter = target Then
                            Return z
                        End If 'gefunden
                    End If
                End If
            Next

            ' Reached only when the second pass accepts fewer areas than the first pass counted.
            Return 0


        Else

            Return 0

        End If

    End Function


    ''' <summary>
    ''' Counts every area z from 1 upward with any positive AreaBorder value with nr. Unlike the
    ''' random picker, this includes values of 99 and above.
    ''' </summary>
    Public Function GetAreaNeighbourCount(nr As Integer) As Integer

        Dim z As Integer

        Dim counter As Integer
        counter = 0
        For z = 1 To AreaCenter.GetUpperBound(0)

            If AreaBorder(nr, z) > 0 Then
                counter += 1
            End If


        Next

        Return counter

    End Function




    ''' <summary>
    ''' AreaSupplyBorderCount(nr) is used as an inclusive upper index, so entries 0 through that
    ''' value are read. A hostile neighbour is counted only when the side whose turn it is owns
    ''' either nr or the neighbour, so hostility between two other regimes adds nothing.
    ''' </summary>
    Public Function GetAreaEnemyNeighbourCount(nr As Integer) As Integer

        Dim z As Integer
        Dim x As Integer

        Dim counter As Integer
        counter = 0
        For z = 0 To AreaSupplyBorderCount(nr)

            If AreaBorder(nr, AreaSupplyBorder(nr, z)) > 0 Then
                x = AreaSupplyBorder(nr, z)
                ' Both sides of this And are evaluated, so IsHostileNotSelf2 is called even when
                ' the owners are equal.
                If AreaOwner(nr) <> AreaOwner(x) And game.HandyFunctionsObj.IsHostileNotSelf2(AreaOwner(nr), AreaOwner(x)) Then
                    If GetGameDataTurn = AreaOwner(nr) Or GetGameDataTurn = AreaOwner(x) Then
                        counter += 1
                    Else
                        counter = counter
                    End If


                End If
            End If
        Next

        Return counter

    End Function

    ''' <summary>
    ''' Returns a sum of AreaFuzzyVP values, not a count. Unlike GetAreaEnemyNeighbourCount, there
    ''' is no test for different owners or for the side whose turn it is. Any neighbour whose owner
    ''' is hostile to nr's owner adds its VP.
    ''' </summary>
    Public Function GetAreaEnemyNeighbourCountFuzzyVP(nr As Integer) As Integer

        Dim z As Integer
        Dim x As Integer

        Dim counter As Integer
        counter = 0
        For z = 0 To AreaSupplyBorderCount(nr)

            If AreaBorder(nr, AreaSupplyBorder(nr, z)) > 0 Then
                x = AreaSupplyBorder(nr, z)
                If game.HandyFunctionsObj.IsHostileNotSelf2(AreaOwner(nr), AreaOwner(x)) Then
                    counter += AreaFuzzyVP(x)
                End If
            End If
        Next

        Return counter

    End Function

    ''' <summary>
    ''' Counts bordering neighbours whose owner, mapped through GetRegime, is exactly the regime
    ''' whose turn it is. Allies are not counted here; GetAreaFriendlyNeighbourCount2 counts them.
    ''' </summary>
    Public Function GetAreaFriendlyNeighbourCount(nr As Integer) As Integer

        Dim z As Integer

        Dim counter As Integer
        counter = 0
        For z = 0 To AreaSupplyBorderCount(nr)

            If AreaBorder(nr, AreaSupplyBorder(nr, z)) > 0 And GetGameDataTurn = GetRegime(AreaOwner(AreaSupplyBorder(nr, z))) Then
                counter += 1

            End If
        Next

        Return counter

    End Function


    ''' <summary>
    ''' Same walk as GetAreaFriendlyNeighbourCount, but an owner that is allied or self with the
    ''' side whose turn it is also counts.
    ''' </summary>
    Public Function GetAreaFriendlyNeighbourCount2(nr As Integer) As Integer

        Dim z As Integer

        Dim counter As Integer
        counter = 0
        For z = 0 To AreaSupplyBorderCount(nr)

            If AreaBorder(nr, AreaSupplyBorder(nr, z)) > 0 And game.HandyFunctionsObj.IsAlliedOrSelf(GetGameDataTurn, GetRegime(AreaOwner(AreaSupplyBorder(nr, z))), False) = True Then
                counter += 1

            End If
        Next

        Return counter

    End Function


    ''' <summary>
    ''' Sums AreaFuzzyVP over neighbours owned exactly by the regime whose turn it is, using the
    ''' same owner test as GetAreaFriendlyNeighbourCount.
    ''' </summary>
    Public Function GetAreaFriendlyNeighbourFuzzyVPCount(nr As Integer) As Integer

        Dim z As Integer

        Dim counter As Integer
        counter = 0
        For z = 0 To AreaSupplyBorderCount(nr)

            If AreaBorder(nr, AreaSupplyBorder(nr, z)) > 0 And GetGameDataTurn = GetRegime(AreaOwner(AreaSupplyBorder(nr, z))) Then
                counter += AreaFuzzyVP(AreaSupplyBorder(nr, z))

            End If
        Next

        Return counter

    End Function


    ''' <summary>
    ''' True only if three things hold: the area's centre hex regime and regnr map to the same
    ''' GetRegime value, the centre hex has a location (index above -1), and that location's type
    ''' has MaxProd above 0.
    ''' </summary>
    Public Function IsAreaSupplySource(i As Integer, regnr As Integer) As Boolean

        Dim loc As Integer
        loc = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Location
        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetRegime(regnr) Then
            If loc > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False

        End If

    End Function


    ''' <summary>
    ''' The value is accumulated in the function name itself, starting at 0. Each regime slot entry
    ''' can add or subtract 2000, so the result lies between -8000 and +8000. For example, one entry
    ''' that gains and one that loses give 0.
    ''' </summary>
    Public Function GetScoreForReconquestOfImportance() As Integer

        Dim i As Integer
        Dim regnr As Integer
        Dim att As Integer

        GetScoreForReconquestOfImportance = 0

        ' RuleVar(335) is the base slot index of four groups of four RegimeSlot values. Offset +0
        ' and +1 give a hex x and y, and offset +3 above 0 marks the group as active.
        If game.Data.RuleVar(335) > 0 Then
            For i = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 3 + i * 4) > 0 Then

                    regnr = game.Data.MapObj(0).HexObj(game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4)).Regime
                    att = TempCounterOwner(game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4))

                    ' Adds 2000 when the hex is held by a regime that is not allied to the side
                    ' whose turn it is, but TempCounterOwner at that hex is allied. The opposite
                    ' case below subtracts 2000.
                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(regnr), GetGameDataTurn, False) = False AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(att), GetGameDataTurn, False) = True Then
                        GetScoreForReconquestOfImportance += 2000
                    End If

                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(regnr), GetGameDataTurn, False) = True AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(att), GetGameDataTurn, False) = False Then
                        GetScoreForReconquestOfImportance -= 2000
                    End If


                End If

            Next

        End If


    End Function

    ''' <summary>
    ''' Builds SupplyCounterMatrix as the per-hex minimum of the prediction values from each active
    ''' regime-slot hex. Hexes reached by no prediction stay at 9999. The whole matrix stays at 9999
    ''' when RuleVar(335) is 0 or no slot is active.
    ''' </summary>
    Public Sub MakeSupplyCounterOwnerMatrix() 'Supply malus

        Dim h As Integer
        Dim k As Integer
        Dim tempmap(,) As Integer
        Dim tempr(,) As Integer
        Dim z As Integer

        ReDim tempmap(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tempr(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyCounterMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For h = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                ' 9999 is the starting value, so the first prediction value below it always
                ' replaces it.
                SupplyCounterMatrix(h, k) = 9999

                tempmap(h, k) = 0
            Next
        Next


        If game.Data.RuleVar(335) > 0 Then
            For z = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 3 + z * 4) > 0 Then

                    ' The min-merge below reads game.EditObj.TempValue(0) right after this call,
                    ' so it takes the values this prediction produced for this slot's start hex.
                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + z * 4), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + z * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, True, False, True, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                    For h = 0 To game.Data.MapObj(0).MapWidth
                        For k = 0 To game.Data.MapObj(0).MapHeight
                            If SupplyCounterMatrix(h, k) > game.EditObj.TempValue(0).Value(h, k) Then
                                SupplyCounterMatrix(h, k) = game.EditObj.TempValue(0).Value(h, k)
                            End If
                        Next
                    Next

                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Same procedure as MakeSupplyCounterOwnerMatrix, writing SupplyTempOwnerMatrix instead. The
    ''' MakeMovePrediction2 call differs only in one boolean argument, the one just before the first
    ''' -1, which is True here and False there.
    ''' </summary>
    Public Sub MakeSupplyTempOwnerMatrix() 'Supply malus

        Dim h As Integer
        Dim k As Integer
        Dim tempmap(,) As Integer
        Dim tempr(,) As Integer
        Dim z As Integer

        ReDim tempmap(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim tempr(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyTempOwnerMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For h = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                SupplyTempOwnerMatrix(h, k) = 9999

                tempmap(h, k) = 0
            Next
        Next


        If game.Data.RuleVar(335) > 0 Then
            For z = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 3 + z * 4) > 0 Then

                    ' Each active slot's prediction is merged before the next one overwrites
                    ' game.EditObj.TempValue(0).
                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + z * 4), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + z * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, True, False, True, True, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                    For h = 0 To game.Data.MapObj(0).MapWidth
                        For k = 0 To game.Data.MapObj(0).MapHeight
                            If SupplyTempOwnerMatrix(h, k) > game.EditObj.TempValue(0).Value(h, k) Then
                                SupplyTempOwnerMatrix(h, k) = game.EditObj.TempValue(0).Value(h, k)
                            End If
                        Next
                    Next

                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Picks one hex of the defined area. Every hex whose AreaCode at the area's Slot equals the
    ''' area's Code is weighted, the list is sorted, and entry 0 is returned. The result has onmap
    ''' False when no hex matches.
    ''' </summary>
    Public Function GetDefindedAreaCapitol(areanr As Integer) As Coordinate

        Dim i As Integer
        Dim j As Integer
        Dim sortlist As New SimpleList
        Dim counter As Integer
        Dim weight As Integer

        counter = 0

        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.AreaObj(areanr).Code = game.Data.MapObj(0).HexObj(i, j).AreaCode(game.Data.AreaObj(areanr).Slot) Then
                    weight = 0
                    counter += 1
                    If game.Data.MapObj(0).HexObj(i, j).Location > -1 Then

                        ' A location gives a weight of ROLEARMOUR, and VP adds VP times
                        ' ROLEARMOUR. For example, a location hex with 2 VP weighs 3 * ROLEARMOUR.
                        weight = ROLEARMOUR
                    End If
                    If game.Data.MapObj(0).HexObj(i, j).VP > 0 Then

                        weight += game.Data.MapObj(0).HexObj(i, j).VP * ROLEARMOUR

                    End If

                    ' The weight is the sort key, and the hex coordinates travel in Data1 and
                    ' Data2.
                    sortlist.Add(counter, weight, i, j, 0, 0, 0, True, False)

                End If

            Next
        Next

        ' Which hex ends up at index 0 depends on the order SimpleList.Sort gives the weights.
        sortlist.Sort()

        GetDefindedAreaCapitol.onmap = False

        If sortlist.Counter > -1 Then
            GetDefindedAreaCapitol.onmap = True
            GetDefindedAreaCapitol.x = sortlist.Data1(0)
            GetDefindedAreaCapitol.y = sortlist.Data2(0)
        End If

    End Function

    ''' <summary>
    ''' Builds the operational group's advance axis from its HQ's AI areas (fallback, defend,
    ''' attack, followup). AdvanceAxisMatrix marks hexes on the traced paths, and FullAdvanceMatrix
    ''' holds descending path scores spread outwards at three quarters per step. The last stage
    ''' grows the axis into rings limited by supply.
    ''' </summary>
    Public Sub MakeAdvanceAxisMatrix()

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim a As Integer
        Dim target As Coordinate
        Dim Start As Coordinate
        Dim hq As Integer
        Dim efcr As Coordinate
        Dim x As Integer
        Dim tempmatrix(,) As Integer
        Dim change As Integer

        ' Every matrix is re-dimensioned and reset before any early exit, so callers always see
        ' map-sized arrays. After an exit, AdvanceAxisMatrix is all -1 and the others are all 0.
        ReDim AdvanceAxisMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim FullAdvanceMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim ptemp(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim ptemp2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


        target.x = -1
        Start.x = -1

        hq = GetGroupHQ(OpGroup)

        Dim temp As Coordinate

        Dim nocoa As New Coordinate
        nocoa.onmap = False


        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                AdvanceAxisMatrix(i, j) = -1
                FullAdvanceMatrix(i, j) = 0
                ptemp(i, j) = 0
                ptemp2(i, j) = 0
            Next
        Next


        ' An AI area index beyond AreaCount ends the build with the reset matrices.
        If game.Data.UnitObj(hq).AIDefend > AreaCount Then Exit Sub
        If game.Data.UnitObj(hq).AIFallback > AreaCount Then Exit Sub
        If game.Data.UnitObj(hq).AIAttack > AreaCount Then Exit Sub
        If game.Data.UnitObj(hq).AIFollowup > AreaCount Then Exit Sub

        ' Each leg predicts movement from Start toward target, then follows TempCameFrom links
        ' back from target, setting AdvanceAxisMatrix to 0 on every hex. The Start hex itself is
        ' left out, because the walk stops on reaching it. Up to three legs run, and Start and
        ' target are left holding the last leg that ran.
        If game.Data.UnitObj(hq).AIFallback > -1 And game.Data.UnitObj(hq).AIDefend > -1 Then 'defend to fallback
            Start = AreaCenter(game.Data.UnitObj(hq).AIFallback)
            target = AreaCenter(game.Data.UnitObj(hq).AIDefend)


            If Start.onmap = True And target.onmap = True Then

                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), Start.x, Start.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, target.x, target.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                temp = target
                nocoa = target
                AdvanceAxisMatrix(temp.x, temp.y) = 0
                temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)

                Do While temp.onmap = True
                    If temp.x = Start.x And temp.y = Start.y Then Exit Do
                    AdvanceAxisMatrix(temp.x, temp.y) = 0
                    temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)
                Loop
            End If

        End If


        If game.Data.UnitObj(hq).AIDefend > -1 And game.Data.UnitObj(hq).AIAttack > -1 Then 'DEFEND TO ATTACK
            Start = AreaCenter(game.Data.UnitObj(hq).AIDefend)
            target = AreaCenter(game.Data.UnitObj(hq).AIAttack)


            If Start.onmap = True And target.onmap = True Then

                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), Start.x, Start.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, target.x, target.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                temp = target
                nocoa = target
                AdvanceAxisMatrix(temp.x, temp.y) = 0
                temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)

                Do While temp.onmap = True
                    If temp.x = Start.x And temp.y = Start.y Then Exit Do
                    AdvanceAxisMatrix(temp.x, temp.y) = 0
                    temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)
                Loop
            End If
        End If


        ' The attack-to-followup leg runs only when the attack area's centre hex has a regime,
        ' that is, its Regime is not -1.
        If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(hq).AIAttack).x, AreaCenter(game.Data.UnitObj(hq).AIAttack).y).Regime <> -1 Then
            Start = AreaCenter(game.Data.UnitObj(hq).AIAttack)
            target = AreaCenter(game.Data.UnitObj(hq).AIFollowup)


            If Start.onmap = True And target.onmap = True Then

                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), Start.x, Start.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, target.x, target.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                temp = target
                nocoa = target
                AdvanceAxisMatrix(temp.x, temp.y) = 0
                temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)

                Do While temp.onmap = True
                    If temp.x = Start.x And temp.y = Start.y Then Exit Do
                    AdvanceAxisMatrix(temp.x, temp.y) = 0
                    temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)
                Loop
            End If
        End If

        ' Start.x and target.x remain -1 unless at least one leg ran. This reverse prediction from
        ' target lets the walk go from Start back toward target, zeroing FullAdvanceMatrix and
        ' counting the hexes in k.
        If Start.x > -1 And target.x > -1 Then

            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), target.x, target.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, Start.x, Start.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
            temp = Start
            FullAdvanceMatrix(temp.x, temp.y) = 0
            k += 1
            temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)

            Do While temp.onmap = True
                If temp.x = target.x And temp.y = target.y Then Exit Do
                FullAdvanceMatrix(temp.x, temp.y) = 0
                k += 1
                temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)
            Loop


            ' When a followup leg exists, a second path from the defend area's centre (or the
            ' corps location's centre if there is no defend area) back to Start is also zeroed and
            ' counted in k.
            If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(hq).AIAttack).x, AreaCenter(game.Data.UnitObj(hq).AIAttack).y).Regime <> -1 Then
                efcr.x = -1
                If game.Data.UnitObj(hq).AIDefend > -1 Then
                    efcr = AreaCenter(game.Data.UnitObj(hq).AIDefend)
                Else
                    If CorpsLoc(OpGroup) > -1 Then
                        efcr = AreaCenter(CorpsLoc(OpGroup))
                    End If
                End If

                If efcr.x > -1 Then

                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), Start.x, Start.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, efcr.x, efcr.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                    FullAdvanceMatrix(efcr.x, efcr.y) = 0
                    k += 1
                    temp = game.EditObj.TempCameFrom(0).Value(efcr.x, efcr.y)

                    Do While temp.onmap = True
                        If temp.x = Start.x And temp.y = Start.y Then Exit Do
                        FullAdvanceMatrix(temp.x, temp.y) = 0
                        k += 1
                        temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)
                    Loop

                End If


            End If


        End If


        If Start.x > -1 And target.x > -1 Then


            ' k now holds the number of hexes zeroed above, plus 3. For example, 5 traced hexes
            ' give 8, so target scores 8, the hex before it 7, and so on, decreasing toward Start.
            k += 3

            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), Start.x, Start.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, target.x, target.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
            temp = target
            FullAdvanceMatrix(temp.x, temp.y) = k
            k -= 1
            temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)

            Do While temp.onmap = True
                If temp.x = Start.x And temp.y = Start.y Then Exit Do
                FullAdvanceMatrix(temp.x, temp.y) = k
                k -= 1
                temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)
            Loop


            If game.Data.UnitObj(hq).AIAttack > -1 And game.Data.UnitObj(hq).AIFollowup > -1 Then
                efcr.x = -1

                If game.Data.UnitObj(hq).AIDefend > -1 Then
                    efcr = AreaCenter(game.Data.UnitObj(hq).AIDefend)
                Else
                    If CorpsLoc(OpGroup) > -1 Then
                        efcr = AreaCenter(CorpsLoc(OpGroup))
                    End If
                End If

                If efcr.x > -1 Then

                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), efcr.x, efcr.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, Start.x, Start.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                    ' The scores keep falling from Start back toward the defend or corps centre,
                    ' so the highest values sit at the leg's target end.
                    nocoa = efcr
                    temp = Start
                    FullAdvanceMatrix(temp.x, temp.y) = k
                    k -= 1
                    temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)

                    Do While temp.onmap = True
                        If temp.x = nocoa.x And temp.y = nocoa.y Then Exit Do
                        FullAdvanceMatrix(temp.x, temp.y) = k
                        k -= 1
                        temp = game.EditObj.TempCameFrom(0).Value(temp.x, temp.y)
                    Loop

                End If

            End If


        End If

        ' Spreads the scores outward until nothing changes. Each positive hex is processed once
        ' (tempmatrix marks it) and offers 0.75 of its value to unprocessed neighbours whose value
        ' is still 0 or less. For example, 8 gives 6, and 6 gives 4 because 4.5 rounds to the even
        ' integer. The loop ends once every positive hex has been processed.
        x = 1
        ReDim tempmatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


        Do Until x = 0

            x = 0

            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight

                    If tempmatrix(i, j) = 0 Then


                        If FullAdvanceMatrix(i, j) > 0 Then


                            For change = 1 To 6

                                target = game.HandyFunctionsObj.HexNeighbour(i, j, 0, change)
                                If target.onmap = True Then

                                    If tempmatrix(target.x, target.y) = 0 And FullAdvanceMatrix(target.x, target.y) <= 0 Then

                                        ' A neighbour that already holds a positive value is never
                                        ' overwritten, so the first hex to reach it sets its
                                        ' value.
                                        If CInt(FullAdvanceMatrix(i, j) * 0.75) > FullAdvanceMatrix(target.x, target.y) Then
                                            FullAdvanceMatrix(target.x, target.y) = FullAdvanceMatrix(i, j) * 0.75
                                            x = 1
                                        End If

                                    End If
                                End If
                            Next
                            tempmatrix(i, j) = 1
                        End If

                    End If

                Next
            Next
        Loop

        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ptemp(i, j) = 0
                If AdvanceAxisMatrix(i, j) > -1 Then

                    ' Axis hexes in supply below RuleVar(53) become ring-1 seeds. Axis hexes at or
                    ' above it leave AdvanceAxisMatrix (set to -1) but stay in ptemp2 as hexes the
                    ' rings may still enter.
                    If SupplyMatrixReal(i, j) < game.Data.RuleVar(53) Then
                        ptemp(i, j) = 1
                        ptemp2(i, j) = 1
                    Else
                        AdvanceAxisMatrix(i, j) = -1
                        ptemp2(i, j) = 1
                    End If

                End If
            Next
        Next


        ' Grows rings through ptemp2 hexes for up to four rounds. In round a, each hex at ring a
        ' gives ring a+1 to unreached ptemp2 neighbours and takes a as its own AdvanceAxisMatrix
        ' value. k is reused here as a loop variable because its earlier count is no longer
        ' needed.
        a = 0
        Do
            x = 0
            a += 1
            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight

                    If ptemp(i, j) = a Then

                        For k = 1 To 6

                            target = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            ' Only hexes in ptemp2 (the original axis) can be entered, so the
                            ' rings never leave the traced paths.
                            If target.onmap = True And ptemp(target.x, target.y) = 0 And ptemp2(target.x, target.y) = 1 Then
                                ptemp(target.x, target.y) = a + 1
                                AdvanceAxisMatrix(i, j) = a
                                x = 1
                            End If
                        Next
                    End If
                Next
            Next

        Loop While x = 1 And a < 4


    End Sub


End Class
