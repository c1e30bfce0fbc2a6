' Builds a secretary report page listing the current regime's MTH contracts as a clickable table,
' plus a helper that turns a 64-bit id into a non-negative Int32 seed. The report first scans the
' contracts string list and keeps rows owned by the regime whose turn it is that are either
' running now or start next round, then sorts them. It then clears a shared table string list,
' defines five columns, and adds one row per kept contract, with names taken from the MTH, zone,
' location and map data. Per-cell tooltip strings carry map-jump tags and a hash-delimited
' contract reference tied to the dialogue event looked up at the start. The table is filled
' completely before IO_AddTable draws it below the intro text, using the layout offset built up
' from that text's height.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Renders the page in three steps: the header, a summary sentence whose count comes from the
    ''' filtered list, and then the contract table.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_MTHcontracts(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim scriptTxt As String

        Dim vesselId As Integer
        Dim missionLoc As Integer
        Dim mthId As Integer

        Dim missionType As Integer
        Dim fromHexX As Integer
        Dim fromHexY As Integer
        Dim toHexX As Integer
        Dim toHexY As Integer
        Dim fromRoundNr As Integer
        Dim toRoundNr As Integer

        Dim portPoints_total As Integer
        Dim portPoints_divided As Integer

        Dim comment As String

        Dim argZ As Integer

        Dim a As Integer
        Dim dataRow As Integer

        Dim tempText_1 As String

        Dim tempText_fromLocationName As String
        Dim tempText_toLocationName As String

        Dim TempString As String

        'get secretary name
        Dim libString_DataLib_Player As String = "SE_Data"
        Dim Lib_POI_Points As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim humanLoc As Integer

        Dim lib__MTHs As Integer
        Dim lib__MTHs_DATA As Integer
        Dim lib__GalaxyMap As Integer

        Dim lib__Zones As Integer
        Dim lib__Locations As Integer

        Dim tempInt1 As Integer

        Dim dialogueCode As Integer

        ' Contracts belong to the regime whose turn it is, so column 1 of each contract row is
        ' compared with this id.
        Dim aspPlayerRegime As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim lib__MTH_commands As Integer
        Dim lib__dialogue As Integer
        Dim lib__terms As Integer

        Dim tempList As SimpleList

        Dim tempInt5 As Integer

        Dim lib_hexNameLoc As Integer
        Dim lib_ZonesLoc As Integer
        Dim lib_portPointLoc As Integer

        Dim oldPosition As Integer = 0
        Dim y As Integer
        Dim y2 As Integer

        Dim visibleSpots As Integer
        Dim currentModeCommandLoc As Integer
        Dim fromDateY As Integer
        Dim contractsTableLoc As Integer

        ' Each lookup turns a library name and id into an index into game.Data.StringListObj, and
        ' every later read goes through these indices.
        lib__Zones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libString_DataLib_Player, 123, 0, 0))
        lib__GalaxyMap = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libString_DataLib_Player, 196, 0, 0))
        lib__MTHs = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        lib__MTHs_DATA = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        lib__MTH_commands = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        lib__dialogue = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        lib__terms = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        contractsTableLoc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))
        lib__Locations = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libString_DataLib_Player, 382, 0, 0))
        ' This event id is written into every transport row's click text, next to that contract's
        ' row number.
        dialogueCode = CheckGetEventByLib("SE_Present", 851, 0, 0)

        'title
        scriptTxt = "SUBJECT:"
        IO_AddText(scriptTxt, 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        scriptTxt = "MTH Contracts"
        IO_AddTextAndReturnHeight(scriptTxt, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)

        tempList = New SimpleList()

        ' A row is kept only if it belongs to this regime and its end round is strictly after its
        ' start round, so a contract with equal start and end rounds is never listed.
        For a = 0 To game.Data.StringListObj(contractsTableLoc).Length
            missionLoc = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(a, 1)))
            If missionLoc = aspPlayerRegime Then
                fromRoundNr = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(a, 6)))
                toRoundNr = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(a, 7)))

                If toRoundNr > fromRoundNr Then

                    ' The contract is running when the current round lies within its start and end
                    ' rounds, inclusive; Data1 stays 0.
                    If fromRoundNr <= game.Data.Round And toRoundNr >= game.Data.Round Then
                        tempList.Add(a, toRoundNr, 0, 0, 0, 0, 0, True, False)
                    ElseIf (fromRoundNr <= game.Data.Round + 1) And (toRoundNr >= game.Data.Round) Then
                        ' The key is offset by 10000 (10015 in the example above), which puts
                        ' upcoming contracts' keys above those of running ones while round numbers
                        ' stay below 10000; Data1 = 1 marks the row as awaiting.
                        tempList.Add(a, toRoundNr + 10000, 1, 0, 0, 0, 0, True, False)
                    End If

                End If

            End If

        Next
        tempList.Sort()

        argZ = 40

        ' Counter holds the last index: -1 means the list is empty and 0 means one entry, hence
        ' the +1 in the plural message.
        If tempList.Counter < 0 Then
            scriptTxt = "You do not have any running transport contracts with MTHs." + vbNewLine
        ElseIf tempList.Counter = 0 Then
            scriptTxt = "You have 1 transport contract currently running with an MTH." + vbNewLine
        Else
            scriptTxt = "You have " + (tempList.Counter + 1).ToString + " transport contracts currently running with MTH(s)." + vbNewLine
        End If


        scriptTxt += "Click on any row in the table access details and the options to RENEW or CANCEL." + vbNewLine
        scriptTxt += "Mouse over LogPts to get more detailed info on specific Contract."


        argZ += IO_AddTextAndReturnHeight(scriptTxt, 0, argZ, 800, IO_ColNr.Black, IO_FontNr.Regular)
        ' The vertical offset accumulates from the text height; for example, if the text is 60
        ' high, argZ goes 40 → 100 → 80, then 130 below, then 120 for the table.
        argZ = argZ - 20

        y = oldPosition
        y2 = argZ

        humanLoc = 1

        currentModeCommandLoc = CheckGetEventByLib("SE_Present", 902, 0, 0)
        ' Switches the shared editor into inside-tab open mode, with a fresh list holding a single
        ' entry for humanLoc.
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList()
        game.EditObj.udsInsideTabOpenModeList.Add(humanLoc, 1, 0, 0, 0, 0, 0, True, False)

        oldPosition = y
        argZ = y2 + 50

        ' The same table string list is reused on every call, so Clear empties the old rows and
        ' columns before they are defined again.
        tempInt1 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        With game.Data.StringListObj(tempInt1)
            .Clear()

            .AddCol(0, "MTH Name".ToUpper)
            .AddCol(1, "From".ToUpper)
            .AddCol(2, "To".ToUpper)
            .AddCol(3, "LogPts".ToUpper)

            .AddCol(4, "RoundsLeft".ToUpper)

            .ColValueType(0) = NewEnums.LibVarValueType.Text
            .ColValueType(1) = NewEnums.LibVarValueType.Text
            .ColValueType(2) = NewEnums.LibVarValueType.Text
            .ColValueType(3) = NewEnums.LibVarValueType.Number
            .ColValueType(4) = NewEnums.LibVarValueType.Number


            .ColWidth(0) = 160
            .ColWidth(1) = 220
            .ColWidth(2) = 220
            .ColWidth(3) = 120
            .ColWidth(4) = 80

        End With


        ' Walks the sorted list, so running contracts come first and next-round ones follow.
        For a = 0 To tempList.Counter

            ' Id holds the row index in the contracts table that was stored during filtering.
            dataRow = tempList.Id(a)

            vesselId = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 0)))
            missionLoc = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 1)))
            missionType = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 2))) '1= explore, 2=transport, 3=recon
            fromHexX = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 3)))
            toHexX = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 4)))
            mthId = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 5)))
            fromRoundNr = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 6)))
            toRoundNr = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 7)))
            fromHexY = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 8)))
            toHexY = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 9)))

            ' Column 10 is the ideal logistics figure, and it also serves as the total when the
            ' table has no column 11.
            portPoints_divided = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 10)))
            portPoints_total = portPoints_divided
            comment = ""

            ' Columns 11 and 12 are read only when the table is at least 12 wide; otherwise total
            ' equals ideal, no percentage is shown, and the comment stays empty.
            If game.Data.StringListObj(contractsTableLoc).Width >= 12 Then
                portPoints_total = CInt(Val(game.Data.StringListObj(contractsTableLoc).Data(dataRow, 11)))
                comment = game.Data.StringListObj(contractsTableLoc).Data(dataRow, 12)
            End If


            ' The MTH name is column 3 of the row in lib__MTHs whose column 0 equals vesselId.
            tempText_1 = game.Data.StringListObj(lib__MTHs).GetData(0, vesselId, 3)

            tempText_fromLocationName = ""
            tempText_toLocationName = ""
            ' For explore and recon contracts the From cell shows the mission label, and toHexX
            ' holds a zone id whose name comes from column 7 of the zones list; "???" appears when
            ' no zone row matches.
            If missionType = 1 Then

                tempText_fromLocationName = "Explore"
                fromDateY = game.Data.StringListObj(lib__Zones).FindRow(0, toHexX)
                If fromDateY > -1 Then
                    tempText_toLocationName = game.Data.StringListObj(lib__Zones).Data(fromDateY, 7)
                Else
                    tempText_toLocationName = "???"
                End If


            ElseIf missionType = 3 Then

                tempText_fromLocationName = "Recon"
                fromDateY = game.Data.StringListObj(lib__Zones).FindRow(0, toHexX)
                If fromDateY > -1 Then
                    tempText_toLocationName = game.Data.StringListObj(lib__Zones).Data(fromDateY, 7)
                Else
                    tempText_toLocationName = "???"
                End If

            ElseIf missionType = 2 Then 'transport

                ' The origin name is taken first from the location list entry referenced by the
                ' hex's hexName variable, else from CheckHexName, and a real map location's name
                ' overrides both.
                lib_hexNameLoc = game.Data.FindLibVar("hexName", libString_DataLib_Player)
                lib_ZonesLoc = game.Data.MapObj(0).HexObj(fromHexX, fromHexY).GetHexLibVarValue(lib_hexNameLoc)
                TempString = ""
                If lib_ZonesLoc > 0 Then
                    TempString = game.Data.StringListObj(lib__Locations).GetData(0, lib_ZonesLoc, 1)

                End If
                If TempString.Length > 0 Then
                    tempText_fromLocationName = TempString
                Else
                    tempText_fromLocationName = CheckHexName(fromHexX, fromHexY, fromHexX, fromHexY)
                End If
                If game.Data.MapObj(0).HexObj(fromHexX, fromHexY).Location > -1 Then
                    tempText_fromLocationName = game.Data.LocObj(game.Data.MapObj(0).HexObj(fromHexX, fromHexY).Location).Name
                End If
                ' Names are capped at 15 characters plus a dot, so "Northern Reaches Port" becomes
                ' "Northern Reache." before the coordinates are appended.
                If tempText_fromLocationName.Length > 15 Then
                    tempText_fromLocationName = Left(tempText_fromLocationName, 15) + "."
                End If
                tempText_fromLocationName += "(" + fromHexX.ToString + "," + fromHexY.ToString + ")"

                lib_ZonesLoc = game.Data.MapObj(0).HexObj(toHexX, toHexY).GetHexLibVarValue(lib_hexNameLoc)
                TempString = ""
                If lib_ZonesLoc > 0 Then
                    TempString = game.Data.StringListObj(lib__Locations).GetData(0, lib_ZonesLoc, 1)
                End If

                lib_portPointLoc = game.Data.FindLibVar("portPoints", libString_DataLib_Player)
                ' The origin hex's portPoints value is shown in thousands to one decimal: 12500
                ' gives " [12.5k]", and zero or less gives " [-]".
                tempInt5 = game.Data.MapObj(0).HexObj(fromHexX, fromHexY).GetHexLibVarValue(lib_portPointLoc)


                If tempInt5 > 0 Then
                    tempText_fromLocationName += " [" + (Math.Round(tempInt5 / 1000, 1)).ToString + "k]"
                Else
                    tempText_fromLocationName += " [-]"
                End If

                If TempString.Length > 0 Then
                    tempText_toLocationName = TempString
                Else
                    tempText_toLocationName = CheckHexName(toHexX, toHexY, toHexX, toHexY)
                End If
                ' For the destination, a hex with a map location shows that location's name;
                ' otherwise the name from its Zones variable is used, or "Hex" when it has no
                ' zone, and this replaces the earlier hexName or CheckHexName result.
                If game.Data.MapObj(0).HexObj(toHexX, toHexY).Location > -1 Then
                    tempText_toLocationName = game.Data.LocObj(game.Data.MapObj(0).HexObj(toHexX, toHexY).Location).Name
                Else
                    lib_hexNameLoc = game.Data.FindLibVar("Zones", libString_DataLib_Player)
                    lib_ZonesLoc = game.Data.MapObj(0).HexObj(toHexX, toHexY).GetHexLibVarValue(lib_hexNameLoc)
                    If lib_ZonesLoc > 0 Then
                        tempText_toLocationName = game.Data.StringListObj(lib__Zones).GetData(0, lib_ZonesLoc, 7)
                    Else
                        tempText_toLocationName = "Hex"
                    End If
                End If


                If tempText_toLocationName.Length > 15 Then
                    tempText_toLocationName = Left(tempText_toLocationName, 15) + "."
                End If

                tempText_toLocationName += "(" + toHexX.ToString + "," + toHexY.ToString + ")"

                lib_portPointLoc = game.Data.FindLibVar("portPoints", libString_DataLib_Player)
                ' The same thousands formatting is applied to the destination hex's portPoints.
                lib_ZonesLoc = game.Data.MapObj(0).HexObj(toHexX, toHexY).GetHexLibVarValue(lib_portPointLoc)
                If lib_ZonesLoc > 0 Then
                    tempText_toLocationName += " [" + (Math.Round(lib_ZonesLoc / 1000, 1)).ToString + "k]"
                Else
                    tempText_toLocationName += " [-]"
                End If

            End If

            ' The MTH name gets the same 15-character cap before " MTH" is added.
            If tempText_1.Length > 15 Then
                tempText_1 = Left(tempText_1, 15) + "."
            End If

            tempText_1 += " MTH"


            TempString = portPoints_total.ToString

            ' A percentage appears only when the ideal exceeds the total: total 300 with ideal 400
            ' shows "300 (75%)".
            If portPoints_divided > portPoints_total Then
                TempString += " (" + CInt(100 * portPoints_total / portPoints_divided).ToString + "%)"
            End If

            ' Next-round contracts are flagged with asterisks on both location cells and
            ' "Awaiting" instead of a countdown.
            If tempList.Data1(a) = 1 Then
                tempText_fromLocationName += "*"
                tempText_toLocationName += "*"
                'Awaiting Suggestion
                game.Data.StringListObj(tempInt1).AddRowWithData(tempText_1, tempText_fromLocationName, tempText_toLocationName,
                                                                   TempString, "Awaiting")
            Else
                ' Rounds left is end round minus current round, so a contract ending at round 15
                ' shows 5 at round 10.
                game.Data.StringListObj(tempInt1).AddRowWithData(tempText_1, tempText_fromLocationName, tempText_toLocationName,
                    TempString, (toRoundNr - game.Data.Round).ToString)

            End If

            ' TempDesc(Length, col) addresses the row just appended; column 3 is the LogPts cell's
            ' mouse-over text.
            game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 3) = "Ideal Logistical Points: " _
                + portPoints_divided.ToString


            If comment.Length > 0 Then
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 3) += vbNewLine + comment
            Else
                ' Without a comment the ideal-points text is cleared, so the LogPts tooltip keeps
                ' that text only when a comment exists.
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 3) = ""
            End If

            ' This is a hash-delimited string: visible text, then the dialogue event id, the
            ' CONTRACT tag, and the contracts-table row number that identifies the contract.
            TempString = "Click for detailed information on this Contract#" +
                            dialogueCode.ToString + "#CONTRACT#" + dataRow.ToString

            If missionType = 2 Then
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 0) = TempString
                ' The From and To cells prefix the click text with a MAP tag holding their hex
                ' coordinates, so each cell carries its own map position.
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 1) = "<MAP," +
                    fromHexX.ToString + "," +
                    fromHexY.ToString + ",5,0>" + TempString
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 2) = "<MAP," +
                    toHexX.ToString + "," +
                    toHexY.ToString + ",5,0>" + TempString

                If game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 3).Length > 0 Then
                    game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 3) += vbNewLine
                End If
                ' The click text is put in front of any existing LogPts tooltip, with a line break
                ' between them when that tooltip was not empty.
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 3) = (TempString + vbNewLine +
                    game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 3))

                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 4) = TempString
            Else
                ' Non-transport rows get only this notice in every cell, with no contract
                ' reference and no map tag.
                TempString = "Only Transport Contracts can be inspected in detail and are open to Renew and Cancel."
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 0) = TempString
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 1) = TempString
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 2) = TempString
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 3) = TempString
                game.Data.StringListObj(tempInt1).TempDesc(game.Data.StringListObj(tempInt1).Length, 4) = TempString
            End If
            ' The marker string is set on the table list once per added row.
            game.Data.StringListObj(tempInt1).Description = "<NOBACKUP>"

        Next

        ' The table height follows the screen: at height 900 the value is 170, which becomes 390
        ' with GuiDown or is raised to the 200 minimum otherwise.
        visibleSpots = (game.ScreenHeight - 730)

        If game.EditObj.GuiDown Then
            visibleSpots += 220
        End If

        If visibleSpots < 200 Then
            visibleSpots = 200
        End If

        argZ -= 10
        ' Draws the filled table 820 wide, with the height computed above and 25 as the final
        ' argument.
        IO_AddTable(tempInt1, 0, argZ, 820, visibleSpots, 25)

    End Sub


    ''' <summary>
    ''' Mixes all 64 bits of the id through alternating xor-shift and multiply steps so that nearby
    ''' ids give unrelated seeds.
    ''' </summary>
    Public Function SteamIdToIntSeed(ByVal id As ULong) As Integer
        Dim bits As UInteger
        Dim hash As ULong = id
        hash = hash Xor (hash >> 30)
        hash *= 13787848793156543929UL
        hash = hash Xor (hash >> 27)
        hash *= 10723151780598845931UL
        hash = hash Xor (hash >> 31)
        ' Folds the high half into the low half by xor and keeps the low 32 bits.
        bits = CUInt((hash Xor (hash >> 32)) And &HFFFFFFFFUL)
        ' Clearing the sign bit keeps the seed between 0 and Integer.MaxValue, which lets CInt
        ' convert it without overflow.
        Return CInt(bits And CUInt(Integer.MaxValue))
    End Function
End Class
