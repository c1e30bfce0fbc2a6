Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass
    ''' <summary>
    ''' Spreads logistics points for the regime whose turn it is over the hex map. Results go
    ''' into each hex's LISpoints (slots 0 to 5 per direction, 6 for the hex total), into
    ''' LISpull and into an explanation list. A calibration call only makes sure the traffic
    ''' matrices exist and clears traffic on hexes the regime does not hold, then returns. A
    ''' preview keeps copies of the hex LIS arrays, runs the full spread, copies the result into
    ''' the tempPreview arrays and puts the originals back. With onlyForAssetID the preview runs
    ''' for that one asset, with hub values from the asset modification rows and the pull
    ''' network of the last full preview.
    ''' </summary>
    Public Sub LIS_SetNetwork(ByVal isCalibrationCall As Boolean, Optional ByVal isPreview As Boolean = False, Optional ByVal onlyForAssetID As Integer = -1)
        ' X and Y are the loop position in nearly every map sweep of this method, and the pull
        ' capacity expansion also uses them for the hex being expanded. Inside the per-hex routing
        ' sweep, X and Y still hold the requesting hex that the walk back starts from. The retry
        ' predictions there scan the map with scanX and scanY for that reason.
        Dim X, Y As Integer
        ' idx and k are shared counters. idx drives the runner sweeps, the style loop over
        ' tempLIS, the asset and modification list scans and the 0 to 8 slot loops. k serves the
        ' request item loops, the came-from direction in asset routing and the lane percentage. k
        ' keeps the percentage of the last branch visited, so code that reads k after a loop sees
        ' that branch's value.
        Dim idx, k As Integer
        Dim hqX, hqY As Integer
        Dim moveType, moveTypeExtra As Integer
        Dim moveTypeName As String
        Dim fr As String
        Dim pullShare As Integer
        ' cams is a Coordinate whose onmap flag ends the came-from walks in the rail zone pass. In
        ' the pull capacity expansion it holds the neighbour being tried, and its onmap flag skips
        ' directions that fall off the map.
        Dim cams As Coordinate
        Dim logTabDistributionStyle As Integer
        ' pullFreeAp and pullLisPts belong to the source and pass being expanded in the capacity
        ' pass. pullLisPts is replaced for every entry by that entry's undecayed remains value,
        ' and a refocus can lower it while the entry's six directions are tried.
        Dim pullFreeAp, pullLisPts As Integer
        Dim listCount, hqUnitNr, assetId, meetX, meetY As Integer
        ' These four coordinates follow TempCameFrom links backwards. walker finds where a unit's
        ' chain meets the HQ's first-stage reach. pathCell and pathPrev step from a requesting hex
        ' towards the source while road pull is laid. pathPrevPrev looks one link further back, so
        ' asset routing can compare the road pull that started on the lane behind.
        Dim walker, pathCell, pathPrev, pathPrevPrev As Coordinate
        Dim assetLocId, assetRegimeId As Integer
        Dim hasCustomPull As Boolean
        ' lisTraffic is indexed by hex, direction 0 to 5 and layer. It is filled from
        ' GetLisTraffic once per call and only read after that, by the pull walk-back and by the
        ' branch split.
        Dim lisTraffic(,,,) As Integer
        Dim predictedCoords As CoordList
        Dim pullKind, rowNr, passNr, dirNr, facingDir, oppositeDir, entryNr, newNr As Integer
        Dim locNr, freeAP, lisPts As Integer
        Dim lisActive As Boolean
        Dim laneTraffic As NeighboursExtra
        Dim lisPullingActive As Boolean
        Dim pts, tmpA, tmpB, tmpC, tmpD, tmpE, tmpF As Integer
        Dim libVarNr As Integer
        Dim stringListID As Integer
        Dim stringListData As String
        Dim stringListColNr As Integer
        Dim extensionText As String
        Dim extensionValue As Integer
        Dim mergedAssetId, pullPts, requestPts, lisTabRow As Integer
        Dim railHubHex(,), railZoneHex(,) As Boolean
        Dim pass1, pass2 As Boolean
        Dim locTruckPts, locTruckFreeAp, locMaglevPts, locMaglevFreeAp As Integer
        Dim pullLisType, pullPass, pullPassCount As Integer
        Dim distList, distList_Remains As SimpleList
        Dim cells As Boolean
        ' These hold the working values of one expansion step in the capacity pass: the prediction
        ' AP at the hex and at its neighbour, the AP a step adds, the bonus that pays part of it
        ' and the points that would leave over the edge.
        Dim weight, apHere, apNext, apExtra, bonusUsed, ptsOnward As Integer
        Dim refocusCount, logBonus, findIndex As Integer
        Dim pullRounds, pullRound As Integer
        ' pullAssigned is indexed by hex and pull kind 1 to 3. Only cities and units write to it,
        ' because assets route their full pull in the first round.
        Dim pullAssigned(,,) As Integer
        Dim hqUnits, ownAssets As SimpleList
        ' assetPull, unitPull and cityPull are per-hex request totals for the one HQ or asset
        ' being routed. They are cleared before each entry, filled by the matching request block
        ' and read once by the per-hex routing sweep. Only what ends up in roadPull, PossiblePull
        ' and LISpull carries over between entries.
        Dim assetPull(,), unitPull(,), cityPull(,) As Integer
        ' assetRoutePull is indexed by hex and direction 0 to 6. Slots 0 to 5 hold the highest
        ' asset pull routed over each lane, and slot 6 the running total through the hex; it is
        ' cleared for every entry. roadPullStart is a copy of roadPull taken before assets are
        ' routed.
        Dim assetRoutePull(,,), roadPullStart(,,) As Integer
        Dim assetRegime(), assetHq() As Integer
        Dim unitReach(,) As Integer
        Dim startCoords As CoordList
        Dim unitNr, itemPullWeight, assetDivider, assetPullPercent, assetNr As Integer
        Dim addPull, replacedPull As Boolean
        Dim ptsBefore As Integer
        Dim retry As Boolean
        Dim retryCount As Integer
        Dim scanX, scanY As Integer
        Dim truckPts, truckFreeAp, maglevPts, maglevFreeAp, locId, assetAtLoc As Integer
        Dim lisPercentage As Integer
        Dim typeMatches As Boolean
        Dim zonePass, zonePassCount As Integer
        Dim firstSplit As Boolean
        Dim firstActive, lastRunner As Integer
        ' Each LisRunner carries a share of one source's points along roads. Its position,
        ' direction, AP used, undecayed lisPoints, extension allowance, refocus count and branch
        ' count travel with it. active marks a runner that moves in the next sweep, awaitingSplit
        ' one that waits at a junction, and originRunner holds its ancestry of runner indexes back
        ' to the root.
        Dim lisRunners() As LisRunner
        ' One visit list per hex, Nothing until a runner first records its ancestry there. A new
        ' array is made for every source, style and zone pass, so visits never carry over from one
        ' flow to another.
        Dim runnerVisits(,) As SimpleList
        Dim runnersActive, continueRunner As Boolean
        Dim moveCost, nextHex As Coordinate
        Dim roadType, apCost, extensionLeft As Integer
        Dim blockSend, blockReceive, runnerEnds As Boolean
        Dim refocusPts As Integer
        Dim refocusText As String
        Dim lastOpenDir, openDirs, closedDirs As Integer
        Dim neighbourHex, neighbourCost As Coordinate
        Dim equalBranches, pullPotential, pullPtsUsed As Integer
        Dim backDir, visitNr As Integer
        Dim pullDirs As Integer
        Dim sorter As SimpleList
        Dim pullMode, pullModeMax As Integer
        Dim calcPull As Boolean
        Dim splitHex, splitCost As Coordinate
        Dim allowBranch As Boolean
        Dim trafficLayer, wayPctTotal, branchIncrease, pullAvailable, pullUsed As Integer
        Dim apFactor As Single
        Dim removedPts As Integer
        Dim branchLevel As Double
        Dim branchNr As Integer

        ' Index of the explanation list the log rows go to. -1 means nothing is logged, and
        ' every write checks it.
        Dim id As Integer = -1
        ' The name held here is passed to FindLibVar and to CheckStringlistID, so every hex
        ' library value and list lookup in this method goes to the same library.
        Dim stringListData_SE_Data As String
        stringListData_SE_Data = "SE_Data"
        ' stringListID2 is used as the asset list. Its rows are read with column 0 as the asset
        ' id, column 6 as the location id and column 8 as the owning regime's id. The pull
        ' routing, the preview seeding and the final step that gives asset hexes at least 1 point
        ' all read it.
        Dim stringListID2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        ' id_LogTab2 gives an item's pull weight in column 3, looked up by item id. Unit requests,
        ' location log entries and location requests all multiply their amounts by this weight,
        ' and items with a weight of 0 or less add nothing.
        Dim id_LogTab2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 149, 0, 0))
        ' id_AssetTab3 is read per asset row. Asset pull takes column 0, or column 14 when that is
        ' positive, as the asset a row counts for. Column 1 is the key into id_AssetTab4, columns
        ' 3 and 4 the hex, columns 5 and 8 are conditions, and column 15 is a percentage. The
        ' single-asset preview reads the asset's hex from columns 3 and 4.
        Dim id_AssetTab3 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))
        ' id_AssetTab4 is looked up with the key from column 1 of an id_AssetTab3 row. Its columns
        ' 2 and 5, and column 32 when the list is at least 32 columns wide, feed the asset pull
        ' formula.
        Dim id_AssetTab4 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))

        ' altRailMoveCostBaseSetting changes the runner rules in several places. Log rows get two
        ' extra columns, any shared ancestor at the next hex ends a runner, and a runner that ends
        ' delivers nothing on its last step. Push branches each get points scaled by lane
        ' percentage over the average instead of a divided share, and each pull branch starts from
        ' the full points.
        Dim altRailMoveCostBaseSetting As Boolean = False
        ' Both settings depend only on data: the rule value and the Designer number.
        ' SEuseMidcore is a class field, so its value stays after this call.
        If CInt(Val(game.Data.RuleVar(611))) >= 1 And CInt(Val(game.Data.Designer)) >= 189 Then
            altRailMoveCostBaseSetting = True
        End If
        ' SEuseMidcore is cleared first and then set again from data on each call, so no value
        ' from an earlier call is carried into this one. Within this method it only decides
        ' whether cacheMidSet is cleared at the end.
        SEuseMidcore = False
        If CInt(Val(game.Data.Designer)) >= 190 And altRailMoveCostBaseSetting Then
            SEuseMidcore = altRailMoveCostBaseSetting
        End If
        ' The global row is read through DrawMod.TGame instead of game, with the same
        ' CheckStringlistID and GetStringListByID pattern as the other lookups.
        Dim tempSE_GlobalVars_Root As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListData_SE_Data, 156, 0, 0))
        Dim is_AiMidcoreSet As Boolean = False
        Dim logTabHqMaster As Integer
        ' An empty or non-numeric cell gives 0 through Val, which leaves is_AiMidcoreSet False.
        logTabHqMaster = CInt(Val(game.Data.StringListObj(tempSE_GlobalVars_Root).GetData(0, 78, 2)))
        If logTabHqMaster > 0 Then
            is_AiMidcoreSet = True
        End If
        ' An AI regime turns both settings on whenever the global row holds a positive value,
        ' whatever the rule value and Designer number say.
        If game.Data.RegimeObj(game.Data.Turn).AI And is_AiMidcoreSet Then
            SEuseMidcore = True
            altRailMoveCostBaseSetting = True
        End If

        ' This only matters together with altRailMoveCostBaseSetting. When both hold, the
        ' branch AP cost and the depth cap on new branches are skipped, and log rows drop the
        ' br= figure.
        Dim altRailMoveCostBaseSettingDesigner As Boolean = False
        If CInt(Val(game.Data.Designer)) >= 211 Then
            altRailMoveCostBaseSettingDesigner = True
        End If

        ' Every MakeMovePrediction2 call below overwrites the shared TempValue,
        ' TempValueSpecial and TempCameFrom buffers, so their contents are copied here and
        ' written back at the end. Like every map array here, these are dimensioned to
        ' MapWidth and MapHeight inclusive.
        Dim HexTemp(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Object
        Dim HexEmptySpecial(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Object
        Dim HexCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Object

        ' This first sweep runs on every call, calibration included, so the temp buffers are saved
        ' before any prediction can run.
        For X = 0 To game.Data.MapObj(0).MapWidth
            For Y = 0 To game.Data.MapObj(0).MapHeight
                HexTemp(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
                HexEmptySpecial(X, Y) = game.EditObj.TempValueSpecial(0).Value(X, Y)
                HexCameFrom(X, Y) = game.EditObj.TempCameFrom(0).Value(X, Y)
                ' Traffic left on hexes the regime no longer holds is cleared on every call,
                ' calibration included.
                If Not IsNothing(game.Data.RegimeObj(game.Data.Turn).Trafic(0)) AndAlso game.Data.MapObj(0).HexObj(X, Y).Regime <> game.Data.Turn Then
                    game.Data.RegimeObj(game.Data.Turn).Trafic(0).Value(X, Y) = 0
                End If
            Next
        Next
        ' The message is only shown for a human regime during a turn. The second call near the end
        ' uses the same condition, so the two checks must stay alike.
        If isPreview And Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.InTurn Then
            game.EventRelatedObj.ExecSuperImposeMessage("Calculating", "Hold on while we calculate the logistics Preview...", 0, 0, "")
        End If

        ' Which explanation lists are cleared depends on the call. List 511 is cleared on full
        ' runs, list 512 on every run that is not a calibration, and list 505 only on a real
        ' turn run. A single-asset preview leaves list 511 alone, so the full preview log
        ' stays next to the asset log.
        If Not isCalibrationCall And onlyForAssetID < 1 Then
            id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 511, 0, 0))
            If id > -1 Then
                game.Data.StringListObj(id).ClearAllRows()
            End If
        End If
        If Not isCalibrationCall Then
            id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 512, 0, 0))
            If id > -1 Then
                game.Data.StringListObj(id).ClearAllRows()
            End If
        End If
        If Not isCalibrationCall And Not isPreview Then
            id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 505, 0, 0))
            If id > -1 Then
                game.Data.StringListObj(id).ClearAllRows()
            End If
        End If

        ' After this, id points at list 505 only for a human, awake regime on a real turn run.
        ' The preview branch below sets id again after these resets, and the log writes check
        ' AI themselves.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            id = -1
        End If
        If game.Data.RegimeObj(game.Data.Turn).Sleep = True Then
            id = -1
        End If
        If isCalibrationCall Then
            id = -1
        End If

        ' These pool totals come from the asset modification rows in a single-asset preview and
        ' stay 0 in every other call. They are only used to seed the location on the asset's own
        ' hex, and each one is set there only if it is positive.
        Dim maglevHubPoolFreeAP As Integer = 0
        Dim maglevHubPoolPts As Integer = 0
        Dim truckHubPoolFreeAP As Integer = 0
        Dim truckHubPoolPts As Integer = 0
        ' assetHexX and assetHexY stay -1 unless a single asset without an extension is previewed.
        ' The preview seeding tests assetHexX = -1 to choose between seeding every owned location
        ' and seeding only the one on the asset's hex.
        Dim assetHexX As Integer = -1
        Dim assetHexY As Integer = -1
        ' lastUsedHub_x and lastUsedHub_y hold the asset's hex in the extension case, where the
        ' runner step lowers the bonus there by logExtensionRange. They stay -1 in every other
        ' call, and the runner test also checks that lastUsedHub_x is above -1.
        Dim lastUsedHub_x As Integer = -1
        Dim lastUsedHub_y As Integer = -1
        ' The sum of the asset's extension rows. Besides lowering the bonus, a positive value adds
        ' naval links to a single-asset run and turns the asset layer into a difference to the
        ' full preview.
        Dim logExtensionRange As Integer = 0

        ' Reset on every call and set only when the previewed asset has an extension.
        game.EditObj.layerLisOnlyAssetId_isSupplyBase = False
        ' An asset id above -1 logs to list 512 and -1 logs to list 511. On non-calibration runs
        ' both lists are cleared above in those cases, so each preview log starts empty.
        If isPreview Then
            If onlyForAssetID > -1 Then
                id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 512, 0, 0))
            Else
                id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 511, 0, 0))
            End If

            'if onlyForAssetID is set then we use it as supply source
            If onlyForAssetID > -1 Then
                ' Every row of the modification list whose column 0 equals the asset id is read.
                ' Columns 1 and 2 pick the kind of row, column 3 names the value and column 4
                ' holds the amount.
                Dim assetModsListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 361, 0, 0))
                ' The asset's hex comes from columns 3 and 4 of id_AssetTab3, the same columns
                ' that asset pull reads as a row's hex. The seeding step later compares it with
                ' location hexes.
                assetHexX = CInt(Val(game.Data.StringListObj(id_AssetTab3).GetData(9, onlyForAssetID, 3)))
                assetHexY = CInt(Val(game.Data.StringListObj(id_AssetTab3).GetData(9, onlyForAssetID, 4)))

                For idx = 0 To game.Data.StringListObj(assetModsListId).Length
                    If CInt(Val(game.Data.StringListObj(assetModsListId).Data(idx, 0))) = onlyForAssetID Then
                        ' Rows with 6 and 14 in columns 1 and 2 add their column 4 amount to
                        ' the hub pool named in column 3. Names are compared lower-cased, and
                        ' several rows with the same name add up.
                        If CInt(Val(game.Data.StringListObj(assetModsListId).Data(idx, 1))) = 6 AndAlso CInt(Val(game.Data.StringListObj(assetModsListId).Data(idx, 2))) = 14 Then
                            stringListData = game.Data.StringListObj(assetModsListId).Data(idx, 3)
                            stringListColNr = CInt(Val(game.Data.StringListObj(assetModsListId).Data(idx, 4)))
                            ' With two matching rows naming TruckPoints at 300 and 200,
                            ' truckHubPoolPts ends at 500. A name that matches none of the four is
                            ' ignored.
                            If stringListData.ToLower = "truckpoints" Then
                                truckHubPoolPts += stringListColNr
                            End If
                            If stringListData.ToLower = "maglevpoints" Then
                                maglevHubPoolPts += stringListColNr
                            End If
                            If stringListData.ToLower = "truckfreeap" Then
                                truckHubPoolFreeAP += stringListColNr
                            End If
                            If stringListData.ToLower = "maglevfreeap" Then
                                maglevHubPoolFreeAP += stringListColNr
                            End If
                        End If
                        'log extension range
                        If CInt(Val(game.Data.StringListObj(assetModsListId).Data(idx, 1))) = 5 AndAlso CInt(Val(game.Data.StringListObj(assetModsListId).Data(idx, 2))) = 14 Then
                            ' Rows with 5 and 14 in columns 1 and 2 add to logExtensionRange,
                            ' but only under the name 'logistical extension'.
                            extensionText = game.Data.StringListObj(assetModsListId).Data(idx, 3)
                            extensionValue = CInt(Val(game.Data.StringListObj(assetModsListId).Data(idx, 4)))
                            If extensionText.ToLower = "logistical extension" Then
                                logExtensionRange += extensionValue
                            End If
                        End If
                    End If
                Next
                ' An asset with an extension is not used as a source of its own. Its hex is
                ' kept as lastUsedHub, and clearing assetHexX makes the seeding step below
                ' fill every owned location from its own hex values. This run lowers the bonus
                ' at that hex by logExtensionRange, and the asset layer is stored as the last
                ' full preview minus this run.
                If logExtensionRange > 0 Then
                    ' EditObj keeps this flag after the call. Together with tempPreviewAssetLIS,
                    ' it marks an asset layer built as a difference to the full preview.
                    game.EditObj.layerLisOnlyAssetId_isSupplyBase = True
                    lastUsedHub_x = assetHexX
                    lastUsedHub_y = assetHexY
                    assetHexX = -1
                    assetHexY = -1
                End If
            End If
        End If
        ' Logging needs at least 7 columns in the list, and a narrower list switches it off
        ' for this call. With the alternative setting, send and receive rows carry two more
        ' values, so columns 8 and 9 are added when missing. Adding a column also clears every
        ' row.
        If id > -1 Then
            If game.Data.StringListObj(id).Width < 7 Then
                id = -1
            ElseIf altRailMoveCostBaseSetting Then
                If game.Data.StringListObj(id).Width < 8 Then
                    game.Data.StringListObj(id).AddCol(8, "LogPts")
                    game.Data.StringListObj(id).ClearAllRows()
                End If
                If game.Data.StringListObj(id).Width < 9 Then
                    game.Data.StringListObj(id).AddCol(9, "OfOrigLogPts")
                    game.Data.StringListObj(id).ClearAllRows()
                End If
            End If
        End If

        ' This marks owned locations that are sources themselves: index 1 for trucks, 2 for
        ' rail. Runners and the pull capacity expansion refocus or stop when they reach such a
        ' hex.
        Dim tempLisType(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 4) As Integer
        If Not isCalibrationCall Then
            For X = 0 To game.Data.MapObj(0).MapWidth
                For Y = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(X, Y).Regime = game.Data.Turn Then
                        locNr = game.Data.MapObj(0).HexObj(X, Y).Location
                        If locNr > -1 Then
                            ' A preview reads the source values from hex library values, as the
                            ' preview seeding below does. A turn run reads the tempLIS lists
                            ' already on the location. Both follow the seeding rules, so runners
                            ' refocus only at hexes that will send points themselves.
                            If isPreview Then
                                libVarNr = game.Data.FindLibVar("truckPoints", stringListData_SE_Data)
                                pts = game.Data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(libVarNr)
                                libVarNr = game.Data.FindLibVar("truckFreeAp", stringListData_SE_Data)
                                tmpA = game.Data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(libVarNr)
                                libVarNr = game.Data.FindLibVar("maglevPoints", stringListData_SE_Data)
                                tmpB = game.Data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(libVarNr)
                                libVarNr = game.Data.FindLibVar("maglevFreeAp", stringListData_SE_Data)
                                tmpC = game.Data.MapObj(0).HexObj(X, Y).GetHexLibVarValue(libVarNr)
                                ' A source needs both points and free AP. Points with no AP do
                                ' not count.
                                If pts > 0 And tmpA > 0 Then
                                    ' A hex with 500 truck points and 0 truck free AP stays at 0,
                                    ' so runners pass it without refocusing.
                                    tempLisType(X, Y, 1) = pts
                                End If
                                If tmpB > 0 And tmpC > 0 Then
                                    tempLisType(X, Y, 2) = tmpB
                                End If
                            Else
                                ' A turn run only counts a location as a source when both of its
                                ' lists exist and tempLIS has at least one entry.
                                If Not IsNothing(game.Data.LocObj(locNr).tempLIS) And Not IsNothing(game.Data.LocObj(locNr).tempLISfreeAP) Then
                                    If game.Data.LocObj(locNr).tempLIS.Counter > -1 Then
                                        For idx = 1 To 2
                                            pts = game.Data.LocObj(locNr).tempLIS.FindWeight(idx, -1, -1, -1, -1, -1)
                                            tmpA = game.Data.LocObj(locNr).tempLISfreeAP.FindWeight(idx, -1, -1, -1, -1, -1)
                                            If pts > 0 And tmpA > 0 Then
                                                tempLisType(X, Y, idx) = pts
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If

        ' The preview works on the real hex arrays, so their values are kept here and written
        ' back once the preview has been copied out.
        If isPreview And Not isCalibrationCall Then
            ' These class-level arrays use slots 0 to 8, like the hex LIS arrays they copy. They
            ' are shrunk again at the end of the preview, so they only hold real data while a
            ' preview runs.
            ReDim tempLISwithoutLogExt(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 8)
            ReDim cacheLIShistory(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 8)
            ReDim cacheLISpoints(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 8)
            ReDim cacheLIStotalHistory(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 8)
            ReDim cacheLISorganic(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 8)
            ReDim cacheLISorganicPercentage(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 8)
            ReDim cacheLISpull(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 8)
            For X = 0 To game.Data.MapObj(0).MapWidth
                For Y = 0 To game.Data.MapObj(0).MapHeight
                    For idx = 0 To 8
                        ' Within this method tempLISwithoutLogExt is only zeroed here and shrunk
                        ' at the end.
                        tempLISwithoutLogExt(X, Y, idx) = 0
                        cacheLIShistory(X, Y, idx) = game.Data.MapObj(0).HexObj(X, Y).LIShistory(idx)
                        cacheLISpoints(X, Y, idx) = game.Data.MapObj(0).HexObj(X, Y).LISpoints(idx)
                        cacheLIStotalHistory(X, Y, idx) = game.Data.MapObj(0).HexObj(X, Y).LIStotalHistory(idx)
                        cacheLISorganic(X, Y, idx) = game.Data.MapObj(0).HexObj(X, Y).LISorganic(idx)
                        cacheLISorganicPercentage(X, Y, idx) = game.Data.MapObj(0).HexObj(X, Y).LISorganicPercentage(idx)
                        cacheLISpull(X, Y, idx) = game.Data.MapObj(0).HexObj(X, Y).LISpull(idx)
                    Next
                Next
            Next
        End If

        ' Lane levels per hex and direction: layer 0 for trucks, 1 for rail, 2 for pull.
        ReDim lisTraffic(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 5, 3)
        ' roadPull holds the pull still waiting on each hex's outgoing lanes 0 to 5. Routing
        ' raises it, and passing runners and pull branches lower it, never below 0.
        Dim roadPull(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 5) As Integer
        ' A calibration call returns soon after this. Apart from the traffic clearing at the
        ' start, creating missing Trafic and Trafic2 matrices at map size is all it changes in the
        ' regime.
        If IsNothing(game.Data.RegimeObj(game.Data.Turn).Trafic(0)) Then
            game.Data.RegimeObj(game.Data.Turn).Trafic(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If
        If IsNothing(game.Data.RegimeObj(game.Data.Turn).Trafic2(0)) Then
            game.Data.RegimeObj(game.Data.Turn).Trafic2(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If
        ' If the regime's traffic matrix is smaller than the map, no lane levels are read and
        ' every lane stays at level 0, which means 100%.
        If game.Data.RegimeObj(game.Data.Turn).Trafic(0).Value.GetUpperBound(0) >= game.Data.MapObj(0).MapWidth Then
            For X = 0 To game.Data.MapObj(0).MapWidth
                For Y = 0 To game.Data.MapObj(0).MapHeight
                    If Not isCalibrationCall Then
                        For idx = 0 To 8
                            game.Data.MapObj(0).HexObj(X, Y).LISpull(idx) = 0
                        Next
                    End If
                    ' GetLisTraffic gives one set of six lane levels with flags for truck, rail
                    ' and pull. The same six values go into each layer whose flag is set, so one
                    ' hex cannot hold different levels for trucks and rail in one call.
                    laneTraffic = game.HandyFunctionsObj.GetLisTraffic(X, Y)
                    For idx = 0 To 5
                        If laneTraffic.truck Then
                            lisTraffic(X, Y, idx, 0) = laneTraffic.data(idx)
                        End If
                        If laneTraffic.rail Then
                            lisTraffic(X, Y, idx, 1) = laneTraffic.data(idx)
                        End If
                        If laneTraffic.pull Then
                            lisTraffic(X, Y, idx, 2) = laneTraffic.data(idx)
                        End If
                    Next
                Next
            Next
        End If

        ' id_LogTab is found through rule value 405 and holds rows per distribution style. Column
        ' 0 holds the style, 1 the move type name, 2 the extra move value and 4 the move type. The
        ' runner passes walk all its rows and keep those whose style fits the pass.
        Dim id_LogTab As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(405)))
        Dim id_designerLogTab As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(404)))

        ' A calibration call leaves here before any prediction runs, so the temp buffers are
        ' still untouched. Checks on isCalibrationCall below this point always see False.
        If isCalibrationCall Then
            Exit Sub
        End If

        ' A full reset before spreading. In a preview the old values are in the caches.
        For X = 0 To game.Data.MapObj(0).MapWidth
            For Y = 0 To game.Data.MapObj(0).MapHeight
                For idx = 0 To 8
                    game.Data.MapObj(0).HexObj(X, Y).tempOldLISpoints(idx) = 0
                    game.Data.MapObj(0).HexObj(X, Y).LIShistory(idx) = 0
                    game.Data.MapObj(0).HexObj(X, Y).LISpoints(idx) = 0
                    game.Data.MapObj(0).HexObj(X, Y).LIStotalHistory(idx) = 0
                    game.Data.MapObj(0).HexObj(X, Y).LISorganic(idx) = 0
                    game.Data.MapObj(0).HexObj(X, Y).LISorganicPercentage(idx) = 0
                    game.Data.MapObj(0).HexObj(X, Y).LISpull(idx) = 0
                Next
            Next
        Next

        ' Each location gets lists before the FindNr and FindWeight calls below read them.
        For locNr = 0 To game.Data.LocCounter
            If IsNothing(game.Data.LocObj(locNr).tempLIS) Then
                game.Data.LocObj(locNr).tempLIS = New SimpleList
            End If
            If IsNothing(game.Data.LocObj(locNr).tempLISfreeAP) Then
                game.Data.LocObj(locNr).tempLISfreeAP = New SimpleList
            End If
        Next

        ' The rail zone and the 90/10 rail split only apply when list 144 has a row keyed 3291
        ' in column 0.
        lisPullingActive = False
        ' stringListID is reused. Here it points at list 144 for the pulling check, and later at
        ' list 210 for the per-regime switches.
        stringListID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))
        If game.Data.StringListObj(stringListID).FindRow(0, 3291) >= 0 Then
            lisPullingActive = True
        End If

        ' tempZoneTest is replaced on every full call and stays in EditObj afterwards. Each hex
        ' gets 1 when runners in the first rail pass may enter it and 0 otherwise.
        game.EditObj.tempZoneTest = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        If Not isCalibrationCall And lisPullingActive Then
            railZoneHex = New Boolean(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
            railHubHex = New Boolean(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

            ' First collect all rail hubs, because the second pass traces paths to every other
            ' hub.
            For locNr = 0 To game.Data.LocCounter
                hqX = game.Data.LocObj(locNr).X
                hqY = game.Data.LocObj(locNr).Y
                ' pass1 marks a location on a hex the regime holds, whose tempLIS has any entry
                ' or, in a preview, whose hex has positive maglevPoints. Only such locations can
                ' become rail hubs, and only if they also end up with rail points.
                pass1 = False
                If game.Data.MapObj(0).HexObj(hqX, hqY).Regime = game.Data.Turn Then
                    If Not IsNothing(game.Data.LocObj(locNr).tempLIS) Then
                        If game.Data.LocObj(locNr).tempLIS.Counter > -1 Then
                            pass1 = True
                        End If
                        If isPreview And pass1 = False Then
                            pts = game.Data.FindLibVar("maglevPoints", stringListData_SE_Data)
                            tmpA = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(pts)
                            If tmpA > 0 Then
                                pass1 = True
                            End If
                        End If
                    End If
                End If
                If pass1 Then
                    ' Style 2 is the rail style, and its move type and extra value come from the
                    ' style 2 row of id_LogTab.
                    logTabDistributionStyle = 2
                    moveType = CInt(Val(game.Data.StringListObj(id_LogTab).GetData(0, logTabDistributionStyle, 4)))
                    moveTypeExtra = CInt(Val(game.Data.StringListObj(id_LogTab).GetData(0, logTabDistributionStyle, 2)))
                    pts = game.Data.LocObj(locNr).tempLIS.FindNr(logTabDistributionStyle, -1, -1, -1, -1, -1)
                    lisPts = 0
                    If pts > -1 Then
                        lisPts = CInt(Math.Floor(game.Data.LocObj(locNr).tempLIS.Weight(pts)))
                    End If
                    ' Without rail points in tempLIS, the hex value maglevPoints counts.
                    If lisPts < 1 Then
                        pts = game.Data.FindLibVar("maglevPoints", stringListData_SE_Data)
                        tmpA = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(pts)
                        If tmpA > 0 Then
                            lisPts = tmpA
                        End If
                    End If
                    If lisPts > 0 Then
                        railHubHex(hqX, hqY) = True
                    End If
                End If
            Next

            ' The second pass repeats the test for each location and runs a rail prediction from
            ' every hub with rail points. By then every hub is already in railHubHex, so a hub
            ' visited late in this loop can still be linked to one visited earlier.
            For locNr = 0 To game.Data.LocCounter
                hqX = game.Data.LocObj(locNr).X
                hqY = game.Data.LocObj(locNr).Y
                pass2 = False
                If game.Data.MapObj(0).HexObj(hqX, hqY).Regime = game.Data.Turn Then
                    If Not IsNothing(game.Data.LocObj(locNr).tempLIS) Then
                        If game.Data.LocObj(locNr).tempLIS.Counter > -1 Then
                            pass2 = True
                        End If
                    End If
                    If isPreview Then
                        tmpB = game.Data.FindLibVar("maglevPoints", stringListData_SE_Data)
                        tmpC = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(tmpB)
                        If tmpC > 0 Then
                            pass2 = True
                        End If
                    End If
                End If
                If pass2 Then
                    logTabDistributionStyle = 2
                    moveType = CInt(Val(game.Data.StringListObj(id_LogTab).GetData(0, logTabDistributionStyle, 4)))
                    moveTypeExtra = CInt(Val(game.Data.StringListObj(id_LogTab).GetData(0, logTabDistributionStyle, 2)))
                    pts = 0
                    lisPts = 0
                    If Not IsNothing(game.Data.LocObj(locNr).tempLIS) Then
                        pts = game.Data.LocObj(locNr).tempLIS.FindNr(logTabDistributionStyle, -1, -1, -1, -1, -1)
                        If pts > -1 Then
                            lisPts = CInt(Math.Floor(game.Data.LocObj(locNr).tempLIS.Weight(pts)))
                        End If
                    End If
                    If isPreview And lisPts < 1 Then
                        tmpB = game.Data.FindLibVar("maglevPoints", stringListData_SE_Data)
                        tmpC = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(tmpB)
                        If tmpC > 0 Then
                            lisPts = tmpC
                        End If
                    End If
                    If lisPts > 0 Then
                        pts = -1
                        If Not IsNothing(game.Data.LocObj(locNr).tempLISfreeAP) Then
                            pts = game.Data.LocObj(locNr).tempLISfreeAP.FindNr(logTabDistributionStyle, -1, -1, -1, -1, -1)
                        End If
                        ' freeAP comes from the style 2 entry of tempLISfreeAP. In a preview, a
                        ' positive maglevFreeAp on the hex replaces it.
                        freeAP = 0
                        If pts > -1 Then
                            freeAP = game.Data.LocObj(locNr).tempLISfreeAP.Weight(pts)
                        End If
                        If isPreview Then
                            tmpB = game.Data.FindLibVar("maglevFreeAp", stringListData_SE_Data)
                            tmpC = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(tmpB)
                            If tmpC > 0 Then
                                freeAP = tmpC
                            End If
                        End If
                        ' Rail reach of this hub with twice its free AP as range, the same
                        ' limit the runners get later.
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, moveTypeExtra, freeAP * 2, hqX, hqY, 0, True, True, False, True, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, True, False, False, logTabDistributionStyle, 1.0F, 2, 0, False, 0, -1)
                        railZoneHex(hqX, hqY) = True
                        ' With no free AP, only the hub's own hex joins the zone.
                        If freeAP > 0 Then
                            'mark the path from every reachable rail hub back to this one
                            For X = 0 To game.Data.MapObj(0).MapWidth
                                For Y = 0 To game.Data.MapObj(0).MapHeight
                                    ' Every other hub this one reaches marks its whole
                                    ' came-from chain back to here, both hub hexes included.
                                    ' The zone is the set of rail paths between hubs that
                                    ' reach each other.
                                    If railHubHex(X, Y) AndAlso Not (X = hqX And Y = hqY) AndAlso game.EditObj.TempValue(0).Value(X, Y) < 9999 Then
                                        cams.x = X
                                        cams.y = Y
                                        cams.onmap = True
                                        ' The walk follows TempCameFrom from the reached hub until
                                        ' a link comes back off the map. A hub reached from
                                        ' several others collects all of their paths.
                                        While cams.onmap
                                            railZoneHex(cams.x, cams.y) = True
                                            cams = game.EditObj.TempCameFrom(0).Value(cams.x, cams.y)
                                        End While
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            Next

            ' Zone hexes get 1 and every other hex 0, so outside the zone the first rail pass
            ' cannot enter a hex, neither when moving nor when splitting.
            For X = 0 To game.Data.MapObj(0).MapWidth
                For Y = 0 To game.Data.MapObj(0).MapHeight
                    If railZoneHex(X, Y) Then
                        game.EditObj.tempZoneTest(X, Y) = 1
                    Else
                        game.EditObj.tempZoneTest(X, Y) = 0
                    End If
                Next
            Next
            game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
        Else
            ' Without pulling, every hex counts as inside the zone.
            For X = 0 To game.Data.MapObj(0).MapWidth
                For Y = 0 To game.Data.MapObj(0).MapHeight
                    game.EditObj.tempZoneTest(X, Y) = 1
                Next
            Next
        End If

        ' hasCustomPull becomes True when any hex holds a non-zero Trafic2 value. It keeps the
        ' capacity pass and the city kind running even when all three automatic kinds are switched
        ' off.
        hasCustomPull = False
        For X = 0 To game.Data.MapObj(0).MapWidth
            For Y = 0 To game.Data.MapObj(0).MapHeight
                ' Trafic2 holds custom pull per hex. A positive value adds pull, -1 sets the
                ' hex to no pull, and any other negative value replaces the automatic pull
                ' with its absolute value.
                If game.Data.RegimeObj(game.Data.Turn).Trafic2(0).Value(X, Y) > 0 Or game.Data.RegimeObj(game.Data.Turn).Trafic2(0).Value(X, Y) < 0 Then
                    hasCustomPull = True
                End If
            Next
        Next

        ' stringListID now points at list 210, which holds the per-regime switches read by regime
        ' id and switch name.
        stringListID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListData_SE_Data, 210, 0, 0))

        ' Per-regime switches looked up by regime id and name. 0 or an empty value leaves that
        ' kind of pull on.
        Dim pullAssetsOff As Integer = CInt(Val(game.Data.StringListObj(stringListID).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "pullAssetsOff", 2)))
        Dim pullUnitsOff As Integer = CInt(Val(game.Data.StringListObj(stringListID).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "pullUnitsOff", 2)))
        Dim pullCitiesOff As Integer = CInt(Val(game.Data.StringListObj(stringListID).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "pullCitiesOff", 2)))
        ' Capacity of each hex and direction to pass pull on. It is rebuilt on every call and
        ' only filled below on full runs, so a single-asset preview leaves it at 0.
        game.EditObj.PossiblePull = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6) {}
        game.EditObj.origPossiblePull = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6) {}
        ' HexPotentialPullOnCell holds boxed integers and starts as Nothing. The late-bound
        ' comparison with 1 and the addition into PossiblePull treat an empty cell as 0.
        Dim HexPotentialPullOnCell(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6) As Object

        ' Pull capacity is only worked out for human regimes without minimumDataUsage, from
        ' Designer 42 on, and only when some pull is on or set by hand.
        If CInt(Val(game.Data.Designer)) >= 42 And Not game.Data.RegimeObj(game.Data.Turn).AI And Not game.Data.RegimeObj(game.Data.Turn).minimumDataUsage Then
            If Not isCalibrationCall And onlyForAssetID < 1 And (hasCustomPull Or pullAssetsOff = 0 Or pullUnitsOff = 0 Or pullCitiesOff = 0) Then
                ' Every location on a hex the regime holds is tried as a pull source. Its truck
                ' and rail values are read as the seeding does it: hex library values in a
                ' preview, tempLIS lists otherwise.
                For locNr = 0 To game.Data.LocCounter
                    hqX = game.Data.LocObj(locNr).X
                    hqY = game.Data.LocObj(locNr).Y
                    lisActive = False
                    locTruckPts = 0
                    locTruckFreeAp = 0
                    locMaglevPts = 0
                    locMaglevFreeAp = 0
                    ' A location on another regime's hex leaves all four values at 0 and adds no
                    ' capacity.
                    If game.Data.MapObj(0).HexObj(hqX, hqY).Regime = game.Data.Turn Then
                        If isPreview Then
                            libVarNr = game.Data.FindLibVar("truckPoints", stringListData_SE_Data)
                            locTruckPts = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(libVarNr)
                            libVarNr = game.Data.FindLibVar("truckFreeAp", stringListData_SE_Data)
                            locTruckFreeAp = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(libVarNr)
                            libVarNr = game.Data.FindLibVar("maglevPoints", stringListData_SE_Data)
                            locMaglevPts = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(libVarNr)
                            libVarNr = game.Data.FindLibVar("maglevFreeAp", stringListData_SE_Data)
                            locMaglevFreeAp = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(libVarNr)
                        Else
                            If Not IsNothing(game.Data.LocObj(locNr).tempLIS) Then
                                locTruckPts = game.Data.LocObj(locNr).tempLIS.FindWeight(1, -1, -1, -1, -1, -1)
                                locMaglevPts = game.Data.LocObj(locNr).tempLIS.FindWeight(2, -1, -1, -1, -1, -1)
                            End If
                            If Not IsNothing(game.Data.LocObj(locNr).tempLISfreeAP) Then
                                locTruckFreeAp = game.Data.LocObj(locNr).tempLISfreeAP.FindWeight(1, -1, -1, -1, -1, -1)
                                locMaglevFreeAp = game.Data.LocObj(locNr).tempLISfreeAP.FindWeight(2, -1, -1, -1, -1, -1)
                            End If
                        End If

                        ' Trucks get one pass. Rail gets two when pulling is active, at 90%
                        ' and 10%, the same split the runners use later.
                        For pullLisType = 1 To 2
                            pullPassCount = 1
                            If pullLisType = 2 Then
                                pullPassCount = 2
                            End If
                            For pullPass = 1 To pullPassCount
                                ' moveTypeExtra is 0 for both styles here. The move types are
                                ' fixed at 9 for trucks and 12 for rail, while the runner passes
                                ' read theirs from id_LogTab.
                                moveTypeExtra = 0
                                If pullLisType = 1 Then
                                    pullLisPts = locTruckPts
                                    pullFreeAp = locTruckFreeAp
                                    moveType = 9
                                    logTabDistributionStyle = 1
                                ElseIf pullLisType = 2 Then
                                    pullLisPts = locMaglevPts
                                    pullFreeAp = locMaglevFreeAp
                                    moveType = 12
                                    logTabDistributionStyle = 2
                                End If
                                ' A style with no points or no free AP adds no capacity at all,
                                ' because both the prediction and the expansion are skipped.
                                If pullLisPts > 0 And pullFreeAp > 0 Then
                                    If lisPullingActive And pullLisType = 2 Then
                                        If pullPass = 1 Then
                                            ' The 90% and 10% rail passes differ only in one flag
                                            ' passed to the prediction. The two runner passes
                                            ' below use the same pair of flag values.
                                            pullLisPts = CInt(Math.Floor(pullLisPts * 0.9))
                                            ' The prediction range is pullFreeAp*2 + 200, wider
                                            ' than the pullFreeAp*2 limit the expansion uses.
                                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, moveTypeExtra, pullFreeAp * 2 + 200, hqX, hqY, 0, True, True, False, True, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, True, True, False, False, False, logTabDistributionStyle, 1.0F, 0, 0, False, 0, -1)
                                        Else
                                            ' Each share is floored on its own. 1005 points give
                                            ' 904 and 100, so the two shares can add up to less
                                            ' than the stock.
                                            pullLisPts = CInt(Math.Floor(pullLisPts * 0.1))
                                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, moveTypeExtra, pullFreeAp * 2 + 200, hqX, hqY, 0, True, True, False, True, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, logTabDistributionStyle, 1.0F, 0, 0, False, 0, -1)
                                        End If
                                    Else
                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, moveTypeExtra, pullFreeAp * 2 + 200, hqX, hqY, 0, True, True, False, True, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, logTabDistributionStyle, 1.0F, 0, 0, False, 0, -1)
                                    End If

                                    ' Cleared for each source and pass, so the first-value
                                    ' rule applies within one pass only.
                                    ReDim HexPotentialPullOnCell(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6)
                                    distList = New SimpleList
                                    distList_Remains = New SimpleList
                                    ' One entry per reached hex. Data1 is 1 while the entry
                                    ' still needs expanding and Data2 is the bonus level
                                    ' reached. Data3 and Data4 hold the hex, Data5 the bonus
                                    ' AP already spent, and Weight the AP spent so far.
                                    distList.Add(hqX * 1000 + hqY, 0, 1, 0, hqX, hqY, 0, True, False)
                                    ' The source's entry starts with a refocus count of 0 and the
                                    ' full pass points as its undecayed value. With a Weight of 0
                                    ' in distList it is the only open entry of the first sweep.
                                    distList_Remains.Add(hqX * 1000 + hqY, 0, pullLisPts, 0, 0, 0, 0, True, False)

                                    ' Every step needs a strictly higher prediction AP than the
                                    ' hex it leaves, so no path can come back to a hex it passed,
                                    ' and the sweeps end once every open entry has been expanded.
                                    ' A hex reached along several paths gets an entry for each
                                    ' path, and each entry is expanded in turn.
                                    cells = True
                                    ' VB evaluates the bound of a For loop once. Entries added
                                    ' during a sweep are therefore expanded in the next sweep,
                                    ' and the loop ends after a sweep that adds nothing.
                                    While cells
                                        cells = False
                                        For idx = 0 To distList.Counter
                                            If distList.Data1(idx) = 1 Then
                                                X = distList.Data3(idx)
                                                Y = distList.Data4(idx)
                                                ' apHere is the prediction AP at the entry's hex.
                                                ' The entry's own AP in Weight can be lower, because
                                                ' bonus has paid part of the way or a refocus has
                                                ' reset it. Only apHere decides which neighbours
                                                ' count as outward.
                                                apHere = game.EditObj.TempValue(0).Value(X, Y)
                                                weight = distList.Weight(idx)
                                                refocusCount = distList_Remains.Weight(idx)
                                                pullLisPts = distList_Remains.Data1(idx)

                                                For dirNr = 1 To 6
                                                    ' HexNeighbour is called with directions 1 to 6,
                                                    ' while the capacity arrays use 0 to 5. Hence dirNr
                                                    ' - 1 when storing.
                                                    cams = game.HandyFunctionsObj.HexNeighbour(X, Y, 0, dirNr)
                                                    If cams.onmap Then
                                                        apNext = game.EditObj.TempValue(0).Value(cams.x, cams.y)
                                                        ' Expansion only goes outward: the neighbour must
                                                        ' cost more than this hex in the prediction and stay
                                                        ' within twice the free AP.
                                                        If apNext > apHere And apNext <= pullFreeAp * 2 Then
                                                            ' A bonus on the neighbour is capped at the AP it
                                                            ' takes to get there. If it beats the bonus level so
                                                            ' far, the level is raised to the neighbour's AP.
                                                            logBonus = game.HandyFunctionsObj.GetLogisticalBonus(cams.x, cams.y, logTabDistributionStyle)
                                                            If logBonus > 0 Then
                                                                If apNext < logBonus Then
                                                                    logBonus = apNext
                                                                End If
                                                                If logBonus > distList.Data2(idx) AndAlso apNext > distList.Data2(idx) Then
                                                                    distList.Data2(idx) = apNext
                                                                End If
                                                            End If

                                                            ' The step costs the rise in prediction AP, and
                                                            ' bonus not yet spent (Data2 minus Data5) pays part
                                                            ' of it. With 4 AP here, 9 next, a bonus level of 6
                                                            ' and 2 spent, 4 of the 5 are covered and 1 AP
                                                            ' counts.
                                                            apExtra = apNext - apHere
                                                            bonusUsed = 0
                                                            If distList.Data5(idx) < distList.Data2(idx) Then
                                                                bonusUsed = distList.Data2(idx) - distList.Data5(idx)
                                                                If bonusUsed > apExtra Then
                                                                    bonusUsed = apExtra
                                                                End If
                                                                apExtra -= bonusUsed
                                                            End If

                                                            ' Each hex and direction keeps the first non-zero
                                                            ' value it is given. A zero value leaves that edge
                                                            ' open for another path to fill.
                                                            If distList.Weight(idx) + apExtra <= pullFreeAp * 2 And HexPotentialPullOnCell(X, Y, dirNr - 1) < 1 Then
                                                                findIndex = distList.FindWeight(-1, -1, -1, cams.x, cams.y, -1)
                                                                ' The new entry starts as a copy of its parent: the
                                                                ' same AP, an open flag, the parent's bonus level
                                                                ' and spent bonus, and the neighbour's hex. The
                                                                ' step's AP and bonus use are added straight after.
                                                                distList.Add(cams.x * 1000 + cams.y, distList.Weight(idx), 1, distList.Data2(idx), cams.x, cams.y, distList.Data5(idx), False, False)
                                                                newNr = distList.Counter
                                                                distList.Weight(newNr) += apExtra
                                                                distList.Data5(newNr) += bonusUsed
                                                                cells = True

                                                                ptsOnward = pullLisPts
                                                                ' Past pullFreeAp the points fall off in a straight
                                                                ' line and reach 0 at twice that AP. With pullFreeAp
                                                                ' 10 and 1000 points, 15 AP leaves 500 and 20 AP
                                                                ' leaves 0; an entry at 0 is closed and not
                                                                ' expanded. The loss is worked out each time from
                                                                ' the total AP and the undecayed remains value, so
                                                                ' it does not compound from hex to hex.
                                                                If distList.Weight(newNr) > pullFreeAp Then
                                                                    ptsOnward -= CInt(ptsOnward * (distList.Weight(newNr) - pullFreeAp) / pullFreeAp)
                                                                    If ptsOnward < 0 Then
                                                                        ptsOnward = 0
                                                                    End If
                                                                    If ptsOnward = 0 Then
                                                                        distList.Data1(newNr) = 0
                                                                    End If
                                                                End If
                                                                ' The value is stored on the edge leaving the
                                                                ' expanded hex towards the neighbour, not on the
                                                                ' neighbour. PossiblePull(X, Y, d) therefore says
                                                                ' how much pull could leave X, Y in direction d.
                                                                HexPotentialPullOnCell(X, Y, dirNr - 1) = ptsOnward

                                                                ' This handles reaching another source of the same
                                                                ' style. Designer 49 stops the flow there. From 50
                                                                ' on, the flow may pass up to three sources: at each
                                                                ' the points lose the share for the AP come so far,
                                                                ' the AP count starts again at 0, and the cuts stack,
                                                                ' so without that loss 1000 points become 750, 375
                                                                ' and then 94. A fourth source stops it.
                                                                If tempLisType(cams.x, cams.y, logTabDistributionStyle) > 0 Then
                                                                    If CInt(Val(game.Data.Designer)) = 49 Then
                                                                        distList.Data1(newNr) = 0
                                                                    ElseIf CInt(Val(game.Data.Designer)) >= 50 Then
                                                                        refocusCount += 1
                                                                        If refocusCount <= 3 Then
                                                                            ' With pullFreeAp 10, an entry at 6 AP meeting its
                                                                            ' first source loses 1000 * 6 / 20 = 300 of 1000
                                                                            ' points, and the 75% factor then leaves 525. Its AP
                                                                            ' restarts at 0, while the prediction AP still
                                                                            ' grows.
                                                                            pullLisPts -= CInt(pullLisPts * (distList.Weight(newNr) / (pullFreeAp * 2)))
                                                                            distList.Weight(newNr) = 0
                                                                            If refocusCount = 1 Then
                                                                                pullLisPts = CInt(pullLisPts * 0.75)
                                                                            End If
                                                                            If refocusCount = 2 Then
                                                                                pullLisPts = CInt(pullLisPts * 0.5)
                                                                            End If
                                                                            If refocusCount = 3 Then
                                                                                pullLisPts = CInt(pullLisPts * 0.25)
                                                                            End If
                                                                        Else
                                                                            distList.Data1(newNr) = 0
                                                                        End If
                                                                    End If
                                                                End If
                                                                ' This Add sits in the same branch as the distList
                                                                ' Add, so the new remains entry always has index
                                                                ' newNr. Its refocus count and points may have just
                                                                ' been changed by the source check.
                                                                distList_Remains.Add(cams.x * 1000 + cams.y, refocusCount, pullLisPts, 0, 0, 0, 0, False, False)
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                                ' The entry is closed after all six directions have
                                                ' been tried, so a later sweep never expands it
                                                ' again.
                                                distList.Data1(idx) = 0
                                            End If
                                        Next
                                    End While

                                    ' PossiblePull is the sum over every source, style and
                                    ' pass of the points that could leave each hex in each
                                    ' direction (0 to 5).
                                    For X = 0 To game.Data.MapObj(0).MapWidth
                                        For Y = 0 To game.Data.MapObj(0).MapHeight
                                            For dirNr = 0 To 5
                                                game.EditObj.PossiblePull(X, Y, dirNr) += HexPotentialPullOnCell(X, Y, dirNr)
                                            Next
                                        Next
                                    Next
                                End If
                            Next
                        Next
                    End If
                Next

                ' Capacity before any request uses it up.
                For X = 0 To game.Data.MapObj(0).MapWidth
                    For Y = 0 To game.Data.MapObj(0).MapHeight
                        For dirNr = 0 To 5
                            game.EditObj.origPossiblePull(X, Y, dirNr) = game.EditObj.PossiblePull(X, Y, dirNr)
                        Next
                    Next
                Next
            End If
        End If

        If Not isCalibrationCall Then
            ' A single-asset preview reuses the road pull that the last full run stored in
            ' tempPreviewRoadPull.
            If onlyForAssetID > 0 Then
                For X = 0 To game.Data.MapObj(0).MapWidth
                    For Y = 0 To game.Data.MapObj(0).MapHeight
                        For dirNr = 0 To 5
                            roadPull(X, Y, dirNr) = game.Data.MapObj(0).HexObj(X, Y).tempPreviewRoadPull(dirNr)
                        Next
                    Next
                Next
            ElseIf CInt(Val(game.Data.Designer)) >= 42 And Not game.Data.RegimeObj(game.Data.Turn).AI And Not game.Data.RegimeObj(game.Data.Turn).minimumDataUsage Then
                ' Called once before routing, ahead of the unit requests that read each unit's
                ' tempRequestItems.
                game.EventRelatedObj.Helper_MakeListForUnitRequests("SE_Data", -1, False, False, True)
                ' These arrays are made fresh for each full routing run. roadPullStart only gets
                ' values when the asset kind begins.
                roadPullStart = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6) {}
                unitPull = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
                assetPull = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
                assetRoutePull = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6) {}
                cityPull = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
                ' Indexed by asset id, with room for the highest id in list 123 plus 1000.
                assetRegime = New Integer(game.Data.StringListObj(stringListID2).GetHighestValue(0, False) + 1000) {}
                assetHq = New Integer(game.Data.StringListObj(stringListID2).GetHighestValue(0, False) + 1000) {}
                hqUnits = New SimpleList
                ownAssets = New SimpleList

                ' Each row's asset id in column 0 indexes assetRegime and assetHq. Rows of other
                ' regimes get -1, so the asset request check passes only for assets of the regime
                ' whose turn it is.
                For idx = 0 To game.Data.StringListObj(stringListID2).Length
                    tmpC = CInt(Val(game.Data.StringListObj(stringListID2).Data(idx, 0)))
                    assetRegime(tmpC) = -1
                    pts = CInt(Val(game.Data.StringListObj(stringListID2).Data(idx, 8)))
                    If pts = game.Data.RegimeObj(game.Data.Turn).id Then
                        assetRegime(tmpC) = game.Data.Turn
                        ownAssets.Add(tmpC, 1, hqX, hqY, 0, 0, 0, True, False)
                        tmpA = CInt(Val(game.Data.StringListObj(stringListID2).Data(idx, 6)))
                        If tmpA > 0 Then
                            tmpB = game.HandyFunctionsObj.GetLocationByID(tmpA)
                            If tmpB > -1 Then
                                ' A second entry per asset with its location's hex. Data3
                                ' holds the location index the city requests read, and assetHq
                                ' takes that location's HQ.
                                ownAssets.Add(tmpC, 1, game.Data.LocObj(tmpB).X, game.Data.LocObj(tmpB).Y, tmpB, 0, 0, True, False)
                                assetHq(tmpC) = game.Data.LocObj(tmpB).HQ
                            End If
                        End If
                    End If
                Next

                For idx = 0 To game.Data.UnitCounter
                    ' Units of this regime with PreDef -1 whose historical entry has Type 8 are
                    ' collected. Each one is a source for both the city kind and the unit kind,
                    ' which walk the same list.
                    If game.Data.UnitObj(idx).PreDef = -1 And game.Data.UnitObj(idx).Regime = game.Data.Turn Then
                        pts = game.Data.UnitObj(idx).Historical
                        ' AndAlso keeps the historical lookup from running when the unit has no
                        ' historical entry.
                        If pts > -1 AndAlso game.Data.HistoricalUnitObj(pts).Type = 8 Then
                            hqUnits.Add(idx, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next

                ' From Designer 138 on, pull is routed over three rounds, and before that in
                ' one.
                pullRounds = 3
                If CInt(Val(game.Data.Designer)) < 138 Then
                    pullRounds = 1
                End If
                ' Running total of pull already routed per hex and kind (1 cities, 2 units, 3
                ' assets) across rounds.
                pullAssigned = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 3) {}

                For pullRound = 1 To pullRounds
                    'pullKind 1 = cities, 2 = units, 3 = assets
                    For pullKind = 1 To 3
                        ' Assets only run in round 1 and route their full pull at once.
                        If Not (pullKind = 3 And pullRound > 1) Then
                            If pullKind = 3 Then
                                listCount = ownAssets.Counter
                            End If
                            If pullKind = 2 Or pullKind = 1 Then
                                listCount = hqUnits.Counter
                            End If
                            ' Road pull laid by cities and units in round 1, kept before
                            ' assets are routed. Asset routing compares against it.
                            If pullKind = 3 And pullRound = 1 Then
                                For X = 0 To game.Data.MapObj(0).MapWidth
                                    For Y = 0 To game.Data.MapObj(0).MapHeight
                                        For dirNr = 0 To 5
                                            roadPullStart(X, Y, dirNr) = roadPull(X, Y, dirNr)
                                        Next
                                    Next
                                Next
                            End If

                            ' listCount is ownAssets.Counter for the asset kind and
                            ' hqUnits.Counter for the other two, so entryNr indexes the matching
                            ' list. Each entry runs its own prediction, request collection and
                            ' routing.
                            For entryNr = 0 To listCount
                                unitReach = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
                                ' The asset kind predicts from the hex in the entry's Data1 and
                                ' Data2, with move type 8 and a range of 1000. A retry for assets
                                ' repeats this call with the same arguments.
                                If pullKind = 3 And pullAssetsOff < 1 Then
                                    assetId = ownAssets.Id(entryNr)
                                    hqX = ownAssets.Data1(entryNr)
                                    hqY = ownAssets.Data2(entryNr)
                                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 8, 0, 1000, hqX, hqY, 0, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, -1, 1.0F, 3, 0, False, 0, -1)
                                End If
                                ' The city kind also runs when only custom pull is set,
                                ' because custom pull is routed with the city kind.
                                If (pullKind = 2 And pullUnitsOff < 1) Or (pullKind = 1 And (hasCustomPull Or pullCitiesOff < 1)) Then
                                    hqUnitNr = hqUnits.Id(entryNr)
                                    hqX = game.Data.UnitObj(hqUnitNr).X
                                    hqY = game.Data.UnitObj(hqUnitNr).Y
                                    If pullKind = 2 Then
                                        ' Units reach in two stages: first from the HQ, then
                                        ' from every hex of that reach.
                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 11, 0, 2000, hqX, hqY, 0, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, -2, 1.0F, 3, 0, False, 1, -1)
                                        startCoords = New CoordList
                                        For X = 0 To game.Data.MapObj(0).MapWidth
                                            For Y = 0 To game.Data.MapObj(0).MapHeight
                                                ' unitReach keeps the first stage's AP per hex
                                                ' before the second prediction overwrites TempValue.
                                                ' The unit walk below uses it to tell which hexes
                                                ' the HQ reaches on its own.
                                                unitReach(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
                                                If game.EditObj.TempValue(0).Value(X, Y) < 9999 Then
                                                    startCoords.AddCoord(X, Y, 0, game.EditObj.TempValue(0).Value(X, Y), 0)
                                                End If
                                            Next
                                        Next
                                        ' The second stage starts from every hex of the first
                                        ' stage's reach, each added with its first-stage value.
                                        ' Its came-from links are what the unit walk and the first
                                        ' routing walk follow.
                                        game.HandyFunctionsObj.MakeMovePrediction2_multiStart(startCoords, game.Data.Turn, 10, 0, 200, hqX, hqY, 0, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, -1, 1.0F, 0, 0, False, 0, -1)
                                    ElseIf pullKind = 1 Then
                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 8, 0, 1000, hqX, hqY, 0, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, -2, 1.0F, 3, 0, False, 1, -1)
                                    End If
                                End If

                                For X = 0 To game.Data.MapObj(0).MapWidth
                                    For Y = 0 To game.Data.MapObj(0).MapHeight
                                        assetPull(X, Y) = 0
                                        cityPull(X, Y) = 0
                                        unitPull(X, Y) = 0
                                        For dirNr = 0 To 6
                                            assetRoutePull(X, Y, dirNr) = 0
                                        Next
                                    Next
                                Next

                                'unit requests
                                If pullKind = 2 And pullUnitsOff < 1 Then
                                    ' The whole unit list is scanned for each HQ, and
                                    ' IsUnitInHQChain decides which units belong to it.
                                    For unitNr = 0 To game.Data.UnitCounter
                                        ' Units in this HQ's chain, except those on the HQ
                                        ' hex. Walking back from the unit along the last
                                        ' prediction's came-from links, the first hex inside
                                        ' the HQ's first-stage reach, or the HQ hex itself,
                                        ' takes the unit's pull. A unit whose chain never gets
                                        ' there adds nothing.
                                        If game.Data.UnitObj(unitNr).Regime = game.Data.Turn AndAlso game.Data.UnitObj(unitNr).PreDef = -1 AndAlso Not (game.Data.UnitObj(unitNr).X = game.Data.UnitObj(hqUnitNr).X And game.Data.UnitObj(unitNr).Y = game.Data.UnitObj(hqUnitNr).Y) AndAlso game.HandyFunctionsObj.IsUnitInHQChain(unitNr, hqUnitNr) Then
                                            ' meetX stays -1 when the walk runs out of links
                                            ' without meeting the reach or the HQ hex.
                                            meetX = -1
                                            walker.onmap = True
                                            walker.x = game.Data.UnitObj(unitNr).X
                                            walker.y = game.Data.UnitObj(unitNr).Y
                                            While walker.onmap
                                                If unitReach(walker.x, walker.y) < 9999 Or (walker.x = hqX And walker.y = hqY) Then
                                                    meetX = walker.x
                                                    meetY = walker.y
                                                    Exit While
                                                End If
                                                walker = game.EditObj.TempCameFrom(0).Value(walker.x, walker.y)
                                            End While
                                            If meetX > -1 Then
                                                pullPts = 0
                                                For k = 0 To game.Data.UnitObj(unitNr).tempRequestItems.Counter
                                                    tmpA = game.Data.UnitObj(unitNr).tempRequestItems.Id(k)
                                                    tmpB = game.Data.UnitObj(unitNr).tempRequestItems.Weight(k)
                                                    ' Each requested item counts its amount times its
                                                    ' pull weight from list 149, column 3. Items with a
                                                    ' weight of 0 or less add nothing.
                                                    itemPullWeight = CInt(Val(game.Data.StringListObj(id_LogTab2).GetData(0, tmpA, 3)))
                                                    If itemPullWeight > 0 Then
                                                        pullPts += tmpB * itemPullWeight
                                                    End If
                                                Next
                                                If pullPts > 0 Then
                                                    tmpB = meetX
                                                    tmpC = meetY
                                                    ' Several units meeting the reach at the same hex
                                                    ' add up there.
                                                    unitPull(tmpB, tmpC) += pullPts
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                                'asset requests
                                If pullKind = 3 And pullAssetsOff < 1 Then
                                    ' For the asset kind the whole id_AssetTab3 list is scanned
                                    ' for each entry. Only rows that count for the entry's asset
                                    ' and belong to this regime add pull.
                                    For idx = 0 To game.Data.StringListObj(id_AssetTab3).Length
                                        pts = CInt(Val(game.Data.StringListObj(id_AssetTab3).Data(idx, 0)))
                                        ' A merged asset's rows count for the asset they were
                                        ' merged into.
                                        mergedAssetId = CInt(Val(game.Data.StringListObj(id_AssetTab3).Data(idx, 14)))
                                        If mergedAssetId > 0 Then
                                            pts = mergedAssetId
                                        End If
                                        If pts = assetId AndAlso assetRegime(pts) = game.Data.Turn Then
                                            tmpA = CInt(Val(game.Data.StringListObj(id_AssetTab3).Data(idx, 1)))
                                            tmpB = CInt(Val(game.Data.StringListObj(id_AssetTab3).Data(idx, 5)))
                                            tmpE = CInt(Val(game.Data.StringListObj(id_AssetTab3).Data(idx, 8)))
                                            ' tmpC and tmpD come from the asset type's row in
                                            ' id_AssetTab4, keyed by column 1 of the asset row.
                                            ' tmpE is column 8 of the asset row itself.
                                            tmpC = CInt(Val(game.Data.StringListObj(id_AssetTab4).GetData(0, tmpA, 2)))
                                            tmpD = CInt(Val(game.Data.StringListObj(id_AssetTab4).GetData(0, tmpA, 5)))
                                            assetDivider = 1
                                            If game.Data.StringListObj(id_AssetTab4).Width >= 32 Then
                                                assetDivider = CInt(Val(game.Data.StringListObj(id_AssetTab4).GetData(0, tmpA, 32)))
                                                If assetDivider < 1 Then
                                                    assetDivider = 1
                                                End If
                                            End If
                                            pullPts = 0
                                            If tmpB >= 0 Then
                                                ' At least 100 per asset row. A value of 7 with a
                                                ' divider of 2 gives 300. Half of that counts when
                                                ' column 5 is 0 or less, and nothing if column 8 is
                                                ' positive as well. A positive column 15 then scales
                                                ' it as a percentage, rounded up.
                                                pullPts = Math.Max(1, CInt(Math.Floor(tmpC / assetDivider))) * 100
                                                If tmpD <= 0 Then
                                                    pullPts = CInt(pullPts / 2)
                                                    If tmpE > 0 Then
                                                        pullPts = 0
                                                    End If
                                                End If
                                            End If
                                            If pullPts > 0 Then
                                                ' tmpB and tmpC are reused here as the asset row's
                                                ' hex.
                                                tmpB = CInt(Val(game.Data.StringListObj(id_AssetTab3).Data(idx, 3)))
                                                tmpC = CInt(Val(game.Data.StringListObj(id_AssetTab3).Data(idx, 4)))
                                                ' An asset on the source hex itself sends no pull.
                                                If Not (tmpB = hqX And tmpC = hqY) Then
                                                    assetPullPercent = CInt(Val(game.Data.StringListObj(id_AssetTab3).Data(idx, 15)))
                                                    If assetPullPercent > 0 Then
                                                        ' 250 points at 33 percent give 82.5, which rounds
                                                        ' up to 83.
                                                        pullPts = CInt(Math.Ceiling(pullPts * assetPullPercent / 100))
                                                    End If
                                                    ' A hex keeps the largest asset pull, not the sum of
                                                    ' several assets.
                                                    If pullPts > assetPull(tmpB, tmpC) Then
                                                        assetPull(tmpB, tmpC) = pullPts
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If

                                'city requests
                                If pullKind = 1 And pullCitiesOff < 1 Then
                                    ' Each own-asset entry whose location's HQ is this HQ unit
                                    ' adds city pull at its hex, unless that hex is the HQ's own.
                                    For assetNr = 0 To ownAssets.Counter
                                        If assetHq(ownAssets.Id(assetNr)) = hqUnitNr AndAlso Not (ownAssets.Data1(assetNr) = game.Data.UnitObj(hqUnitNr).X And ownAssets.Data2(assetNr) = game.Data.UnitObj(hqUnitNr).Y) Then
                                            pts = ownAssets.Data3(assetNr)
                                            pullPts = 0
                                            ' Log entries of the matching type add their LogData3
                                            ' amount times the pull weight of the item named in
                                            ' LogData1.
                                            For k = 0 To game.Data.LocObj(pts).LogCounter
                                                ' Preview and turn runs read different log types
                                                ' from the location.
                                                If (isPreview And game.Data.LocObj(pts).LogType(k) = 202) Or (Not isPreview And game.Data.LocObj(pts).LogType(k) = 2202) Then
                                                    tmpA = game.Data.LocObj(pts).LogData1(k)
                                                    tmpB = game.Data.LocObj(pts).LogData3(k)
                                                    itemPullWeight = CInt(Val(game.Data.StringListObj(id_LogTab2).GetData(0, tmpA, 3)))
                                                    If itemPullWeight > 0 Then
                                                        pullPts += tmpB * itemPullWeight
                                                    End If
                                                End If
                                            Next
                                            ' The helper is called for each asset just before its
                                            ' location's tempRequestItems are read.
                                            game.EventRelatedObj.Helper_MakeListForLocationRequests("SE_Data", ownAssets.Id(assetNr), True, True, -1, False, False)
                                            requestPts = 0
                                            For k = 0 To game.Data.LocObj(pts).tempRequestItems.Counter
                                                tmpA = game.Data.LocObj(pts).tempRequestItems.Id(k)
                                                tmpB = game.Data.LocObj(pts).tempRequestItems.Weight(k)
                                                itemPullWeight = CInt(Val(game.Data.StringListObj(id_LogTab2).GetData(0, tmpA, 3)))
                                                If itemPullWeight > 0 Then
                                                    requestPts += tmpB * itemPullWeight
                                                End If
                                            Next
                                            pullPts += requestPts
                                            If pullPts > 0 Then
                                                tmpB = ownAssets.Data1(assetNr)
                                                tmpC = ownAssets.Data2(assetNr)
                                                ' Several assets on the same hex add up here, while
                                                ' asset pull keeps only the largest.
                                                cityPull(tmpB, tmpC) += pullPts
                                            End If
                                        End If
                                    Next
                                End If

                                ' This sweep turns the per-hex requests into routed pull, one
                                ' requesting hex at a time, with X as the outer loop and Y as the
                                ' inner. Hexes earlier in that order use up PossiblePull capacity
                                ' first.
                                For X = 0 To game.Data.MapObj(0).MapWidth
                                    For Y = 0 To game.Data.MapObj(0).MapHeight
                                        ' pts starts as the hex's custom pull from Trafic2. The
                                        ' rules below turn it into the amount this kind routes
                                        ' from the hex.
                                        pts = game.Data.RegimeObj(game.Data.Turn).Trafic2(0).Value(X, Y)
                                        tmpA = 0
                                        tmpB = 0
                                        tmpC = 0
                                        addPull = True
                                        ' Any negative custom value clears the automatic pull
                                        ' of all kinds on that hex.
                                        If pts < 0 Then
                                            assetPull(X, Y) = 0
                                            unitPull(X, Y) = 0
                                            cityPull(X, Y) = 0
                                        End If
                                        ' Only round 1 records pull on the hex. Slot 1 takes
                                        ' asset pull, 2 unit pull, 3 city pull, 4 custom pull
                                        ' and 0 the total.
                                        If pullRound = 1 Then
                                            ' The slots are written once, in round 1, even though
                                            ' three rounds may route the same requests. Writing
                                            ' them in every round would count each request three
                                            ' times.
                                            game.Data.MapObj(0).HexObj(X, Y).LISpull(1) += assetPull(X, Y)
                                        End If
                                        If pullRound = 1 Then
                                            game.Data.MapObj(0).HexObj(X, Y).LISpull(2) += unitPull(X, Y)
                                        End If
                                        If pullRound = 1 Then
                                            game.Data.MapObj(0).HexObj(X, Y).LISpull(3) += cityPull(X, Y)
                                        End If
                                        If pullRound = 1 Then
                                            ' Pull assignment rows use 4 as row kind, as a
                                            ' source's generation row does, with direction 0 and 0
                                            ' in the style column.
                                            If assetPull(X, Y) > 0 And id > -1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                fr = assetPull(X, Y).ToString & " Asset Pull Points have been assigned to Hex"
                                                game.Data.StringListObj(id).AddRowWithData(X.ToString, Y.ToString, "4", "0", fr, X.ToString, Y.ToString, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                            If cityPull(X, Y) > 0 And id > -1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                fr = cityPull(X, Y).ToString & " City Pull Points have been assigned to Hex"
                                                game.Data.StringListObj(id).AddRowWithData(X.ToString, Y.ToString, "4", "0", fr, X.ToString, Y.ToString, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                            If unitPull(X, Y) > 0 And id > -1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                fr = unitPull(X, Y).ToString & " Unit Pull Points have been assigned to Hex"
                                                game.Data.StringListObj(id).AddRowWithData(X.ToString, Y.ToString, "4", "0", fr, X.ToString, Y.ToString, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                        End If
                                        replacedPull = False
                                        ' -1 clears the hex: its total becomes 0 and nothing
                                        ' is routed from it.
                                        If pts = -1 Then
                                            If pullRound = 1 Then
                                                If pullKind = 1 AndAlso pts = -1 And id > -1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                    fr = "Custom Pull Points sets Hex to 0 Pull Points"
                                                    game.Data.StringListObj(id).AddRowWithData(X.ToString, Y.ToString, "4", "0", fr, X.ToString, Y.ToString, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                End If
                                                If pts = -1 Then
                                                    pts = 0
                                                End If
                                                ' The automatic pull was cleared before the slot
                                                ' writes, so the per-kind slots gain nothing and
                                                ' only the total slot is set, to 0.
                                                game.Data.MapObj(0).HexObj(X, Y).LISpull(0) = pts
                                            End If
                                        Else
                                            ' Custom pull is only routed with the city kind. The
                                            ' other kinds route their own automatic pull.
                                            If pullKind <> 1 Then
                                                pts = 0
                                            End If
                                            If pts < 0 Then
                                                addPull = False
                                                pts = Math.Abs(pts)
                                                replacedPull = True
                                            End If
                                            If pullRound = 1 AndAlso pts > 0 And id > -1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                If addPull Then
                                                    fr = pts.ToString & " Custom Pull Points have been added on Hex"
                                                End If
                                                If Not addPull Then
                                                    fr = pts.ToString & " Custom Pull Points have replaced any Auto Pull Points"
                                                End If
                                                game.Data.StringListObj(id).AddRowWithData(X.ToString, Y.ToString, "4", "0", fr, X.ToString, Y.ToString, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                            ' When adding, each kind adds its own automatic pull
                                            ' to pts. Only the city kind still has the custom
                                            ' value in pts, so custom pull is routed together with
                                            ' city pull. In round 1 LISpull(0) gets each kind's
                                            ' part.
                                            If addPull Then
                                                If pullKind = 3 Then
                                                    pts += assetPull(X, Y)
                                                    tmpA = assetPull(X, Y)
                                                    If pullRound = 1 Then
                                                        game.Data.MapObj(0).HexObj(X, Y).LISpull(0) += tmpA
                                                    End If
                                                End If
                                                If pullKind = 2 Then
                                                    pts += unitPull(X, Y)
                                                    tmpC = unitPull(X, Y)
                                                    If pullRound = 1 Then
                                                        game.Data.MapObj(0).HexObj(X, Y).LISpull(0) += tmpC
                                                    End If
                                                End If
                                                If pullKind = 1 Then
                                                    If pullRound = 1 Then
                                                        ' With custom pull of 100 and city pull of 200, slot
                                                        ' 4 gets 100, slot 0 gains 300, and 300 is routed
                                                        ' over the rounds as 30, 75 and 195.
                                                        game.Data.MapObj(0).HexObj(X, Y).LISpull(4) += pts
                                                    End If
                                                    If pullRound = 1 Then
                                                        game.Data.MapObj(0).HexObj(X, Y).LISpull(0) += pts
                                                    End If
                                                    pts += cityPull(X, Y)
                                                    tmpB = cityPull(X, Y)
                                                    If pullRound = 1 Then
                                                        game.Data.MapObj(0).HexObj(X, Y).LISpull(0) += tmpB
                                                    End If
                                                End If
                                            ElseIf pullKind = 1 Then
                                                If pullRound = 1 Then
                                                    ' Replacing custom pull is stored as a negative
                                                    ' value to tell it apart from added pull.
                                                    game.Data.MapObj(0).HexObj(X, Y).LISpull(4) = 0 - pts
                                                End If
                                                If pullRound = 1 Then
                                                    game.Data.MapObj(0).HexObj(X, Y).LISpull(0) = 0 - pts
                                                End If
                                            End If
                                        End If

                                        ' Rounds split only city and unit pull, and only when
                                        ' three rounds run.
                                        If pts > 0 Then
                                            If pullKind <> 3 And pullRounds <> 1 Then
                                                If pullRound = 1 Then
                                                    ' Units and cities send their pull over three
                                                    ' rounds: 10%, then 25%, then 65% of the hex's
                                                    ' points, each rounded up. The total is capped at
                                                    ' the points. With 100 points the rounds route 10,
                                                    ' 25 and 65. With 7 points they route 1, 2, and then
                                                    ' only 4, because 5 would pass 7. Each requester
                                                    ' gets part of the PossiblePull capacity before any
                                                    ' one takes its full amount.
                                                    pullShare = CInt(Math.Ceiling(pts * 0.1))
                                                End If
                                                If pullRound = 2 Then
                                                    pullShare = CInt(Math.Ceiling(pts * 0.25))
                                                End If
                                                If pullRound = 3 Then
                                                    pullShare = CInt(Math.Ceiling(pts * 0.65))
                                                End If
                                                If pullShare + pullAssigned(X, Y, pullKind) > pts Then
                                                    pullShare = pts - pullAssigned(X, Y, pullKind)
                                                End If
                                                If pullShare < 0 Then
                                                    pullShare = 0
                                                End If
                                                pullAssigned(X, Y, pullKind) += pullShare
                                                pts = pullShare
                                            End If
                                        End If

                                        If pts > 0 Then
                                            ' Each try walks the current came-from links, and only
                                            ' the shortfall goes into another try.
                                            retry = True
                                            retryCount = -1
                                            ptsBefore = 0
                                            While retry
                                                retryCount += 1
                                                ' At most 11 walks for one hex: the first and 10
                                                ' retries.
                                                If retryCount > 0 AndAlso retryCount > 10 Then
                                                    Exit While
                                                End If
                                                ptsBefore = pts
                                                retry = False
                                                ' Retries first rerun the prediction for this kind.
                                                ' For cities and units they pass the points still to
                                                ' route as the last-but-one argument, so the new
                                                ' links can differ from those the first walk used.
                                                ' The first walk uses the prediction made for the
                                                ' entry.
                                                If retryCount > 0 Then
                                                    If pullKind = 2 Then
                                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 11, 0, 2000, hqX, hqY, 0, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, -2, 1.0F, 3, 0, False, pts, -1)
                                                        startCoords = New CoordList
                                                        For scanX = 0 To game.Data.MapObj(0).MapWidth
                                                            For scanY = 0 To game.Data.MapObj(0).MapHeight
                                                                If game.EditObj.TempValue(0).Value(scanX, scanY) < 9999 Then
                                                                    startCoords.AddCoord(scanX, scanY, 0, game.EditObj.TempValue(0).Value(scanX, scanY), 0)
                                                                End If
                                                            Next
                                                        Next
                                                        game.HandyFunctionsObj.MakeMovePrediction2_multiStart(startCoords, game.Data.Turn, 10, 0, 200, hqX, hqY, 0, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, -1, 1.0F, 0, 0, False, 0, 11)
                                                    ElseIf pullKind = 1 Then
                                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 8, 0, 1000, hqX, hqY, 0, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, -2, 1.0F, 3, 0, False, pts, -1)
                                                    ElseIf pullKind = 3 Then
                                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 8, 0, 1000, hqX, hqY, 0, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, -1, 1.0F, 3, 0, False, 0, -1)
                                                    End If
                                                End If

                                                'walk back from the requesting hex towards the source
                                                pathCell.onmap = True
                                                pathCell.x = X
                                                pathCell.y = Y
                                                While pathCell.onmap
                                                    pathPrev = game.EditObj.TempCameFrom(0).Value(pathCell.x, pathCell.y)
                                                    If pathPrev.onmap Or (pathPrev.x = hqX And pathPrev.y = hqY) Then
                                                        ' facingDir is the 0-based direction from pathCell
                                                        ' to the hex it came from. oppositeDir is the lane
                                                        ' on pathPrev pointing back at pathCell, which is
                                                        ' the lane the points will later travel along.
                                                        facingDir = game.HandyFunctionsObj.HexFacing(pathCell.x, pathCell.y, 0, pathPrev.x, pathPrev.y, 0) - 1
                                                        oppositeDir = facingDir + 3
                                                        If oppositeDir > 5 Then
                                                            oppositeDir -= 6
                                                        End If
                                                        ' Pull lane levels scale what passes: 0 keeps 100%,
                                                        ' then 80, 60, 40, 20, 10 and 5 for levels 1 to 6.
                                                        ' Level 7 blocks the lane. Each step rounds down, so
                                                        ' 100 over two level-1 lanes becomes 80 and then 64.
                                                        If lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) < 7 Then
                                                            If lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) = 0 Then
                                                                k = 100
                                                            End If
                                                            If lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) = 1 Then
                                                                k = 80
                                                            End If
                                                            If lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) = 2 Then
                                                                k = 60
                                                            End If
                                                            If lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) = 3 Then
                                                                k = 40
                                                            End If
                                                            If lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) = 4 Then
                                                                k = 20
                                                            End If
                                                            If lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) = 5 Then
                                                                k = 10
                                                            End If
                                                            If lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) = 6 Then
                                                                k = 5
                                                            End If
                                                            If k < 100 Then
                                                                ' 100 points over a level-3 lane become 40.
                                                                pts = CInt(Math.Floor(pts * k / 100))
                                                            End If
                                                        ElseIf lisTraffic(pathPrev.x, pathPrev.y, oppositeDir, 2) = 7 Then
                                                            pts = 0
                                                        End If
                                                        ' City and unit pull can never pass more over a lane
                                                        ' than the pull capacity left on it. Asset pull is
                                                        ' not capped by this.
                                                        If Not (pullKind = 3) And pts > game.EditObj.PossiblePull(pathPrev.x, pathPrev.y, oppositeDir) Then
                                                            pts = game.EditObj.PossiblePull(pathPrev.x, pathPrev.y, oppositeDir)
                                                        End If
                                                        If pullKind = 3 Then
                                                            ' Asset pull along a route never drops below what
                                                            ' already passes through the hex behind it. Slot 6
                                                            ' holds the total asset pull routed through a hex.
                                                            ' If that total after the lane factor is above pts,
                                                            ' the unscaled total is used.
                                                            If CInt(Math.Floor(assetRoutePull(pathCell.x, pathCell.y, 6) * k / 100)) > pts Then
                                                                pts = assetRoutePull(pathCell.x, pathCell.y, 6)
                                                            End If
                                                            ' Each lane keeps the highest asset pull routed over
                                                            ' it, not the sum. Slot 6 of the hex grows only by
                                                            ' the amount a lane is raised.
                                                            If pts > assetRoutePull(pathPrev.x, pathPrev.y, oppositeDir) Then
                                                                assetRoutePull(pathPrev.x, pathPrev.y, 6) += pts - assetRoutePull(pathPrev.x, pathPrev.y, oppositeDir)
                                                                assetRoutePull(pathPrev.x, pathPrev.y, oppositeDir) = pts
                                                            End If
                                                            ' Only asset pull above the lane's current roadPull
                                                            ' changes the network. If the lane from the hex
                                                            ' before started with more road pull than this lane,
                                                            ' the difference is added to this hex's total.
                                                            ' PossiblePull shrinks only by the part not already
                                                            ' covered by the downstream asset pull and the
                                                            ' existing road pull, never below 0. Then the lane
                                                            ' is raised to pts.
                                                            If pts > roadPull(pathPrev.x, pathPrev.y, oppositeDir) Then
                                                                tmpA = 0
                                                                tmpB = 0
                                                                pathPrevPrev = game.EditObj.TempCameFrom(0).Value(pathPrev.x, pathPrev.y)
                                                                If pathPrevPrev.onmap Then
                                                                    k = game.HandyFunctionsObj.HexFacing(pathPrevPrev.x, pathPrevPrev.y, 0, pathPrev.x, pathPrev.y, 0) - 1
                                                                    ' tmpB is the road pull that started on the lane
                                                                    ' from pathPrevPrev towards pathPrev, before assets
                                                                    ' were routed.
                                                                    tmpB = roadPullStart(pathPrevPrev.x, pathPrevPrev.y, k)
                                                                End If
                                                                tmpA = roadPullStart(pathPrev.x, pathPrev.y, oppositeDir)
                                                                If tmpB > tmpA Then
                                                                    assetRoutePull(pathPrev.x, pathPrev.y, 6) += tmpB - tmpA
                                                                End If
                                                                game.EditObj.PossiblePull(pathPrev.x, pathPrev.y, oppositeDir) -= Math.Max(0, pts - assetRoutePull(pathCell.x, pathCell.y, facingDir) - roadPull(pathPrev.x, pathPrev.y, oppositeDir))
                                                                If 0 > game.EditObj.PossiblePull(pathPrev.x, pathPrev.y, oppositeDir) Then
                                                                    game.EditObj.PossiblePull(pathPrev.x, pathPrev.y, oppositeDir) = 0
                                                                End If
                                                                If pts > roadPull(pathPrev.x, pathPrev.y, oppositeDir) Then
                                                                    roadPull(pathPrev.x, pathPrev.y, oppositeDir) = pts
                                                                End If
                                                            End If
                                                        Else
                                                            ' City and unit pull add up on each lane and use up
                                                            ' the PossiblePull capacity in full.
                                                            roadPull(pathPrev.x, pathPrev.y, oppositeDir) += pts
                                                            game.EditObj.PossiblePull(pathPrev.x, pathPrev.y, oppositeDir) -= pts
                                                        End If
                                                        ' Once a lane has cut the points to 0, the rest of
                                                        ' the path gets nothing and the walk stops.
                                                        If pts < 1 Then
                                                            Exit While
                                                        End If
                                                    End If
                                                    ' The walk moves on even when no booking was made,
                                                    ' so it ends after the hex whose came-from link is
                                                    ' off the map.
                                                    pathCell = pathPrev
                                                End While
                                                ' If the walk lost points through lane levels or
                                                ' capacity, the shortfall is routed again on a fresh
                                                ' prediction. 100 requested and 60 arriving leads to
                                                ' a retry with 40.
                                                If ptsBefore > pts And Not (ptsBefore = pts) And ptsBefore > 0 And pts > 0 Then
                                                    retry = True
                                                    pts = ptsBefore - pts
                                                End If
                                            End While
                                        End If
                                    Next
                                Next
                            Next
                        End If
                    Next
                Next

                ' Kept so single-asset previews can reuse this network.
                For X = 0 To game.Data.MapObj(0).MapWidth
                    For Y = 0 To game.Data.MapObj(0).MapHeight
                        For dirNr = 0 To 5
                            game.Data.MapObj(0).HexObj(X, Y).tempPreviewRoadPull(dirNr) = roadPull(X, Y, dirNr)
                        Next
                    Next
                Next
            End If
        End If

        ' The preview seeds each location from its hex values. Every location first gets fresh
        ' lists, so only those that qualify send anything.
        If Not isCalibrationCall And isPreview Then
            For locNr = 0 To game.Data.LocCounter
                hqX = game.Data.LocObj(locNr).X
                hqY = game.Data.LocObj(locNr).Y
                lisActive = False
                ' Every location's lists are replaced, other regimes' included. After a preview,
                ' each location's tempLIS and tempLISfreeAP hold these seeded values instead of
                ' what they held before.
                game.Data.LocObj(locNr).tempLIS = New SimpleList
                game.Data.LocObj(locNr).tempLISfreeAP = New SimpleList
                ' In a single-asset preview without an extension, only the location on the
                ' asset's hex is seeded, with the asset's pool values.
                If game.Data.MapObj(0).HexObj(hqX, hqY).Regime = game.Data.Turn AndAlso (assetHexX = -1 Or (assetHexX = hqX And assetHexY = hqY)) Then
                    If assetHexX = -1 Then
                        locId = game.Data.LocObj(locNr).ID
                        ' assetAtLoc is read from the asset list with the location's id, and a
                        ' positive value counts as an asset at that location.
                        assetAtLoc = CInt(Val(game.Data.StringListObj(stringListID2).GetData(6, locId, 0)))
                        libVarNr = game.Data.FindLibVar("truckPoints", stringListData_SE_Data)
                        truckPts = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(libVarNr)
                        ' An AI regime's locations that hold an asset get 150000 extra truck
                        ' points and 1000 extra truck free AP.
                        If game.Data.RegimeObj(game.Data.Turn).AI And assetAtLoc > 0 Then
                            truckPts += 150000
                        End If
                        libVarNr = game.Data.FindLibVar("truckFreeAp", stringListData_SE_Data)
                        truckFreeAp = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(libVarNr)
                        If game.Data.RegimeObj(game.Data.Turn).AI And assetAtLoc > 0 Then
                            truckFreeAp += 1000
                        End If
                        libVarNr = game.Data.FindLibVar("maglevPoints", stringListData_SE_Data)
                        maglevPts = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(libVarNr)
                        libVarNr = game.Data.FindLibVar("maglevFreeAp", stringListData_SE_Data)
                        maglevFreeAp = game.Data.MapObj(0).HexObj(hqX, hqY).GetHexLibVarValue(libVarNr)
                        ' All four values are set even when they are 0. The runner pass then skips
                        ' a style whose points or free AP are not above 0.
                        game.EventRelatedObj.ExecSetLIS(locNr, 1, -1, truckPts, "")
                        game.EventRelatedObj.ExecSetLISfreeAP(locNr, 1, -1, truckFreeAp, "")
                        game.EventRelatedObj.ExecSetLIS(locNr, 2, -1, maglevPts, "")
                        game.EventRelatedObj.ExecSetLISfreeAP(locNr, 2, -1, maglevFreeAp, "")
                    Else
                        ' Only positive pool values are set.
                        If truckHubPoolPts > 0 Then
                            game.EventRelatedObj.ExecSetLIS(locNr, 1, -1, truckHubPoolPts, "")
                        End If
                        If truckHubPoolFreeAP > 0 Then
                            game.EventRelatedObj.ExecSetLISfreeAP(locNr, 1, -1, truckHubPoolFreeAP, "")
                        End If
                        If maglevHubPoolPts > 0 Then
                            game.EventRelatedObj.ExecSetLIS(locNr, 2, -1, maglevHubPoolPts, "")
                        End If
                        If maglevHubPoolFreeAP > 0 Then
                            game.EventRelatedObj.ExecSetLISfreeAP(locNr, 2, -1, maglevHubPoolFreeAP, "")
                        End If
                    End If
                End If
            Next
        End If

        'pass 0 = rail, pass 1 = trucks
        For passNr = 0 To 1
            ' Rail runs before trucks, so truck flows meet the roadPull that rail flows have
            ' already used up.
            For locNr = 0 To game.Data.LocCounter
                hqX = game.Data.LocObj(locNr).X
                hqY = game.Data.LocObj(locNr).Y
                lisActive = False
                ' A location sends only from a hex the regime holds and with at least one entry in
                ' tempLIS.
                If game.Data.MapObj(0).HexObj(hqX, hqY).Regime = game.Data.Turn AndAlso Not IsNothing(game.Data.LocObj(locNr).tempLIS) AndAlso game.Data.LocObj(locNr).tempLIS.Counter > -1 Then
                    lisActive = True
                End If
                If lisActive Then
                    ' Always 100 here, so stocks are used in full.
                    lisPercentage = 100
                    ' Every row of id_LogTab is walked, and a row counts only if its style fits
                    ' the pass: 2 in the rail pass, 1 in the truck pass. Two rows with the same
                    ' style would each send the location's full stock.
                    For lisTabRow = 0 To game.Data.StringListObj(id_LogTab).Length
                        logTabDistributionStyle = CInt(Val(game.Data.StringListObj(id_LogTab).Data(lisTabRow, 0)))
                        typeMatches = False
                        If passNr = 1 And logTabDistributionStyle = 1 Then
                            typeMatches = True
                        End If
                        If passNr = 0 And logTabDistributionStyle = 2 Then
                            typeMatches = True
                        End If
                        If typeMatches Then
                            moveType = CInt(Val(game.Data.StringListObj(id_LogTab).Data(lisTabRow, 4)))
                            moveTypeName = game.Data.StringListObj(id_LogTab).Data(lisTabRow, 1)
                            moveTypeExtra = CInt(Val(game.Data.StringListObj(id_LogTab).Data(lisTabRow, 2)))
                            pts = game.Data.LocObj(locNr).tempLIS.FindNr(logTabDistributionStyle, -1, -1, -1, -1, -1)
                            lisPts = 0
                            If pts > -1 Then
                                lisPts = CInt(Math.Floor(game.Data.LocObj(locNr).tempLIS.Weight(pts) * lisPercentage / 100))
                            End If
                            If lisPts > 0 Then
                                ' Free AP for the style comes from the matching tempLISfreeAP
                                ' entry. A style without free AP sends nothing.
                                pts = game.Data.LocObj(locNr).tempLISfreeAP.FindNr(logTabDistributionStyle, -1, -1, -1, -1, -1)
                                freeAP = 0
                                If pts > -1 Then
                                    freeAP = game.Data.LocObj(locNr).tempLISfreeAP.Weight(pts)
                                End If
                                If freeAP > 0 Then
                                    ' Trucks, and rail without pulling, get one pass with the full
                                    ' points.
                                    zonePassCount = 1
                                    If Not isCalibrationCall And logTabDistributionStyle = 2 And lisPullingActive Then
                                        zonePassCount = 2
                                    End If
                                    For zonePass = 1 To zonePassCount
                                        If Not isCalibrationCall And logTabDistributionStyle = 2 And lisPullingActive Then
                                            If zonePass = 1 Then
                                                ' pts is looked up again because the runner loop
                                                ' reuses it and leaves it holding the lowest active
                                                ' runner index from the previous pass.
                                                pts = game.Data.LocObj(locNr).tempLIS.FindNr(logTabDistributionStyle, -1, -1, -1, -1, -1)
                                                lisPts = 0
                                                ' Rail with pulling active runs twice from the same
                                                ' stock: 90% inside the zone, then 10% anywhere.
                                                ' Both shares round down, so 1000 points go out as
                                                ' 900 and 100.
                                                lisPts = CInt(Math.Floor(game.Data.LocObj(locNr).tempLIS.Weight(pts) * lisPercentage / 100 * 0.9))
                                                ' Both zone passes predict from the hub with a range
                                                ' of freeAP * 2. They differ only in the flag that
                                                ' also separates the two rail capacity passes.
                                                predictedCoords = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, moveTypeExtra, freeAP * 2, hqX, hqY, 0, True, True, False, True, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, True, True, True, False, False, logTabDistributionStyle, 1.0F, 0, 0, False, 0, -1)
                                            Else
                                                pts = game.Data.LocObj(locNr).tempLIS.FindNr(logTabDistributionStyle, -1, -1, -1, -1, -1)
                                                lisPts = 0
                                                lisPts = CInt(Math.Floor(game.Data.LocObj(locNr).tempLIS.Weight(pts) * lisPercentage / 100 * 0.1))
                                                predictedCoords = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, moveTypeExtra, freeAP * 2, hqX, hqY, 0, True, True, False, True, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, True, False, False, logTabDistributionStyle, 1.0F, 0, 0, False, 0, -1)
                                            End If
                                        Else
                                            predictedCoords = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, moveTypeExtra, freeAP * 2, hqX, hqY, 0, True, True, False, True, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, True, False, False, logTabDistributionStyle, 1.0F, 0, 0, False, 0, -1)
                                        End If

                                        ' lastRunner is the highest slot in use and firstActive
                                        ' the lowest one still worth visiting. Both restart at 0
                                        ' for each pass.
                                        lastRunner = 0
                                        firstActive = 0
                                        ' ReDim gives one fresh slot whose fields all start at
                                        ' their defaults, so the root is neither active nor
                                        ' carrying an extension allowance.
                                        ReDim lisRunners(0)
                                        ' The root runner starts waiting for a split, so the
                                        ' first sweep fans it out into every road leaving the
                                        ' hub.
                                        lisRunners(0).awaitingSplit = True
                                        lisRunners(0).originRunner = New SimpleList
                                        ' Every runner's ancestry starts with 0 and the hub's
                                        ' visit list holds only 0. Everything recorded at the
                                        ' hub therefore belongs to any runner's line, so a
                                        ' runner that reaches the hub again ends there.
                                        lisRunners(0).originRunner.Add(0, 1, 0, 0, 0, 0, 0, False, False)
                                        lisRunners(0).x = hqX
                                        lisRunners(0).y = hqY
                                        lisRunners(0).apUsed = 0
                                        lisRunners(0).direction = -1
                                        ' The root's lisPoints are the pass points. Every branch's
                                        ' share is taken from its parent's undecayed lisPoints.
                                        lisRunners(0).lisPoints = lisPts
                                        firstSplit = True
                                        runnersActive = True
                                        ReDim runnerVisits(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                                        runnerVisits(hqX, hqY) = New SimpleList
                                        runnerVisits(hqX, hqY).AddBlind(0, 1)
                                        ' The hub records what it generates in each pass. With
                                        ' two zone passes the 90% and 10% shares add up to the
                                        ' full stock in slot 6.
                                        game.Data.MapObj(0).HexObj(hqX, hqY).LISpoints(6) += lisPts
                                        If id > -1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            fr = lisPts.ToString & " Logistical Pts using '" & moveTypeName & "' movement have been generated in Hex"
                                            ' Rows written by the runner logs share one layout:
                                            ' the hex, a row kind, a direction, the text, the
                                            ' source hex and the style. Generation rows use kind
                                            ' 4, send rows 2, receive rows 1, pull and branch cost
                                            ' notes 3. Where given, the last two values are the
                                            ' points and the source stock.
                                            game.Data.StringListObj(id).AddRowWithData(hqX.ToString, hqY.ToString, "4", "0", fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, CStr(lisPts), CStr(lisPts), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        End If

                                        ' Each sweep first moves every active runner and then
                                        ' splits every waiting one. The loop ends after a sweep in
                                        ' which no runner was active or waiting.
                                        While runnersActive
                                            runnersActive = False

                                            'move the active runners on
                                            For idx = firstActive To lastRunner
                                                If lisRunners(idx).active Then
                                                    runnersActive = True
                                                    ' active is cleared before moving, and only a new
                                                    ' branch is ever made active. A runner therefore
                                                    ' moves in a single sweep, possibly over many hexes,
                                                    ' and at a junction it hands on to new branches.
                                                    lisRunners(idx).active = False
                                                    lisRunners(idx).awaitingSplit = False
                                                    continueRunner = True
                                                    ' A runner on a road with only one way on keeps
                                                    ' moving within the same sweep, so a corridor
                                                    ' without junctions is covered in one pass.
                                                    While continueRunner
                                                        continueRunner = False
                                                        ' HexNeighbour takes directions 1 to 6, while runner
                                                        ' directions are 0 to 5.
                                                        nextHex = game.HandyFunctionsObj.HexNeighbour(lisRunners(idx).x, lisRunners(idx).y, 0, lisRunners(idx).direction + 1)
                                                        ' Only moveCost.x, the AP cost of the step, is used
                                                        ' from the result.
                                                        moveCost = game.HandyFunctionsObj.MoveApCostPreview2(lisRunners(idx).x, lisRunners(idx).y, game.Data.Turn, moveType, moveTypeExtra, lisRunners(idx).x, lisRunners(idx).y, 0, nextHex.x, nextHex.y, 0, True, False, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, 0, -1, 0, 0, -1, True, True, False, False, 0, 1.0F, 0, 0, -1)
                                                        ' Points only move along a road whose cost for this
                                                        ' move type stays below 999. Open country stops a
                                                        ' runner.
                                                        roadType = game.Data.MapObj(0).HexObj(lisRunners(idx).x, lisRunners(idx).y).RoadType(lisRunners(idx).direction)
                                                        If roadType > -1 Then
                                                            If game.Data.RoadTypeObj(roadType).MoveCostOverrule(moveType) >= 999 Then
                                                                nextHex.onmap = False
                                                            End If
                                                        Else
                                                            nextHex.onmap = False
                                                        End If
                                                        ' In the first rail pass, runners may only enter
                                                        ' hexes inside the rail zone. The split step applies
                                                        ' the same rule to new branches. This keeps the 90%
                                                        ' share on corridors between rail hubs, and the 10%
                                                        ' pass spreads without that limit.
                                                        If nextHex.onmap AndAlso logTabDistributionStyle = 2 And zonePass = 1 AndAlso game.EditObj.tempZoneTest(nextHex.x, nextHex.y) < 1 Then
                                                            nextHex.onmap = False
                                                        End If
                                                        If nextHex.onmap Then
                                                            ' A step is taken only while the AP used plus the
                                                            ' step cost stays below twice freeAP.
                                                            If lisRunners(idx).apUsed + moveCost.x < freeAP * 2 Then
                                                                ' The bonus is read at the hex the runner is
                                                                ' leaving, not at the one it enters.
                                                                logBonus = game.HandyFunctionsObj.GetLogisticalBonus(lisRunners(idx).x, lisRunners(idx).y, logTabDistributionStyle)
                                                                ' From Designer 41 on, a bonus at a hex is capped at
                                                                ' the AP the runner has already used. A runner that
                                                                ' has spent 4 AP gains at most 4 from a bonus of 10.
                                                                If CInt(Val(game.Data.Designer)) > 40 AndAlso lisRunners(idx).apUsed < logBonus Then
                                                                    logBonus = lisRunners(idx).apUsed
                                                                    If 0 > logBonus Then
                                                                        logBonus = 0
                                                                    End If
                                                                End If
                                                                ' In the single-asset extension preview, the bonus
                                                                ' at the asset's hex is lowered by the extension
                                                                ' range, floored at 0.
                                                                If isPreview And logExtensionRange > 0 AndAlso lisRunners(idx).x = lastUsedHub_x And lisRunners(idx).y = lastUsedHub_y And lastUsedHub_x > -1 Then
                                                                    logBonus -= logExtensionRange
                                                                    If 0 > logBonus Then
                                                                        logBonus = 0
                                                                    End If
                                                                End If
                                                                ' extensionAllowed only grows. Step costs are paid
                                                                ' from the part not yet used: with 6 allowed and 2
                                                                ' used, a step of 5 AP pays 1, and a step of 3 AP
                                                                ' pays 0 and leaves 5 used.
                                                                If logBonus > lisRunners(idx).extensionAllowed Then
                                                                    lisRunners(idx).extensionAllowed = logBonus
                                                                End If
                                                                extensionLeft = lisRunners(idx).extensionAllowed - lisRunners(idx).extensionUsed
                                                                ' apCost starts as the full step cost and loses
                                                                ' whatever the unused extension pays.
                                                                apCost = moveCost.x
                                                                If extensionLeft > 0 Then
                                                                    If apCost > extensionLeft Then
                                                                        apCost -= extensionLeft
                                                                        lisRunners(idx).extensionUsed = lisRunners(idx).extensionAllowed
                                                                    Else
                                                                        lisRunners(idx).extensionUsed += apCost
                                                                        apCost = 0
                                                                    End If
                                                                End If
                                                                If lisRunners(idx).apUsed + apCost > freeAP Then
                                                                    ' The loss past freeAP is worked out from the
                                                                    ' runner's undecayed lisPoints and its total AP,
                                                                    ' never from the last step's value. With freeAP 10
                                                                    ' and 1000 points, 14 AP gives 1000 * 6 / 10 = 600.
                                                                    ' 20 AP gives 0, the last reachable value because
                                                                    ' moving needs less than twice freeAP.
                                                                    pts = CInt(lisRunners(idx).lisPoints * ((freeAP - (lisRunners(idx).apUsed + apCost - freeAP)) / freeAP))
                                                                Else
                                                                    pts = lisRunners(idx).lisPoints
                                                                End If
                                                                ' apUsed grows only by the part that the extension
                                                                ' did not pay. A runner with enough extension can
                                                                ' cross hexes at no AP cost and so without loss.
                                                                lisRunners(idx).apUsed += apCost
                                                                ' backDir is the direction from the next hex back to
                                                                ' this one. It books the receipt and keeps the
                                                                ' runner from turning back.
                                                                backDir = lisRunners(idx).direction + 3
                                                                If backDir > 5 Then
                                                                    backDir -= 6
                                                                End If
                                                                blockSend = False
                                                                blockReceive = False
                                                                runnerEnds = False

                                                                ' This checks whether the runner's ancestry already
                                                                ' reached the next hex. tmpC counts the ids recorded
                                                                ' at that hex and tmpB counts how many of them are
                                                                ' ancestors of this runner. tmpE is the size of the
                                                                ' ancestry and tmpD counts how many of its ids are
                                                                ' recorded there. The runner ends if its whole
                                                                ' ancestry is already there, or if everything
                                                                ' recorded there comes from its own line. Separate
                                                                ' lines from other branches may still cross the hex.
                                                                If Not IsNothing(runnerVisits(nextHex.x, nextHex.y)) Then
                                                                    tmpA = 0
                                                                    tmpB = 0
                                                                    tmpC = 0
                                                                    tmpD = 0
                                                                    tmpE = 0
                                                                    tmpF = 0
                                                                    For visitNr = 0 To runnerVisits(nextHex.x, nextHex.y).Counter
                                                                        tmpA = 0
                                                                        tmpC += 1
                                                                        For k = 0 To lisRunners(idx).originRunner.Counter
                                                                            If lisRunners(idx).originRunner.Id(k) = runnerVisits(nextHex.x, nextHex.y).Id(visitNr) Then
                                                                                tmpA += 1
                                                                            End If
                                                                        Next
                                                                        If tmpA > 0 Then
                                                                            tmpB += 1
                                                                        End If
                                                                    Next
                                                                    For k = 0 To lisRunners(idx).originRunner.Counter
                                                                        tmpA = 0
                                                                        tmpE += 1
                                                                        For visitNr = 0 To runnerVisits(nextHex.x, nextHex.y).Counter
                                                                            If lisRunners(idx).originRunner.Id(k) = runnerVisits(nextHex.x, nextHex.y).Id(visitNr) Then
                                                                                tmpA += 1
                                                                            End If
                                                                        Next
                                                                        If tmpA > 0 Then
                                                                            tmpD += 1
                                                                        End If
                                                                    Next
                                                                    ' Without the alternative setting: a runner with
                                                                    ' ancestry 0, 4 and 9 reaching a hex that records 0
                                                                    ' and 4 ends, because every recorded id is its
                                                                    ' ancestor. If 0, 4 and 7 are recorded, it goes on,
                                                                    ' because 7 is outside its line and 9 is not
                                                                    ' recorded.
                                                                    If tmpD = tmpE Or tmpB = tmpC Then
                                                                        runnerEnds = True
                                                                    End If
                                                                    ' With the alternative setting, any shared ancestor
                                                                    ' at the next hex ends the runner, not only a full
                                                                    ' match.
                                                                    If altRailMoveCostBaseSetting And (tmpD > 0 Or tmpB > 0) Then
                                                                        runnerEnds = True
                                                                    End If
                                                                    ' Depth cap on the ancestry list: more than 10 ids
                                                                    ' for an AI regime, more than 30 otherwise. Past
                                                                    ' that, the step neither sends nor receives and the
                                                                    ' runner ends. The cap is only checked when the next
                                                                    ' hex already has visits.
                                                                    If game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                        If lisRunners(idx).originRunner.Counter > 9 Then
                                                                            blockSend = True
                                                                            blockReceive = True
                                                                            runnerEnds = True
                                                                        End If
                                                                    ElseIf lisRunners(idx).originRunner.Counter > 29 Then
                                                                        blockSend = True
                                                                        blockReceive = True
                                                                        runnerEnds = True
                                                                    End If
                                                                End If

                                                                ' The runner's ancestry is added to the hex so later
                                                                ' runners of the same line are stopped there.
                                                                If Not runnerEnds Then
                                                                    If IsNothing(runnerVisits(nextHex.x, nextHex.y)) Then
                                                                        runnerVisits(nextHex.x, nextHex.y) = New SimpleList
                                                                    End If
                                                                    runnerVisits(nextHex.x, nextHex.y).AddWeightBlind(lisRunners(idx).originRunner)
                                                                ElseIf runnerEnds Then
                                                                    ' With the alternative setting, a runner that ends
                                                                    ' delivers nothing on its last step. Otherwise the
                                                                    ' last edge still gets the points, and only the hex
                                                                    ' total of the next hex is left out.
                                                                    If altRailMoveCostBaseSetting Then
                                                                        pts = 0
                                                                    End If
                                                                End If
                                                                If blockSend Or blockReceive Then
                                                                    ' The two block flags are only set together, by the
                                                                    ' depth cap, so a blocked step delivers nothing.
                                                                    pts = 0
                                                                End If
                                                                ' The sending hex books the points on its outgoing
                                                                ' direction and the receiving hex on the direction
                                                                ' they came from. Slot 6 holds the hex total.
                                                                If Not blockSend And pts > 0 Then
                                                                    game.Data.MapObj(0).HexObj(lisRunners(idx).x, lisRunners(idx).y).LISpoints(lisRunners(idx).direction) += pts
                                                                    lisRunners(idx).awaitingSplit = False
                                                                End If

                                                                ' When both alternative settings hold, the rows drop
                                                                ' the br= figure. With the alternative setting,
                                                                ' columns 9 and 10 also carry the points sent and
                                                                ' the stock at the source.
                                                                If id > -1 And pts > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                    If altRailMoveCostBaseSetting And altRailMoveCostBaseSettingDesigner Then
                                                                        If Not blockSend Then
                                                                            fr = "Sent " & pts.ToString & " " & moveTypeName & " Points (ap=" & lisRunners(idx).apUsed.ToString & "/" & freeAP.ToString & " ext=" & lisRunners(idx).extensionUsed.ToString & "/" & lisRunners(idx).extensionAllowed.ToString & ")"
                                                                        End If
                                                                    ElseIf Not blockSend Then
                                                                        fr = "Sent " & pts.ToString & " " & moveTypeName & " Points (ap=" & lisRunners(idx).apUsed.ToString & "/" & freeAP.ToString & " ext=" & lisRunners(idx).extensionUsed.ToString & "/" & lisRunners(idx).extensionAllowed.ToString & " br=" & Math.Round(Math.Max(0, lisRunners(idx).branchCount - 100) / 100, 2).ToString & ")"
                                                                    End If
                                                                    If blockSend Then
                                                                        fr = "Sent Back " & pts.ToString & " " & moveTypeName & " Points (ap=" & lisRunners(idx).apUsed.ToString & "/" & freeAP.ToString & " ext=" & lisRunners(idx).extensionUsed.ToString & "/" & lisRunners(idx).extensionAllowed.ToString & ")"
                                                                    End If
                                                                    If runnerEnds Then
                                                                        fr &= " [End]"
                                                                    End If
                                                                    fr &= " to "
                                                                    If lisRunners(idx).direction = 0 Then
                                                                        fr &= "North."
                                                                    End If
                                                                    If lisRunners(idx).direction = 1 Then
                                                                        fr &= "North-East."
                                                                    End If
                                                                    If lisRunners(idx).direction = 2 Then
                                                                        fr &= "South-East."
                                                                    End If
                                                                    If lisRunners(idx).direction = 3 Then
                                                                        fr &= "South."
                                                                    End If
                                                                    If lisRunners(idx).direction = 4 Then
                                                                        fr &= "South-West."
                                                                    End If
                                                                    If lisRunners(idx).direction = 5 Then
                                                                        fr &= "North-West."
                                                                    End If
                                                                    If altRailMoveCostBaseSetting Then
                                                                        game.Data.StringListObj(id).AddRowWithData(lisRunners(idx).x.ToString, lisRunners(idx).y.ToString, "2", lisRunners(idx).direction.ToString, fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, pts.ToString, lisPts.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                    Else
                                                                        game.Data.StringListObj(id).AddRowWithData(lisRunners(idx).x.ToString, lisRunners(idx).y.ToString, "2", lisRunners(idx).direction.ToString, fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                    End If
                                                                End If

                                                                'pull points used up by the passing flow
                                                                If Not lisRunners(idx).splitJustDone AndAlso Not blockSend And pts > 0 AndAlso CInt(Val(game.Data.Designer)) >= 42 And Not game.Data.RegimeObj(game.Data.Turn).AI And Not game.Data.RegimeObj(game.Data.Turn).minimumDataUsage AndAlso roadPull(lisRunners(idx).x, lisRunners(idx).y, lisRunners(idx).direction) > 0 Then
                                                                    If id > -1 Then
                                                                        removedPts = Math.Min(roadPull(lisRunners(idx).x, lisRunners(idx).y, lisRunners(idx).direction), pts)
                                                                        fr = removedPts.ToString & " Pull Points have been removed (dir="
                                                                        If lisRunners(idx).direction = 0 Then
                                                                            fr &= "North)."
                                                                        End If
                                                                        If lisRunners(idx).direction = 1 Then
                                                                            fr &= "North-East)."
                                                                        End If
                                                                        If lisRunners(idx).direction = 2 Then
                                                                            fr &= "South-East)."
                                                                        End If
                                                                        If lisRunners(idx).direction = 3 Then
                                                                            fr &= "South)."
                                                                        End If
                                                                        If lisRunners(idx).direction = 4 Then
                                                                            fr &= "South-West)."
                                                                        End If
                                                                        If lisRunners(idx).direction = 5 Then
                                                                            fr &= "North-West)."
                                                                        End If
                                                                        game.Data.StringListObj(id).AddRowWithData(lisRunners(idx).x.ToString, lisRunners(idx).y.ToString, "3", lisRunners(idx).direction.ToString, fr, "-1", "-1", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                    End If
                                                                    roadPull(lisRunners(idx).x, lisRunners(idx).y, lisRunners(idx).direction) -= pts
                                                                    If 0 > roadPull(lisRunners(idx).x, lisRunners(idx).y, lisRunners(idx).direction) Then
                                                                        roadPull(lisRunners(idx).x, lisRunners(idx).y, lisRunners(idx).direction) = 0
                                                                    End If
                                                                End If

                                                                If Not blockReceive And pts > 0 Then
                                                                    game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).LISpoints(backDir) += pts
                                                                End If

                                                                If id > -1 And pts > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                    If altRailMoveCostBaseSetting And altRailMoveCostBaseSettingDesigner Then
                                                                        If Not blockReceive Then
                                                                            fr = "Rec. " & pts.ToString & " " & moveTypeName & " Points (ap=" & lisRunners(idx).apUsed.ToString & "/" & freeAP.ToString & " ext=" & lisRunners(idx).extensionUsed.ToString & "/" & lisRunners(idx).extensionAllowed.ToString & ")"
                                                                        End If
                                                                    ElseIf Not blockReceive Then
                                                                        fr = "Rec. " & pts.ToString & " " & moveTypeName & " Points (ap=" & lisRunners(idx).apUsed.ToString & "/" & freeAP.ToString & " ext=" & lisRunners(idx).extensionUsed.ToString & "/" & lisRunners(idx).extensionAllowed.ToString & " br=" & Math.Round(Math.Max(0, lisRunners(idx).branchCount - 100) / 100, 2).ToString & ")"
                                                                    End If
                                                                    If blockReceive Then
                                                                        fr = "Rec. Sent Back " & pts.ToString & " " & moveTypeName & " Points (ap=" & lisRunners(idx).apUsed.ToString & "/" & freeAP.ToString & " ext=" & lisRunners(idx).extensionUsed.ToString & "/" & lisRunners(idx).extensionAllowed.ToString & ")"
                                                                    End If
                                                                    If runnerEnds Then
                                                                        fr &= " [End]"
                                                                    End If
                                                                    fr &= " from "
                                                                    If backDir = 0 Then
                                                                        fr &= "North."
                                                                    End If
                                                                    If backDir = 1 Then
                                                                        fr &= "North-East."
                                                                    End If
                                                                    If backDir = 2 Then
                                                                        fr &= "South-East."
                                                                    End If
                                                                    If backDir = 3 Then
                                                                        fr &= "South."
                                                                    End If
                                                                    If backDir = 4 Then
                                                                        fr &= "South-West."
                                                                    End If
                                                                    If backDir = 5 Then
                                                                        fr &= "North-West."
                                                                    End If
                                                                    If altRailMoveCostBaseSetting Then
                                                                        game.Data.StringListObj(id).AddRowWithData(nextHex.x.ToString, nextHex.y.ToString, "1", backDir.ToString, fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, pts.ToString, lisPts.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                    Else
                                                                        game.Data.StringListObj(id).AddRowWithData(nextHex.x.ToString, nextHex.y.ToString, "1", backDir.ToString, fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                    End If
                                                                End If

                                                                ' A runner that ends still books the edge into the
                                                                ' next hex, but not its hex total in slot 6.
                                                                If Not runnerEnds And pts > 0 Then
                                                                    game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).LISpoints(6) += pts
                                                                End If
                                                                ' Cleared after one step, so only the first step
                                                                ' after a pull split skips pull removal.
                                                                lisRunners(idx).splitJustDone = False

                                                                'meeting another logistics source
                                                                If tempLisType(nextHex.x, nextHex.y, logTabDistributionStyle) > 0 And Not runnerEnds Then
                                                                    If CInt(Val(game.Data.Designer)) = 49 Then
                                                                        runnerEnds = True
                                                                        If id > -1 And pts > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                            If logTabDistributionStyle = 1 Then
                                                                                fr = "[Truck Points End with meeting other Truck Logistics Asset]"
                                                                            End If
                                                                            If logTabDistributionStyle = 2 Then
                                                                                fr = "[Rail Points End with meeting other Rail Logistics Asset]"
                                                                            End If
                                                                            ' distList_Remains runs in step with distList. Every
                                                                            ' Add to distList gets exactly one matching Add
                                                                            ' here, and both lists are read with the same index.
                                                                            ' Weight holds the refocus count and Data1 holds the
                                                                            ' points before distance loss. If an Add is added to
                                                                            ' one list and not the other, every later entry
                                                                            ' reads the wrong remains.
                                                                            game.Data.StringListObj(id).AddRowWithData(nextHex.x.ToString, nextHex.y.ToString, "1", backDir.ToString, fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                        End If
                                                                    ElseIf CInt(Val(game.Data.Designer)) >= 50 Then
                                                                        lisRunners(idx).reFocusCount += 1
                                                                        If lisRunners(idx).reFocusCount <= 3 Then
                                                                            refocusText = ""
                                                                            refocusText = "LogPts -" & CInt(lisRunners(idx).apUsed * 100 / (freeAP * 2)).ToString & "% for " & lisRunners(idx).apUsed.ToString & "AP"
                                                                            ' With freeAP 10, a runner that used 4 AP and
                                                                            ' carries 1000 points keeps 1000 - 200 = 800, and
                                                                            ' the first refocus leaves 600. Its AP count then
                                                                            ' starts again at 0, so later steps decay from 600.
                                                                            refocusPts = lisRunners(idx).lisPoints - CInt(lisRunners(idx).lisPoints * (lisRunners(idx).apUsed / (freeAP * 2)))
                                                                            lisRunners(idx).apUsed = 0
                                                                            If lisRunners(idx).reFocusCount = 1 Then
                                                                                refocusPts = CInt(refocusPts * 0.75)
                                                                                refocusText = "1st refocus. " & refocusText & " & -25%."
                                                                            End If
                                                                            If lisRunners(idx).reFocusCount = 2 Then
                                                                                refocusPts = CInt(refocusPts * 0.5)
                                                                                refocusText = "2nd refocus. " & refocusText & " & -50%."
                                                                            End If
                                                                            If lisRunners(idx).reFocusCount = 3 Then
                                                                                refocusPts = CInt(refocusPts * 0.25)
                                                                                refocusText = "3rd refocus. " & refocusText & " & -75%."
                                                                            End If
                                                                            lisRunners(idx).lisPoints = refocusPts
                                                                            refocusText = refocusText & " " & refocusPts.ToString & " LP refocussed."
                                                                            If id > -1 And pts > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                                If logTabDistributionStyle = 1 Then
                                                                                    fr = "[Trucks " & refocusText & "]"
                                                                                End If
                                                                                If logTabDistributionStyle = 2 Then
                                                                                    fr = "[Rail " & refocusText & "]"
                                                                                End If
                                                                                game.Data.StringListObj(id).AddRowWithData(nextHex.x.ToString, nextHex.y.ToString, "1", backDir.ToString, fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                            End If
                                                                        Else
                                                                            runnerEnds = True
                                                                            If id > -1 And pts > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                                If logTabDistributionStyle = 1 Then
                                                                                    fr = "[Truck Points end with 4th time meeting other Truck Asset]"
                                                                                End If
                                                                                If logTabDistributionStyle = 2 Then
                                                                                    fr = "[Rail Points end with 4th time meeting other Rail Asset]"
                                                                                End If
                                                                                game.Data.StringListObj(id).AddRowWithData(nextHex.x.ToString, nextHex.y.ToString, "1", backDir.ToString, fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If

                                                                If runnerEnds Then
                                                                    lisRunners(idx).awaitingSplit = False
                                                                Else
                                                                    'transfer to next cell
                                                                    lisRunners(idx).x = nextHex.x
                                                                    lisRunners(idx).y = nextHex.y
                                                                    lastOpenDir = -1
                                                                    openDirs = 0
                                                                    closedDirs = 0
                                                                    ' This counts the roads leading on, apart from the
                                                                    ' way back. closedDirs is never raised here.
                                                                    For dirNr = 0 To 5
                                                                        If dirNr <> backDir Then
                                                                            neighbourHex = game.HandyFunctionsObj.HexNeighbour(nextHex.x, nextHex.y, 0, dirNr + 1)
                                                                            If neighbourHex.onmap Then
                                                                                neighbourCost = game.HandyFunctionsObj.MoveApCostPreview2(nextHex.x, nextHex.y, game.Data.Turn, moveType, moveTypeExtra, nextHex.x, nextHex.y, 0, neighbourHex.x, neighbourHex.y, 0, True, False, False, False, False, False, False, False, False, 0, False, False, False, False, -1, 0, -1, 0, 0, -1, True, True, False, False, 0, 1.0F, 0, 0, -1)
                                                                                roadType = game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).RoadType(dirNr)
                                                                                If roadType > -1 Then
                                                                                    If game.Data.RoadTypeObj(roadType).MoveCostOverrule(moveType) >= 999 Then
                                                                                        neighbourCost.x = 9999
                                                                                    End If
                                                                                Else
                                                                                    neighbourCost.x = 9999
                                                                                End If
                                                                                ' A road counts as open when its step costs less
                                                                                ' than 999 for this move type. Missing roads and
                                                                                ' roads at 999 or more are given 9999.
                                                                                If neighbourCost.x < 999 Then
                                                                                    openDirs += 1
                                                                                    lastOpenDir = dirNr
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Next
                                                                    If pts > 0 Then
                                                                        ' With exactly one road on, the runner keeps going.
                                                                        ' With none or several, it waits at the hex with its
                                                                        ' back direction stored, and the split step sends
                                                                        ' out the branches. A runner left with no points
                                                                        ' stops.
                                                                        If openDirs = 1 And closedDirs = 0 Then
                                                                            lisRunners(idx).direction = lastOpenDir
                                                                            continueRunner = True
                                                                        ElseIf openDirs > 0 Or closedDirs > 0 Then
                                                                            lisRunners(idx).direction = backDir
                                                                            continueRunner = False
                                                                            lisRunners(idx).awaitingSplit = True
                                                                            If openDirs = 0 Then
                                                                                lisRunners(idx).direction = -1
                                                                            End If
                                                                        End If
                                                                    Else
                                                                        ' A runner with no points left neither moves on nor
                                                                        ' waits for a split.
                                                                        lisRunners(idx).awaitingSplit = False
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            lisRunners(idx).awaitingSplit = False
                                                        End If
                                                    End While
                                                End If
                                            Next

                                            'split the runners waiting at a junction
                                            For idx = firstActive To lastRunner
                                                ' The split loop covers the same index range as the
                                                ' move loop, so a runner that began waiting in this
                                                ' sweep is split at once.
                                                If lisRunners(idx).awaitingSplit Then
                                                    runnersActive = True
                                                    ' The waiting runner is retired here. Its branches
                                                    ' carry on, and it never moves again.
                                                    lisRunners(idx).awaitingSplit = False
                                                    lisRunners(idx).active = False
                                                    sorter = New SimpleList
                                                    For dirNr = 0 To 5
                                                        ' The direction a waiting runner holds is the one it
                                                        ' came from, so the split never sends it back. The
                                                        ' hub's -1 excludes nothing.
                                                        If dirNr <> lisRunners(idx).direction Then
                                                            splitHex = game.HandyFunctionsObj.HexNeighbour(lisRunners(idx).x, lisRunners(idx).y, 0, dirNr + 1)
                                                            If splitHex.onmap AndAlso logTabDistributionStyle = 2 And zonePass = 1 AndAlso game.EditObj.tempZoneTest(splitHex.x, splitHex.y) < 1 Then
                                                                splitHex.onmap = False
                                                            End If
                                                            If splitHex.onmap Then
                                                                splitCost = game.HandyFunctionsObj.MoveApCostPreview2(lisRunners(idx).x, lisRunners(idx).y, game.Data.Turn, moveType, moveTypeExtra, lisRunners(idx).x, lisRunners(idx).y, 0, splitHex.x, splitHex.y, 0, True, False, isPreview, False, False, False, False, False, False, 0, False, False, False, False, -1, 0, -1, 0, 0, -1, True, True, False, False, 0, 1.0F, 0, 0, -1)
                                                                roadType = game.Data.MapObj(0).HexObj(lisRunners(idx).x, lisRunners(idx).y).RoadType(dirNr)
                                                                If roadType > -1 Then
                                                                    If game.Data.RoadTypeObj(roadType).MoveCostOverrule(moveType) >= 999 Then
                                                                        splitCost.x = 9999
                                                                    End If
                                                                Else
                                                                    splitCost.x = 9999
                                                                End If
                                                                ' A branch is only considered if its first step
                                                                ' stays below twice freeAP, the same limit the move
                                                                ' step uses.
                                                                If lisRunners(idx).apUsed + splitCost.x < freeAP * 2 Then
                                                                    tmpA = 0
                                                                    tmpB = 0
                                                                    tmpC = 0
                                                                    tmpD = 0
                                                                    tmpE = 0
                                                                    tmpF = 0
                                                                    allowBranch = True
                                                                    ' The same ancestry checks as the move step, plus
                                                                    ' one more: a branch is refused if every ancestor is
                                                                    ' already recorded at the target hex.
                                                                    If Not IsNothing(runnerVisits(splitHex.x, splitHex.y)) Then
                                                                        For visitNr = 0 To runnerVisits(splitHex.x, splitHex.y).Counter
                                                                            tmpA = 0
                                                                            tmpC += 1
                                                                            For k = 0 To lisRunners(idx).originRunner.Counter
                                                                                If lisRunners(idx).originRunner.Id(k) = runnerVisits(splitHex.x, splitHex.y).Id(visitNr) Then
                                                                                    tmpA += 1
                                                                                End If
                                                                            Next
                                                                            If tmpA > 0 Then
                                                                                tmpB += 1
                                                                            End If
                                                                        Next
                                                                        For k = 0 To lisRunners(idx).originRunner.Counter
                                                                            tmpA = 0
                                                                            tmpE += 1
                                                                            For visitNr = 0 To runnerVisits(splitHex.x, splitHex.y).Counter
                                                                                If lisRunners(idx).originRunner.Id(k) = runnerVisits(splitHex.x, splitHex.y).Id(visitNr) Then
                                                                                    tmpA += 1
                                                                                End If
                                                                            Next
                                                                            If tmpA > 0 Then
                                                                                tmpD += 1
                                                                            End If
                                                                        Next
                                                                        If tmpB = lisRunners(idx).originRunner.Counter + 1 Then
                                                                            allowBranch = False
                                                                        End If
                                                                        If tmpD = tmpE Then
                                                                            allowBranch = False
                                                                        End If
                                                                        If tmpB = tmpC Then
                                                                            allowBranch = False
                                                                        End If
                                                                        ' Depth cap for new branches: more than 12 ids for
                                                                        ' AI regimes, more than 22 otherwise. It is skipped
                                                                        ' when both alternative settings hold.
                                                                        If Not altRailMoveCostBaseSetting Or Not altRailMoveCostBaseSettingDesigner Then
                                                                            If game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                                If lisRunners(idx).originRunner.Counter > 11 Then
                                                                                    allowBranch = False
                                                                                End If
                                                                            ElseIf lisRunners(idx).originRunner.Counter > 21 Then
                                                                                allowBranch = False
                                                                            End If
                                                                        End If
                                                                    End If
                                                                    If allowBranch Then
                                                                        ' All branches share weight 10000, so every allowed
                                                                        ' direction counts as equal. Data3 holds the step
                                                                        ' AP, Data4 the lane's pull and Data5 the lane
                                                                        ' percentage.
                                                                        sorter.Add(dirNr, 10000, 0, 0, splitCost.x, 0, 0, True, False)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next

                                                    ' Every branch has weight 10000, so after sorting
                                                    ' each still equals the first and every listed
                                                    ' direction counts as an equal branch.
                                                    sorter.ReverseSort()
                                                    calcPull = False
                                                    pullMode = 0
                                                    pullModeMax = 0
                                                    ' Pull splitting uses the same conditions as pull
                                                    ' routing and pull removal: Designer 42 or later, a
                                                    ' human regime and no minimumDataUsage.
                                                    If CInt(Val(game.Data.Designer)) >= 42 And Not game.Data.RegimeObj(game.Data.Turn).AI And Not game.Data.RegimeObj(game.Data.Turn).minimumDataUsage Then
                                                        calcPull = True
                                                        pullModeMax = 1
                                                    End If
                                                    pullPotential = 0
                                                    pullPtsUsed = 0
                                                    pullDirs = 0
                                                    equalBranches = 0
                                                    ' Only lanes with road pull above 0 add to
                                                    ' pullPotential and pullDirs. Data4 keeps each
                                                    ' lane's pull for the share formula.
                                                    If calcPull Then
                                                        For branchNr = 0 To sorter.Counter
                                                            If sorter.Weight(0) = sorter.Weight(branchNr) Then
                                                                equalBranches += 1
                                                                If roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr)) > 0 Then
                                                                    pullDirs += 1
                                                                    pullPotential += roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr))
                                                                    sorter.Data4(branchNr) = roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr))
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                    ' Pull mode runs only when at least two equal
                                                    ' branches exist and some of them carry pull. Pull
                                                    ' branches are then created first and take their
                                                    ' points out of pullPtsUsed. Push branches share
                                                    ' what is left.
                                                    If pullPotential < 1 Or equalBranches < 2 Then
                                                        pullModeMax = 0
                                                    End If

                                                    'pullMode 1 = pull points first, 0 = normal push
                                                    For pullMode = pullModeMax To 0 Step -1
                                                        ' In pull mode the lane level is read from layer 3.
                                                        ' lisTraffic is only ever filled in layers 0 to 2,
                                                        ' so layer 3 is always 0 and every pull branch
                                                        ' counts at 100%. Push mode uses layer 0 for trucks
                                                        ' and layer 1 for rail.
                                                        trafficLayer = logTabDistributionStyle - 1
                                                        If pullMode = 1 Then
                                                            trafficLayer = 3
                                                        End If
                                                        ' equalBranches and wayPctTotal are counted again in
                                                        ' each mode, after lanes at level 7 or higher have
                                                        ' been dropped.
                                                        equalBranches = 0
                                                        wayPctTotal = 0
                                                        ' This walks backwards so that RemoveNr does not
                                                        ' shift the entries still to be visited. Lanes at
                                                        ' level 7 or higher are dropped from the branch
                                                        ' list.
                                                        For branchNr = sorter.Counter To 0 Step -1
                                                            If sorter.Weight(0) = sorter.Weight(branchNr) Then
                                                                If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) < 7 Then
                                                                    equalBranches += 1
                                                                    If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) = 0 Then
                                                                        k = 100
                                                                    End If
                                                                    If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) = 1 Then
                                                                        k = 80
                                                                    End If
                                                                    If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) = 2 Then
                                                                        k = 60
                                                                    End If
                                                                    If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) = 3 Then
                                                                        k = 40
                                                                    End If
                                                                    If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) = 4 Then
                                                                        k = 20
                                                                    End If
                                                                    If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) = 5 Then
                                                                        k = 10
                                                                    End If
                                                                    If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) = 6 Then
                                                                        k = 5
                                                                    End If
                                                                    If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) = 7 Then
                                                                        k = 0
                                                                    End If
                                                                    ' Lanes at levels 0 and 2 give 100 and 60, so
                                                                    ' wayPctTotal is 160.
                                                                    wayPctTotal += k
                                                                    sorter.Data5(branchNr) = k
                                                                Else
                                                                    sorter.RemoveNr(branchNr)
                                                                End If
                                                            End If
                                                        Next
                                                        ' If only one branch is counted and its lane is
                                                        ' slowed, a second listed branch takes the rest of
                                                        ' the percentage. At k 60 it gets 40.
                                                        If k < 100 And equalBranches = 1 And sorter.Counter > 0 AndAlso sorter.Weight(1) > 0 Then
                                                            sorter.Weight(1) = sorter.Weight(0)
                                                            branchNr = 1
                                                            equalBranches += 1
                                                            If lisTraffic(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr), trafficLayer) < 7 Then
                                                                wayPctTotal += k
                                                                k = 100 - k
                                                                sorter.Data5(branchNr) = k
                                                            End If
                                                        End If
                                                        ' With no usable branch nothing is created, and the
                                                        ' waiting runner's points end here.
                                                        If equalBranches > 0 Then
                                                            ' After sorting on lane percentage, the
                                                            ' second-to-last entry's percentage becomes the
                                                            ' branch count step. A single entry uses its own.
                                                            sorter.SortOnData5()
                                                            branchIncrease = 0
                                                            If sorter.Counter > 0 Then
                                                                branchIncrease = sorter.Data5(sorter.Counter - 1)
                                                            Else
                                                                branchIncrease = sorter.Data5(sorter.Counter)
                                                            End If
                                                            ' Each mode creates one runner per equal branch, so
                                                            ' in pull mode a lane can get both a pull runner and
                                                            ' a push runner. A pull runner on a lane without
                                                            ' pull gets 0 points.
                                                            For branchNr = 0 To equalBranches - 1
                                                                lastRunner += 1
                                                                ' Runner slots are only appended. The array grows by
                                                                ' 5000 whenever fewer than 10 free slots remain.
                                                                If lastRunner > lisRunners.GetUpperBound(0) - 10 Then
                                                                    ReDim Preserve lisRunners(lastRunner + 5000)
                                                                End If
                                                                lisRunners(lastRunner).splitJustDone = False
                                                                pullUsed = 0
                                                                ' pullAvailable is the lane's pull before this
                                                                ' branch takes any, kept for the log.
                                                                pullAvailable = sorter.Data4(branchNr)
                                                                If pullMode = 0 Then
                                                                    If altRailMoveCostBaseSetting Then
                                                                        ' With the alternative setting, each branch gets the
                                                                        ' remaining points scaled by its lane percentage
                                                                        ' over the average lane percentage. Two clear lanes
                                                                        ' both carry the full 1000, so points are not
                                                                        ' divided between them.
                                                                        pts = CInt(Math.Floor(Math.Max(0, lisRunners(idx).lisPoints - pullPtsUsed) * (sorter.Data5(branchNr) / (wayPctTotal / Math.Max(1, equalBranches)))))
                                                                    Else
                                                                        ' Push share: the points left after the pull
                                                                        ' branches are split in proportion to lane
                                                                        ' percentage. With 1000 points and lanes at 100 and
                                                                        ' 60, the total is 160, so the branches get 625 and
                                                                        ' 375.
                                                                        pts = CInt(Math.Floor(Math.Max(0, lisRunners(idx).lisPoints - pullPtsUsed) * (sorter.Data5(branchNr) / wayPctTotal)))
                                                                    End If
                                                                ElseIf pullMode = 1 Then
                                                                    If altRailMoveCostBaseSetting Then
                                                                        pts = lisRunners(idx).lisPoints
                                                                    Else
                                                                        ' Pull share without the alternative setting: the
                                                                        ' runner's points are split by each lane's pull over
                                                                        ' the pull on all equal lanes. With the setting,
                                                                        ' each pull branch starts from the full points and
                                                                        ' is then capped by its lane's pull.
                                                                        pts = CInt(Math.Floor(lisRunners(idx).lisPoints * (sorter.Data4(branchNr) / pullPotential)))
                                                                    End If
                                                                    ' Without the alternative setting, 1000 points over
                                                                    ' lanes with pull 300 and 100 give shares of 750 and
                                                                    ' 250. With no AP loss these are capped at 300 and
                                                                    ' 100, pullPtsUsed reaches 400, and two clear push
                                                                    ' lanes then get 300 each.
                                                                    If pts > 0 Then
                                                                        tmpA = pts
                                                                        tmpC = pts
                                                                        apFactor = 1.0F
                                                                        ' Same linear loss as the move step, applied ahead
                                                                        ' of time to the cost of the branch's first step.
                                                                        ' tmpA rounds down and tmpC rounds up, and both are
                                                                        ' capped by the pull left on the lane.
                                                                        If lisRunners(idx).apUsed + sorter.Data3(branchNr) > freeAP Then
                                                                            ' With freeAP 10, apUsed 12 and a first step of 3
                                                                            ' AP, the total is 15, so apFactor is (10 - 5) / 10
                                                                            ' = 0.5.
                                                                            apFactor = CSng((freeAP - (lisRunners(idx).apUsed + sorter.Data3(branchNr) - freeAP)) / freeAP)
                                                                            tmpC = CInt(Math.Ceiling(tmpA * apFactor))
                                                                            tmpA = CInt(Math.Floor(tmpA * apFactor))
                                                                        End If
                                                                        If tmpA > roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr)) Then
                                                                            tmpA = roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr))
                                                                        End If
                                                                        If tmpC > roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr)) Then
                                                                            tmpC = roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr))
                                                                        End If
                                                                        tmpD = 0
                                                                        ' Without AP loss, or when apFactor is not between 0
                                                                        ' and 1, the branch uses exactly the capped pull as
                                                                        ' source points.
                                                                        If apFactor > 0.0F And apFactor < 1.0F Then
                                                                            ' This works out how many source points the pull
                                                                            ' branch takes so that its capped pull still arrives
                                                                            ' after the AP loss. Take 1000 points, 300 pull on
                                                                            ' the lane and an apFactor of 0.5. tmpA is 500
                                                                            ' capped to 300, tmpC is 300, and tmpB is min(1000,
                                                                            ' 600) = 600. The branch leaves with 600, and if the
                                                                            ' next step costs the same AP, 300 arrive.
                                                                            tmpB = Math.Min(pts, CInt(Math.Ceiling(tmpC * 1 / apFactor)))
                                                                            pullPtsUsed += tmpB
                                                                            tmpD = tmpB
                                                                        Else
                                                                            pullPtsUsed += tmpA
                                                                            tmpD = tmpA
                                                                        End If
                                                                        pullUsed = tmpA
                                                                        ' The branch already took its share of roadPull
                                                                        ' here. Its first move step therefore does not
                                                                        ' remove pull again.
                                                                        lisRunners(lastRunner).splitJustDone = True
                                                                        ' Lowering roadPull here means later branches of
                                                                        ' this split, and later runners passing the lane,
                                                                        ' see only the pull that is left.
                                                                        roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr)) -= tmpA
                                                                        If 0 > roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr)) Then
                                                                            roadPull(lisRunners(idx).x, lisRunners(idx).y, sorter.Id(branchNr)) = 0
                                                                        End If
                                                                        ' The branch leaves with no more source points than
                                                                        ' it counted as used, so the push branches share
                                                                        ' exactly what remains.
                                                                        If pts > tmpD Then
                                                                            pts = tmpD
                                                                        End If
                                                                    End If
                                                                End If
                                                                ' A split that yields only one real branch does not
                                                                ' raise branchCount.
                                                                If pullMode = 1 And pullDirs <= 1 And branchIncrease > 0 Then
                                                                    branchIncrease = 0
                                                                ElseIf pullMode = 0 And equalBranches <= 1 And branchIncrease > 0 Then
                                                                    branchIncrease = 0
                                                                End If
                                                                ' The first split at the hub always counts 100. The
                                                                ' br= figure in the log shows (branchCount - 100) /
                                                                ' 100, so branches straight off the hub read 0.
                                                                If firstSplit Then
                                                                    firstSplit = False
                                                                    branchIncrease = 100
                                                                End If
                                                                ' A branch's lisPoints are a share of its parent's
                                                                ' undecayed points, and its inherited apUsed decays
                                                                ' every later step. With a parent at 14 AP of freeAP
                                                                ' 10 splitting 1000 points into two clear lanes,
                                                                ' each branch gets 500, and a step bringing it to 15
                                                                ' AP delivers 250.
                                                                lisRunners(lastRunner).lisPoints = pts
                                                                lisRunners(lastRunner).x = lisRunners(idx).x
                                                                lisRunners(lastRunner).y = lisRunners(idx).y
                                                                lisRunners(lastRunner).apUsed = lisRunners(idx).apUsed
                                                                lisRunners(lastRunner).reFocusCount = lisRunners(idx).reFocusCount
                                                                ' branchCount grows by branchIncrease at every
                                                                ' split. The hub's first split adds 100.
                                                                lisRunners(lastRunner).branchCount = lisRunners(idx).branchCount + branchIncrease
                                                                lisRunners(lastRunner).extensionAllowed = lisRunners(idx).extensionAllowed
                                                                lisRunners(lastRunner).extensionUsed = lisRunners(idx).extensionUsed
                                                                lisRunners(lastRunner).active = True
                                                                If pullMode = 1 Then
                                                                    lisRunners(lastRunner).isPull = True
                                                                Else
                                                                    lisRunners(lastRunner).isPull = False
                                                                End If
                                                                lisRunners(lastRunner).awaitingSplit = False
                                                                lisRunners(lastRunner).direction = sorter.Id(branchNr)
                                                                lisRunners(lastRunner).originRunner = New SimpleList
                                                                ' A new branch carries its parent's ancestry plus
                                                                ' its own index. The visit checks compare these
                                                                ' lists.
                                                                lisRunners(lastRunner).originRunner.AddWeightBlind(lisRunners(idx).originRunner)
                                                                ' The child's own index is appended, so runners
                                                                ' split from it later carry it too.
                                                                lisRunners(lastRunner).originRunner.AddBlind(lastRunner, 1)

                                                                'branching costs extra AP
                                                                If (Not altRailMoveCostBaseSetting Or Not altRailMoveCostBaseSettingDesigner) AndAlso (lisRunners(lastRunner).branchCount > 500 And Not game.Data.RegimeObj(game.Data.Turn).AI) Then
                                                                    tmpA = lisRunners(lastRunner).branchCount - 500
                                                                    tmpA = CInt(Math.Ceiling(tmpA / 100))
                                                                    tmpA = tmpA * tmpA * 10
                                                                    If tmpA > 999 Then
                                                                        tmpA = 999
                                                                    End If
                                                                    tmpB = lisRunners(lastRunner).extensionAllowed - lisRunners(lastRunner).extensionUsed
                                                                    If tmpB >= tmpA Then
                                                                        lisRunners(lastRunner).extensionUsed += tmpA
                                                                    Else
                                                                        tmpA -= tmpB
                                                                        lisRunners(lastRunner).extensionUsed = lisRunners(lastRunner).extensionAllowed
                                                                        lisRunners(lastRunner).apUsed += tmpA
                                                                    End If
                                                                    ' Only the first branch of a split logs the cost,
                                                                    ' and only when the split has more than one branch.
                                                                    If branchNr = 0 AndAlso id > -1 And equalBranches > 1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                        branchLevel = Math.Round(Math.Max(0, lisRunners(lastRunner).branchCount - 100) / 100, 2)
                                                                        fr = branchLevel.ToString & "th branching causes +" & tmpA.ToString & " AP cost."
                                                                        game.Data.StringListObj(id).AddRowWithData(lisRunners(lastRunner).x.ToString, lisRunners(lastRunner).y.ToString, "3", "6", fr, hqX.ToString, hqY.ToString, logTabDistributionStyle.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                    End If
                                                                End If

                                                                ' The pull row reports pullUsed, the lane pull the
                                                                ' branch took, not the points it carries.
                                                                If pullMode = 1 AndAlso id > -1 And equalBranches > 1 And Not game.Data.RegimeObj(game.Data.Turn).AI AndAlso lisRunners(lastRunner).lisPoints > 0 Then
                                                                    pts = pullUsed
                                                                    fr = "Pull (" & pullAvailable.ToString & ") Prioritized " & pts.ToString & " " & moveTypeName & " points"
                                                                    fr &= " to "
                                                                    If sorter.Id(branchNr) = 0 Then
                                                                        fr &= "North."
                                                                    End If
                                                                    If sorter.Id(branchNr) = 1 Then
                                                                        fr &= "North-East."
                                                                    End If
                                                                    If sorter.Id(branchNr) = 2 Then
                                                                        fr &= "South-East."
                                                                    End If
                                                                    If sorter.Id(branchNr) = 3 Then
                                                                        fr &= "South."
                                                                    End If
                                                                    If sorter.Id(branchNr) = 4 Then
                                                                        fr &= "South-West."
                                                                    End If
                                                                    If sorter.Id(branchNr) = 5 Then
                                                                        fr &= "North-West."
                                                                    End If
                                                                    game.Data.StringListObj(id).AddRowWithData(lisRunners(idx).x.ToString, lisRunners(idx).y.ToString, "3", sorter.Id(branchNr).ToString, fr, "-1", "-1", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                End If
                                            Next

                                            'find lowest runner still in use
                                            pts = 9999999
                                            ' Runners are only appended, so finished runners
                                            ' below the lowest one still in use are skipped from
                                            ' now on. If none is in use, firstActive moves past
                                            ' lastRunner.
                                            For idx = firstActive To lastRunner
                                                ' A runner still counts as in use while it is active
                                                ' or waiting for a split.
                                                If (lisRunners(idx).active Or lisRunners(idx).awaitingSplit) And pts > idx Then
                                                    pts = idx
                                                End If
                                            Next
                                            firstActive = pts
                                        End While
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' The hex of every location holding one of the regime's assets shows at least 1 point,
        ' even if no flow reached it.
        For rowNr = 0 To game.Data.StringListObj(stringListID2).Length
            assetRegimeId = CInt(Val(game.Data.StringListObj(stringListID2).Data(rowNr, 8)))
            If assetRegimeId = game.Data.RegimeObj(game.Data.Turn).id Then
                assetLocId = CInt(Val(game.Data.StringListObj(stringListID2).Data(rowNr, 6)))
                If assetLocId > 0 Then
                    locNr = game.HandyFunctionsObj.GetLocationByID(assetLocId)
                    If locNr > -1 Then
                        X = game.Data.LocObj(locNr).X
                        Y = game.Data.LocObj(locNr).Y
                        ' A hex with points above 0 keeps its value.
                        If game.Data.MapObj(0).HexObj(X, Y).LISpoints(6) <= 0 Then
                            game.Data.MapObj(0).HexObj(X, Y).LISpoints(6) = 1
                        End If
                    End If
                End If
            End If
        Next

        ' Air bridges are only added on real turn runs.
        If game.EventRelatedObj.Helper_AirEnabled() AndAlso Not isPreview And Not isCalibrationCall Then
            LIS_AddAirBridges(isPreview)
        End If

        ' Naval links are added on full runs and on single-asset runs with an extension.
        If game.EventRelatedObj.Helper_NavyEnabled() AndAlso Not isCalibrationCall And (onlyForAssetID < 1 Or logExtensionRange > 0) Then
            LIS_AddNaval(isPreview)
        End If

        If Not isCalibrationCall Then
            ' Taken after air and naval links, so the total includes them.
            For X = 0 To game.Data.MapObj(0).MapWidth
                For Y = 0 To game.Data.MapObj(0).MapHeight
                    For idx = 0 To 8
                        ' All nine slots are copied, so the per-direction values and the total in
                        ' slot 6 go into the history together.
                        game.Data.MapObj(0).HexObj(X, Y).LIStotalHistory(idx) = game.Data.MapObj(0).HexObj(X, Y).LISpoints(idx)
                    Next
                Next
            Next
        End If
        If Not isCalibrationCall Then
            If isPreview Then
                For X = 0 To game.Data.MapObj(0).MapWidth
                    For Y = 0 To game.Data.MapObj(0).MapHeight
                        For idx = 0 To 8
                            ' For a single asset with an extension, the layer is the
                            ' difference to tempPreviewLIS, which the last preview without an
                            ' asset id wrote. Negative differences are stored as 0. Without an
                            ' extension the layer is this run's points as they stand, since
                            ' only the asset's hex was seeded.
                            If onlyForAssetID > 0 Then
                                'preview
                                If logExtensionRange > 0 Then
                                    ' With 500 points at a hex in the full preview and 300 in this
                                    ' run, the asset layer shows 200.
                                    game.Data.MapObj(0).HexObj(X, Y).tempPreviewAssetLIS(idx) = game.Data.MapObj(0).HexObj(X, Y).tempPreviewLIS(idx) - game.Data.MapObj(0).HexObj(X, Y).LISpoints(idx)
                                    If game.Data.MapObj(0).HexObj(X, Y).tempPreviewAssetLIS(idx) < 0 Then
                                        game.Data.MapObj(0).HexObj(X, Y).tempPreviewAssetLIS(idx) = 0
                                    End If
                                Else
                                    game.Data.MapObj(0).HexObj(X, Y).tempPreviewAssetLIS(idx) = game.Data.MapObj(0).HexObj(X, Y).LISpoints(idx)
                                End If
                            Else
                                'preview
                                game.Data.MapObj(0).HexObj(X, Y).tempPreviewLIS(idx) = game.Data.MapObj(0).HexObj(X, Y).LISpoints(idx)
                                game.Data.MapObj(0).HexObj(X, Y).tempPreviewPull(idx) = game.Data.MapObj(0).HexObj(X, Y).LISpull(idx)
                            End If
                            ' Puts back the hex values kept before the preview.
                            game.Data.MapObj(0).HexObj(X, Y).LIShistory(idx) = cacheLIShistory(X, Y, idx)
                            game.Data.MapObj(0).HexObj(X, Y).LISpoints(idx) = cacheLISpoints(X, Y, idx)
                            game.Data.MapObj(0).HexObj(X, Y).LIStotalHistory(idx) = cacheLIStotalHistory(X, Y, idx)
                            game.Data.MapObj(0).HexObj(X, Y).LISorganic(idx) = cacheLISorganic(X, Y, idx)
                            game.Data.MapObj(0).HexObj(X, Y).LISorganicPercentage(idx) = cacheLISorganicPercentage(X, Y, idx)
                            game.Data.MapObj(0).HexObj(X, Y).LISpull(idx) = cacheLISpull(X, Y, idx)
                        Next
                    Next
                Next
                ' The caches are shrunk once the preview is done.
                ReDim tempLISwithoutLogExt(1, 1, 1)
                ' Shrinking to one element per dimension keeps the fields allocated while dropping
                ' the map-sized data.
                ReDim cacheLIShistory(1, 1, 1)
                ReDim cacheLISpoints(1, 1, 1)
                ReDim cacheLIStotalHistory(1, 1, 1)
                ReDim cacheLISorganic(1, 1, 1)
                ReDim cacheLISorganicPercentage(1, 1, 1)
                ReDim cacheLISpull(1, 1, 1)
            End If
        End If
        If isPreview And Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.InTurn Then
            game.EventRelatedObj.ExecSuperImposeMessage("", "", 0, 0, "")
        End If

        ' Writes back the temp buffers saved at the start.
        For X = 0 To game.Data.MapObj(0).MapWidth
            For Y = 0 To game.Data.MapObj(0).MapHeight
                ' This runs on every non-calibration call, so callers find TempValue, TempCameFrom
                ' and TempValueSpecial as they were before the call.
                game.EditObj.TempValue(0).Value(X, Y) = CInt(HexTemp(X, Y))
                game.EditObj.TempCameFrom(0).Value(X, Y) = HexCameFrom(X, Y)
                game.EditObj.TempValueSpecial(0).Value(X, Y) = CInt(HexEmptySpecial(X, Y))
            Next
        Next

        ' cacheMidSet is reset after a real turn run that used SEuseMidcore.
        If Not isCalibrationCall And Not isPreview And SEuseMidcore Then
            cacheMidSet = False
        End If
    End Sub
End Class
