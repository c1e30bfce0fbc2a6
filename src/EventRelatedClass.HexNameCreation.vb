' Assigns a name-list row ID to every hex of map 0 and stores it in the hex's "hexname" library
' variable. Existing IDs are loaded into the in-memory matrix sngAr2, and each later pass appends
' rows to the SE_Data hex-name string list. New IDs continue upward from biggestHexNameListId, and
' each pass mostly fills only hexes whose sngAr2 value is still below 1, so the order of the
' passes decides which feature claims a contested hex. The free-folk and perk passes run every
' call; ruins, islands, settlements, river cities and sea zones run only while game.Data.Round is
' below 1. Only the final loop writes sngAr2 back to the hexes.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Rows are appended as ID, name, category, extra value, then optional strings. The categories
    ''' written are 1 free folk, 2 perk or ruins, 5 land area, 6 sea area, 7 island, 8 sea zone and
    ''' 9 river.
    ''' </summary>
    Sub HexNameCreation(Optional ByVal firstCall As Boolean = False)
        Dim sPal As String = "SE_Random"
        Dim sData As String = "SE_Data"
        Dim sLing As String = "SE_Linguistic"
        Dim hname As String = ""
        Dim x, y, z, a, MapWidth, MapHeight, fx, fy As Integer
        Dim lid, lid2, LandType, BuildType, zoneID, hnStrIDA, RuinsStrID, hnCheckStringListIDSR As Integer
        Dim zonesLibVarID, hexnameLibVarID, biggestHexNameListId, freeFolkLibVarID, colonyZoneLibVarID, HexNameStrID, zoneNameStrID As Integer
        Dim loopW, loopH, loopD As Integer
        Dim NumZones As Integer = 0
        Dim LandSize, SeaSize As Integer

        ' Coordinates run inclusively from 0 to MapWidth and 0 to MapHeight in every loop below.
        MapWidth = game.Data.MapObj(0).MapWidth
        MapHeight = game.Data.MapObj(0).MapHeight
        ' Every AIMatrix below is built from game.DC2AIObj, so the map and its temporary hex
        ' neighbours are set up on it before any matrix is created.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()
        ' Each of these resolves a library string list to an index into game.Data.StringListObj.
        ' HexNameStrID is the list that receives every new row, zoneNameStrID supplies sea zone
        ' names, and RuinsStrID supplies ruin names.
        hnCheckStringListIDSR = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sPal, 84, 0, 0))
        hnStrIDA = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sPal, 86, 0, 0))
        HexNameStrID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 382, 0, 0))
        zoneNameStrID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sData, 123, 0, 0))
        RuinsStrID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sPal, 132, 0, 0))
        ' Library variable indexes read per hex below. lid2 ("perk") drives both the perk pass and
        ' the settlement pass.
        With game.Data
            colonyZoneLibVarID = .FindLibVar("ColonyZoneId", sPal)
            freeFolkLibVarID = .FindLibVar("freeFolk", sData)
            lid2 = .FindLibVar("perk", sData)
            zonesLibVarID = .FindLibVar("zones", sData)
            hexnameLibVarID = .FindLibVar("hexname", sData)
        End With
        ' New rows are numbered above the highest ID already in column 0. Clamping a negative
        ' result to 0 makes the first appended row get ID 1.
        biggestHexNameListId = game.Data.StringListObj(HexNameStrID).GetHighestValue(0, True)
        If biggestHexNameListId < 0 Then biggestHexNameListId = 0
        Dim sngAr2 As New AIMatrix(game.DC2AIObj)
        ' Loads the current hex names so that hexes named by earlier calls keep their IDs unless a
        ' pass below replaces them.
        For x = 0 To MapWidth
            For y = 0 To MapHeight
                sngAr2.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(hexnameLibVarID)
            Next
        Next
        'special hexnames handling independently
        For x = 0 To MapWidth
            For y = 0 To MapHeight
                ' z holds the hex's free-folk value; any positive value marks a free-folk hex.
                z = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(freeFolkLibVarID)
                If z > 0 And sngAr2.Value(x, y) > 0 Then
                    ' Column 2 of an existing row is its category. On a free-folk hex, a name of
                    ' category 2 or higher is cleared so the hex is renamed below. Category 1 or a
                    ' non-numeric value (Val gives 0) keeps it.
                    zoneID = CInt(Val(game.Data.StringListObj(HexNameStrID).GetData(0, sngAr2.Value(x, y), 2)))
                    If zoneID > 1 Then sngAr2.Value(x, y) = 0
                End If
                ' Each unnamed free-folk hex gets its own row, so neighbouring free-folk hexes do
                ' not share a name.
                If z > 0 And sngAr2.Value(x, y) < 1 Then
                    biggestHexNameListId += 1
                    hname = Helper_GetLinguisticsName(sLing, 41, 0, 0, 382, 1, 0)
                    game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "1", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    sngAr2.Value(x, y) = biggestHexNameListId
                End If
            Next
        Next
        For x = 0 To MapWidth
            For y = 0 To MapHeight
                ' Same scheme for perk hexes. The perk value z is passed to the linguistics
                ' helper, so the generated name can depend on it.
                z = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(lid2)
                If z > 0 And sngAr2.Value(x, y) < 1 Then
                    biggestHexNameListId += 1
                    hname = Helper_GetLinguisticsName(sLing, 42, 0, 0, 382, 1, z)
                    game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "2", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    sngAr2.Value(x, y) = biggestHexNameListId
                End If
            Next
        Next
        'ruins get names
        If game.Data.Round < 1 Then
            ' MaxPal is the highest row key in the ruins list and sets the size of PalArray. When
            ' MaxPal is 0 or less, no ruins are named.
            Dim MaxPal As Integer = game.Data.StringListObj(RuinsStrID).GetHighestValue(0, False)
            If MaxPal > 0 Then
                ' PalArray maps a colony zone ID to the hex-name ID already created for it. All
                ' ruins hexes in the same colony zone therefore share one row. For example, three
                ' ruins hexes with colony zone 4 produce one row, and the second and third reuse
                ' PalArray(4).
                Dim PalArray(MaxPal + 500) As Integer
                For x = 0 To MapWidth
                    For y = 0 To MapHeight
                        z = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                        ' A landscape counts as ruins when its lower-cased name contains "ruins".
                        ' Hexes that are already named are skipped.
                        If sngAr2.Value(x, y) < 1 And InStr(game.Data.LandscapeTypeObj(z).Name.ToLower, "ruins") > 0 Then
                            ' Ruins with no positive colony zone stay unnamed in this pass.
                            lid = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(colonyZoneLibVarID)
                            If lid > 0 Then
                                If PalArray(lid) > 0 Then
                                    sngAr2.Value(x, y) = PalArray(lid)
                                Else
                                    hname = game.Data.StringListObj(RuinsStrID).GetData(0, lid, 1)
                                    ' Ruin names of two characters or fewer are skipped. PalArray
                                    ' stays 0 for that zone, so later hexes of the same zone look
                                    ' the name up again and skip it again.
                                    If hname.Length > 2 Then
                                        hname = hname & " Ruins"
                                        biggestHexNameListId += 1
                                        game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "2", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        sngAr2.Value(x, y) = biggestHexNameListId
                                        PalArray(lid) = biggestHexNameListId
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        End If
        ' Island naming, run only when the navy helper reports true. SizeMatrix marks hexes that
        ' block the flood (sea and already-named land with 1). SeaMatrix marks sea only.
        If game.Data.Round < 1 And game.EventRelatedObj.Helper_NavyEnabled Then
            NumZones = 0 'Number of IslandSeazones
            Dim ZoneMatrix As New AIMatrix(game.DC2AIObj)
            Dim SeaZoneMatrix As New AIMatrix(game.DC2AIObj)
            Dim SizeMatrix As New AIMatrix(game.DC2AIObj)
            Dim SeaMatrix As New AIMatrix(game.DC2AIObj)
            For x = 0 To MapWidth
                For y = 0 To MapHeight
                    SizeMatrix.Value(x, y) = 0
                    LandType = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                    If game.Data.LandscapeTypeObj(LandType).IsSea = True Then
                        SizeMatrix.Value(x, y) = 1
                        SeaMatrix.Value(x, y) = 1
                    Else
                        If sngAr2.Value(x, y) > 0 Then SizeMatrix.Value(x, y) = 1
                    End If
                Next
            Next
            For x = 0 To MapWidth
                For y = 0 To MapHeight
                    ' Every open land hex not yet in a zone seeds a new zone number. Hexes reached
                    ' by an earlier flood already carry a zone value and are not reseeded, even
                    ' when their zone failed the size test.
                    If ZoneMatrix.Value(x, y) < 1 And SizeMatrix.Value(x, y) < 1 Then
                        'Open Continent Hex found
                        LandType = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                        zoneID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonesLibVarID)
                        If game.Data.LandscapeTypeObj(LandType).IsSea = False Then
                            NumZones += 1
                            ZoneMatrix.Value(x, y) = NumZones
                            SeaZoneMatrix.Value(x, y) = NumZones
                            ' The zone value is expanded over the land (ZoneMatrix, masked by
                            ' SizeMatrix) and separately from the same seed against SeaMatrix. The
                            ' hex counts of each give LandSize and SeaSize.
                            ZoneMatrix.ExpandSpecificValueForAnyRegimeMasked(NumZones, 19, SizeMatrix, False)
                            SeaZoneMatrix.ExpandSpecificValueForAnyRegimeMasked(NumZones, 19, SeaMatrix, False)
                            LandSize = ZoneMatrix.CountHexes(NumZones, NumZones)
                            SeaSize = SeaZoneMatrix.CountHexes(NumZones, NumZones)
                            ' Accepts small regions (under 29 land hexes) whose SeaSize equals
                            ' LandSize, or exceeds it by 1 when LandSize is at least 3, or by 2
                            ' when at least 5. For example, LandSize 4 with SeaSize 5 passes the
                            ' second clause, while LandSize 2 with SeaSize 3 fails every clause.
                            If (LandSize > 0 And LandSize < 29 And SeaSize = LandSize) Or (LandSize >= 3 And LandSize < 29 And SeaSize = LandSize + 1) Or (LandSize >= 5 And LandSize < 29 And SeaSize = LandSize + 2) Then
                                biggestHexNameListId += 1
                                ' Build ground 7 asks the linguistics helper for variant 7, and
                                ' all other ground asks for variant 31.
                                If game.Data.LandscapeTypeObj(LandType).BuildGround = 7 Then
                                    hname = Helper_GetLinguisticsName(sLing, 43, 0, 0, 382, 1, 7)
                                Else
                                    hname = Helper_GetLinguisticsName(sLing, 43, 0, 0, 382, 1, 31)
                                End If
                                ' Column 3 stores the local zone number. All hexes flooded with
                                ' that number then take the new ID, including the seed hex set
                                ' just above.
                                game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "7", NumZones.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                sngAr2.Value(x, y) = biggestHexNameListId
                                For fx = 0 To MapWidth
                                    For fy = 0 To MapHeight
                                        If ZoneMatrix.Value(fx, fy) = NumZones Then
                                            sngAr2.Value(fx, fy) = biggestHexNameListId
                                        End If
                                    Next
                                Next
                            End If
                        End If
                    End If
                Next
            Next
        End If
        'better city generation for AI
        If game.Data.Round < 1 Then
            ' Settlement pass. BuildMatrix holds each hex's build ground (1 to 7) or 999999 for
            ' unbuildable or already-named hexes. SeaMatrix holds 1 for sea hexes without a zone
            ' and 999999 otherwise.
            Dim ProbeMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
            Dim BuildMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
            Dim SeaMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
            Dim BuildingType As Integer
            Dim haveBuilt As Boolean
            Dim MinBuilt, MinLandToSea As Integer
            Dim bx, by As Integer
            Dim tx As Coordinate
            For x = 0 To MapWidth
                For y = 0 To MapHeight
                    LandType = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                    BuildType = game.Data.LandscapeTypeObj(LandType).BuildGround
                    If BuildType > 0 And BuildType < 8 Then
                        BuildMatrix.Value(x, y) = BuildType
                    Else
                        BuildMatrix.Value(x, y) = 999999
                    End If
                    ' Already-named hexes are blocked in BuildMatrix, so no settlement area can
                    ' spread across them.
                    If sngAr2.Value(x, y) > 0 Then
                        BuildMatrix.Value(x, y) = 999999
                    End If
                    If game.Data.LandscapeTypeObj(LandType).IsSea = True Then
                        ' Sea hexes that already belong to a zone are left to the sea-zone pass
                        ' near the end and are excluded here.
                        zoneID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonesLibVarID)
                        If zoneID < 1 Then
                            SeaMatrix.Value(x, y) = 1
                        Else
                            SeaMatrix.Value(x, y) = 999999
                        End If
                    Else
                        SeaMatrix.Value(x, y) = 999999
                    End If
                Next
            Next
            For x = 0 To MapWidth
                For y = 0 To MapHeight
                    BuildingType = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(lid2)
                    'only apply on empty hexes
                    If sngAr2.Value(x, y) < 1 Then
                        ' A seed must be an unnamed buildable land hex that is still open in
                        ' BuildMatrix, or an unzoned sea hex.
                        If BuildMatrix.Value(x, y) < 999999 Or SeaMatrix.Value(x, y) = 1 Then
                            LandType = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                            BuildType = game.Data.LandscapeTypeObj(LandType).BuildGround
                            If (BuildType > 0 And BuildType < 8) Or game.Data.LandscapeTypeObj(LandType).IsSea = True Then
                                ' MinBuilt is the limit passed to the expansion and MinLandToSea
                                ' is the minimum region size. The defaults 50 and 10 apply to
                                ' build grounds 3 and 4. Sea overrides both last, so a sea seed
                                ' uses 999999 and 1.
                                MinBuilt = 50
                                MinLandToSea = 10
                                If BuildType = 6 Then
                                    MinBuilt = 999  'no estates on hills
                                    MinLandToSea = 1
                                End If
                                If BuildType = 1 Then
                                    MinBuilt = 50
                                    MinLandToSea = 2
                                End If
                                If BuildType = 2 Then
                                    MinBuilt = 100
                                    MinLandToSea = 20
                                End If
                                If BuildType = 5 Then
                                    MinBuilt = 100
                                    MinLandToSea = 20
                                End If
                                If BuildType = 7 Then
                                    MinBuilt = 50
                                    MinLandToSea = 1
                                End If
                                If game.Data.LandscapeTypeObj(LandType).IsSea = True Then
                                    MinBuilt = 999999
                                    MinLandToSea = 1
                                End If
                                ' Counts the six neighbours (HexNeighbour directions 1 to 6) that
                                ' are either open with the same build ground or have the same
                                ' landscape type. One match is enough, and sea seeds skip the
                                ' check.
                                haveBuilt = False
                                bx = 0
                                For by = 1 To 6
                                    tx = game.HandyFunctionsObj.HexNeighbour(x, y, 0, by)
                                    If tx.onmap = True Then
                                        If BuildMatrix.Value(tx.x, tx.y) = BuildType Then
                                            bx += 1
                                        ElseIf game.Data.MapObj(0).HexObj(tx.x, tx.y).LandscapeType = game.Data.MapObj(0).HexObj(x, y).LandscapeType Then
                                            bx += 1
                                        End If
                                    End If
                                Next
                                If bx >= 1 Then
                                    haveBuilt = True
                                End If
                                If game.Data.LandscapeTypeObj(LandType).IsSea = True Then
                                    haveBuilt = True
                                End If
                                'only attempt to create zone if have at least a neighbouring specific landscape
                                If haveBuilt = True Then
                                    ' A fresh probe is seeded with 1 at this hex and expanded
                                    ' through hexes of the same build ground (land) or through
                                    ' unzoned sea (SeaMatrix value 1).
                                    ProbeMatrix = New AIMatrix(game.DC2AIObj)
                                    ProbeMatrix.Value(x, y) = 1
                                    If game.Data.LandscapeTypeObj(LandType).IsSea = False Then
                                        ProbeMatrix.ExpandValueWithoutRegimesWithMaskAndMax(1, BuildMatrix, BuildType, MinBuilt)
                                    Else
                                        ProbeMatrix.ExpandValueWithoutRegimesWithMaskAndMax(1, SeaMatrix, 1, MinBuilt)
                                    End If
                                    LandSize = ProbeMatrix.CountHexes(1, 1)
                                    'only put if have enough space, larger for sea areas
                                    If LandSize >= MinLandToSea Then
                                        ' The region is big enough. For example, build ground 2
                                        ' needs at least 20 probed hexes, and hills (6) need only
                                        ' 1. Land rows store the build ground in column 3, and sea
                                        ' rows store 1.
                                        biggestHexNameListId += 1
                                        If game.Data.LandscapeTypeObj(LandType).IsSea = False Then
                                            hname = Helper_GetLinguisticsName(sLing, 43, 0, 0, 382, 1, BuildType)
                                            game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "5", BuildType.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        Else
                                            hname = Helper_GetLinguisticsName(sLing, 22, 0, 0, 382, 1, 0)
                                            game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "6", 1.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        End If
                                        For fx = 0 To MapWidth
                                            For fy = 0 To MapHeight
                                                ' Only unnamed hexes inside the probe take the new
                                                ' ID, so names set by earlier passes are kept.
                                                If ProbeMatrix.Value(fx, fy) = 1 And sngAr2.Value(fx, fy) < 1 Then
                                                    sngAr2.Value(fx, fy) = biggestHexNameListId
                                                End If
                                            Next
                                        Next
                                        ' The probed hexes are blocked in BuildMatrix whether or
                                        ' not a name was made. A rejected land region is therefore
                                        ' not probed again from another of its hexes.
                                        BuildMatrix.SetAllValuesToWithMask(999999, ProbeMatrix, 1)
                                    Else
                                        BuildMatrix.SetAllValuesToWithMask(999999, ProbeMatrix, 1)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If
        'river cities
        If game.Data.Round < 1 Then
            ' River-city pass. ProbeMatrix keeps one flag per hex side (6 slots): land hexes start
            ' at 1 and sea hexes at 0. A slot is cleared once a river expansion covers it, so each
            ' river stretch seeds at most once.
            Dim ProbeMatrix As MapMatrix2Plus6int = New MapMatrix2Plus6int(MapWidth, MapHeight)
            Dim RiverMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
            Dim ThisHex, PrevHex, NextHex, OPrevHex, ONextHex As Coordinate
            Dim dtempfirst, riverOK As Integer
            Dim MatrixArray2 As MapMatrix2Plus6int
            Dim totalcounter, highestweight As Integer
            Dim DirectionD1, DirectionD2 As SimpleList
            Dim sx, sy, cx As Integer
            Dim ThisIdentifier As Integer
            Dim FoundZone As Boolean
            Dim compareloop, tempintb, compareloopIntC As Integer
            Dim Regex As String
            For x = 0 To MapWidth
                For y = 0 To MapHeight
                    If game.HandyFunctionsObj.IsHexSea(x, y, 0) = True Then
                        ProbeMatrix.Value(x, y, 0) = 0
                        ProbeMatrix.Value(x, y, 1) = 0
                        ProbeMatrix.Value(x, y, 2) = 0
                        ProbeMatrix.Value(x, y, 3) = 0
                        ProbeMatrix.Value(x, y, 4) = 0
                        ProbeMatrix.Value(x, y, 5) = 0
                    Else
                        ProbeMatrix.Value(x, y, 0) = 1
                        ProbeMatrix.Value(x, y, 1) = 1
                        ProbeMatrix.Value(x, y, 2) = 1
                        ProbeMatrix.Value(x, y, 3) = 1
                        ProbeMatrix.Value(x, y, 4) = 1
                        ProbeMatrix.Value(x, y, 5) = 1
                    End If
                Next
            Next
            ' Only river types 0 to 3 and 6 to 9 qualify. RiverScanArray turns each of them into a
            ' variant from 1 to 4 for the linguistics helper, so types 0 and 6 both give 1.
            Dim bRiverTypeArray(99) As Boolean   'scan indexes 0 to 99 for, gets converted to the right value besides index
            Dim RiverScanArray(99) As Integer   'scan indexes 0 to 99 for, values weird so have to swap
            bRiverTypeArray(0) = True
            bRiverTypeArray(1) = True
            bRiverTypeArray(2) = True
            bRiverTypeArray(3) = True
            bRiverTypeArray(6) = True
            bRiverTypeArray(7) = True
            bRiverTypeArray(8) = True
            bRiverTypeArray(9) = True

            RiverScanArray(0) = 1
            RiverScanArray(1) = 2
            RiverScanArray(2) = 3
            RiverScanArray(3) = 4
            RiverScanArray(6) = 1
            RiverScanArray(7) = 2
            RiverScanArray(8) = 3
            RiverScanArray(9) = 4
            ' The spread limit handed to ExpandRiver shrinks as the map grows. For example, a 150
            ' by 150 map (area 22500) is over 16000 but not over 24000, so it gets 25.
            Dim RiverActivateOnSpread As Integer = 29   'things closer than this to a river are too close
            If (MapWidth * MapHeight) > 16000 Then
                RiverActivateOnSpread = 25
                If (MapWidth * MapHeight) > 24000 Then
                    RiverActivateOnSpread = 20
                    If (MapWidth * MapHeight) > 28000 Then
                        RiverActivateOnSpread = 15
                        If (MapWidth * MapHeight) > 32000 Then
                            RiverActivateOnSpread = 10
                        End If
                    End If
                End If
            End If
            For loopW = 0 To MapWidth
                For loopH = 0 To MapHeight
                    For loopD = 0 To 5
                        If ProbeMatrix.Value(loopW, loopH, loopD) > 0 Then
                            'has river, now must see what land or river(or possibly lake bound) it flows to if to see if big enough to help
                            If game.Data.MapObj(0).HexObj(loopW, loopH).RiverType(loopD) > -1 Then
                                ' A river type of -1 means no river on that side. Any other type
                                ' is used as an index into the 100-entry eligibility table.
                                If bRiverTypeArray(game.Data.MapObj(0).HexObj(loopW, loopH).RiverType(loopD)) = True Then
                                    ' HexNeighbour takes directions 1 to 6, so side index loopD
                                    ' maps to direction loopD + 1. ThisHex is the hex across the
                                    ' river side.
                                    ThisHex = game.HandyFunctionsObj.HexNeighbour(loopW, loopH, 0, loopD + 1)
                                    If ThisHex.onmap = True Then
                                        'flows to
                                        dtempfirst = loopD - 1
                                        ' PrevHex and NextHex are this hex's neighbours on the two
                                        ' sides adjacent to loopD, wrapping between 0 and 5.
                                        If dtempfirst < 0 Then dtempfirst = 5
                                        PrevHex = game.HandyFunctionsObj.HexNeighbour(loopW, loopH, 0, dtempfirst + 1)
                                        dtempfirst = loopD + 1
                                        If dtempfirst > 5 Then dtempfirst = 0
                                        NextHex = game.HandyFunctionsObj.HexNeighbour(loopW, loopH, 0, dtempfirst + 1)
                                        'get other side of river
                                        dtempfirst = loopD + 3
                                        ' The opposite side is loopD + 3 mod 6, and OPrevHex and
                                        ' ONextHex are ThisHex's neighbours on the sides next to
                                        ' it. For example, loopD 4 gives opposite side 1, so
                                        ' ThisHex's sides 0 and 2 (directions 1 and 3) are
                                        ' checked.
                                        If dtempfirst > 5 Then dtempfirst = dtempfirst - 6
                                        dtempfirst = dtempfirst - 1
                                        If dtempfirst < 0 Then dtempfirst = 5
                                        OPrevHex = game.HandyFunctionsObj.HexNeighbour(ThisHex.x, ThisHex.y, 0, dtempfirst + 1)
                                        dtempfirst = loopD + 3
                                        If dtempfirst > 5 Then dtempfirst = dtempfirst - 6
                                        dtempfirst = dtempfirst + 1
                                        If dtempfirst > 5 Then dtempfirst = 0
                                        ONextHex = game.HandyFunctionsObj.HexNeighbour(ThisHex.x, ThisHex.y, 0, dtempfirst + 1)
                                        ' riverOK counts how many of the four hexes flanking the
                                        ' river side are sea. The river is used only if at least
                                        ' one is.
                                        riverOK = 0
                                        If PrevHex.onmap = True Then
                                            If game.HandyFunctionsObj.IsHexSea(PrevHex.x, PrevHex.y, 0) = True Then riverOK = riverOK + 1
                                        End If
                                        If NextHex.onmap = True Then
                                            If game.HandyFunctionsObj.IsHexSea(NextHex.x, NextHex.y, 0) = True Then riverOK = riverOK + 1
                                        End If
                                        If OPrevHex.onmap = True Then
                                            If game.HandyFunctionsObj.IsHexSea(OPrevHex.x, OPrevHex.y, 0) = True Then riverOK = riverOK + 1
                                        End If
                                        If ONextHex.onmap = True Then
                                            If game.HandyFunctionsObj.IsHexSea(ONextHex.x, ONextHex.y, 0) = True Then riverOK = riverOK + 1
                                        End If
                                        If riverOK > 0 Then
                                            RiverMatrix = New AIMatrix(game.DC2AIObj)

                                            ' The seed value marks the starting side as a decimal
                                            ' digit position, from 100000 for side 0 down to 1 for
                                            ' side 5. ExpandRiver then spreads from it over the
                                            ' side slots that ProbeMatrix still allows.
                                            If loopD = 0 Then RiverMatrix.Value(loopW, loopH) = 100000
                                            If loopD = 1 Then RiverMatrix.Value(loopW, loopH) = 10000
                                            If loopD = 2 Then RiverMatrix.Value(loopW, loopH) = 1000
                                            If loopD = 3 Then RiverMatrix.Value(loopW, loopH) = 100
                                            If loopD = 4 Then RiverMatrix.Value(loopW, loopH) = 10
                                            If loopD = 5 Then RiverMatrix.Value(loopW, loopH) = 1
                                            MatrixArray2 = RiverMatrix.ExpandRiver(ProbeMatrix, RiverActivateOnSpread, True, False)
                                            totalcounter = 0
                                            highestweight = 0
                                            DirectionD1 = New SimpleList
                                            DirectionD2 = New SimpleList
                                            ' Collects every reached side. All slots with weight 1
                                            ' or more count toward totalcounter and highestweight,
                                            ' and side slots with a river go into DirectionD1.
                                            ' Side 3 slots with a river also go into DirectionD2.
                                            ' Data1 and Data2 carry the hex coordinates.
                                            For sx = 0 To MapWidth
                                                For sy = 0 To MapHeight
                                                    For cx = 0 To 5
                                                        If MatrixArray2.Value(sx, sy, cx) >= 1 Then
                                                            totalcounter = totalcounter + 1
                                                            If MatrixArray2.Value(sx, sy, cx) > highestweight Then highestweight = MatrixArray2.Value(sx, sy, cx)
                                                            If game.Data.MapObj(0).HexObj(sx, sy).RiverType(cx) > -1 Then
                                                                ' The identifier packs both coordinates as sx * 1000
                                                                ' + sy, so hex (12, 7) becomes 12007.
                                                                ThisIdentifier = sx * 1000 + sy
                                                                DirectionD1.Add(ThisIdentifier, MatrixArray2.Value(sx, sy, cx), sx, sy, cx, 0, 0, False, False)
                                                                If cx = 3 Then
                                                                    DirectionD2.Add(ThisIdentifier, MatrixArray2.Value(sx, sy, cx), sx, sy, cx, 0, 0, False, False)
                                                                End If
                                                            End If
                                                            ProbeMatrix.Value(sx, sy, cx) = 0
                                                        End If
                                                    Next
                                                Next
                                            Next

                                            ' A city is made only from an expansion that covers at
                                            ' least 6 side slots with a highest weight above 5.
                                            If totalcounter >= 6 And highestweight > 5 Then
                                                'ok here we found one
                                                FoundZone = False
                                                If DirectionD2.Counter > -1 Then
                                                    DirectionD2.SortHighSpeed()
                                                    'Ok here we make a city and find it's name, now must put the name in list, 
                                                    '  and set the zoneassoc for directiond2 if big enough and if not set in D1
                                                    compareloop = CInt(Floor(DirectionD2.Counter / 2))
                                                    ' After sorting, the middle entry (index Counter /
                                                    ' 2, rounded down) must weigh no more than 90% of
                                                    ' the highest weight, rounded down. For example,
                                                    ' highestweight 20 allows a middle weight of at most
                                                    ' 18.
                                                    If DirectionD2.Weight(compareloop) <= Floor(highestweight * 0.9) Then
                                                        FoundZone = True
                                                        biggestHexNameListId += 1
                                                        ' The name variant comes from the seeding river's
                                                        ' type through RiverScanArray.
                                                        tempintb = RiverScanArray(game.Data.MapObj(0).HexObj(loopW, loopH).RiverType(loopD))
                                                        hname = Helper_GetLinguisticsName(sLing, 44, 0, 0, 382, 1, tempintb)
                                                        ' Regex is a "#"-separated list of "x,y,flag" hexes.
                                                        ' Flag 0 marks DirectionD2 entries up to the middle,
                                                        ' and flag 1 marks DirectionD1 entries in the middle
                                                        ' half (25% to 75% of Counter). Together there are
                                                        ' at most nine entries.
                                                        Regex = ""
                                                        NumZones = 0
                                                        For compareloopIntC = 0 To compareloop
                                                            NumZones = NumZones + 1
                                                            If NumZones > 9 Then Exit For
                                                            If Regex.Length > 0 Then Regex = Regex & "#"
                                                            Regex = Regex & DirectionD2.Data1(compareloopIntC).ToString & "," & DirectionD2.Data2(compareloopIntC).ToString & ",0"
                                                        Next
                                                        For compareloopIntC = Floor(DirectionD1.Counter * 0.25) To Ceiling(DirectionD1.Counter * 0.75)
                                                            NumZones = NumZones + 1
                                                            If NumZones > 9 Then Exit For
                                                            If Regex.Length > 0 Then Regex = Regex & "#"
                                                            Regex = Regex & DirectionD1.Data1(compareloopIntC).ToString & "," & DirectionD1.Data2(compareloopIntC).ToString & ",1"
                                                        Next
                                                        ' Column 3 is 0 when the side-3 list was used.
                                                        ' Column 5 holds the middle DirectionD2 hex as
                                                        ' "x,y". No hex in sngAr2 gets this ID; the city's
                                                        ' hexes are recorded only in the row's strings.
                                                        game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "9", 0.ToString, Regex, DirectionD2.Data1(compareloop).ToString & "," & DirectionD2.Data2(compareloop).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                                                    End If
                                                End If
                                                ' Falls back to DirectionD1 when DirectionD2 is
                                                ' empty or its middle weight is too high.
                                                If FoundZone = False Then
                                                    If DirectionD1.Counter > -1 Then
                                                        DirectionD1.SortHighSpeed()
                                                        'Ok here we make a city and find it's name, now must put the name in list, 
                                                        '  and set the zoneassoc for directiond2 if big enough and if not set in D1
                                                        'first do d1 as closeness important
                                                        compareloop = CInt(Floor(DirectionD1.Counter / 2))
                                                        If DirectionD1.Weight(compareloop) <= Floor(highestweight * 0.9) Then
                                                            FoundZone = True
                                                            biggestHexNameListId += 1
                                                            tempintb = RiverScanArray(game.Data.MapObj(0).HexObj(loopW, loopH).RiverType(loopD))
                                                            hname = Helper_GetLinguisticsName(sLing, 44, 0, 0, 382, 1, tempintb)
                                                            'add zoneassocdata, remember prefix 1

                                                            Regex = ""
                                                            ' Only the middle half of DirectionD1 is listed
                                                            ' here. The nine-entry check runs after each append,
                                                            ' so up to ten entries can be written.
                                                            NumZones = 0
                                                            For compareloopIntC = Floor(DirectionD1.Counter * 0.25) To Ceiling(DirectionD1.Counter * 0.75)
                                                                NumZones = NumZones + 1
                                                                If Regex.Length > 0 Then Regex = Regex & "#"
                                                                Regex = Regex & DirectionD1.Data1(compareloopIntC).ToString & "," & DirectionD1.Data2(compareloopIntC).ToString & ",1"
                                                                If NumZones > 9 Then Exit For
                                                            Next
                                                            ' Column 3 is 1 for this DirectionD1 variant, and
                                                            ' column 5 holds the middle DirectionD1 hex.
                                                            game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "9", 1.ToString, Regex, DirectionD1.Data1(compareloop).ToString & "," & DirectionD1.Data2(compareloop).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                        End If
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            Next
        End If
        ' Second island pass with a looser test. SizeMatrix is rebuilt, so land named by the
        ' settlement pass now blocks the flood.
        If game.Data.Round < 1 And game.EventRelatedObj.Helper_NavyEnabled Then
            NumZones = 0 'Number of IslandSeazones
            Dim ZoneMatrix As New AIMatrix(game.DC2AIObj)
            Dim SeaZoneMatrix As New AIMatrix(game.DC2AIObj)
            Dim SizeMatrix As New AIMatrix(game.DC2AIObj)
            Dim SeaMatrix As New AIMatrix(game.DC2AIObj)
            For x = 0 To MapWidth
                For y = 0 To MapHeight
                    SizeMatrix.Value(x, y) = 0
                    LandType = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                    If game.Data.LandscapeTypeObj(LandType).IsSea = True Then
                        SizeMatrix.Value(x, y) = 1
                        SeaMatrix.Value(x, y) = 1
                    Else
                        If sngAr2.Value(x, y) > 0 Then SizeMatrix.Value(x, y) = 1
                    End If
                Next
            Next
            For x = 0 To MapWidth
                For y = 0 To MapHeight
                    If ZoneMatrix.Value(x, y) < 1 And SizeMatrix.Value(x, y) < 1 Then
                        'Open Continent Hex found
                        LandType = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                        zoneID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonesLibVarID)
                        If game.Data.LandscapeTypeObj(LandType).IsSea = False Then
                            NumZones += 1
                            ZoneMatrix.Value(x, y) = NumZones
                            SeaZoneMatrix.Value(x, y) = NumZones
                            ZoneMatrix.ExpandSpecificValueForAnyRegimeMasked(NumZones, 19, SizeMatrix, False)
                            SeaZoneMatrix.ExpandSpecificValueForAnyRegimeMasked(NumZones, 19, SeaMatrix, False)
                            LandSize = ZoneMatrix.CountHexes(NumZones, NumZones)
                            SeaSize = SeaZoneMatrix.CountHexes(NumZones, NumZones)
                            ' Accepts land regions of 4 to 58 hexes whose land count exceeds half
                            ' the sea count. For example, LandSize 10 passes with SeaSize 18 (10 >
                            ' 9) but fails with SeaSize 20.
                            If (LandSize >= 4 And LandSize > SeaSize / 2 And LandSize < 59) Then
                                biggestHexNameListId += 1
                                ' Unlike the first island pass, the name variant is always 31,
                                ' whatever the build ground.
                                hname = Helper_GetLinguisticsName(sLing, 43, 0, 0, 382, 1, 31)
                                game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "7", NumZones.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                sngAr2.Value(x, y) = biggestHexNameListId
                                For fx = 0 To MapWidth
                                    For fy = 0 To MapHeight
                                        If ZoneMatrix.Value(fx, fy) = NumZones Then
                                            sngAr2.Value(fx, fy) = biggestHexNameListId
                                        End If
                                    Next
                                Next
                            End If
                        End If
                    End If
                Next
            Next
        End If
        'ok how to do sea and do it separately
        If game.Data.Round < 1 Then
            ' Sea-zone pass. Every zoned sea hex still unnamed starts a row for its zone.
            For x = 0 To MapWidth
                For y = 0 To MapHeight
                    LandType = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                    'only select if can make a zone in the land
                    If game.Data.LandscapeTypeObj(LandType).IsSea = True Then
                        zoneID = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zonesLibVarID)
                        If zoneID > 0 Then
                            If sngAr2.Value(x, y) < 1 Then
                                biggestHexNameListId += 1
                                ' The name is column 7 of the zone list row keyed by the zone ID.
                                ' Column 3 of the new row keeps that zone ID.
                                hname = game.Data.StringListObj(zoneNameStrID).GetData(0, zoneID, 7)
                                game.Data.StringListObj(HexNameStrID).AddRowWithData(biggestHexNameListId.ToString, hname, "8", zoneID.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                sngAr2.Value(x, y) = biggestHexNameListId
                                ' Every hex of the same zone takes the new ID, even hexes named by
                                ' earlier passes. Later hexes of that zone are then already named
                                ' and do not start another row.
                                For fx = 0 To MapWidth
                                    For fy = 0 To MapHeight
                                        a = game.Data.MapObj(0).HexObj(fx, fy).GetHexLibVarValue(zonesLibVarID)
                                        If a = zoneID Then
                                            sngAr2.Value(fx, fy) = biggestHexNameListId
                                        End If
                                    Next
                                Next
                            End If
                        End If
                    End If
                Next
            Next
        End If
        'ok now set them
        For x = 0 To MapWidth
            ' Persists the final matrix, including unchanged IDs and any zeros set by the
            ' free-folk pass, to every hex's hexname variable.
            For y = 0 To MapHeight
                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(hexnameLibVarID, sngAr2.Value(x, y))
            Next
        Next
    End Sub

End Class
