' Tracks how well units are prepared for winter and turns that into cold effects under the VR
' Weather Library rules. Winter stock in historical variable 4501 is compared with the summed
' manpower of all units sharing that historical unit, giving a 0–100 preparedness percentage
' stored in variable 4502. The info and rule functions both derive a Cold Level from library
' settings, hex height, city or fortification level and that percentage, then map it through fixed
' tables. One formats a text report and the other returns a single value chosen by mode. The
' initial-condition routine writes 4501 first and then recomputes 4502, which the cold functions
' read afterwards.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Recomputes winter preparedness for one unit as stock (variable 4501) divided by manpower
    ''' need, taken as a whole percent rounded up, clamped to 0–100 and written to variable 4502.
    ''' Example: stock 350 against need 1000 gives 35; stock 1 against need 3 gives 33.3, rounded up
    ''' to 34. addManpower is added to the need before dividing, so a positive value lowers the
    ''' result.
    ''' </summary>
    Public Sub ExecHardcodedDC_VRWeather_WinterPrepUpdateUnit(ByVal unr As Integer, Optional ByVal addManpower As Integer = 0)
        Dim [lib] As String = "VR Weather Library"
        Dim strID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 18, 0, 0))
        Dim libID As Integer = game.Data.FindLibrary("VR Weather Library")
        Dim i, neededStock, hisID, actStock, PercPrep As Integer
        i = unr
        ' Only units that are not predefined, are placed on the map and have a historical unit are
        ' updated; all other units are left as they are.
        If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).Historical > -1 Then
            If game.Data.UnitObj(i).Regime = game.Data.UnitObj(unr).Regime Then
                neededStock = ExecHardcodedDC_VRWeather_WinterStockNeed(i) + addManpower
                hisID = game.Data.UnitObj(i).Historical
                actStock = game.Data.HistoricalUnitObj(hisID).GiveHisVarValue(4501)
                ' A need of zero or less would divide by zero or flip the sign, so it yields 0
                ' percent rather than full preparedness.
                If neededStock > 0 Then
                    PercPrep = Math.Ceiling((actStock / neededStock) * 100)
                Else
                    PercPrep = 0
                End If

                If PercPrep > 0 Then PercPrep = PercPrep
                ' Stock above the need would give more than 100 percent; the cap keeps the same
                ' 0–100 range that the cold functions clamp to when they read it back.
                If PercPrep > 100 Then PercPrep = 100
                If PercPrep < 0 Then PercPrep = 0
                ' Variable 4502 is the value the Info and RulePercentage functions read to lower
                ' the Cold Level.
                game.Data.HistoricalUnitObj(hisID).SetHisVarValue(4502, PercPrep)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same calculation as the single-unit version, run over every unit index from 0 to
    ''' UnitCounter. regNr -1 selects all regimes, otherwise only units of that regime; no extra
    ''' manpower is added here.
    ''' </summary>
    Public Sub ExecHardcodedDC_VRWeather_WinterPrepUpdateAll(ByVal regNr As Integer)
        Dim [lib] As String = "VR Weather Library"
        Dim strID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 18, 0, 0))
        Dim libID As Integer = game.Data.FindLibrary("VR Weather Library")
        Dim i, neededStock, hisID, actStock, PercPrep As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).Historical > -1 Then
                If game.Data.UnitObj(i).Regime = regNr Or regNr = -1 Then
                    ' Need and stock both belong to the historical unit, so units sharing one
                    ' historical unit each compute and write the same percentage.
                    neededStock = ExecHardcodedDC_VRWeather_WinterStockNeed(i)
                    hisID = game.Data.UnitObj(i).Historical
                    actStock = game.Data.HistoricalUnitObj(hisID).GiveHisVarValue(4501)
                    If neededStock > 0 Then
                        PercPrep = Math.Ceiling((actStock / neededStock) * 100)
                    Else
                        PercPrep = 0
                    End If

                    If PercPrep > 0 Then PercPrep = PercPrep
                    If PercPrep > 100 Then PercPrep = 100
                    If PercPrep < 0 Then PercPrep = 0
                    game.Data.HistoricalUnitObj(hisID).SetHisVarValue(4502, PercPrep)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sums manpower times quantity over every subformation of every unit whose historical unit
    ''' matches this unit's, so the need covers the whole historical unit. Example: a type with
    ''' manpower 10 at quantity 5 plus a type with manpower 3 at quantity 20 gives 50 + 60 = 110.
    ''' Returns 0 when the unit has no historical unit.
    ''' </summary>
    Public Function ExecHardcodedDC_VRWeather_WinterStockNeed(ByVal unr As Integer) As Integer
        Dim sfID, i As Integer
        Dim neededAmount As Integer = 0
        If game.Data.UnitObj(unr).Historical > -1 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = game.Data.UnitObj(unr).Historical Then
                    Dim sf, sft As Integer
                    ' SFList is read from index 0 through SFCount inclusive.
                    For sf = 0 To game.Data.UnitObj(i).SFCount
                        sfID = game.Data.UnitObj(i).SFList(sf)
                        sft = game.Data.SFObj(sfID).Type
                        neededAmount += game.Data.SFTypeObj(sft).manpower * game.Data.SFObj(sfID).Qty
                    Next
                End If
            Next
        End If
        Return neededAmount
    End Function

    ''' <summary>
    ''' Builds a multi-line text report showing how the Cold Level at the unit's hex is reached and
    ''' which soldier and equipment effects follow. It repeats the cold-level steps of
    ''' RulePercentage but does not check rule variable 727 or the cumulativeFreeze setting and does
    ''' not apply the per-subformation cut. For subformations that receive that cut, its Effective
    ''' Cold Level can therefore be higher than the one RulePercentage uses.
    ''' </summary>
    Public Function ExecHardcodedDC_VRWeatherLibrary_Info(ByVal unr As Integer, Optional ByVal mode As Integer = 1) As String
        Dim [lib] As String = "VR Weather Library"

        Dim actTemp, percReduce As Integer
        Dim percFrostbite As Single
        Dim readinessPerRound, apPerRound As Integer
        Dim percEqui As Single
        Dim retuString As String
        Dim cumulative As Boolean

        Dim stringID1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 10, 0, 0))

        ' The report shows a negative base setting as 0.
        Dim tempType As Integer = Val(CheckLibVarGlobal([lib], "temperatureType", 0, 0)) ' temp type
        retuString = "Base Cold Level = " & Math.Max(0, tempType).ToString & vbNewLine
        cumulative = False
        If game.Data.FindLibVar("cumulativeFreeze", [lib]) > 0 Then cumulative = True

        Dim x As Integer = game.Data.UnitObj(unr).X
        Dim y As Integer = game.Data.UnitObj(unr).Y
        Dim h_levRound As Integer = Val(CheckLibVarGlobal([lib], "levelsForTemperatureShift", 0, 0)) ' height level reduction setting
        ' A setting below 1 falls back to 2, which also keeps the later division by h_levRound
        ' from dividing by zero.
        If h_levRound < 1 Then h_levRound = 2
        Dim h_levOffset As Integer = Val(CheckLibVarGlobal([lib], "levelOffset", 0, 0)) ' offset
        Dim tempOffset As Integer 'offset
        ' Only height above the scenario offset counts; hexes at or below the offset add nothing.
        Dim openLevH As Integer = game.Data.MapObj(0).HexObj(x, y).HeightLevel - h_levOffset
        If openLevH < 0 Then openLevH = 0
        retuString &= "Height Level = " & Math.Max(0, openLevH).ToString & " (" & h_levRound.ToString & " height levels give +1 Cold Level)" & vbNewLine
        ' The offset is shown with the opposite sign, because raising levelOffset lowers the
        ' height that counts toward cold.
        tempOffset = 0 - h_levOffset
        If tempOffset > 0 Then
            retuString &= "Temperature offset = +" & tempOffset.ToString & " Cold level (scenario setting)" & vbNewLine
        ElseIf tempOffset < 0 Then
            retuString &= "Temperature offset = " & tempOffset.ToString & " Cold level (scenario setting)" & vbNewLine
        End If
        ' Every h_levRound levels of remaining height add one Cold Level, rounded down. Example:
        ' temperatureType 3, HeightLevel 7, levelOffset 1 and h_levRound 2 give openLevH 6, so 3 +
        ' 3 = 6.
        actTemp = tempType + Math.Floor(openLevH / h_levRound)
        retuString &= "Base Hex Cold Level = " & Math.Max(0, actTemp).ToString & vbNewLine
        ' Clamped after the report line, so the later reductions start from a non-negative level.
        If actTemp < 0 Then actTemp = 0
        'Turn modification
        Dim histNr As Integer = game.Data.UnitObj(unr).Historical
        readinessPerRound = 0
        percReduce = 0
        apPerRound = 0
        If histNr > -1 Then
            ' Preparedness percent from variable 4502, as written by the WinterPrepUpdate
            ' routines.
            readinessPerRound = game.Data.HistoricalUnitObj(histNr).GiveHisVarValue(4502)
            If readinessPerRound < 0 Then readinessPerRound = 0
            If readinessPerRound > 100 Then readinessPerRound = 100
            percReduce = readinessPerRound
            ' The percentage is curved by the power 1.5, so low preparedness helps little: 100
            ' gives 100, 64 gives 51.2 (stored as 51) and 50 gives about 35. The Cold Level later
            ' drops by this value divided by 10 and rounded down, which is 10, 5 and 3 levels for
            ' those cases.
            readinessPerRound = Math.Pow(readinessPerRound / 100, 1.5) * 100
            apPerRound = game.Data.HistoricalUnitObj(histNr).GiveHisVarValue(4505)
            If apPerRound < 0 Then apPerRound = 0
            If apPerRound > 100 Then apPerRound = 100
        End If
        ' percReduce keeps the raw percentage for display, while readinessPerRound holds the
        ' curved value used for the reduction.
        retuString &= "Winter-preparedness = " & Math.Max(0, percReduce).ToString & "% reduces Cold Level with -" & Math.Floor(readinessPerRound / 10).ToString & vbNewLine

        'Structural Mod
        Dim locID As Integer = game.Data.MapObj(0).HexObj(x, y).Location
        Dim locID3 As Integer = game.Data.MapObj(0).HexObj(x, y).Location3
        Dim cityMod As Integer = 0
        Dim fortMod As Integer = 0

        Dim locType As Integer

        ' The hex's main location supplies the city level; Location3 is checked separately for
        ' fortifications.
        If locID > -1 Then
            locType = game.Data.LocObj(locID).Type
            If game.Data.LocTypeObj(locType).cityLevel > 0 Then
                cityMod += game.Data.LocTypeObj(locType).cityLevel
            End If
        End If
        If locID3 > -1 Then
            locType = game.Data.LocObj(locID3).Type
            ' A fortification is recognised only by its location type name containing fortress,
            ' fieldwork or fortification, compared in lower case.
            If InStr(LCase(game.Data.LocTypeObj(locType).Name), "fortress") > 0 Or InStr(LCase(game.Data.LocTypeObj(locType).Name), "fieldwork") > 0 Or InStr(LCase(game.Data.LocTypeObj(locType).Name), "fortification") > 0 Then
                ' Each 500 structural points count as one level. Math.Round rounds halves to even
                ' by default, so 1800 points give 4 and 1250 points give 2.
                fortMod += Math.Round(game.Data.LocTypeObj(locType).StructuralPts / 500, 0)
            End If
        End If
        ' City and fortification levels do not add up; only the larger counts, capped at 8.
        cityMod = Math.Max(cityMod, fortMod)
        If cityMod > 8 Then cityMod = 8
        If cityMod > 0 Then
            retuString &= "Highest City/Fort/Fieldworks Level = " & Math.Max(0, cityMod).ToString & " reduces Cold Level with -" & Math.Max(0, cityMod).ToString.ToString & vbNewLine
        End If

        ' Structural protection and curved preparedness both lower the level, and the result
        ' cannot go below 0.
        actTemp = actTemp - cityMod
        actTemp -= Math.Floor(readinessPerRound / 10)
        If actTemp < 0 Then actTemp = 0

        retuString &= vbNewLine
        retuString &= "Effective Cold Level = " & Math.Max(0, actTemp).ToString & vbNewLine
        retuString &= vbNewLine

        If actTemp < 0 Then actTemp = 0
        Dim equiModReadiness As Single = 0
        Dim equiPercentage As Single = 0

        ' Soldier effect table keyed on the exact Cold Level: frostbite percent, readiness loss
        ' and AP loss. Levels 0–4 have no effect, and levels above 16 match no row, so they also
        ' report as no effect.
        If actTemp = 5 Then percFrostbite = 0.1
        If actTemp = 6 Then percFrostbite = 0.2 : equiModReadiness = 5
        If actTemp = 7 Then percFrostbite = 0.4 : equiModReadiness = 10 : equiPercentage = 10
        If actTemp = 8 Then percFrostbite = 0.7 : equiModReadiness = 15 : equiPercentage = 20
        If actTemp = 9 Then percFrostbite = 1.1 : equiModReadiness = 20 : equiPercentage = 30
        If actTemp = 10 Then percFrostbite = 1.6 : equiModReadiness = 25 : equiPercentage = 40
        If actTemp = 11 Then percFrostbite = 2.2 : equiModReadiness = 30 : equiPercentage = 50
        If actTemp = 12 Then percFrostbite = 2.9 : equiModReadiness = 35 : equiPercentage = 60
        If actTemp = 13 Then percFrostbite = 3.7 : equiModReadiness = 40 : equiPercentage = 70
        If actTemp = 14 Then percFrostbite = 4.5 : equiModReadiness = 45 : equiPercentage = 70
        If actTemp = 15 Then percFrostbite = 5.4 : equiModReadiness = 50 : equiPercentage = 70
        If actTemp = 16 Then percFrostbite = 6.4 : equiModReadiness = 55 : equiPercentage = 70
        If percFrostbite > 0 Then
            retuString &= "Frostbite casualties: " & percFrostbite.ToString & "% per round." & vbNewLine
        Else
            retuString &= "No frosbite (starts at Cold Level 5)" & vbNewLine
        End If
        If equiModReadiness > 0 Then
            retuString &= "Soldier readiness reduce: -" & equiModReadiness.ToString & " every round." & vbNewLine
        Else
            retuString &= "No Soldier readiness reduce (starts at Cold Level 6)" & vbNewLine
        End If
        If equiPercentage > 0 Then
            retuString &= "Soldier AP reduce: -" & equiPercentage.ToString & " every round." & vbNewLine
        Else
            retuString &= "No Soldier AP reduce (starts at Cold Level 7)" & vbNewLine
        End If

        ' Equipment uses the soldier values shifted up two Cold Levels. For example, equipment at
        ' level 9 gets 0.4, 10 and 10, the same as soldiers at level 7.
        percEqui = 0
        equiModReadiness = 0
        equiPercentage = 0
        If actTemp = 7 Then percEqui = 0.1
        If actTemp = 8 Then percEqui = 0.2 : equiModReadiness = 5
        If actTemp = 9 Then percEqui = 0.4 : equiModReadiness = 10 : equiPercentage = 10
        If actTemp = 10 Then percEqui = 0.7 : equiModReadiness = 15 : equiPercentage = 20
        If actTemp = 11 Then percEqui = 1.1 : equiModReadiness = 20 : equiPercentage = 30
        If actTemp = 12 Then percEqui = 1.6 : equiModReadiness = 25 : equiPercentage = 40
        If actTemp = 13 Then percEqui = 2.2 : equiModReadiness = 30 : equiPercentage = 50
        If actTemp = 14 Then percEqui = 2.9 : equiModReadiness = 35 : equiPercentage = 60
        If actTemp = 15 Then percEqui = 3.7 : equiModReadiness = 40 : equiPercentage = 70
        If actTemp = 16 Then percEqui = 4.5 : equiModReadiness = 45 : equiPercentage = 70
        If percEqui > 0 Then
            retuString &= "Equipment breakdown: " & percEqui.ToString & "% per round." & vbNewLine
        Else
            retuString &= "No equipment breakdown (starts at Cold Level 7)" & vbNewLine
        End If
        If equiModReadiness > 0 Then
            retuString &= "Equipment readiness reduce: -" & equiModReadiness.ToString & " every round." & vbNewLine
        Else
            retuString &= "No equipment readiness reduce (starts at Cold Level 6)" & vbNewLine
        End If
        If equiPercentage > 0 Then
            retuString &= "Equipment AP reduce: -" & equiPercentage.ToString & " every round." & vbNewLine
        Else
            retuString &= "No equipment AP reduce (starts at Cold Level 9)" & vbNewLine
        End If

        Return retuString
    End Function

    ''' <summary>
    ''' Returns one cold effect for a unit, or for one of its subformations when tsfnr is given,
    ''' using the same cold-level steps as the report. Mode 1 and any unlisted mode return the
    ''' frostbite percent, 2 the readiness loss and 3 the AP loss. Mode 4 returns the Cold Level
    ''' before the subformation cut and 5 the level after it.
    ''' </summary>
    Public Function ExecHardcodedDC_VRWeatherLibrary_RulePercentage(ByVal unr As Integer, Optional ByVal tsfnr As Integer = -1, Optional ByVal mode As Integer = 1) As Single
        ' With rule variable 727 below 1, or without a cumulativeFreeze setting, every mode
        ' returns 0, including the level modes 4 and 5.
        If CInt(game.Data.RuleVar(727)) < 1 Then Return 0
        Dim [lib] As String = "VR Weather Library"

        Dim x As Integer, y As Integer : Dim cityMod As Integer
        Dim LocID3 As Integer : Dim LocID As Integer : Dim histNr As Integer
        Dim locType As Integer : Dim fortMod As Integer
        Dim cumulative As Boolean
        Dim stringID1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 10, 0, 0))
        Dim actTemp As Integer
        Dim readinessPerRound, apPerRound, percReduce As Integer
        Dim percFrostbite, equiModReadiness, equiPercentage As Single

        Dim tempType As Integer = Val(CheckLibVarGlobal([lib], "temperatureType", 0, 0)) ' temp type
        cumulative = False
        If game.Data.FindLibVar("cumulativeFreeze", [lib]) > 0 Then cumulative = True
        If cumulative = False Then Return 0

        Dim h_levRound As Integer, h_levOffset As Integer
        x = game.Data.UnitObj(unr).X : y = game.Data.UnitObj(unr).Y
        h_levRound = Val(CheckLibVarGlobal([lib], "levelsForTemperatureShift", 0, 0)) ' height level reduction setting
        If h_levRound < 1 Then h_levRound = 2
        h_levOffset = Val(CheckLibVarGlobal([lib], "levelOffset", 0, 0)) ' offset
        Dim openLevH As Integer = game.Data.MapObj(0).HexObj(x, y).HeightLevel - h_levOffset
        If openLevH < 0 Then openLevH = 0

        ' Same height step as the report: one Cold Level per h_levRound levels above the offset,
        ' then clamped at 0.
        If h_levRound > 0 Then tempType += Math.Floor(openLevH / h_levRound)
        If tempType < 0 Then tempType = 0
        actTemp = tempType

        'Turn modification
        histNr = game.Data.UnitObj(unr).Historical
        readinessPerRound = 0
        percReduce = 0
        apPerRound = 0
        If histNr > -1 Then
            readinessPerRound = game.Data.HistoricalUnitObj(histNr).GiveHisVarValue(4502)
            If readinessPerRound < 0 Then readinessPerRound = 0
            If readinessPerRound > 100 Then readinessPerRound = 100
            percReduce = readinessPerRound
            ' Same 1.5-power curve as the report; full preparedness later removes 10 levels.
            readinessPerRound = Math.Pow(readinessPerRound / 100, 1.5) * 100
            apPerRound = game.Data.HistoricalUnitObj(histNr).GiveHisVarValue(4505)
            If apPerRound < 0 Then apPerRound = 0
            If apPerRound > 100 Then apPerRound = 100
        End If

        'Structural Mod
        LocID = game.Data.MapObj(0).HexObj(x, y).Location
        LocID3 = game.Data.MapObj(0).HexObj(x, y).Location3
        cityMod = 0 : fortMod = 0
        If LocID > -1 Then
            locType = game.Data.LocObj(LocID).Type
            If game.Data.LocTypeObj(locType).cityLevel > 0 Then
                cityMod += game.Data.LocTypeObj(locType).cityLevel
            End If
        End If
        If LocID3 > -1 Then
            locType = game.Data.LocObj(LocID3).Type
            If InStr(LCase(game.Data.LocTypeObj(locType).Name), "fortress") > 0 Or InStr(LCase(game.Data.LocTypeObj(locType).Name), "fieldwork") > 0 Or InStr(LCase(game.Data.LocTypeObj(locType).Name), "fortification") > 0 Then
                fortMod += Math.Round(game.Data.LocTypeObj(locType).StructuralPts / 500, 0)
            End If
        End If
        cityMod = Math.Max(cityMod, fortMod)
        If cityMod > 8 Then cityMod = 8
        ' City or fort level (capped at 8) and the curved preparedness divided by 10 lower the
        ' level, which is floored at 0.
        actTemp = actTemp - cityMod
        actTemp -= Math.Floor(readinessPerRound / 10)
        If actTemp < 0 Then actTemp = 0

        ' Mode 4 returns before the subformation check, so tsfnr never changes its result.
        If mode = 4 Then Return actTemp

        Dim isUnit As Boolean = False
        Dim hasNoMove As Boolean = False
        ' A tsfnr of -1 means no subformation, and the level is used unchanged.
        If tsfnr > -1 Then
            Dim tsft As Integer = game.Data.SFObj(tsfnr).Type
            If game.Data.SFTypeObj(tsft).UnitGroup > 0 Then isUnit = True
            If game.Data.SFTypeObj(tsft).FuelForMove > 0 Then isUnit = True
            If Not (game.Data.SFTypeObj(tsft).MoveType = 0 Or game.Data.SFTypeObj(tsft).MoveType = 1 Or game.Data.SFTypeObj(tsft).MoveType = 3 Or game.Data.SFTypeObj(tsft).MoveType = 15) Then
                isUnit = True
            End If
            If game.Data.SFTypeObj(tsft).MoveType = 0 Or game.Data.SFTypeObj(tsft).MoveType = 1 Or game.Data.SFTypeObj(tsft).MoveType = 3 Or game.Data.SFTypeObj(tsft).MoveType = 15 Then
                hasNoMove = True
            End If
        End If

        ' Net effect: the 2-level cut applies exactly when the subformation type's MoveType is not
        ' 0, 1, 3 or 15; for those four types hasNoMove blocks it. Example: Cold Level 9 with
        ' MoveType 2 becomes 7, giving 0.4 percent frostbite instead of 1.1.
        If isUnit And Not hasNoMove Then
            actTemp -= 2
        End If

        If actTemp < 0 Then actTemp = 0
        equiModReadiness = 0
        equiPercentage = 0

        ' Same soldier table as the report; levels below 5 or above 16 leave all three values at
        ' 0.
        If actTemp = 5 Then percFrostbite = 0.1
        If actTemp = 6 Then percFrostbite = 0.2 : equiModReadiness = 5
        If actTemp = 7 Then percFrostbite = 0.4 : equiModReadiness = 10 : equiPercentage = 10
        If actTemp = 8 Then percFrostbite = 0.7 : equiModReadiness = 15 : equiPercentage = 20
        If actTemp = 9 Then percFrostbite = 1.1 : equiModReadiness = 20 : equiPercentage = 30
        If actTemp = 10 Then percFrostbite = 1.6 : equiModReadiness = 25 : equiPercentage = 40
        If actTemp = 11 Then percFrostbite = 2.2 : equiModReadiness = 30 : equiPercentage = 50
        If actTemp = 12 Then percFrostbite = 2.9 : equiModReadiness = 35 : equiPercentage = 60
        If actTemp = 13 Then percFrostbite = 3.7 : equiModReadiness = 40 : equiPercentage = 70
        If actTemp = 14 Then percFrostbite = 4.5 : equiModReadiness = 45 : equiPercentage = 70
        If actTemp = 15 Then percFrostbite = 5.4 : equiModReadiness = 50 : equiPercentage = 70
        If actTemp = 16 Then percFrostbite = 6.4 : equiModReadiness = 55 : equiPercentage = 70
        If mode = 1 Then Return percFrostbite

        If mode = 2 Then Return equiModReadiness
        If mode = 3 Then Return equiPercentage

        If mode = 5 Then Return actTemp

        Return percFrostbite
    End Function

    ''' <summary>
    ''' Sets a starting winter stock for one unit from rows of a library string list, then
    ''' recomputes its preparedness percentage. Each row gives an HQ historical id (or -1 for any),
    ''' a base percentage and a random extra range. A row applies when actualUnitNr belongs to the
    ''' regime whose turn it is, is on the map and is in that HQ's chain, is the HQ itself, or has
    ''' the listed historical id.
    ''' </summary>
    Public Sub DC5_SetInitialWinterCondition_v2(ByVal actualUnitNr As Integer)
        If CInt(game.Data.RuleVar(727)) < 1 Then Return 'no frosbite
        Dim [lib] As String = "VR Weather Library"

        Dim i3 As Integer
        'modifier settings
        'formation
        Dim formationStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 1, 0, 0))
        'free
        Dim freeStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 2, 0, 0))
        'fixed
        Dim fixedStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 3, 0, 0))
        'variable
        Dim variableStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 4, 0, 0))
        Dim ValueVarID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 5, 0, 0))
        Dim fixedMaxBaseVarID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 6, 0, 0))
        Dim fixedMinBaseVarID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 7, 0, 0))
        'multiplication

        Dim multiBonusStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 15, 0, 0))

        'surroundings
        Dim InBuildUpAreaStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 8, 0, 0))
        Dim inHomeLandAreaStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 9, 0, 0))
        'surroundings indexID
        Dim defaultIndex As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 10, 0, 0))
        Dim linearIndexID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 11, 0, 0))
        Dim bottomIndexID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 14, 0, 0))


        Dim depotStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 17, 0, 0))

        Dim libID As Integer = game.Data.FindLibrary("VR Weather Library")

        'City preperation
        Dim HQChainStringID As Integer = CheckStringlistID("vr_logic_lib", 1, 0, 0)
        Dim HQChainStringID0 As Integer = game.HandyFunctionsObj.GetStringListByID(HQChainStringID)
        Dim HQChain As Integer = Val(HQChainStringID0)

        Dim CollectDistanceStringID As Integer = CheckStringlistID("vr_logic_lib", 5, 0, 0)
        Dim CollectDistanceStringID0 As Integer = game.HandyFunctionsObj.GetStringListByID(CollectDistanceStringID)
        Dim MaxDistanceHQ As Integer = Val(CollectDistanceStringID0)

        'Weather&Temp system
        Dim OvercastCol As Integer
        Dim PrecipCol As Integer
        Dim TempCol As Integer
        Dim VersionCol As Integer
        Dim RecentSnowCol As Integer
        Dim initialTemperatureType, initialWeatherType, levelsForTemperatureShift, levelOffset, weatherType, dayType, temperatureType As Integer
        Dim cumulative As Boolean
        Dim initialDayType As Integer, initialTempOffset As Integer, initialPrecipOffset As Integer, cumulativeMax As Integer

        OvercastCol = game.Data.FindLibVar("Snow", [lib])
        PrecipCol = game.Data.FindLibVar("SnowRemain", [lib])
        TempCol = game.Data.FindLibVar("Water", [lib])
        VersionCol = game.Data.FindLibVar("Version", [lib])
        RecentSnowCol = game.Data.FindLibVar("RecentSnow", [lib])
        initialTemperatureType = Val(CheckLibVarGlobal([lib], "initialTemperatureType", 0, 0)) ' initial temp type
        initialWeatherType = Val(CheckLibVarGlobal([lib], "initialWeatherType", 0, 0)) ' initial weather
        levelsForTemperatureShift = Val(CheckLibVarGlobal([lib], "levelsForTemperatureShift", 0, 0)) ' height level reduction setting
        levelOffset = Val(CheckLibVarGlobal([lib], "levelOffset", 0, 0)) ' offset
        temperatureType = Val(CheckLibVarGlobal([lib], "temperatureType", 0, 0)) ' temp type
        weatherType = Val(CheckLibVarGlobal([lib], "weatherType", 0, 0)) ' weather type
        dayType = Val(CheckLibVarGlobal([lib], "dayType", 0, 0)) ' day type
        initialDayType = Val(CheckLibVarGlobal([lib], "initialDayType", 0, 0)) ' initial day type
        initialTempOffset = Val(CheckLibVarGlobal([lib], "temperatureOffset", 0, 0)) ' temperatureOffset
        initialPrecipOffset = Val(CheckLibVarGlobal([lib], "rainOffset", 0, 0)) ' WeatherOffset

        cumulative = False
        If game.Data.FindLibVar("cumulativeFreeze", [lib]) > 0 Then cumulative = True
        cumulativeMax = Val(CheckLibVarGlobal([lib], "cumulativeFreeze", 0, 0)) ' max Cumulative freeze days

        ' Without a cumulativeFreeze setting no stock is assigned at all.
        If cumulative = False Then Return
        Dim newRandom As Random
        ' Seeding from game id, round and turn makes the random extra repeat for the same game,
        ' round and turn. Example: GameID 5, Round 2 and Turn 1 seed 5×3 + 6700 + 1119 = 7834.
        newRandom = New Random(game.Data.GameID * (game.Data.Round + 1) + 6700 + game.Data.Turn * 1119)

        Dim dc1 As Integer : Dim dc2 As Integer : Dim dc3 As Integer
        Dim i As Integer
        'preperation check: winter check 
        Dim stringlistIDPrep As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID([lib], 18, 0, 0))
        Dim stringlistSnowPrep As Integer = Val(game.Data.StringListObj(formationStringID).GetData(0, 0, 2))
        Dim stringlistSnowPrep2 As Integer = Val(game.Data.StringListObj(formationStringID).GetData(0, 1, 2))
        stringlistSnowPrep = Math.Max(stringlistSnowPrep, stringlistSnowPrep2)
        Dim hasWinterPrepRule As Boolean = False
        ' The readiness values are only set when either of the two values read from the formation
        ' string list is positive and the initial temperature type is at least 4; the resource
        ' value needs type 1 or higher.
        If stringlistSnowPrep > 0 And initialTemperatureType >= 4 Then hasWinterPrepRule = True
        Dim hasResourceRule As Boolean = False
        If initialTemperatureType >= 1 Then hasResourceRule = True
        'preperation check: winter check end

        If stringlistIDPrep > 0 And cumulative Then
            ' Runs only when the string list id is above 0. Rows are read from 0 through Length
            ' inclusive, with columns 0, 1 and 2 giving the HQ historical id, the base percentage
            ' and the maximum random percentage.
            For i = 0 To game.Data.StringListObj(stringlistIDPrep).Length
                dc1 = Val(game.Data.StringListObj(stringlistIDPrep).Data(i, 0))
                dc2 = Val(game.Data.StringListObj(stringlistIDPrep).Data(i, 1))
                dc3 = Val(game.Data.StringListObj(stringlistIDPrep).Data(i, 2))
                Dim hqUnit As Integer = game.HandyFunctionsObj.GetUnitByHistorical(dc1)
                ' hisGiven is recreated for each row, so a later matching row overwrites stock set
                ' by an earlier one.
                Dim hisGiven(game.Data.HistoricalUnitCounter) As Boolean
                ' A row whose HQ historical unit has no unit is skipped unless it uses the -1
                ' wildcard.
                If hqUnit > -1 Or dc1 = -1 Then
                    For i3 = 0 To game.Data.UnitCounter
                        ' Regime is compared with Turn, so only units of the regime whose turn it
                        ' is qualify.
                        If game.Data.UnitObj(i3).Regime = game.Data.Turn And game.Data.UnitObj(i3).PreDef = -1 And game.Data.UnitObj(i3).X > -1 And game.Data.UnitObj(i3).Historical > -1 Then
                            If actualUnitNr = i3 And (game.HandyFunctionsObj.IsUnitInHQChain(i3, hqUnit) Or dc1 = -1 Or i3 = hqUnit Or dc1 = game.Data.UnitObj(i3).Historical) Then
                                Dim hisID As Integer = game.Data.UnitObj(i3).Historical
                                If hisGiven(hisID) = False Then
                                    If i3 = 993 Then i3 = i3
                                    Dim stockNeed As Integer = ExecHardcodedDC_VRWeather_WinterStockNeed(i3)
                                    Dim newStockAmount As Integer
                                    hisGiven(hisID) = True
                                    Dim HisID3 As Integer = game.Data.UnitObj(i3).Historical
                                    newStockAmount = 0
                                    ' Stock is need × dc2 percent plus need × a random 0..dc3
                                    ' percent (Next's upper bound is exclusive, hence dc3 + 1),
                                    ' each rounded, then capped at the need. Example: need 1000,
                                    ' dc2 40, dc3 20 and a roll of 15 give 400 + 150 = 550; dc2 90
                                    ' with a roll of 20 would give 1100, capped to 1000.
                                    newStockAmount += Math.Round((stockNeed * dc2) / 100, 0)
                                    newStockAmount += Math.Round((stockNeed * newRandom.Next(0, dc3 + 1)) / 100, 0)
                                    If stockNeed < newStockAmount Then newStockAmount = stockNeed
                                    If newStockAmount < 0 Then newStockAmount = 0
                                    ' The stock must be written before the update call, which
                                    ' reads variable 4501 to derive the percentage in 4502.
                                    game.Data.HistoricalUnitObj(hisID).SetHisVarValue(4501, newStockAmount)

                                    'new percentage
                                    ExecHardcodedDC_VRWeather_WinterPrepUpdateUnit(i3)
                                    'unit rdy
                                    If hasWinterPrepRule Then game.Data.HistoricalUnitObj(HisID3).SetHisVarValue(4503, 9)
                                    If hasWinterPrepRule Then game.Data.HistoricalUnitObj(HisID3).SetHisVarValue(4504, 9)
                                    ' Variable 4505 is also read as apPerRound by the cold
                                    ' functions, which clamp it to 0–100.
                                    If hasResourceRule Then game.Data.HistoricalUnitObj(HisID3).SetHisVarValue(4505, 9)
                                Else
                                    ExecHardcodedDC_VRWeather_WinterPrepUpdateUnit(i3)
                                End If
                            End If
                        End If
                    Next

                End If
            Next
        End If

    End Sub

End Class
