' Builds three secretary report screens for the regime whose turn it is, each starting with a
' header written through the IO_ helpers. The spies and HQ reports gather per-zone or per-HQ
' figures in SimpleLists, then clear and refill the shared SE_IO table string list 391 and pass it
' to IO_AddTable, with a clickable #HARDXY# description on each row. The prospecting report
' instead scans every map hex into counter arrays indexed by zone id and deposit type, then prints
' one text block per owned zone between a speaker intro and extro. The spies and HQ reports also
' reset the editor's inside-tab open-mode list before laying out their table. All three track
' layout through a running yPos.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Lists each zone with spy figures for the current regime, one table row per zone holding its
    ''' start, lost and current counts.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_Spies(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim LibName As String = "SE_Data"
        Dim ioStringListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim ownerRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim cocouple As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 277, 0, 0))
        Dim regimeOwnedStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 387, 0, 0))
        Dim zoneStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 123, 0, 0))
        Dim valueStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 160, 0, 0))
        Dim zoneValueStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 288, 0, 0))

        Dim tempstr As String
        tempstr = "Spies Overview"
        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(tempstr, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)

        Dim BestLocs1 As New SimpleList
        ' Each row of list 288 is read as owner regime id, zone id, value type and value. A row is
        ' kept only if its zone exists in column 0 of the zone list, it belongs to the current
        ' regime and its value is positive, so a zero count never creates or overwrites an entry.
        For row = 0 To game.Data.StringListObj(zoneValueStringList).Length
            Dim ownerRegimeId1 As Integer = Val(game.Data.StringListObj(zoneValueStringList).Data(row, 0))
            Dim zoneId As Integer = Val(game.Data.StringListObj(zoneValueStringList).Data(row, 1))
            If game.Data.StringListObj(zoneStringList).FindRow(0, zoneId) > -1 Then
                Dim valueType As String = game.Data.StringListObj(zoneValueStringList).Data(row, 2).ToLower
                Dim value As Integer = Val(game.Data.StringListObj(zoneValueStringList).Data(row, 3))
                If ownerRegimeId1 = ownerRegimeID And value > 0 Then
                    If valueType = "spies" Then
                        ' The three value types fill different slots of one entry per zone: spies
                        ' goes to Weight, spieslost to Data1 and spiesstart to Data2. An existing
                        ' entry is updated in place; otherwise the matching Add call is used.
                        Dim ind As Integer = BestLocs1.FindNr(zoneId, -1, -1, -1, -1, -1)
                        If ind > -1 Then BestLocs1.Weight(ind) = value Else BestLocs1.AddWeight(zoneId, value, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If valueType = "spieslost" Then
                        Dim ind As Integer = BestLocs1.FindNr(zoneId, -1, -1, -1, -1, -1)
                        If ind > -1 Then BestLocs1.Data1(ind) = value Else BestLocs1.AddData(zoneId, 1, value)
                    End If
                    If valueType = "spiesstart" Then
                        Dim ind As Integer = BestLocs1.FindNr(zoneId, -1, -1, -1, -1, -1)
                        If ind > -1 Then BestLocs1.Data2(ind) = value Else BestLocs1.AddData(zoneId, 2, value)
                    End If
                End If
            End If
        Next
        Dim yPos As Integer = 40
        Dim zindex, zoneSP, yPos2 As Integer
        ' Counter is the last index and -1 when empty, which the table check below relies on, so
        ' Counter + 1 is the zone count and an empty list reports 0.
        IO_AddText("There are " & (BestLocs1.Counter + 1).ToString & " Zones where you have (or had) Spies.", 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yPos += 25
        zindex = zoneSP
        ' yPos2 keeps the position after the count line (40 + 25 = 65), so the table is later
        ' placed at 65 + 50 - 10 = 105.
        yPos2 = yPos

        Dim cityNo As Integer = 1
        Dim eventNr As Integer
        eventNr = CheckGetEventByLib("SE_Present", 902, 0, 0)

        ' Resets the editor's inside-tab open-mode list to a single entry with id 1 (cityNo)
        ' before the table is laid out.
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(cityNo, 1, 0, 0, 0, 0, 0, True, False)

        zoneSP = zindex
        yPos = yPos2 + 50

        Dim tableStringList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        Dim regimeOwnedListBox As StringListClass
        regimeOwnedListBox = game.Data.StringListObj(tableStringList)
        ' List 391 is a table buffer that the HQ overview also rebuilds, so it is cleared before
        ' the new columns and rows are added.
        regimeOwnedListBox.Clear()
        'add header
        regimeOwnedListBox.AddCol(0, "Zone Name".ToUpper)
        regimeOwnedListBox.AddCol(1, "Spies Start".ToUpper)
        regimeOwnedListBox.AddCol(2, "Spies Lost".ToUpper)
        regimeOwnedListBox.AddCol(3, "Spies Current.".ToUpper)

        regimeOwnedListBox.ColValueType(0) = NewEnums.LibVarValueType.Text
        regimeOwnedListBox.ColValueType(1) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(2) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(3) = NewEnums.LibVarValueType.Number

        regimeOwnedListBox.ColWidth(0) = 200
        regimeOwnedListBox.ColWidth(1) = 200
        regimeOwnedListBox.ColWidth(2) = 200
        regimeOwnedListBox.ColWidth(3) = 200

        Dim Data3 As Integer

        'add rows
        For index = 0 To BestLocs1.Counter
            Dim zoneId As Integer = BestLocs1.Id(index)
            ' Zone name and city id come from columns 7 and 6 of the zone-list row whose column 0
            ' matches the zone id. A city id of 0 or less leaves locID at -1.
            Dim zonename As String = game.Data.StringListObj(zoneStringList).GetData(0, zoneId, 7)
            ' These slots are read back as they were written in the gathering loop: Data2 is
            ' start, Data1 is lost and Weight is current.
            Dim startSpies As Integer = BestLocs1.Data2(index)
            Dim lostSpies As Integer = BestLocs1.Data1(index)
            Dim currentSpies As Integer = BestLocs1.Weight(index)
            Dim cityId As Integer = Val(game.Data.StringListObj(zoneStringList).GetData(0, zoneId, 6))
            Dim locID As Integer = -1
            If cityId > 0 Then locID = game.HandyFunctionsObj.GetLocationByID(cityId)
            regimeOwnedListBox.AddRowWithData(zonename, startSpies.ToString, lostSpies.ToString, currentSpies.ToString, Data3.ToString)
            If currentSpies < 1 Then
                ' Length is the index of the row just added, so the description attaches to that
                ' row's first cell. A zone with no current spies gets a plain note; otherwise the
                ' row gets a #HARDXY# link to the city hex, or a note when no city location was
                ' found.
                regimeOwnedListBox.TempDesc(regimeOwnedListBox.Length, 0) = "No Spies in Zone"
            ElseIf locID > -1 Then
                regimeOwnedListBox.TempDesc(regimeOwnedListBox.Length, 0) = "Click to go to Zone#HARDXY#" & game.Data.LocObj(locID).X.ToString & "#" & game.Data.LocObj(locID).Y.ToString & "#" & "1"
            Else
                regimeOwnedListBox.TempDesc(regimeOwnedListBox.Length, 0) = "Zone has no City"
            End If
        Next

        ' The table is skipped entirely when no zone qualified.
        If BestLocs1.Counter > -1 Then
            ' Table height grows with screen size: a 1080-pixel screen gives 350, or 570 with
            ' GuiDown. Anything under 200, such as 170 on a 900-pixel screen, is raised to 200.
            Dim tableHeight As Integer = game.ScreenHeight - 730
            If game.EditObj.GuiDown = True Then tableHeight += 220
            If tableHeight < 200 Then tableHeight = 200
            yPos = yPos - 10
            IO_AddTable(tableStringList, 0, yPos, 820, tableHeight, 25)
        End If
    End Sub

    ''' <summary>
    ''' For each zone owned by the current regime, reports which deposit types are close to
    ''' discovery, surely present, of unknown type or already discovered, framed by a speaker intro
    ''' and extro.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_Prospecting(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim LibName As String = "SE_Data"
        Dim ioStringListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim ownerRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim cocouple As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 277, 0, 0))
        Dim regimeOwnedStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 387, 0, 0))
        Dim zoneStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 123, 0, 0))
        Dim valueStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 160, 0, 0))
        Dim zoneValueStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 288, 0, 0))
        Dim valueStringList2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 184, 0, 0))

        ' A leader id for this regime is looked up in list 184. If a character is found for it,
        ' the intro names that leader; otherwise a fallback character is fetched and a generic
        ' intro is used.
        Dim speakerLeaderId As Integer = Val(game.Data.StringListObj(valueStringList2).GetData2(1, 1, 2, ownerRegimeID, 0))
        Dim empireWideEffect As Boolean = False
        Dim speakerID As Integer = Helper_GetCharacterId(ownerRegimeID, 5, speakerLeaderId, 0, -1)

        Dim tempstr, tempstr11, tempstr3, deposit_string As String
        tempstr = "Prospecting overview"
        If speakerID > -1 Then
            Helper_TextIntro(tempstr, 1, speakerLeaderId, 1)
        Else
            speakerID = Helper_GetCharacterId(ownerRegimeID, 8, 0, 0, -1)
            Helper_TextIntro(tempstr, 0, -1, 1)
        End If

        ' This is the highest value in column 0 of the zone list, the largest zone id. The counter
        ' arrays below are indexed directly by zone id, so every hex zone value must lie in 0 to
        ' worstTech.
        Dim worstTech As Integer = game.Data.StringListObj(zoneStringList).GetHighestValue(0, False)

        ' The second dimension is the deposit type. Only types 1 to 5 are named in deposits and
        ' reported below.
        Dim NoOilCounter(worstTech, 9) As Integer
        Dim OilCounter(worstTech, 9) As Integer
        Dim OilCounterLoc_X(worstTech, 9) As Integer
        Dim OilCounterLoc_Y(worstTech, 9) As Integer

        Dim KnownMiningCounter5(worstTech, 9) As Integer
        Dim UnknownMiningCounter(worstTech) As Integer
        Dim WorstMiningEase(worstTech, 9) As Integer


        Dim deposits(9) As String

        deposits(1) = "Oil"
        deposits(2) = "Metal"
        deposits(3) = "Rare Metal"
        deposits(4) = "Radioactives"
        deposits(5) = "Water"

        Dim BestLocs1 As New SimpleList

        Dim zoneSV, MiningEaseV, MiningTypeV, MiningDiscoveryV As Integer
        zoneSV = game.Data.FindLibVar("Zones", LibName)
        MiningEaseV = game.Data.FindLibVar("MiningEase", LibName)
        MiningTypeV = game.Data.FindLibVar("MiningType", LibName)
        MiningDiscoveryV = game.Data.FindLibVar("MiningDiscovery", LibName)

        Dim zoneSP, MiningTypeP, MiningDiscoveryP As Integer
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                zoneSP = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneSV)
                MiningDiscoveryP = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningDiscoveryV)
                MiningTypeP = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningTypeV)
                If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn And zoneSP > 0 And MiningTypeP > 0 Then
                    Dim tempMiningDiscovery, tempMiningEase, tempZone As Integer
                    ' Here tempMiningDiscovery holds the hex's MiningType (the deposit type
                    ' index), and tempMiningEase holds its MiningDiscovery value.
                    tempMiningDiscovery = MiningTypeP
                    tempMiningEase = MiningDiscoveryP
                    tempZone = zoneSP
                    ' The discovery value puts each hex in one bucket: 0 or less counts as already
                    ' discovered, 1-499 as close to discovery, 500-1999 as surely present, and
                    ' 2000 or more as unknown type. For example, 300 is close and 1500 is surely
                    ' present. Only hexes with a positive value add the zone to BestLocs1.
                    If tempMiningEase > 0 Then
                        BestLocs1.AddWeight(tempZone, 1, 0, 0, 0, 0, 0, True, False, False)
                        If tempMiningEase >= 2000 Then
                            UnknownMiningCounter(tempZone) += 1
                        ElseIf tempMiningEase >= 500 Then
                            KnownMiningCounter5(tempZone, tempMiningDiscovery) += 1
                            ' WorstMiningEase keeps the lowest value seen per zone and type, with
                            ' 0 meaning unset.
                            If WorstMiningEase(tempZone, tempMiningDiscovery) = 0 Or WorstMiningEase(tempZone, tempMiningDiscovery) > tempMiningEase Then WorstMiningEase(tempZone, tempMiningDiscovery) = tempMiningEase
                        Else
                            OilCounter(tempZone, tempMiningDiscovery) += 1
                            ' Coordinates are updated only when a close hex lowers that minimum.
                            ' Close values are under 500 and surely-present ones at least 500, so
                            ' the stored X,Y is always that of the lowest-valued close hex of the
                            ' type.
                            If WorstMiningEase(tempZone, tempMiningDiscovery) = 0 Or WorstMiningEase(tempZone, tempMiningDiscovery) > tempMiningEase Then WorstMiningEase(tempZone, tempMiningDiscovery) = tempMiningEase : OilCounterLoc_X(tempZone, tempMiningDiscovery) = x : OilCounterLoc_Y(tempZone, tempMiningDiscovery) = y
                        End If
                    Else
                        NoOilCounter(tempZone, tempMiningDiscovery) += 1
                    End If
                End If
            Next
        Next

        Dim yPos As Integer = 40
        ' Counter + 1 counts the BestLocs1 entries, which only hexes with a positive discovery
        ' value create.
        tempstr = "There are " & (BestLocs1.Counter + 1).ToString & " Zone(s) where we think we can still discover Deposits."
        yPos += IO_AddTextAndReturnHeight(tempstr, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular)
        yPos += 10

        ' AlreadyProcessed marks types already reported for the current zone, so a type listed as
        ' close is not listed again as surely present. It is reset to 0 for every zone.
        Dim AlreadyProcessed(5) As Integer
        For locationStringListRow = 0 To game.Data.StringListObj(zoneStringList).Length
            tempstr = ""
            Dim ownerRegimeId1 As Integer = Val(game.Data.StringListObj(zoneStringList).Data(locationStringListRow, 8))
            ' Only zone-list rows whose column 8 matches the regime id are reported. Column 0
            ' gives the zone id and column 7 the heading name.
            If ownerRegimeId1 = ownerRegimeID Then
                Dim zoneId As Integer = Val(game.Data.StringListObj(zoneStringList).Data(locationStringListRow, 0))
                tempstr3 = game.Data.StringListObj(zoneStringList).Data(locationStringListRow, 7)

                ' oilCounter2 counts close types, oilCounter3 surely-present types, and
                ' oilCounter4 whether unknown deposits exist (0 or 1). Their sum is appended to
                ' the heading.
                Dim oilCounter2 As Integer = 0
                Dim oilCounter3 As Integer = 0
                Dim oilCounter4 As Integer = 0

                For n = 1 To 5
                    AlreadyProcessed(n) = 0
                Next
                For n = 1 To 5
                    If OilCounter(zoneId, n) > 0 Then
                        AlreadyProcessed(n) = 1
                        oilCounter2 += 1
                        If tempstr.Length > 0 Then tempstr += vbNewLine
                        tempstr += "• " & deposits(n) & " Deposits at " & OilCounterLoc_X(zoneId, n).ToString & "," & OilCounterLoc_Y(zoneId, n).ToString & " are close to being discovered."
                    End If
                Next
                For n = 1 To 5
                    If KnownMiningCounter5(zoneId, n) > 0 And AlreadyProcessed(n) = 0 Then
                        AlreadyProcessed(n) = 1
                        oilCounter3 += 1
                        If tempstr.Length > 0 Then tempstr += vbNewLine
                        tempstr += "• We are sure some " & deposits(n) & " Deposits are present somewhere."
                    End If
                Next

                deposit_string = ""
                For n = 1 To 5
                    ' Discovered hexes are listed with their count and a plural ending. For
                    ' example, 2 Metal and 1 Water give "2 Metal Deposit Hexes, 1 Water Deposit
                    ' Hex".
                    If NoOilCounter(zoneId, n) > 0 Then
                        If deposit_string.Length > 0 Then deposit_string += ", "
                        deposit_string += NoOilCounter(zoneId, n).ToString & " " & deposits(n) & " Deposit Hex"
                        If NoOilCounter(zoneId, n) > 1 Then deposit_string += "es"
                    End If
                Next

                If UnknownMiningCounter(zoneId) > 0 Then
                    If tempstr.Length > 0 Then tempstr += vbNewLine
                    oilCounter4 += 1
                    ' The word "further" is used when any typed or discovered deposit was already
                    ' mentioned for this zone.
                    If oilCounter2 + oilCounter3 > 0 Or deposit_string.Length > 0 Then
                        tempstr += "• We are sure some further Deposits (unknown type) are present somewhere."
                    Else
                        tempstr += "• We are sure some Deposits (unknown type) are present somewhere."
                    End If
                End If
                ' With no close, surely-present or unknown deposits, the text says nothing more
                ' can be found. A zone with only discovered hexes therefore shows the discovered
                ' list followed by this line.
                If tempstr.Length < 1 Then tempstr += "We are sure we cannot discover any further Deposits in this Zone."

                If deposit_string.Length > 0 Then
                    deposit_string = "We already discovered " & deposit_string & "."
                    tempstr = deposit_string & vbNewLine & tempstr
                End If
                ' For example, one close type, one surely-present type and unknown deposits turn
                ' the heading into the zone name plus " (3)". Discovered hexes do not count.
                If oilCounter2 + oilCounter3 + oilCounter4 > 0 Then tempstr3 += " (" & (oilCounter2 + oilCounter3 + oilCounter4).ToString & ")"
                yPos += IO_AddTextAndReturnHeight(tempstr3, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                yPos += 5
                yPos += IO_AddTextAndReturnHeight(tempstr, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular)
                yPos += 10

            End If
        Next
        ' Removes the trailing 10-pixel gap left after the last zone before the extro is placed.
        yPos -= 10
        ' The extro names the leader only when the looked-up leader id is positive, whether or not
        ' a character was found for the intro.
        If speakerLeaderId > 0 Then
            tempstr11 = Helper_TextExtro(1, speakerLeaderId)
        Else
            tempstr11 = Helper_TextExtro(0, -1)
        End If
        IO_AddText(tempstr11, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Tabulates every HQ of the current regime: its subordinates' manpower split, combat power and
    ''' troop-weighted averages of experience, morale and historical value 81, with one clickable
    ''' row per HQ.
    ''' </summary>
    Public Sub ExecHardcodedStory_Secretary_HQsOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim LibName As String = "SE_Data"
        Dim ioStringListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim ownerRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim cocouple As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 277, 0, 0))
        Dim regimeOwnedStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 387, 0, 0))
        Dim zoneStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 123, 0, 0))
        Dim valueStringList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibName, 160, 0, 0))

        Dim tab As Integer = 1
        ' Both branches leave tab at 0: a stored 0 keeps it, and any other SUBTAB5 value is reset
        ' to 0, so openMode below is 1.
        tab = Val(CheckUDSKey("SUBTAB5", "", 0, 0))
        Dim defaulttab As Boolean = False
        If tab = 0 Then defaulttab = True
        If defaulttab = False Then tab = 0

        Dim tempstr As String
        tempstr = "HQs Overview"

        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(tempstr, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)
        'create a list of HQs
        Dim HQList As New SimpleList
        Dim HQList2 As New SimpleList
        For unit As Integer = 0 To game.Data.UnitCounter
            Dim historicalId As Integer = game.Data.UnitObj(unit).Historical
            ' An HQ qualifies when it is not predefined (PreDef -1), is flagged IsHQ, belongs to
            ' the current turn's regime and has a historical unit. SHQ-type historical units get
            ' group 1; all others get group 2.
            If game.Data.UnitObj(unit).PreDef = -1 And game.Data.UnitObj(unit).IsHQ = True And game.Data.UnitObj(unit).Regime = game.Data.Turn And historicalId > -1 Then
                Dim leaderId As Integer = game.Data.HistoricalUnitObj(historicalId).ID
                Dim unitgroup As Integer
                If game.Data.HistoricalUnitObj(historicalId).Type = tHistUnitType.SHQ Then unitgroup = 1 Else unitgroup = 2
                Dim totcount As Integer = 0
                Dim inftot As Integer = 0
                Dim inftotspend As Integer = 0
                Dim offtot As Integer = 0
                Dim deftot As Integer = 0
                Dim eqptotspend As Integer = 0
                Dim xptot As Integer = 0
                Dim mortot As Integer = 0
                Dim hungtot As Integer = 0
                Dim sftot As Integer = 0
                For sfloop2 = 0 To game.Data.UnitCounter
                    Dim historicalId2 As Integer = game.Data.UnitObj(sfloop2).Historical
                    ' Subordinates are non-HQ units whose HQ field equals this unit's index. Units
                    ' without a historical unit are skipped.
                    If game.Data.UnitObj(sfloop2).HQ = unit And game.Data.UnitObj(sfloop2).IsHQ = False And historicalId2 > -1 Then
                        Dim leaderId2 As Integer = game.Data.HistoricalUnitObj(historicalId2).ID
                        Dim commander As Integer = game.Data.HistoricalUnitObj(historicalId2).GiveHisVarValue(81)
                        sftot = 0
                        For sfloop = 0 To game.Data.UnitObj(sfloop2).SFCount
                            Dim sfid As Integer = game.Data.UnitObj(sfloop2).SFList(sfloop)
                            Dim sftype As Integer = game.Data.SFObj(sfid).Type
                            Dim sfqty As Integer = game.Data.SFObj(sfid).Qty
                            sftot += sfqty

                            ' Each subformation's quantity times its type's Ratio goes to one
                            ' bucket. All of it goes to equipment when the subordinate's
                            ' historical value 11 is positive; otherwise unit group 0 goes to
                            ' infantry and other groups to the remaining bucket.
                            If game.Data.HistoricalUnitObj(historicalId2).GiveHisVarValue(11) > 0 Then
                                eqptotspend += sfqty * game.Data.SFTypeObj(sftype).Ratio
                            ElseIf game.Data.SFTypeObj(sftype).UnitGroup = 0 Then
                                inftot += sfqty * game.Data.SFTypeObj(sftype).Ratio
                            Else
                                inftotspend += sfqty * game.Data.SFTypeObj(sftype).Ratio
                            End If

                            Dim hpext, hpdef, hapext, hapdef As Integer
                            hapext = 0
                            hapdef = 0
                            hpext = 0
                            hpdef = 0
                            ' Off and Def use the best of the ten attack and hit-point entries,
                            ' with hit points scaled as a percentage. For example, 10 troops with
                            ' attack 40 and hit points 50 add CInt(10 * 40 * 0.5) = 200.
                            For n = 0 To 9
                                If game.Data.SFTypeObj(sftype).AttackPower(n) > hapext Then hapext = game.Data.SFTypeObj(sftype).AttackPower(n)
                                If game.Data.SFTypeObj(sftype).AttackPowerDef(n) > hapdef Then hapdef = game.Data.SFTypeObj(sftype).AttackPowerDef(n)
                                If game.Data.SFTypeObj(sftype).HitPoints(n) > hpext Then hpext = game.Data.SFTypeObj(sftype).HitPoints(n)
                                If game.Data.SFTypeObj(sftype).HitPointsDef(n) > hpdef Then hpdef = game.Data.SFTypeObj(sftype).HitPointsDef(n)
                            Next

                            offtot += CInt(sfqty * hapext * (hpext / 100))
                            deftot += CInt(sfqty * hapdef * (hpdef / 100))

                        Next

                        ' XP, morale and value 81 are weighted by each subordinate's troop count,
                        ' then divided by the total. For example, 20 troops at XP 30 and 10 at XP
                        ' 60 give (600 + 600) / 30 = 40.
                        Dim unitno As Integer = sfloop2
                        Dim sfcount3 As Integer = sftot
                        Dim xpcount3 As Integer = game.HandyFunctionsObj.GetAverageXp(unitno)
                        Dim morcount3 As Integer = game.HandyFunctionsObj.GetAverageMor(unitno)

                        'compute average xp of HQ
                        xptot += xpcount3 * sfcount3
                        mortot += morcount3 * sfcount3
                        hungtot += commander * sfcount3
                        totcount += sfcount3

                    End If
                Next
                ' With no subordinate troops the sums are already 0, so skipping the division
                ' leaves all three averages at 0 and avoids dividing by zero.
                If totcount > 0 Then
                    xptot = CInt(xptot / totcount)
                    mortot = CInt(mortot / totcount)
                    hungtot = CInt(hungtot / totcount)
                End If

                ' The two lists hold one HQ's figures under the same id and weight. The row loop
                ' pairs entry n of each, so both must be filled in step and sorted the same way.
                HQList.Add(unit, unitgroup, inftot, inftotspend, offtot, deftot, eqptotspend, False, False)
                HQList2.Add(unit, unitgroup, xptot, mortot, hungtot, 0, 0, False, False)
            End If
        Next
        HQList.Sort()
        HQList2.Sort()

        Dim yPos As Integer = 40
        tempstr = "There are " & (HQList.Counter + 1).ToString & " HQs in your control."
        IO_AddText(tempstr, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yPos += 25
        Dim zoneSP As Integer
        Dim zindex As Integer
        Dim yPos2 As Integer
        zindex = zoneSP
        yPos2 = yPos

        Dim cityNo As Integer = 1
        Dim eventNr As Integer
        eventNr = CheckGetEventByLib("SE_Present", 907, 0, 0)

        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(cityNo, 1, 0, 0, 0, 0, 0, True, False)

        Dim openMode As Integer
        If tab = 0 Then openMode = 1 Else openMode = 0
        ' The Core Data button writes UDS key SUBTAB5 and is drawn at x = zoneSP, which is still 0
        ' here.
        IO_AddButton("Core Data", zoneSP, yPos, 185, "SUBTAB5", 0, openMode, "Present Core Data on our HQs", cityNo, 3)

        zoneSP = zindex

        yPos = yPos2 + 50

        Dim tableStringList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        Dim regimeOwnedListBox As StringListClass = game.Data.StringListObj(tableStringList)
        ' This is the same table buffer 391 that the spies report uses, emptied before the HQ
        ' columns are defined.
        regimeOwnedListBox.clear()
        'add header
        regimeOwnedListBox.AddCol(0, "HQ Name".ToUpper)
        regimeOwnedListBox.AddCol(1, "Posture".ToUpper)
        regimeOwnedListBox.AddCol(2, "Mil".ToUpper)
        regimeOwnedListBox.AddCol(3, "Inf".ToUpper)
        regimeOwnedListBox.AddCol(4, "Eqp".ToUpper)
        regimeOwnedListBox.AddCol(5, "Off".ToUpper)
        regimeOwnedListBox.AddCol(6, "Def".ToUpper)
        regimeOwnedListBox.AddCol(7, "XP".ToUpper)
        regimeOwnedListBox.AddCol(8, "MOR".ToUpper)
        regimeOwnedListBox.AddCol(9, "Hunger".ToUpper)

        regimeOwnedListBox.ColValueType(0) = NewEnums.LibVarValueType.Text
        regimeOwnedListBox.ColValueType(1) = NewEnums.LibVarValueType.Text
        regimeOwnedListBox.ColValueType(2) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(3) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(4) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(5) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(6) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(7) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(8) = NewEnums.LibVarValueType.Number
        regimeOwnedListBox.ColValueType(9) = NewEnums.LibVarValueType.Number


        regimeOwnedListBox.ColWidth(0) = 260
        regimeOwnedListBox.ColWidth(1) = 120
        regimeOwnedListBox.ColWidth(2) = 60
        regimeOwnedListBox.ColWidth(3) = 60
        regimeOwnedListBox.ColWidth(4) = 60
        regimeOwnedListBox.ColWidth(5) = 60
        regimeOwnedListBox.ColWidth(6) = 60
        regimeOwnedListBox.ColWidth(7) = 40
        regimeOwnedListBox.ColWidth(8) = 40
        regimeOwnedListBox.ColWidth(9) = 40


        'add rows
        For n = 0 To HQList.Counter

            Dim hqId As Integer = HQList.Id(n)
            Dim zonename As String = game.Data.UnitObj(hqId).Name
            ' Names with at least three spaces are split after the third one. For example, "1st
            ' Army Group North" becomes "1st Army Group " with "North" on the next line. A space
            ' at position 1 stops the split.
            Dim pos1 As Integer = InStr(zonename, " ")
            If pos1 > 1 Then
                Dim pos2 As Integer = InStr(pos1 + 1, zonename, " ")
                If pos2 > 1 Then
                    Dim pos3 As Integer = InStr(pos2 + 1, zonename, " ")

                    If pos3 > 1 Then zonename = Left(zonename, pos3) & vbNewLine & Mid(zonename, pos3 + 1)
                End If
            End If

            Dim historicalId As Integer = game.Data.UnitObj(hqId).Historical
            ' Historical value 21 is a leader id. When it is positive, the name comes from column
            ' 1 of the cocouple row with that id and is split after its first space; otherwise the
            ' cell shows SHQ for group-1 HQs, or None.
            Dim leaderId As Integer = game.Data.HistoricalUnitObj(historicalId).GiveHisVarValue(21)

            Dim Data3 As String
            If leaderId > 0 Then
                Data3 = game.Data.StringListObj(cocouple).GetData(0, leaderId, 1)
                pos1 = InStr(Data3, " ")
                If pos1 > 1 Then
                    Data3 = Left(Data3, pos1) & vbNewLine & Mid(Data3, pos1 + 1)
                End If
            ElseIf HQList.Weight(n) = 1 Then
                Data3 = "SHQ"
            Else
                Data3 = "None"
            End If

            Dim Data4, Data5, Data6, Data7, Data8 As Integer
            ' The Mil, Inf, Eqp, Off and Def columns read HQList's Data5 and then Data1 to Data4.
            ' XP, MOR and Hunger read HQList2's Data1 to Data3.
            Data4 = HQList.Data5(n)
            Data5 = HQList.Data1(n)
            Data6 = HQList.Data2(n)
            Data7 = HQList.Data3(n)
            Data8 = HQList.Data4(n)

            Dim Data9, Data10, Data11 As Integer
            Data9 = HQList2.Data1(n)
            Data10 = HQList2.Data2(n)
            Data11 = HQList2.Data3(n)

            regimeOwnedListBox.AddRowWithData(zonename, Data3, Data4.ToString, Data5.ToString, Data6.ToString, Data7.ToString, Data8.ToString, Data9.ToString, Data10.ToString, Data11.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ' The jump link carries the HQ's map X,Y and, after #0#, its unit index.
            regimeOwnedListBox.TempDesc(regimeOwnedListBox.Length, 0) = "Click to go to HQ#HARDXY#" & game.Data.UnitObj(hqId).X.ToString & "#" & game.Data.UnitObj(hqId).Y.ToString & "#0#" & hqId.ToString
        Next

        Dim tableHeight As Integer = game.ScreenHeight - 730
        If game.EditObj.GuiDown = True Then tableHeight += 220
        If tableHeight < 200 Then tableHeight = 200
        yPos = yPos - 10
        ' Uses the same height rule as the spies table, but the 40-pixel rows leave room for the
        ' two-line names and leaders built above.
        IO_AddTable(tableStringList, 0, yPos, 820, tableHeight, 40)

    End Sub

End Class
