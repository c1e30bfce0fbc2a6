' Works out the logistics points each active naval transport contract of the current regime
' delivers this round, and spreads them over the sea hexes between the contract's two ports. One
' method makes three passes over the transport table. The first clears the regime's result
' columns. The second cuts each contract's raw points by the port-point capacity of its source and
' target hexes. The third repeats that cut against the other contracts' already-cut points,
' applies a ship shortage factor, writes the result and its explanation into the table, and walks
' a sea path adding the points to hexes; the write-back then turns the points into used-ship
' counts.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Public Class ProcessingClass


    ''' <summary>
    ''' Acts for the regime whose turn it is. With preview True it evaluates the contracts of the
    ''' next round and leaves the transport table, the navy message list and the usedShips values
    ''' untouched. The sea path walk near the end is not gated by preview, so hex LISpoints still
    ''' receive points in both modes.
    ''' </summary>
    Sub LIS_AddNaval(ByVal preview As Boolean)

        'preview is for showing only

        Dim vRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim lisStringlist = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))


        'Find all Generating LogPoints Hexes
        Dim ckPort As Integer
        Dim generateLogPtsHex As SimpleList
        ' Keyed by contract ID. It holds the port-limited points of each own active contract,
        ' filled in the second pass. The third pass derives the ship shortage factor from it, and
        ' the final write-back turns it into usedShips.
        Dim generateLogPtsWeight As SimpleList

        ' Keyed by row index of the transport table, not by contract ID. It holds each row's
        ' points after the second pass's port cut. The third pass reads these as the traffic that
        ' other rows put on a shared port.
        Dim tradeCont As SimpleList
        ' Explanation texts, each tagged in Data1 with the row index it belongs to; the third pass
        ' joins one row's texts into column 12.
        Dim tradeContMsg As SimpleStringList

        Dim nnn As Integer

        Dim copyRound As Integer


        Dim lcontID As Integer
        Dim ckRegime As Integer
        Dim lsourX As Integer
        Dim lsourY As Integer
        Dim lsourSID As Integer
        Dim ltargX As Integer
        Dim ltargY As Integer
        Dim lstartRound As Integer
        Dim lendRound As Integer
        Dim logPts As Integer
        Dim newlogpts As Integer

        Dim lisID As Integer

        Dim count As Integer

        Dim cx As Coordinate

        Dim cc As Coordinate


        Dim n As Integer
        Dim m As Integer

        Dim rn As Integer
        Dim rm As Integer

        Dim aPort As Integer
        Dim bPort As Integer

        Dim nn As Integer

        ' Ratio of kept to requested points at the source end, and after the Math.Min the ratio of
        ' the tighter end.
        Dim checkLimitationMsgYN1 As Single

        Dim checkLimitationMsgYN2 As Single

        Dim maxLoops As Integer
        Dim maxLoops2 As Integer
        Dim tCount As Integer


        ' Percentage cut quoted in the messages, derived from whichever ratio is below 1.
        Dim minusValue As Integer

        Dim regimeNr As Integer

        Dim toID As Integer
        Dim fromID As Integer

        ' oldWeight and oldWeight2 first hold the demand on the source and target port, then what
        ' is kept after the cut; compWeight and compWeight2 keep the uncut demand for the ratio.
        Dim oldWeight As Integer
        Dim oldWeight2 As Integer
        Dim compWeight As Integer
        Dim compWeight2 As Integer

        Dim bonusPortPtsFrom As Integer
        Dim bonusPortPtsTo As Integer

        Dim bonusUsedFrom As Integer
        Dim bonusUsedTo As Integer

        Dim aHex As AIMatrix
        Dim seaHex As AIMatrix

        Dim xl As String

        ' Ship shortage factor, never above 1, applied after the port cut.
        Dim reduction2 As Single

        Dim portPtsLibVarID As Integer
        Dim portPtsHexValue As Integer

        ' Per hex, points through each of the six sides (indexes 0 to 5) plus points at the hex
        ' itself (index 6), mirroring what is added to LISpoints.
        Dim directionLogPts(,,) As Integer

        Dim lisStringlist2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim calculatedTradeStringlist = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        ' Per-contract ship data read and written by column name: ships and shipsInBattle feed the
        ' shortage factor, and usedShips is written at the end.
        Dim navalStringlist = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
        ' Kept as a string and converted back with CInt at each use; rows added to this list carry
        ' contract ID, round, 1000 plus regime ID, then the message text.
        Dim calculatedNavyStringlist = CStr(game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Navy", 559, 0, 0)))
        Dim limitationStringlist = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 558, 0, 0))
        Dim navalGrp = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 549, 0, 0))


        Dim SupplyIds As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))

        Dim cargoVariablesID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))

        ' Transport table, one row per contract. Columns: 0 contract ID, 1 regime ID, 2 kind (only
        ' 2 is handled), 3 and 8 source x and y, 4 and 9 target x and y, 6 and 7 first and last
        ' active round, 10 raw log points, 11 resulting points and 12 explanation, the last two
        ' written here.
        Dim transportIds = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Navy", 555, 0, 0))

        Dim navyMTHStringlist = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Navy", 559, 0, 0))

        ' Column 1 of the row for a hex's landscape type gives the bonus that softens the
        ' over-capacity cut in a port hex.
        Dim landscapeTypesID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 371, 0, 0))

        Dim unitTypeVariablesID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))


        Dim val1 As Integer = Val(game.Data.StringListObj(unitTypeVariablesID).GetData(0, vRegimeID, 1))

        ' Nothing is done when the entry looked up by the regime ID has a value above 1 in column
        ' 1, or when the regime is asleep.
        If val1 > 1 Or game.Data.RegimeObj(game.Data.Turn).Sleep Then
            Exit Sub
        End If


        If preview = False Then


            ' Outside preview the MTH processing runs before any contract row is read.
            game.EventRelatedObj.MTH_Process()

        End If

        lisID = game.Data.FindLibVar("Zones", "SE_Data")

        ' Holds the real round so it can be restored after preview's temporary advance.
        copyRound = game.Data.Round

        If preview = True Then
            ' Preview looks one round ahead, so contracts starting next round count and contracts
            ' whose last round is this one drop out.
            game.Data.Round = game.Data.Round + 1
        End If

        If game.Data.Turn = 2 Then
            minusValue = minusValue
        End If


        ' Hex library variable with a hex's port points, the capacity up to which demand passes
        ' uncut.
        portPtsLibVarID = game.Data.FindLibVar("portPoints", "SE_Data")

        generateLogPtsHex = New SimpleList
        generateLogPtsWeight = New SimpleList
        tradeCont = New SimpleList
        tradeContMsg = New SimpleStringList


        'Check if MTH Data Table has at least 12 Cols
        If game.Data.StringListObj(transportIds).Width < 12 Then
            ' Columns 11 and 12 are written by this method, so they must exist before the first
            ' pass clears them.
            game.Data.StringListObj(transportIds).AddCol(10, "New Col")
            game.Data.StringListObj(transportIds).AddCol(11, "New Col")
            game.Data.StringListObj(transportIds).AddCol(12, "New Col")
        End If


        ' First pass. Outside preview it clears columns 11 and 12 of every own row, so rows
        ' skipped later end with empty results. Like the other table loops it runs 0 To Length
        ' inclusive, treating Length as the last row index.
        For count = 0 To game.Data.StringListObj(transportIds).Length
            lcontID = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 0)))
            ckRegime = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 1)))

            If ckRegime = vRegimeID Then
                ckPort = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 2)))

                If preview = False Then
                    game.Data.StringListObj(transportIds).Data(count, 11) = ""
                    game.Data.StringListObj(transportIds).Data(count, 12) = ""
                End If

                If ckPort = 2 Then

                    lsourX = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 3)))
                    ltargX = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 4)))
                    lsourSID = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 5)))

                    lstartRound = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 6)))
                    lendRound = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 7)))

                    lsourY = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 8)))
                    ltargY = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 9)))


                    logPts = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 10)))


                    If lstartRound <= game.Data.Round And lendRound >= game.Data.Round Then
                        If game.Data.MapObj(0).HexObj(lsourX, lsourY).Regime = game.Data.Turn Then
                            generateLogPtsHex.AddWeight(lcontID, logPts, 0, 0, 0, 0, 0, True, False, False)

                        End If
                    End If


                End If


            End If


        Next

        ' Second pass. It handles own kind-2 rows that are active this round and whose source hex
        ' the current regime holds. Each such row's raw points are limited by port capacity at
        ' both ends, counting every own active contract through the same port.
        For count = 0 To game.Data.StringListObj(transportIds).Length
            lcontID = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 0)))
            ckRegime = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 1)))
            ckPort = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 2)))


            regimeNr = game.HandyFunctionsObj.GetRegimeByID(ckRegime)


            ' Rows are handled only when their regime ID maps to a regime number above 1.
            If regimeNr > 1 Then

                If ckPort = 2 And ckRegime = vRegimeID Then

                    lsourX = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 3)))
                    ltargX = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 4)))
                    lsourSID = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 5)))

                    lstartRound = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 6)))
                    lendRound = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 7)))

                    lsourY = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 8)))
                    ltargY = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 9)))


                    logPts = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 10)))

                    If game.Data.MapObj(0).HexObj(lsourX, lsourY).Regime = game.Data.Turn Then
                        If lstartRound <= game.Data.Round And lendRound >= game.Data.Round Then


                            If game.Data.Turn = 2 Then
                                nn = nn
                            End If

                            ' source/target

                            fromID = lsourX
                            toID = ltargX
                            aPort = lsourY
                            bPort = ltargY
                            newlogpts = logPts

                            ' source/target and logpts
                            oldWeight = 0
                            oldWeight2 = 0


                            ' Sums raw points (column 10) of all own active kind-2 rows, this one
                            ' included, that start at the same source hex into oldWeight and that
                            ' end at the same target hex into oldWeight2. A row counts only by its
                            ' matching end: a contract whose target is this row's source is not
                            ' added to the source demand.
                            For nnn = 0 To game.Data.StringListObj(transportIds).Length

                                If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 6))) <= game.Data.Round And CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 7))) >= game.Data.Round Then

                                    If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 1))) = vRegimeID Then

                                        If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 2))) = 2 Then

                                            If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 3))) = fromID AndAlso CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 8))) = aPort Then
                                                oldWeight = oldWeight + CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 10)))
                                            End If

                                            If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 4))) = toID AndAlso CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 9))) = bPort Then

                                                oldWeight2 = oldWeight2 + CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 10)))

                                            End If

                                        End If

                                    End If

                                End If


                            Next nnn

                            ' compWeight keeps the uncut demand so the cut can be expressed as a
                            ' ratio below.
                            compWeight = oldWeight

                            ' The source hex is known here to be held by the current regime, so
                            ' its port points are used as they are; the target's are checked
                            ' below.
                            bonusPortPtsFrom = game.Data.MapObj(0).HexObj(fromID, aPort).GetHexLibVarValue(portPtsLibVarID)

                            xl = "Hex " + fromID.ToString + "," + aPort.ToString + " had " + bonusPortPtsFrom.ToString + " Port Points and requests for " + oldWeight.ToString + " Logistical Points of usage."


                            ' Tagged with the row index so the third pass can attach it to this
                            ' row's explanation in column 12.
                            tradeContMsg.Add(xl, 0, count, 0, 0, 0, 0, False, False)


                            ' Demand above port points is cut in two steps. Example: 1000 port
                            ' points, demand 2000, landscape bonus 100. The excess of 1000 becomes
                            ' 1000*100/200 = 500, giving 1500. The remaining excess of 500 is then
                            ' quartered to 125, giving 1125. Demand at or below port points is
                            ' kept whole.
                            If oldWeight > bonusPortPtsFrom Then
                                bonusUsedFrom = Val(game.Data.StringListObj(landscapeTypesID).GetData(0, game.Data.MapObj(0).HexObj(fromID, aPort).LandscapeType, 1))

                                If bonusUsedFrom > 0 Then
                                    ' The quotient is a Double and is rounded to the Integer on
                                    ' assignment, as Option Strict Off allows.
                                    oldWeight = bonusPortPtsFrom + ((oldWeight - bonusPortPtsFrom) * 100) / (bonusUsedFrom + 100)
                                End If

                                If oldWeight > bonusPortPtsFrom Then
                                    oldWeight = bonusPortPtsFrom + (oldWeight - bonusPortPtsFrom) * 0.25

                                End If

                            End If


                            compWeight2 = oldWeight2

                            bonusPortPtsTo = game.Data.MapObj(0).HexObj(toID, bPort).GetHexLibVarValue(portPtsLibVarID)

                            ' Target port points count only when the current regime holds that
                            ' hex; otherwise all of the target demand is treated as over capacity
                            ' and cut.
                            If game.Data.MapObj(0).HexObj(toID, bPort).Regime <> game.Data.Turn Then
                                bonusPortPtsTo = 0
                            End If


                            xl = "Hex " + toID.ToString + "," + bPort.ToString + " had " + bonusPortPtsTo.ToString + " Port Points and requests for " + oldWeight2.ToString + " Logistical Points of usage."


                            tradeContMsg.Add(xl, 0, count, 0, 0, 0, 0, False, False)


                            If oldWeight2 > bonusPortPtsTo Then
                                bonusUsedTo = Val(game.Data.StringListObj(landscapeTypesID).GetData(0, game.Data.MapObj(0).HexObj(toID, bPort).LandscapeType, 1))

                                If bonusUsedTo > 0 Then
                                    oldWeight2 = bonusPortPtsTo + ((oldWeight2 - bonusPortPtsTo) * 100) / (bonusUsedTo + 100)
                                End If

                                If oldWeight2 > bonusPortPtsTo Then
                                    oldWeight2 = bonusPortPtsTo + (oldWeight2 - bonusPortPtsTo) * 0.25

                                End If

                            End If


                            ' Each end gives kept over requested, and a zero demand leaves the
                            ' ratio at 1 instead of dividing by zero. In the example above the
                            ' source gives 1125/2000 = 0.5625.
                            checkLimitationMsgYN1 = 1.0
                            If compWeight > 0 Then

                                checkLimitationMsgYN1 = oldWeight / compWeight

                            End If

                            checkLimitationMsgYN2 = 1.0
                            If compWeight2 > 0 Then

                                checkLimitationMsgYN2 = oldWeight2 / compWeight2

                            End If


                            ' The tighter end decides. With source 0.5625 and target 0.8, a row
                            ' with 800 raw points keeps CInt(800*0.5625) = 450.
                            checkLimitationMsgYN1 = Math.Min(checkLimitationMsgYN1, checkLimitationMsgYN2)

                            If checkLimitationMsgYN1 < 1 Then
                                minusValue = CInt(100 * (1 - checkLimitationMsgYN1))
                                newlogpts = CInt(newlogpts * checkLimitationMsgYN1)

                            End If

                            If lstartRound <= game.Data.Round And lendRound >= game.Data.Round Then


                                If game.Data.RegimeObj(regimeNr).AI Then
                                    logPts = CInt(logPts / 2)
                                End If

                                ' The cut points go to tradeCont under the row index and to
                                ' generateLogPtsWeight under the contract ID. The latter is what
                                ' the ship factor and usedShips are computed from.
                                tradeCont.AddWeight(count, newlogpts, 0, 0, 0, 0, 0, True, False, False)

                                generateLogPtsWeight.AddWeight(lcontID, newlogpts, 0, 0, 0, 0, 0, True, False, False)

                            End If

                        End If
                    End If


                End If


            End If


        Next

        ' Sized from the map so every hex has seven slots; rebuilt on each call, so it reflects
        ' only this call's paths.
        ReDim directionLogPts(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 6)

        If game.Data.Turn = 2 Then
            minusValue = minusValue
        End If

        ' Third pass, over own rows. It computes the ship factor, drops rows whose source hex was
        ' lost, recomputes the port cut using the other rows' second-pass points, writes the
        ' result and walks the sea path.
        For count = 0 To game.Data.StringListObj(transportIds).Length
            lcontID = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 0)))
            ckRegime = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 1)))

            If ckRegime = vRegimeID Then
                ckPort = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 2)))

                maxLoops = CInt(game.Data.StringListObj(navalStringlist).GetData2(0, lcontID, 1, "ships", 2))

                maxLoops2 = CInt(Val(game.Data.StringListObj(navalStringlist).GetData2(0, lcontID, 1, "shipsInBattle", 2)))

                tCount = CInt(generateLogPtsWeight.FindWeight(lcontID, -1, -1, -1, -1, -1) / 500)


                ' Capping shipsInBattle at ships keeps both terms of the factor within the fleet
                ' size.
                If maxLoops2 > maxLoops Then
                    maxLoops2 = maxLoops
                End If

                ' Each free ship carries 500 points and each ship in battle 250, divided by the
                ' points the contract needs. Example: 4 ships with 1 in battle against 2500 needed
                ' gives (3*500 + 250)/2500 = 0.7. Needs of 1750 or less give 1 or more, capped
                ' below. A contract with ships but no recorded need divides to infinity, which the
                ' cap also turns into 1.
                reduction2 = CSng((Math.Max(0, maxLoops - maxLoops2) * 500 + maxLoops2 * 250) / generateLogPtsWeight.FindWeight(lcontID, -1, -1, -1, -1, -1))

                If reduction2 > 1.0 Then
                    reduction2 = 1.0
                End If


                lsourX = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 3)))
                ltargX = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 4)))
                lsourSID = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 5)))

                lstartRound = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 6)))
                lendRound = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 7)))

                lsourY = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 8)))
                ltargY = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 9)))


                logPts = CInt(Val(game.Data.StringListObj(transportIds).Data(count, 10)))

                If ckPort = 2 Then
                    ' A lost source hex ends the row's handling this round: ckPort of -1 skips the
                    ' block below. Outside preview, column 11 becomes 0 and both column 12 and the
                    ' navy message list get the reason.
                    If game.Data.MapObj(0).HexObj(lsourX, lsourY).Regime <> game.Data.Turn Then
                        ckPort = -1

                        If preview = False Then
                            game.Data.StringListObj(transportIds).Data(count, 11) = "0"
                            game.Data.StringListObj(transportIds).Data(count, 12) = "Source Hex no longer controlled by " & game.Data.RegimeObj(game.Data.Turn).Name & "."

                            xl = "Source Hex lost by " & game.Data.RegimeObj(game.Data.Turn).Name & " for Tr.Contract " & lsourX.ToString & "," & lsourY.ToString & "=>" & ltargX.ToString & "," & ltargY.ToString & "."
                            game.Data.StringListObj(CInt(calculatedNavyStringlist)).AddRowWithData(lcontID.ToString, game.Data.Round.ToString, (1000 + vRegimeID).ToString,
                                                                        xl, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If

                    End If
                End If

                If ckPort = 2 Then


                    If lstartRound <= game.Data.Round And lendRound >= game.Data.Round And (game.Data.MapObj(0).HexObj(lsourX, lsourY).Regime = game.Data.Turn) Then


                        ' source/target

                        fromID = lsourX
                        toID = ltargX
                        aPort = lsourY
                        bPort = ltargY
                        newlogpts = logPts

                        ' source/target and logpts
                        oldWeight = newlogpts
                        oldWeight2 = newlogpts

                        For nnn = 0 To game.Data.StringListObj(transportIds).Length

                            ' The row itself is skipped because its raw points are already in the
                            ' starting values.
                            If nnn <> count Then

                                If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 6))) <= game.Data.Round And CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 7))) >= game.Data.Round Then

                                    If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 1))) = vRegimeID Then

                                        If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 2))) = 2 Then

                                            If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 3))) = fromID AndAlso CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 8))) = aPort Then
                                                oldWeight = oldWeight + tradeCont.FindWeight(nnn, -1, -1, -1, -1, -1)

                                            End If

                                            If CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 4))) = toID AndAlso CInt(Val(game.Data.StringListObj(transportIds).Data(nnn, 9))) = bPort Then
                                                oldWeight2 = oldWeight2 + tradeCont.FindWeight(nnn, -1, -1, -1, -1, -1)

                                            End If

                                        End If

                                    End If


                                End If

                            End If

                        Next nnn

                        compWeight = oldWeight

                        bonusPortPtsFrom = game.Data.MapObj(0).HexObj(fromID, aPort).GetHexLibVarValue(portPtsLibVarID)


                        If oldWeight > bonusPortPtsFrom Then
                            bonusUsedFrom = Val(game.Data.StringListObj(landscapeTypesID).GetData(0, game.Data.MapObj(0).HexObj(fromID, aPort).LandscapeType, 1))

                            If bonusUsedFrom > 0 Then
                                oldWeight = bonusPortPtsFrom + ((oldWeight - bonusPortPtsFrom) * 100) / (bonusUsedFrom + 100)
                            End If

                            If oldWeight > bonusPortPtsFrom Then
                                oldWeight = bonusPortPtsFrom + (oldWeight - bonusPortPtsFrom) * 0.25

                            End If

                            ' The message states the landscape share as a percentage: a bonus of
                            ' 100 gives 100 - CInt(10000/200) = 50.
                            If bonusUsedFrom > 0 Then
                                xl = "Reduction of LogPts includes the Landscape Type '" & game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(fromID, aPort).LandscapeType).Name & "' reducing non-Port Points with -" & (100 - CInt(10000 / (bonusUsedFrom + 100))).ToString & "% on top of the -75% reduction."
                                tradeContMsg.Add(xl, 0, count, 0, 0, 0, 0, False, False)
                            End If

                        End If

                        compWeight2 = oldWeight2


                        bonusPortPtsTo = game.Data.MapObj(0).HexObj(toID, bPort).GetHexLibVarValue(portPtsLibVarID)

                        If game.Data.MapObj(0).HexObj(toID, bPort).Regime <> game.Data.Turn Then
                            bonusPortPtsTo = 0
                        End If


                        If oldWeight2 > bonusPortPtsTo Then
                            bonusUsedTo = Val(game.Data.StringListObj(landscapeTypesID).GetData(0, game.Data.MapObj(0).HexObj(toID, bPort).LandscapeType, 1))


                            ' Unlike the source end, there is no bonus-above-0 guard here. A bonus
                            ' of 0 multiplies by 100 and divides by 100, leaving the value
                            ' unchanged, so both ends behave alike.
                            oldWeight2 = bonusPortPtsTo + ((oldWeight2 - bonusPortPtsTo) * 100) / (bonusUsedTo + 100)

                            If oldWeight2 > bonusPortPtsTo Then
                                oldWeight2 = bonusPortPtsTo + (oldWeight2 - bonusPortPtsTo) * 0.25

                            End If

                            If bonusUsedTo > 0 Then
                                xl = "Reduction of LogPts includes the Landscape Type '" & game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(toID, bPort).LandscapeType).Name & "' reducing non-Port Points with -" & (100 - CInt(10000 / (bonusUsedTo + 100))).ToString & "% on top of the -75% reduction."

                                tradeContMsg.Add(xl, 0, count, 0, 0, 0, 0, False, False)

                            End If

                        End If

                        checkLimitationMsgYN1 = 1.0
                        If compWeight > 0 Then

                            checkLimitationMsgYN1 = oldWeight / compWeight

                        End If

                        checkLimitationMsgYN2 = 1.0
                        If compWeight2 > 0 Then

                            checkLimitationMsgYN2 = oldWeight2 / compWeight2

                        End If

                        checkLimitationMsgYN1 = Math.Min(checkLimitationMsgYN1, checkLimitationMsgYN2)

                        If checkLimitationMsgYN1 < 1 Then


                            minusValue = CInt(100 * (1 - checkLimitationMsgYN1))

                            ' The condition always holds outside preview, because ckRegime matched
                            ' at the top of the loop and the ratio is below 1. So each port cut
                            ' adds one explanation for the row and one navy message row.
                            If ckRegime = vRegimeID And preview = False Then

                                If checkLimitationMsgYN1 < 1 Then
                                    xl = "Due to missing Target Port Points -" & minusValue.ToString & "% Log.Pts on Tr.Contract " & fromID.ToString & "," & aPort.ToString & "=>" & toID.ToString & "," & bPort.ToString & "."
                                    tradeContMsg.Add(xl, 0, count, 0, 0, 0, 0, False, False)

                                End If

                                game.Data.StringListObj(CInt(calculatedNavyStringlist)).AddRowWithData(lcontID.ToString, game.Data.Round.ToString, (1000 + vRegimeID).ToString, xl, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                            End If


                        End If


                        ' Applies the port ratio: 800 raw points at 0.5625 become 450.
                        newlogpts = CInt(newlogpts * checkLimitationMsgYN1)

                        ' The larger value goes into tradeCont under this row's index, where rows
                        ' handled later look up this row's share of a shared port. It is stored
                        ' before the ship factor is applied.
                        If newlogpts > tradeCont.FindWeight(count, -1, -1, -1, -1, -1) Then
                            tradeCont.Add(count, newlogpts, 0, 0, 0, 0, 0, True, False)
                        End If

                        ' Ship factor applied after the port cut: 450 at 0.7 becomes 315.
                        newlogpts = CInt(newlogpts * reduction2)


                        If reduction2 < 1 Then


                            minusValue = CInt(100 * (1 - reduction2))

                            If preview = False Then
                                xl = "Due to MTH ship shortage -" & minusValue.ToString & "% Log.Pts on Tr.Contract " & fromID.ToString & "," & aPort.ToString & "=>" & toID.ToString & "," & bPort.ToString & "."
                                tradeContMsg.Add(xl, 0, count, 0, 0, 0, 0, True, False)
                                game.Data.StringListObj(CInt(calculatedNavyStringlist)).AddRowWithData(lcontID.ToString, game.Data.Round.ToString, (1000 + vRegimeID).ToString, xl, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If

                        End If

                        If preview = False Then
                            ' Column 11 gets the final points. Column 12 gets the row's messages
                            ' from both passes, joined with line breaks in the order they were
                            ' added.
                            game.Data.StringListObj(transportIds).Data(count, 11) = newlogpts.ToString

                            game.Data.StringListObj(transportIds).Data(count, 12) = ""

                            xl = ""

                            For nnn = 0 To tradeContMsg.Counter

                                If tradeContMsg.Data1(nnn) = count Then
                                    If xl.Length > 0 Then
                                        xl = xl & vbCrLf
                                    End If

                                    xl = xl & tradeContMsg.Id(nnn)

                                    game.Data.StringListObj(transportIds).Data(count, 12) = xl

                                End If

                            Next

                        End If

                        ' seaHex marks the hexes a path may cross: every sea hex, plus the two
                        ' port hexes, which are forced to 1 so the path can start and end on land.
                        seaHex = New AIMatrix(game.DC2AIObj)

                        For n = 0 To game.Data.MapObj(0).MapWidth
                            For m = 0 To game.Data.MapObj(0).MapHeight

                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(n, m).LandscapeType).IsSea = True Then
                                    seaHex.Value(n, m) = 1
                                End If

                            Next
                        Next


                        seaHex.Value(fromID, aPort) = 1
                        seaHex.Value(toID, bPort) = 1

                        ' aHex starts with only the source hex set. The 999 expansion through
                        ' seaHex gives reachable hexes the values the walk below follows.
                        aHex = New AIMatrix(game.DC2AIObj)
                        aHex.Value(fromID, aPort) = 1

                        aHex.ExpandAndAddValueForSameOwner(999, seaHex)


                        ' A target left at 0 counts as unreachable, and the row adds no points to
                        ' any hex, though its table results were already written.
                        If aHex.Value(toID, bPort) > 0 Then


                            ' Walks back from the target, each step moving to the first neighbour
                            ' (sides 1 to 6) with a smaller positive aHex value. Values strictly
                            ' fall at each step, so the walk ends at the latest when no lower
                            ' neighbour is left.
                            cx.x = toID
                            cx.y = bPort
                            cx.onmap = True

                            While cx.onmap

                                cx.onmap = False

                                ' Every visited hex, the target and the last hex included, gets
                                ' the points in slot 6.
                                game.Data.MapObj(0).HexObj(cx.x, cx.y).LISpoints(6) += newlogpts

                                directionLogPts(cx.x, cx.y, 6) += newlogpts


                                For n = 1 To 6
                                    cc = game.HandyFunctionsObj.HexNeighbour(cx.x, cx.y, 0, n)
                                    If cc.onmap = True Then

                                        If aHex.Value(cc.x, cc.y) > 0 Then


                                            If aHex.Value(cc.x, cc.y) < aHex.Value(cx.x, cx.y) Then

                                                cx.onmap = True

                                                ' Side numbers wrap at 6: side 5 gives 8, which
                                                ' wraps to 2.
                                                m = n + 3 'opposite direction
                                                If m > 6 Then
                                                    m -= 6
                                                End If


                                                ' Sides are stored 0-based, so both hexes sharing
                                                ' the crossed edge get the points on their own
                                                ' facing side.
                                                directionLogPts(cx.x, cx.y, n - 1) += newlogpts
                                                directionLogPts(cc.x, cc.y, m - 1) += newlogpts

                                                game.Data.MapObj(0).HexObj(cx.x, cx.y).LISpoints(n - 1) += newlogpts
                                                game.Data.MapObj(0).HexObj(cc.x, cc.y).LISpoints(m - 1) += newlogpts
                                                cx = cc
                                                Exit For

                                            End If
                                        End If

                                    End If

                                Next

                            End While

                        End If


                    End If

                End If

            End If

        Next

        ' Restores the round advanced for preview; without preview it is unchanged.
        game.Data.Round = copyRound

        'Write Data back into var

        If preview = False Then

            If game.Data.RegimeObj(game.Data.Turn).AI = True Then

                portPtsLibVarID = game.Data.FindLibVar("portPoints", "SE_Data")

                For n = 0 To game.Data.MapObj(0).MapWidth
                    For m = 0 To game.Data.MapObj(0).MapHeight

                        portPtsHexValue = game.Data.MapObj(0).HexObj(n, m).GetHexLibVarValue(portPtsLibVarID)

                        If portPtsHexValue > 0 Then
                        End If

                    Next
                Next

            End If

            ' Converts each contract's points into ships at 500 points per ship, rounded up: 1250
            ' points give 3 usedShips. The loop runs 0 To Counter, treating Counter as the last
            ' index.
            For nn = 0 To generateLogPtsWeight.Counter

                rn = generateLogPtsWeight.Id(nn)
                rm = generateLogPtsWeight.Weight(nn)

                rm = CInt(Math.Ceiling(rm / 500))

                tCount = CInt(Val(game.Data.StringListObj(navalStringlist).GetData2(0, rn, 1, "usedShips", 2)))

                game.Data.StringListObj(navalStringlist).SetData2(0, rn, 1, "usedShips", 2, rm, True)
            Next

        End If

    End Sub

End Class
