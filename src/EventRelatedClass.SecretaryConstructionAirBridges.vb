' Builds two report screens for the regime whose turn it is: an overview of public assets under
' construction and an overview of its air bridges. Each method reads rows from string lists in the
' SE_Data library, filters them against the current regime, turns the values into text, and writes
' a subject line, a summary line and a table. Both methods clear and refill the same SE_IO string
' list 391 before passing it to IO_AddTable, so the report drawn last defines its contents. Table
' cells carry hash-delimited click text that offers to jump to a map hex or to show bridge
' details. Before building the table, both methods also switch the editor into inside-tab open
' mode with a fresh one-entry list.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Lists assets whose construction finished this turn and assets still being built, one table
    ''' row each. Two passes fill parallel arrays indexed by num. The first pass takes completed
    ''' entries from report list 361. The second pass takes in-progress assets found for each zone
    ''' the regime owns. The arrays are then copied row by row into the shared table list.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_Construction(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim MiningLib As String = "SE_Data"
        Dim row As Integer
        Dim zoneRow As Integer
        Dim assetRow As Integer
        Dim i As Integer
        Dim mineType As Integer
        Dim resTotal As Integer
        Dim lastProgress As Integer
        Dim miningDisco As Integer
        Dim zones As Integer
        Dim miningRem As Integer
        Dim resRegime As Integer
        Dim resRem As Integer
        Dim zonesVar As Integer
        Dim miningEaseVar As Integer
        Dim miningTypeVar As Integer
        Dim miningReserveVar As Integer
        Dim miningDiscoVar As Integer
        Dim realEventId As Integer
        Dim presentEventId As Integer
        Dim iconresult As Boolean
        Dim hexX As Integer
        Dim hexY As Integer
        Dim headline As String
        Dim hexstring As String
        Dim sortList As SimpleList
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim ownerId As Integer
        ' ownerId is the regime id of the player whose turn it is, and zone column 8 is compared
        ' against it in the second pass. Hex ownership is compared against game.Data.Turn itself
        ' instead.
        ownerId = game.Data.RegimeObj(game.Data.Turn).id
        Dim list149 As Integer
        Dim list166 As Integer
        Dim list241 As Integer
        Dim list196 As Integer
        Dim list204 As Integer
        Dim list287 As Integer
        Dim list167 As Integer
        Dim assetList As Integer
        Dim assetTypeList As Integer
        Dim reportList As Integer
        ' Each lookup resolves a library string list id to its index in StringListObj, and every
        ' later read goes through these indexes.
        Dim list277 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 277, 0, 0))
        Dim list387 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 387, 0, 0))
        Dim list160 As Integer
        Dim zoneList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 123, 0, 0))
        list160 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 160, 0, 0))

        ' Get Obj: Construction
        ' #########################

        zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 123, 0, 0))
        list160 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 160, 0, 0))

        ' Asset rows are read by column: 0 is the key matched against the zone list, 1 the asset
        ' type, 3 and 4 the hex, 7 and 12 the construction totals, 8 the value that separates
        ' finished from running assets, and 11 the value shown as last progress.
        assetList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 148, 0, 0))
        ' Asset type rows are looked up by type number: column 1 is the title, column 2 a level
        ' shown as a Roman numeral suffix, and column 5 must equal 1 in both passes.
        assetTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 144, 0, 0))
        list149 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 149, 0, 0))
        list166 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 166, 0, 0))
        list241 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 241, 0, 0))
        list196 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 196, 0, 0))
        list204 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 204, 0, 0))
        list287 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(MiningLib, 287, 0, 0))
        list167 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))
        reportList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(MiningLib, 361, 0, 0))

        Dim reportTableListId As Integer
        Dim tableHeight As Integer
        Dim actLvl As Integer
        Dim coords As CoordList
        Dim found As Boolean
        Dim assetStatus As Integer
        Dim assetType As Integer
        Dim hexArr As Integer
        Dim constTotal As Integer
        Dim consTotal As Integer
        Dim assetState As Integer
        Dim constNumRem As Integer
        Dim assetNote As String
        Dim assetTypeTitle As String
        Dim assetName As String
        Dim miningEase As Integer
        Dim assetDisco As Integer
        Dim miningReserve As Integer
        Dim assetLevel As Integer

        zonesVar = game.Data.FindLibVar("Zones", MiningLib)
        miningEaseVar = game.Data.FindLibVar("MiningEase", MiningLib)
        miningTypeVar = game.Data.FindLibVar("MiningType", MiningLib)
        miningReserveVar = game.Data.FindLibVar("MiningReserve", MiningLib)
        miningDiscoVar = game.Data.FindLibVar("MiningDiscovery", MiningLib)

        iconresult = False

        headline = "Construction Overview"
        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(headline, -3, 12, 700, IO_ColNr.Black, IO_FontNr.SmallHeader)

        ' These parallel arrays have room for 10000 rows. num holds the index of the last filled
        ' slot, so it starts at -1 and the row count is num + 1. CompletedNum counts only rows
        ' added by the first pass.
        Dim ZoneArray(9999) As String
        Dim ConstArray(9999) As String
        Dim ProgressArray(9999) As String
        Dim HexXArray(9999) As Integer
        Dim IconArray(9999) As String
        Dim HexYArray(9999) As Integer
        Dim num As Integer = -1
        Dim CompletedNum As Integer = 0

        sortList = New SimpleList

        ' First pass: a report row is used only when its column 1 is 4 and its column 0 is below
        ' 1000000. That column 0 value is then passed with column 9 to GetData to reach the
        ' matching asset's fields.
        For row = 0 To game.Data.StringListObj(reportList).Length
            resRegime = CInt(Val(game.Data.StringListObj(reportList).Data(row, 1)))
            If resRegime = 4 Then
                resRem = CInt(Val(game.Data.StringListObj(reportList).Data(row, 0)))
                If resRem < 1000000 Then
                    miningRem = CInt(Val(game.Data.StringListObj(assetList).GetData(9, resRem, 8)))
                    resTotal = CInt(Val(game.Data.StringListObj(assetList).GetData(9, resRem, 1)))
                    zones = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, resTotal, 5)))
                    ' An asset counts as completed when its column 8 is below 1 and its type's
                    ' column 5 is 1, which is the same level the second pass requires.
                    If miningRem < 1 And zones = 1 Then
                        hexX = CInt(Val(game.Data.StringListObj(assetList).GetData(9, resRem, 3)))
                        hexY = CInt(Val(game.Data.StringListObj(assetList).GetData(9, resRem, 4)))

                        ' Entries with negative coordinates are dropped. Entries on a hex held by
                        ' another regime are skipped by Continue For before num is advanced, so no
                        ' empty slot is left in the arrays.
                        If hexX > -1 And hexY > -1 Then
                            If game.Data.MapObj(0).HexObj(hexX, hexY).Regime <> game.Data.Turn Then Continue For
                            num += 1
                            CompletedNum += 1

                            mineType = CInt(Val(game.Data.StringListObj(assetList).GetData(9, resRem, 0)))
                            resTotal = CInt(Val(game.Data.StringListObj(assetList).GetData(9, resRem, 1)))
                            miningDisco = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, resTotal, 2)))
                            lastProgress = CInt(Val(game.Data.StringListObj(assetList).GetData(9, resRem, 11)))

                            assetTypeTitle = game.Data.StringListObj(assetTypeList).GetData(0, resTotal, 1)
                            ZoneArray(num) = assetTypeTitle

                            ' When the type's column 2 is positive, its Roman numeral form is
                            ' appended after a space.
                            If miningDisco > 0 Then
                                ZoneArray(num) += " " + game.HandyFunctionsObj.GetRomanNumerical(miningDisco)
                            End If

                            ' Completed rows show the fixed texts "0 turns" and "Completed"
                            ' instead of computed progress.
                            ProgressArray(num) = "0 turns"
                            ConstArray(num) = "Completed"
                            HexXArray(num) = hexX
                            HexYArray(num) = hexY
                            IconArray(num) = game.Data.StringListObj(zoneList).GetData(0, mineType, 7)
                        End If

                    End If

                End If
            End If
        Next


        ' Second pass: for each zone row whose column 8 equals ownerId, scan every asset row whose
        ' column 0 matches that zone's column 0 key.
        For zoneRow = 0 To game.Data.StringListObj(zoneList).Length
            mineType = CInt(Val(game.Data.StringListObj(zoneList).Data(zoneRow, 0)))
            miningRem = CInt(Val(game.Data.StringListObj(zoneList).Data(zoneRow, 8)))
            If miningRem = ownerId Then

                ' actLvl is fixed at 1, so only asset types whose column 5 is 1 produce rows.
                actLvl = 1
                coords = New CoordList
                found = False
                For assetRow = 0 To game.Data.StringListObj(assetList).Length
                    If CInt(game.Data.StringListObj(assetList).Data(assetRow, 0)) = mineType Then
                        ' Keys of 0 or less are excluded even when they match the zone.
                        If CInt(game.Data.StringListObj(assetList).Data(assetRow, 0)) > 0 Then
                            assetStatus = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 8)))
                            assetType = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 1)))
                            hexX = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 3)))
                            hexY = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 4)))
                            hexArr = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 6)))
                            constTotal = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 7)))
                            consTotal = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 12)))
                            assetState = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 5)))
                            constNumRem = CInt(Val(game.Data.StringListObj(assetList).Data(assetRow, 11)))
                            assetNote = game.Data.StringListObj(assetList).Data(assetRow, 10)

                            'Get Type & Zones
                            assetName = game.Data.StringListObj(assetTypeList).GetData(0, assetType, 1)

                            miningEase = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 3)))
                            assetDisco = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 2)))
                            miningReserve = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 4)))

                            assetLevel = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 5)))

                            If actLvl = assetLevel Then
                                headline = ""

                                ' Assets whose column 8 is below 1 get no row here. Only assets
                                ' with 1 or more are listed as under construction.
                                If assetStatus < 1 Then
                                    If assetState = -2 Then
                                        headline = "Closed"
                                    ElseIf assetState = -1 Then
                                        headline = "Mothball"
                                    ElseIf assetState = 0 Then
                                        headline = "Starting"
                                    Else
                                        headline = constNumRem.ToString + "%"
                                    End If
                                Else
                                    num += 1
                                    ZoneArray(num) = assetName

                                    If assetDisco > 0 Then
                                        ZoneArray(num) += " " + game.HandyFunctionsObj.GetRomanNumerical(assetDisco)
                                    End If

                                    ' Remaining turns equal column 7 minus column 12 divided by
                                    ' 100, rounded to one decimal. For example, 5 and 250 give 500
                                    ' - 250 = 250, which shows as "2.5 turns".
                                    constTotal *= 100
                                    constTotal -= consTotal
                                    ProgressArray(num) = Math.Round(constTotal / 100, 1).ToString + " turns"
                                    ' Column 11 is shown as it stands, under the Last Progress
                                    ' header.
                                    ConstArray(num) = constNumRem.ToString
                                    HexXArray(num) = hexX
                                    HexYArray(num) = hexY
                                    ' The first cell's text comes from column 7 of the zone list
                                    ' row for this asset's zone key.
                                    IconArray(num) = game.Data.StringListObj(zoneList).GetData(0, mineType, 7)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next

        sortList.Sort()

        Dim curPos As Integer
        ' Vertical layout: the summary line sits at 40, OldY becomes 65, and the table top ends at
        ' 65 + 20 - 10 = 75.
        curPos = 40

        ' The in-construction count is the total row count minus the completed rows. For example,
        ' num = 4 with CompletedNum = 2 gives 5 - 2 = 3.
        headline = "We have " + (num + 1 - CompletedNum).ToString + " Public Assets in construction."
        If CompletedNum > 0 Then
            headline += " Construction of " + CompletedNum.ToString + " Assets has been completed this turn."
        End If
        IO_AddText(headline, 0, curPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        curPos += 25

        ' Save the Position for later
        Dim oldX As Integer = hexX
        Dim OldY As Integer = curPos

        realEventId = 1
        presentEventId = CheckGetEventByLib("SE_Present", 902, 0, 0)


        ' Turns on inside-tab open mode with a new list holding one entry for realEventId 1. The
        ' air bridge report repeats this setup.
        game.EditObj.UdsInsideTabOpenMode = True

        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(realEventId, 1, 0, 0, 0, 0, 0, True, False)

        hexX = oldX
        curPos = OldY + 20

        ' List 391 is shared with the air bridge report, so Clear must run first to drop the other
        ' report's columns and rows.
        reportTableListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        With game.Data.StringListObj(reportTableListId)

            ' Prep
            .Clear()

            .AddCol(0, "Zone".ToUpper)
            .AddCol(1, "Asset Type".ToUpper)
            .AddCol(2, "Turns Rem.".ToUpper)
            .AddCol(3, "Last Progress".ToUpper)
            .AddCol(4, "Hex".ToUpper)

            .ColValueType(0) = NewEnums.LibVarValueType.Text
            .ColValueType(1) = NewEnums.LibVarValueType.Text
            .ColValueType(2) = NewEnums.LibVarValueType.Text
            .ColValueType(3) = NewEnums.LibVarValueType.Text
            .ColValueType(4) = NewEnums.LibVarValueType.Text

            ' The widths total 800, which fits inside the 820-wide table drawn below.
            .ColWidth(0) = 200
            .ColWidth(1) = 300
            .ColWidth(2) = 125
            .ColWidth(3) = 125
            .ColWidth(4) = 50


            ' Rows run from 0 to num. When nothing was found, num is -1, the loop does not run,
            ' and the table shows only its headers.
            For i = 0 To num
                hexstring = HexXArray(i).ToString + "," + HexYArray(i).ToString
                ' Column 0 (ZONE) receives the zone-list text from IconArray, and column 1 (ASSET
                ' TYPE) receives the type title with its numeral.
                .AddRowWithData(IconArray(i), ZoneArray(i), ProgressArray(i), ConstArray(i), hexstring)
                ' .Length addresses the row just added, because Length serves as the last row
                ' index in the loops here. Every cell of the row gets the same click text carrying
                ' its hex coordinates.
                .TempDesc(.Length, 0) = "Click to go to Hex#HARDXY#" & HexXArray(i).ToString & "#" & HexYArray(i).ToString & "#3"
                .TempDesc(.Length, 1) = "Click to go to Hex#HARDXY#" & HexXArray(i).ToString & "#" & HexYArray(i).ToString & "#3"
                .TempDesc(.Length, 2) = "Click to go to Hex#HARDXY#" & HexXArray(i).ToString & "#" & HexYArray(i).ToString & "#3"
                .TempDesc(.Length, 3) = "Click to go to Hex#HARDXY#" & HexXArray(i).ToString & "#" & HexYArray(i).ToString & "#3"
                .TempDesc(.Length, 4) = "Click to go to Hex#HARDXY#" & HexXArray(i).ToString & "#" & HexYArray(i).ToString & "#3"
            Next

            ' Add Table to the Output
            tableHeight = game.ScreenHeight - 700
            ' The table height is the screen height minus 700, plus 220 when GuiDown is set, and
            ' never below 200. For example, 1080 gives 380, or 600 with GuiDown, while 800 gives
            ' 100, which is raised to 200.
            If game.EditObj.GuiDown Then
                tableHeight = tableHeight + 220
            End If
            If tableHeight < 200 Then
                tableHeight = 200
            End If

            curPos = curPos - 10
            IO_AddTable(reportTableListId, 0, curPos, 820, tableHeight, 25)

        End With

    End Sub

    ''' <summary>
    ''' Lists each air bridge of the current regime whose state is not negative. For each bridge it
    ''' shows a letter code, source and target hexes with their zone text, point values, size and
    ''' damage, and it wires every cell to a hex jump or a bridge detail click.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_AirBridges(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim MiningLib As String = "SE_Data"
        ' This is the id of the Zones hex variable, used to read the zone number stored on each
        ' bridge end hex.
        Dim MiningLibVar As Integer = game.Data.FindLibVar("Zones", MiningLib)

        Dim realEventId As Integer
        Dim eventNr As Integer
        Dim headline As String
        Dim ownerId As Integer
        Dim hexX As Integer
        Dim curPos As Integer
        Dim ioListId As Integer
        Dim bridgeList As Integer
        Dim zoneList As Integer
        Dim tableList As Integer
        Dim rowCount As Integer
        Dim bridgeRow As Integer
        Dim fromHexX As Integer
        Dim fromHexY As Integer
        Dim toHexX As Integer
        Dim toHexY As Integer
        Dim airPoints As Integer
        Dim startPoints As Integer
        Dim damagePct As Integer
        Dim bridgeNr As Integer
        Dim bridgeState As Integer
        Dim bridgeSize As Integer
        Dim fromZone As Integer
        Dim toZone As Integer
        Dim tableHeight As Integer

        'Create the Header
        ioListId = CheckStringlistID("SE_IO", 158, 0, 0)

        ownerId = game.Data.RegimeObj(game.Data.Turn).id

        ' Bridge rows hold the owner in column 0, the source and target hexes in columns 1 to 4,
        ' and the point values, damage, bridge number, state and size in columns 5 to 10.
        bridgeList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 534, 0, 0))

        zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(MiningLib, 123, 0, 0))

        headline = "Air Bridge Overview"
        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(headline, -3, 12, 700, IO_ColNr.Black, IO_FontNr.SmallHeader)

        rowCount = 0
        curPos = 40
        headline = "Here is an overview of all active and ordered Air Bridges."
        IO_AddText(headline, 0, curPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        curPos = curPos + 25

        ' Save the Position for later
        Dim oldX As Integer = hexX
        Dim OldY As Integer = curPos

        realEventId = 1
        ' The SE_Present event number is placed into the detail click text of each row.
        eventNr = CheckGetEventByLib("SE_Present", 850, 0, 0)

        game.EditObj.UdsInsideTabOpenMode = True

        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(realEventId, 1, 0, 0, 0, 0, 0, True, False)

        hexX = oldX
        curPos = OldY + 20

        ' This is the same shared list 391 used by the construction report, so it is cleared
        ' before the columns are redefined.
        tableList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        With game.Data.StringListObj(tableList)

            ' Prep
            .Clear()

            .AddCol(0, "CODE".ToUpper)
            .AddCol(1, "From Zone".ToUpper)
            .AddCol(2, "To Zone".ToUpper)
            .AddCol(3, "Current".ToUpper)
            .AddCol(4, "Start".ToUpper)
            .AddCol(5, "Next".ToUpper)
            .AddCol(6, "Size".ToUpper)
            .AddCol(7, "Dam.".ToUpper)

            .ColValueType(0) = NewEnums.LibVarValueType.Text
            .ColValueType(1) = NewEnums.LibVarValueType.Text
            .ColValueType(2) = NewEnums.LibVarValueType.Text
            .ColValueType(3) = NewEnums.LibVarValueType.Number
            .ColValueType(4) = NewEnums.LibVarValueType.Number
            .ColValueType(5) = NewEnums.LibVarValueType.Number
            .ColValueType(6) = NewEnums.LibVarValueType.Number
            .ColValueType(7) = NewEnums.LibVarValueType.Number

            ' The eight widths total 800, which fits inside the 820-wide table.
            .ColWidth(0) = 50
            .ColWidth(1) = 200
            .ColWidth(2) = 200
            .ColWidth(3) = 80
            .ColWidth(4) = 80
            .ColWidth(5) = 80
            .ColWidth(6) = 50
            .ColWidth(7) = 60


            ownerId = game.Data.RegimeObj(game.Data.Turn).id


            For bridgeRow = 0 To game.Data.StringListObj(bridgeList).Length
                ' Only bridges whose column 0 equals the current regime's id are listed.
                If CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 0))) = ownerId Then
                    bridgeState = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 9)))

                    ' Bridges with a negative state are skipped entirely.
                    If bridgeState > -1 Then
                        Dim CODE As String
                        Dim From As String
                        Dim Target As String
                        Dim First As String
                        Dim Curr As String
                        Dim Nex As String
                        Dim Size As String
                        Dim Damage As String

                        CODE = ""
                        From = ""
                        Target = ""
                        First = ""
                        Curr = ""
                        Nex = ""
                        Size = ""
                        Damage = ""

                        fromHexX = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 1)))
                        fromHexY = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 2)))
                        toHexX = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 3)))
                        toHexY = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 4)))
                        airPoints = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 5)))
                        startPoints = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 6)))
                        damagePct = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 7)))
                        bridgeNr = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 8)))
                        bridgeState = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 9)))
                        bridgeSize = CInt(Val(game.Data.StringListObj(bridgeList).Data(bridgeRow, 10)))

                        ' The CODE column shows the bridge number converted to its letter form.
                        CODE = game.HandyFunctionsObj.CovertNumberToLetter(bridgeNr)


                        ' The source shows "** Lost **" unless the current regime holds that hex.
                        If (game.Data.MapObj(0).HexObj(fromHexX, fromHexY).Regime = game.Data.Turn) Then
                            fromZone = game.Data.MapObj(0).HexObj(fromHexX, fromHexY).GetHexLibVarValue(MiningLibVar)

                            ' With a positive zone, the cell reads the zone list's column 7 text
                            ' followed by "(12,7)"-style coordinates. Otherwise it reads just
                            ' "12,7".
                            If fromZone > 0 Then
                                Dim horizString = game.Data.StringListObj(zoneList).GetData(0, fromZone, 7)
                                From = horizString & "(" & fromHexX.ToString & "," & fromHexY.ToString & ")"
                            Else
                                From = fromHexX.ToString + "," + fromHexY.ToString
                            End If

                        Else
                            From = "** Lost **"

                        End If


                        ' The target needs only some owner (Regime > -1), so a target held by
                        ' another regime still shows its zone, and only an unowned target shows
                        ' "** Lost **".
                        If game.Data.MapObj(0).HexObj(toHexX, toHexY).Regime > -1 Then
                            toZone = game.Data.MapObj(0).HexObj(toHexX, toHexY).GetHexLibVarValue(MiningLibVar)
                            If toZone > 0 Then
                                Dim horizString = game.Data.StringListObj(zoneList).GetData(0, toZone, 7)
                                Target = horizString & "(" & toHexX.ToString & "," & toHexY.ToString & ")"
                            Else
                                Target = toHexX.ToString + "," + toHexY.ToString
                            End If
                        Else
                            Target = "** Lost **"
                        End If


                        ' The CURRENT column receives bridge column 5, and the START column
                        ' receives bridge column 6.
                        First = airPoints.ToString
                        Curr = startPoints.ToString
                        ' The NEXT column is computed by Air_getNextTurnAirPoints for this turn
                        ' and bridge number, not read from the list.
                        Nex = game.HandyFunctionsObj.Air_getNextTurnAirPoints(game.Data.Turn, bridgeNr).ToString
                        Size = bridgeSize.ToString
                        Damage = damagePct.ToString + "%"


                        ' Only the first eight values fall into defined columns; the rest are
                        ' empty strings.
                        .AddRowWithData(CODE, From, Target, First, Curr, Nex, Size, Damage, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        ' Columns 0 and 3 to 7 carry detail click text holding eventNr and the
                        ' bridge number after the AIRBRIDGENR token. Columns 1 and 2 jump to the
                        ' source and target hexes.
                        .TempDesc(.Length, 0) = "Click for detailed info on this Air Bridge#" + eventNr.ToString + "#AIRBRIDGENR#" + bridgeNr.ToString
                        .TempDesc(.Length, 1) = "Click to go to Air Bridge Source Hex#HARDXY#" & fromHexX.ToString & "#" & fromHexY.ToString & "#3"
                        .TempDesc(.Length, 2) = "Click to go to Air Bridge Target Hex#HARDXY#" & toHexX.ToString & "#" & toHexY.ToString & "#3"
                        .TempDesc(.Length, 3) = "Click for detailed info on this Air Bridge#" + eventNr.ToString + "#AIRBRIDGENR#" + bridgeNr.ToString
                        .TempDesc(.Length, 4) = "Click for detailed info on this Air Bridge#" + eventNr.ToString + "#AIRBRIDGENR#" + bridgeNr.ToString
                        .TempDesc(.Length, 5) = "Click for detailed info on this Air Bridge#" + eventNr.ToString + "#AIRBRIDGENR#" + bridgeNr.ToString
                        .TempDesc(.Length, 6) = "Click for detailed info on this Air Bridge#" + eventNr.ToString + "#AIRBRIDGENR#" + bridgeNr.ToString
                        .TempDesc(.Length, 7) = "Click for detailed info on this Air Bridge#" + eventNr.ToString + "#AIRBRIDGENR#" + bridgeNr.ToString

                    End If
                End If
            Next


            ' Add Table to the Output
            tableHeight = game.ScreenHeight - 700
            ' This is the same height rule as the construction report: screen height minus 700,
            ' plus 220 with GuiDown, with a floor of 200.
            If game.EditObj.GuiDown Then
                tableHeight = tableHeight + 220
            End If
            If tableHeight < 200 Then
                tableHeight = 200
            End If

            curPos = curPos - 10
            IO_AddTable(tableList, 0, curPos, 820, tableHeight, 25)

        End With
    End Sub


End Class
