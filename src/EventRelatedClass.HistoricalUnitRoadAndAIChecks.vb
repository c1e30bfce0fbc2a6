' Answers data queries over the game state held in game.Data; each function takes four parameters,
' many of which go unread, and returns a number or a string. Historical-unit queries first turn an
' ID into an array index with GetHistoricalUnitByID, and answer -1, 0 or a marker string when
' nothing matches. CheckReplaceFlags substitutes bracketed tokens in text from a string list and
' falls back on CheckLookupValue for turn, round, hex-owner and random tokens. The two AI
' functions grow land and general reach maps around a location by repeated neighbour expansion,
' then total enemy power, or its power-weighted entrenchment, inside them. Some queries read map
' 0, while others use the map or hex chosen in EditObj.
Option Strict Off
Option Explicit On

Imports System.Math
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns the power-weighted average experience of every unit that shares unr's historical
    ''' unit, unr included: each unit's GetAverageXp is weighted by its absolute power points.
    ''' Example: units with XP 50 and 20 and power 100 and 300 give (5000 + 6000) / 400 = 27.5,
    ''' stored as 28. A unit with Historical -1, or a group with less than 1 power point in total,
    ''' yields 0. The last three parameters are not read.
    ''' </summary>
    Function CheckHistoricalUnitAverageXP(ByVal unr As Integer, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim i As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim temp4 As Integer

        If game.Data.UnitObj(unr).Historical > -1 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = game.Data.UnitObj(unr).Historical Then
                    temp2 += game.HandyFunctionsObj.GetAverageXp(i) * game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                    temp3 += game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                End If
            Next
        End If
        ' Guards the division, so that no matching units or zero total power give 0 instead of
        ' dividing by zero.
        If temp3 < 1 Then
            temp4 = 0
        Else
            ' The / operator yields a Double; with Option Strict Off the assignment to Integer
            ' rounds it to the nearest whole number, with halves going to the even neighbour.
            temp4 = temp2 / temp3
        End If

        CheckHistoricalUnitAverageXP = temp4

    End Function

    ''' <summary>
    ''' Looks the historical unit up by its ID, not its array index, and returns its TempRegime, or
    ''' -1 when no historical unit has that ID.
    ''' </summary>
    Function CheckHistoricalUnitRegime(ByVal id As Integer, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim hun As Integer

        hun = game.HandyFunctionsObj.GetHistoricalUnitByID(id)

        If hun > -1 Then
            CheckHistoricalUnitRegime = game.Data.HistoricalUnitObj(hun).TempRegime
        Else
            CheckHistoricalUnitRegime = -1
        End If

    End Function

    ''' <summary>
    ''' ModelMaster holds an array index into HistoricalUnitObj, so it is turned back into that
    ''' record's ID before returning. Returns -1 when the ID is unknown or the unit has no model
    ''' master.
    ''' </summary>
    Function CheckHistoricalModel(ByVal slotty As Integer, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim hunnr As Integer

        hunnr = game.HandyFunctionsObj.GetHistoricalUnitByID(slotty)
        If hunnr > -1 Then
            If game.Data.HistoricalUnitObj(hunnr).ModelMaster > -1 Then
                CheckHistoricalModel = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(hunnr).ModelMaster).ID
            Else
                CheckHistoricalModel = -1
            End If
        Else
            CheckHistoricalModel = -1
        End If

    End Function

    ''' <summary>
    ''' Returns the historical unit's People value, or -1 when no historical unit has that ID.
    ''' </summary>
    Function CheckHistoricalUnitPeople(ByVal id As Integer, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim hun As Integer

        hun = game.HandyFunctionsObj.GetHistoricalUnitByID(id)

        If hun > -1 Then
            CheckHistoricalUnitPeople = game.Data.HistoricalUnitObj(hun).People
        Else
            CheckHistoricalUnitPeople = -1
        End If

    End Function

    ''' <summary>
    ''' Expands one bracketed token into text. The exact strings [turn] and [round] return the
    ''' current turn and round. Tokens with a comma are split on commas and dollar signs into a key
    ''' and up to three integers read with Val, which stops at the first non-numeric character, so
    ''' [hexowner,3,4] gives key [hexowner, v1 = 3 and v2 = Val("4]") = 4. Anything unrecognised
    ''' comes back as the original, not lowercased, string, which CheckReplaceFlags uses to tell
    ''' that nothing matched.
    ''' </summary>
    Function CheckLookupValue(ByVal s As String, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As String

        Dim tempval As Integer
        Dim lowstr As String
        Dim keystr As String
        Dim v1 As Integer
        Dim v2 As Integer
        Dim v3 As Integer
        Dim seps(2) As String
        Dim parts() As String

        ' Matching is case-insensitive because every comparison below uses this lowercased copy.
        lowstr = s.ToLower
        ' Without a comma keystr stays unset and v1 to v3 stay 0, so only the [turn] and [round]
        ' forms can match.
        If InStr(lowstr, ",") > 0 Then
            seps(0) = ","
            seps(1) = "$"
            parts = lowstr.Split(seps, StringSplitOptions.None)
            keystr = parts(0)
            If parts.GetUpperBound(0) >= 1 Then v1 = CInt(Val(parts(1)))
            If parts.GetUpperBound(0) >= 2 Then v2 = CInt(Val(parts(2)))
            If parts.GetUpperBound(0) >= 3 Then v3 = CInt(Val(parts(3)))
        End If

        If lowstr = "[turn]" Then Return game.Data.Turn.ToString
        If lowstr = "[round]" Then Return game.Data.Round.ToString

        ' Returns the regime of hex (v1, v2) on map 0. The coordinates are checked against 0 to
        ' MapWidth and 0 to MapHeight inclusive, the same bounds the map loops in this class use;
        ' out-of-range coordinates return the token unchanged.
        If keystr = "[hexowner" Then
            If v1 >= 0 And v1 <= game.Data.MapObj(0).MapWidth Then
                If v2 >= 0 And v2 <= game.Data.MapObj(0).MapHeight Then
                    tempval = game.Data.MapObj(0).HexObj(v1, v2).Regime
                    Return tempval.ToString
                End If
            End If
            Return s
        ElseIf keystr = "[random" Then
            ' Random.Next excludes its upper bound, so v2 + 1 makes the range inclusive:
            ' [random,1,6] yields 1 to 6.
            tempval = DrawMod.RandyNumber.Next(v1, v2 + 1)
            Return tempval.ToString
        Else
            Return s
        End If

    End Function

    ''' <summary>
    ''' Replaces bracketed tokens in datastring. dat3 is the ID of a string list whose rows map a
    ''' key in column 0 to replacement text in column 1, with keys matched case-insensitively. A
    ''' token missing from the list goes to CheckLookupValue, whose result is used only if it
    ''' differs from the token. If the string list ID is not found, the string comes back untouched,
    ''' lookup tokens included.
    ''' </summary>
    Function CheckReplaceFlags(ByVal datastring As String, ByVal dat3 As Integer _
                               , ByVal dat As Integer, ByVal y2 As Integer) As String
        Dim stlnr As Integer
        Dim z As Integer
        Dim i As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim t4 As String
        Dim t5 As String
        Dim t6 As String

        stlnr = game.HandyFunctionsObj.GetStringListByID(dat3)
        z = 0
        If stlnr > -1 Then
            t1 = 1
            ' Each pass handles the first [ and the first ] in the string and restarts from the
            ' beginning after a replacement, so a replacement that contains brackets is expanded
            ' in turn. The loop ends when a pass replaces nothing: no [, a ] before the [, or a
            ' first token that resolves to nothing, which also leaves any later tokens as they
            ' are.
            While t1 = 1
                t1 = 0
                t2 = InStr(datastring, "[")
                If t2 > 0 Then
                    t3 = InStr(datastring, "]")
                    If t3 > t2 And t3 > 0 Then
                        ' t4 is the text between the brackets, e.g. turn from "Turn [turn]
                        ' begins".
                        t4 = Mid(datastring, t2 + Len("["), t3 - (t2 + Len("[")))
                        z = 0
                        For i = 0 To game.Data.StringListObj(stlnr).Length
                            If game.Data.StringListObj(stlnr).Data(i, 0).ToLower = t4.ToLower Then
                                t5 = game.Data.StringListObj(stlnr).Data(i, 1)
                                z = 1
                                Exit For
                            End If
                        Next
                        If z = 0 Then
                            t5 = "[" & t4 & "]"
                            ' The brackets are put back because CheckLookupValue matches the
                            ' bracketed form; an unchanged result means no lookup applied.
                            t6 = CheckLookupValue(t5, 0, 0, 0)
                            If t5 <> t6 Then
                                t5 = t6
                                z = 1
                            End If
                        End If
                        If z = 1 Then
                            ' Splices the replacement in place of the whole token, brackets
                            ' included: "Turn [turn] begins" at turn 12 becomes "Turn 12 begins".
                            t6 = Left(datastring, t2 - 1) & t5 & Mid(datastring, t3 + Len("]"))
                            datastring = t6
                            t1 = 1
                        End If
                    End If
                End If
            End While
        End If

        CheckReplaceFlags = datastring
    End Function

    ''' <summary>
    ''' Returns the historical unit's Type, or -1 when the ID is unknown.
    ''' </summary>
    Function CheckHistoricalUnitType(ByVal id As Integer, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim hun As Integer

        hun = game.HandyFunctionsObj.GetHistoricalUnitByID(id)

        If hun > -1 Then
            CheckHistoricalUnitType = game.Data.HistoricalUnitObj(hun).Type
        Else
            CheckHistoricalUnitType = -1
        End If

    End Function

    ''' <summary>
    ''' Counts how many of the historical unit's ten SubParts slots (0 to 9) hold a value above -1;
    ''' e.g. slots 0 and 3 filled give 2. An unknown ID gives 0.
    ''' </summary>
    Function CheckHistoricalUnitSubparts(ByVal id As Integer, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim hun As Integer
        Dim x As Integer
        Dim counter As Integer

        counter = 0

        hun = game.HandyFunctionsObj.GetHistoricalUnitByID(id)

        If hun > -1 Then
            For x = 0 To 9
                If game.Data.HistoricalUnitObj(hun).SubParts(x) > -1 Then counter += 1
            Next
        End If

        CheckHistoricalUnitSubparts = counter

    End Function

    ''' <summary>
    ''' Returns the literal --nohisunitfound-- for an unknown ID, so callers can tell a miss from an
    ''' empty name.
    ''' </summary>
    Function CheckHistoricalUnitName(ByVal id As Integer, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As String

        Dim hun As Integer

        hun = game.HandyFunctionsObj.GetHistoricalUnitByID(id)

        If hun > -1 Then
            CheckHistoricalUnitName = game.Data.HistoricalUnitObj(hun).Name
        Else
            CheckHistoricalUnitName = "--nohisunitfound--"
        End If

    End Function

    ''' <summary>
    ''' Returns 1 when any subformation of the predefined units behind the historical unit's
    ''' subparts has a type whose Theater is 1 while nav is 1, or 2 while air is 1; otherwise 0.
    ''' GetPreDef turns each subpart value into a unit index, and subparts it cannot resolve are
    ''' skipped. The scan stops at the first match, and with neither air nor nav equal to 1 the
    ''' result is 0.
    ''' </summary>
    Function CheckHistoricalUnitAirNavy(ByVal id As Integer, ByVal air As Integer, ByVal nav As Integer, ByVal y2 As Integer) As Integer

        Dim x As Integer
        Dim subp As Integer
        Dim i2 As Integer
        Dim hun As Integer
        Dim i3 As Integer
        Dim t1 As Integer
        Dim sf As Integer

        hun = game.HandyFunctionsObj.GetHistoricalUnitByID(id)
        If hun > -1 Then

            For x = 0 To 9
                If game.Data.HistoricalUnitObj(hun).SubParts(x) > -1 Then
                    subp = game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(hun).SubParts(x))
                    If subp > -1 Then
                        For i2 = 0 To game.Data.UnitObj(subp).SFCount
                            sf = game.Data.UnitObj(subp).SFList(i2)
                            t1 = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater
                            If t1 = 1 And nav = 1 Then Return 1
                            If t1 = 2 And air = 1 Then Return 1
                        Next
                    End If
                End If
            Next

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Returns 1 only when the historical unit exists and its CommanderName is longer than one
    ''' character; a name that is Nothing, empty or one character long, or an unknown ID, gives 0.
    ''' The Nothing test comes first so Length is never read on a missing string.
    ''' </summary>
    Function CheckHistoricalUnitOfficer(ByVal id As Integer, ByVal dat3 As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim hun As Integer

        hun = game.HandyFunctionsObj.GetHistoricalUnitByID(id)

        If hun > -1 Then
            If IsNothing(game.Data.HistoricalUnitObj(hun).CommanderName) Then
                Return 0
            Else
                If game.Data.HistoricalUnitObj(hun).CommanderName.Length > 1 Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' tar selects the cost: 0 returns ProdWeight, 1 to 5 return RegimeSlotsCostQty(tar - 1), so
    ''' tar 3 reads index 2, and any other tar returns -1.
    ''' </summary>
    Function CheckItemTypeCost(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If tar = 0 Then
            CheckItemTypeCost = game.Data.ItemTypeObj(nr).ProdWeight
        ElseIf tar > 0 And tar < 6 Then
            CheckItemTypeCost = game.Data.ItemTypeObj(nr).RegimeSlotsCostQty(tar - 1)
        Else
            CheckItemTypeCost = -1
        End If

    End Function

    ''' <summary>
    ''' prop 1 asks for an airfield: 1 when the location's type or the location itself is flagged as
    ''' one. prop 2 asks for a port: 1 when the location type is a port and at least one on-map
    ''' neighbour has a sea landscape. A hex without a location, a failed test or any other prop
    ''' falls through to the Function's default result 0.
    ''' </summary>
    Function CheckHexLocationProperty(ByVal x As Integer, ByVal y As Integer, prop As Integer, ByVal y2 As Integer) As Integer

        Dim locnr As Integer
        Dim x2 As Integer
        Dim newcoord As Coordinate
        Dim i As Integer

        locnr = game.Data.MapObj(0).HexObj(x, y).Location
        If locnr < 0 Then
            Return 0
        End If
        If game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).IsAirfield And prop = 1 Then
            Return 1
        End If
        If game.Data.LocObj(locnr).isAirfield And prop = 1 Then
            Return 1
        End If
        If game.Data.LocTypeObj(game.Data.LocObj(locnr).Type).IsPort And prop = 2 Then
            ' HexNeighbour is asked for directions 1 to 6; neighbours off the map are skipped
            ' through onmap.
            For i = 1 To 6
                newcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                If newcoord.onmap Then
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(newcoord.x, newcoord.y).LandscapeType).IsSea = True Then Return 1
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' tar 1 returns FuelForMove; every other tar value returns FuelForAttack.
    ''' </summary>
    Function CheckSFTypeFuelUse(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If tar = 1 Then
            CheckSFTypeFuelUse = game.Data.SFTypeObj(nr).FuelForMove
        Else
            CheckSFTypeFuelUse = game.Data.SFTypeObj(nr).FuelForAttack
        End If
    End Function

    Function CheckGameVar(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        CheckGameVar = game.Data.GameSlot(nr)
    End Function

    Function CheckTempVar(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        CheckTempVar = game.Data.TempVar(nr)
    End Function

    Function CheckGetTempString(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As String
        Return game.Data.RealTempString(nr)
    End Function

    Function CheckRegimePeople(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        CheckRegimePeople = game.Data.RegimeObj(nr).People
    End Function

    Function CheckPbemPlayer(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        CheckPbemPlayer = game.Data.RegimeObj(nr).PbemPlayer
    End Function

    Function CheckSFTypeVar(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        CheckSFTypeVar = game.Data.SFTypeObj(nr).SFTypeVar(var)
    End Function

    ''' <summary>
    ''' var is not read; each call returns the type's ModelItemType.
    ''' </summary>
    Function CheckSFTypeItem(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        CheckSFTypeItem = game.Data.SFTypeObj(nr).ModelItemType
    End Function

    ''' <summary>
    ''' Reads the hex on the map selected in EditObj.MapSelected, while most checks here use map 0.
    ''' </summary>
    Function Checkhexvp(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Checkhexvp = game.Data.MapObj(game.EditObj.MapSelected).HexObj(nr, var).VP
    End Function

    ''' <summary>
    ''' Returns the RegimeOffer entry that regime from holds for regime too.
    ''' </summary>
    Function CheckDipOffer(ByVal from As Integer, ByVal too As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        CheckDipOffer = game.Data.RegimeObj(from).RegimeOffer(too)
    End Function

    ''' <summary>
    ''' Sums a fuel figure over every subformation of regime regnr's non-predefined units (PreDef =
    ''' -1). Each subformation adds 5 × FuelForMove + 5 × FuelForAttack + 3 × FuelForAttackDef of
    ''' its type, whatever its Qty: move 2, attack 4 and attack-defence 1 add 10 + 20 + 3 = 33.
    ''' fueltyp -1 counts every fuel slot, any other value only that slot.
    ''' </summary>
    Function CheckMaxFuelUsed(ByVal regnr As Integer, fueltyp As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim calcfuel As Integer
        Dim i As Integer
        Dim i2 As Integer

        Dim t1 As Integer

        Dim sf As Integer
        Dim sftypus As Integer
        Dim sftyfuty As Integer

        calcfuel = 0

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = regnr Then
                For i2 = 0 To game.Data.UnitObj(i).SFCount
                    sf = game.Data.UnitObj(i).SFList(i2)
                    sftypus = game.Data.SFObj(sf).Type
                    sftyfuty = game.Data.SFTypeObj(sftypus).FuelRegimeVar
                    ' When rule variable 949 is above 0, GetFuelSlot949 remaps the type's fuel
                    ' slot from the unit's real map position, so one type can count against
                    ' different slots in different places.
                    If game.Data.RuleVar(949) > 0 Then
                        sftyfuty = game.HandyFunctionsObj.GetFuelSlot949(sftyfuty, game.Data.UnitObj(i).RealX(game), game.Data.UnitObj(i).RealY(game))
                    End If
                    ' Types whose slot, remapped or not, is -1 are left out even when fueltyp is
                    ' -1.
                    If sftyfuty > -1 AndAlso (fueltyp = -1 Or fueltyp = sftyfuty) Then
                        t1 = game.Data.SFTypeObj(sftypus).FuelForMove * 5
                        t1 += game.Data.SFTypeObj(sftypus).FuelForAttack * 5
                        t1 += game.Data.SFTypeObj(sftypus).FuelForAttackDef * 3
                        calcfuel += t1
                    End If
                Next i2
            End If
        Next

        Return calcfuel

    End Function


    ''' <summary>
    ''' Reads a production field of the location on the hex selected in EditObj (AreaX, AreaY): what
    ''' 0 gives Production, 1 ProdPercent and 2 ProdPointRemainder, each for slot 0 to 3. No
    ''' selection, no location on the hex, or a what or slot out of range returns the Function's
    ''' default 0.
    ''' </summary>
    Function CheckProduction(ByVal slot As Integer, ByVal what As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        Dim locnr As Integer

        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            locnr = game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).Location
            If locnr > -1 Then
                If what = 0 And slot >= 0 And slot <= 3 Then
                    Return game.Data.LocObj(locnr).Production(slot)
                End If
                If what = 1 And slot >= 0 And slot <= 3 Then
                    Return game.Data.LocObj(locnr).ProdPercent(slot)
                End If
                If what = 2 And slot >= 0 And slot <= 3 Then
                    Return game.Data.LocObj(locnr).ProdPointRemainder(slot)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the ID of the first area whose Slot and Code both match, or -1 when none does.
    ''' </summary>
    Function CheckDefinedArea(ByVal slot As Integer, ByVal code As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).Slot = slot And game.Data.AreaObj(i).Code = code Then Return game.Data.AreaObj(i).ID
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Uses the map in EditObj.EventMap; -1 when the hex has no location, otherwise that location's
    ''' People.
    ''' </summary>
    Function CheckHexPeople(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim t1 As Integer
        t1 = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
        If t1 = -1 Then Return -1
        CheckHexPeople = game.Data.LocObj(t1).People
    End Function

    ''' <summary>
    ''' 1 when PbemDrawGame is positive, else 0; the parameters are not read.
    ''' </summary>
    Function CheckDrawGame(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If game.Data.PbemDrawGame > 0 Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Counts non-sleeping regimes whose index is above game.Data.Turn, which is used as the active
    ''' regime's index; e.g. Turn 1 with RegimeCounter 4 checks regimes 2, 3 and 4. The active
    ''' regime and those before it are not counted.
    ''' </summary>
    Function CheckNonSleepReg(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim count As Integer = 0

        For i = game.Data.Turn + 1 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).Sleep = False Then count += 1
        Next

        Return count
    End Function

    ''' <summary>
    ''' Returns x as a percentage of y, with y = 0 treated as 1 to avoid dividing by zero. The
    ''' Double quotient is rounded on return, halves to even: 1 of 3 gives 33, 1 of 8 (12.5) gives
    ''' 12, and 5 of 0 gives 500.
    ''' </summary>
    Function CheckCalcPercent(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If y = 0 Then y = 1
        Return x * 100 / y
    End Function

    Function CheckLocCounter(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.LocCounter
    End Function

    ''' <summary>
    ''' -1 is passed straight through, so a missing location yields -1 rather than indexing
    ''' LocObj(-1).
    ''' </summary>
    Function CheckLocX(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        If x = -1 Then Return -1
        Return game.Data.LocObj(x).X

    End Function

    ''' <summary>
    ''' -1 is passed straight through, as in CheckLocX.
    ''' </summary>
    Function CheckLocY(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer

        If x = -1 Then Return -1
        Return game.Data.LocObj(x).Y

    End Function

    ''' <summary>
    ''' Scans the six direction slots of the hex on map 0 in order 0 to 5 and returns the first road
    ''' type above -1; f = -1 scans every direction, 0 to 5 only that one. Returns -1 when nothing
    ''' is found.
    ''' </summary>
    Function CheckRoadType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim found As Integer

        For i = 0 To 5
            If f = -1 Or f = i Then
                found = game.Data.MapObj(0).HexObj(x, y).RoadType(i)
                If found > -1 Then Return found
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Returns 1 when any of the six road direction slots holds road type rt, else 0.
    ''' </summary>
    Function CheckRoadTypeSpecific(ByVal x As Integer, ByVal y As Integer, ByVal rt As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim found As Integer

        For i = 0 To 5
            found = game.Data.MapObj(0).HexObj(x, y).RoadType(i)
            If found = rt Then Return 1
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Returns the percentage of power held by regime regnr's non-HQ, non-predefined units that sit
    ''' in the chain of a qualifying HQ, counting only subformations whose People equals unitppl. A
    ''' qualifying HQ belongs to regnr, is not predefined, and has a historical unit of Type 4 +
    ''' hqlevel whose People equals hqppl. Three passes mark the HQs, then mark the units under any
    ''' of them, then weigh the subformations.
    ''' </summary>
    Function CheckPeopleUnderHQ(ByVal hqlevel As Integer, ByVal unitppl As Integer, ByVal hqppl As Integer, ByVal regnr As Integer) As Integer

        Dim i As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim t1 As Integer

        Dim sf As Integer
        Dim spcount As Integer

        Dim isHQone() As Boolean
        Dim isUnderHq() As Boolean

        ' Both arrays hold one slot per unit index 0 to UnitCounter and start all False.
        ReDim isHQone(game.Data.UnitCounter)
        ReDim isUnderHq(game.Data.UnitCounter)

        'first build a list of HQs which fit specs
        For i = 0 To game.Data.UnitCounter
            ' AndAlso runs the Type test only after the earlier tests pass, so HistoricalUnitObj
            ' is never read with Historical -1; the And operators before it still evaluate every
            ' operand.
            If game.Data.UnitObj(i).IsHQ And game.Data.UnitObj(i).Historical > -1 _
                    And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = regnr _
                    AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Type = 4 + hqlevel Then
                spcount = 0
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).People = hqppl Then spcount = 1
                If spcount = 1 Then isHQone(i) = True
            End If
        Next

        ' A unit under two qualifying HQs is only marked True once, so its power is never counted
        ' twice.
        For i2 = 0 To game.Data.UnitCounter
            If isHQone(i2) = True Then

                'if we have one loop through units, mark if under HQ
                For i = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i).IsHQ = False And _
                            game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = regnr Then

                        ' Membership is whatever IsUnitInHQChain reports for unit i and HQ i2.
                        If game.HandyFunctionsObj.IsUnitInHQChain(i, i2) Then
                            isUnderHq(i) = True
                        End If
                    End If
                Next

            End If
        Next

        Dim totalpercent As Integer
        Dim hqpercent As Integer
        Dim ttlcalc As Integer
        Dim hqcalc As Integer

        Dim qty As Integer

        totalpercent = 0
        hqpercent = 0
        'finally do count
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).IsHQ = False And _
                game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = regnr Then

                For i2 = 0 To game.Data.UnitObj(i).SFCount
                    sf = game.Data.UnitObj(i).SFList(i2)
                    If game.Data.SFObj(sf).People = unitppl Then
                        'ok count
                        qty = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts
                        totalpercent += qty
                        If isUnderHq(i) Then hqpercent += qty
                    End If
                Next

            End If
        Next

        ' No matching subformations gives 0 instead of dividing by zero. Example: 400 power in
        ' total with 100 under a qualifying HQ returns 100 × 100 / 400 = 25.
        If totalpercent = 0 Then Return 0
        ttlcalc = totalpercent
        hqcalc = hqpercent

        Return hqcalc * 100 / ttlcalc

    End Function


    ''' <summary>
    ''' Same scan as CheckRoadType over the hex's river slots: the first river type above -1 in
    ''' direction f, or in any direction when f is -1, else -1.
    ''' </summary>
    Function CheckRiverType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        Dim Found As Integer

        For i = 0 To 5
            If f = -1 Or f = i Then
                found = game.Data.MapObj(0).HexObj(x, y).RiverType(i)
                If found > -1 Then Return found
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' 1 when the hex has a bridge in direction f, or in any direction when f is -1; otherwise 0.
    ''' </summary>
    Function CheckBridgeType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer

        For i = 0 To 5
            If f = -1 Or f = i Then
                If game.Data.MapObj(0).HexObj(x, y).Bridge(i) = True Then Return 1
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Totals supply need for regime regnr's on-map (X &gt; -1), non-predefined units. Each
    ''' subformation adds Qty × BasicSupplyNeed plus one fifth of Qty × SupplyForAttackDef, the
    ''' fifth rounded on its own: Qty 10, need 2 and attack-defence 3 add 20 + CInt(6) = 26.
    ''' </summary>
    Function CheckTotalSupplyUse(ByVal regnr As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer

        Dim sfuse As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim sf As Integer
        Dim sftypus As Integer

        sfuse = 0
        For i2 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i2).X > -1 AndAlso game.Data.UnitObj(i2).PreDef = -1 And game.Data.UnitObj(i2).Regime = regnr Then
                For i3 = 0 To game.Data.UnitObj(i2).SFCount
                    sf = game.Data.UnitObj(i2).SFList(i3)
                    sftypus = game.Data.SFObj(sf).Type
                    sfuse += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftypus).BasicSupplyNeed
                    sfuse += CInt(game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sftypus).SupplyForAttackDef * 0.2)
                Next i3
            End If
        Next i2

        CheckTotalSupplyUse = sfuse

    End Function

    ''' <summary>
    ''' Estimates enemy strength around location loc for the regime whose index is game.Data.Turn.
    ''' Hexes within dist of the location (|dx| + |dy| on map coordinates, or the whole map when
    ''' dist is 999 or more) seed two reach maps, which then grow for dist2 more steps: unitmove
    ''' only across non-sea hexes, unitrange across any hex. Other regimes' units count fully on
    ''' land-reachable hexes, and on hexes reached only by unitrange just for types with Theater
    ''' above 0.
    ''' </summary>
    Function CheckAIGetEnemyStrength(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal dist2 As Integer) As Integer

        Dim ttlstrength As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim i6 As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim unitmove(,) As Integer
        Dim unitrange(,) As Integer
        Dim unitcheck As Coordinate
        Dim freinr As Integer
        Dim counter As Integer
        Dim continu As Integer
        Dim un As Integer
        Dim sf As Integer
        Dim sftype As Integer
        Dim thestr As Integer

        thestr = 0

        ttlstrength = 0

        lx = game.Data.LocObj(loc).X
        ly = game.Data.LocObj(loc).Y

        ' The arrays run 0 to MapWidth and 0 to MapHeight inclusive, matching the map loops below.
        ReDim unitmove(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim unitrange(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        counter = 0
        freinr = dist2
        For i5 = 0 To game.Data.MapObj(0).MapWidth
            For i3 = 0 To game.Data.MapObj(0).MapHeight
                unitmove(i5, i3) = 0
                unitrange(i5, i3) = 0
                If Abs(lx - i5) + Abs(ly - i3) <= dist Then
                    unitmove(i5, i3) = 1
                    unitrange(i5, i3) = 1
                End If
                If dist >= 999 Then
                    unitmove(i5, i3) = 1
                    unitrange(i5, i3) = 1
                End If
            Next
        Next

        continu = 1
        counter = 0
        ' Breadth-first growth: pass n takes every hex marked n and gives each unmarked non-sea
        ' neighbour n + 1, so a hex's value is one plus its step count from the seed area. It
        ' stops once a pass marks nothing or counter exceeds dist2, so dist2 0 leaves only the
        ' seed. Sea hexes inside the seed stay marked because seeding ignores landscape.
        While continu = 1
            continu = 0
            counter += 1
            If counter <= freinr Then
                For i5 = 0 To game.Data.MapObj(0).MapWidth
                    For i3 = 0 To game.Data.MapObj(0).MapHeight
                        If unitmove(i5, i3) = counter Then
                            For i4 = 1 To 6
                                unitcheck = game.HandyFunctionsObj.HexNeighbour(i5, i3, 0, i4)
                                If unitcheck.onmap Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(unitcheck.x, unitcheck.y).LandscapeType).IsSea = False Then
                                        If unitmove(unitcheck.x, unitcheck.y) = 0 Then
                                            unitmove(unitcheck.x, unitcheck.y) = counter + 1
                                            continu = 1
                                        End If
                                    End If
                                End If
                            Next i4
                        End If
                    Next i3
                Next i5
            End If
        End While

        continu = 1
        counter = 0
        ' Same growth without the sea test, so unitrange covers at least every hex that unitmove
        ' does.
        While continu = 1
            continu = 0
            counter += 1
            If counter <= freinr Then
                For i5 = 0 To game.Data.MapObj(0).MapWidth
                    For i3 = 0 To game.Data.MapObj(0).MapHeight
                        If unitrange(i5, i3) = counter Then
                            For i4 = 1 To 6
                                unitcheck = game.HandyFunctionsObj.HexNeighbour(i5, i3, 0, i4)
                                If unitcheck.onmap Then
                                    If unitrange(unitcheck.x, unitcheck.y) = 0 Then
                                        unitrange(unitcheck.x, unitcheck.y) = counter + 1
                                        continu = 1
                                    End If
                                End If
                            Next i4
                        End If
                    Next i3
                Next i5
            End If
        End While

        ' aigroup above 49 returns 0 before AIRoleScore is ever indexed with it.
        If aigroup > 49 Then
            Return 0
        End If

        For i5 = 0 To game.Data.MapObj(0).MapWidth
            For i3 = 0 To game.Data.MapObj(0).MapHeight
                ' A hex marked in unitmove is scored in this branch and the ElseIf skips it, so no
                ' hex is counted twice.
                If unitmove(i5, i3) > 0 Then
                    For i6 = 0 To game.Data.MapObj(0).HexObj(i5, i3).UnitCounter
                        un = game.Data.MapObj(0).HexObj(i5, i3).UnitList(i6)
                        If game.Data.UnitObj(un).Regime <> game.Data.Turn Then
                            For i1 = 0 To game.Data.UnitObj(un).SFCount
                                sf = game.Data.UnitObj(un).SFList(i1)
                                sftype = game.Data.SFObj(sf).Type
                                t3 = 0
                                ' aigroup below 0 uses raw PowerPts × Qty; otherwise the power is
                                ' scaled by the type's AIRoleScore for that group as a percentage,
                                ' and types scoring 0 or less add nothing. Example: PowerPts 5,
                                ' Qty 10 and score 40 add 5 × 10 × 0.4 = 20.
                                If aigroup < 0 Then
                                    t3 = game.Data.SFTypeObj(sftype).PowerPts * game.Data.SFObj(sf).Qty
                                ElseIf game.Data.SFTypeObj(sftype).AIRoleScore(aigroup) > 0 Then
                                    t3 = CInt(game.Data.SFTypeObj(sftype).PowerPts * game.Data.SFObj(sf).Qty * (game.Data.SFTypeObj(sftype).AIRoleScore(aigroup) / 100))
                                End If
                                ' The active regime's relation value toward the unit's regime then
                                ' adjusts the figure: 2 sets it to 0, 1 multiplies it by rule
                                ' variable 246, any other value leaves it. When rule variable 263
                                ' is below 1, sleeping regimes add nothing.
                                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(un).Regime) = 2 Then
                                    t3 = 0
                                ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(un).Regime) = 1 Then
                                    t3 *= game.Data.RuleVar(246)
                                End If
                                If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(un).Regime).Sleep = True Then
                                    t3 = 0
                                End If
                                ttlstrength += t3
                            Next i1
                        End If
                    Next i6
                ElseIf unitrange(i5, i3) > 0 Then
                    For i6 = 0 To game.Data.MapObj(0).HexObj(i5, i3).UnitCounter
                        un = game.Data.MapObj(0).HexObj(i5, i3).UnitList(i6)
                        If game.Data.UnitObj(un).Regime <> game.Data.Turn Then
                            For i1 = 0 To game.Data.UnitObj(un).SFCount
                                sf = game.Data.UnitObj(un).SFList(i1)
                                sftype = game.Data.SFObj(sf).Type
                                ' Outside the land-reach area only types with Theater above 0
                                ' count; scoring otherwise follows the branch above.
                                If game.Data.SFTypeObj(sftype).Theater > 0 Then
                                    t3 = 0
                                    If aigroup < 0 Then
                                        t3 += game.Data.SFTypeObj(sftype).PowerPts * game.Data.SFObj(sf).Qty
                                    ElseIf game.Data.SFTypeObj(sftype).AIRoleScore(aigroup) > 0 Then
                                        t3 += CInt(game.Data.SFTypeObj(sftype).PowerPts * game.Data.SFObj(sf).Qty * (game.Data.SFTypeObj(sftype).AIRoleScore(aigroup) / 100))
                                    End If
                                    If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(un).Regime) = 2 Then
                                        t3 = 0
                                    ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(un).Regime) = 1 Then
                                        t3 *= game.Data.RuleVar(246)
                                    End If
                                    If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(un).Regime).Sleep = True Then
                                        t3 = 0
                                    End If
                                    ttlstrength += t3
                                End If
                            Next i1
                        End If
                    Next i6
                End If
            Next i3
        Next i5

        Return ttlstrength

    End Function

    ''' <summary>
    ''' Returns the strength-weighted average CurrentEntrench of enemy subformations on hexes in the
    ''' land reach map, built as in CheckAIGetEnemyStrength with the same scoring and relation
    ''' rules. Example: strength 100 at entrench 20 and 300 at entrench 60 give (2000 + 18000) / 400
    ''' = 50. No weighted strength gives 0, and aigroup above 49 also gives 0.
    ''' </summary>
    Function CheckAIGetEnemyEntrench(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal dist2 As Integer) As Integer
        Dim ttlstrength As Integer
        Dim ttlentrench As Integer
        Dim lx As Integer
        Dim ly As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim i6 As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim unitmove(,) As Integer
        Dim unitrange(,) As Integer
        Dim unitcheck As Coordinate
        Dim freinr As Integer
        Dim counter As Integer
        Dim continu As Integer
        Dim un As Integer
        Dim sf As Integer
        Dim sftype As Integer
        Dim thestr As Integer

        Dim avg As Integer

        thestr = 0

        ttlstrength = 0

        lx = game.Data.LocObj(loc).X
        ly = game.Data.LocObj(loc).Y

        ReDim unitmove(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim unitrange(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        counter = 0
        freinr = dist2
        For i5 = 0 To game.Data.MapObj(0).MapWidth
            For i3 = 0 To game.Data.MapObj(0).MapHeight
                unitmove(i5, i3) = 0
                unitrange(i5, i3) = 0
                If Abs(lx - i5) + Abs(ly - i3) <= dist Then
                    unitmove(i5, i3) = 1
                    unitrange(i5, i3) = 1
                End If
                If dist >= 999 Then
                    unitmove(i5, i3) = 1
                    unitrange(i5, i3) = 1
                End If
            Next
        Next

        continu = 1
        counter = 0
        While continu = 1
            continu = 0
            counter += 1
            If counter <= freinr Then
                For i5 = 0 To game.Data.MapObj(0).MapWidth
                    For i3 = 0 To game.Data.MapObj(0).MapHeight
                        If unitmove(i5, i3) = counter Then
                            For i4 = 1 To 6
                                unitcheck = game.HandyFunctionsObj.HexNeighbour(i5, i3, 0, i4)
                                If unitcheck.onmap Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(unitcheck.x, unitcheck.y).LandscapeType).IsSea = False Then
                                        If unitmove(unitcheck.x, unitcheck.y) = 0 Then
                                            unitmove(unitcheck.x, unitcheck.y) = counter + 1
                                            continu = 1
                                        End If
                                    End If
                                End If
                            Next i4
                        End If
                    Next i3
                Next i5
            End If
        End While

        continu = 1
        counter = 0
        While continu = 1
            continu = 0
            counter += 1
            If counter <= freinr Then
                For i5 = 0 To game.Data.MapObj(0).MapWidth
                    For i3 = 0 To game.Data.MapObj(0).MapHeight
                        If unitrange(i5, i3) = counter Then
                            For i4 = 1 To 6
                                unitcheck = game.HandyFunctionsObj.HexNeighbour(i5, i3, 0, i4)
                                If unitcheck.onmap Then
                                    If unitrange(unitcheck.x, unitcheck.y) = 0 Then
                                        unitrange(unitcheck.x, unitcheck.y) = counter + 1
                                        continu = 1
                                    End If
                                End If
                            Next i4
                        End If
                    Next i3
                Next i5
            End If
        End While

        If aigroup > 49 Then
            Return 0
        End If

        For i5 = 0 To game.Data.MapObj(0).MapWidth
            For i3 = 0 To game.Data.MapObj(0).MapHeight
                If unitmove(i5, i3) > 0 Then
                    For i6 = 0 To game.Data.MapObj(0).HexObj(i5, i3).UnitCounter
                        un = game.Data.MapObj(0).HexObj(i5, i3).UnitList(i6)
                        If game.Data.UnitObj(un).Regime <> game.Data.Turn Then
                            For i1 = 0 To game.Data.UnitObj(un).SFCount
                                sf = game.Data.UnitObj(un).SFList(i1)
                                sftype = game.Data.SFObj(sf).Type
                                t3 = 0
                                If aigroup < 0 Then
                                    t3 = game.Data.SFTypeObj(sftype).PowerPts * game.Data.SFObj(sf).Qty
                                ElseIf game.Data.SFTypeObj(sftype).AIRoleScore(aigroup) > 0 Then
                                    t3 = CInt(game.Data.SFTypeObj(sftype).PowerPts * game.Data.SFObj(sf).Qty * (game.Data.SFTypeObj(sftype).AIRoleScore(aigroup) / 100))
                                End If
                                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(un).Regime) = 2 Then
                                    t3 = 0
                                ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(un).Regime) = 1 Then
                                    t3 *= game.Data.RuleVar(246)
                                End If
                                If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(un).Regime).Sleep = True Then
                                    t3 = 0
                                End If

                                ttlstrength += t3
                                ' Each subformation's entrenchment is weighted by the same
                                ' adjusted strength, so zero-scored subformations do not shift the
                                ' average.
                                ttlentrench += t3 * game.Data.SFObj(sf).CurrentEntrench

                            Next i1
                        End If
                    Next i6
                End If
            Next i3
        Next i5

        If ttlstrength = 0 Then Return 0
        ' Rounded to the nearest integer on assignment, halves to even.
        avg = ttlentrench / ttlstrength

        Return avg

    End Function


End Class
