' Builds two secretary report screens for the regime whose turn it is: one lists scavengeable
' hexes with their artifacts, the other lists resource hexes that can be mined. Both methods work
' the same way. They walk each zone row whose column 8 equals that regime and collect asset levels
' from the matching explored-zone rows into a CoordList keyed by hex. They then scan the whole map
' for hexes of that zone and fill parallel arrays, one index per table row. The arrays are copied
' into one shared table string list, which is cleared, given columns and click descriptions, and
' drawn under a title and a summary line, so each call replaces whatever the other screen put
' there.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Draws the archeology and scavenging overview: a title, a count of scavengeable hexes and
    ''' scavenge assets, and a table with one row per owned hex whose Scavenge value is positive.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_Archeology(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim data As String = "SE_Data"

        Dim ScavengeZone As Integer
        Dim MiningEase As Integer
        Dim MiningType As Integer
        Dim MiningReserve As Integer
        Dim MiningDiscovery As Integer
        Dim RegimeID As Integer

        Dim y As Integer
        Dim mem As Integer

        Dim Done As Boolean
        Dim zoneid As Integer
        Dim hexzone As Integer
        Dim v As Integer

        Dim i As Integer
        Dim CurrID As Integer
        Dim x As Integer
        Dim z As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim assetLevel As Integer
        Dim assetType As Integer
        Dim defLevel As Integer
        Dim hexOwner As Integer
        Dim libVarId As Integer
        Dim hexScavenge As Integer
        Dim artifactType As Integer
        Dim artifactQty As Integer
        Dim artifactDiscovered As Integer
        Dim slot As Integer
        Dim presentEventId As Integer

        Dim a As String
        Dim b As String
        Dim w As String
        Dim reserveText As String


        Dim sl As SimpleList


        Dim disVar = CheckStringlistID("SE_IO", 158, 0, 0)


        ' Every ownership test below compares against this id, which is the regime at index
        ' game.Data.Turn.
        RegimeID = game.Data.RegimeObj(game.Data.Turn).id
        ' CheckStringlistID resolves a list by library name and number, and GetStringListByID
        ' turns that into the index used with .StringListObj(...) everywhere below.
        Dim slZones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 277, 0, 0))
        Dim slMines = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 387, 0, 0))
        Dim slZoneScavengables = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 123, 0, 0))
        Dim slAssets = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 160, 0, 0))

        slZoneScavengables = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 123, 0, 0))
        slAssets = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 160, 0, 0))
        Dim slExploredZones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 148, 0, 0))
        Dim slZoneDef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 144, 0, 0))
        Dim slZoneScavengablesDiscovery = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 149, 0, 0))
        Dim slBuiltAssets = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 166, 0, 0))
        Dim slAssetType = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 241, 0, 0))
        Dim slArsenalShipGroups = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 196, 0, 0))
        Dim slArsenalShipGroupDef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 204, 0, 0))
        Dim slTurnProgress = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(data, 287, 0, 0))


        Dim slRoleAssignments = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))
        With game.Data
            ' These are ids of hex library variables, read later with GetHexLibVarValue;
            ' ScavengeZone gives the zone number stored on each hex.
            ScavengeZone = .FindLibVar("Zones", data)
            MiningEase = .FindLibVar("MiningEase", data)
            MiningType = .FindLibVar("MiningType", data)
            MiningReserve = .FindLibVar("MiningReserve", data)
            MiningDiscovery = .FindLibVar("MiningDiscovery", data)

            Done = False

            a = "Archeology and Scavenging Overview"

            ' The small "SUBJECT:" label sits at the origin, and the title is drawn just beneath
            ' it at y 12, shifted 3 pixels left.
            IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddTextAndReturnHeight(a, -3, 12, 700, IO_ColNr.Black, IO_FontNr.SmallHeader)


            ' These are parallel arrays indexed 0 to 9999, and entries that share an index
            ' describe one table row: zone name, scavenge points, level text, artifact text, ratio
            ' text and hex coordinates.
            Dim ScavengeHexPoints(9999) As Integer
            Dim ScavengablesZone(9999) As String
            Dim ScavengablesZoneLevel(9999) As String
            Dim ScavengablesZoneArtifactType(9999) As String
            Dim ArtifactVolume(9999) As String
            Dim ScavengeHexx(9999) As Integer
            Dim ScavengeHexy(9999) As Integer
            Dim ScavLevel As Integer

            ' Both counters start at -1 and are incremented before use, so the first hex lands at
            ' index 0 and count + 1 is the number of entries; for example, three hexes leave
            ' ScavenCount at 2.
            Dim ScavenCount As Integer = -1
            Dim ScavLevelCount As Integer = -1
            sl = New SimpleList
            ' Column 0 of each zone row is its zone id and column 8 is its owning regime.
            For y = 0 To (.StringListObj(slZoneScavengables).Length)
                zoneid = CInt(Val(.StringListObj(slZoneScavengables).Data(y, 0)))
                x = CInt(Val(.StringListObj(slZoneScavengables).Data(y, 8)))
                If x = RegimeID Then
                    Dim hexCoords As CoordList
                    ' A new CoordList is made for each owned zone, so level lookups during this
                    ' zone's map scan only see assets recorded for this zone.
                    hexCoords = New CoordList
                    ' Two passes, for level 1 and then level 0; an explored row is considered only
                    ' in the pass equal to its definition level, so rows with any other definition
                    ' level are never recorded.
                    For ScavLevel = 1 To 0 Step -1
                        Done = False
                        ' Each explored-zone row stores the zone id in column 0, a definition key
                        ' in column 1, hex x and y in columns 3 and 4, a status in column 5, a
                        ' construction value in column 8 and a percentage in column 11.
                        For mem = 0 To .StringListObj(slExploredZones).Length
                            ' A row counts only if its zone column equals the current zone and is
                            ' positive.
                            If CInt(.StringListObj(slExploredZones).Data(mem, 0)) = zoneid AndAlso CInt(.StringListObj(slExploredZones).Data(mem, 0)) > 0 Then
                                z = CInt(Val(.StringListObj(slExploredZones).Data(mem, 8)))
                                i = CInt(Val(.StringListObj(slExploredZones).Data(mem, 1)))
                                hexX = CInt(Val(.StringListObj(slExploredZones).Data(mem, 3)))
                                hexY = CInt(Val(.StringListObj(slExploredZones).Data(mem, 4)))
                                CurrID = CInt(Val(.StringListObj(slExploredZones).Data(mem, 6)))
                                ' Here MiningEase is reused to hold this row's status; the
                                ' library-variable id fetched earlier is not read again in this
                                ' method.
                                MiningEase = CInt(Val(.StringListObj(slExploredZones).Data(mem, 5)))
                                MiningDiscovery = CInt(Val(.StringListObj(slExploredZones).Data(mem, 11)))
                                reserveText = .StringListObj(slExploredZones).Data(mem, 10)

                                ' The definition key from column 1 is looked up with GetData(0, i,
                                ' col), which gives the name, type, asset level, asset type and
                                ' definition level of the asset.
                                a = .StringListObj(slZoneDef).GetData(0, i, 1)
                                MiningType = CInt(Val(.StringListObj(slZoneDef).GetData(0, i, 3)))
                                assetLevel = CInt(Val(.StringListObj(slZoneDef).GetData(0, i, 2)))
                                assetType = CInt(Val(.StringListObj(slZoneDef).GetData(0, i, 4)))
                                defLevel = CInt(Val(.StringListObj(slZoneDef).GetData(0, i, 5)))
                                If ScavLevel = defLevel Then
                                    w = ""
                                    ' A construction value of 1 or more gives "Under
                                    ' construction". Otherwise status -2, -1 and 0 map to Closed,
                                    ' Mothball and Starting, and a positive status shows the
                                    ' percentage, so 35 becomes "35%".
                                    If z < 1 Then
                                        If MiningEase = -2 Then
                                            w = "Closed"
                                        ElseIf MiningEase = -1 Then
                                            w = "Mothball"
                                        ElseIf MiningEase = 0 Then
                                            w = "Starting"
                                        Else
                                            w = MiningDiscovery.ToString & "%"
                                        End If
                                    Else
                                        w = "Under construction"
                                    End If

                                    ' Only asset type 3 is recorded. The asset level is stored in
                                    ' data1 so the map scan can read it back by hex position.
                                    If assetType = 3 Then
                                        hexCoords.AddCoord(hexX, hexY, 0, assetLevel, 0)
                                    End If


                                End If
                            End If
                        Next

                    Next
                    ' The whole map, with both bounds inclusive, is scanned once for every owned
                    ' zone, so the work grows with zones times map size.
                    For i1 = 0 To .MapObj(0).MapWidth
                        For i2 = 0 To .MapObj(0).MapHeight
                            hexzone = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(ScavengeZone)

                            If hexzone = zoneid And zoneid > 0 Then
                                ' The owner is read again from the zone list, keyed by the hex's
                                ' zone number. Because hexzone equals zoneid here, this repeats
                                ' the ownership test made on the zone row.
                                hexOwner = CInt(Val(.StringListObj(slZoneScavengables).GetData(0, hexzone, 8)))
                                If hexzone > 0 And hexOwner = RegimeID Then
                                    ' Each of the four per-hex values is read through its own
                                    ' library variable, looked up by name for every matching hex.
                                    libVarId = .FindLibVar("Scavenge", data)
                                    hexScavenge = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(libVarId)
                                    libVarId = .FindLibVar("artifactType", data)
                                    artifactType = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(libVarId)
                                    libVarId = .FindLibVar("artifactQty", data)
                                    artifactQty = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(libVarId)
                                    libVarId = .FindLibVar("artifactDiscovered", data)
                                    artifactDiscovered = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(libVarId)
                                    ' Only hexes with a positive Scavenge value get a row; other
                                    ' hexes in the zone are skipped.
                                    If hexScavenge > 0 Then
                                        ScavenCount += 1
                                        w = hexScavenge.ToString
                                        ScavengeHexPoints(ScavenCount) = hexScavenge
                                        slot = hexCoords.FindSlot(i1, i2, 0)
                                        ' When the hex holds a recorded asset, its level is shown
                                        ' through GetRomanNumerical, and ScavLevelCount counts
                                        ' such hexes for the summary line; hexes without one show
                                        ' "-".
                                        If slot > -1 Then
                                            slot = hexCoords.coord(slot).data1
                                            w = "Level " & game.HandyFunctionsObj.GetRomanNumerical(slot)
                                            ScavLevelCount += 1
                                        Else
                                            w = "-"
                                        End If
                                        ScavengablesZoneLevel(ScavenCount) = w
                                        ' The artifact columns default to "-" and are filled only
                                        ' when the artifact is both discovered and of a positive
                                        ' type.
                                        ScavengablesZoneArtifactType(ScavenCount) = "-"
                                        ArtifactVolume(ScavenCount) = "-"
                                        If artifactDiscovered > 0 AndAlso artifactType > 0 Then
                                            ' Types 1 to 4 run from Very Rare to Common.
                                            If artifactType = 1 Then
                                                w = "Very Rare Artifacts"
                                            End If
                                            If artifactType = 2 Then
                                                w = "Rare Artifacts"
                                            End If
                                            If artifactType = 3 Then
                                                w = "Uncommon Artifacts"
                                            End If
                                            If artifactType = 4 Then
                                                w = "Common Artifacts"
                                            End If
                                            ScavengablesZoneArtifactType(ScavenCount) = w
                                            ' The ratio is written as "1:" followed by the
                                            ' quantity, so a quantity of 4 shows "1:4".
                                            ArtifactVolume(ScavenCount) = "1:" & artifactQty.ToString
                                        End If
                                        ScavengeHexx(ScavenCount) = i1
                                        ScavengeHexy(ScavenCount) = i2
                                        ' The zone name comes from column 7 of the zone row, keyed
                                        ' by zone id.
                                        ScavengablesZone(ScavenCount) = .StringListObj(slZoneScavengables).GetData(0, zoneid, 7)
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            Next
            sl.Sort()

            ' CurrID now serves as the vertical drawing position: the summary line goes at y 40
            ' and the table starts below it.
            CurrID = 40
            ' Both totals are counter + 1; with no matching hexes they both read 0.
            w = "We control " & (ScavenCount + 1).ToString & " Scavengeable Hexes and " & (ScavLevelCount + 1).ToString & " Scavenge Assets."
            IO_AddText(w, 0, CurrID, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CurrID += 25
            v = hexX
            ' z saves the y position below the summary line (65), and the table position is
            ' computed from it.
            z = CurrID
            Dim ScavengesX As Integer = 1
            presentEventId = CheckGetEventByLib("SE_Present", 902, 0, 0)
            ' The edit object is put into inside-tab open mode, with a new list holding one entry
            ' keyed 1 and its two trailing flags set to True and False.
            game.EditObj.UdsInsideTabOpenMode = True


            game.EditObj.udsInsideTabOpenModeList = New SimpleList
            game.EditObj.udsInsideTabOpenModeList.Add(ScavengesX, 1, 0, 0, 0, 0, 0, True, False)
            hexX = v
            ' Layout works out as 40 + 25 = 65, then 65 + 20 = 85, and after the later subtraction
            ' of 10 the table top is at y 75.
            CurrID = z + 20
            ' This table list ("SE_IO" 391) is the same one the mining screen uses, and it is
            ' cleared before being rebuilt.
            Dim ZoneOverViewTextID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
            With game.Data.StringListObj(ZoneOverViewTextID)
                .Clear()
                .AddCol(0, "Zone".ToUpper)
                .AddCol(1, "Scav.Points".ToUpper)
                .AddCol(2, "Scav Level".ToUpper)
                .AddCol(3, "Artifact".ToUpper)
                .AddCol(4, "Art:Scav Ratio".ToUpper)
                .AddCol(5, "Hex".ToUpper)

                ' Only the scavenge points column is typed as a number; the hex column holds an
                ' "x,y" string, so it is text.
                .ColValueType(0) = NewEnums.LibVarValueType.Text
                .ColValueType(1) = NewEnums.LibVarValueType.Number
                .ColValueType(2) = NewEnums.LibVarValueType.Text
                .ColValueType(3) = NewEnums.LibVarValueType.Text
                .ColValueType(4) = NewEnums.LibVarValueType.Text
                .ColValueType(5) = NewEnums.LibVarValueType.Text

                ' Column widths add up to 780 of the 820-pixel table width.
                .ColWidth(0) = 200
                .ColWidth(1) = 100
                .ColWidth(2) = 120
                .ColWidth(3) = 120
                .ColWidth(4) = 160
                .ColWidth(5) = 80
                ' Rows are added in the order hexes were found, zone by zone and then by map
                ' column and row; when ScavenCount is -1 the table is left with headers only.
                For y = 0 To ScavenCount
                    b = ScavengeHexx(y).ToString & "," & ScavengeHexy(y).ToString

                    ' The six real values are followed by empty strings for the remaining
                    ' parameters of AddRowWithData.
                    .AddRowWithData(ScavengablesZone(y), ScavengeHexPoints(y).ToString, ScavengablesZoneLevel(y), ScavengablesZoneArtifactType(y), ArtifactVolume(y), b, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    ' After AddRowWithData, .Length is the index of the row just added, so every
                    ' cell of that row gets the same click text with the hex coordinates between #
                    ' marks; hex (12,7) gives "Click to go to Hex#HARDXY#12#7#3".
                    .TempDesc(.Length, 0) = "Click to go to Hex#HARDXY#" & ScavengeHexx(y).ToString & "#" & ScavengeHexy(y).ToString & "#3"
                    .TempDesc(.Length, 1) = "Click to go to Hex#HARDXY#" & ScavengeHexx(y).ToString & "#" & ScavengeHexy(y).ToString & "#3"
                    .TempDesc(.Length, 2) = "Click to go to Hex#HARDXY#" & ScavengeHexx(y).ToString & "#" & ScavengeHexy(y).ToString & "#3"
                    .TempDesc(.Length, 3) = "Click to go to Hex#HARDXY#" & ScavengeHexx(y).ToString & "#" & ScavengeHexy(y).ToString & "#3"
                    .TempDesc(.Length, 4) = "Click to go to Hex#HARDXY#" & ScavengeHexx(y).ToString & "#" & ScavengeHexy(y).ToString & "#3"
                    .TempDesc(.Length, 5) = "Click to go to Hex#HARDXY#" & ScavengeHexx(y).ToString & "#" & ScavengeHexy(y).ToString & "#3"
                Next
            End With
            ' The table height is screen height minus 700, plus 220 when GuiDown is set, with a
            ' floor of 200. A 1080-pixel screen gives 380, or 600 with GuiDown, and an 800-pixel
            ' screen gives 200, or 320 with GuiDown.
            Dim ScavengeSecondTableHeight As Integer = game.ScreenHeight - 700
            If game.EditObj.GuiDown = True Then
                ScavengeSecondTableHeight += 220
            End If
            If ScavengeSecondTableHeight < 200 Then
                ScavengeSecondTableHeight = 200
            End If
            CurrID = CurrID - 10

            ' The table is drawn at x 0, y CurrID, 820 pixels wide and ScavengeSecondTableHeight
            ' tall, with 25 as the last argument.
            IO_AddTable(ZoneOverViewTextID, 0, CurrID, 820, ScavengeSecondTableHeight, 25)

        End With



    End Sub
    ''' <summary>
    ''' Draws the mining overview: a title, a count of resource hexes and mining assets, and a table
    ''' with one row per owned hex whose MiningEase is positive and whose MiningDiscovery is below
    ''' 1.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_Mining(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim data As String = "SE_Data"

        Dim ScavengeZone As Integer
        Dim MiningEase As Integer
        Dim MiningType As Integer
        Dim MiningReserve As Integer
        Dim MiningDiscovery As Integer
        Dim miningValue As Integer
        Dim RegimeID As Integer
        Dim HexMining As Integer

        Dim y As Integer
        Dim mem As Integer
        Dim colid As Integer

        Dim Done As Boolean
        Dim zoneid As Integer
        Dim hexzone As Integer
        Dim v As Integer

        Dim i As Integer
        Dim CurrID As Integer
        Dim x As Integer
        Dim z As Integer
        Dim mineStatus As Integer
        Dim discoveryPct As Integer
        Dim defType As Integer
        Dim assetLevel As Integer
        Dim assetType As Integer
        Dim defLevel As Integer
        Dim hexOwner As Integer
        Dim hexEase As Integer
        Dim hexDiscovery As Integer
        Dim hexResource As Integer
        Dim hexReserve As Integer
        Dim slot As Integer
        Dim presentEventId As Integer

        Dim a As String
        Dim b As String
        Dim w As String
        Dim reserveText As String


        Dim sl As SimpleList


        Dim disVar = CheckStringlistID("SE_IO", 158, 0, 0)


        ' This is the regime at index game.Data.Turn; zone ownership is checked against its id.
        RegimeID = game.Data.RegimeObj(game.Data.Turn).id
        Dim slZones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 277, 0, 0))
        Dim slMines = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 387, 0, 0))
        Dim slZoneScavengables = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 123, 0, 0))
        Dim slAssets = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 160, 0, 0))

        slZoneScavengables = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 123, 0, 0))
        slAssets = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 160, 0, 0))
        Dim slExploredZones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 148, 0, 0))
        Dim slZoneDef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 144, 0, 0))
        Dim slZoneScavengablesDiscovery = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 149, 0, 0))
        Dim slBuiltAssets = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 166, 0, 0))
        Dim slAssetType = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 241, 0, 0))
        Dim slArsenalShipGroups = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 196, 0, 0))
        Dim slArsenalShipGroupDef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 204, 0, 0))
        Dim slTurnProgress = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(data, 287, 0, 0))


        Dim slRoleAssignments = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))
        With game.Data
            ' These library-variable ids stay unchanged in this method, because row values are
            ' read into separate variables, and the map scan reads each hex through them.
            ScavengeZone = .FindLibVar("Zones", data)
            MiningEase = .FindLibVar("MiningEase", data)
            MiningType = .FindLibVar("MiningType", data)
            MiningReserve = .FindLibVar("MiningReserve", data)
            MiningDiscovery = .FindLibVar("MiningDiscovery", data)

            Done = False

            a = "Mining Overview"

            IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            ' The title block matches the archeology screen, except that the title width is 500.
            IO_AddTextAndReturnHeight(a, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)


            ' These parallel arrays share one index per table row: zone name, resource label,
            ' ease, level text, reserve and hex coordinates.
            Dim miningZones(9999) As String
            Dim miningEases(9999) As Integer
            Dim miningResources(9999) As String
            Dim miningReserves(9999) As Integer
            Dim miningLevels(9999) As String
            Dim miningHexx(9999) As Integer
            Dim miningHexy(9999) As Integer

            ' The counters start at -1 so the first hex gets index 0 and count + 1 gives the
            ' totals in the summary line.
            Dim MiningCount As Integer = -1
            Dim MiningLevelCount As Integer = -1
            sl = New SimpleList
            For y = 0 To (.StringListObj(slZoneScavengables).Length)
                zoneid = CInt(Val(.StringListObj(slZoneScavengables).Data(y, 0)))
                x = CInt(Val(.StringListObj(slZoneScavengables).Data(y, 8)))
                ' Only zones whose column 8 equals the current regime are processed.
                If x = RegimeID Then
                    Dim hexCoords As CoordList
                    ' A new CoordList per zone keeps level lookups limited to this zone's recorded
                    ' assets.
                    hexCoords = New CoordList
                    ' MiningLevel is declared by the For itself. Pass 1 runs before pass 0, and an
                    ' explored row is recorded only in the pass equal to its definition level.
                    For MiningLevel = 1 To 0 Step -1
                        Done = False
                        For mem = 0 To .StringListObj(slExploredZones).Length
                            ' The hex at the row's coordinates (columns 3 and 4) is read before
                            ' the zone test, so every explored row, in any zone, needs coordinates
                            ' that index into the map.
                            HexMining = CInt(Val(.StringListObj(slExploredZones).Data(mem, 3)))
                            colid = CInt(Val(.StringListObj(slExploredZones).Data(mem, 4)))
                            miningValue = .MapObj(0).HexObj(HexMining, colid).GetHexLibVarValue(ScavengeZone)

                            ' A row matches if either its zone column or the zone number on the
                            ' hex at its coordinates equals the current zone, and its zone column
                            ' must still be positive.
                            If (CInt(.StringListObj(slExploredZones).Data(mem, 0)) = zoneid Or miningValue = zoneid) AndAlso CInt(.StringListObj(slExploredZones).Data(mem, 0)) > 0 Then
                                z = CInt(Val(.StringListObj(slExploredZones).Data(mem, 8)))
                                i = CInt(Val(.StringListObj(slExploredZones).Data(mem, 1)))
                                HexMining = CInt(Val(.StringListObj(slExploredZones).Data(mem, 3)))
                                colid = CInt(Val(.StringListObj(slExploredZones).Data(mem, 4)))
                                CurrID = CInt(Val(.StringListObj(slExploredZones).Data(mem, 6)))
                                ' Status and percentage go into their own variables here, leaving
                                ' MiningEase and MiningDiscovery holding the ids needed in the map
                                ' scan.
                                mineStatus = CInt(Val(.StringListObj(slExploredZones).Data(mem, 5)))
                                discoveryPct = CInt(Val(.StringListObj(slExploredZones).Data(mem, 11)))
                                reserveText = .StringListObj(slExploredZones).Data(mem, 10)

                                a = .StringListObj(slZoneDef).GetData(0, i, 1)
                                defType = CInt(Val(.StringListObj(slZoneDef).GetData(0, i, 3)))
                                assetLevel = CInt(Val(.StringListObj(slZoneDef).GetData(0, i, 2)))
                                assetType = CInt(Val(.StringListObj(slZoneDef).GetData(0, i, 4)))
                                defLevel = CInt(Val(.StringListObj(slZoneDef).GetData(0, i, 5)))
                                If MiningLevel = defLevel Then
                                    w = ""
                                    ' A construction value of 1 or more gives "Under
                                    ' construction". Otherwise status -2, -1 and 0 map to Closed,
                                    ' Mothball and Starting, and a positive status shows the
                                    ' percentage, such as "60%".
                                    If z < 1 Then
                                        If mineStatus = -2 Then
                                            w = "Closed"
                                        ElseIf mineStatus = -1 Then
                                            w = "Mothball"
                                        ElseIf mineStatus = 0 Then
                                            w = "Starting"
                                        Else
                                            w = discoveryPct.ToString & "%"
                                        End If
                                    Else
                                        w = "Under construction"
                                    End If

                                    ' Mining assets are those of asset type 2, with their level
                                    ' kept in data1 for the map scan.
                                    If assetType = 2 Then
                                        hexCoords.AddCoord(HexMining, colid, 0, assetLevel, 0)
                                    End If


                                End If
                            End If
                        Next

                    Next
                    ' The whole map, with both bounds inclusive, is scanned for each owned zone.
                    For i1 = 0 To .MapObj(0).MapWidth
                        For i2 = 0 To .MapObj(0).MapHeight
                            miningValue = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(ScavengeZone)

                            If miningValue = zoneid And zoneid > 0 Then
                                ' The owner is read again from the zone list, keyed by the hex's
                                ' zone number, which here equals the current zone id.
                                hexOwner = CInt(Val(.StringListObj(slZoneScavengables).GetData(0, miningValue, 8)))
                                If miningValue > 0 And hexOwner = RegimeID Then
                                    hexEase = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(MiningEase)
                                    hexDiscovery = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(MiningDiscovery)
                                    ' A hex is listed only with positive ease and discovery below
                                    ' 1: ease 3 with discovery 0 is listed, while ease 0, or
                                    ' discovery 1 or more, is skipped.
                                    If hexEase > 0 And hexDiscovery < 1 Then
                                        MiningCount += 1
                                        hexResource = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(MiningType)
                                        w = ""
                                        ' Resource codes 1 to 5 become Oil, Metals, Rare Metals,
                                        ' Radioactives and Water, and any other code leaves the
                                        ' name empty.
                                        If hexResource = 1 Then
                                            w = "Oil"
                                        End If
                                        If hexResource = 2 Then
                                            w = "Metals"
                                        End If
                                        If hexResource = 3 Then
                                            w = "Rare Metals"
                                        End If
                                        If hexResource = 4 Then
                                            w = "Radioactives"
                                        End If
                                        If hexResource = 5 Then
                                            w = "Water"
                                        End If
                                        ' The coordinates are added to the label, so code 2 at hex
                                        ' (4,9) shows "Metals(4,9)".
                                        w = w & "(" & i1.ToString & "," & i2.ToString & ")"
                                        miningResources(MiningCount) = w
                                        miningEases(MiningCount) = hexEase
                                        ' If the hex holds a recorded mining asset, its level is
                                        ' shown through GetRomanNumerical and counted in
                                        ' MiningLevelCount; otherwise "-" is shown.
                                        slot = hexCoords.FindSlot(i1, i2, 0)
                                        If slot > -1 Then
                                            slot = hexCoords.coord(slot).data1
                                            w = "Level " & game.HandyFunctionsObj.GetRomanNumerical(slot)
                                            MiningLevelCount += 1
                                        Else
                                            w = "-"
                                        End If
                                        miningLevels(MiningCount) = w
                                        ' The reserve is kept as a number so the Reserves column
                                        ' can be typed as Number.
                                        hexReserve = .MapObj(0).HexObj(i1, i2).GetHexLibVarValue(MiningReserve)
                                        miningReserves(MiningCount) = hexReserve
                                        miningHexx(MiningCount) = i1
                                        miningHexy(MiningCount) = i2
                                        ' The zone name comes from column 7 of the zone row, keyed
                                        ' by zone id.
                                        miningZones(MiningCount) = .StringListObj(slZoneScavengables).GetData(0, zoneid, 7)
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            Next
            sl.Sort()


            ' The summary line is drawn at y 40, with both totals shown as counter + 1.
            CurrID = 40
            w = "We control " & (MiningCount + 1).ToString & " Resource Hexes and " & (MiningLevelCount + 1).ToString & " Mining Assets."
            IO_AddText(w, 0, CurrID, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            CurrID += 25
            v = HexMining
            z = CurrID
            Dim ScavengesX As Integer = 1
            presentEventId = CheckGetEventByLib("SE_Present", 902, 0, 0)
            ' Inside-tab open mode is set up with a new list holding a single entry keyed 1, the
            ' same way as on the archeology screen.
            game.EditObj.UdsInsideTabOpenMode = True


            game.EditObj.udsInsideTabOpenModeList = New SimpleList
            game.EditObj.udsInsideTabOpenModeList.Add(ScavengesX, 1, 0, 0, 0, 0, 0, True, False)
            HexMining = v
            ' As on the archeology screen, the table top ends up at 65 + 20 - 10 = 75.
            CurrID = z + 20
            ' This is the same shared table list as the archeology screen, so it is cleared and
            ' given five columns instead of six.
            Dim ZoneOverViewTextID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
            With game.Data.StringListObj(ZoneOverViewTextID)
                .Clear()
                .AddCol(0, "Zone".ToUpper)
                .AddCol(1, "Resource".ToUpper)
                .AddCol(2, "Accesibility".ToUpper)
                .AddCol(3, "Mine Level".ToUpper)
                .AddCol(4, "Reserves".ToUpper)


                .ColValueType(0) = NewEnums.LibVarValueType.Text
                .ColValueType(1) = NewEnums.LibVarValueType.Text
                ' Accessibility and Reserves are typed as numbers because they hold integer
                ' values, while the level column holds text such as "-".
                .ColValueType(2) = NewEnums.LibVarValueType.Number
                .ColValueType(3) = NewEnums.LibVarValueType.Text
                .ColValueType(4) = NewEnums.LibVarValueType.Number
                ' Column widths add up to 800 of the 820-pixel table width.
                .ColWidth(0) = 200
                .ColWidth(1) = 200
                .ColWidth(2) = 133
                .ColWidth(3) = 133
                .ColWidth(4) = 134
                ' One row is added per collected hex in scan order; with MiningCount at -1 only
                ' the headers remain.
                For y = 0 To MiningCount
                    .AddRowWithData(miningZones(y), miningResources(y), miningEases(y).ToString, miningLevels(y).ToString, miningReserves(y).ToString)
                    ' .Length is the index of the row just added, so each of its five cells gets
                    ' the same click text built from that hex's coordinates.
                    .TempDesc(.Length, 0) = "Click to go to Hex#HARDXY#" & miningHexx(y).ToString & "#" & miningHexy(y).ToString & "#3"
                    .TempDesc(.Length, 1) = "Click to go to Hex#HARDXY#" & miningHexx(y).ToString & "#" & miningHexy(y).ToString & "#3"
                    .TempDesc(.Length, 2) = "Click to go to Hex#HARDXY#" & miningHexx(y).ToString & "#" & miningHexy(y).ToString & "#3"
                    .TempDesc(.Length, 3) = "Click to go to Hex#HARDXY#" & miningHexx(y).ToString & "#" & miningHexy(y).ToString & "#3"
                    .TempDesc(.Length, 4) = "Click to go to Hex#HARDXY#" & miningHexx(y).ToString & "#" & miningHexy(y).ToString & "#3"
                Next
            End With
            ' The same height rule applies: screen height minus 700, plus 220 with GuiDown, and
            ' never below 200.
            Dim ScavengeSecondTableHeight As Integer = game.ScreenHeight - 700
            If game.EditObj.GuiDown = True Then
                ScavengeSecondTableHeight += 220
            End If
            If ScavengeSecondTableHeight < 200 Then
                ScavengeSecondTableHeight = 200
            End If
            CurrID = CurrID - 10

            ' The table is drawn at x 0, y CurrID, 820 pixels wide, with the computed height and
            ' 25 as the last argument.
            IO_AddTable(ZoneOverViewTextID, 0, CurrID, 820, ScavengeSecondTableHeight, 25)

        End With



    End Sub
End Class
