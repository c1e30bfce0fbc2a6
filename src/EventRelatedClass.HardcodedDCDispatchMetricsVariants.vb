' Implements event-script commands that read game state for conditions and that rewrite hardcoded
' data such as subformation type tables, loss reports, an AP reduction list and scenario variants.
' The Check functions share a four-integer signature and ignore the parameters they do not need.
' ExecHardcodedDC turns a numeric code into a call to one specialised routine. Variant_Initialize
' fills game.Data.Variants and VariantEvent from a variant string list, and Variant_Click later
' reads those same arrays and list columns, so initialisation has to run first.
' Metrics_Calculations leaves its results in TempString slots 771 to 774 and can also append rows
' to a string list.
Partial Public Class EventRelatedClass

#Region "External access"

#End Region

#Region "Showing data from other slots"

    ''' <summary>
    ''' Reads a source type from column 1+dataplus of item itemnr in command linenr of event enr,
    ''' then reads the next columns according to that type. Example: with dataplus 0,
    ''' Data(itemnr,1)="3" and Data(itemnr,2)="5", the result is GameSlot(5) as text. Str puts a
    ''' leading space before non-negative numbers, which is why the numeric branches Trim the
    ''' result.
    ''' </summary>
    Public Function GetVarValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer, ByVal dataplus As Integer) As String
        With game.Data.EventObj(enr).CommandList(linenr)
            ' dataplus shifts the column window, so one item row can carry more than one
            ' type/index group.
            If CInt(Val(.Data(itemnr, 1 + dataplus))) = 1 Then
                'From real tempvars
                Return Trim(Str(game.Data.TempVar(Val(.Data(itemnr, 2 + dataplus)))))
            ElseIf CInt(Val(.Data(itemnr, 1 + dataplus))) = 2 Then
                'From regimes
                Return Trim(Str(game.Data.RegimeObj(Val(.Data(itemnr, 2 + dataplus))).RegimeSlot(Val(.Data(itemnr, 3 + dataplus)))))
            ElseIf CInt(Val(.Data(itemnr, 1 + dataplus))) = 3 Then
                'From gamedata
                Return Trim(Str(game.Data.GameSlot(Val(.Data(itemnr, 2 + dataplus)))))
            ElseIf CInt(Val(.Data(itemnr, 1 + dataplus))) = 4 Then
                'Random integer number
                Return Trim(Str(.Data(itemnr, 2 + dataplus)))
            ElseIf CInt(Val(.Data(itemnr, 1 + dataplus))) = 5 Then
                'Inputted word
                Return Trim(.Data(itemnr, 2 + dataplus))
            ElseIf CInt(Val(.Data(itemnr, 1 + dataplus))) = 6 Then
                'Input number
                Return Trim(Str(.Data(itemnr, 2 + dataplus)))
            ElseIf CInt(Val(.Data(itemnr, 1 + dataplus))) = 7 Then
                'Real Tempvar string
                Return game.Data.RealTempString(.Data(itemnr, 2 + dataplus))
            ElseIf CInt(Val(.Data(itemnr, 1 + dataplus))) = 8 Then
                'Temp string
                Return .Data(itemnr, 2 + dataplus)
            End If
        End With
        ' Reached for any type outside 1 to 8, including blank text, because Val of a non-numeric
        ' string gives 0.
        Return "-1"
    End Function

    ''' <summary>
    ''' Returns the regime whose turn it is; every parameter is ignored.
    ''' </summary>
    Public Function CheckTurn(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Turn
    End Function

    ''' <summary>
    ''' MapWidth and MapHeight count as the last valid indices, which matches the 0 To MapWidth
    ''' loops elsewhere in this file.
    ''' </summary>
    Public Function CheckHexOwner(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        'Returns the owner of selected hex, -1 = off-map
        If x < 0 Or y < 0 Or x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then
            Return -1
        Else
            ' Reads from the map selected by EditObj.EventMap, not from map 0.
            Return game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        End If
    End Function

    ''' <summary>
    ''' Returns the current round; the parameters are ignored.
    ''' </summary>
    Public Function CheckRound(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Round
    End Function

    ''' <summary>
    ''' Returns the stored base morale of regime regnr; the other parameters are unused.
    ''' </summary>
    Public Function CheckRegimeMorale(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.RegimeObj(regnr).BaseMorale
    End Function

    ''' <summary>
    ''' Winner is a single game-wide value, so regnr has no effect on the result.
    ''' </summary>
    Public Function CheckWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Winner
    End Function

    ''' <summary>
    ''' Only regnr's relation toward withregnr is read, never the reverse. A relation value of 0
    ''' gives 1 and anything else gives 0.
    ''' </summary>
    Public Function CheckWar(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 0 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Counterpart of CheckWar: a relation value of 1 gives 1. Values other than 0 and 1 make both
    ''' functions return 0.
    ''' </summary>
    Public Function CheckPeace(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 1 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the regime name as a string; withregnr is unused.
    ''' </summary>
    Public Function CheckRegimeName(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As String
        Return game.Data.RegimeObj(regnr).Name
    End Function

    ''' <summary>
    ''' Sums PowerPts times Qty for every subformation whose People equals notpplnr, across units on
    ''' EventMap hexes owned by regnr whose AreaCode(areaslot) equals areacode. Example: one
    ''' matching hex holds a unit with a subformation of PowerPts 3 and Qty 4, so the result is 12.
    ''' The result is 0 if nothing matches.
    ''' </summary>
    Public Function CheckUnitsFrom(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regnr As Integer, ByVal notpplnr As Integer) As Integer
        Dim hexnr As Integer
        Dim unitlistslot As Integer
        Dim sfnr As Integer
        Dim sfslot As Integer
        Dim pts As Integer = 0
        Dim x2 As Integer
        Dim y2 As Integer
        For x2 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y2 = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Ownership is tested first and the area code second; a hex must pass both before
                ' its units are visited.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).AreaCode(areaslot) = areacode Then
                        ' UnitCounter and SFCount are last indices, so a value of -1 means the
                        ' list is empty and the loop is skipped.
                        For unitlistslot = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).UnitCounter
                            hexnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).UnitList(unitlistslot)
                            For sfslot = 0 To game.Data.UnitObj(hexnr).SFCount
                                sfnr = game.Data.UnitObj(hexnr).SFList(sfslot)
                                If game.Data.SFObj(sfnr).People = notpplnr Then
                                    pts += game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).PowerPts * game.Data.SFObj(sfnr).Qty
                                End If
                            Next
                        Next
                    End If
                End If
            Next
        Next
        Return pts
    End Function

#End Region

#Region "Subformation types and hardcoded datacode"

    ''' <summary>
    ''' Writes favoured targets into an entry of the 100-entry lists of a subformation type. Any
    ''' dat2 below 0 fills entries 0 to 99 instead of one entry. datastring is not used.
    ''' </summary>
    Public Sub ExecSFTypeFav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Dat1 = sftypenr
        'Dat2 = number on the list (-1 = all)
        'Dat3 = favored target (sftypenr)
        'Dat4 = favored target (sfartid)
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).FavTarget(dat2) = dat3
            game.Data.SFTypeObj(dat1).FavArtTarget(dat2) = dat4
        Else
            ' dat2 is reused as the loop variable; it is passed ByVal, so the caller's value is
            ' untouched.
            For dat2 = 0 To 99
                game.Data.SFTypeObj(dat1).FavTarget(dat2) = dat3
                game.Data.SFTypeObj(dat1).FavArtTarget(dat2) = dat4
            Next
        End If
    End Sub

    ''' <summary>
    ''' Any dat value other than 1 or 2 falls through and returns 0, the Integer default.
    ''' </summary>
    Public Function CheckSFTypeFav(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        'Nr = SFTypeNr
        'Tar = nr on the fav list
        'dat = 1 for favtarget, 2 for artfavtarget
        If dat = 1 Then
            Return game.Data.SFTypeObj(nr).FavTarget(tar)
        ElseIf dat = 2 Then
            Return game.Data.SFTypeObj(nr).FavArtTarget(tar)
        End If
    End Function

    ''' <summary>
    ''' Follows the same one-entry-or-all pattern as ExecSFTypeFav, but for the artillery attack
    ''' list.
    ''' </summary>
    Public Sub ExecSFTypeArtPower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Dat1 = sftypenr
        'Dat2 = number on the list (-1 = all)
        'Dat3 = artattack value to overwrite
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).AttackArt(dat2) = dat3
        Else
            For dat2 = 0 To 99
                game.Data.SFTypeObj(dat1).AttackArt(dat2) = dat3
            Next
        End If
    End Sub

    ''' <summary>
    ''' A text of length 0 or 1 counts as "no change", so a single-character name can never be set
    ''' here.
    ''' </summary>
    Public Sub ExecSFTypeSetName(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        'dat1 - sftypeslot
        'dat2 - new name
        'dat3 - new modelname
        If dat2.Length > 1 Then
            game.Data.SFTypeObj(dat1).Name = dat2
        End If
        If dat3.Length > 1 Then
            game.Data.SFTypeObj(dat1).ModelName = dat3
        End If
        ' Copies the name onto the linked item type when ModelItemType is 0 or more. It runs after
        ' the new Name is stored, so the item type receives the new name.
        If dat2.Length > 1 AndAlso game.Data.SFTypeObj(dat1).ModelItemType > -1 Then
            game.Data.ItemTypeObj(game.Data.SFTypeObj(dat1).ModelItemType).Name = game.Data.SFTypeObj(dat1).Name
        End If
    End Sub

    ''' <summary>
    ''' dat1 is parsed with Val, so non-numeric text gives code 0 and nothing runs. The checks are
    ''' separate If blocks, but a code can equal only one value, so at most one block runs per call.
    ''' </summary>
    Public Sub ExecHardcodedDC(ByVal dat1 As String, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As String, Optional ByVal datastring As String = "")
        'code - dat1
        'parameters - dat2, dat3 and dat4
        Dim errorcode As Integer = Val(dat1)
        If errorcode = 1 Then
            'weather library
            ExecHardcodedDC_VRWeatherLibrary(dat2, Val(dat3))
        End If
        If errorcode = 2 Then
            'operational card pre event
            ExecHardcodedDC_OperationalCard_PreEvent(dat2, Val(dat3))
        End If
        If errorcode = 3 Then
            'operational card play
            ExecHardcodedDC_OperationalCard_PlayCard(dat2, Val(dat3))
        End If
        ' Code 4 ignores dat3 and passes -1 as the second argument.
        If errorcode = 4 Then
            'operational card assign
            ExecHardcodedDC_OperationalCard_Assign(dat2, -1)
        End If
        If errorcode = 5 Then
            'variant initialize
            ExecHardcodedDC_Variant_Initialize(dat2)
        End If
        If errorcode = 6 Then
            'variant click
            ExecHardcodedDC_Variant_Click(dat2, Val(dat3))
        End If
        If errorcode = 7 Then
            'unit to table - remove
            ExecHardcodedDC_UnitToTable_Remove(dat2)
        End If
        If errorcode = 8 Then
            'unit to table - pre event
            ExecHardcodedDC_UnitToTable_PreEvent(dat2, Val(dat3))
        End If
        If errorcode = 9 Then
            'unit to table - play
            ExecHardcodedDC_UnitToTable_PlayCard(dat2, Val(dat3))
        End If
        If errorcode = 10 Then
            'AP reduction table according to distance to enemy units
            ExecHardcodedDC_APReductionTable_EnemyDistance(Val(dat2))
        End If
        If errorcode = 11 Then
            'write losses in a realtempstring slot
            ExecHardcodedDC_WriteLossesInRealTempString(Val(dat2), Val(dat3))
        End If
        If errorcode = 12 Then
            ' Code 12 runs the gauge routine and then the snow-rule routine, in that order.
            ExecHardcodedDC_VRgauge(dat2)
            ExecHardcodedDC_VRWeatherLibrary_SnowRules730only()
        End If
        If errorcode = 13 Then
            ' Code 13 always runs the snow rules. Metrics and the dashboard share the same
            ' RuleVar(717) check, and the metrics are computed before the dashboard message is
            ' posted.
            ExecHardcodedDC_VRWeatherLibrary_SnowRules(dat2, Val(dat3))
            'CalculateMetrics
            If game.Data.RuleVar(717) > 0 Then ExecHardcodedDC_Metrics_Calculations()
            'Show dashboard report
            If game.Data.RuleVar(717) > 0 Then ExecHardcodedDC_Dashboard()
        End If
    End Sub

    ''' <summary>
    ''' Adds a message for the regime whose turn it is, tagged "&lt;type#dashboard&gt;". It then
    ''' moves that message into slot 0 and marks slot 0 as hidden from start.
    ''' </summary>
    Public Sub ExecHardcodedDC_Dashboard()
        Dim msg1 As String = ""
        Dim msg2 As String = ""
        Dim round As Integer = game.Data.Turn
        game.HandyFunctionsObj.AddMessageForOne("", game.Data.Turn, -1, 0, "<type#dashboard>", "Dashboard Report")
        ' After the add, MessCounter points at the newest message, so this moves the dashboard
        ' message to the top of the list. The hide flag on the next line therefore applies to that
        ' message.
        game.HandyFunctionsObj.MoveMessageUpToSlot(game.Data.RegimeObj(game.Data.Turn).MessCounter, 0)
        game.Data.RegimeObj(game.Data.Turn).MesHideFromStart(0) = True
        Dim a As Integer
        a = a
    End Sub

    ''' <summary>
    ''' Walks the non-predefined units of the current regime that have Historical above -1. It sums
    ''' requested and received supply and fuel, averages per-unit store fill percentages and vigor,
    ''' and publishes the results in TempString 771 to 774. It also logs the averages to a string
    ''' list when the rule variables allow it.
    ''' </summary>
    Public Sub ExecHardcodedDC_Metrics_Calculations()
        Dim msg1 As String = ""
        Dim msg2 As String = ""
        Dim totalneeded As Integer = 0
        Dim totalrefilled As Integer = 0
        Dim supplyinper As Integer = 0
        Dim fuelinper As Integer = 0
        Dim totalcalculatedstore As Integer
        Dim totalcalculatedcurrent As Integer
        Dim calculatedper As Integer
        Dim fuelneeded As Integer = 0
        Dim fuelreceived As Integer = 0
        Dim unitsused As Integer = 0
        Dim unitcounted As Integer
        Dim supplyunitsused As Integer = 0
        Dim fuelunitsused As Integer = 0
        Dim moralecounted As Integer = 0
        Dim templist As Integer
        Dim unitnr As Integer
        For unitnr = 0 To game.Data.UnitCounter
            ' PreDef = -1 excludes predefined units, and Historical > -1 limits the walk to units
            ' with a historical entry.
            If game.Data.UnitObj(unitnr).Historical > -1 AndAlso game.Data.UnitObj(unitnr).PreDef = -1 Then
                If game.Data.UnitObj(unitnr).Regime = game.Data.Turn Then
                    totalneeded += game.Data.UnitObj(unitnr).SupplyInReq
                    totalrefilled += game.Data.UnitObj(unitnr).SupplyIn
                    fuelneeded += game.Data.UnitObj(unitnr).FuelRequested
                    fuelreceived += game.Data.UnitObj(unitnr).FuelReceived
                    ' unitcounted is set but never read afterwards in this method.
                    unitcounted = 0
                    totalcalculatedstore = game.HandyFunctionsObj.UnitSupplyStore(unitnr, -1)
                    totalcalculatedcurrent = game.Data.UnitObj(unitnr).Supply
                    ' Units with zero store capacity are skipped, which avoids dividing by zero
                    ' and keeps them out of the supply average. supplyunitsused counts only the
                    ' units that were included.
                    If totalcalculatedstore > 0 Then
                        ' Example: Supply 150 with a store of 200 gives 75. The result is
                        ' truncated to an Integer on assignment.
                        calculatedper = Val(totalcalculatedcurrent * 100 / totalcalculatedstore)
                        supplyinper += calculatedper
                        unitcounted = 1
                        supplyunitsused += 1
                    End If
                    totalcalculatedstore = game.HandyFunctionsObj.UnitMaximumFuelReserve(unitnr)
                    totalcalculatedcurrent = game.Data.UnitObj(unitnr).Fuel
                    ' Fuel follows the same rule: units with no fuel reserve are left out of the
                    ' fuel average.
                    If totalcalculatedstore > 0 Then
                        calculatedper = Val(totalcalculatedcurrent * 100 / totalcalculatedstore)
                        fuelinper += calculatedper
                        unitcounted = 1
                        fuelunitsused += 1
                    End If
                    ' SFCount > -1 means the unit has at least one subformation. Only such units
                    ' contribute vigor.
                    If game.Data.UnitObj(unitnr).SFCount > -1 Then
                        moralecounted += game.HandyFunctionsObj.GetAverageVigor(unitnr)
                        unitcounted = 1
                        unitsused += 1
                    End If
                End If
            End If
        Next
        ' The two store variables are reused here for the overall supply and fuel fill ratios.
        ' Math.Max(1, ...) keeps a zero request from dividing by zero. Example: 300 received of
        ' 400 requested gives 75; 500 of 400 gives 125, which the next lines cap to 100.
        totalcalculatedcurrent = CInt(100 * totalrefilled / Math.Max(1, totalneeded))
        totalcalculatedstore = CInt(100 * fuelreceived / Math.Max(1, fuelneeded))
        If totalcalculatedcurrent > 100 Then totalcalculatedcurrent = 100
        If totalcalculatedstore > 100 Then totalcalculatedstore = 100
        game.Data.TempString(771) = totalcalculatedcurrent.ToString
        ' Chr(13) & Chr(10) places the requested and received figures on separate lines.
        game.Data.TempString(772) = "Supply Requested: " & totalneeded.ToString & Chr(13) & Chr(10) & "Supply In: " & totalrefilled.ToString
        game.Data.TempString(773) = totalcalculatedstore.ToString
        game.Data.TempString(774) = "Fuel Requested: " & fuelneeded.ToString & Chr(13) & Chr(10) & "Fuel In: " & fuelreceived.ToString
        ' Averages are rounded up. Example: fill percentages 75 and 80 over 2 units give 77.5,
        ' stored as 78. With no counted units the result stays 0.
        supplyinper = Math.Ceiling(supplyinper / Math.Max(1, supplyunitsused))
        fuelinper = Math.Ceiling(fuelinper / Math.Max(1, fuelunitsused))
        moralecounted = Math.Ceiling(moralecounted / Math.Max(1, unitsused))
        ' Logging needs SubProduct 1 and both rule variables above 0. RuleVar(957) is the string
        ' list ID, so a missing list (index -1) silently skips it.
        If game.Data.SubProduct = 1 AndAlso (game.Data.RuleVar(957) > 0 And game.Data.RuleVar(499) > 0) Then
            templist = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(957)))
            If templist > -1 Then
                ' Each row holds a label, the regime, a metric name, the round and the value, so
                ' later turns append instead of overwriting.
                game.Data.StringListObj(templist).AddRowWithData("Average unit state", game.Data.Turn.ToString, "Vigor score", game.Data.Round.ToString, moralecounted.ToString)
                game.Data.StringListObj(templist).AddRowWithData("Average unit state", game.Data.Turn.ToString, "Supply% in store", game.Data.Round.ToString, supplyinper.ToString)
                game.Data.StringListObj(templist).AddRowWithData("Average unit state", game.Data.Turn.ToString, "Fuel% in store", game.Data.Round.ToString, fuelinper.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a per-regime loss report to RealTempString(realTempStrSlot) and keeps any text
    ''' already there. mode is not used. A first pass collects loss totals per subformation type; a
    ''' second pass formats them.
    ''' </summary>
    Public Sub ExecHardcodedDC_WriteLossesInRealTempString(ByVal mode As Integer, ByVal realTempStrSlot As Integer)
        Dim temp1k As Integer
        Dim regnr As Integer
        Dim x As Integer
        Dim y As Integer
        Dim pts As Integer
        Dim chunk1 As Integer = realTempStrSlot
        Dim chunk2 As String = game.Data.RealTempString(chunk1)
        ' An existing report gets a line break, so the new block starts on its own line.
        If chunk2.Length > 0 Then chunk2 &= vbCrLf
        ' Every regime index gets its own list, sleeping regimes included, so the sort below never
        ' meets an empty reference.
        Dim templist(game.Data.RegimeCounter + 1) As SimpleList
        For regnr = 0 To game.Data.RegimeCounter
            templist(regnr) = New SimpleList
            If game.Data.RegimeObj(regnr).Sleep = False Then
                For x = 0 To game.Data.SFTypeCounter
                    temp1k = 0
                    ' Loss rows are summed from round 1 to the current round; index 0 is not
                    ' included.
                    For y = 1 To game.Data.Round
                        temp1k += game.Data.RegimeObj(regnr).SLoss(x, y)
                    Next
                    ' Only types with a positive total are added. Id is the type number and Data1
                    ' is the raw count; the weight is that count times the type's Ratio.
                    If temp1k > 0 Then templist(regnr).AddWeight(x, temp1k * game.Data.SFTypeObj(x).Ratio, temp1k, 0, 0, 0, 0, True, False, False)
                Next
            End If
            ' Sorts the regime's list with ReverseSortHighSpeed, which sets the order in which the
            ' report lists the types.
            templist(regnr).ReverseSortHighSpeed(False)
        Next
        For regnr = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(regnr).Sleep = False Then
                chunk2 &= vbCrLf
                ' Sleeping regimes are skipped here as well, so they get no heading.
                chunk2 &= (game.Data.RegimeObj(regnr).Name & " Losses:").ToUpper & vbCrLf
                Dim total As Integer = 0
                Dim totalpts As Integer = 0
                Dim tempval As Boolean = False
                For x = 0 To templist(regnr).Counter
                    temp1k = 0
                    pts = 0
                    ' Example: a raw count of 5 for a type with Ratio 10 and PowerPts 2 prints
                    ' "50x Name (PowPts=10)". The count is scaled by Ratio, but the power points
                    ' use the raw count.
                    temp1k += templist(regnr).Data1(x) * game.Data.SFTypeObj(templist(regnr).Id(x)).Ratio
                    pts += templist(regnr).Data1(x) * game.Data.SFTypeObj(templist(regnr).Id(x)).PowerPts
                    total += temp1k
                    totalpts += pts
                    If temp1k > 0 Then
                        tempval = True
                        chunk2 &= temp1k.ToString & "x " & game.Data.SFTypeObj(templist(regnr).Id(x)).Name & " (PowPts=" & pts.ToString & ")" & vbCrLf
                    End If
                Next
                ' Triggers when the regime has no list entries, or when every entry scaled to 0
                ' through a Ratio of 0.
                If tempval = False Then
                    chunk2 &= "No losses" & vbCrLf
                End If
                chunk2 &= "Total losses in power points=" & totalpts.ToString & vbCrLf
            End If
        Next
        game.Data.RealTempString(chunk1) = chunk2
    End Sub

    ''' <summary>
    ''' slot is an ID and is changed to a list index. For each row of the current regime with a
    ''' positive range, the row is dropped if an enemy-led hex lies within that range of its unit or
    ''' HQ chain. Columns read: 0 is the regime, 1 is a historical number, 8 is the base range and 9
    ''' is the random extra.
    ''' </summary>
    Public Sub ExecHardcodedDC_APReductionTable_EnemyDistance(slot As Integer)
        Dim unittransformedlistnr As Integer
        Dim unitlistslot As Integer
        Dim aimtx As Integer
        Dim aimty As Integer
        Dim addrange As Integer
        Dim addrangedice As Integer
        Dim removeitem As Boolean
        Dim unitnr As Integer
        Dim tempmatrix As AIMatrix
        ' Creates the neighbour table only if it does not exist yet, before any AIMatrix is built
        ' from DC2AIObj.
        If IsNothing(game.DC2AIObj.TempHexNeighbour) = True Then game.DC2AIObj.SetTempHexNeighbours()
        slot = game.HandyFunctionsObj.GetStringListByID(slot)
        ' Runs backwards because RemoveRow shifts the later rows down. Going from Length to 0
        ' means a removal never moves a row that has not yet been visited.
        For unitlistslot = game.Data.StringListObj(slot).Length To 0 Step -1
            unitnr = Val(game.Data.StringListObj(slot).Data(unitlistslot, 0))
            unittransformedlistnr = Val(game.Data.StringListObj(slot).Data(unitlistslot, 1))
            addrange = Val(game.Data.StringListObj(slot).Data(unitlistslot, 8))
            addrangedice = Val(game.Data.StringListObj(slot).Data(unitlistslot, 9))
            ' Column 0 sits in unitnr only for this test. The variable is reused as the unit loop
            ' counter below.
            If unitnr = game.Data.Turn AndAlso addrange + addrangedice > 0 Then
                removeitem = False
                If addrangedice > 0 Then
                    ' Random.Next excludes its upper bound, so the extra range is 0 to
                    ' addrangedice inclusive. Example: base 2 and dice 1 give a range of 2 or 3.
                    addrange += DrawMod.RandyNumber.Next(0, addrangedice + 1)
                End If
                ' Converts the historical number in column 1 to a current unit index.
                unittransformedlistnr = game.HandyFunctionsObj.GetUnitByHistorical(unittransformedlistnr)
                tempmatrix = New AIMatrix(game.DC2AIObj)
                tempmatrix.SetAllValuesTo(0)
                For unitnr = 0 To game.Data.UnitCounter
                    ' Marks the hex of every non-predefined unit of the current regime that is
                    ' either that unit or in its HQ chain.
                    If game.Data.UnitObj(unitnr).PreDef = -1 And game.Data.UnitObj(unitnr).Regime = game.Data.Turn AndAlso (game.HandyFunctionsObj.IsUnitInHQChain(unitnr, unittransformedlistnr) Or unitnr = unittransformedlistnr) Then
                        'same regime and hq chain
                        tempmatrix.Value(game.Data.UnitObj(unitnr).X, game.Data.UnitObj(unitnr).Y) = 1
                    End If
                Next
                tempmatrix.ExpandAllNonZeroValuesForAnyRegime(addrange + 1)
                ' This scan reads map 0, unlike the EventMap-based checks above.
                For aimtx = 0 To game.Data.MapObj(0).MapWidth
                    For aimty = 0 To game.Data.MapObj(0).MapHeight
                        ' A hex counts when its expanded matrix value lies between 1 and
                        ' addrange+1.
                        If tempmatrix.Value(aimtx, aimty) > 0 And tempmatrix.Value(aimtx, aimty) <= addrange + 1 Then
                            ' Only the first unit in a hex's list decides whether the hex is held
                            ' by another regime.
                            If game.Data.MapObj(0).HexObj(aimtx, aimty).UnitCounter > -1 AndAlso game.Data.UnitObj(game.Data.MapObj(0).HexObj(aimtx, aimty).UnitList(0)).Regime <> game.Data.Turn Then
                                'This sector is occupied by an enemy unit
                                removeitem = True
                            End If
                        End If
                    Next
                Next
                If removeitem = True Then
                    'remove unitlistslot
                    game.Data.StringListObj(slot).RemoveRow(unitlistslot)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads rows of the variant list (ID 75 of library libName): column 0 is the name, 1 the
    ''' initial value, 2 the logic to run when on, 3 the logic to run when off, and 6 a group
    ''' number. Each named row is bound to a game slot, and its value and name are written there.
    ''' The matching logic then runs through ExecSetLogic.
    ''' </summary>
    Public Sub ExecHardcodedDC_Variant_Initialize(ByVal libName As String)
        Dim libstringlistslot As Integer
        Dim varstringlistnr As Integer
        Dim unitinhqstringlistnr As Integer
        Dim unitinhqstringlistslot As Integer
        Dim checkstringlistslot As Integer
        'unique items
        Dim newvariant As Integer
        Dim varstringlistslot As Integer
        Dim gameslotnr As Integer
        Dim unittransformedlistnr As Integer
        Dim varlistused As SimpleList
        Dim variantused(9999) As Boolean
        'temporary storage
        Dim varstringlisttempval As Integer
        Dim generaltempstring As String
        Dim generaltempstring2 As String
        Dim generaltempstring3 As String
        Dim generaltempstring4 As String
        Dim generaltempstring5 As String
        'get stringlist ID
        varstringlistnr = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 75, 0, 0)))
        unitinhqstringlistnr = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        checkstringlistslot = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))
        'prepare var
        For varstringlistslot = 0 To 11
            game.Data.VariantEvent(varstringlistslot) = -1
            game.Data.Variants(varstringlistslot) = -1
        Next
        ' This event number is stored as the VariantEvent of every bound row.
        libstringlistslot = game.Data.FindEvent2("VR Basic Lib", 149)
        varlistused = New SimpleList
        For varstringlistslot = 0 To game.Data.StringListObj(varstringlistnr).Length
            generaltempstring = game.Data.StringListObj(varstringlistnr).Data(varstringlistslot, 0)
            varstringlisttempval = Val(game.Data.StringListObj(varstringlistnr).Data(varstringlistslot, 1))
            generaltempstring2 = game.Data.StringListObj(varstringlistnr).Data(varstringlistslot, 2)
            generaltempstring3 = game.Data.StringListObj(varstringlistnr).Data(varstringlistslot, 3)
            generaltempstring4 = game.Data.StringListObj(varstringlistnr).Data(varstringlistslot, 4)
            generaltempstring5 = game.Data.StringListObj(varstringlistnr).Data(varstringlistslot, 5)
            unittransformedlistnr = Val(game.Data.StringListObj(varstringlistnr).Data(varstringlistslot, 6))
            unitinhqstringlistslot = Val(game.Data.StringListObj(varstringlistnr).Data(varstringlistslot, 7))
            ' Names of 0 or 1 characters are skipped, which leaves their Variants entry at -1.
            If generaltempstring.Length > 1 Then
                newvariant = -1 'missing
                ' A game slot already carrying the same name is reused, so running this again
                ' keeps the earlier binding.
                For gameslotnr = 0 To 399
                    If game.Data.GameSlotName(gameslotnr) = generaltempstring Then
                        newvariant = gameslotnr
                        Exit For
                    End If
                Next
                If newvariant = -1 Then
                    'first check: empty name
                    'second check: name containing empty
                    For gameslotnr = 0 To 399
                        ' The first free slot wins: an empty name, or a name containing "empty" in
                        ' any case. For Product 6 with SubProduct 1, any slot not yet claimed
                        ' during this call also qualifies, whatever its name.
                        If game.Data.GameSlotName(gameslotnr) = "" Or InStr(game.Data.GameSlotName(gameslotnr).ToLower, "empty") > 0 Or (game.Data.Product = 6 And game.Data.SubProduct = 1 And varlistused.FindNr(gameslotnr, -1, -1, -1, -1, -1) = -1) Then
                            newvariant = gameslotnr
                            Exit For
                        End If
                    Next
                End If
                If newvariant > -1 Then
                    ' Records the claimed slot so that the Product 6 rule cannot hand it to a
                    ' later row in the same call.
                    varlistused.Add(newvariant, 1, 0, 0, 0, 0, 0, True, False)
                    game.Data.VariantEvent(varstringlistslot) = libstringlistslot
                    game.Data.Variants(varstringlistslot) = newvariant
                    game.Data.GameSlotName(newvariant) = generaltempstring
                    game.Data.GameSlot(newvariant) = varstringlisttempval
                    ' A value above 0 means on. That row's group is marked used and its column 2
                    ' logic runs.
                    If varstringlisttempval > 0 Then
                        'active
                        If unittransformedlistnr > 0 Then
                            'unblock options
                            variantused(unittransformedlistnr) = True
                        End If
                        ExecSetLogic(game.Data.StringListObj(unitinhqstringlistnr).ID, game.Data.StringListObj(checkstringlistslot).ID, generaltempstring2, 0, "")
                    Else
                        'locked
                        If unittransformedlistnr < 1 OrElse variantused(unittransformedlistnr) = False Then
                            ExecSetLogic(game.Data.StringListObj(unitinhqstringlistnr).ID, game.Data.StringListObj(checkstringlistslot).ID, generaltempstring3, 0, "")
                        End If
                    End If
                End If
            End If
        Next 'variant
    End Sub

    ''' <summary>
    ''' Handles a click on variant varSlot after GameSlot has changed. It finds the matching row and
    ''' its group, and checks whether turning the row off would leave its group empty. It then
    ''' undoes the other rows in the group and applies the clicked row, or undoes the clicked row
    ''' when it is off. Example: rows 0 and 1 in group 3, with row 1 clicked on: row 0 runs its
    ''' column 3 logic and its slot is set to 0, then row 1 runs its column 2 logic.
    ''' </summary>
    Public Sub ExecHardcodedDC_Variant_Click(ByVal libName As String, ByVal varSlot As Integer)
        Dim varstringlistnr As Integer
        Dim unitinhqstringlistnr As Integer
        Dim checkstringlistslot As Integer
        Dim generaltempvarstorage As Integer 'storage slot of the clicked variant
        Dim gamecurrentvariantslot As Integer 'current variant
        Dim gametempvariantslot As Integer 'temporary search variable
        Dim libstringlistslot As Integer
        Dim eventnr As Integer
        Dim clickedvarvarliststringslot As Integer
        Dim generaltempstorageslot As Integer
        Dim generaltemplockflag As Integer
        Dim generaltempvarstoragedisplaylock As Integer 'display change locked
        Dim generaltempclickedvariantuses As Integer 'number of variants using the same storage slot
        Dim generaltempclickedvariantvaltotal As Integer 'number of other variants using the same storage slot with val in the game storage
        Dim generaltempclickedvariantvalid As Integer = 0
        Dim generaltempvariantactive As Boolean
        Dim generaltempstring2 As String
        Dim generaltempstring3 As String
        Dim generaltempstring4 As String
        Dim generaltempstring5 As String
        Dim undologic As String
        Dim dologic As String
        Dim generaltempvarvarlistslot As Integer 'variant
        Dim clickedtempstring As String
        'get stringlist ID
        unitinhqstringlistnr = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        checkstringlistslot = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))
        varstringlistnr = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 75, 0, 0)))
        libstringlistslot = game.Data.FindEvent2("VR Basic Lib", 149)

        gamecurrentvariantslot = -1
        ' The row index compared in the loops below comes from Variants(varSlot).
        gamecurrentvariantslot = game.Data.Variants(varSlot)
        generaltempvarstorage = 0
        generaltempvarstoragedisplaylock = 0
        For generaltempvarvarlistslot = 0 To game.Data.StringListObj(varstringlistnr).Length
            clickedtempstring = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 0)
            clickedvarvarliststringslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 1))
            generaltempstring2 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 2)
            generaltempstring3 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 3)
            generaltempstring4 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 4)
            generaltempstring5 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 5)
            generaltempstorageslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 6))
            generaltemplockflag = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 7))
            ' Only the matching row sets the group (column 6) and the lock flag (column 7). If no
            ' row matches, the group stays 0 and every later step is skipped.
            If generaltempvarvarlistslot = gamecurrentvariantslot Then
                generaltempvarstorage = generaltempstorageslot
                If generaltemplockflag = 0 Then
                    generaltempvarstoragedisplaylock = 1
                Else
                    generaltempvarstoragedisplaylock = 0
                End If
            End If
        Next
        'check uses
        generaltempclickedvariantuses = 0
        generaltempclickedvariantvaltotal = 0
        ' Counts the rows in the group, and how many rows other than the clicked one have a
        ' nonzero game slot.
        If generaltempvarstorage > 0 Then
            For generaltempvarvarlistslot = 0 To game.Data.StringListObj(varstringlistnr).Length
                clickedtempstring = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 0)
                clickedvarvarliststringslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 1))
                generaltempstring2 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 2)
                generaltempstring3 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 3)
                generaltempstring4 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 4)
                generaltempstring5 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 5)
                generaltempstorageslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 6))
                generaltemplockflag = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 7))
                If generaltempstorageslot = generaltempvarstorage Then
                    generaltempclickedvariantuses += 1
                    If gamecurrentvariantslot <> generaltempvarvarlistslot Then
                        gametempvariantslot = game.Data.Variants(generaltempvarvarlistslot)
                        If game.Data.GameSlot(gametempvariantslot) > 0 Then generaltempclickedvariantvaltotal += 1
                    End If
                End If
            Next
        End If
        'variant available to click
        generaltempvariantactive = False
        For generaltempvarvarlistslot = 0 To game.Data.StringListObj(varstringlistnr).Length
            clickedtempstring = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 0)
            clickedvarvarliststringslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 1))
            generaltempstring2 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 2)
            generaltempstring3 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 3)
            generaltempstring4 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 4)
            generaltempstring5 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 5)
            generaltempstorageslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 6))
            generaltemplockflag = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 7))
            If generaltempvarvarlistslot = gamecurrentvariantslot Then
                generaltempclickedvariantvalid = 1
                ' With a lock flag below 1, turning a shared group's last on row off is not
                ' allowed. This needs GameSlot(varSlot) = 0, more than one row in the group and no
                ' other row on.
                If generaltemplockflag < 1 AndAlso game.Data.GameSlot(varSlot) = 0 AndAlso (generaltempclickedvariantuses > 1 And generaltempclickedvariantvaltotal < 1) Then generaltempclickedvariantvalid = 0
                If generaltempclickedvariantvalid = 1 Then
                    If game.Data.GameSlot(game.Data.Variants(generaltempvarvarlistslot)) <> 0 Then
                        generaltempvariantactive = True
                    End If
                Else
                    'lock invalidated option
                    game.Data.GameSlot(varSlot) = 1
                End If
            End If
        Next
        'undo the variants sharing the storage slot
        If generaltempvarstorage > 0 And generaltempclickedvariantvalid > 0 AndAlso generaltempvarstorage > 0 Then
            For generaltempvarvarlistslot = 0 To game.Data.StringListObj(varstringlistnr).Length
                clickedtempstring = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 0)
                clickedvarvarliststringslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 1))
                generaltempstring2 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 2)
                generaltempstring3 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 3)
                generaltempstring4 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 4)
                generaltempstring5 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 5)
                generaltempstorageslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 6))
                generaltemplockflag = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 7))
                If generaltempstorageslot = generaltempvarstorage Then
                    ' The clicked row is undone when it ends up off; every other row in the group
                    ' is undone when the clicked row ends up on.
                    If (gamecurrentvariantslot = generaltempvarvarlistslot And Not generaltempvariantactive) Or (Not gamecurrentvariantslot = generaltempvarvarlistslot And generaltempvariantactive) Then
                        'undo this
                        undologic = generaltempstring3
                        If undologic.Length > 1 Then
                            eventnr = game.Data.FindLibrary("vr_logic_lib")
                            If eventnr > -1 Then
                                ' The logic text is also left in RealTempString(901) before
                                ' ExecSetLogic runs.
                                game.Data.RealTempString(901) = undologic
                                ExecSetLogic(game.Data.StringListObj(unitinhqstringlistnr).ID, game.Data.StringListObj(checkstringlistslot).ID, undologic, 0, "")
                            Else
                                ' If the logic library is missing, only a message box appears; the
                                ' libvar call and the slot reset below still run.
                                MsgBox("vr_logic_lib is not present.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                            End If
                        End If
                        If generaltempstring4.Length > 1 And generaltempstring5.Length > 0 Then
                            ' Runs only when column 4 is longer than 1 character and column 5 is
                            ' non-empty; the value passed is "0".
                            ExecSetLibvar(generaltempstring4, generaltempstring5, "0".ToLower, 0, "")
                        End If
                        ' The undone row's game slot is set to 0, so later clicks see it as off.
                        game.Data.GameSlot(game.Data.Variants(generaltempvarvarlistslot)) = 0
                    End If
                End If
            Next
        End If
        'apply the clicked variant
        If generaltempvariantactive And generaltempvarstorage > 0 And generaltempclickedvariantvalid > 0 AndAlso generaltempvarstorage > 0 Then
            For generaltempvarvarlistslot = 0 To game.Data.StringListObj(varstringlistnr).Length
                clickedtempstring = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 0)
                clickedvarvarliststringslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 1))
                generaltempstring2 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 2)
                generaltempstring3 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 3)
                generaltempstring4 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 4)
                generaltempstring5 = game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 5)
                generaltempstorageslot = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 6))
                generaltemplockflag = Val(game.Data.StringListObj(varstringlistnr).Data(generaltempvarvarlistslot, 7))
                If gamecurrentvariantslot = generaltempvarvarlistslot Then
                    dologic = generaltempstring2
                    If dologic.Length > 1 Then
                        eventnr = game.Data.FindLibrary("vr_logic_lib")
                        If eventnr > -1 Then
                            game.Data.RealTempString(901) = dologic
                            ExecSetLogic(game.Data.StringListObj(unitinhqstringlistnr).ID, game.Data.StringListObj(checkstringlistslot).ID, dologic, 0, "")
                        Else
                            MsgBox("vr_logic_lib is not present.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                        End If
                    End If
                    If generaltempstring4.Length > 1 And generaltempstring5.Length > 0 Then
                        ExecSetLibvar(generaltempstring4, generaltempstring5, "1".ToLower, 0, "")
                    End If
                End If
            Next
        End If
    End Sub

#End Region

End Class
