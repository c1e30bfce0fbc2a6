' Chooses a map hex inside one zone for a new farm, forestry or scavenging site. Each picker
' scores every qualifying hex of the zone from hex library variables and string-list data,
' randomizes the scores, and passes the candidates to Helper_GetBestSafeHexes, which cuts each
' weight by a threat value. The top-weighted hex is then returned. Each picker works out an ideal
' position from a zone list and then lets a zone-data row override it. Distance from that
' position, measured against maxDistance, softens or removes candidates. A ByRef CoordList names
' coordinates that must score zero, and it is created when the caller passes Nothing.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass
#Region "Other_Zone"
    ''' <summary>
    ''' Returns a Coordinate whose onmap flag is set only when a hex survives every filter; x, y and
    ''' data1 (the final weight) are then filled. With doomed True, the base score is a flat 10000,
    ''' the landscape score limit is ignored, city proximity no longer raises the divisor, spacing
    ''' from existing farms is not penalized, and the farming-type check at the end is skipped. A
    ''' tarX of -1 scores the whole zone; any other value scores only (tarX, tarY), and that hex may
    ''' already hold a location.
    ''' </summary>
    Public Function Helper_GetBestFarm(ByVal dataLib As String, ByVal zoneId As Integer, Optional ByVal doomed As Boolean = False, Optional ByVal tarX As Integer = -1, Optional ByVal tarY As Integer = -1, Optional ByVal maxDistance As Integer = 999, Optional ByRef CL As CoordList = Nothing, Optional ByVal useCache As Boolean = False) As Coordinate
        Dim BestHex As Coordinate
        Dim j As Integer
        Dim CheckedAI As AIMatrix
        Dim x As Integer
        Dim y As Integer
        Dim SLID As Integer
        Dim i As Integer
        Dim LibName As String
        Dim SL As SimpleList
        Dim SL_FarmAmount As Integer
        Dim xmax As Integer
        Dim ymax As Integer

        ' In the landscape-types list, column 2 of a landscape row serves as a score that must
        ' stay below 999, and column 1 is read as mining. When this lookup gives -1, every hex
        ' passes the landscape tests and mining stays 0.
        Dim SL_Landscape As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, StringListEnum.landscapetypes, 0, 0))
        ' Rows of this list are read with column 0 as a zone id, column 1 as a row index into the
        ' landflags list, and columns 3 and 4 as a hex x and y. The list drives both the
        ' target-hex veto and the spacing penalty further down.
        SL_FarmAmount = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, StringListEnum.SE_FullZoneLoc, 0, 0))
        ' Landflags rows are read at column 2 (population type) and column 4 (farm setting, where
        ' 1 triggers the vetoes and penalties below).
        Dim LandflagSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, StringListEnum.landflags, 0, 0))
        xmax = game.Data.MapObj(0).MapWidth
        ymax = game.Data.MapObj(0).MapHeight

        ' Creating the list here means the CL.Exists test near the end always has an object.
        ' Because CL is ByRef, the caller receives the new list.
        If IsNothing(CL) Then
            CL = New CoordList
        End If

        ' The zone list for the farm picker always comes from this fixed library name, whereas the
        ' forestry and scavenge pickers take it from their randomLib argument.
        LibName = "SE_Random"

        Dim TarID As Integer
        Dim RandomZoneListSL As Integer
        Dim TarVarSLID As Integer
        Dim CO As Integer

        RandomZoneListSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, StringListEnum.ZoneList, 0, 0))

        ' Columns 5 and 6 of the zone's row give the initial ideal position. The zone-data lookup
        ' below may replace it.
        Dim IdealX As Integer = Val(game.Data.StringListObj(RandomZoneListSL).GetData(0, zoneId, 5))
        Dim IdealY As Integer = Val(game.Data.StringListObj(RandomZoneListSL).GetData(0, zoneId, 6))

        ' Despite its name, CheckedAI is filled with each hex's zone id in the loop below. AI
        ' holds the hex's Farmeable value.
        CheckedAI = New AIMatrix(game.DC2AIObj)


        Dim AI As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim FarmLibVarID As Integer = game.Data.FindLibVar("Farmeable", dataLib)
        Dim TrueCount As Integer = 0
        Dim TarLocX As Integer = 0
        Dim TarLocY As Integer = 0

        Dim ZoneLibVarID As Integer = game.Data.FindLibVar("Zones", dataLib)
        Dim MiningLibvarID As Integer = game.Data.FindLibVar("miningType", dataLib)
        ' The first pass fills both matrices and sums the coordinates of zone hexes whose
        ' landscape score is below 999. The result is the zone's centroid, used as the default
        ' target for the distance falloff. The bounds run inclusive to MapWidth and MapHeight,
        ' like every map loop in this file.
        For x = 0 To xmax
            For y = 0 To ymax
                AI.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(FarmLibVarID)
                CheckedAI.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(ZoneLibVarID)
                If CheckedAI.Value(x, y) = zoneId Then
                    Dim ValueOK As Boolean = False
                    If SL_Landscape > -1 Then
                        TarID = Val(game.Data.StringListObj(SL_Landscape).GetData(0, game.Data.MapObj(0).HexObj(x, y).LandscapeType, 2))
                        If TarID < 999 Then
                            ValueOK = True
                        End If
                    Else
                        ValueOK = True
                    End If

                    If ValueOK = True Then
                        TarLocX += x
                        TarLocY += y
                        TrueCount += 1
                    End If
                End If
            Next y
        Next x

        ' Dividing with "/" produces a Double, which is rounded back into the Integer. For
        ' example, an x sum of 23 over 4 hexes gives 5.75, which becomes 6. With no qualifying hex
        ' the target stays at 0,0.
        If TrueCount > 0 Then
            TarLocX = TarLocX / TrueCount
            TarLocY = TarLocY / TrueCount
        End If

        ' Zone-data resolution works as follows. If column 6 holds a location id and that location
        ' exists, both the ideal hex and the falloff target move to it. If there is no id and the
        ' round is past 0, columns 10 and 11 supply both. In round 0 without an id, the centroid
        ' stays the target and the ideal hex stays from the zone list.
        TarID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", StringListEnum.zone_data, 0, 0))

        If TarID > -1 Then

            TarVarSLID = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 6))  'KingLoc
            If TarVarSLID > 0 Then
                CO = game.HandyFunctionsObj.GetLocationByID(TarVarSLID)
                If CO > -1 Then
                    IdealX = game.Data.LocObj(CO).X
                    IdealY = game.Data.LocObj(CO).Y
                    TarLocX = IdealX
                    TarLocY = IdealY
                End If
            Else
                If game.Data.Round > 0 Then
                    IdealX = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 10))  'KingTarX
                    IdealY = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 11))  'KingTarY
                    TarLocX = IdealX
                    TarLocY = IdealY
                Else
                    TarLocX = TarLocX
                End If
            End If
        End If


        Dim Count As Integer
        SL = New SimpleList
        For x = 0 To xmax
            For y = 0 To ymax
                ' And binds tighter than Or, so this reads as tarX = -1 Or (tarX = x And tarY =
                ' y). The hex must also belong to the requested zone.
                If CheckedAI.Value(x, y) = zoneId And (tarX = -1 Or tarX = x And tarY = y) Then
                    ' In a whole-zone search only hexes without a location qualify. A named target
                    ' hex is scored even if it is occupied.
                    If game.Data.MapObj(0).HexObj(x, y).Location = -1 Or tarX > -1 Then

                        Dim MiningScore As Integer = 0
                        Dim mining As Integer = 0
                        If SL_Landscape > -1 Then
                            MiningScore = Val(game.Data.StringListObj(SL_Landscape).GetData(0, game.Data.MapObj(0).HexObj(x, y).LandscapeType, 2))
                            mining = Val(game.Data.StringListObj(SL_Landscape).GetData(0, game.Data.MapObj(0).HexObj(x, y).LandscapeType, 1))
                        End If
                        ' Mining must be below 999 in every case. The landscape score limit is
                        ' waived only for doomed searches.
                        If mining < 999 And (MiningScore < 999 Or doomed = True) Then


                            ' In a normal search, a Farmeable value below 66 gives 0. A zero score
                            ' is dropped by the final Count > 0 test. A value of 80 starts at
                            ' 80000.
                            Count = 0
                            If doomed = True Then
                                Count = 10000
                            Else
                                If AI.Value(x, y) >= 66 Then
                                    Count = AI.Value(x, y) * 1000
                                End If
                            End If

                            Dim mining_type As Integer = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningLibvarID)
                            ' Any positive miningType on the hex cuts the score to a third, for
                            ' example 80000 to 26667.
                            If mining_type > 0 Then
                                Count = Count / 3
                            End If

                            'Reduce score by distance, away from desired position
                            Dim distance As Integer = game.HandyFunctionsObj.Distance(TarLocX, TarLocY, 0, x, y, 0, 19)
                            ' The cut grows with the square root of distance + 1 and reaches its
                            ' 80% cap at distance 99. For example, 80000 at distance 8 gives
                            ' sqrt(9) = 3, so 80000 * 0.8 * 3 / 10 = 19200 is removed, leaving
                            ' 60800.
                            Count -= CInt((Count * 0.8) * Math.Min(10, Math.Sqrt(distance + 1)) / 10.0)

                            'Will add a bit of randomness
                            Count = RandyNumber.Next(Count * 0.7, Count * 1.3)


                            ' temp keeps the largest applicable divisor, not a product. It is 5
                            ' for a type 1 location in the first ring and 3 for one in the second
                            ' ring (both only when not doomed). It is 2 for any hex there outside
                            ' this zone. The second ring is taken from every first-ring neighbour,
                            ' so it also revisits the candidate itself and first-ring hexes.
                            Dim temp As Integer = 0
                            For i = 1 To 6
                                Dim n1 As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                                If n1.onmap = True Then
                                    If game.Data.MapObj(0).HexObj(n1.x, n1.y).Location > -1 Then
                                        If game.Data.LocObj(game.Data.MapObj(0).HexObj(n1.x, n1.y).Location).Type = 1 And doomed = False Then
                                            If 5 > temp Then
                                                temp = 5
                                            End If
                                        End If
                                    End If

                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(n1.x, n1.y).LandscapeType).IsSea = False Then
                                        If CheckedAI.Value(n1.x, n1.y) <> zoneId Then
                                            If 2 > temp Then
                                                temp = 2
                                            End If
                                        End If
                                    End If

                                    If CheckedAI.Value(n1.x, n1.y) <> zoneId Then
                                        If 2 > temp Then
                                            temp = 2
                                        End If
                                    End If
                                End If

                                For j = 1 To 6
                                    Dim n2 As Coordinate = game.HandyFunctionsObj.HexNeighbour(n1.x, n1.y, 0, j)
                                    If n2.onmap = True Then
                                        If game.Data.MapObj(0).HexObj(n2.x, n2.y).Location > -1 Then
                                            If game.Data.LocObj(game.Data.MapObj(0).HexObj(n2.x, n2.y).Location).Type = 1 And doomed = False Then
                                                If 3 > temp Then
                                                    temp = 3
                                                End If
                                            End If
                                        End If

                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(n2.x, n2.y).LandscapeType).IsSea = False Then
                                            If CheckedAI.Value(n2.x, n2.y) <> zoneId Then
                                                If 2 > temp Then
                                                    temp = 2
                                                End If
                                            End If
                                        End If

                                        If CheckedAI.Value(n2.x, n2.y) <> zoneId Then
                                            If 2 > temp Then
                                                temp = 2
                                            End If
                                        End If
                                    End If
                                Next
                            Next

                            ' For example, 60800 next to a type 1 location becomes 12160.
                            If temp > 0 Then
                                Count /= temp
                            End If

                            ' In round 0 a whole-zone search never picks the ideal hex itself.
                            If game.Data.Round < 1 And tarX = -1 And x = IdealX And y = IdealY Then
                                Count = 0
                            End If

                            ' The score is divided by the square root of the landscape mining
                            ' value, so a mining value of 4 halves it.
                            If mining > 0 Then
                                Count /= Math.Sqrt(mining)
                            End If

                            ' For a named target, any row of the farm list at that hex whose
                            ' landflags row has population type 3 or more and farm setting 1
                            ' forces the score to zero. The loop runs inclusive to Length.
                            If tarX > -1 Then
                                Dim i2 As Integer
                                For i2 = 0 To game.Data.StringListObj(SL_FarmAmount).Length
                                    Dim locx As Integer = Val(game.Data.StringListObj(SL_FarmAmount).Data(i2, 3))
                                    Dim locy As Integer = Val(game.Data.StringListObj(SL_FarmAmount).Data(i2, 4))
                                    If locx = tarX And locy = tarY Then
                                        Dim locid As Integer = Val(game.Data.StringListObj(SL_FarmAmount).Data(i2, 1))
                                        Dim PopType As Integer = Val(game.Data.StringListObj(LandflagSL).GetData(0, locid, 2))
                                        Dim PopFarmSetting As Integer = Val(game.Data.StringListObj(LandflagSL).GetData(0, locid, 4))
                                        If PopType >= 3 And PopFarmSetting = 1 Then
                                            Count = 0
                                        End If
                                    End If
                                Next
                            End If

                            ' Each row of this zone with farm setting 1 applies its own distance
                            ' penalty, and the penalties compound. For example, 12000 at distance
                            ' 2 from one such row and distance 3 from another becomes 6000, then
                            ' about 4511.
                            If doomed = False Then
                                Dim i2 As Integer
                                For i2 = 0 To game.Data.StringListObj(SL_FarmAmount).Length
                                    Dim tzoneId As Integer = Val(game.Data.StringListObj(SL_FarmAmount).Data(i2, 0))
                                    If tzoneId = zoneId Then
                                        Dim locid As Integer = Val(game.Data.StringListObj(SL_FarmAmount).Data(i2, 1))
                                        Dim PopFarmSetting As Integer = Val(game.Data.StringListObj(LandflagSL).GetData(0, locid, 4))
                                        If PopFarmSetting = 1 Then
                                            Dim locx As Integer = Val(game.Data.StringListObj(SL_FarmAmount).Data(i2, 3))
                                            Dim locy As Integer = Val(game.Data.StringListObj(SL_FarmAmount).Data(i2, 4))
                                            Dim dis As Integer = game.HandyFunctionsObj.Distance(locx, locy, 0, x, y, 0, 9999)
                                            If dis <= 0 Then
                                                Count = Count / 6
                                            ElseIf dis <= 1 Then
                                                Count = Count / 4
                                            ElseIf dis <= 2 Then
                                                Count = Count / 2
                                            ElseIf dis <= 3 Then
                                                Count = Count / 1.33
                                            End If
                                        End If
                                    End If
                                Next
                            End If


                            If AI.Value(x, y) <= 50 And doomed = False And Count > 0 Then
                                Count = Count
                            End If

                            'Make hexes farther away are less likely to be selected
                            If IdealX > -1 And Count > 0 Then
                                ' With maxDistance 5 the bands are as follows. Distance 14 or more
                                ' gives 1. Distance 10 to 13 gives 2. Distance 8 to 9 is divided
                                ' by 1024 with a floor of 3. Distance 7 is divided by 256 with a
                                ' floor of 4, and 6 by 64 with a floor of 5. Distance 5 is halved
                                ' with a floor of 6, then 2 is added. Distance 4 is divided by 1.5
                                ' with a floor of 7, then 4 is added. Distance 3 gets a floor of
                                ' 8, then 6 is added. Distance 2 or less gets 10 added. In round
                                ' 0, far hexes thus keep a small nonzero chance.
                                Dim tempInteger As Integer = game.HandyFunctionsObj.Distance(IdealX, IdealY, 0, x, y, 0, 9999)
                                If tempInteger > maxDistance + 8 Then
                                    Count = 1
                                ElseIf tempInteger > maxDistance + 4 Then
                                    Count = 2
                                ElseIf tempInteger > maxDistance + 2 Then
                                    Count = Count / 1024
                                    If Count < 3 Then
                                        Count = 3
                                    End If
                                ElseIf tempInteger > maxDistance + 1 Then
                                    Count = Count / 256
                                    If Count < 4 Then
                                        Count = 4
                                    End If
                                ElseIf tempInteger > maxDistance Then
                                    Count = Count / 64
                                    If Count < 5 Then
                                        Count = 5
                                    End If
                                ElseIf tempInteger > maxDistance - 1 Then
                                    Count = Count / 2
                                    If Count < 6 Then
                                        Count = 6
                                    End If
                                    Count += 2
                                ElseIf tempInteger > maxDistance - 2 Then
                                    Count = Count / 1.5
                                    If Count < 7 Then
                                        Count = 7
                                    End If
                                    Count += 4
                                ElseIf tempInteger > maxDistance - 3 Then
                                    Count = Count / 1
                                    If Count < 8 Then
                                        Count = 8
                                    End If
                                    Count += 6
                                Else
                                    Count += 10
                                End If

                                ' After round 0 the bands beyond maxDistance are replaced by a
                                ' hard exclusion.
                                If game.Data.Round > 0 Then
                                    If tempInteger > maxDistance Then
                                        Count = 0
                                    End If
                                End If
                            End If


                            ' CL is never Nothing here because of the check at the top. Any
                            ' coordinate already in it is excluded.
                            If IsNothing(CL) = False Then
                                If CL.Exists(x, y, 0) = True Then
                                    Count = 0   'Don't build here!
                                End If
                            End If

                            ' The stored weight is drawn between half the score and the score. The
                            ' key x * 1000 + y identifies the hex while y stays below 1000.
                            If Count > 0 Then
                                Count = RandyNumber.Next(Count / 2, Count)
                                SL.Add(x * 1000 + y, Count, x, y, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next y
        Next x

        ' Weights are lowered according to the threat map before ranking. An empty list comes back
        ' unchanged.
        SL = Helper_GetBestSafeHexes(SL)

        If SL.Counter > -1 Then
            ' After the reverse sort, the loop takes the first entry in list order that passes the
            ' farming-type check. If none passes, onmap is never set to True.
            SL.ReverseSortHighSpeed(False)
            For i = 0 To SL.Counter
                x = SL.Data1(i)
                y = SL.Data2(i)

                Dim tempBool As Boolean = False

                If doomed = True Then

                    tempBool = True

                Else

                    'Don't do in POP with 'No Farming' setting
                    SLID = GetFarmingType(x, y)
                    ' A farming type of 2 skips the hex and moves on to the next-ranked candidate.
                    If SLID = 2 Then  'No farming
                        tempBool = False
                    Else
                        tempBool = True
                    End If
                End If


                If tempBool = True Then
                    BestHex.onmap = True
                    BestHex.x = x
                    BestHex.y = y
                    BestHex.data1 = SL.Weight(i)
                    Exit For
                End If
            Next
        Else
            BestHex.onmap = False
        End If

        Helper_GetBestFarm = BestHex
    End Function

    ''' <summary>
    ''' Each weight is reduced by weight * threat / 400 and clamped at zero; the list passed in is
    ''' modified and returned. For example, a weight of 1000 on a hex with threat 300 loses 750 and
    ''' keeps 250. A threat of 400 or more clears the weight.
    ''' </summary>
    Public Function Helper_GetBestSafeHexes(ByRef SL As SimpleList) As SimpleList 'Takes in a SL of xy locations and the Weights and returns weights reduced by a threat value.
        If SL.Counter = -1 Then
            Return SL
        End If
        Dim Threat As Integer
        Dim x, y, i As Integer
        'Makes AI layer represent threat level- more threat = higher number
        Dim AIThreat As New AIMatrix(game.DC2AIObj)
        Dim regime As Integer
        ' During setup (Turn -1 or round 0), the owner of the first candidate hex is taken as the
        ' regime. If that owner is below 1, the list is returned untouched. Whenever Turn is not
        ' -1, the next test overrides this with Turn, but the early return in round 0 can still
        ' happen first.
        If game.Data.Turn = -1 Or game.Data.Round < 1 Then
            regime = game.Data.MapObj(0).HexObj(SL.Data1(0), SL.Data2(0)).Regime
            If regime < 1 Then
                Return SL
            End If

        End If
        If game.Data.Turn > -1 Then
            regime = game.Data.Turn
        End If

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AIThreat.Value(x, y) = 0
                ' The tests run in this order. An unowned hex gets 10. A hex of regime 1 gets 50,
                ' even when 1 is the chosen regime. A hex of the chosen regime gets 0. Any other
                ' owner gets 300 or 100, depending on relation.
                If game.Data.MapObj(0).HexObj(x, y).Regime <= 0 Then
                    AIThreat.Value(x, y) = 10
                ElseIf game.Data.MapObj(0).HexObj(x, y).Regime = 1 Then
                    AIThreat.Value(x, y) = 50
                ElseIf game.Data.MapObj(0).HexObj(x, y).Regime = regime Then
                    AIThreat.Value(x, y) = 0
                ElseIf game.Data.MapObj(0).HexObj(x, y).Regime <> regime And regime > -1 Then
                    ' A relation value of 0 between the chosen regime and the hex owner gives the
                    ' highest base threat.
                    If game.Data.RegimeObj(regime).RegimeRel(game.Data.MapObj(0).HexObj(x, y).Regime) = 0 Then
                        AIThreat.Value(x, y) = 300
                    Else
                        AIThreat.Value(x, y) = 100
                    End If
                End If
            Next
        Next
        'Expand AI so the threat will 'move' a bit
        AIThreat.ExpandAndRemovePercentageForAnyRegime(999, 0.6, False)
        'Return SL after filtering on threat
        For i = 0 To SL.Counter
            x = SL.Data1(i)
            y = SL.Data2(i)
            ' The product is rounded into the Integer Threat.
            Threat = SL.Weight(i) * AIThreat.Value(x, y) / 400

            SL.Weight(i) = SL.Weight(i) - Threat
            If 0 > SL.Weight(i) Then
                SL.Weight(i) = 0
            End If
        Next
        Return SL
    End Function

    ''' <summary>
    ''' Returns the forestry value of one hex after averaging over the map. The per-landscape base
    ''' is the landscape's own forestry value plus those of up to three chained WithinLoc
    ''' landscapes. The level argument is passed to the averaging call.
    ''' </summary>
    Public Function Helper_GetHexForestryScore(ByVal dataLib As String, ByVal randomLib As String, ByVal level As Integer, ByVal tarX As Integer, ByVal TarY As Integer) As Integer
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim Forestry_SL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, StringListEnum.SE_Forestry, 0, 0))
        Dim AI As AIMatrix = New AIMatrix(game.DC2AIObj)

        ' The array has 50 spare slots above LandscapeTypeCounter. Only indexes up to the counter
        ' are filled; the rest stay 0.
        Dim Forestry(game.Data.LandscapeTypeCounter + 50) As Integer
        For i = 0 To game.Data.LandscapeTypeCounter
            ' Chaining example: landscape 4 with forestry 3 and WithinLoc 7, where landscape 7 has
            ' forestry 2 and WithinLoc 0, totals 5. The chain stops at the first WithinLoc that is
            ' 0 or less.
            Forestry(i) = Val(game.Data.StringListObj(Forestry_SL).GetData(0, i, StringlistenumSE.forestry_forestry))
            Dim WithinLandscape As Integer = Val(game.Data.StringListObj(Forestry_SL).GetData(0, i, StringlistenumSE.forestry_WithinLoc))
            If WithinLandscape > 0 Then
                Forestry(i) += CInt(Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape, StringlistenumSE.forestry_forestry)))
                Dim WithinLandscape2 As Integer = Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape, StringlistenumSE.forestry_WithinLoc))
                If WithinLandscape2 > 0 Then
                    Forestry(i) += CInt(Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape2, StringlistenumSE.forestry_forestry)))
                    Dim WithinLandscape3 As Integer = Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape2, StringlistenumSE.forestry_WithinLoc))
                    If WithinLandscape3 > 0 Then
                        Forestry(i) += CInt(Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape3, StringlistenumSE.forestry_forestry)))
                        Dim WithinLandscape4 As Integer = Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape3, StringlistenumSE.forestry_WithinLoc))
                    End If
                End If
            End If
        Next
        ' Every hex receives its landscape's total, so averaging draws on neighbours regardless of
        ' zone or owner.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                AI.Value(x, y) = Forestry(game.Data.MapObj(0).HexObj(x, y).LandscapeType)
            Next
        Next
        ' AverageValuesForAnyRegime returns the matrix that replaces AI, and the score is read
        ' from that result.
        AI = AI.AverageValuesForAnyRegime(level, False, False)

        Return AI.Value(tarX, TarY)
    End Function

    ''' <summary>
    ''' Returns the best forestry hex of a zone, with data1 set to the final weight and data2 to the
    ''' averaged forestry value there. The base score is the averaged forestry times 10. Hexes in or
    ''' around CL contribute no forestry to the average. Unlike the farm picker, there are no city,
    ''' mining or farm-spacing rules, and no farming-type check.
    ''' </summary>
    Public Function Helper_GetBestForestry(ByVal dataLib As String, ByVal randomLib As String, ByVal zoneId As Integer, ByVal Level As Integer, Optional ByVal tarX As Integer = -1, Optional ByVal tarY As Integer = -1, Optional ByVal maxDistance As Integer = 9999, Optional ByRef CL As CoordList = Nothing) As Coordinate
        If IsNothing(CL) = True Then
            CL = New CoordList
        End If

        Dim BestHex As Coordinate
        Dim CheckedAI As AIMatrix
        Dim AI As AIMatrix
        Dim NoLocAI As AIMatrix
        Dim x As Integer
        Dim y As Integer
        Dim Forestry_SL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, StringListEnum.SE_Forestry, 0, 0))
        Dim RandomZoneListSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(randomLib, StringListEnum.ZoneList, 0, 0))

        Dim SL As SimpleList

        Dim i As Integer
        Dim xmax As Integer
        Dim ymax As Integer

        Dim TarID As Integer
        Dim TarVarSLID As Integer
        Dim CO As Integer
        Dim TarLocX As Integer
        Dim TarLocY As Integer
        Dim Count As Integer

        ' The initial ideal position comes from the zone's row in randomLib's zone list. It is
        ' resolved by zone data below exactly as in the farm picker.
        Dim IdealX As Integer = Val(game.Data.StringListObj(RandomZoneListSL).GetData(0, zoneId, StringlistenumSE.SE_RandomZoneList_InitialHomeX))
        Dim IdealY As Integer = Val(game.Data.StringListObj(RandomZoneListSL).GetData(0, zoneId, StringlistenumSE.SE_RandomZoneList_InitialHomeY))
        xmax = game.Data.MapObj(0).MapWidth
        ymax = game.Data.MapObj(0).MapHeight

        AI = New AIMatrix(game.DC2AIObj)
        CheckedAI = New AIMatrix(game.DC2AIObj)
        NoLocAI = New AIMatrix(game.DC2AIObj)

        ' This builds the same chained per-landscape forestry totals as
        ' Helper_GetHexForestryScore.
        Dim Forestry(game.Data.LandscapeTypeCounter + 50) As Integer
        For i = 0 To game.Data.LandscapeTypeCounter
            Forestry(i) = Val(game.Data.StringListObj(Forestry_SL).GetData(0, i, StringlistenumSE.forestry_forestry))
            Dim WithinLandscape As Integer = Val(game.Data.StringListObj(Forestry_SL).GetData(0, i, StringlistenumSE.forestry_WithinLoc))
            If WithinLandscape > 0 Then
                Forestry(i) += CInt(Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape, StringlistenumSE.forestry_forestry)))
                Dim WithinLandscape2 As Integer = Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape, StringlistenumSE.forestry_WithinLoc))
                If WithinLandscape2 > 0 Then
                    Forestry(i) += CInt(Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape2, StringlistenumSE.forestry_forestry)))
                    Dim WithinLandscape3 As Integer = Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape2, StringlistenumSE.forestry_WithinLoc))
                    If WithinLandscape3 > 0 Then
                        Forestry(i) += CInt(Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape3, StringlistenumSE.forestry_forestry)))
                        Dim WithinLandscape4 As Integer = Val(game.Data.StringListObj(Forestry_SL).GetData(0, WithinLandscape3, StringlistenumSE.forestry_WithinLoc))
                    End If
                End If
            End If
        Next
        ' Each coordinate in CL is marked with 1. After the expansion, any hex whose mark value is
        ' at least 1 keeps forestry 0 in CheckedAI. This lowers the averaged forestry of hexes
        ' around earlier picks.
        For i = 0 To CL.counter
            NoLocAI.Value(CL.coord(i).x, CL.coord(i).y) = 1 'Red
        Next

        ' The expansion is applied to NoLocAI with 3 passed as its first argument.
        NoLocAI.ExpandAndAddValueForAnyRegime(3, False, 9999, False)

        Dim ZoneLibVarID As Integer = game.Data.FindLibVar("zones", dataLib)
        For x = 0 To xmax
            For y = 0 To ymax
                If NoLocAI.Value(x, y) < 1 Then
                    CheckedAI.Value(x, y) = Forestry(game.Data.MapObj(0).HexObj(x, y).LandscapeType)
                Else
                    x = x
                End If
                ' AI holds each hex's zone id here; CheckedAI holds forestry.
                AI.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(ZoneLibVarID)
            Next
        Next
        ' Averaging runs after the marked hexes are zeroed, so those zeros pull down the scores of
        ' nearby hexes.
        CheckedAI = CheckedAI.AverageValuesForAnyRegime(Level, False, False)   'average after taking buildings off


        ' This is the same zone-data resolution as in Helper_GetBestFarm: the location in column
        ' 6, otherwise columns 10 and 11 after round 0.
        TarID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", StringListEnum.zone_data, 0, 0))

        If TarID > -1 Then

            TarVarSLID = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 6))  'KingLoc
            If TarVarSLID > 0 Then
                CO = game.HandyFunctionsObj.GetLocationByID(TarVarSLID)
                If CO > -1 Then
                    IdealX = game.Data.LocObj(CO).X
                    IdealY = game.Data.LocObj(CO).Y
                    TarLocX = IdealX
                    TarLocY = IdealY
                End If
            Else
                If game.Data.Round > 0 Then
                    IdealX = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 10))  'KingTarX
                    IdealY = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 11))  'KingTarY
                    TarLocX = IdealX
                    TarLocY = IdealY
                Else
                    TarLocX = TarLocX
                End If
            End If
        End If


        SL = New SimpleList
        For x = 0 To xmax
            For y = 0 To ymax
                ' The same zone, target and empty-hex filters apply as in the farm picker.
                If AI.Value(x, y) = zoneId And (tarX = -1 Or tarX = x And tarY = y) Then
                    If game.Data.MapObj(0).HexObj(x, y).Location = -1 Or tarX > -1 Then

                        Count = 0
                        ' An averaged forestry of 7 starts the score at 70. Zero or negative
                        ' values start at 0.
                        If CheckedAI.Value(x, y) > 0 Then
                            Count = CheckedAI.Value(x, y) * 10
                        End If

                        ' Each neighbour holding a location halves the score again, so two such
                        ' neighbours quarter it.
                        For i = 1 To 6
                            Dim n1 As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                            If n1.onmap = True Then
                                If game.Data.MapObj(0).HexObj(n1.x, n1.y).Location > -1 Then
                                    Count = Count / 2
                                End If
                            End If
                        Next

                        ' The ideal hex is excluded in every round, not just round 0.
                        If x = IdealX And y = IdealY Then
                            Count = 0
                        End If

                        If IdealX > -1 Then
                            Dim distance As Integer = game.HandyFunctionsObj.Distance(IdealX, IdealY, 0, x, y, 0, 9999)

                            ' Bands relative to maxDistance: beyond it, the score is divided by
                            ' 64. At exactly maxDistance it is divided by 16. One hex closer gives
                            ' /9, two closer gives /4, and anything nearer is unchanged. With the
                            ' default of 9999 the bands rarely apply.
                            If distance > maxDistance Then
                                Count = Count / 64
                            ElseIf distance > maxDistance - 1 Then
                                Count = Count / 16
                            ElseIf distance > maxDistance - 2 Then
                                Count = Count / 9
                            ElseIf distance > maxDistance - 3 Then
                                Count = Count / 4
                            End If

                            ' After round 0, hexes beyond maxDistance are excluded instead of only
                            ' being reduced.
                            If game.Data.Round > 0 Then
                                If distance > maxDistance Then
                                    Count = 0
                                End If
                            End If

                        End If

                        If CL.Exists(x, y, 0) Then
                            Count = 0   'Don't build here!
                        End If

                        If Count > 0 Then
                            ' The same random draw from half the score up to the score applies as
                            ' in the farm picker.
                            Count = RandyNumber.Next(Count / 2, Count)
                            SL.Add(x * 1000 + y, Count, x, y, 0, 0, 0, True, False)
                        End If
                    End If

                End If
            Next y
        Next x
        SL = Helper_GetBestSafeHexes(SL)
        If SL.Counter > -1 Then
            ' After the reverse sort, the entry at index 0 is returned without further checks.
            SL.ReverseSort()
            x = SL.Data1(0)
            y = SL.Data2(0)
            BestHex.onmap = True
            BestHex.x = x
            BestHex.y = y
            BestHex.data1 = SL.Weight(0)
            BestHex.data2 = CheckedAI.Value(x, y)
            Helper_GetBestForestry = BestHex
        Else
            BestHex.onmap = False
            Helper_GetBestForestry = BestHex
        End If
    End Function

    ''' <summary>
    ''' Returns the best scavenging hex of a zone, with data1 set to the final weight. The base
    ''' score is the hex's own scavenge value times 10, with no averaging and no spreading around CL
    ''' entries. Neighbour halving, ideal-hex exclusion, distance bands and CL exclusion follow
    ''' Helper_GetBestForestry.
    ''' </summary>
    Public Function Helper_GetBestScavenge(ByVal dataLib As String, ByVal randomLib As String, ByVal zoneId As Integer, Optional ByVal tarX As Integer = -1, Optional ByVal tarY As Integer = -1, Optional ByVal maxDistance As Integer = 9999, Optional ByRef CL As CoordList = Nothing) As Coordinate
        If IsNothing(CL) = True Then
            CL = New CoordList
        End If
        Dim BestHex As Coordinate
        Dim CheckedAI As AIMatrix
        Dim AI As AIMatrix
        Dim i As Integer
        Dim RandomZoneListSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(randomLib, StringListEnum.ZoneList, 0, 0))
        Dim x As Integer
        Dim y As Integer

        Dim SL As SimpleList

        Dim xmax As Integer
        Dim ymax As Integer

        Dim TarID As Integer
        Dim TarVarSLID As Integer
        Dim CO As Integer
        Dim TarLocX As Integer
        Dim TarLocY As Integer
        Dim Count As Integer

        Dim IdealX As Integer = Val(game.Data.StringListObj(RandomZoneListSL).GetData(0, zoneId, StringlistenumSE.SE_RandomZoneList_InitialHomeX))
        Dim IdealY As Integer = Val(game.Data.StringListObj(RandomZoneListSL).GetData(0, zoneId, StringlistenumSE.SE_RandomZoneList_InitialHomeY))
        xmax = game.Data.MapObj(0).MapWidth
        ymax = game.Data.MapObj(0).MapHeight

        AI = New AIMatrix(game.DC2AIObj)
        CheckedAI = New AIMatrix(game.DC2AIObj)


        Dim ScavengeLibVarID As Integer = game.Data.FindLibVar("scavenge", dataLib)
        Dim ZoneLibVarID As Integer = game.Data.FindLibVar("zones", dataLib)
        For x = 0 To xmax
            For y = 0 To ymax
                ' CheckedAI holds the raw scavenge value per hex, and AI holds the zone id.
                CheckedAI.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(ScavengeLibVarID)
                AI.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(ZoneLibVarID)
            Next
        Next

        ' This is the same zone-data override of the ideal position as in the other pickers.
        TarID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", StringListEnum.zone_data, 0, 0))
        If TarID > -1 Then

            TarVarSLID = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 6))  'KingLoc
            If TarVarSLID > 0 Then
                CO = game.HandyFunctionsObj.GetLocationByID(TarVarSLID)
                If CO > -1 Then
                    IdealX = game.Data.LocObj(CO).X
                    IdealY = game.Data.LocObj(CO).Y
                    TarLocX = IdealX
                    TarLocY = IdealY
                End If
            Else
                If game.Data.Round > 0 Then
                    IdealX = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 10))  'KingTarX
                    IdealY = Val(game.Data.StringListObj(TarID).GetData(0, zoneId, 11))  'KingTarY
                    TarLocX = IdealX
                    TarLocY = IdealY
                Else
                    TarLocX = TarLocX
                End If
            End If
        End If


        SL = New SimpleList
        For x = 0 To xmax
            For y = 0 To ymax
                If AI.Value(x, y) = zoneId And (tarX = -1 Or tarX = x And tarY = y) Then
                    If game.Data.MapObj(0).HexObj(x, y).Location = -1 Or tarX > -1 Then

                        Count = 0
                        ' A scavenge value of 4 starts the score at 40. Values of 0 or below start
                        ' at 0 and are dropped.
                        If CheckedAI.Value(x, y) > 0 Then
                            Count = CheckedAI.Value(x, y) * 10
                        End If

                        For i = 1 To 6
                            Dim n1 As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                            If n1.onmap = True Then
                                If game.Data.MapObj(0).HexObj(n1.x, n1.y).Location > -1 Then
                                    ' Halvings compound, so a hex beside three locations keeps an
                                    ' eighth of its score.
                                    Count = Count / 2
                                End If
                            End If
                        Next

                        If x = IdealX And y = IdealY Then
                            Count = 0
                        End If

                        If IdealX > -1 Then
                            Dim distance As Integer = game.HandyFunctionsObj.Distance(IdealX, IdealY, 0, x, y, 0, 9999)

                            ' These are the same distance bands as the forestry picker: /64 beyond
                            ' maxDistance, then /16, /9 and /4 for the three rings at and inside
                            ' it.
                            If distance > maxDistance Then
                                Count = Count / 64
                            ElseIf distance > maxDistance - 1 Then
                                Count = Count / 16
                            ElseIf distance > maxDistance - 2 Then
                                Count = Count / 9
                            ElseIf distance > maxDistance - 3 Then
                                Count = Count / 4
                            End If

                            If game.Data.Round > 0 Then
                                If distance > maxDistance Then
                                    Count = 0
                                End If
                            End If
                        End If

                        If CL.Exists(x, y, 0) Then
                            Count = 0   'Don't build here!
                        End If

                        If Count > 0 Then
                            Count = RandyNumber.Next(Count / 2, Count)
                            SL.Add(x * 1000 + y, Count, x, y, 0, 0, 0, True, False)
                        End If
                    End If

                End If
            Next y
        Next x

        ' Threat reduction runs before ranking, exactly as for farms and forestry.
        SL = Helper_GetBestSafeHexes(SL)

        If SL.Counter > -1 Then
            SL.ReverseSort()
            x = SL.Data1(0)
            y = SL.Data2(0)
            BestHex.onmap = True
            BestHex.x = x
            BestHex.y = y
            BestHex.data1 = SL.Weight(0)
            Helper_GetBestScavenge = BestHex
        Else
            BestHex.onmap = False
            Helper_GetBestScavenge = BestHex
        End If
    End Function
    ''' <summary>
    ''' The zonemines table is searched in both directions. A row listing zoneId as main zone with
    ''' zone2id as neighbour counts, and so does a row listing zone2id as main zone with zoneId as
    ''' neighbour. The answer is therefore the same whichever order the two ids are passed in.
    ''' </summary>
    Public Function Helper_AreZonesNeighbour(ByVal dataLib As String, ByVal zoneId As Integer, ByVal zone2id As Integer) As Boolean
        Dim SL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, StringListEnum.zonemines, 0, 0))
        If game.Data.StringListObj(SL).FindValue(StringlistenumSE.zonemines_main_zoneId, zoneId, StringlistenumSE.zonemines_NeighbourZone, zone2id) = True Then
            Return True
        End If
        If game.Data.StringListObj(SL).FindValue(StringlistenumSE.zonemines_main_zoneId, zone2id, StringlistenumSE.zonemines_NeighbourZone, zoneId) = True Then
            Return True
        End If

        Return False
    End Function
#End Region

End Class
