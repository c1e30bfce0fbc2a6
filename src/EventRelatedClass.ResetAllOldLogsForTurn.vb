' Clears and rebuilds per-regime log and statistics string lists for the regime whose turn it is,
' and shifts hex transport capacity values into their "previous" counterparts. Each list is found
' by resolving an "SE_Data" or "SE_Trade" string-list key to its index. Most sections work the
' same way: scan a list backwards, mark the rows to drop in a Boolean array, then delete them with
' one RemoveMultipleRow call. Some lists are then refilled from a source list: the retraining
' planner from esid, and last-turn casualties from rpsid. Bank and shop snapshots are added to the
' loss/gain log only when isEndofTurn is True.
Partial Public Class EventRelatedClass


    Public Sub Helper_ResetAllOldLogsForTurn(ByVal isEndofTurn As Boolean)

        ' Library name shared by most lookups below, including the FindLibVar calls in the hex
        ' loop.
        Dim tempstr As String = "SE_Data"
        Dim i As Integer
        Dim tempInt As Integer
        Dim tempInt2 As Integer
        Dim tempString As String

        Dim ocid As Integer
        Dim oubid As Integer

        Dim tsid As Integer
        Dim ndid As Integer
        Dim esid As Integer
        Dim pnid As Integer
        Dim eqid As Integer
        Dim hncid As Integer
        Dim atcid As Integer
        Dim ovrbid As Integer
        Dim ovrsid As Integer
        Dim e_ocid As Integer
        Dim idlecid As Integer
        Dim rpsid As Integer
        Dim warlogid As Integer
        Dim regid As Integer
        Dim popid As Integer
        Dim invloggingid As Integer
        Dim orderqueid As Integer
        Dim MostCasualtiesOverallID As Integer

        ' Each key is first resolved by CheckStringlistID against the library and the number
        ' given, and GetStringListByID then turns the result into an index into
        ' game.Data.StringListObj. The -1 and 0 checks further down test these indices before some
        ' lists are used.
        regid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 123, 0, 0))
        warlogid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 156, 0, 0))
        invloggingid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 242, 0, 0))
        tsid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 167, 0, 0))
        pnid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 293, 0, 0))
        atcid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 241, 0, 0))
        oubid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 361, 0, 0))
        hncid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))
        rpsid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 210, 0, 0))
        ovrsid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 255, 0, 0))
        MostCasualtiesOverallID = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 501, 0, 0))
        eqid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 257, 0, 0))
        ovrbid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 287, 0, 0))
        esid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 160, 0, 0))
        ndid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 284, 0, 0))
        popid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 298, 0, 0))
        ocid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 372, 0, 0))
        e_ocid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 499, 0, 0))
        idlecid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 400, 0, 0))
        Dim MilSumInvID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempstr, 157, 0, 0))
        orderqueid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 143, 0, 0))

        ' tempReg is the id of the regime at index game.Data.Turn, not the index itself, and it is
        ' what the row filters below compare against.
        Dim tempReg As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' GetData(0, id, 1) finds the row whose column 0 equals this regime's id and returns its
        ' column 1, so the old-log pruning block runs only when that value is 1.
        Dim LimitLogByTurn As Integer = Val(game.Data.StringListObj(orderqueid).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 1))


        Dim blnArray(1) As Boolean

        ' These lookup arrays are indexed by regime id, not by regime index. The extra 9999 slots
        ' let ids read from log rows be used as indexes even when no live regime owns them. Such
        ' ids keep the default False in blnArray4, which marks them as gone.
        Dim intArray(game.Data.RegimeIdCounter + 9999) As Integer
        Dim blnArray2(game.Data.RegimeIdCounter + 9999) As Boolean
        Dim blnArray3(game.Data.RegimeIdCounter + 9999) As Boolean
        Dim blnArray4(game.Data.RegimeIdCounter + 9999) As Boolean
        ' Fills id-indexed flags for every regime index from 0 to RegimeCounter: blnArray2 holds
        ' the AI flag, blnArray3 the Sleep flag, and blnArray4 is True for every existing regime.
        For i = 0 To game.Data.RegimeCounter
            intArray(game.Data.RegimeObj(i).id) = i
            blnArray2(game.Data.RegimeObj(i).id) = game.Data.RegimeObj(i).AI
            blnArray3(game.Data.RegimeObj(i).id) = game.Data.RegimeObj(i).Sleep
            blnArray4(game.Data.RegimeObj(i).id) = True
        Next


        ' Everything up to the matching End If prunes older history and is skipped entirely unless
        ' the order-queue setting for this regime is 1.
        If LimitLogByTurn = 1 Then


            Dim tempRegID As Integer

            'historical log
            ReDim blnArray(game.Data.StringListObj(hncid).Length + 1)
            ' First pass on the historical log drops every row whose column 2 holds this regime's
            ' id. Marks are collected first and removed in one call, so row indexes stay valid
            ' during the scan.
            If game.Data.Round >= 1 Then
                For i = game.Data.StringListObj(hncid).Length To 0 Step -1
                    tempRegID = Val(game.Data.StringListObj(hncid).Data(i, 2))
                    If tempRegID = tempReg Then
                        blnArray(i) = True
                    End If
                Next
            End If
            game.Data.StringListObj(hncid).RemoveMultipleRow(blnArray)

            ' Resized after the first removal because the list is now shorter. The second pass
            ' then clears rows belonging to regimes that no longer exist, are AI-controlled or are
            ' sleeping.
            ReDim blnArray(game.Data.StringListObj(hncid).Length + 1)
            If game.Data.Round >= 1 Then

                For i = game.Data.StringListObj(hncid).Length To 0 Step -1
                    tempRegID = Val(game.Data.StringListObj(hncid).Data(i, 2))
                    ' Only a regime that still exists, is human and is awake keeps its rows. For
                    ' example, a row tagged with a deleted regime's id reads blnArray4 as False
                    ' and is removed.
                    If blnArray4(tempRegID) = False Or blnArray2(tempRegID) = True Or blnArray3(tempRegID) = True Then
                        blnArray(i) = True
                    End If
                Next
            End If


            game.Data.StringListObj(hncid).RemoveMultipleRow(blnArray)

            'previous name
            ReDim blnArray(game.Data.StringListObj(pnid).Length + 1)
            ' The previous-name list gets the same two passes as the historical log, except that
            ' the owning regime id is read from column 0 instead of column 2.
            If pnid > -1 Then
                For i = game.Data.StringListObj(pnid).Length To 0 Step -1
                    tempRegID = Val(game.Data.StringListObj(pnid).Data(i, 0))
                    If tempRegID = tempReg Then
                        blnArray(i) = True
                    End If
                Next
            End If
            game.Data.StringListObj(pnid).RemoveMultipleRow(blnArray)

            ReDim blnArray(game.Data.StringListObj(pnid).Length + 1)
            If pnid > -1 Then
                For i = game.Data.StringListObj(pnid).Length To 0 Step -1
                    tempRegID = Val(game.Data.StringListObj(pnid).Data(i, 0))
                    If blnArray4(tempRegID) = False Or blnArray2(tempRegID) = True Or blnArray3(tempRegID) = True Then
                        blnArray(i) = True
                    End If
                Next
            End If
            game.Data.StringListObj(pnid).RemoveMultipleRow(blnArray)

            'loss gain handler
            'existing row remover
            ReDim blnArray(game.Data.StringListObj(idlecid).Length + 1)
            ' Ages loss/gain entries using column 1 as the round they were logged and column 3 as
            ' their category. Categories 14, 22 and 24 are kept for 20 rounds, and all others for
            ' 4. With Round 30, a category 14 row from round 10 is dropped (10 < 11) and one from
            ' round 11 stays. A category 15 row from round 26 is dropped (26 < 27) and one from
            ' round 27 stays.
            If idlecid > 0 Then
                For i = game.Data.StringListObj(idlecid).Length To 0 Step -1
                    tempInt2 = Val(game.Data.StringListObj(idlecid).Data(i, 3))
                    If tempInt2 = 14 Or tempInt2 = 22 Or tempInt2 = 24 Then 'Batteles, Deaths, Bankruptcies
                        If CInt(Val(game.Data.StringListObj(idlecid).Data(i, 1))) < game.Data.Round - 19 Then
                            blnArray(i) = True
                        ElseIf CInt(Val(game.Data.StringListObj(idlecid).Data(i, 1))) < game.Data.Round - 3 Then
                            tempInt2 = tempInt2
                        End If
                    ElseIf CInt(Val(game.Data.StringListObj(idlecid).Data(i, 1))) < game.Data.Round - 3 Then
                        blnArray(i) = True
                    End If
                    ' A row whose column 0 is -1 is always dropped, whatever its age or category.
                    If CInt(Val(game.Data.StringListObj(idlecid).Data(i, 0))) = -1 Then
                        blnArray(i) = True
                    End If
                Next
            End If
            game.Data.StringListObj(idlecid).RemoveMultipleRow(blnArray)

        End If

        ' At end of turn, snapshots trade data into the loss/gain list as category 15 rows stamped
        ' with the current round and turn. The pruning above therefore removes them after four
        ' rounds whenever it runs.
        If isEndofTurn = True And idlecid > 0 Then
            'loss gain handler
            'include bank
            Dim bankid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
            Dim bankloanid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
            Dim shopid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 254, 0, 0))
            Dim regnameid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempstr, 149, 0, 0))
            Dim tempRegID As Integer
            Dim tempRegID2 As Integer
            Dim tempVal As Integer
            Dim boolfound As Boolean

            Dim tempVal2 As Integer
            Dim tempVal3 As Integer
            Dim tempVal4 As Integer
            Dim tempVal5 As Integer
            Dim tempVal6 As Integer
            Dim tempVal7 As Integer

            ' Each bank row holds a regime id in column 0 and its credits in column 1.
            For r = 0 To game.Data.StringListObj(bankid).Length

                tempRegID = Val(game.Data.StringListObj(bankid).Data(r, 0))
                tempVal = Val(game.Data.StringListObj(bankid).Data(r, 1))
                boolfound = False

                ' The bank row is reported only if some loan row has the current regime in column
                ' 2 and the bank's regime in column 1. Several matches still produce just one
                ' report.
                For r2 = 0 To game.Data.StringListObj(bankloanid).Length

                    tempRegID2 = Val(game.Data.StringListObj(bankloanid).Data(r2, 0))
                    tempVal2 = Val(game.Data.StringListObj(bankloanid).Data(r2, 1))
                    tempVal3 = Val(game.Data.StringListObj(bankloanid).Data(r2, 2))

                    If tempVal3 = tempReg AndAlso tempVal2 = tempRegID Then
                        boolfound = True
                    End If
                Next
                If boolfound = True Then
                    ' One summary row is added per qualifying bank. It holds the bank regime's
                    ' credits as the message text, with zeros and -1 filling the numeric columns.
                    Dim tempRegName As String = "Credits at end of previous turn: " & tempVal.ToString & " Cr."
                    game.Data.StringListObj(idlecid).AddRowWithData(tempRegID.ToString, (game.Data.Round).ToString, (game.Data.Turn).ToString, "15", tempRegName, "0", "0", "0", "-1", "-1", "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    ' After the summary row, one detail row is added for every shop entry whose
                    ' column 0 is that bank regime.
                    For r2 = 0 To game.Data.StringListObj(shopid).Length
                        tempRegID2 = Val(game.Data.StringListObj(shopid).Data(r2, 0))

                        If tempRegID2 = tempRegID Then

                            tempVal2 = Val(game.Data.StringListObj(shopid).Data(r2, 1))
                            tempVal3 = Val(game.Data.StringListObj(shopid).Data(r2, 2))
                            tempVal4 = Val(game.Data.StringListObj(shopid).Data(r2, 3))
                            tempVal5 = Val(game.Data.StringListObj(shopid).Data(r2, 4))
                            tempVal6 = Val(game.Data.StringListObj(shopid).Data(r2, 5))
                            tempVal7 = Val(game.Data.StringListObj(shopid).Data(r2, 6))

                            tempRegName = ""

                            ' Column 1 of the shop row is an id looked up in the list resolved
                            ' from key 149, which returns column 1 of the matching row. If the id
                            ' is 0 or less, the label stays empty, so the text starts with ": ".
                            If tempVal2 > 0 Then
                                tempRegName = game.Data.StringListObj(regnameid).GetData(0, tempVal2, 1)
                            End If

                            ' The quantity shown is reserve plus shop (columns 2 and 3). The
                            ' previous-turn value in column 4 is stored in hundredths: 12345 is
                            ' shown as 123.45 Cr.
                            tempRegName = tempRegName & ": " & (tempVal3 + tempVal4).ToString & "x. Resv: " & tempVal3.ToString & ". Shop: " & tempVal4.ToString & ". Previous turn: " & Math.Round(tempVal5 / 100, 2).ToString & " Cr. Max Shop Qty: " & tempVal6.ToString & ". Base Qty: " & tempVal7.ToString

                            ' Besides the text, the raw item id, the total quantity and the
                            ' unscaled previous-turn value go into columns 5 to 7, so they can be
                            ' read without parsing the text.
                            game.Data.StringListObj(idlecid).AddRowWithData(tempRegID.ToString, (game.Data.Round).ToString, (game.Data.Turn).ToString, "15", tempRegName, tempVal2.ToString, (tempVal3 + tempVal4).ToString, tempVal5.ToString, "-1", "-1", "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    Next
                End If
            Next
        End If

        'past turn cooldown
        ReDim blnArray(game.Data.StringListObj(popid).Length + 1)
        ' Drops this regime's cooldown rows, matched on column 0, on every call whether or not it
        ' is the end of the turn.
        For i = game.Data.StringListObj(popid).Length To 0 Step -1
            tempInt = Val(game.Data.StringListObj(popid).Data(i, 0))
            If tempInt = tempReg Then
                blnArray(i) = True
            End If
        Next
        game.Data.StringListObj(popid).RemoveMultipleRow(blnArray)


        'past turn offensive log
        If ocid > -1 Then
            ReDim blnArray(game.Data.StringListObj(ocid).Length + 1)
            ' The offensive log is matched on column 0, and it is only scanned when its index was
            ' resolved (> -1).
            For i = game.Data.StringListObj(ocid).Length To 0 Step -1
                tempInt = Val(game.Data.StringListObj(ocid).Data(i, 0))
                If tempInt = tempReg Then
                    blnArray(i) = True
                End If
            Next
            game.Data.StringListObj(ocid).RemoveMultipleRow(blnArray)
        End If

        ' This second offensive list is filtered on column 3 rather than column 0.
        If e_ocid > -1 Then
            ReDim blnArray(game.Data.StringListObj(e_ocid).Length + 1)
            For i = game.Data.StringListObj(e_ocid).Length To 0 Step -1
                tempInt = Val(game.Data.StringListObj(e_ocid).Data(i, 3))
                If tempInt = tempReg Then
                    blnArray(i) = True
                End If
            Next
            game.Data.StringListObj(e_ocid).RemoveMultipleRow(blnArray)
        End If

        ' Same per-regime purge, applied to the list resolved from key 167 and matched on column
        ' 0.
        ReDim blnArray(game.Data.StringListObj(tsid).Length + 1)
        For i = game.Data.StringListObj(tsid).Length To 0 Step -1
            tempInt = Val(game.Data.StringListObj(tsid).Data(i, 0))
            If tempInt = tempReg Then
                blnArray(i) = True
            End If
        Next
        game.Data.StringListObj(tsid).RemoveMultipleRow(blnArray)


        ' Unlike the lists above, this one and the next are emptied completely, rows of every
        ' regime included.
        ReDim blnArray(game.Data.StringListObj(atcid).Length + 1)
        For i = game.Data.StringListObj(atcid).Length To 0 Step -1
            blnArray(i) = True
        Next
        game.Data.StringListObj(atcid).RemoveMultipleRow(blnArray)

        ReDim blnArray(game.Data.StringListObj(oubid).Length + 1)
        For i = game.Data.StringListObj(oubid).Length To 0 Step -1
            blnArray(i) = True
        Next
        game.Data.StringListObj(oubid).RemoveMultipleRow(blnArray)

        'remove any retrains in retraining planner
        ReDim blnArray(game.Data.StringListObj(ovrbid).Length + 1)
        ' Planner rows carry an id in column 0, not a regime. The owner comes from column 8 of the
        ' matching row in the list resolved from key 123, and only rows owned by this regime are
        ' dropped.
        For i = game.Data.StringListObj(ovrbid).Length To 0 Step -1
            tempInt = Val(game.Data.StringListObj(ovrbid).Data(i, 0))
            If CInt(Val(game.Data.StringListObj(regid).GetData(0, tempInt, 8))) = tempReg Then
                blnArray(i) = True
            End If
        Next
        game.Data.StringListObj(ovrbid).RemoveMultipleRow(blnArray)

        'shuffle purge and readd truck
        For i = game.Data.StringListObj(esid).Length To 0 Step -1
            ' Refills the planner from esid, using the same ownership test. This must run after
            ' the purge above, or this regime's entries would be duplicated. Because the scan runs
            ' backwards, rows are appended in reverse of their order in esid.
            tempInt = Val(game.Data.StringListObj(esid).Data(i, 0))
            If CInt(Val(game.Data.StringListObj(regid).GetData(0, tempInt, 8))) = tempReg Then
                tempString = game.Data.StringListObj(esid).Data(i, 1)
                tempInt2 = Val(game.Data.StringListObj(esid).Data(i, 2))
                If tempInt = 26 And LCase(tempString) = "freefolk" Then
                    tempInt = tempInt
                End If
                ' Only columns 0 to 2 are copied into the planner, and column 2 goes through Val,
                ' so non-numeric text there becomes "0".
                game.Data.StringListObj(ovrbid).AddRowWithData(tempInt.ToString, tempString, tempInt2.ToString)
            End If
        Next

        ' Read once here because it decides, for every hex below, whether the port pair is rolled
        ' over.
        Dim navyenabled As Boolean = game.EventRelatedObj.Helper_NavyEnabled()

        ' The hex rollover runs only when the "SE_Asset" library is loaded at version 2 or higher.
        ' Otherwise all hex values stay as they are.
        Dim interopasset As Integer = game.Data.FindLibrary("SE_Asset")
        If interopasset > -1 Then
            If game.Data.LibraryObj(interopasset).version >= 2 Then
                For i = 0 To game.Data.MapObj(0).MapWidth
                    For j = 0 To game.Data.MapObj(0).MapHeight

                        ' The hex's Regime is compared with game.Data.Turn, the regime index, not
                        ' with tempReg. Columns 0 to MapWidth and rows 0 to MapHeight are both
                        ' inclusive.
                        If game.Data.MapObj(0).HexObj(i, j).Regime = game.Data.Turn Then
                            'update here.
                            Dim tempVal7 As Integer
                            Dim tempVal8 As Integer

                            ' The library variable ids are looked up again for each hex owned by
                            ' the current regime.
                            Dim truckpointsID As Integer = game.Data.FindLibVar("truckPoints", tempstr)
                            Dim prevtruckpointsID As Integer = game.Data.FindLibVar("PrevTruckPoints", tempstr)

                            tempVal7 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(truckpointsID)
                            tempVal8 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(prevtruckpointsID)


                            ' After these two checks, a positive current value is copied into the
                            ' previous slot. Otherwise a positive previous value is reset to 0.
                            ' For example, current 5 and previous 3 give previous 5, and current 0
                            ' and previous 3 give previous 0.
                            If tempVal8 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevtruckpointsID, 0)
                            End If
                            If tempVal7 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevtruckpointsID, tempVal7)
                            End If


                            Dim truckfreeapID As Integer = game.Data.FindLibVar("truckFreeAp", tempstr)
                            Dim prevtruckfreeapID As Integer = game.Data.FindLibVar("PrevTruckFreeAp", tempstr)

                            tempVal7 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(truckfreeapID)
                            tempVal8 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(prevtruckfreeapID)

                            If tempVal8 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevtruckfreeapID, 0)
                            End If
                            If tempVal7 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevtruckfreeapID, tempVal7)
                            End If

                            Dim magvpointsID As Integer = game.Data.FindLibVar("maglevPoints", tempstr)
                            Dim prevmagvpointsID As Integer = game.Data.FindLibVar("PrevMaglevPoints", tempstr)

                            tempVal7 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(magvpointsID)
                            tempVal8 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(prevmagvpointsID)


                            If tempVal8 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevmagvpointsID, 0)
                            End If
                            If tempVal7 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevmagvpointsID, tempVal7)
                            End If


                            Dim magvfreeapID As Integer = game.Data.FindLibVar("maglevFreeAp", tempstr)
                            Dim prevmagvfreeapID As Integer = game.Data.FindLibVar("PrevMaglevFreeAp", tempstr)

                            tempVal7 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(magvfreeapID)
                            tempVal8 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(prevmagvfreeapID)


                            If tempVal8 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevmagvfreeapID, 0)
                            End If
                            If tempVal7 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevmagvfreeapID, tempVal7)
                            End If

                            Dim airbasepointsID As Integer = game.Data.FindLibVar("airbasePoints", tempstr)
                            Dim prevairbasepointsID As Integer = game.Data.FindLibVar("PrevAirbasePoints", tempstr)

                            tempVal7 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(airbasepointsID)
                            tempVal8 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(prevairbasepointsID)


                            If tempVal8 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevairbasepointsID, 0)
                            End If
                            If tempVal7 > 0 Then
                                game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevairbasepointsID, tempVal7)
                            End If

                            ' The port pair follows the same rollover rule, but only when the navy
                            ' helper returned True.
                            If navyenabled = True Then

                                Dim portpointsID As Integer = game.Data.FindLibVar("portPoints", tempstr)
                                Dim prevportpointsID As Integer = game.Data.FindLibVar("PrevPortPoints", tempstr)

                                tempVal7 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(portpointsID)
                                tempVal8 = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(prevportpointsID)


                                If tempVal8 > 0 Then
                                    game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevportpointsID, 0)
                                End If
                                If tempVal7 > 0 Then
                                    game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(prevportpointsID, tempVal7)
                                End If


                            End If


                        End If

                    Next
                Next

            End If
        End If

        'prev year casualties
        ReDim blnArray(game.Data.StringListObj(ovrsid).Length + 1)
        ' Clears this regime's last-turn casualty rows before they are rebuilt from rpsid below.
        For i = game.Data.StringListObj(ovrsid).Length To 0 Step -1
            tempInt = Val(game.Data.StringListObj(ovrsid).Data(i, 0))
            If tempInt = tempReg Then
                blnArray(i) = True
            End If
        Next
        game.Data.StringListObj(ovrsid).RemoveMultipleRow(blnArray)

        ' In round 1 only, this regime's overall-casualty rows are cleared as well, so they
        ' restart from the same data as the last-turn rows.
        If game.Data.Round = 1 Then

            'reset most total casualties
            ReDim blnArray(game.Data.StringListObj(MostCasualtiesOverallID).Length + 1)
            For i = game.Data.StringListObj(MostCasualtiesOverallID).Length To 0 Step -1
                tempInt = Val(game.Data.StringListObj(MostCasualtiesOverallID).Data(i, 0))
                If tempInt = tempReg Then
                    blnArray(i) = True
                End If
            Next
            game.Data.StringListObj(MostCasualtiesOverallID).RemoveMultipleRow(blnArray)
        End If

        'extract most recent casualty stats

        For i = game.Data.StringListObj(rpsid).Length To 0 Step -1
            ' Copies every rpsid row owned by this regime into the last-turn casualty list and, in
            ' round 1, into the overall list too. Column 0 of the copies holds tempReg, and column
            ' 2 is converted with Val.
            tempInt = Val(game.Data.StringListObj(rpsid).Data(i, 0))

            If tempInt = tempReg Then
                tempString = game.Data.StringListObj(rpsid).Data(i, 1)
                tempInt2 = Val(game.Data.StringListObj(rpsid).Data(i, 2))

                ' The backwards scan means the copied rows appear in reverse of their order in
                ' rpsid.
                game.Data.StringListObj(ovrsid).AddRowWithData(tempReg.ToString, tempString, tempInt2.ToString)

                If game.Data.Round = 1 Then
                    game.Data.StringListObj(MostCasualtiesOverallID).AddRowWithData(tempReg.ToString, tempString, tempInt2.ToString)
                End If
            End If
        Next

        'reset overrun

        ReDim blnArray(game.Data.StringListObj(eqid).Length + 1)
        ' Last purge, matched on column 0. This list is not refilled here.
        For i = game.Data.StringListObj(eqid).Length To 0 Step -1
            tempInt = Val(game.Data.StringListObj(eqid).Data(i, 0))
            If tempInt = tempReg Then
                blnArray(i) = True
            End If
        Next
        game.Data.StringListObj(eqid).RemoveMultipleRow(blnArray)

    End Sub


End Class
