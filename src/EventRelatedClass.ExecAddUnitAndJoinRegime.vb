' Carries out event actions that change game state, each working on the map named by
' game.EditObj.EventMap. ExecAddUnit fills tagged variables into the unit name, clones a template
' unit into a new unit at a hex and fits it out. It then names the unit, links it to the nearest
' HQ, and either fights, captures the hex or leaves the hex alone before firing a follow-up event.
' ExecJoinRegime hands one regime's hexes, locations, units and statistics to another regime, then
' drops production the new owner cannot make. The other routines set a scenario load path, a
' regime's sleep flag, a people production modifier, or pass messages to GenericAddMessage.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Builds a unit from the template whose PreDef equals predef and places it for regime regnr at
    ''' (x, y). A non-empty datastring, after tag substitution, becomes the unit's name.
    ''' </summary>
    Sub ExecAddUnit(ByVal predef As Integer, ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal datastring As String)

        Dim u As Integer
        Dim u2 As Integer
        Dim sf As Integer

        'take tempstring variables from message text parameters, if any (temp strings are used to store product names and such, if a product designed by the player needs to be referred to)
        Dim foundtempstring As Integer = 1
        ' Each pass replaces the first opening tag and the first closing tag, plus the text
        ' between them, with the value. The search then starts again from the start of the string.
        ' Example: "[tempstring]4[/tempstring] Corps" becomes RealTempString(4) followed by "
        ' Corps". If no closing tag follows the opening one, the tag stays in the text and the
        ' loop ends.
        Do While foundtempstring = 1
            foundtempstring = 0
            Dim start As Integer = InStr(datastring, "[tempstring]")
            If start > 0 Then
                Dim finish As Integer = InStr(datastring, "[/tempstring]")
                If finish > start And finish > 0 Then
                    Dim tempstr As String = Mid(datastring, start + Len("[tempstring]"), finish - (start + Len("[tempstring]")))
                    ' Val reads the leading number, so text that is not numeric gives index 0.
                    Dim varnr As Integer = Val(tempstr)
                    Dim value As String = game.Data.RealTempString(varnr)
                    Dim stri As String = Left(datastring, start - 1) & value & Mid(datastring, finish + Len("[/tempstring]"))
                    datastring = stri
                    foundtempstring = 1
                End If
            End If
        Loop

        'take tempvar variables from message text parameters, if any
        foundtempstring = 1
        Do While foundtempstring = 1
            foundtempstring = 0
            Dim start As Integer = InStr(datastring, "[tempvar]")
            If start > 0 Then
                Dim finish As Integer = InStr(datastring, "[/tempvar]")
                If finish > start And finish > 0 Then
                    Dim tempstr As String = Mid(datastring, start + Len("[tempvar]"), finish - (start + Len("[tempvar]")))
                    Dim varnr As Integer = Val(tempstr)
                    ' Str puts a leading space before positive numbers, and Trim removes it. For
                    ' example, TempVar(5)=12 gives "12", not " 12".
                    Dim value As String = Trim(Str(game.Data.TempVar(varnr)))
                    Dim stri As String = Left(datastring, start - 1) & value & Mid(datastring, finish + Len("[/tempvar]"))
                    datastring = stri
                    foundtempstring = 1
                End If
            End If
        Loop

        'take gamevar variables from message text parameters, if any
        foundtempstring = 1
        Do While foundtempstring = 1
            foundtempstring = 0
            Dim start As Integer = InStr(datastring, "[gamevar]")
            If start > 0 Then
                Dim finish As Integer = InStr(datastring, "[/gamevar]")
                If finish > start And finish > 0 Then
                    Dim tempstr As String = Mid(datastring, start + Len("[gamevar]"), finish - (start + Len("[gamevar]")))
                    Dim varnr As Integer = Val(tempstr)
                    ' Game slots are formatted the same way as tempvar values, so
                    ' "[gamevar]3[/gamevar]" becomes the trimmed text of GameSlot(3).
                    Dim value As String = Trim(Str(game.Data.GameSlot(varnr)))
                    Dim stri As String = Left(datastring, start - 1) & value & Mid(datastring, finish + Len("[/gamevar]"))
                    datastring = stri
                    foundtempstring = 1
                End If
            End If
        Loop


        'take regimevar variables from message text parameters, if any
        foundtempstring = 1
        Do While foundtempstring = 1
            foundtempstring = 0
        Dim start2 As Integer = InStr(datastring, "[regimevar]")
        If start2 > 0 Then
            Dim finish2 As Integer = InStr(datastring, "[/regimevar]")
            If finish2 > start2 And finish2 > 0 Then
                Dim tempstr As String = Mid(datastring, start2 + Len("[regimevar]"), finish2 - (start2 + Len("[regimevar]")))
                ' The tag body must be "regime,slot". For example, "[regimevar]2,7[/regimevar]"
                ' becomes RegimeObj(2).RegimeSlot(7). Without a comma nothing is replaced, the tag
                ' stays, and the loop stops.
                Dim pos2 As Integer = InStr(tempstr, ",")
                If pos2 > 0 Then
                    Dim t As String = Left(tempstr, pos2 - 1)
                    Dim varnr As Integer = Val(t)
                    t = Mid(tempstr, pos2 + 1)
                    Dim varnr2 As Integer = Val(t)
                    t = Trim(Str(game.Data.RegimeObj(varnr).RegimeSlot(varnr2)))
                    Dim stri As String = Left(datastring, start2 - 1) & t & Mid(datastring, finish2 + Len("[/regimevar]"))
                    datastring = stri
                    foundtempstring = 1
                End If
            End If
        End If
        Loop

        ' The first unit whose PreDef matches serves as the template. If none matches, the method
        ' exits and no unit is created.
        Dim typenr As Integer = -1
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = predef Then
                typenr = u
                Exit For
            End If
        Next u
        If typenr = -1 Then Exit Sub

        ' AddUnit returns the new unit's index, and CopyUnit then fills it from the template. ZOC
        ' and recon are set around the hex for regnr only.
        Dim tempunit As Integer = game.Data.AddUnit(x, y, game.EditObj.EventMap)
        game.HandyFunctionsObj.CopyUnit(tempunit, typenr, True)
        game.HandyFunctionsObj.SetOnlyZOCAround(x, y, game.EditObj.EventMap, regnr, tempunit)
        game.HandyFunctionsObj.SetOnlyReconAround(x, y, game.EditObj.EventMap, regnr, tempunit)

        ' When rule variable 343 is 1, a copied HQ gets a new historical unit, and an officer is
        ' recruited into it.
        If game.Data.RuleVar(343) = 1 And game.Data.UnitObj(tempunit).IsHQ = True Then
            game.Data.AddHistoricalUnit()
            game.Data.UnitObj(tempunit).Historical = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = regnr
            ' TempVar and RealTempString 0 to 999 are saved before RecruitOfficer and restored
            ' after it, so the event's temporary values are the same afterwards.
            For u2 = 0 To 999
                functiontemp(u2) = game.Data.TempVar(u2)
                functiontemps(u2) = game.Data.RealTempString(u2)
            Next
            game.ProcessingObj.RecruitOfficer(regnr, False, game.Data.HistoricalUnitCounter, -1)
            For u2 = 0 To 999
                game.Data.TempVar(u2) = functiontemp(u2)
                game.Data.RealTempString(u2) = functiontemps(u2)
            Next
        End If

        ' With an empty datastring the template's copied name is kept, and it may be replaced by
        ' the numbering below.
        If Len(datastring) > 0 Then game.Data.UnitObj(tempunit).Name = datastring
        game.Data.UnitObj(tempunit).Regime = regnr
        game.Data.UnitObj(tempunit).TempOwner = regnr
        ' PreDef -1 marks this as a placed unit rather than a template. The HQ search below only
        ' accepts units with PreDef -1.
        game.Data.UnitObj(tempunit).PreDef = -1
        game.Data.UnitObj(tempunit).SODefendPercent = 50
        game.Data.UnitObj(tempunit).SOSupReqPercent = 100
        game.Data.UnitObj(tempunit).SOInterceptRdnStop = 100
        game.Data.UnitObj(tempunit).SOReplacementPercent = 100
        game.Data.UnitObj(tempunit).SupplyConsume = 100

        ' A non-HQ unit's supply is set to exactly its need. An HQ keeps the supply copied from
        ' its template and gets the need added on top.
        If game.Data.UnitObj(tempunit).IsHQ = False Then
            game.Data.UnitObj(tempunit).Supply = game.HandyFunctionsObj.UnitSupplyNeed(tempunit, False, True)
        Else
            game.Data.UnitObj(tempunit).Supply += game.HandyFunctionsObj.UnitSupplyNeed(tempunit, False, True)
        End If

        game.Data.UnitObj(tempunit).X = x
        game.Data.UnitObj(tempunit).Y = y

        ' Each pass sets every subformation's entrenchment to the hex's minimum for its unit
        ' group. It then applies any free upgrade the subformation qualifies for. Because an
        ' upgraded type can have its own UpgradeToo, passes repeat until a full pass makes no
        ' upgrade.
        Dim repeat As Integer = 1
        Do While repeat = 1
            repeat = 0
            For u2 = 0 To game.Data.UnitObj(tempunit).SFCount
                sf = game.Data.UnitObj(tempunit).SFList(u2)
                game.Data.SFObj(sf).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(tempunit).X, game.Data.UnitObj(tempunit).Y, game.EditObj.EventMap, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UnitGroup)
                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UpgradeToo > -1 Then
                    'check for free upgrades
                    If game.HandyFunctionsObj.CanUpgrade(sf, tempunit, True) Then
                        repeat = 1
                        game.Data.SFObj(sf).Type = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UpgradeToo
                    End If
                End If
            Next u2
        Loop

        ' StartPower is measured after the upgrades, so it reflects the final subformation types.
        game.Data.UnitObj(tempunit).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(tempunit, True, True)

        ' A name of 0 or 1 characters is replaced by an ordinal name from the regime's counter.
        ' The counter goes up before use, so the first unit is "1st".
        If Len(game.Data.UnitObj(tempunit).Name) < 2 Then
            Dim regnr3 As Integer
            Dim newnames As String = ""
            regnr3 = regnr
            If game.Data.UnitObj(tempunit).IsHQ = False Then
                game.Data.RegimeObj(regnr3).UnitNumber += 1
                newnames = Trim(Str(game.Data.RegimeObj(regnr3).UnitNumber))
                ' Gives the ordinal suffix. For example, 21 gives "21st", but 11, 12 and 13 give
                ' "th" because their value Mod 100 is excluded, and 112 gives "112th".
                If (game.Data.RegimeObj(regnr3).UnitNumber + 10) Mod 10 = 1 And (game.Data.RegimeObj(regnr3).UnitNumber + 100) Mod 100 <> 11 Then
                    newnames += "st"
                ElseIf (game.Data.RegimeObj(regnr3).UnitNumber + 10) Mod 10 = 2 And (game.Data.RegimeObj(regnr3).UnitNumber + 100) Mod 100 <> 12 Then
                    newnames += "nd"
                ElseIf (game.Data.RegimeObj(regnr3).UnitNumber + 10) Mod 10 = 3 And (game.Data.RegimeObj(regnr3).UnitNumber + 100) Mod 100 <> 13 Then
                    newnames += "rd"
                Else
                    newnames += "th"
                End If
                ' The regime's unit label follows the ordinal, for example "3rd " plus UnitName.
                newnames &= " " & game.Data.RegimeObj(regnr3).UnitName
                game.Data.UnitObj(tempunit).Name = newnames
            Else
                ' HQs use their own counter and HQName, so units and HQs are numbered separately.
                game.Data.RegimeObj(regnr3).HQNumber += 1
                newnames = Trim(Str(game.Data.RegimeObj(regnr3).HQNumber))
                If (game.Data.RegimeObj(regnr3).HQNumber + 10) Mod 10 = 1 And (game.Data.RegimeObj(regnr3).HQNumber + 100) Mod 100 <> 11 Then
                    newnames += "st"
                ElseIf (game.Data.RegimeObj(regnr3).HQNumber + 10) Mod 10 = 2 And (game.Data.RegimeObj(regnr3).HQNumber + 100) Mod 100 <> 12 Then
                    newnames += "nd"
                ElseIf (game.Data.RegimeObj(regnr3).HQNumber + 10) Mod 10 = 3 And (game.Data.RegimeObj(regnr3).HQNumber + 100) Mod 100 <> 13 Then
                    newnames += "rd"
                Else
                    newnames += "th"
                End If
                newnames &= " " & game.Data.RegimeObj(regnr3).HQName
                game.Data.UnitObj(tempunit).Name = newnames
            End If
        End If

        ' A pending historical unit in EditObj overrides the Historical link set above. It also
        ' raises that historical unit's StartSize and takes its name only when no datastring name
        ' was given.
        If game.EditObj.TempHisUnit > -1 Then
            If Len(datastring) < 1 Then game.Data.UnitObj(tempunit).Name = game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).Name
            game.Data.UnitObj(tempunit).Historical = game.EditObj.TempHisUnit
            game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).StartSize += 1
            game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).TempRegime = game.Data.UnitObj(tempunit).Regime
        End If

        ' Finds the closest placed HQ of regime regnr other than the new unit. Because the test is
        ' strictly less than, the lower index wins a tie.
        Dim nearestdistance As Integer = 9999
        Dim nearesthq As Integer = -1
        Dim dist As Integer
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).IsHQ = True And u <> tempunit Then
                dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, x, y, game.EditObj.EventMap, 9999)
                If dist < nearestdistance Then
                    nearestdistance = dist
                    nearesthq = u
                End If
            End If
        Next
        ' The HQ was filtered by Regime = regnr, so copying its regime keeps the unit in regnr.
        If nearesthq > -1 Then
            game.Data.UnitObj(tempunit).HQ = nearesthq
            game.Data.UnitObj(tempunit).Regime = game.Data.UnitObj(nearesthq).Regime
        End If

        ' Despite its name, this flag is true only when the hex's owner has relation value 2 with
        ' regnr. Enemy units in the hex are not checked here.
        Dim visibleenemies As Boolean = False
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime > -1 Then
            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime) = 2 Then
                visibleenemies = True
            End If
        End If

        ' There are three outcomes. An own hex, or one owned by a relation-2 regime, is left
        ' unchanged. Otherwise, visible enemy units in the hex start a battle. If there are none,
        ' the hex is captured.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Or visibleenemies = True Then
        ElseIf game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, game.EditObj.EventMap, regnr, True, False, False) = True Then
            'visible enemies and not own territory? battle to the death
            game.TempCombat = New CombatClass(game, False)
            ' The battle is set up at the new unit's hex, with the new unit as the only attacking
            ' unit in the list.
            Dim co As Coordinate = New Coordinate
            co.x = x
            co.y = y
            game.EditObj.TempUnitList = New UnitList
            game.EditObj.TempUnitList.add(tempunit, -1, -1, -1)
            game.TempCombat.Init(co, 1, game.EditObj.TempUnitList, 31, False, False, False)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
            ' TargetX and TargetY are reset after the battle.
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
        Else
            'capture hex
            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = False Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr
            game.EditObj.HisDefBattleReport = Nothing
            ' StepNr goes up before the history entry is written, so the "Unit appears" record
            ' gets a new step.
            game.Data.StepNr += 1
            If game.Data.Product = 6 Then
                game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, 998, "Unit appears", -1, -1, False, "", "", -1)
            Else
                game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit appears", -1, -1, False, "", "", -1)
            End If
        End If

        'execute NewUnit trigger
        If game.Data.RuleVar(843) > 0 Then
            ' A positive rule variable 843 names the event that runs after any unit is added. All
            ' other arguments are zero.
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If

    End Sub

    ''' <summary>
    ''' Only stores the resolved scenario path in LoadGame and does no loading. A missing file shows
    ''' a message box and leaves LoadGame unchanged.
    ''' </summary>
    Sub ExecLoad(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)

        Dim path As String = "scenarios\" & datastring
        ' The base folder is chosen by priority: first ScenarioDir, then ModScenarioDir, then
        ' "scenarios". A directory string of one character or less counts as unset.
        If game.Data.ScenarioDir.Length > 1 Then
            path = game.Data.ScenarioDir & "\" & datastring
        Else
            If game.ModScenarioDir.Length > 1 Then
                path = game.ModScenarioDir & "\" & datastring
            End If
        End If
        ' Existence is checked relative to AppPath, but the stored path does not include AppPath.
        If System.IO.File.Exists(game.AppPath & path) = False Then
            MsgBox("Load Exec specified file that does not exist: " & path)
            Exit Sub
        End If

        game.Data.LoadGame = path

    End Sub

    Sub ExecSetSleep(ByVal regnr As Integer, ByVal sleepset As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Only the value 1 puts the regime to sleep; any other value wakes it.
        If sleepset = 1 Then
            game.Data.RegimeObj(regnr).Sleep = True
        Else
            game.Data.RegimeObj(regnr).Sleep = False
        End If
    End Sub

    ''' <summary>
    ''' Gives regime regnr's territory to toregnr. If unitstoo is 1, units switch sides. If it is
    ''' below 1, units are removed and production is wiped. Any larger value leaves units with regnr
    ''' and keeps production. A toregnr of -1 makes the hexes unowned.
    ''' </summary>
    Sub ExecJoinRegime(ByVal regnr As Integer, ByVal toregnr As Integer, ByVal unitstoo As Integer, ByVal data4 As Integer, ByVal datastring As String)

        Dim u As Integer
        Dim x As Integer
        Dim y As Integer
        Dim lo As Integer
        Dim pr As Integer
        Dim repeat As Integer

        'lose all locations
        If unitstoo < 1 Then
            ' Every production slot is cleared. For a location type with AutoProd, slot 0 gets the
            ' automatic item at 100 percent again on each pass, so it survives the clearing of the
            ' later slots.
            For lo = 0 To game.Data.LocCounter
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(lo).X, game.Data.LocObj(lo).Y).Regime = regnr Then
                    For repeat = 0 To 3
                        game.Data.LocObj(lo).Production(repeat) = -1
                        game.Data.LocObj(lo).ProdPercent(repeat) = 0
                        game.Data.LocObj(lo).ProdPointRemainder(repeat) = 0
                        If game.Data.LocTypeObj(game.Data.LocObj(lo).Type).AutoProd > -1 Then
                            game.Data.LocObj(lo).ProdPercent(0) = 100
                            game.Data.LocObj(lo).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(lo).Type).AutoProd
                        End If
                    Next repeat
                End If
            Next lo
        End If

        'switch control of regions
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Regimes are compared before reassignment, so each of regnr's hexes is visited
                ' once and handed over.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = toregnr
                    Dim loc As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                    ' Locations lose their HQ link only when units are not transferred, because in
                    ' that case the old HQs are about to be removed.
                    If loc > -1 And unitstoo < 1 Then
                        For pr = 0 To 3
                            game.Data.LocObj(loc).ProdPercent(pr) = 0
                            game.Data.LocObj(loc).ProdPointRemainder(pr) = 0
                            game.Data.LocObj(loc).ProdPercent(pr) = 0
                            game.Data.LocObj(loc).Production(pr) = -1
                        Next pr
                        game.Data.LocObj(loc).HQ = -1
                    End If
                    If toregnr > -1 Then
                        ' The receiving regime gets full recon of every gained hex. MaxRecon is
                        ' also raised when it is currently that regime's turn.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(toregnr) = 999
                        If game.Data.Turn = toregnr And toregnr <> -1 Then
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).MaxRecon = 999
                        End If
                    End If
                End If
            Next y
        Next x

        'move units
        For u = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(u).Regime = regnr Then
                If unitstoo = 1 Then
                    game.Data.UnitObj(u).Regime = toregnr
                    ' Transferred units lose their AI plan and goal, which belonged to the old
                    ' regime.
                    game.Data.UnitObj(u).AIPlanRef = Nothing
                    game.Data.UnitObj(u).AIUnitGoal = 0
                ElseIf unitstoo < 1 Then
                    If game.EditObj.UnitSelected = u Then game.EditObj.UnitSelected = -1
                    game.Data.RemoveUnit(u, game, False)
                End If
            End If
        Next

        'easy losses move
        For u = 0 To game.Data.SFTypeCounter
            For pr = 0 To game.Data.Round
                If regnr > -1 And toregnr > -1 Then
                    game.Data.RegimeObj(toregnr).SLoss(u, pr) += game.Data.RegimeObj(regnr).SLoss(u, pr)
                    game.Data.RegimeObj(toregnr).SKills(u, pr) += game.Data.RegimeObj(regnr).SKills(u, pr)
                    game.Data.RegimeObj(toregnr).SPresent(u, pr) += game.Data.RegimeObj(regnr).SPresent(u, pr)
                End If
            Next pr
        Next u

        'move item production stats
        If toregnr > -1 Then
            ' Item production history is merged the same way, but only when there is a receiving
            ' regime.
            For u = 0 To game.Data.ItemTypeCounter
                For pr = 0 To game.Data.Round
                    game.Data.RegimeObj(toregnr).SProd(u, pr) += game.Data.RegimeObj(regnr).SProd(u, pr)
                Next pr
            Next u
        End If

        'disable HQs/prod change if now needed
        For lo = 0 To game.Data.LocCounter
            ' For every location owned by toregnr on map 0, any production slot CanProduceItem
            ' rejects for toregnr is cleared. This includes production carried over when unitstoo
            ' is 1.
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(lo).X, game.Data.LocObj(lo).Y).Regime = toregnr Then
                For repeat = 0 To 3
                    If game.Data.LocObj(lo).Production(repeat) > -1 Then
                        If game.HandyFunctionsObj.CanProduceItem(lo, toregnr, game.Data.LocObj(lo).Production(repeat), -1, False, True).result = False Then
                            game.Data.LocObj(lo).ProdPercent(repeat) = 0
                            game.Data.LocObj(lo).ProdPointRemainder(repeat) = 0
                            game.Data.LocObj(lo).ProdPercent(repeat) = 0
                            game.Data.LocObj(lo).Production(repeat) = -1
                        End If
                    End If
                Next repeat
            End If
        Next lo


    End Sub

    Sub ExecChangeProdMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' The / operator divides as floating point, so a newpercent of 150 gives a modifier of
        ' 1.5.
        game.Data.PeopleObj(pplnr).ProdMod(pplgroup) = newpercent / 100
    End Sub

    Sub ExecMessage2(regnr1 As Integer, regnr2 As Integer, overwritescndesc As Integer, eventpicnr As Integer, datastring As String)
        ' Passes all arguments to GenericAddMessage with the final flag False.
        GenericAddMessage(regnr1, regnr2, overwritescndesc, eventpicnr, datastring, False)
    End Sub

    Sub ExecSetDynamicMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal texty As String, ByVal eventpicnr As Integer, ByVal datastring As String)

        ' Here the text argument texty is sent as the message, datastring is not used, 0 is passed
        ' in the third position and the final flag is True.
        GenericAddMessage(regnr1, regnr2, 0, eventpicnr, texty, True)

    End Sub

End Class
