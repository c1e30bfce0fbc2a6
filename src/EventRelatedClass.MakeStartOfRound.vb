' Runs the start-of-round world update in one long pass over shared Game.Data state. The map is
' reshaped first: on round 1 each hex's landscape is recorded as its original, isolated sea is
' raised, structure damage decays, landscape and rivers are re-derived from temperature, rain and
' snow, and units stranded on sea are removed. Per-zone landscape and vegetation tallies feed the
' zone description text, and free folk then flow between paired zones, bracketed by the two
' zone-key helpers. After the trade routines, subformation types get combat-stat boosts toward
' their unit group's averages. Finally, regimes with no zones and no troops are removed, story
' logic runs for every regime with Turn switched temporarily, and leader rows with unknown ids are
' pruned.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Steps run in a fixed order because later ones read what earlier ones wrote: hex tallies feed
    ''' the zone text, and the free-folk moves read the zone and leader tables already tidied above.
    ''' Every lookup below goes through string list indices that are resolved once at the top and
    ''' reused throughout.
    ''' </summary>
    Sub ExecMakeStartOfRound(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim n As Integer
        Dim ng As Integer
        Dim x As Integer
        Dim i As Integer
        Dim MPCh As Integer
        ' Name of the library used to resolve both string list ids and hex library variables
        ' throughout the method.
        Dim datafiles As String = "SE_Data"
        Dim vc As Integer
        Dim CheckSpecial As Boolean
        Dim vd As Integer
        Dim MinLookAt() As Integer
        Dim PopMin() As Integer
        Dim PopMaj() As Integer

        Dim MonStop As Integer
        Dim sw As Integer
        Dim w As Integer
        Dim sh As Integer
        Dim y As Integer
        Dim z As Integer
        Dim ai As Integer
        Dim ar As Integer
        Dim ap As String
        Dim aq As Integer
        Dim ax As AIMatrix
        Dim as1 As Integer
        Dim ay As AIMatrix
        Dim bc As Boolean()
        Dim xx As Integer
        Dim zx As String
        Dim bh As String
        Dim bi As String
        Dim bj As String
        Dim bm As Integer
        Dim bq As Integer
        Dim curpos As Integer
        Dim cay As Integer
        Dim yvPos As Integer

        Dim cjj As Integer
        Dim xyPos As Integer
        Dim xyIni As Integer
        Dim itemxyIni As Integer
        Dim lookxyIni As Integer
        Dim cdb As Integer

        Dim ce As Integer
        Dim cd As Integer
        Dim hgg As Integer
        Dim lookSfClass As Integer
        Dim ghh As Integer
        Dim strlistStrucDam As Integer
        Dim UnitOffset As Integer

        Dim simtx As Integer
        Dim bv As Integer
        Dim br As String

        Dim cx As Integer
        Dim cy As Integer
        Dim cz As Integer
        Dim da As Integer
        Dim db As Integer
        Dim dc As Integer
        Dim newlt As Integer
        Dim sfAtt As Integer
        Dim sfHp As Integer
        Dim abc As Integer
        Dim sfAttDef As Integer
        Dim sfHpDef As Integer

        Dim pa As Integer
        Dim pb As Integer
        Dim ww As Integer
        Dim pc As Integer
        Dim da1 As Integer
        Dim da3 As Integer
        Dim da4 As Integer
        Dim da5 As Integer
        Dim da6 As Integer
        Dim da7 As Integer
        Dim da8 As Integer
        Dim da9 As Integer
        Dim da10 As Integer
        Dim da11 As Integer
        Dim da12 As Integer
        Dim da13 As Integer
        Dim da14 As Integer
        Dim da15 As Integer
        Dim da16 As Integer
        Dim da17 As Integer
        Dim da19 As Integer
        Dim da21 As Integer
        Dim axn As Integer
        Dim pd As Integer
        Dim me1 As Integer
        Dim me2 As Integer
        Dim me3 As Integer

        Dim sctr As Integer
        Dim scty As Integer
        Dim q As Integer
        Dim zyi As Integer

        Dim strucDamIni As Integer
        Dim xyData As Integer
        Dim snowVal As Integer
        Dim snowNow As Integer
        Dim xxd As Integer
        Dim xtzz As Integer
        Dim SFCliInd As Integer
        Dim oldval As Integer
        Dim rainval As Integer
        Dim coldtxt As Integer
        Dim vf As Boolean
        Dim b As Integer
        Dim NewSfTypeNo As Integer
        Dim r As Integer
        Dim zy As Integer
        Dim zz As Integer
        Dim vg As Integer
        Dim vj As Integer
        Dim cia As Integer
        Dim cib As String
        Dim bu As String
        Dim cii As String
        Dim xz As Integer
        Dim bz As Integer
        Dim FldR1 As Integer
        Dim FldR2 As Integer
        Dim bg1 As Integer
        Dim bg2 As Integer
        Dim vdb As Integer
        Dim vdc As Integer
        Dim civ As Integer
        Dim homeCity As Integer
        Dim cb As Integer
        Dim bcd As Integer
        Dim bdb As Integer
        Dim bdc As Integer
        Dim bf1 As Integer
        Dim bf2 As Integer
        Dim ba1 As Integer
        Dim ba2 As Integer
        Dim bb1 As Integer
        Dim bb2 As Integer
        Dim xd As Integer
        Dim vb As Integer
        Dim w1 As Boolean
        Dim hbg As Integer
        Dim hbf As Integer
        Dim voc As Integer
        Dim voe As Integer
        Dim vof As Integer
        Dim res As Integer
        Dim xmult1 As Integer
        Dim DeltaRound As Integer
        Dim bjn As Integer
        Dim bd As Integer
        Dim SimpY As SimpleList
        Dim ny As Integer
        Dim xa As Integer
        Dim DatClass As Integer
        Dim sec As Integer
        Dim homeZone As Integer
        Dim homeData As Integer
        Dim ar1 As Integer
        Dim ZoneId As Integer
        Dim MaxId As Integer
        Dim tick As Boolean()

        ' Each CheckStringlistID call turns a library name and numeric id into an id, and
        ' GetStringListByID turns that into an index into Game.Data.StringListObj. xx holds one
        ' row per zone value in column 0. Its columns are read as 1 class, 6 a count checked for
        ' ownership, 7 name, 8 owning leader id, and column 14 receives the zone description.
        xx = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 123, 0, 0))
        curpos = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 156, 0, 0))
        cjj = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 242, 0, 0))
        vc = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 367, 0, 0))

        MonStop = Val(Game.Data.StringListObj(curpos).GetData(0, 12, 2))


        ' Same resolution as above, but reached through DrawMod.TGame. ghh rows are keyed by
        ' regime id: column 1 is a status (2 marks regimes checked for removal), column 2 a home
        ' zone, column 10 the leader name. ce holds the per-zone keyed values freeFolk, city and
        ' tempFreeFolkLoss.
        ghh = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datafiles, 143, 0, 0))
        cdb = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datafiles, 210, 0, 0))
        cay = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datafiles, 258, 0, 0))
        ce = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datafiles, 160, 0, 0))
        yvPos = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datafiles, 288, 0, 0))

        ' xyIni is queried later with three keys (owner, other owner, "dipTrade") to get a trade
        ' level between two leaders.
        xyIni = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 275, 0, 0))

        ' This one list comes from the SE_Random library rather than SE_Data. It is read during
        ' river replacement.
        hgg = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))

        scty = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 308, 0, 0))

        ' lookxyIni rows are keyed by subformation type id. A type without a row here is skipped
        ' by both stat-boost passes.
        lookxyIni = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 171, 0, 0))

        da3 = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 253, 0, 0))
        da4 = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 252, 0, 0))
        da5 = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 254, 0, 0))

        vd = vd

        ' Four per-hex grids filled below: ax holds the original landscape, y6 the vegetation, ay
        ' the zone value and x5 the nonZones value.
        ax = New AIMatrix(Game.DC2AIObj)
        Dim y6 As New AIMatrix(Game.DC2AIObj)
        ay = New AIMatrix(Game.DC2AIObj)
        Dim x5 As New AIMatrix(Game.DC2AIObj)

        ' Arrays declared with an upper bound of Length have Length + 1 slots. That matches the
        ' loops below, which treat Length as the last row index.
        cx = Game.Data.StringListObj(xx).Length

        Dim e5(cx) As SimpleList
        Dim e6(cx) As SimpleList

        '19 Sep2015
        sw = Game.Data.MapObj(0).MapWidth
        ' All hex loops run from 0 to sw and from 0 to sh inclusive, so these values serve as the
        ' highest valid hex indices.
        sh = Game.Data.MapObj(0).MapHeight

        '=============================================
        Dim origIni As Integer
        Dim zonesIni As Integer
        Dim vegIni As Integer
        Dim nonzonIni As Integer
        Dim rainIni As Integer
        Dim temperatureIni As Integer
        Dim snowIni As Integer

        With Game.Data

            ' FindLibVar gives the index of a hex library variable. Only aiStrucDam below is
            ' checked for a negative result, which is how a missing variable is detected.
            origIni = .FindLibVar("originalLandscape", datafiles)
            zonesIni = .FindLibVar("Zones", datafiles)
            vegIni = .FindLibVar("Vegetation", datafiles)
            nonzonIni = .FindLibVar("nonZones", datafiles)
            rainIni = .FindLibVar("Rain", datafiles)
            temperatureIni = .FindLibVar("Temperature", datafiles)
            snowIni = .FindLibVar("snow", datafiles)

            ' On round 1 only, hexes of type 23, 25 or 26 are put back to the value already stored
            ' in originalLandscape. The resulting type is then stored as the original. From round
            ' 2 on, originalLandscape therefore holds the round-1 landscape, which the main hex
            ' pass uses as its base.
            If .Round = 1 Then
                For a = 0 To sw
                    For w = 0 To sh

                        cx = .MapObj(0).HexObj(a, w).GetHexLibVarValue(origIni)

                        ' 1 oct 2023
                        If .MapObj(0).HexObj(a, w).LandscapeType = 23 Then .MapObj(0).HexObj(a, w).LandscapeType = cx
                        ' Example: a hex of type 25 whose stored original is 4 becomes type 4, and
                        ' 4 is written back as its original.
                        If .MapObj(0).HexObj(a, w).LandscapeType = 25 Then .MapObj(0).HexObj(a, w).LandscapeType = cx
                        If .MapObj(0).HexObj(a, w).LandscapeType = 26 Then .MapObj(0).HexObj(a, w).LandscapeType = cx


                        .MapObj(0).HexObj(a, w).SetHexLibVarValue(origIni, .MapObj(0).HexObj(a, w).LandscapeType)
                    Next w
                Next a

            End If

        End With

        '-------------------------------------------
        'raise oceans that have no land next to them
        If Game.EventRelatedObj.Helper_NavyEnabled() = True Then
            ' Raises sea hexes at height 0 to height 1 when none of their six neighbours is land.
            ' Off-map neighbours are not counted as land, so an edge hex surrounded by sea and map
            ' border is also raised.
            For a = 0 To sw
                For w = 0 To sh

                    If a = 35 And w = 14 Then

                        a = a
                    End If

                    If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(a, w).LandscapeType).IsSea = True And Game.Data.MapObj(0).HexObj(a, w).HeightLevel = 0 Then

                        cx = 0
                        For y = 1 To 6
                            Dim coord1 As Coordinate = Game.HandyFunctionsObj.HexNeighbour(a, w, 0, y)
                            If coord1.onmap = True Then


                                ' cx counts land neighbours. Any count above zero leaves the hex
                                ' at height 0.
                                If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(coord1.x, coord1.y).LandscapeType).IsSea = False Then cx = cx + 1

                            End If
                        Next
                        If cx = 0 Then ' then raise it
                            Game.Data.MapObj(0).HexObj(a, w).HeightLevel = 1

                        Else
                            cx = cx

                        End If
                    End If


                Next
            Next
        End If

        ' Vegetation is captured before the later passes run. The zone tallies below therefore use
        ' this round's starting vegetation.
        For a = 0 To sw
            For w = 0 To sh
                y6.Value(a, w) = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(vegIni)
            Next w
        Next a

        ' Decays structure damage on every hex that has some. The value is scaled by 0.9, rounded
        ' to an integer, reduced by one and floored at zero. Example: 10 becomes 9 and then 8. A
        ' damage of 1 becomes 0.9, rounds to 1 and then drops to 0.
        strucDamIni = -1
        strucDamIni = Game.Data.FindLibVar("aiStrucDam", "SE_Data")
        If strucDamIni >= 0 Then
            For a = 0 To sw
                For w = 0 To sh
                    cx = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(strucDamIni)
                    If cx > 0 Then
                        cx = cx * 0.9

                        cx = cx - 1

                        If 0 > cx Then cx = 0
                        Game.Data.MapObj(0).HexObj(a, w).SetHexLibVarValue(strucDamIni, cx)
                    End If

                Next w
            Next a
        End If

        ' Called before the hex pass below reads each hex's temperature, rain and snow variables.
        Helper_SetRainAndTemperature()

        '---------------------------------------------

        n = Game.Data.StringListObj(xx).Length


        ' Gives each zone row one tally of original landscape types (e5) and one of vegetation
        ' values (e6).
        For vd = 0 To n
            e5(vd) = New SimpleList
            e6(vd) = New SimpleList
        Next vd

        For a = 0 To sw
            For w = 0 To sh

                ' The landscape is re-derived from the stored original each round, not from the
                ' current type.
                ax.Value(a, w) = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(origIni)

                '---------------------
                'landscape type then vegitation
                '---------------------

                ay.Value(a, w) = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(zonesIni)

                x5.Value(a, w) = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(nonzonIni)


                xxd = Game.Data.MapObj(0).HexObj(a, w).LandscapeType
                xtzz = ax.Value(a, w)


                ' And binds tighter than Or, and 1 = 1 is true, so this block runs for every hex.
                If ay.Value(a, w) >= 0 And x5.Value(a, w) < 1 Or 1 = 1 Then
                    'project vegitation onto zones
                    'so that new landscape and lvl and rivers are created before new vegitation is created

                    SFCliInd = Game.Data.StringListObj(xx).FindRow(0, ay.Value(a, w))

                    ' FindRow gives -1 when the hex's zone value has no row. Such hexes add
                    ' nothing to any zone tally but are still re-landscaped below. Each counted
                    ' hex adds weight 1 for its original landscape and its vegetation value.
                    If SFCliInd >= 0 Then
                        e5(SFCliInd).AddWeight(ax.Value(a, w), 1, 0, 0, 0, 0, 0, True, False, False)
                        e6(SFCliInd).AddWeight(y6.Value(a, w), 1, 0, 0, 0, 0, 0, True, False, False)
                    End If

                    '---------------------
                    'cold, hot and temperature (add)
                    '---------------------
                    oldval = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(temperatureIni)
                    ' coldtxt selects a column in the landscape and river tables. It is 1 for
                    ' freezing and dry hexes, 2 for freezing and wet ones, and 3 when the
                    ' temperature is 0 or above. Snow counts ten times rain. Example: temperature
                    ' -3, rain 4 and snow 1 give 4 + 10 = 14, which is 10 or more, so the column
                    ' is 2.
                    rainval = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(rainIni)

                    coldtxt = 0
                    snowVal = 0
                    ' Snow is only read when the numeric value of Designer is 186 or more.
                    ' Otherwise it counts as 0.
                    If CInt(Val(Game.Data.Designer)) >= 186 Then
                        snowVal = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(snowIni)
                    End If
                    If oldval < 0 Then
                        If rainval + snowVal * 10 < 10 Then
                            coldtxt = 1
                        Else
                            coldtxt = 2
                        End If
                    Else
                        ' In non-freezing hexes any snow left on the hex is cleared, so snow never
                        ' survives into a warm round.
                        coldtxt = 3
                        If CInt(Val(Game.Data.Designer)) >= 186 Then
                            snowNow = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(snowIni)
                            If snowNow > 0 Then
                                Game.Data.MapObj(0).HexObj(a, w).SetHexLibVarValue(snowIni, 0)
                            End If
                        End If
                    End If

                    ' The replacement landscape comes from the original landscape's row in cjj, in
                    ' the chosen climate column. A value of -1 or less keeps the current type.
                    newlt = Val(Game.Data.StringListObj(cjj).GetData(0, ax.Value(a, w), coldtxt))

                    If newlt > -1 And Not Game.Data.MapObj(0).HexObj(a, w).LandscapeType = newlt Then
                        Game.Data.MapObj(0).HexObj(a, w).LandscapeType = newlt
                    End If

                    ' River sides are only reworked on land hexes. For each of the six sides, the
                    ' vc row for the current river type supplies a replacement in the climate
                    ' column, where -1 or less means no change.
                    If Game.HandyFunctionsObj.IsHexSea(a, w, 0) = False Then
                        For y = 0 To 5
                            xyPos = Game.Data.MapObj(0).HexObj(a, w).RiverType(y)

                            If xyPos > -1 Then
                                oldval = Val(Game.Data.StringListObj(vc).GetData(0, xyPos, coldtxt))


                                If oldval > -1 Then
                                    ' Columns 4 and 5 set an extra condition. When column 4 is
                                    ' positive, the river only changes if the hgg value at that
                                    ' row's column 2 equals column 5, in which case da1 is
                                    ' cleared. When column 4 is 0, the river changes
                                    ' unconditionally.
                                    da1 = Val(Game.Data.StringListObj(vc).GetData(0, xyPos, 4))
                                    da19 = Val(Game.Data.StringListObj(vc).GetData(0, xyPos, 5))

                                    If da1 > 0 Then

                                        rainval = Val(Game.Data.StringListObj(hgg).GetData(0, da1, 2))

                                        'jul 5 2018
                                        If rainval = da19 Then da1 = 0
                                    End If

                                    If da1 = 0 Then
                                        Game.Data.MapObj(0).HexObj(a, w).RiverType(y) = oldval

                                        '31 oct 2022
                                        If Game.Data.RiverTypeObj(xyPos).drawInteriorOnly = False Then
                                            ' Mirrors the change onto the neighbour's facing side.
                                            ' RiverType sides run 0 to 5 while HexNeighbour
                                            ' directions run 1 to 6, hence y + 1. The opposite
                                            ' side is y + 3 wrapped by six: side 4 maps to
                                            ' neighbour direction 5 and that neighbour's side 1.
                                            ' This is skipped when the old river type is drawn
                                            ' inside the hex only.
                                            x = y + 3
                                            If x > 5 Then x = x - 6
                                            Dim coord1 As Coordinate = Game.HandyFunctionsObj.HexNeighbour(a, w, 0, y + 1)
                                            If coord1.onmap = True Then
                                                Game.Data.MapObj(0).HexObj(coord1.x, coord1.y).RiverType(x) = oldval
                                            End If
                                        End If


                                    End If
                                End If

                            End If
                        Next
                    End If

                End If

                'If sun vegitation then allow fire to turn it into grassland
                'This is called when landscape is already sun vegitation before fire was set
                If x5.Value(a, w) > 0 And 0 = 1 Then
                    '---------------------
                    'cold, hot and temperature (add)
                    '---------------------
                    oldval = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(temperatureIni)
                    rainval = Game.Data.MapObj(0).HexObj(a, w).GetHexLibVarValue(rainIni)

                    coldtxt = 0
                    If oldval < 0 Then
                        If rainval < 10 Then
                            coldtxt = 1
                        Else
                            coldtxt = 2
                        End If
                    Else
                        coldtxt = 3
                    End If


                    newlt = Val(Game.Data.StringListObj(cjj).GetData(0, ax.Value(a, w), coldtxt))
                    If newlt > -1 And Not Game.Data.MapObj(0).HexObj(a, w).LandscapeType = newlt Then

                        Game.Data.MapObj(0).HexObj(a, w).LandscapeType = newlt

                    End If
                End If

                '---------------------
                'resink sea
                '---------------------
                If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(a, w).LandscapeType).IsSea Then
                    ' Walks the hex's units from the last index down, the usual order when entries
                    ' can be removed during the walk.
                    For p = Game.Data.MapObj(0).HexObj(a, w).UnitCounter To 0 Step -1

                        me2 = Game.Data.MapObj(0).HexObj(a, w).UnitList(p)

                        If Game.HandyFunctionsObj.HasUnitNavySF(me2) = False Then

                            vf = False
                            ' A unit without naval subformations survives on sea only if its first
                            ' subformation's move type is 16, 17 or 18, or can enter landscape
                            ' type 1 at a cost below 900. A unit with no subformations at all is
                            ' removed.
                            If Game.Data.UnitObj(me2).SFCount > -1 Then

                                b = Game.Data.UnitObj(me2).SFList(0)
                                NewSfTypeNo = Game.Data.SFObj(b).Type
                                If Game.Data.SFTypeObj(NewSfTypeNo).MoveType = 16 Then vf = True
                                If Game.Data.SFTypeObj(NewSfTypeNo).MoveType = 17 Then vf = True
                                If Game.Data.SFTypeObj(NewSfTypeNo).MoveType = 18 Then vf = True

                                If Game.Data.LandscapeTypeObj(1).MoveCost(Game.Data.SFTypeObj(NewSfTypeNo).MoveType) < 900 Then
                                    vf = True
                                End If

                            End If

                            If vf = False Then

                                Game.EventRelatedObj.ExecRemoveSpecificUnit(me2, -1, -1, -1, "")

                            End If
                        End If
                    Next

                End If
                '---------------------

            Next w
        Next a


        '---------------------
        For z = 2 To Game.Data.RegimeCounter
            ' Regimes 0 and 1 are skipped. Any other regime with an empty or one-character leader
            ' name in column 10 gets the name "Leader".
            r = Game.Data.RegimeObj(z).id
            zx = Game.Data.StringListObj(ghh).GetData(0, r, 10)

            If zx = "" Or zx.Length < 2 Then

                zx = "Leader"
                Game.Data.StringListObj(ghh).SetData(0, r, 10, zx, False)
            End If
        Next z
        '---------------------

        For vd = 0 To Game.Data.StringListObj(xx).Length

            zy = 999
            zz = -999

            vg = 0
            vj = 0

            cia = Val(Game.Data.StringListObj(xx).Data(vd, 0))
            ' Column 7 is the zone name that starts the description text.
            cib = Game.Data.StringListObj(xx).Data(vd, 7)

            ' e5 is sorted before the sea test, so it uses the most tallied landscape type for
            ' the zone. Land zones sort e5 and e6 before reading their leading entries.
            e5(vd).ReverseSort()
            If Game.Data.LandscapeTypeObj(e5(vd).Id(0)).IsSea Then
                bu = cib & " is an ocean zone. "
            Else

                e6(vd).ReverseSort()

                bu = cib & " is a mostly " & Helper_GetVegClass(e6(vd).Id(0))

                ' Counter is the last index of the list, so a value above 0 means a second entry
                ' exists to compare against. Example: if the two leading vegetation values fall in
                ' different classes A and B, the text reads "mostly A to B zone".
                If e6(vd).Counter > 0 Then

                    If Helper_GetVegClass(e6(vd).Id(0)) <> Helper_GetVegClass(e6(vd).Id(1)) Then

                        bu = bu & " to " & Helper_GetVegClass(e6(vd).Id(1)) & " zone. "

                    Else
                        bu = bu & " zone. "

                    End If

                Else
                    bu = bu & " zone. "
                End If

                ' Sorts again before reading the leading landscape entries.
                e5(vd).ReverseSort()

                cii = LCase(Game.Data.LandscapeTypeObj(e5(vd).Id(0)).Name)

                If e5(vd).Counter > 0 Then

                    ' Names are compared in lower case, so two different landscape ids with the
                    ' same name still get the singular wording.
                    If LCase(Game.Data.LandscapeTypeObj(e5(vd).Id(0)).Name) = LCase(Game.Data.LandscapeTypeObj(e5(vd).Id(1)).Name) Then

                        bu = bu & "Landscape is mostly " & cii
                        bu = bu & ". "

                    Else
                        bu = bu & "Landscapes are mostly " & cii
                        cii = LCase(Game.Data.LandscapeTypeObj(e5(vd).Id(1)).Name)
                        bu = bu & " and " & cii & ". "
                    End If

                Else
                    bu = bu & "Landscape is mostly " & cii
                    bu = bu & ". "
                End If
            End If
            ' Writes the assembled description into column 14 of the zone row, for both ocean and
            ' land zones.
            Game.Data.StringListObj(xx).Data(vd, 14) = bu

        Next vd


        ' xyData rows pair a source zone (column 0) with a destination zone (column 1). Free folk
        ' only flow along these pairs.
        xyData = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 157, 0, 0))

        ' The free-folk moves below sit between this call and Helper_ZoneKeyToFreeFolk. Keep any
        ' new ce freeFolk edits inside that bracket.
        Helper_FreeFolkToZoneKey(-1)

        For vd = 0 To Game.Data.StringListObj(xx).Length

            ' Gives the source zone id, its class and its owning leader id.
            SFCliInd = Val(Game.Data.StringListObj(xx).Data(vd, 0))
            me3 = Val(Game.Data.StringListObj(xx).Data(vd, 1))
            xz = Val(Game.Data.StringListObj(xx).Data(vd, 8))

            zyi = 0
            ' The owner's column-2 value selects a scty row whose zeroFreeFolk flag sets zyi. When
            ' zyi is 1, the threshold and divisor used below are relaxed.
            q = Val(Game.Data.StringListObj(ghh).GetData(0, xz, 2))

            If q > 0 Then

                zyi = Val(Game.Data.StringListObj(scty).GetData2(0, q, 1, "zeroFreeFolk", 2))

                If zyi = 1 Then
                    SFCliInd = SFCliInd
                End If

            End If

            ' Class-2 zones have any positive freeFolk reset to 0. xz is also cleared so that they
            ' send nobody out.
            If me3 = 2 Then
                xz = 0
                bz = Val(Game.Data.StringListObj(ce).GetData2(0, SFCliInd, 1, "freeFolk", 2))
                If bz > 0 Then
                    bz = 0
                    Game.Data.StringListObj(ce).SetData2(0, SFCliInd, 1, "freeFolk", 2, bz, False)
                End If
            End If

            ' Only zones with a positive owner id send folk, and each such zone is checked against
            ' every pair row.
            If xz > 0 Then

                For i = 0 To Game.Data.StringListObj(xyData).Length

                    FldR1 = Val(Game.Data.StringListObj(xyData).Data(i, 0))
                    FldR2 = Val(Game.Data.StringListObj(xyData).Data(i, 1))

                    ' The destination's owner and class are read. A move needs the pair to start
                    ' at this zone, the destination class to be 1 and the destination owner's
                    ' zeroFreeFolk flag to be 0.
                    bg1 = Val(Game.Data.StringListObj(xx).GetData(0, FldR2, 8))

                    'cow 22.3.2015
                    bg2 = Val(Game.Data.StringListObj(xx).GetData(0, FldR2, 1))   'landscapeClass

                    vdb = Val(Game.Data.StringListObj(ghh).GetData(0, bg1, 2))
                    vdc = 0
                    If vdb > 0 Then
                        vdc = Val(Game.Data.StringListObj(scty).GetData2(0, vdb, 1, "zeroFreeFolk", 2))
                    End If


                    If FldR1 = SFCliInd And vdc = 0 And bg2 = 1 Then
                        xyPos = FldR2

                        If xyPos > 0 Then

                            If FldR2 = 20 Then FldR2 = FldR2

                            ' civ is the dipTrade level between the two owners and stays 0 unless
                            ' both ids are positive. A level of 3 or more speeds up the flow
                            ' below.
                            civ = 0
                            If xz > 0 And bg1 > 0 Then
                                civ = Val(Game.Data.StringListObj(xyIni).GetData3(0, xz, 1, bg1, 2, "dipTrade", 3))
                            End If

                            '=====================================
                            ' start people haven under homeland
                            '=====================================

                            ' homeland    base
                            bz = Val(Game.Data.StringListObj(ce).GetData2(0, SFCliInd, 1, "freeFolk", 2))
                            ' Both zones' freeFolk, city level and recent loss values are read
                            ' fresh for each pair row, so transfers made by earlier pairs are
                            ' already reflected.
                            homeCity = Val(Game.Data.StringListObj(ce).GetData2(0, SFCliInd, 1, "city", 2))

                            ' haven  base
                            cb = Val(Game.Data.StringListObj(ce).GetData2(0, xyPos, 1, "freeFolk", 2))
                            bcd = Val(Game.Data.StringListObj(ce).GetData2(0, xyPos, 1, "city", 2))

                            ' homeland
                            bdb = Val(Game.Data.StringListObj(ce).GetData2(0, SFCliInd, 1, "tempFreeFolkLoss", 2))

                            ' haven
                            bdc = Val(Game.Data.StringListObj(ce).GetData2(0, xyPos, 1, "tempFreeFolkLoss", 2))


                            '-----------------------------------------------
                            ' reduce growth based on current number of city beds
                            '-----------------------------------------------
                            ' oct 15 2022
                            If zyi = 1 Then
                                ' Under zeroFreeFolk the homeland is treated as having no city,
                                ' and the haven as city level 7 (factor 0.1). This strongly
                                ' favours moving out.
                                homeCity = 0
                                bcd = 7

                            End If

                            ' City levels 2 to 7 scale the weighted population by 0.66, 0.44,
                            ' 0.31, 0.2, 0.14 and 0.1. Other levels leave it unchanged. Example:
                            ' 100 free folk with city level 4 weigh 31.
                            If homeCity = 2 Then
                                '---------------------
                                bz = CInt((bz * 0.66))
                                '---------------------
                            End If

                            If homeCity = 3 Then
                                '---------------------
                                bz = CInt((bz * 0.44))
                                '---------------------
                            End If

                            If homeCity = 4 Then
                                '---------------------
                                bz = CInt((bz * 0.31))
                                '---------------------
                            End If

                            If homeCity = 5 Then
                                '---------------------
                                bz = CInt((bz * 0.2))
                                '---------------------
                            End If

                            If homeCity = 6 Then
                                '---------------------
                                bz = CInt((bz * 0.14))
                                '---------------------
                            End If

                            If homeCity = 7 Then
                                '---------------------
                                bz = CInt((bz * 0.1))
                                '---------------------
                            End If


                            ' The haven's weighted population is scaled by its own city level,
                            ' using the same factors as the homeland.
                            If bcd = 2 Then
                                '---------------------
                                cb = CInt((cb * 0.66))
                                '---------------------
                            End If

                            If bcd = 3 Then
                                '---------------------
                                cb = CInt((cb * 0.44))
                                '---------------------
                            End If

                            If bcd = 4 Then
                                '---------------------
                                cb = CInt((cb * 0.31))
                                '---------------------
                            End If

                            If bcd = 5 Then
                                '---------------------
                                cb = CInt((cb * 0.2))
                                '---------------------
                            End If

                            If bcd = 6 Then
                                '---------------------
                                cb = CInt((cb * 0.14))
                                '---------------------
                            End If

                            If bcd = 7 Then
                                '---------------------
                                cb = CInt((cb * 0.1))
                                '---------------------
                            End If


                            '-----------------------------------------------
                            ' grow pop faster if people recently died or have been sent away
                            '-----------------------------------------------
                            If bdb > 0 And bz > 0 Then

                                ' Recent losses multiply the weight, and larger losses relative to
                                ' the population multiply it more. Example with bz 400: a loss up
                                ' to 10 (bz/40) gives ×5, up to 16 gives ×20, up to 33 gives ×30,
                                ' and larger gives ×80.
                                If bdb > 0 And bdb <= bz / 40.0 Then
                                    '---------------------
                                    bz = bz * 5
                                Else
                                    If bdb <= bz / 25.0 Then
                                        '---------------------
                                        bz = bz * 20
                                    Else
                                        If bdb <= bz / 12.0 Then
                                            '---------------------
                                            bz = bz * 30
                                        Else
                                            '---------------------
                                            bz = bz * 80
                                        End If
                                    End If
                                End If
                            End If


                            If bdc > 0 And cb > 0 Then

                                ' The haven's weight is raised for its own recent losses, using
                                ' the same bands as the homeland.
                                If bdc > 0 And bdc <= cb / 40.0 Then
                                    '---------------------
                                    cb = cb * 5
                                Else
                                    If bdc <= cb / 25.0 Then
                                        '---------------------
                                        cb = cb * 20
                                    Else
                                        If bdc <= cb / 12.0 Then
                                            '---------------------
                                            cb = cb * 30
                                        Else
                                            '---------------------
                                            cb = cb * 80
                                        End If
                                    End If
                                End If
                            End If

                            '-----------------------------------------------

                            ' ADDED 2 Jan 2017

                            'homeland people city center data
                            bf1 = Val(Game.Data.StringListObj(xx).GetData(0, SFCliInd, 8))
                            'haven people city center data
                            bg1 = Val(Game.Data.StringListObj(xx).GetData(0, xyPos, 8))

                            'homeland people
                            bf2 = Val(Game.Data.StringListObj(ghh).GetData(0, bf1, 2))
                            'haven people
                            bg2 = Val(Game.Data.StringListObj(ghh).GetData(0, bg1, 2))


                            'homeland    ppl
                            ba1 = Val(Game.Data.StringListObj(scty).GetData2(0, bf2, 1, "zeroPop", 2))
                            'haven  ppl
                            ba2 = Val(Game.Data.StringListObj(scty).GetData2(0, bg2, 1, "zeroPop", 2))


                            'homeland    ppl
                            bb1 = Val(Game.Data.StringListObj(scty).GetData2(0, bf2, 1, "zeroFreefolk", 2))
                            'haven  ppl
                            bb2 = Val(Game.Data.StringListObj(scty).GetData2(0, bg2, 1, "zeroFreefolk", 2))


                            '=============================================

                            If ba2 > 0 Then
                                '---------------------
                                'homeland freefolk growth
                                bz = CInt((bz * 0.1))
                                '---------------------
                            Else
                                ' A zeroPop flag on the haven's owner cuts the homeland weight to
                                ' a tenth. Otherwise the flag on the homeland's owner multiplies
                                ' it by ten.
                                If ba1 > 0 Then
                                    '---------------------
                                    'homeland freefolk growth
                                    bz = bz * 10
                                    '---------------------
                                End If
                            End If


                            If bb2 > 0 Then
                                '---------------------
                                'homeland freefolk growth
                                bz = CInt((bz * 0.2))
                                '---------------------
                            Else
                                ' Same pattern for zeroFreefolk: the haven owner's flag gives
                                ' ×0.2, otherwise the homeland owner's flag gives ×10. Both checks
                                ' apply in sequence.
                                If bb1 > 0 Then
                                    '---------------------
                                    'homeland freefolk growth
                                    bz = bz * 10
                                    '---------------------
                                End If
                            End If

                            '=============================================

                            If SFCliInd = 17 Or FldR2 = 17 Then xz = xz

                            ' A move happens when the homeland weight exceeds the haven's by more
                            ' than 10, or by more than 0 under zyi. The amount is a third of the
                            ' gap (high trade or zyi) or a tenth of it, rounded up, plus one.
                            ' Example: weights 200 and 50 with civ 0 give ceil(15) + 1 = 16.
                            If bz > cb + 10 - zyi * 10 Then

                                'dipTrade
                                If civ >= 3 Then
                                    xd = Math.Ceiling((bz - cb) / 3) + 1
                                ElseIf zyi = 1 Then
                                    xd = Math.Ceiling((bz - cb) / 3) + 1
                                Else
                                    xd = Math.Ceiling((bz - cb) / 10) + 1
                                End If


                                If xd > 0 Then

                                    ' The weights only set the amount. The transfer itself uses
                                    ' the raw freeFolk values and is capped at what the homeland
                                    ' has. Example: 16 wanted but 10 present moves 10, leaving the
                                    ' homeland at 0.
                                    bz = Val(Game.Data.StringListObj(ce).GetData2(0, SFCliInd, 1, "freeFolk", 2))
                                    cb = Val(Game.Data.StringListObj(ce).GetData2(0, xyPos, 1, "freeFolk", 2))

                                    If xd > bz Then xd = bz

                                    bz = bz - xd
                                    cb = cb + xd

                                    If 0 > bz Then bz = 0

                                    Game.Data.StringListObj(ce).SetData2(0, SFCliInd, 1, "freeFolk", 2, bz, True)
                                    Game.Data.StringListObj(ce).SetData2(0, xyPos, 1, "freeFolk", 2, cb, True)

                                End If

                            End If
                        End If
                        'end if folks are on right haven etc.
                    End If
                    'end if xydata people are near zone that points to haven

                Next i
                'end loop through xydata
            End If

        Next vd

        ' Closes the bracket opened by Helper_FreeFolkToZoneKey before the trade routines run.
        Helper_ZoneKeyToFreeFolk(-1)

        '=====================
        'end event slect data people go to haven
        '=====================

        TradeAiMarket()
        ' The reserve shop and price updates run once before the inter-trade step and again after
        ' it.
        TradeReserveShop()
        TradeNewPrices()
        TradeInterTrade()
        TradeReserveShop()
        TradeNewPrices()

        MonetaryConstant()

        ' Builds per unit group targets, with groups indexed 0 to 99. Only subformation types with
        ' SFTypeVar(81) above 0 contribute, from every column 0 to 99 where attack, defensive
        ' attack, hit points and defensive hit points are all positive. Each column adds the
        ' larger attack and the larger hit points.
        MinLookAt = New Integer(99) {}
        PopMin = New Integer(99) {}
        PopMaj = New Integer(99) {}
        For n = 0 To Game.Data.SFTypeCounter
            ng = Game.Data.SFTypeObj(n).UnitGroup
            If Game.Data.SFTypeObj(n).SFTypeVar(81) > 0 Then
                For MPCh = 0 To 99
                    sfAtt = Game.Data.SFTypeObj(n).AttackPower(MPCh)
                    sfAttDef = Game.Data.SFTypeObj(n).AttackPowerDef(MPCh)
                    sfHp = Game.Data.SFTypeObj(n).HitPoints(MPCh)
                    sfHpDef = Game.Data.SFTypeObj(n).HitPointsDef(MPCh)
                    If sfAtt > 0 And sfAttDef > 0 And sfHp > 0 And sfHpDef > 0 Then
                        abc = Math.Max(sfAtt, sfAttDef)
                        axn = Math.Max(sfHp, sfHpDef)
                        MinLookAt(ng) = MinLookAt(ng) + abc
                        PopMin(ng) = PopMin(ng) + axn
                        PopMaj(ng) = PopMaj(ng) + 1
                    End If
                Next MPCh
            End If
        Next n
        For n = 0 To 99
            If PopMaj(n) > 0 Then
                ' The attack average is divided by 4 and the hit-point average by 2. Example: an
                ' average attack of 80 and hit points of 40 give targets of 20 and 20. Groups with
                ' no samples stay at 0.
                MinLookAt(n) = CInt((MinLookAt(n) / PopMaj(n)))
                PopMin(n) = CInt((PopMin(n) / PopMaj(n)))
            End If
            MinLookAt(n) = CInt((MinLookAt(n) / 4))
            PopMin(n) = CInt((PopMin(n) / 2))
        Next n

        ' vb is read from row 15, column 2 of curpos, and only matters on round 1.
        vb = Val(Game.Data.StringListObj(curpos).GetData(0, 15, 2))

        ' By default there is one boost pass, limited to types whose turn comes up.
        MonStop = 1
        w1 = False

        If Game.Data.Round = 1 Then

            If vb >= 2 Then

                ' On round 1 with vb of 2 or more, six passes run over every type with targets
                ' scaled by 1.6. With vb of 1, three passes run over every type, with the attack
                ' target ×1.2 and the hit-point target ×1.4.
                MonStop = 6
                w1 = True

                'hard

                For n = 0 To 99
                    MinLookAt(n) = CInt((MinLookAt(n) * 1.6))
                    PopMin(n) = CInt((PopMin(n) * 1.6))

                Next n


            Else

                If vb >= 1 Then
                    MonStop = 3
                    w1 = True

                    'veteran level

                    For n = 0 To 99
                        MinLookAt(n) = CInt((MinLookAt(n) * 1.2))
                        PopMin(n) = CInt((PopMin(n) * 1.4))

                    Next n

                End If

            End If

        End If

        ' Each pass boosts from the already raised values, so the remaining gap, and with it the
        ' percentage, shrinks from pass to pass.
        For xv = 1 To MonStop

            For n = 0 To Game.Data.SFTypeCounter

                ng = Game.Data.SFTypeObj(n).UnitGroup

                ' hbf is read from column 7 of the type's lookxyIni row, but only when Designer is
                ' 199 or more. Values 6 and 4 raise the target and loosen the cap.
                hbg = Game.Data.StringListObj(lookxyIni).FindRow(0, Game.Data.SFTypeObj(n).Id)
                hbf = 0

                '25 nov 2023
                If CInt(Val(Game.Data.Designer)) >= 199 And hbg > -1 Then
                    hbf = Val(Game.Data.StringListObj(lookxyIni).Data(hbg, 7))

                End If


                If hbg > -1 Then

                    ' Only types excluded from the group averages are boosted. Each is processed
                    ' when (Id + Round) is divisible by 5, or on every pass when w1 is set.
                    If Game.Data.SFTypeObj(n).SFTypeVar(81) <= 0 And ((Game.Data.SFTypeObj(n).Id + Game.Data.Round) Mod 5 = 0 Or w1 = True) Then

                        '17 march 2015
                        voc = 0
                        voe = 0
                        vof = 0
                        ' The type's own averages use columns 0 to 5, while the boosts below apply
                        ' to columns 0 to 19.
                        For MPCh = 0 To 5
                            sfAtt = Game.Data.SFTypeObj(n).AttackPower(MPCh)
                            sfAttDef = Game.Data.SFTypeObj(n).AttackPowerDef(MPCh)

                            sfHp = Game.Data.SFTypeObj(n).HitPoints(MPCh)
                            sfHpDef = Game.Data.SFTypeObj(n).HitPointsDef(MPCh)


                            If sfAtt > 0 And sfAttDef > 0 And sfHp > 0 And sfHpDef > 0 Then
                                voc = voc + Math.Max(sfAtt, sfAttDef)

                                voe = voe + Math.Max(sfHp, sfHpDef)

                                vof = vof + 1
                            End If
                        Next MPCh


                        If vof > 0 Then

                            ' voc and voe are at least 1 here, because only positive values were
                            ' averaged. The percentage divisions below therefore never divide by
                            ' zero.
                            voc = voc / vof
                            voe = voe / vof

                            res = MinLookAt(ng)

                            If hbf = 6 Then
                                ' The attack target is scaled by 1.25 for hbf 6 and by 1.5 for hbf
                                ' 4, rounding up.
                                res = Math.Ceiling(res * 1.25)
                            End If

                            If hbf = 4 Then
                                res = Math.Ceiling(res * 1.5)
                            End If


                            If res > voc Then
                                ' The gap is taken as a percentage of the type's value and capped
                                ' at 15 for hbf 6, 20 for hbf 4 and 10 otherwise. Example: target
                                ' 20 and value 16 give 25%, capped at 10, so an attack of 50
                                ' becomes 55.
                                xmult1 = 100 * (res - voc) / voc

                                If hbf = 6 Then
                                    If xmult1 > 15 Then xmult1 = 15

                                Else
                                    If hbf = 4 Then
                                        If xmult1 > 20 Then xmult1 = 20

                                    Else
                                        If xmult1 > 10 Then xmult1 = 10
                                    End If

                                End If


                                If xmult1 > 0 Then
                                    For MPCh = 0 To 19

                                        Game.Data.SFTypeObj(n).AttackPower(MPCh) = Game.Data.SFTypeObj(n).AttackPower(MPCh) + CInt((Game.Data.SFTypeObj(n).AttackPower(MPCh) * xmult1 / 100))
                                        Game.Data.SFTypeObj(n).AttackPowerDef(MPCh) = Game.Data.SFTypeObj(n).AttackPowerDef(MPCh) + CInt((Game.Data.SFTypeObj(n).AttackPowerDef(MPCh) * xmult1 / 100))
                                    Next MPCh


                                    ' SFTypeVar 30 to 33 are raised by the same percentage as
                                    ' attack.
                                    Game.Data.SFTypeObj(n).SFTypeVar(30) = Game.Data.SFTypeObj(n).SFTypeVar(30) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(30) * xmult1 / 100))
                                    Game.Data.SFTypeObj(n).SFTypeVar(31) = Game.Data.SFTypeObj(n).SFTypeVar(31) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(31) * xmult1 / 100))

                                    Game.Data.SFTypeObj(n).SFTypeVar(32) = Game.Data.SFTypeObj(n).SFTypeVar(32) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(32) * xmult1 / 100))
                                    Game.Data.SFTypeObj(n).SFTypeVar(33) = Game.Data.SFTypeObj(n).SFTypeVar(33) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(33) * xmult1 / 100))

                                End If

                            End If

                            ' Hit points follow the same target, scaling and cap logic, starting
                            ' from the group's PopMin.
                            res = PopMin(ng)

                            If hbf = 6 Then
                                res = Math.Ceiling(res * 1.25)
                            End If

                            If hbf = 4 Then
                                res = Math.Ceiling(res * 1.5)
                            End If


                            If res > voe Then
                                xmult1 = 100 * (res - voe) / voe

                                If hbf = 6 Then
                                    If xmult1 > 15 Then xmult1 = 15

                                Else
                                    If hbf = 4 Then
                                        If xmult1 > 20 Then xmult1 = 20

                                    Else

                                        If xmult1 > 10 Then xmult1 = 10

                                    End If
                                End If

                                If xmult1 > 0 Then
                                    For MPCh = 0 To 19

                                        Game.Data.SFTypeObj(n).HitPoints(MPCh) = Game.Data.SFTypeObj(n).HitPoints(MPCh) + CInt((Game.Data.SFTypeObj(n).HitPoints(MPCh) * xmult1 / 100))
                                        Game.Data.SFTypeObj(n).HitPointsDef(MPCh) = Game.Data.SFTypeObj(n).HitPointsDef(MPCh) + CInt((Game.Data.SFTypeObj(n).HitPointsDef(MPCh) * xmult1 / 100))
                                    Next MPCh

                                    ' SFTypeVar 34 and 40 are raised by the same percentage as hit
                                    ' points.
                                    Game.Data.SFTypeObj(n).SFTypeVar(34) = Game.Data.SFTypeObj(n).SFTypeVar(34) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(34) * xmult1 / 100))
                                    Game.Data.SFTypeObj(n).SFTypeVar(40) = Game.Data.SFTypeObj(n).SFTypeVar(40) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(40) * xmult1 / 100))

                                End If

                            End If

                            ' The logo strings are rebuilt from SFTypeVar 34, 30/31 and 32/33 for
                            ' every processed type, even when no boost applied.
                            Game.Data.SFTypeObj(n).LogoString(0) = Game.Data.SFTypeObj(n).SFTypeVar(34).ToString()
                            Game.Data.SFTypeObj(n).LogoString(1) = Game.Data.SFTypeObj(n).SFTypeVar(30).ToString() + "/" + Game.Data.SFTypeObj(n).SFTypeVar(31).ToString()
                            Game.Data.SFTypeObj(n).LogoString(2) = Game.Data.SFTypeObj(n).SFTypeVar(32).ToString() + "/" + Game.Data.SFTypeObj(n).SFTypeVar(33).ToString()
                        End If
                    End If
                End If
            Next n

        Next

        '22 march 2015
        'developement model
        'upgrade when not up-to-date and not on boarder
        '----------------------------------------

        DeltaRound = 10
        ' The upgrade interval grows as rounds advance: 10 up to round 30, then 25, 60, 80 and
        ' finally 160 after round 330.
        If Game.Data.Round <= 30 Then
            DeltaRound = 10
        ElseIf Game.Data.Round <= 80 Then
            DeltaRound = 25
        ElseIf Game.Data.Round <= 150 Then
            DeltaRound = 60
        ElseIf Game.Data.Round <= 330 Then
            DeltaRound = 80
        Else
            DeltaRound = 160
        End If

        For n = 0 To Game.Data.SFTypeCounter

            ng = Game.Data.SFTypeObj(n).UnitGroup

            bjn = Game.Data.StringListObj(lookxyIni).FindRow(0, Game.Data.SFTypeObj(n).Id)

            If bjn > -1 Then

                ' A type excluded from the group averages is upgraded when (Id + Round) is
                ' divisible by DeltaRound. Example: id 5 at round 45 gives 50, which 25 divides.
                ' The averages computed next only gate the upgrade: a type with no fully positive
                ' column among 0 to 5 is skipped.
                If Game.Data.SFTypeObj(n).SFTypeVar(81) <= 0 And (Game.Data.SFTypeObj(n).Id + Game.Data.Round) Mod DeltaRound = 0 Then

                    voc = 0
                    voe = 0
                    vof = 0
                    For MPCh = 0 To 5
                        sfAtt = Game.Data.SFTypeObj(n).AttackPower(MPCh)
                        sfAttDef = Game.Data.SFTypeObj(n).AttackPowerDef(MPCh)
                        sfHp = Game.Data.SFTypeObj(n).HitPoints(MPCh)
                        sfHpDef = Game.Data.SFTypeObj(n).HitPointsDef(MPCh)
                        If sfAtt > 0 And sfAttDef > 0 And sfHp > 0 And sfHpDef > 0 Then
                            voc = voc + Math.Max(sfAtt, sfAttDef)
                            voe = voe + Math.Max(sfHp, sfHpDef)
                            vof = vof + 1
                        End If
                    Next MPCh
                    If vof > 0 Then
                        voc = CInt((voc / vof))
                        voe = CInt((voe / vof))

                        ' The upgrade is a flat 5% on attack values and SFTypeVar 30 to 33,
                        ' applied to columns 0 to 19.
                        xmult1 = 5

                        If xmult1 > 10 Then xmult1 = 10

                        If xmult1 > 0 Then
                            For MPCh = 0 To 19
                                Game.Data.SFTypeObj(n).AttackPower(MPCh) = Game.Data.SFTypeObj(n).AttackPower(MPCh) + CInt((Game.Data.SFTypeObj(n).AttackPower(MPCh) * xmult1 / 100))
                                Game.Data.SFTypeObj(n).AttackPowerDef(MPCh) = Game.Data.SFTypeObj(n).AttackPowerDef(MPCh) + CInt((Game.Data.SFTypeObj(n).AttackPowerDef(MPCh) * xmult1 / 100))
                            Next MPCh

                            Game.Data.SFTypeObj(n).SFTypeVar(30) = Game.Data.SFTypeObj(n).SFTypeVar(30) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(30) * xmult1 / 100))
                            Game.Data.SFTypeObj(n).SFTypeVar(31) = Game.Data.SFTypeObj(n).SFTypeVar(31) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(31) * xmult1 / 100))

                            Game.Data.SFTypeObj(n).SFTypeVar(32) = Game.Data.SFTypeObj(n).SFTypeVar(32) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(32) * xmult1 / 100))
                            Game.Data.SFTypeObj(n).SFTypeVar(33) = Game.Data.SFTypeObj(n).SFTypeVar(33) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(33) * xmult1 / 100))

                        End If

                        ' Hit points and SFTypeVar 34 and 40 get a flat 10%.
                        xmult1 = 10

                        If xmult1 > 10 Then xmult1 = 10

                        If xmult1 > 0 Then
                            For MPCh = 0 To 19

                                Game.Data.SFTypeObj(n).HitPoints(MPCh) = Game.Data.SFTypeObj(n).HitPoints(MPCh) + CInt((Game.Data.SFTypeObj(n).HitPoints(MPCh) * xmult1 / 100))

                                Game.Data.SFTypeObj(n).HitPointsDef(MPCh) = Game.Data.SFTypeObj(n).HitPointsDef(MPCh) + CInt((Game.Data.SFTypeObj(n).HitPointsDef(MPCh) * xmult1 / 100))
                            Next MPCh

                            Game.Data.SFTypeObj(n).SFTypeVar(34) = Game.Data.SFTypeObj(n).SFTypeVar(34) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(34) * xmult1 / 100))
                            Game.Data.SFTypeObj(n).SFTypeVar(40) = Game.Data.SFTypeObj(n).SFTypeVar(40) + CInt((Game.Data.SFTypeObj(n).SFTypeVar(40) * xmult1 / 100))

                        End If

                        ' The displayed logo strings are refreshed to match the upgraded values.
                        Game.Data.SFTypeObj(n).LogoString(0) = Game.Data.SFTypeObj(n).SFTypeVar(34).ToString()
                        Game.Data.SFTypeObj(n).LogoString(1) = Game.Data.SFTypeObj(n).SFTypeVar(30).ToString() + "/" + Game.Data.SFTypeObj(n).SFTypeVar(31).ToString()
                        Game.Data.SFTypeObj(n).LogoString(2) = Game.Data.SFTypeObj(n).SFTypeVar(32).ToString() + "/" + Game.Data.SFTypeObj(n).SFTypeVar(33).ToString()
                    End If
                End If
            End If
        Next n
        '======================================================
        'end developement model
        '======================================================

        '------------ remove regimes that have run out of troops
        bd = Game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datafiles, 306, 0, 0))
        ' From round 2 on, regimes are visited from the highest index down, the usual order when
        ' entries may be removed during the walk.
        If Game.Data.Round >= 2 Then
            z = Game.Data.RegimeCounter
            Do While z >= 0
                SimpY = New SimpleList
                r = Game.Data.RegimeObj(z).id
                ny = Val(Game.Data.StringListObj(ghh).GetData(0, r, 1))
                ' Only regimes whose column 1 in ghh is 2 are checked. SimpY collects the zones
                ' owned by this regime id whose column 6 is positive.
                If ny = 2 Then

                    For n = 0 To Game.Data.StringListObj(xx).Length
                        xa = Val(Game.Data.StringListObj(xx).Data(n, 0))
                        DatClass = Val(Game.Data.StringListObj(xx).Data(n, 6))
                        FldR2 = Val(Game.Data.StringListObj(xx).Data(n, 8))
                        If FldR2 = r And DatClass > 0 Then
                            SimpY.Add(xa, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next

                    ' An empty list has Counter -1. With no owned zones, the units whose Regime
                    ' equals this index are counted, but only those with PreDef -1 and at least
                    ' one subformation. If none exist, the regime is removed.
                    If SimpY.Counter <= -1 Then
                        'count number of real leaders and non geurilla armies
                        sec = 0
                        For abc = 0 To Game.Data.UnitCounter
                            If Game.Data.UnitObj(abc).Regime = z Then
                                If Game.Data.UnitObj(abc).PreDef = -1 And Game.Data.UnitObj(abc).SFCount > -1 Then sec = sec + 1
                            End If
                        Next
                        homeZone = Val(Game.Data.StringListObj(ghh).GetData(0, r, 2))
                        homeData = Val(Game.Data.StringListObj(bd).GetData(0, homeZone, 1))
                        'extinct leaders
                        If sec < 1 Then Helper_RemoveRegime(z, 1)

                    End If


                End If
                z = z - 1
            Loop
        End If

        ' Turn is switched to each regime while its story logic runs: mode 3 for AI regimes and 4
        ' otherwise. The original Turn is restored afterwards, and ThreadBlock and ThreadRelease
        ' keep the switch inside one guarded span.
        With Game.Data
            .ThreadBlock()
            ar1 = .Turn
            For z = .RegimeCounter To 0 Step -1
                ZoneId = .RegimeObj(z).id
                ny = Val(.StringListObj(ghh).GetData(0, ZoneId, 1))

                If .RegimeObj(z).AI = True Then
                    .Turn = z
                    Helper_DoStoryLogic(3)
                Else
                    .Turn = z
                    Helper_DoStoryLogic(4)
                End If
            Next
            .Turn = ar1
            .ThreadRelease()
        End With


        ' Marks every regime id present in ghh column 0. The array has room up to MaxId + 10.
        MaxId = Game.Data.StringListObj(ghh).GetHighestValue(0, False)
        tick = New Boolean(MaxId + 10) {}
        For vd = 0 To Game.Data.StringListObj(ghh).Length
            r = Val(Game.Data.StringListObj(ghh).Data(vd, 0))
            tick(r) = True
        Next
        '---------- add real and fake leaders
        tick(Game.Data.RegimeObj(0).id) = True
        ' Regimes 0 and 1 are always kept, whether or not ghh lists them.
        tick(Game.Data.RegimeObj(1).id) = True
        '----------
        '---------- remove extinct leaders
        For vd = Game.Data.StringListObj(cdb).Length To 0 Step -1
            r = Val(Game.Data.StringListObj(cdb).Data(vd, 0))
            If r < 1 Then r = MaxId + 5
            If r > MaxId Then r = MaxId + 5
            If tick(r) = False Then
                Game.Data.StringListObj(cdb).RemoveRow(vd)
            End If
        Next
        '----------
        '---------- remove extinct deserters/continent leaders
        For vd = Game.Data.StringListObj(yvPos).Length To 0 Step -1
            ' Applies the same pruning to the yvPos list, keyed by column 0.
            r = Val(Game.Data.StringListObj(yvPos).Data(vd, 0))
            If r < 1 Then r = MaxId + 5
            If r > MaxId Then r = MaxId + 5
            If tick(r) = False Then
                Game.Data.StringListObj(yvPos).RemoveRow(vd)
            End If
        Next
        '---------- correct misspelled reinforcement names
        For vd = 0 To Game.Data.ReinfCounter
            ' Replaces this one reinforcement name with the spelling "Machinegun". Other names are
            ' left as they are.
            If Game.Data.ReinfName(vd) = "Machingegun" Then Game.Data.ReinfName(vd) = "Machinegun"
        Next
    End Sub

End Class
