' Divides the hex map into numbered areas for the AI and works out how those areas connect.
' MakeAreaMatrix first labels connected sea zones. It then repeats one numbering pass four times,
' each time seeding areas from the areas that IsHexArea reports and from stand-alone location or
' VP hexes, and flooding them outward under different rules: wide, narrow (same regime),
' no-bridge, and a final pass that records river bridges. Every numbering pass uses the same scan
' order and the same tests, so area N means the same area in each pass, and border matrices built
' in different passes can be indexed together. Afterwards it adds extra areas for wide-only land
' outside the fog-of-war reach, enlarges every border matrix to the new count, and fills sea
' borders, fuzzy VP, defensive values and the log.
Imports System.Math

Partial Public Class NewAIClass

    ''' <summary>
    ''' tlog only switches the AddLog output; screenshots also need ScreenyLog. Each call rebuilds
    ''' from scratch the class fields this method writes: sea zones, area counts, centres, bridges,
    ''' both area matrices, every border matrix, SeaBorder, AreaFuzzyVP, AreaDefensive, AreaIsExtra
    ''' and CorpsTopRatio. AreaMatrixNarrow and AreaMatrixWide are not resized here, so they must
    ''' already span the map before the call.
    ''' </summary>
    Public Sub MakeAreaMatrix(ByVal tlog As Boolean)

        Dim id As Integer
        Dim DistanceMin As Integer
        Dim Distance As Integer
        ' IsGood is not changed anywhere below. The location test in each numbering pass therefore
        ' reduces to whether the hex's location type is not buildable.
        Dim IsGood As Boolean = True
        Dim sDiff As Integer
        Dim sID2 As Integer
        Dim ftest As Integer
        Dim aID As Integer
        ' During each hex pass, HelpMatrix holds the area number of every hex, with 0 meaning
        ' unclaimed. Near the end it is reused as a square scratch matrix for copying the border
        ' matrices.
        Dim HelpMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        ' In the hex passes, HexIsArea holds the flood value of each hex: 1 for a seed, 0 for
        ' unclaimed, and otherwise the seed value plus the accumulated spreading cost. Each flood
        ' step only expands hexes whose value equals the current tStep.
        Dim HexIsArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim HelpMatrix2(,) As Integer
        Dim AreaVPTemp(AreaCount) As Integer
        ' AreaNo maps an IsHexArea id to the area number that id received in the current pass. A
        ' value of 0 means the id has not been numbered yet.
        Dim AreaNo(game.Data.AreaCounter) As Integer
        Dim AmtBest As Integer
        Dim AmtBestArea() As Integer
        Dim BNext As Coordinate
        Dim BNext2 As Coordinate
        ' AreaVPGuess keeps, per IsHexArea id, the best VP plus AI VP seen so far, and the centre
        ' moves to the hex that holds it. It starts at 0, so hexes without a positive value never
        ' move the centre by this rule.
        Dim AreaVPGuess(game.Data.AreaCounter) As Integer
        Dim HelpMatrix3(,) As Integer

        Dim tStep As Integer
        Dim ttTurn As Integer
        Dim x As Integer
        Dim X2 As Integer
        Dim y As Integer
        Dim l As Integer
        Dim a As Integer
        Dim s As Integer
        Dim V As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim xx2 As Integer
        Dim bool As Boolean = True

        Dim TimeNo As Integer = ROLEARMOUR

        ' Both counters restart at 0 because every area and every sea zone is renumbered from
        ' scratch.
        AreaCount = 0
        SeaCount = 0

        If tlog = True Then AddLog("MAKEAREAMATRIX")
        If tlog = True Then AddLog("")

        'MAKE SeaMatrix
        ReDim SeaMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' Each sea hex not yet labelled starts a new zone number. The zone then grows by
        ' rescanning the whole map until a scan adds no hex, so each connected body of sea hexes
        ' gets exactly one number.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight


                ' Land hexes are skipped, and so is a sea hex that already has a label, so each
                ' zone is counted once.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = True AndAlso SeaMatrix(x, y) = 0 Then
                    SeaCount = SeaCount + 1

                    ' Zone numbers start at 1, so SeaMatrix = 0 means land.
                    SeaMatrix(x, y) = SeaCount
                    bool = True

                    ' bool is raised whenever a hex joins the zone, and the full-map rescan
                    ' repeats until a scan finds none. A long or winding zone can therefore take
                    ' many full scans.
                    Do Until bool = False
                        bool = False

                        For xx = 0 To game.Data.MapObj(0).MapWidth
                            For yy = 0 To game.Data.MapObj(0).MapHeight

                                If SeaMatrix(xx, yy) = SeaCount Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xx, yy).LandscapeType).IsSea = True Then
                                        If SeaMatrix(xx, yy) = SeaCount Then
                                            For V = 1 To 6

                                                ' V runs from 1 to 6 over the six hex neighbours.
                                                ' Neighbours off the map come back with onmap False
                                                ' and are skipped.
                                                BNext = game.HandyFunctionsObj.HexNeighbour(xx, yy, 0, V)

                                                If BNext.onmap = True Then
                                                    If SeaMatrix(BNext.x, BNext.y) = 0 Then
                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).LandscapeType).IsSea = True Then
                                                            SeaMatrix(BNext.x, BNext.y) = SeaCount
                                                            bool = True
                                                        End If
                                                    End If
                                                End If

                                            Next V
                                        End If
                                    End If
                                End If

                            Next yy
                        Next xx
                    Loop

                End If

            Next y
        Next x

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("SEA ZONES")
        If tlog = True Then AddLog("(note that sea zone count of 0 = no sea zones)")
        If tlog = True Then AddLog("Sea Zone Count: " & Trim(Str(SeaCount)))


        ' Screenshots depend only on ScreenyLog and are taken even when tlog is False; tlog only
        ' adds the log note.
        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            Screenshot(1, "SEA_ZONES", SeaMatrix)
        End If

        ReDim AreaNo(game.Data.AreaCounter)  'used in deciding which map hex belong to which area
        ReDim AreaVPGuess(game.Data.AreaCounter)

        ' HelpMatrix and HexIsArea were sized at declaration, so this ReDim only zeroes them for
        ' the wide pass.
        ReDim HelpMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim HexIsArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        'MAKE AREAS STEP #1:  MAKE AREAMATRIX +  MAKEAREAS

        For x = 0 To game.Data.MapObj(0).MapWidth
            ' This is the wide-pass numbering, scanning x then y. The narrow, no-bridge and final
            ' passes repeat this block with the same tests, and that sameness is what keeps area
            ' numbers equal across passes.
            For y = 0 To game.Data.MapObj(0).MapHeight  'AreaNo(id) = 0 means that area number id has not been assigned yet.

                ' X2 records whether the hex belongs to any IsHexArea id. If it does not, the hex
                ' may still become a stand-alone area further down.
                X2 = 0
                ' The class matrices are cleared hex by hex before any pass writes to them, so
                ' values left from an earlier call cannot leak into the new numbering.
                AreaMatrixNarrow(x, y) = 0
                AreaMatrixWide(x, y) = 0

                ' A hex may match several ids. Each match is handled in turn, and the last
                ' matching id decides the hex's entry in HelpMatrix.
                For id = 0 To game.Data.AreaCounter 'to check whether that same XY is a part of Areacounter area.  

                    If game.HandyFunctionsObj.IsHexArea(x, y, id) = True Then  'check if HexObj(x,y) is part of area number ID

                        X2 = 1 'this would mean that the HexObj(x,y) is part of area number id.

                        If AreaNo(id) = 0 Then 'is that idth area already made?

                            ' ReDim Preserve grows AreaCenter and AreaBridges by one slot per new
                            ' area. AreaCount is raised before use, so areas run from 1 and slot 0
                            ' is never an area.
                            AreaCount = AreaCount + 1
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)

                            AreaNo(id) = AreaCount ' give the ID'th area the current unique AreaCount number.

                            ' The first hex met becomes the provisional centre; the location rule
                            ' and the VP rule below may move it.
                            AreaCenter(AreaNo(id)).x = x 'remember the location (x,y) as the center of that AreaNo(id)th
                            AreaCenter(AreaNo(id)).y = y
                            AreaCenter(AreaNo(id)).onmap = True

                        Else
                            ' A hex with a location replaces a centre that has none. This test
                            ' runs before the VP test, so a later location hex can take over from
                            ' a VP centre without a location. For example, centre C (VP 2, no
                            ' location) is replaced by a later location hex D with VP 1.
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(AreaNo(id)).x, AreaCenter(AreaNo(id)).y).Location = -1 Then
                                ' remember a hex with a location as center
                                AreaCenter(AreaNo(id)).x = x
                                AreaCenter(AreaNo(id)).y = y
                            End If
                        End If

                        HexIsArea(x, y) = 1  'Is this HexObj(x,y) part of an area?
                        HelpMatrix(x, y) = AreaNo(id) 'assign that Area number to the HexObj

                        ' The compared value is the hex VP plus the current regime's AIVP(0) map
                        ' at that hex. The centre moves to any hex that beats the area's best so
                        ' far; on a tie the earlier hex stays.
                        If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > AreaVPGuess(id) Then

                            AreaCenter(AreaNo(id)).x = x
                            AreaCenter(AreaNo(id)).y = y
                            AreaCenter(AreaNo(id)).onmap = True
                            AreaVPGuess(id) = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)

                        End If

                    End If
                Next

                If X2 = 0 Then  'the HexObj (x,y) is not part of any area.

                    ' A stand-alone area is a single hex that belongs to no IsHexArea id. It
                    ' qualifies if it carries VP while rule variable 357 is 1, or if it holds a
                    ' location whose type is not buildable.
                    sDiff = 0

                    If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) >= 1 And game.Data.RuleVar(357) = 1 Then
                        sDiff = 1
                    End If

                    'For depth first search we
                    '  want to stop only at a
                    '  location, not field
                    '  cells with a VP (capital city)

                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 And (IsGood Or game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0) Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).Buildable = False Then sDiff = 1
                    End If

                    If sDiff = 1 Then

                        ' A stand-alone area starts as its own hex, with that hex as centre. The
                        ' flood below enlarges it like any other area.
                        AreaCount = AreaCount + 1

                        HelpMatrix(x, y) = AreaCount
                        HexIsArea(x, y) = 1

                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)

                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True


                    End If
                End If
            Next
        Next
        'end make areas step #1

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("AREAS")
        If tlog = True Then AddLog("(note that area count of 0 = no areas)")
        If tlog = True Then AddLog("Area Count: " & Trim(Str(AreaCount)))


        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAS", HelpMatrix)
        End If


        ' The border matrices are indexed by area number on both axes and sized to the real area
        ' count. They are enlarged later, once extra areas exist.
        ReDim AreaBorder(AreaCount, AreaCount)
        ReDim AreaWideBorder(AreaCount, AreaCount)
        ReDim AreaBroadBorder(AreaCount, AreaCount)
        ReDim AreaNarrowBorder(AreaCount, AreaCount)
        ReDim AreaBorderNoBridge(AreaCount, AreaCount)
        ' AreaIsHistoricalArea is filled during the narrow pass.
        ReDim AreaIsHistoricalArea(AreaCount)

        ' ----------------------------------------------------------------------------
        'make an AREAMATRIX WIDE: and all borders
        ' ----------------------------------------------------------------------------

        X2 = 1

        ' From each hex whose value equals tStep, unclaimed on-map neighbours join the same area.
        ' The cost is 1 across a road and 2 across a side with neither road nor river; a river
        ' side without a road blocks the spread. Hexes held by a sleeping regime are not claimed,
        ' and this pass has no regime or sea test.
        tStep = 0

        ' X2 is set to 1 on any spread and lowered after every step, so the loop runs two more
        ' steps after the last spread. Those steps are needed because a +2 spread can leave a step
        ' empty: a hex set to 5 at step 3 is only expanded when tStep reaches 5.
        Do While X2 >= -1

            tStep = tStep + 1

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    If HexIsArea(x, y) = tStep Then

                        For l = 1 To 6

                            BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                            If BNext.onmap = True Then
                                If HexIsArea(BNext.x, BNext.y) = 0 Then

                                    If game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 Then ' a road leads to the neighbour: it joins the same area
                                        If Not game.HandyFunctionsObj.IsSleeping(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime) Then
                                            ' The neighbour takes the source hex's area number. A
                                            ' hex keeps the first area that reaches it, and within
                                            ' one step that is the source hex met first in the
                                            ' x-then-y scan.
                                            HelpMatrix(BNext.x, BNext.y) = HelpMatrix(x, y)
                                            HexIsArea(BNext.x, BNext.y) = HexIsArea(x, y) + 1
                                            X2 = 1
                                        End If
                                    Else
                                        If game.Data.MapObj(0).HexObj(x, y).RiverType(l - 1) <= -1 Then
                                            If Not game.HandyFunctionsObj.IsSleeping(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime) Then
                                                HelpMatrix(BNext.x, BNext.y) = HelpMatrix(x, y)
                                                HexIsArea(BNext.x, BNext.y) = HexIsArea(x, y) + 2
                                                X2 = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next l
                    End If
                Next y
            Next x

            X2 = X2 - 1

        Loop

        'Step 2 Make AREAMATRIX WIDE

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' AreaMatrixWide keeps the wide numbering. HelpMatrix and HexIsArea stay as they
                ' are, because the border scan below reads them.
                AreaMatrixWide(x, y) = HelpMatrix(x, y)
            Next y
        Next x

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("AREAMATRIX WIDE")

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_WIDE", AreaMatrixWide)
        End If

        'zero borders
        For x = 1 To AreaCount
            For y = 1 To AreaCount
                AreaBorder(x, y) = 0
                AreaWideBorder(x, y) = 0
                AreaNarrowBorder(x, y) = 0
            Next
        Next

        'regular and wide borders:
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' For every pair of adjacent hexes in different areas, the candidate border value
                ' is the sum of their two flood values, which approximates the path cost between
                ' the two areas' seeds. For example, a hex at 3 beside a hex at 5 gives 8. Only
                ' the smallest sum per area pair is kept, and it is stored in both directions.
                If HelpMatrix(x, y) > 0 Then

                    For l = 1 To 6

                        BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                        If BNext.onmap = True Then
                            If (HelpMatrix(BNext.x, BNext.y) > 0 And HelpMatrix(BNext.x, BNext.y) <> HelpMatrix(x, y)) Then
                                ' AreaBorder needs a road on this hex side unless rule variable
                                ' 385 is 1. When that rule is 1, sums of 40 or more are ignored.
                                If game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 Or game.Data.RuleVar(385) = 1 Then
                                    If (AreaBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) = 0 Or AreaBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) > (HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y))) AndAlso ((HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)) < 40 Or game.Data.RuleVar(385) = 0) Then
                                        AreaBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) = HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)
                                        AreaBorder(HelpMatrix(BNext.x, BNext.y), HelpMatrix(x, y)) = HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y) ''basic distance between the center of one area and another.
                                    End If
                                End If

                                ' AreaWideBorder ignores roads, but both hexes must be land.
                                If Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).LandscapeType).IsSea Then
                                    If (AreaWideBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) = 0 Or AreaWideBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) > (HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y))) AndAlso ((HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)) < 40 Or game.Data.RuleVar(385) = 0) Then
                                        AreaWideBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) = HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)
                                        AreaWideBorder(HelpMatrix(BNext.x, BNext.y), HelpMatrix(x, y)) = HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)
                                    End If
                                End If

                            End If
                        End If
                    Next l

                End If
            Next y
        Next x

        ' AreaBroadBorder starts as a copy of AreaBorder and then gains two-step links.
        For x = 1 To AreaCount
            For y = 1 To AreaCount
                AreaBroadBorder(x, y) = AreaBorder(x, y)  'AreaBroadBorder is borders broad.
            Next
        Next

        'Broad matrix: borders plus indirect connections through a common neighbour area.
        For x = 1 To AreaCount
            For y = 1 To AreaCount
                If x <> y Then
                    ' When areas x and y both border a common area xx, the route through xx
                    ' replaces a missing or longer direct value if the two legs sum to less than
                    ' ROLESTRATEGICBOMBER. The matrix is updated in place during the scan, so
                    ' later pairs can chain through links added earlier in the same scan.
                    For xx = 1 To AreaCount
                        If (AreaBroadBorder(x, xx) > 0) And (AreaBroadBorder(y, xx) > 0) And ((AreaBroadBorder(x, y) = 0) Or (AreaBroadBorder(x, y) > (AreaBroadBorder(x, xx) + AreaBroadBorder(y, xx)))) Then
                            If (AreaBroadBorder(x, xx) + AreaBroadBorder(y, xx)) < ROLESTRATEGICBOMBER Then
                                ' The stored value is the first leg plus 0.7 times the second,
                                ' rounded by CInt; legs of 6 and 10 store 13. Only cell (x, y) is
                                ' written here. Cell (y, x) is judged separately with the legs in
                                ' reverse order, so the two can differ: 10 + 0.7 × 6 gives 14.
                                AreaBroadBorder(x, y) = CInt(AreaBroadBorder(x, xx) + AreaBroadBorder(y, xx) * 0.7)
                            End If
                        End If
                    Next
                End If
            Next
        Next


        ' The narrow pass restarts numbering with the same scan and the same tests, so each area
        ' gets the number it had in the wide pass and the wide borders still apply to it.
        AreaCount = 0
        ReDim AreaNo(game.Data.AreaCounter)  'used in deciding which map hex belong to which area
        ReDim AreaVPGuess(game.Data.AreaCounter)

        ReDim HelpMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim HexIsArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        '================================================================================
        ' make areamatrix narrow + make areas at the same time
        '================================================================================

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                ' = 0 => NO AREA
                ' > 0 => AREA COUNT

                X2 = 0

                For id = 0 To game.Data.AreaCounter
                    If game.HandyFunctionsObj.IsHexArea(x, y, id) = True Then
                        X2 = 1
                        If AreaNo(id) = 0 Then
                            AreaCount = AreaCount + 1
                            ' Only areas built from an IsHexArea id record that id here;
                            ' stand-alone areas keep 0.
                            AreaIsHistoricalArea(AreaCount) = id
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            AreaNo(id) = AreaCount
                            AreaCenter(AreaNo(id)).x = x
                            AreaCenter(AreaNo(id)).y = y
                            AreaCenter(AreaNo(id)).onmap = True
                        Else
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(AreaNo(id)).x, AreaCenter(AreaNo(id)).y).Location = -1 Then
                                ' remember city hex as center
                                AreaCenter(AreaNo(id)).x = x
                                AreaCenter(AreaNo(id)).y = y
                            End If
                        End If
                        HexIsArea(x, y) = 1
                        HelpMatrix(x, y) = AreaNo(id)
                        If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > AreaVPGuess(id) Then
                            ' remember center as hexes with most VPs
                            AreaCenter(AreaNo(id)).x = x
                            AreaCenter(AreaNo(id)).y = y
                            AreaCenter(AreaNo(id)).onmap = True
                            AreaVPGuess(id) = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If
                Next
                ' This is the same stand-alone test as in the wide pass. It must stay identical in
                ' every pass, or the area numbers of the passes would drift apart.
                If X2 = 0 Then
                    ftest = 0
                    If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) >= 1 And game.Data.RuleVar(357) = 1 Then
                        ftest = 1
                    End If
                    ' For depth first search we
                    '  want to stop only at a
                    '  location, not field
                    '  cells with a VP (capital city)
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 And (IsGood Or game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0) Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).Buildable = False Then ftest = 1
                    End If

                    If ftest = 1 Then
                        AreaCount = AreaCount + 1
                        HelpMatrix(x, y) = AreaCount
                        HexIsArea(x, y) = 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If

            Next y
        Next x

        'delete bad area centers
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Before spreading, any seed hex whose regime differs from the regime of its
                ' area's centre hex is dropped. A narrow area therefore only starts from hexes of
                ' its centre's regime.
                If HelpMatrix(x, y) > 0 Then
                    If game.Data.MapObj(0).HexObj(x, y).Regime <> game.Data.MapObj(0).HexObj(AreaCenter(HelpMatrix(x, y)).x, AreaCenter(HelpMatrix(x, y)).y).Regime Then
                        HelpMatrix(x, y) = 0
                        HexIsArea(x, y) = 0
                    End If
                End If
            Next y
        Next x

        ' In the narrow flood, the neighbour must also share the source hex's regime and must not
        ' be held by a sleeping regime. The cost is 1 by road and 3 across a side with no river.
        ' X2 returns to 2 on each spread and drops by 1 at the top of each step, so three more
        ' steps run after the last spread, which is enough to reach a hex set at +3.
        X2 = 2

        tStep = 0

        Do While X2 >= 0

            X2 = X2 - 1

            tStep = tStep + 1

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    If HexIsArea(x, y) = tStep Then
                        For l = 1 To 6

                            BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                            If BNext.onmap = True Then
                                ' A hex keeps the first area that claims it. Within one step, the
                                ' source hex met first in the scan wins.
                                If HexIsArea(BNext.x, BNext.y) = 0 _
                                        AndAlso game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime _
                                        AndAlso Not game.HandyFunctionsObj.IsSleeping(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime) Then
                                    If game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 Then
                                        HelpMatrix(BNext.x, BNext.y) = HelpMatrix(x, y)
                                        HexIsArea(BNext.x, BNext.y) = HexIsArea(x, y) + 1
                                        X2 = 2
                                    ElseIf game.Data.MapObj(0).HexObj(x, y).RiverType(l - 1) <= -1 Then
                                        HelpMatrix(BNext.x, BNext.y) = HelpMatrix(x, y)
                                        HexIsArea(BNext.x, BNext.y) = HexIsArea(x, y) + 3
                                        X2 = 2
                                    End If

                                End If
                            End If
                        Next l

                    End If

                Next y
            Next x

        Loop

        ' AreaMatrixNarrow takes the narrow numbering. Hexes no narrow flood reached stay 0 and
        ' are handled by the extra-area step further down.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AreaMatrixNarrow(x, y) = HelpMatrix(x, y)
            Next y
        Next x

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("AREAMATRIX NARROW")

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_NARROW", AreaMatrixNarrow)
        End If

        ' ----------------------------------------------------------------------------
        'make an areamatrix narrow: all borders
        ' ----------------------------------------------------------------------------

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Narrow borders follow the AreaBorder rule: a road on that side or rule variable
                ' 385 at 1, the smallest flood sum, and sums of 40 or more dropped when that rule
                ' is 1. The difference is that they use the narrow flood values.
                If HelpMatrix(x, y) > 0 Then
                    For l = 1 To 6

                        BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                        If BNext.onmap = True Then

                            If (HelpMatrix(BNext.x, BNext.y) > 0 And HelpMatrix(BNext.x, BNext.y) <> HelpMatrix(x, y)) AndAlso (game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 Or game.Data.RuleVar(385) = 1) Then
                                If (AreaNarrowBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) = 0 Or AreaNarrowBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) > (HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y))) AndAlso ((HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)) < 40 Or game.Data.RuleVar(385) = 0) Then
                                    AreaNarrowBorder(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) = HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)
                                    AreaNarrowBorder(HelpMatrix(BNext.x, BNext.y), HelpMatrix(x, y)) = HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)
                                End If
                            End If


                        End If
                    Next l
                End If
            Next y
        Next x


        '================================================================================
        ' make areas again for the no bridge borders
        '================================================================================
        AreaCount = 0
        ' The no-bridge pass repeats the numbering once more, and each area now gets a new empty
        ' AreaBridges list.
        ReDim AreaNo(game.Data.AreaCounter)
        ReDim AreaVPGuess(game.Data.AreaCounter)

        ReDim HelpMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim HexIsArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                X2 = 0

                For id = 0 To game.Data.AreaCounter
                    If game.HandyFunctionsObj.IsHexArea(x, y, id) = True Then
                        X2 = 1
                        If AreaNo(id) = 0 Then
                            AreaCount = AreaCount + 1
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            AreaBridges(AreaCount) = New SimpleList
                            AreaNo(id) = AreaCount
                            AreaCenter(AreaNo(id)).x = x
                            AreaCenter(AreaNo(id)).y = y
                            AreaCenter(AreaNo(id)).onmap = True
                        Else
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(AreaNo(id)).x, AreaCenter(AreaNo(id)).y).Location = -1 Then
                                ' remember city hex as center
                                AreaCenter(AreaNo(id)).x = x
                                AreaCenter(AreaNo(id)).y = y
                            End If
                        End If
                        HexIsArea(x, y) = 1
                        HelpMatrix(x, y) = AreaNo(id)
                        If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > AreaVPGuess(id) Then
                            ' remember center as hexes with most VP
                            AreaCenter(AreaNo(id)).x = x
                            AreaCenter(AreaNo(id)).y = y
                            AreaCenter(AreaNo(id)).onmap = True
                            AreaVPGuess(id) = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If
                Next
                If X2 = 0 Then
                    ftest = 0
                    If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) >= 1 And game.Data.RuleVar(357) = 1 Then
                        ftest = 1
                    End If
                    ' For depth first search we
                    '  want to stop only at a
                    '  location, not field
                    '  cells with a VP (capital city)
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 And (IsGood Or game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0) Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).Buildable = False Then ftest = 1
                    End If

                    If ftest = 1 Then
                        AreaCount = AreaCount + 1
                        HelpMatrix(x, y) = AreaCount
                        HexIsArea(x, y) = 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If

            Next y
        Next x


        'spread only over roads that cross no river

        X2 = 1

        ' This flood crosses only hex sides that have a road and no river, at a cost of 1 per step
        ' and with no regime test. The loop stops after the first step that adds nothing, which is
        ' enough here because every spread is +1.
        tStep = 0

        Do While X2 = 1

            X2 = 0

            tStep = tStep + 1

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    If HexIsArea(x, y) = tStep Then

                        For l = 1 To 6

                            BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                            If BNext.onmap = True Then
                                If HexIsArea(BNext.x, BNext.y) = 0 _
                                        AndAlso game.Data.MapObj(0).HexObj(x, y).RiverType(l - 1) = -1 _
                                        AndAlso game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 Then
                                    HelpMatrix(BNext.x, BNext.y) = HelpMatrix(x, y)
                                    HexIsArea(BNext.x, BNext.y) = HexIsArea(x, y) + 1
                                    X2 = 1
                                End If
                            End If
                        Next l

                    End If

                Next y
            Next x

        Loop

        'no bridge borders
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' A no-bridge border needs no river on that side, plus either a road or rule
                ' variable 385 at 1. As before, it keeps the smallest flood sum.
                If HelpMatrix(x, y) > 0 Then

                    For l = 1 To 6

                        BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                        If BNext.onmap = True Then

                            If (HelpMatrix(BNext.x, BNext.y) > 0 And HelpMatrix(BNext.x, BNext.y) <> HelpMatrix(x, y)) _
                                    AndAlso ((game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 Or game.Data.RuleVar(385) = 1) And game.Data.MapObj(0).HexObj(x, y).RiverType(l - 1) = -1) Then
                                If (AreaBorderNoBridge(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) = 0 Or AreaBorderNoBridge(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) > (HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y))) AndAlso ((HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)) < 40 Or game.Data.RuleVar(385) = 0) Then
                                    AreaBorderNoBridge(HelpMatrix(x, y), HelpMatrix(BNext.x, BNext.y)) = HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)
                                    AreaBorderNoBridge(HelpMatrix(BNext.x, BNext.y), HelpMatrix(x, y)) = HexIsArea(x, y) + HexIsArea(BNext.x, BNext.y)
                                End If
                            End If

                        End If
                    Next l

                End If
            Next y
        Next x

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("AREAMATRIX NO BRIDGE (temporary)")

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            ' Only AreaBorderNoBridge is kept from this numbering; HelpMatrix is cleared again
            ' just below.
            Screenshot(1, "AREAMATRIX_NO_BRIDGE_TEMP", HelpMatrix)
        End If


        ' The final pass redoes the numbering, and the AreaCenter values it sets are the ones that
        ' remain. Each area gets another fresh AreaBridges list, which the bridge scan below
        ' fills.
        AreaCount = 0
        ReDim AreaNo(game.Data.AreaCounter)
        ReDim AreaVPGuess(game.Data.AreaCounter)

        ReDim HelpMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim HexIsArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                X2 = 0

                For id = 0 To game.Data.AreaCounter
                    If game.HandyFunctionsObj.IsHexArea(x, y, id) = True Then
                        X2 = 1
                        If AreaNo(id) = 0 Then
                            AreaCount = AreaCount + 1
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            AreaBridges(AreaCount) = New SimpleList
                            AreaNo(id) = AreaCount
                            AreaCenter(AreaNo(id)).x = x
                            AreaCenter(AreaNo(id)).y = y
                            AreaCenter(AreaNo(id)).onmap = True
                        Else
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 AndAlso game.Data.MapObj(0).HexObj(AreaCenter(AreaNo(id)).x, AreaCenter(AreaNo(id)).y).Location = -1 Then
                                ' remember city hex as center
                                AreaCenter(AreaNo(id)).x = x
                                AreaCenter(AreaNo(id)).y = y
                            End If
                        End If
                        HexIsArea(x, y) = 1
                        HelpMatrix(x, y) = AreaNo(id)
                        If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > AreaVPGuess(id) Then
                            ' remember center as hexes with most VP
                            AreaCenter(AreaNo(id)).x = x
                            AreaCenter(AreaNo(id)).y = y
                            AreaCenter(AreaNo(id)).onmap = True
                            AreaVPGuess(id) = game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                        End If
                    End If
                Next
                If X2 = 0 Then
                    ftest = 0
                    If game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) >= 1 And game.Data.RuleVar(357) = 1 Then
                        ftest = 1
                    End If
                    ' For depth first search we
                    '  want to stop only at a
                    '  location, not field
                    '  cells with a VP (capital city)
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 And (IsGood Or game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) > 0) Then
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).Buildable = False Then ftest = 1
                    End If

                    If ftest = 1 Then
                        AreaCount = AreaCount + 1
                        HelpMatrix(x, y) = AreaCount
                        HexIsArea(x, y) = 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If

            Next y
        Next x

        'delete bad area centers
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If HelpMatrix(x, y) > 0 Then
                    ' Unlike the narrow pass, every seed except the area's centre hex is dropped,
                    ' so each area now grows from its centre alone.
                    If x <> AreaCenter(HelpMatrix(x, y)).x Or y <> AreaCenter(HelpMatrix(x, y)).y Then
                        HelpMatrix(x, y) = 0
                        HexIsArea(x, y) = 0
                    End If
                End If

            Next y
        Next x

        'Move local VP to center
        X2 = 1

        ' In the first flood, only areas whose centre regime (after GetRegime) differs from
        ' GetGameDataTurn() spread. They spread along roads into hexes not held by a sleeping
        ' regime. A hex of the current regime may only be entered across a side without a river.
        ' Each step costs 1, so the loop ends after the first step that adds nothing.
        tStep = 0

        Do While X2 = 1

            X2 = 0

            tStep = tStep + 1

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    If HexIsArea(x, y) = tStep Then


                        For l = 1 To 6

                            BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                            If BNext.onmap = True Then
                                ' NEVER give AREAMATRIX to ENEMIES
                                If HexIsArea(BNext.x, BNext.y) = 0 _
                                        AndAlso GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(HelpMatrix(x, y)).x, AreaCenter(HelpMatrix(x, y)).y).Regime) <> GetGameDataTurn() _
                                        AndAlso (GetRegime(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime) <> GetGameDataTurn() Or game.Data.MapObj(0).HexObj(x, y).RiverType(l - 1) = -1) _
                                        AndAlso Not game.HandyFunctionsObj.IsSleeping(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime) _
                                        AndAlso game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 Then

                                    HelpMatrix(BNext.x, BNext.y) = HelpMatrix(x, y)
                                    HexIsArea(BNext.x, BNext.y) = HexIsArea(x, y) + 1
                                    X2 = 1

                                End If
                            End If
                        Next l

                    End If

                Next y
            Next x

        Loop


        'Finish HexIsArea: every value larger than 0 is set to 1.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Setting every claimed hex to 1 makes all of them seeds for the next flood, which
                ' starts at tStep 1.
                If HexIsArea(x, y) > 0 Then
                    HexIsArea(x, y) = 1
                End If
            Next y
        Next x

        'areas of the own regime spread over all neighbours
        X2 = 1

        ' In the second flood, areas whose centre belongs to the current regime take every
        ' unclaimed neighbour, with no road, river, sea or sleeping test. This continues until
        ' nothing more is reachable. Areas of other regimes do not grow here.
        tStep = 0

        Do While X2 = 1

            X2 = 0

            tStep = tStep + 1

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    If HexIsArea(x, y) = tStep Then

                        For l = 1 To 6

                            BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                            If BNext.onmap = True Then
                                If HexIsArea(BNext.x, BNext.y) = 0 _
                                        AndAlso GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(HelpMatrix(x, y)).x, AreaCenter(HelpMatrix(x, y)).y).Regime) = GetGameDataTurn() Then

                                    HelpMatrix(BNext.x, BNext.y) = HelpMatrix(x, y)
                                    HexIsArea(BNext.x, BNext.y) = HexIsArea(x, y) + 1
                                    X2 = 1

                                End If
                            End If
                        Next l

                    End If

                Next y
            Next x

        Loop


        ' Where two adjacent hexes lie in different areas and that hex side has both a road and a
        ' river, the neighbouring area and both hex positions are added to the source area's
        ' AreaBridges list. An area pair joined at several such sides is listed once per side.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                '  bridge connected areas have common border
                If HelpMatrix(x, y) > 0 Then

                    For l = 1 To 6

                        BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                        If BNext.onmap = True Then

                            If HelpMatrix(BNext.x, BNext.y) > 0 _
                                    And HelpMatrix(BNext.x, BNext.y) <> HelpMatrix(x, y) Then
                                ' A road without a river is not a bridge, so nothing is recorded
                                ' for it.
                                If game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 And game.Data.MapObj(0).HexObj(x, y).RiverType(l - 1) = -1 Then

                                ElseIf game.Data.MapObj(0).HexObj(x, y).RoadType(l - 1) > -1 And _
                                        game.Data.MapObj(0).HexObj(x, y).RiverType(l - 1) > -1 And _
                                        HelpMatrix(BNext.x, BNext.y) > 0 Then

                                    ' Each entry stores the neighbouring area number and the
                                    ' coordinates of both hexes; the remaining arguments are fixed
                                    ' values.
                                    AreaBridges(HelpMatrix(x, y)).Add(HelpMatrix(BNext.x, BNext.y), 0, x, y, BNext.x, BNext.y, 0, True, False)

                                End If
                            End If
                        End If
                    Next l

                End If

            Next y
        Next x

        'fog of war: new areas are made to represent unknown or foreign land.
        RealAreaCount = AreaCount
        ' RealAreaCount fixes the number of areas that come from the map itself; numbers above it
        ' belong to extra areas. AreaIsExtra is sized to the real count and stays False for those
        ' areas.
        X2 = 1
        ReDim AreaIsExtra(AreaCount)
        ' tStep starts at -1 so that the first step is 0, which matches the HexIsArea value of
        ' every hex after the ReDim below. At that step the seeds are land hexes that have a
        ' narrow area and whose regime differs from GetGameDataTurn().
        tStep = -1

        ReDim HexIsArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim HelpMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        Do While X2 = 1

            X2 = 0

            tStep = tStep + 1

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    ttTurn = 4
                    ' A hex expands if it lies in a narrow area under another regime, or if its
                    ' flood value is between 1 and 3. Hexes reached later keep spreading only
                    ' while they are themselves such foreign area hexes.
                    If (AreaMatrixNarrow(x, y) > 0 And game.Data.MapObj(0).HexObj(x, y).Regime <> GetGameDataTurn()) _
                            Or (HexIsArea(x, y) > 0 And HexIsArea(x, y) < ttTurn) Then

                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = False Then

                            If HexIsArea(x, y) = tStep Then

                                For l = 1 To 6

                                    BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                                    If BNext.onmap = True Then

                                        ' Sea hexes never receive fog marks, so the extra areas
                                        ' and the nearest-area assignment below only concern land.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).LandscapeType).IsSea = False Then

                                            ' A land neighbour is marked in HelpMatrix2 unless it
                                            ' is an unassigned hex of the current regime. During
                                            ' steps 0 to 3 it is taken whatever its regime. From
                                            ' step 4 on it is taken only if IsAlliedOrSelf holds
                                            ' between its regime and the source hex's regime.
                                            If HexIsArea(BNext.x, BNext.y) = 0 _
                                                    AndAlso Not (AreaMatrixNarrow(BNext.x, BNext.y) = 0 And game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime = GetGameDataTurn()) _
                                                    AndAlso (game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime, game.Data.MapObj(0).HexObj(x, y).Regime, False) _
                                                    Or tStep < ttTurn) Then

                                                HelpMatrix2(BNext.x, BNext.y) = 1
                                                HexIsArea(BNext.x, BNext.y) = tStep + 1
                                                X2 = 1

                                            End If
                                        End If
                                    End If
                                Next l

                            End If
                        End If
                    End If

                Next y
            Next x

        Loop


        'make extra areas
        xx = 0
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' A land hex that the wide pass placed in an area, the narrow pass did not, and
                ' the fog flood left unmarked starts a new extra area. The flood below then takes
                ' in the connected hexes of the same kind, so the later hexes of that group no
                ' longer start areas of their own.
                If AreaMatrixNarrow(x, y) = 0 And AreaMatrixWide(x, y) > 0 And HelpMatrix2(x, y) = 0 Then

                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then


                        AreaCount = AreaCount + 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        ReDim Preserve AreaIsExtra(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaIsExtra(AreaCount) = True
                        AreaCenter(AreaCount).x = x
                        AreaCenter(AreaCount).y = y
                        AreaCenter(AreaCount).onmap = True

                        ' The scratch matrices are cleared for each extra area. HelpMatrix2 is
                        ' kept, so the fog marks still stop this flood.
                        ReDim HelpMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                        ReDim HexIsArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

                        HexIsArea(x, y) = 1
                        HelpMatrix(x, y) = 1
                        AreaMatrixNarrow(x, y) = AreaCount
                        AreaMatrixWide(x, y) = AreaCount

                        X2 = 1
                        tStep = 0
                        Do While X2 = 1

                            X2 = 0

                            tStep = tStep + 1

                            ' The extra area grows into wide-only, unmarked land hexes that share
                            ' the expanding hex's regime, and the new number is written into both
                            ' AreaMatrixNarrow and AreaMatrixWide. Each step costs 1, and the loop
                            ' ends after a step that adds nothing.
                            For xx = 0 To game.Data.MapObj(0).MapWidth
                                For yy = 0 To game.Data.MapObj(0).MapHeight

                                    If HexIsArea(xx, yy) = tStep And HelpMatrix2(xx, yy) = 0 Then

                                        For s = 1 To 6

                                            BNext = game.HandyFunctionsObj.HexNeighbour(xx, yy, 0, s)

                                            If BNext.onmap = True Then

                                                If (HexIsArea(BNext.x, BNext.y) = 0 And HelpMatrix2(BNext.x, BNext.y) = 0) _
                                                        AndAlso (AreaMatrixNarrow(BNext.x, BNext.y) = 0 And AreaMatrixWide(BNext.x, BNext.y) > 0) _
                                                        AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).LandscapeType).IsSea _
                                                        AndAlso game.Data.MapObj(0).HexObj(BNext.x, BNext.y).Regime = game.Data.MapObj(0).HexObj(xx, yy).Regime Then

                                                    HelpMatrix(BNext.x, BNext.y) = 1
                                                    HexIsArea(BNext.x, BNext.y) = tStep + 1

                                                    AreaMatrixNarrow(BNext.x, BNext.y) = AreaCount
                                                    AreaMatrixWide(BNext.x, BNext.y) = AreaCount
                                                    X2 = 1

                                                End If

                                                ' When the seed hex's regime (after GetRegime) is
                                                ' not the current one, the area may also jump one
                                                ' hex. The neighbours of each land neighbour are
                                                ' tested by the same rules, even if that neighbour
                                                ' itself was not taken.
                                                If GetGameDataTurn() <> GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) _
                                                        AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(BNext.x, BNext.y).LandscapeType).IsSea Then

                                                    For l = 1 To 6

                                                        BNext2 = game.HandyFunctionsObj.HexNeighbour(BNext.x, BNext.y, 0, l)

                                                        If BNext2.onmap = True Then

                                                            If (HexIsArea(BNext2.x, BNext2.y) = 0 And HelpMatrix2(BNext2.x, BNext2.y) = 0) _
                                                                    AndAlso (AreaMatrixNarrow(BNext2.x, BNext2.y) = 0 And AreaMatrixWide(BNext2.x, BNext2.y) > 0) _
                                                                    AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(BNext2.x, BNext2.y).LandscapeType).IsSea _
                                                                    AndAlso game.Data.MapObj(0).HexObj(BNext2.x, BNext2.y).Regime = game.Data.MapObj(0).HexObj(xx, yy).Regime Then

                                                                HelpMatrix(BNext2.x, BNext2.y) = 1
                                                                HexIsArea(BNext2.x, BNext2.y) = tStep + 1

                                                                AreaMatrixNarrow(BNext2.x, BNext2.y) = AreaCount
                                                                AreaMatrixWide(BNext2.x, BNext2.y) = AreaCount
                                                                X2 = 1

                                                            End If
                                                        End If
                                                    Next l
                                                End If
                                            End If
                                        Next s

                                    End If
                                Next yy
                            Next xx
                        Loop
                    End If
                    'give the hex to the nearest area of the same regime
                ElseIf AreaMatrixNarrow(x, y) = 0 And AreaMatrixWide(x, y) > 0 And HelpMatrix2(x, y) = 1 Then

                    ' A wide-only hex inside the fog marks joins the nearest area whose centre has
                    ' the same regime as the hex, after GetRegime. Every hex of the map is tested.
                    ' A distance of 0 rules out the hex's own position, and candidates must be
                    ' closer than ROLEARMOUR. If none qualifies, both matrices stay as they are.
                    AmtBest = -1
                    DistanceMin = 9999
                    For xx = 0 To game.Data.MapObj(0).MapWidth
                        For yy = 0 To game.Data.MapObj(0).MapHeight
                            ' sID2 reads AreaMatrixWide, so extra areas created earlier in this
                            ' scan can also be chosen.
                            sID2 = AreaMatrixWide(xx, yy)
                            If sID2 > 0 AndAlso GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(sID2).x, AreaCenter(sID2).y).Regime) = GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) Then
                                Distance = game.HandyFunctionsObj.Distance(x, y, 0, xx, yy, 0, 9)
                                If (Distance > 0 And Distance < ROLEARMOUR) AndAlso Distance < DistanceMin Then
                                    DistanceMin = Distance
                                    AmtBest = sID2
                                End If
                            End If
                        Next yy
                    Next xx
                    If AmtBest > -1 Then
                        AreaMatrixNarrow(x, y) = AmtBest
                        AreaMatrixWide(x, y) = AmtBest
                    End If
                End If
            Next
        Next

        'resize the border matrices to the new area count
        ReDim HelpMatrix(AreaCount, AreaCount)
        ReDim HelpMatrix3(AreaCount, AreaCount)

        ' The copy loops run to the old upper bound, which cannot exceed AreaCount because extra
        ' areas only add numbers.
        For x = 0 To AreaBorder.GetUpperBound(0)
            For y = 0 To AreaBorder.GetUpperBound(0)
                HelpMatrix(x, y) = AreaBorder(x, y)
                HelpMatrix3(x, y) = AreaWideBorder(x, y)
            Next y
        Next x

        ReDim AreaBorder(AreaCount, AreaCount)
        ReDim AreaWideBorder(AreaCount, AreaCount)
        For x = 0 To AreaCount
            For y = 0 To AreaCount
                AreaBorder(x, y) = HelpMatrix(x, y)
                AreaWideBorder(x, y) = HelpMatrix3(x, y)
            Next y
        Next x

        ReDim HelpMatrix(AreaCount, AreaCount)
        ReDim HelpMatrix3(AreaCount, AreaCount)

        For x = 0 To AreaNarrowBorder.GetUpperBound(0)
            For y = 0 To AreaNarrowBorder.GetUpperBound(0)
                HelpMatrix(x, y) = AreaBroadBorder(x, y)
                HelpMatrix3(x, y) = AreaNarrowBorder(x, y)
            Next y
        Next x

        ' New Int32(...) {} creates a fresh zeroed array of the new size, with the same effect as
        ' the ReDim used above.
        AreaBroadBorder = New Int32(AreaCount, AreaCount) {}
        AreaNarrowBorder = New Int32(AreaCount, AreaCount) {}
        For x = 0 To AreaCount
            For y = 0 To AreaCount
                AreaBroadBorder(x, y) = HelpMatrix(x, y)
                AreaNarrowBorder(x, y) = HelpMatrix3(x, y)
            Next y
        Next x

        ReDim HelpMatrix(AreaCount, AreaCount)
        For x = 0 To AreaBorderNoBridge.GetUpperBound(0)
            For y = 0 To AreaBorderNoBridge.GetUpperBound(0)
                HelpMatrix(x, y) = AreaBorderNoBridge(x, y)
            Next y
        Next x

        AreaBorderNoBridge = New Int32(AreaCount, AreaCount) {}
        For x = 0 To AreaCount
            For y = 0 To AreaCount
                AreaBorderNoBridge(x, y) = HelpMatrix(x, y)
            Next y
        Next x

        ReDim Preserve AreaIsExtra(AreaCount)
        For a = 1 To AreaCount
            If AreaIsExtra(a) = True Then
                ReDim HelpMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                ReDim HexIsArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
            End If
        Next

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                'MAKE *EXTRA* AREAS BORDER EACH OTHER
                If AreaMatrixNarrow(x, y) > 0 Then
                    ' For each hex of an extra area, each neighbouring hex in a real area links
                    ' the two areas. The value used is the hex distance between the two area
                    ' centres, not a flood sum. It replaces a missing or larger value in
                    ' AreaBorder, AreaWideBorder, AreaNarrowBorder and AreaBorderNoBridge, in both
                    ' directions.
                    aID = AreaMatrixNarrow(x, y)
                    If AreaIsExtra(aID) = True Then

                        For a = 1 To 6

                            BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, a)

                            If BNext.onmap = True Then

                                ftest = AreaMatrixNarrow(BNext.x, BNext.y)
                                If ftest > 0 And Not AreaIsExtra(ftest) Then
                                    ' The distance is measured between the two centres, so every
                                    ' border hex of the pair yields the same value. Only the first
                                    ' such hex changes the matrices, since later equal values are
                                    ' not smaller.
                                    DistanceMin = game.HandyFunctionsObj.Distance(AreaCenter(aID).x, AreaCenter(aID).y, 0, AreaCenter(ftest).x, AreaCenter(ftest).y, 0, 9999)

                                    If (AreaBorder(aID, ftest) = 0 Or DistanceMin < AreaBorder(aID, ftest)) Then

                                        AreaBorder(aID, ftest) = DistanceMin
                                        AreaWideBorder(aID, ftest) = DistanceMin
                                        ' AreaBroadBorder is only raised here: it takes the centre
                                        ' distance when that is larger than its current value. A
                                        ' stored 4 becomes 7 when the centres are 7 apart, while a
                                        ' stored 9 stays 9.
                                        If DistanceMin > AreaBroadBorder(aID, ftest) Then
                                            AreaBroadBorder(aID, ftest) = DistanceMin
                                            AreaBroadBorder(ftest, aID) = DistanceMin
                                        End If
                                        AreaNarrowBorder(aID, ftest) = DistanceMin
                                        AreaBorderNoBridge(aID, ftest) = DistanceMin

                                        AreaBorder(ftest, aID) = DistanceMin
                                        AreaWideBorder(ftest, aID) = DistanceMin
                                        AreaNarrowBorder(ftest, aID) = DistanceMin
                                        AreaBorderNoBridge(ftest, aID) = DistanceMin

                                    End If
                                End If
                            End If
                        Next a

                        ' Real areas with a hex in the 17 by 17 square around this hex (x and y
                        ' within 8, clipped to the map) get the same raising of AreaBroadBorder,
                        ' even without a shared edge.
                        For xx = x - 8 To x + 8
                            For yy = y - 8 To y + 8
                                If xx >= 0 And xx <= game.Data.MapObj(0).MapWidth And yy >= 0 And yy <= game.Data.MapObj(0).MapHeight Then
                                    ftest = AreaMatrixNarrow(xx, yy)
                                    If ftest > 0 And Not AreaIsExtra(ftest) Then
                                        DistanceMin = game.HandyFunctionsObj.Distance(AreaCenter(aID).x, AreaCenter(aID).y, 0, AreaCenter(ftest).x, AreaCenter(ftest).y, 0, 9999)

                                        If DistanceMin > AreaBroadBorder(aID, ftest) Then
                                            AreaBroadBorder(aID, ftest) = DistanceMin
                                            AreaBroadBorder(ftest, aID) = DistanceMin
                                        End If
                                    End If
                                End If
                            Next yy
                        Next xx

                    End If
                End If

            Next y
        Next x

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("AREAMATRIX NARROW + WIDE AFTER EXTRA AREAS")
        If tlog = True Then AddLog("Real Area Count = " & Trim(Str(RealAreaCount)))
        If tlog = True Then AddLog("(total) Area Count = " & Trim(Str(AreaCount)))

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshots has been made.")
            Screenshot(1, "AREAMATRIX_NARROW_AFTER_EXTRA_AREA", AreaMatrixNarrow)
            Screenshot(1, "AREAMATRIX_WIDE_AFTER_EXTRA_AREA", AreaMatrixWide)
        End If

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Fog-marked wide-only hexes for which no area of the same regime was found close
                ' enough now copy their wide area number into the narrow matrix as well.
                If AreaMatrixNarrow(x, y) = 0 And AreaMatrixWide(x, y) > 0 And HelpMatrix2(x, y) = 1 Then
                    AreaMatrixNarrow(x, y) = AreaMatrixWide(x, y)
                End If
            Next y
        Next x

        If tlog = True Then AddLog("")

        If tlog = True Then AddLog("AREAMATRIX NARROW AFTER GIVING ANY 0 SETTINGS THE AREAMATRIX WIDE SETTING ")

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_NARROW_AFTER_WIDECHECK", AreaMatrixNarrow)
        End If


        'MAKE SEAZONE BORDER:
        ReDim SeaBorder(SeaCount, AreaCount)
        ' SeaBorder(zone, area) counts adjacencies between sea hexes and port hexes. For each sea
        ' hex, each neighbouring land hex that belongs to a wide area and that IsHexPort accepts
        ' adds 1. A port touching three hexes of the same zone therefore adds 3, and an area
        ' without a port stays at 0.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                If SeaMatrix(x, y) > 0 Then

                    For l = 1 To 6


                        BNext = game.HandyFunctionsObj.HexNeighbour(x, y, 0, l)

                        If BNext.onmap = True Then

                            If SeaMatrix(BNext.x, BNext.y) = 0 And AreaMatrixWide(BNext.x, BNext.y) > 0 _
                                    AndAlso game.HandyFunctionsObj.IsHexPort(BNext.x, BNext.y, 0) Then

                                SeaBorder(SeaMatrix(x, y), AreaMatrixWide(BNext.x, BNext.y)) = SeaBorder(SeaMatrix(x, y), AreaMatrixWide(BNext.x, BNext.y)) + 1 'mark one for each port on the border.

                            End If
                        End If

                    Next l
                End If

            Next y
        Next x

        'ESTIMATES OF AREA VALUES

        'Estimate Area Strength
        ReDim AreaStrength(AreaCount)
        ' AreaStrength is only resized here. In the first pass, AreaFuzzyVP takes the VP plus AI
        ' VP of the area's centre hex. AmtBestArea keeps those raw values, so the second pass
        ' reads only first-pass numbers and its result does not depend on area order.
        ReDim AreaFuzzyVP(AreaCount)
        xx = 0
        xx2 = 0
        ReDim AmtBestArea(AreaCount)

        For x = 1 To 2 'iterate twice to smooth the estimates

            For id = 1 To AreaCount
                If x = 1 Then
                    AreaFuzzyVP(id) = game.Data.MapObj(0).HexObj(AreaCenter(id).x, AreaCenter(id).y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(AreaCenter(id).x, AreaCenter(id).y)

                    AmtBestArea(id) = AreaFuzzyVP(id)
                Else 'weigh with value of adjacent VPs
                    xx = 0
                    xx2 = 0
                    For y = 1 To AreaCount
                        ' Only the area itself and bordering areas whose raw value is at least its
                        ' own take part, so the smoothed value can only rise. The weights are
                        ' ROLEARMOUR for the area itself and for borders of 5 or less, 6 for
                        ' borders up to ROLEARMOUR, 3 for borders up to ROLESTRATEGICBOMBER, and
                        ' nothing beyond. Example: an own value of 2 and one neighbour of 6 at
                        ' border 4 both get weight ROLEARMOUR, giving (2 + 6) / 2 = 4.
                        If (AreaBorder(id, y) > 0 Or id = y) And AmtBestArea(y) >= AmtBestArea(id) Then
                            If id = y Then
                                xx = xx + ROLEARMOUR * AmtBestArea(y)
                                xx2 = xx2 + ROLEARMOUR
                            ElseIf AreaBorder(id, y) <= 5 Then
                                xx = xx + ROLEARMOUR * AmtBestArea(y)
                                xx2 = xx2 + ROLEARMOUR
                            ElseIf AreaBorder(id, y) <= ROLEARMOUR Then
                                xx = xx + 6 * AmtBestArea(y)
                                xx2 = xx2 + 6
                            ElseIf AreaBorder(id, y) <= ROLESTRATEGICBOMBER Then
                                xx = xx + 3 * AmtBestArea(y)
                                xx2 = xx2 + 3
                            End If
                        End If
                    Next y
                    If xx2 > 0 Then
                        ' CInt rounds halves to the nearest even number, so an average of 4.5
                        ' becomes 4. Areas with no weight at all keep their first-pass value.
                        AreaFuzzyVP(id) = Max(0, CInt(xx / xx2)) 'weighted average of own estimate with neighbour estimates
                    End If
                End If
            Next id
        Next x

        ' The loop starts at 0, so slot 0, which is not an area, is also raised to 1.
        For id = 0 To AreaCount
            If AreaFuzzyVP(id) < 1 Then AreaFuzzyVP(id) = 1 'otherwise we could get zero armies in area
        Next id

        'make areadefensive
        ReDim AreaDefensive(AreaCount)
        ' When the regime has no AIDefense map, this step is skipped and every entry stays 0.
        ' Otherwise each narrow area takes the highest AIDefense value among its hexes, and hexes
        ' in no area feed slot 0.
        If Not IsNothing(game.Data.RegimeObj(GetGameDataTurn()).AIDefense(0)) Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight

                    xx = game.Data.RegimeObj(GetGameDataTurn()).AIDefense(0).Value(x, y)

                    If xx > AreaDefensive(AreaMatrixNarrow(x, y)) Then AreaDefensive(AreaMatrixNarrow(x, y)) = xx

                Next y
            Next x
        End If

        ' CorpsTopRatio is only cleared and resized to the new area count here.
        ReDim CorpsTopRatio(AreaCount)

        ' For each area, the log lists its name, fuzzy VP, centre VP, defensive value, bridges,
        ' sea links and its rows of each border matrix.
        If tlog = True Then
            AddLog("")
            AddLog("AREA DATA CREATED:")

            For s = 1 To AreaCount

                AddLog("")
                AddLog(Trim(Str(s)) & ", " & GetAreaName(s, False) & " , " & Str(AreaFuzzyVP(s)) & " fuzzy VP, " & Trim(Str(game.Data.MapObj(0).HexObj(AreaCenter(s).x, AreaCenter(s).y).VP)))
                AddLog("AreaDefensive is set to: " & Trim(Str(AreaDefensive(s))))
                AddLog("")
                AddLog("BRIDGES TOO:")

                ' Every area, real or extra, received a new AreaBridges list in the final
                ' numbering pass or when it was created, so each entry read here is set.
                For V = 0 To AreaBridges(s).Counter

                    AddLog("* " & GetAreaName(AreaBridges(s).Id(V), True))

                Next

                AddLog("")
                AddLog("SEABORDER TOO:")
                For V = 1 To SeaCount
                    If SeaBorder(V, s) > 0 Then
                        AddLog("* Connection to Sea # " & Str(V))
                    End If

                Next


                AddLog("")
                AddLog("REGULAR BORDERS MATRIX:")
                For l = 1 To AreaCount
                    If AreaBorder(s, l) > 0 Then
                        AddLog(GetAreaName(s, True) & " => " & GetAreaName(l, True) & " = " & Trim(Str(AreaBorder(s, l))))
                    End If
                Next

                AddLog("")
                AddLog("NARROW BORDERS MATRIX:")
                For l = 1 To AreaCount
                    If AreaNarrowBorder(s, l) > 0 Then
                        AddLog(GetAreaName(s, True) & " => " & GetAreaName(l, True) & " = " & Trim(Str(AreaNarrowBorder(s, l))))
                    End If
                Next

                AddLog("")
                AddLog("BROAD BORDERS MATRIX:")
                For l = 1 To AreaCount
                    If AreaBroadBorder(s, l) > 0 Then
                        AddLog(GetAreaName(s, True) & " => " & GetAreaName(l, True) & " = " & Trim(Str(AreaBroadBorder(s, l))))
                    End If
                Next


                AddLog("")
                AddLog("NO BRIDGE BORDERS MATRIX:")
                For l = 1 To AreaCount
                    ' No-bridge values are printed for every pair that has a value in any of the
                    ' other three matrices, so a 0 here marks a pair that has some border but no
                    ' no-bridge border.
                    If AreaBorder(s, l) > 0 Or AreaNarrowBorder(s, l) > 0 Or AreaBroadBorder(s, l) > 0 Then
                        AddLog(GetAreaName(s, True) & " => " & GetAreaName(l, True) & " = " & Trim(Str(AreaBorderNoBridge(s, l))))
                    End If
                Next

            Next
        End If


    End Sub

End Class
