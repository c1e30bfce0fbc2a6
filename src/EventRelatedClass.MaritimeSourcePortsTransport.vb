' Builds maritime port and landing-zone choices around a sea zone and renders the dialog for a
' maritime transport contract. The two Maritime_Ports functions scan the whole map for hexes whose
' "Zones" value matches a target set, keep the current regime's cells that end at value 2 after an
' AIMatrix expansion, and return them as a CoordList ordered by regime and zone id. The first
' function accepts coastal hexes next to sea. The second first grows the target set through zones
' linked by rows marked 2, then keeps only location hexes whose terrain code falls in 571–599. The
' dialog routine reads contract data keyed by instance1id and lists each landing zone with a
' button, hidden coordinates and a flag. Below the list it adds the new-proposal and postpone
' choices.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Returns the current regime's coastal hexes at expansion value 2 around seaZoneId. A hex
    ''' qualifies when it borders sea through a direction with positive LIStotalHistory and is
    ''' visible or shroud is off. Hexes carrying a 571–599 terrain code are left out. Each returned
    ''' entry carries the hex's zone id as its fourth value.
    ''' </summary>
    Public Function Maritime_Ports_MakeShift_Around_Sea(ByVal seaZoneId As Integer) As CoordList
        Dim stringlistName As String = "SE_Data"
        Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 123, 0, 0))
        ' Rows of the terrain list hold a hex x and y in columns 3 and 4 and a terrain code in
        ' column 1. Both map functions scan every row to match the hex being examined.
        Dim stringlistTerrainId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 148, 0, 0))
        Dim portData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim stringlistId_Squads As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim units_Containers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim units_Navigation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim ships_ClassSubtype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        Dim zoneId As Integer

        ' Index of the "Zones" library variable in SE_Data, used with GetHexLibVarValue to read
        ' each hex's zone id.
        Dim zone As Integer = game.Data.FindLibVar("Zones", stringlistName)
        Dim aiSeaZone As New AIMatrix(game.DC2AIObj)
        Dim aiIsSea As New AIMatrix(game.DC2AIObj)
        Dim coordList1 As New CoordList
        Dim slProduceTS As New SimpleList
        Dim x As Integer
        Dim y As Integer
        ' Both bounds are inclusive, so the scan covers columns 0 to MapWidth and rows 0 to
        ' MapHeight.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                zoneId = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zone)
                If zoneId = seaZoneId Then
                    ' Only hexes whose zone id equals seaZoneId seed the matrix with 1. The
                    ' expansion below works from these seeds.
                    aiSeaZone.Value(x, y) = 1
                End If
                If Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                    aiIsSea.Value(x, y) = 1
                End If
            Next
        Next
        ' The next loop tests for exactly 2, the same number passed here as the first argument.
        ' Keep the two in step.
        aiSeaZone.ExpandAndAddValueForAnyRegime(2,, 9999)

        Dim slisTSHexesWithDistance As New SimpleList
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' game.Data.Turn is used directly as a regime index, so only hexes owned by the
                ' regime whose turn it is pass.
                If aiSeaZone.Value(x, y) = 2 And game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                    ' Hexes are considered only when entry 6 of LIStotalHistory is positive.
                    ' Entries 0 to 5 are then tested per direction in the loop below.
                    If game.Data.MapObj(0).HexObj(x, y).LIStotalHistory(6) > 0 Then

                        Dim board As Boolean = False
                        For i = 0 To 5

                            ' HexNeighbour takes a 1-based direction, so LIStotalHistory(i) is
                            ' paired with neighbour direction i + 1. board becomes True if any
                            ' such direction leads to an on-map sea hex.
                            Dim hex As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i + 1)
                            If hex.onmap Then
                                If game.Data.MapObj(0).HexObj(x, y).LIStotalHistory(i) > 0 Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(hex.x, hex.y).LandscapeType).IsSea Then
                                        board = True

                                    End If
                                End If
                            End If
                        Next
                        ' A hex passes if the current regime has a LastLT entry for it (value
                        ' above -1) or shroud is switched off entirely.
                        If board AndAlso (game.Data.MapObj(0).HexObj(x, y).LastLT(game.Data.Turn) > -1 Or game.Data.ShrowdOn = False) Then
                            ' zoneId is reused here as a weight: movement cost of column 2 times
                            ' 100. A cost of 3 gives 300.
                            zoneId = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).MoveCost(2) * 100
                            Dim penaltyApplied As Integer = 0
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                ' With Option Strict Off, "/" is floating division and the result
                                ' is rounded when stored in the Integer. 300 becomes 30, and 35 /
                                ' 10 = 3.5 rounds to 4.
                                zoneId = zoneId / 10
                                For c = 0 To game.Data.StringListObj(stringlistTerrainId).Length
                                    Dim tcX As Integer = Val(game.Data.StringListObj(stringlistTerrainId).Data(c, 3))
                                    Dim tcY As Integer = Val(game.Data.StringListObj(stringlistTerrainId).Data(c, 4))
                                    If tcX = x And tcY = y Then
                                        Dim terrainCode As Integer = Val(game.Data.StringListObj(stringlistTerrainId).Data(c, 1))
                                        If terrainCode >= 571 And terrainCode <= 599 Then
                                            ' The level is the last decimal digit of the code. 573
                                            ' gives 573 − 570 = 3, and the divisor on the next
                                            ' line is then 7.
                                            Dim ancientLevel As Integer = terrainCode - CInt(Math.Floor(terrainCode / 10) * 10)
                                            zoneId = zoneId / (ancientLevel + ancientLevel + 1)
                                            penaltyApplied = 1
                                        End If
                                    End If
                                Next
                            End If
                            ' Only hexes with no matching 571–599 terrain row reach the list.
                            If penaltyApplied = 0 Then
                                ' The key packs both coordinates as x * 5000 + y. The weight is
                                ' the movement-derived value, and data1/data2 hold x and y.
                                slisTSHexesWithDistance.Add((x * 5000) + y, zoneId, x, y)
                            End If
                        End If

                    End If
                End If
            Next
        Next
        ' Orders the candidates by the movement-derived weight before they are copied into
        ' slProduceTS in that order.
        slisTSHexesWithDistance.SortHighSpeed()
        For i = 0 To slisTSHexesWithDistance.Counter
            zoneId = game.Data.MapObj(0).HexObj(slisTSHexesWithDistance.data1(i), slisTSHexesWithDistance.data2(i)).GetHexLibVarValue(zone)
            ' The copy gets a new key x * 9000 + y, weight 0 and the hex's zone id in data3. The
            ' weight is filled in the next block.
            slProduceTS.Add((slisTSHexesWithDistance.data1(i) * 9000) + slisTSHexesWithDistance.data2(i), 0, slisTSHexesWithDistance.data1(i), slisTSHexesWithDistance.data2(i), zoneId)
        Next
        If slProduceTS.Counter > -1 Then
            zone = game.Data.FindLibVar("Zones", stringlistName)
            For i = 0 To slProduceTS.Counter
                zoneId = game.Data.MapObj(0).HexObj(slProduceTS.data1(i), slProduceTS.data2(i)).GetHexLibVarValue(zone)
                ' The weight becomes regime * 10000 + zone id. Regime 3 with zone 42 gives 30042.
                ' This keeps regime dominant while zone ids stay below 10000.
                x = game.Data.MapObj(0).HexObj(slProduceTS.data1(i), slProduceTS.data2(i)).Regime * 10000
                x = x + zoneId
                slProduceTS.Weight(i) = x
            Next
            ' The reverse sort puts the highest weight first. Since every hex here belongs to the
            ' current regime, the effective order is by descending zone id.
            slProduceTS.ReverseSortHighSpeed()
            For i = 0 To slProduceTS.Counter
                ' The zone id stored in data3 is passed as the fourth AddCoord argument.
                coordList1.AddCoord(slProduceTS.data1(i), slProduceTS.data2(i), 0, slProduceTS.data3(i))
            Next
        End If

        Return coordList1
    End Function


    ''' <summary>
    ''' Finds current-regime location hexes on 571–599 terrain codes near seaZoneId or any zone
    ''' linked to it through rows marked 2. They are returned ordered by descending zone id, each
    ''' with 0 as its fourth value.
    ''' </summary>
    Public Function Maritime_Ports_GetSourcePortsForTarget(ByVal seaZoneId As Integer) As CoordList
        Dim stringlistName As String = "SE_Data"
        Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 123, 0, 0))
        Dim stringlistTerrainId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 148, 0, 0))
        Dim portData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim stringlistId_Squads As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim units_Containers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim units_Navigation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim ships_ClassSubtype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        Dim zoneId As Integer
        Dim zone As Integer = game.Data.FindLibVar("Zones", stringlistName)
        Dim aiSeaZone As New AIMatrix(game.DC2AIObj)
        Dim subZoneId_OneIfThisIsTheTarget As Integer = 0

        Dim matrix_Target_Based_On_Zone_Of_Target_Hex As New AIMatrix(game.DC2AIObj)
        Dim matrix_Target_Based_On_Land_Connection_To_Target_Hex As New AIMatrix(game.DC2AIObj)

        Dim coordList1 As New CoordList
        Dim slisAllKeyHexesInRange As New SimpleList

        'find the follow zones connected by a land-connection to the target sea zone.
        Dim slWorkHex As SimpleList
        Dim bDone As Boolean
        'fpzId_True means this is an included zoneId.
        Dim fpzId_True(Me.game.Data.StringListObj(stringlistId).GetHighestValue(0) + 1000) As Boolean
        Dim slTargetZones As New SimpleList
        slTargetZones.Add(seaZoneId, 1)
        fpzId_True(seaZoneId) = True
        Dim fpzId_Checked(game.Data.StringListObj(stringlistId).GetHighestValue(0) + 1000) As Boolean
        bDone = False
        ' Repeats whole passes until one adds no zone. Zones added during a pass are outside the
        ' For bound fixed at that pass's start, so they are expanded on the next pass.
        While bDone = False
            bDone = True
            If slTargetZones.Counter > -1 Then
                For j = 0 To slTargetZones.Counter
                    ' fpzId_Checked keeps each zone from being expanded more than once. fpzId_True
                    ' keeps it from being added to slTargetZones twice.
                    If fpzId_Checked(slTargetZones.Id(j)) = False Then
                        slWorkHex = helper_GetZoneNeighbourSlots(slTargetZones.Id(j))
                        fpzId_Checked(slTargetZones.Id(j)) = True
                        For h = 0 To slWorkHex.Counter
                            ' helper_GetZoneNeighbourSlots yields row indices into list 123. Only
                            ' rows whose column 1 equals 2 link a zone, and column 0 holds the
                            ' linked zone id.
                            If CInt(Val(game.Data.StringListObj(stringlistId).Data(slWorkHex.Id(h), 1))) = 2 Then
                                zoneId = Val(game.Data.StringListObj(stringlistId).Data(slWorkHex.Id(h), 0))
                                If fpzId_True(zoneId) = False Then
                                    fpzId_True(zoneId) = True
                                    slTargetZones.Add(zoneId, 1)
                                    bDone = False
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End While

        Dim x As Integer
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                zoneId = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zone)
                ' Hexes with zone id 0 or less are skipped, so neither matrix is marked for them.
                If zoneId > 0 Then
                    If fpzId_True(zoneId) Then
                        matrix_Target_Based_On_Zone_Of_Target_Hex.Value(x, y) = 1
                    End If

                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                        matrix_Target_Based_On_Land_Connection_To_Target_Hex.Value(x, y) = 1
                    End If
                End If
            Next
        Next

        ' The following loop keeps only cells that end at exactly 2, matching the first argument
        ' here.
        matrix_Target_Based_On_Zone_Of_Target_Hex.ExpandAndAddValueForAnyRegime(2,, 9999)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Candidates must sit at expansion value 2 and be owned by the regime whose turn
                ' it is.
                If matrix_Target_Based_On_Zone_Of_Target_Hex.Value(x, y) = 2 AndAlso game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then

                    zoneId = 0

                    Dim Ancient_Pass As Integer = 0
                    ' Only hexes holding a location are checked against the terrain list. Other
                    ' hexes keep Ancient_Pass at 0 and are dropped.
                    If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then

                        'Add in Ancient Pass check
                        For i2 = 0 To game.Data.StringListObj(stringlistTerrainId).Length
                            Dim tcX As Integer = Val(game.Data.StringListObj(stringlistTerrainId).Data(i2, 3))
                            Dim tcY As Integer = Val(game.Data.StringListObj(stringlistTerrainId).Data(i2, 4))
                            If tcX = x And tcY = y Then
                                Dim terrainCode As Integer = Val(game.Data.StringListObj(stringlistTerrainId).Data(i2, 1))
                                ' Any row at these coordinates with a code from 571 to 599 marks
                                ' the hex. Later matching rows leave the flag at 1.
                                If terrainCode >= 571 And terrainCode <= 599 Then
                                    Ancient_Pass = 1
                                End If
                            End If
                        Next

                    End If

                    If Ancient_Pass > 0 Then

                        ' The weight 1 is replaced in the next block. data3 is 0, so every
                        ' returned coordinate gets 0 as its fourth value.
                        slisAllKeyHexesInRange.Add(x * 5000 + y, Ancient_Pass, x, y, 0, 0, 0)

                    End If

                End If
            Next
        Next
        If slisAllKeyHexesInRange.Counter > -1 Then
            zone = game.Data.FindLibVar("Zones", stringlistName)
            For i = 0 To slisAllKeyHexesInRange.Counter
                zoneId = game.Data.MapObj(0).HexObj(slisAllKeyHexesInRange.data1(i), slisAllKeyHexesInRange.data2(i)).GetHexLibVarValue(zone)
                ' Same ordering as the first function: regime * 10000 + zone id, reverse sorted so
                ' higher zone ids come first.
                x = game.Data.MapObj(0).HexObj(slisAllKeyHexesInRange.data1(i), slisAllKeyHexesInRange.data2(i)).Regime * 10000
                x = x + zoneId
                slisAllKeyHexesInRange.Weight(i) = x
            Next
            slisAllKeyHexesInRange.ReverseSortHighSpeed()
            For i = 0 To slisAllKeyHexesInRange.Counter
                coordList1.AddCoord(slisAllKeyHexesInRange.data1(i), slisAllKeyHexesInRange.data2(i), 0, slisAllKeyHexesInRange.data3(i))
            Next
        End If

        Return coordList1
    End Function


    ''' <summary>
    ''' Renders the transport-contract dialog for instance1id. It shows an intro, one row per
    ''' proposed landing zone with flagged targets first, the no-flag option, the new-proposal and
    ''' postpone buttons, footnotes and an extro.
    ''' </summary>
    Public Sub ExecHardcodedStory_TradeContractMaritime_Transport(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim stringlistName As String = "SE_Data"
        Dim listLootGlobal As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).Id

        '1. Get some data.
        Dim listId_CityProvinces As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 191, 0, 0))
        Dim listId_MountainsHills As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 196, 0, 0))
        Dim listId_SuburbanProvinces As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 204, 0, 0))

        listId_CityProvinces = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 191, 0, 0))
        listId_MountainsHills = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 196, 0, 0))

        Dim SE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim stringlistTerrainId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 148, 0, 0))
        Dim listId_Data144 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 144, 0, 0))
        Dim listId_RegimeMemory As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 184, 0, 0))
        Dim listId_Data185 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 185, 0, 0))
        Dim listId_Data189 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 189, 0, 0))
        Dim listId_Data188 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 188, 0, 0))
        Dim listId_Data187 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 187, 0, 0))
        Dim listId_Data190 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 190, 0, 0))
        listId_Data187 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 187, 0, 0))
        listId_Data190 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 190, 0, 0))

        Dim listId_CityProvinces_Lib_ConnectAlias As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 236, 0, 0))
        Dim listID_Lib_ReligionIfSpecialCase As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 238, 0, 0))
        Dim listId_Lib_ClimateTerrainCoverage As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 169, 0, 0))
        Dim listId_Lib_ClimateSettlements As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 168, 0, 0))
        Dim lib_LandscapeOriginalClimateCode As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistName, 210, 0, 0))

        Dim portData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim stringlistId_Squads As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim units_Containers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim units_Navigation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim ships_ClassSubtype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        Dim sst As String

        Dim coords As CoordList

        Dim j As Integer

        Dim msg As String
        Dim tsZone As Integer
        Dim tsX As Integer
        Dim tsY As Integer
        Dim tsZoneName As String
        Dim MTHElderId As Integer
        Dim MTHElderName As String
        Dim credits As Integer
        Dim latest_lootHexX As Integer
        Dim latest_lootHexY As Integer

        '2. Get target sea zone and get the target ports. Then get flags available.
        Dim hexTradeData As String = game.Data.StringListObj(stringlistId_Squads).GetData(0, instance1id, 3)
        ' The meeting zone and flag coordinates are read from the navigation list by instance1id,
        ' the current regime id and a text key. Val turns a missing or non-numeric entry into 0.
        tsZone = CInt(Val(game.Data.StringListObj(units_Navigation).GetData3(0, instance1id, 1, regimeId, 2, "transportMeeting", 3)))
        tsX = CInt(Val(game.Data.StringListObj(units_Navigation).GetData3(0, instance1id, 1, regimeId, 2, "transportMeetingFlagX", 3)))
        tsY = CInt(Val(game.Data.StringListObj(units_Navigation).GetData3(0, instance1id, 1, regimeId, 2, "transportMeetingFlagY", 3)))
        ' Column 7 of list 123 supplies the zone's display name, the same lookup used later for
        ' each target's zone.
        tsZoneName = game.Data.StringListObj(SE_Data).GetData(0, tsZone, 7)

        MTHElderId = CInt(Val(game.Data.StringListObj(units_Containers).GetData2(0, instance1id, 1, "leader", 2)))
        MTHElderName = Helper_GetCharacterName(MTHElderId)
        credits = CInt(Val(game.Data.StringListObj(lib_LandscapeOriginalClimateCode).GetData2(0, regimeId, 1, "credits", 2)))

        latest_lootHexX = -1
        latest_lootHexY = 1
        ' If the first regime-memory entry is below 1, the entry at 32 is used instead. The value
        ' is passed to Helper_TextIntro and Helper_TextExtro.
        latest_lootHexX = CInt(Val(game.Data.StringListObj(listId_RegimeMemory).GetData2(1, 1, 2, regimeId, 0)))
        If latest_lootHexX < 1 Then
            latest_lootHexX = CInt(Val(game.Data.StringListObj(listId_RegimeMemory).GetData2(1, 32, 2, regimeId, 0)))
        End If

        sst = game.Data.StringListObj(listId_Data188).GetData(0, latest_lootHexY, 1)
        'Message writing starts here.
        'start by storing the INSTANCE 1 ID.

        IO_AddHidden("STORYID", storyId)
        ' Story and instance ids are stored as hidden values with the dialog, next to the
        ' per-option hidden coordinates added later.
        IO_AddHidden("INSTANCE1ID", instance1id)
        'Generic first part of the message that displays what is going on here.
        Dim y As Integer = Helper_TextIntro(tsZoneName & " Transport Contract with " & hexTradeData & " MTH", 7, latest_lootHexX, 1)
        ' The intro paragraph names the trade house, its elder and the target zone before the
        ' option list.
        msg = "Sir,"
        msg = msg & " We have started negotiations with " & hexTradeData & " Maritime Trade House (MTH). "

        msg = msg & "Their Clan Elder's name is " & MTHElderName & ". "
        msg = msg & "We are negotiating a Transport Contract to the shores of '" & tsZoneName & "'. "

        msg = msg & "The following potential ports / landing zones are proposed by the MTH:"

        ' y tracks the vertical layout position. Each block adds its returned height plus fixed
        ' spacing.
        y = y + 20
        y = y + IO_AddTextAndReturnHeight(msg, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)

        ' Column header above the flag controls, which are placed at x 737 in each row.
        IO_AddTextCenter("Flag of" & vbCrLf & "Interest", 700, y, 120, IO_ColNr.Black, IO_FontNr.Small)
        y = y + 40

        Dim yes_otherchoice_other_Targets As Integer

        Dim patches As Boolean = False
        Dim target_hex_patched As Boolean = False

        ' This event reference is passed as the same argument to every button in the dialog.
        yes_otherchoice_other_Targets = CheckGetEventByLib("SE_Present", 517, 0, 0)
        ' Entries whose data2 is 2 are the targets proposed from a previous Flag of Interest. They
        ' get the "**" marker below.
        coords = Maritime_Ports_LandingZones_Around_Sea(tsZone, tsX, tsY)

        Dim zone As Integer = game.Data.FindLibVar("Zones", stringlistName)
        Dim listId_HexNames As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 382, 0, 0))

        Dim catargetZoneType As Integer
        Dim catargetZoneString As String
        Dim catargetLocationNameString As String
        Dim catargetHexCod As String

        Dim ii As Integer
        Dim iii As Integer
        Dim jk As String
        ' Two passes over the same list: pass 0 shows only data2 = 2 entries and pass 1 the rest,
        ' so flag-based targets appear at the top.
        For ii = 0 To 1
            For j = 0 To coords.counter
                If (ii = 0 And coords.coord(j).data2 = 2) _
                Or (ii = 1 And coords.coord(j).data2 <> 2) Then

                    ' Tooltip text ending in a MAP tag that carries the hex coordinates.
                    catargetHexCod = "Click to select " & coords.coord(j).x.ToString & "," & coords.coord(j).y.ToString & " as the target hex for the Transport Contract." & _
                        "<MAP," & coords.coord(j).x.ToString & "," & coords.coord(j).y.ToString & _
                        ",10,-1>"

                    catargetZoneString = ""
                    ' Builds "(Zone: name, Owner: regime)". Zone id 0 or less shows "None", and
                    ' the owner part is added only when the hex has a regime.
                    catargetZoneType = game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).GetHexLibVarValue(zone)
                    catargetZoneString = "(Zone: "

                    If catargetZoneType > 0 Then
                        catargetZoneString = catargetZoneString & game.Data.StringListObj(SE_Data).GetData(0, catargetZoneType, 7)
                    Else
                        catargetZoneString = catargetZoneString & "None"
                    End If

                    If game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Regime > -1 Then
                        catargetZoneString = catargetZoneString & ", Owner: " & game.Data.RegimeObj(game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Regime).Name
                    End If

                    catargetZoneString = catargetZoneString & ")"

                    ' An asterisk marks hexes with MaxRecon below 1 and sets patches so the
                    ' matching footnote is printed.
                    If game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).MaxRecon < 1 Then
                        catargetZoneString = catargetZoneString & "*"
                        patches = True
                    End If
                    ' Setting target_hex_patched makes the "**" footnote appear at the bottom.
                    If coords.coord(j).data2 = 2 Then
                        catargetZoneString = catargetZoneString & " [Flag **]"
                        target_hex_patched = True
                    End If

                    Dim iiDataId As Integer
                    ' First gets the hexName library variable index, then reuses iiDataId for this
                    ' hex's value. Id 0 or less means no name.
                    iiDataId = game.Data.FindLibVar("hexName", "SE_Data")
                    iiDataId = game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).GetHexLibVarValue(iiDataId)
                    Dim themap_iihexName As String = ""
                    If iiDataId > 0 Then
                        themap_iihexName = game.Data.StringListObj(listId_HexNames).GetData(0, iiDataId, 1) & " (" & coords.coord(j).x.ToString & "," & coords.coord(j).y.ToString & ")"
                    End If
                    If game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Location > -1 Then
                        catargetLocationNameString = game.Data.LocObj(game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Location).Name & " (" & coords.coord(j).x.ToString & "," & coords.coord(j).y.ToString & ")"
                    Else
                        catargetLocationNameString = ""
                    End If

                    ' Label preference: location name with coordinates, else hex name with
                    ' coordinates, else bare "x,y". A hex at 12,7 with no location and no hex name
                    ' shows "12,7".
                    jk = coords.coord(j).x.ToString & "," & coords.coord(j).y.ToString
                    If catargetLocationNameString.Length > 0 Then
                        jk = catargetLocationNameString
                    Else
                        If themap_iihexName.Length > 0 Then
                            jk = themap_iihexName
                        End If
                    End If

                    ' Own hexes get unload wording and others assault wording. Port wording
                    ' appears only when the hex has a location and Maritime_Ports_Hex_Has_Port is
                    ' True.
                    If game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Regime = game.Data.Turn Then
                        If game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Location > -1 Then
                            If Maritime_Ports_Hex_Has_Port(coords.coord(j).x, coords.coord(j).y) = False Then
                                'beach unload.
                                msg = "Beach unload on " & jk & "."
                            Else
                                'port unload.
                                iiDataId = game.Data.FindLibVar("portPoints", "SE_Data")
                                ' iiDataId is reused again, now for the hex's portPoints value,
                                ' which is shown in the port line.
                                iiDataId = game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).GetHexLibVarValue(iiDataId)

                                msg = "Port unload in " & game.Data.LocObj(game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Location).Name & " (" & coords.coord(j).x.ToString & "," & coords.coord(j).y.ToString & ", Port Points: " & iiDataId.ToString & ")"
                            End If

                        Else
                            'beach unload.
                            'target already ours.
                            msg = "Beach unload on " & jk & "."
                        End If
                    Else
                        If game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Location > -1 Then
                            If Maritime_Ports_Hex_Has_Port(coords.coord(j).x, coords.coord(j).y) = False Then
                                msg = "Beach assault on " & jk & "."
                            Else
                                'port assault.
                                iiDataId = game.Data.FindLibVar("portPoints", "SE_Data")
                                iiDataId = game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).GetHexLibVarValue(iiDataId)

                                msg = "Port assault on " & game.Data.LocObj(game.Data.MapObj(0).HexObj(coords.coord(j).x, coords.coord(j).y).Location).Name & " (" & coords.coord(j).x.ToString & "," & coords.coord(j).y.ToString & ", Port Points: " & iiDataId.ToString & ")"

                            End If

                        Else
                            'beach assault.
                            msg = "Beach assault on " & jk & "."
                        End If
                    End If

                    ' Button value, hidden keys and flag value all use j + 1 from the original
                    ' list index. The two-pass display order does not change which coordinates a
                    ' choice refers to.
                    IO_AddButton("Transp", 0, y, 150, "TRANSPORT", j + 1, 0, catargetHexCod, yes_otherchoice_other_Targets, 0)
                    IO_AddHidden("TRANSPORTX" & (j + 1).ToString, coords.coord(j).x)
                    IO_AddHidden("TRANSPORTY" & (j + 1).ToString, coords.coord(j).y)
                    ' The flag for this option carries value j + 1, so a flag can be tied to the
                    ' same option as the TRANSPORTX/Y keys.
                    IO_AddFlag(737, y, "You can put a Flag of Interest with any of the options proposed and then press 'New Proposal' to get alternatives to chosen targets next Round. Not flagging anything and pressing 'Postpone' will give some other alternatives as well, but could be anything.", "FLAGOFINTEREST", j + 1, 0, 0, 1, 0)
                    ' The description sits right of the 150-wide button. The zone string follows
                    ' 15 pixels lower, and both are nudged up by 7.
                    iii = IO_AddText(msg, 154, y + 3 - 7, 650, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    If catargetZoneString.Length > 0 Then
                        IO_AddText(catargetZoneString, 154, y + 18 - 7, 650, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If
                    ' The row advances by the description's height plus 45 to leave room for the
                    ' zone line.
                    y = y + iii
                    y = y + 45
                End If

            Next

        Next
        Dim vPos As Integer

        ' vPos remembers where the option list ended so the decision buttons can start beside the
        ' no-flag control.
        vPos = y

        IO_AddTextCenter("No flag of" & vbCrLf & "Interest", 700, y, 120, IO_ColNr.Black, IO_FontNr.Small)

        y = y + 35
        ' Flag value 0 stands for "no flag of interest". It differs from option flags only in that
        ' value and the fifth argument.
        IO_AddFlag(737, y, "You can put a Flag of Interest with any of the options proposed and then press 'New Proposal' to get alternatives to chosen targets next Round. Not flagging anything and pressing 'Postpone' will give some other alternatives as well, but could be anything.", "FLAGOFINTEREST", 0, 0, 1, 1, 0)

        y = y + 45
        ' The +45 above is discarded. y returns to vPos + 25, which puts the new-proposal button
        ' level with the no-flag column.
        y = vPos
        y = y + 25

        ' The hidden decision type 2 is stored with this dialog alongside the button values
        ' NEWPROPOSAL, LATERPLEASE and TRANSPORT.
        IO_AddHidden("DECISION_TYPE", 2)
        IO_AddButton("NEW PROPOSAL", 0, y, 180, "NEWPROPOSAL", 1, 0, "Tell them we want a new proposal next round.", yes_otherchoice_other_Targets, 0)
        y = y + IO_AddTextAndReturnHeight("Ask the MTH to come back next round with a new proposal. Any flags of interest applied above should be taken into account.", 184, y - 3, 500, IO_ColNr.Black, IO_FontNr.Regular)
        y = y + 10

        ' The postpone option, described as cancelling the negotiation for now.
        IO_AddButton("POSTPONE", 0, y, 180, "LATERPLEASE", 1, 0, "Tell them we have no interest right now.", yes_otherchoice_other_Targets, 0)
        y = y + IO_AddTextAndReturnHeight("Let's cancel this negotiation for now.", 184, y + 3, 500, IO_ColNr.Black, IO_FontNr.Regular)

        ' Printed only if at least one listed hex had zero recon, explaining the "*" marker.
        If patches Then
            y = y + 35
            msg = "* = You have zero Recon on this Hex"
            IO_AddText(msg, 0, y + 3, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

        ' Printed only if a flag-based target (data2 = 2) was listed, explaining the "**" marker.
        If target_hex_patched Then
            y = y + 35
            msg = "** = Last round you placed a Flag of Interest. This is a target proposed based on that flag."
            IO_AddText(msg, 0, y + 3, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        y = y + 30

        ' The closing text also receives the regime-memory value read earlier.
        msg = Helper_TextExtro(1, latest_lootHexX)
        IO_AddText(msg, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

End Class
