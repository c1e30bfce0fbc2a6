' Event-action handlers that write their results straight into the shared game data or editor
' state. Most take four integers and a string, and several ignore some of these. Map-wide handlers
' walk every hex of the map chosen by game.EditObj.EventMap, while the unit modifiers walk one
' unit's SF list, filter it by people and unit group, and clamp the changed stat. Several handlers
' expand bracketed placeholders in the string argument by repeatedly splicing in TempVar,
' RealTempString, GameSlot or RegimeSlot values before storing the text. Historical-unit handlers
' first turn IDs into array indices through GetHistoricalUnitByID or GetAreaByID and then write
' through those indices.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Spreads one area's codes one ring outward. Each hex with a positive code offers Int(code /
    ''' divider) to its six neighbours, and a neighbour takes the offer only if it is larger than
    ''' what it already holds. Example: a hex with code 10 and divider 2 raises any neighbour below
    ''' 5 to 5. A divider of zero or less leaves the map untouched.
    ''' </summary>
    Sub ExecAreaSpreadOut(ByVal area As Integer, ByVal divider As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c, d, xx As Integer
        Dim x, y As Integer
        Dim hex(,) As Integer
        Dim hval As Coordinate
        Dim changed As Boolean
        ' The bounds are inclusive, matching the loops that run 0 To MapWidth and 0 To MapHeight.
        ReDim hex(game.Data.MapObj(game.EditObj.EventMap).MapWidth, game.Data.MapObj(game.EditObj.EventMap).MapHeight)
        changed = True
        If divider > 0 Then
            ' The current codes are copied first, so hexes that receive nothing keep their value
            ' and codes can only rise.
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    hex(x, y) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area)
                Next
            Next
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                    ' Sources are read from the live map, not the copy, so a value raised in this
                    ' pass does not spread again in the same call.
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area) > 0 Then
                        d = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area)
                        For c = 1 To 6
                            hval = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, c)
                            If hval.onmap = True Then
                                ' Int rounds down, so d = 7 with divider 3 gives 2.
                                xx = Int(d / divider)
                                ' A hex reached from two sources keeps the larger offer. With
                                ' divider 2, sources of 9 and 4 offer 4 and 2, and 4 is kept.
                                If xx > hex(hval.x, hval.y) Then
                                    hex(hval.x, hval.y) = xx
                                    changed = True
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            ' Writes the copy back only after every hex has been read, so the result is
            ' independent of scan order.
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area) = hex(x, y)

                Next
            Next

        End If

    End Sub
    ''' <summary>
    ''' Stores on the location type the landscape type and sprite it switches to when destroyed. The
    ''' values live on the type object, not on any hex.
    ''' </summary>
    Sub ExecLocDestruct(ByVal loctyp As Integer, ByVal lt As Integer, ByVal sp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim LocMap(,) As Integer
        ReDim LocMap(game.Data.MapObj(game.EditObj.EventMap).MapWidth, game.Data.MapObj(game.EditObj.EventMap).MapHeight)
        game.Data.LocTypeObj(loctyp).OnDestructLT = lt
        game.Data.LocTypeObj(loctyp).OnDestructSpriteNr = sp
    End Sub
    ''' <summary>
    ''' Sets the point cost of research res for people group ppg, or for all slots 0 to 99 when ppg
    ''' is -1. Any other value outside 0..99 matches no slot and changes nothing.
    ''' </summary>
    Sub ExecSetResearchCost(ByVal res As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c As Integer
        For c = 0 To 99
            If c = ppg Or ppg = -1 Then
                game.Data.ResearchObj(res).PointCost(c) = v
            End If
        Next


    End Sub
    ''' <summary>
    ''' Sets item type itm's flag for people group ppg, or for all slots 0 to 99 when ppg is -1. A v
    ''' of 1 sets the flag True and any other value sets it False.
    ''' </summary>
    Sub ExecSetItemPeopleGroup(ByVal itm As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c As Integer
        For c = 0 To 99
            If ppg = -1 Or ppg = c Then
                If v = 1 Then


                    game.Data.ItemTypeObj(itm).PeopleGroup(c) = True
                Else
                    game.Data.ItemTypeObj(itm).PeopleGroup(c) = False
                End If
            End If
        Next


    End Sub
    ''' <summary>
    ''' Appends clones of card fromy until ActionCardCounter reaches too, then sets card too's title
    ''' from datastring. Example: with the counter at 5 and too = 7, clones land in slots 6 and 7.
    ''' If too is already at or below the counter, no card is added and only the existing card too
    ''' is retitled.
    ''' </summary>
    Sub ExecCopyActionCard(ByVal fromy As Integer, ByVal too As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        While game.Data.ActionCardCounter < too
            game.Data.AddActionCard()
            ' The new slot is the one AddActionCard just made at ActionCardCounter. The loop ends
            ' only because that call raises the counter.
            game.Data.ActionCardObj(game.Data.ActionCardCounter) = game.Data.ActionCardObj(fromy).Clone()
        End While

        Dim c As Integer = 1
        Dim e, f, g As String
        Dim e1, e2, e3, e4 As Integer
        ' Replaces the first "[tempvar]N[/tempvar]" with TempVar(N) and rescans, until no complete
        ' pair remains. Example: "Gain [tempvar]3[/tempvar] pts" with TempVar(3) = 12 becomes
        ' "Gain 12 pts".
        While c = 1
            c = 0
            e1 = InStr(datastring, "[tempvar]", CompareMethod.Binary)
            If e1 > 0 Then
                e2 = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                ' When the closing tag is missing or appears first, the loop stops and the text is
                ' kept as it is.
                If e2 > e1 And e2 > 0 Then
                    ' Takes the text strictly between the tags. Val turns non-numeric text into 0,
                    ' so TempVar(0) is used.
                    f = Mid$(datastring, e1 + Len("[tempvar]"), e2 - (e1 + Len("[tempvar]")))
                    e3 = Val(f)
                    ' Str$ adds a leading space to non-negative numbers, and Trim removes it.
                    g = Trim(Str$(game.Data.TempVar(e3)))
                    e = Left$(datastring, e1 - 1) & g & Mid$(datastring, e2 + Len("[/tempvar]"))
                    datastring = e
                    c = 1
                End If
            End If
        End While

        game.Data.ActionCardObj(too).Title = datastring
    End Sub


    ''' <summary>
    ''' Sets the card's two temp vars. It replaces the event picture only when ev is 0 or more, so
    ''' -1 keeps the current one. It then expands tempvar placeholders the same way the copy handler
    ''' does and stores the result as the card's Text.
    ''' </summary>
    Sub ExecSetActionCard(ByVal nr As Integer, ByVal tv0 As Integer, ByVal tv1 As Integer, ByVal ev As Integer, ByVal datastring As String)

        game.Data.ActionCardObj(nr).TempVar0 = tv0
        game.Data.ActionCardObj(nr).TempVar1 = tv1
        If ev > -1 Then
            game.Data.ActionCardObj(nr).EventPicNr = ev

        End If

        Dim c As Integer = 1
        Dim e, f, g As String
        Dim e1, e2, e3, e4 As Integer
        While c = 1
            c = 0
            e1 = InStr(datastring, "[tempvar]", CompareMethod.Binary)
            If e1 > 0 Then
                e2 = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                If e2 > e1 And e2 > 0 Then
                    f = Mid$(datastring, e1 + Len("[tempvar]"), e2 - (e1 + Len("[tempvar]")))
                    e3 = Val(f)
                    g = Trim(Str$(game.Data.TempVar(e3)))
                    e = Left$(datastring, e1 - 1) & g & Mid$(datastring, e2 + Len("[/tempvar]"))
                    datastring = e
                    c = 1
                End If
            End If
        End While

        game.Data.ActionCardObj(nr).Text = datastring
    End Sub
    ''' <summary>
    ''' Registers, in regime order, the HQ sprite file of each regime whose HQSpriteNr is above -1
    ''' as an event picture. Regimes without one are skipped, so picture numbers do not match regime
    ''' indices.
    ''' </summary>
    Sub ExecFlagsAsEventPics(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c As Integer
        For c = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(c).HQSpriteNr > -1 Then
                game.Data.AddEventPic(game.Data.RegimeObj(c).HQSpriteFileName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges regime reg's reconnaissance into the regime whose turn it is (game.Data.Turn) on
    ''' every hex of the event map. The current regime takes the higher recon points and gets full
    ''' recon where reg owns the hex or its top unit. It then inherits reg's remembered last-seen
    ''' landscape, sprite and owner where it lacks its own.
    ''' </summary>
    Sub ExecGetReconFrom(ByVal reg As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c, ch, x, y As Integer
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Keeps the higher of the two regimes' recon points.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(reg) > game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn) Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(reg)
                End If
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = reg Then
                    ' Hexes owned by reg are given the fixed 999 points and a Recon of 1 for the
                    ' current regime.
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn) = 999
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(game.Data.Turn) = 1
                End If
                ' A UnitCounter of -1 means the hex is empty. Only the first unit in the list
                ' decides whether the hex counts as reg's.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter > -1 Then
                    If game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(0)).Regime = reg Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn) = 999
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(game.Data.Turn) = 1
                    End If

                End If
                ' Set after the boosts above, so MaxRecon holds the merged value.
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).MaxRecon = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(game.Data.Turn)

                ' The current regime sees nothing here but reg does, so it takes reg's Recon flag
                ' and its last-seen data.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(game.Data.Turn) = 0 And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(reg) = 1 Then

                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastSpr(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastSpr(reg)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastReg(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastReg(reg)

                Else
                    ' Even when reg has no live recon, its memory is copied if the current regime
                    ' has never recorded a landscape here (LastLT -1) and reg has. Reg's Recon
                    ' value is copied along with it.
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(game.Data.Turn) = 0 _
                        And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(game.Data.Turn) = -1 And game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(reg) > -1 Then

                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Recon(reg)
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastLT(reg)
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastSpr(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastSpr(reg)
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastReg(game.Data.Turn) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LastReg(reg)

                    End If

                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' For every unit not marked predefined (PreDef -1), each SF whose People matches dat1 (any
    ''' when dat1 is -1) gains dat2 experience. The result is then raised to at least dat3 and
    ''' capped at dat4. The cap is applied last, so it wins when dat3 &gt; dat4. Example: Xp 40,
    ''' dat2 10, dat3 0, dat4 45 gives 45.
    ''' </summary>
    Sub ExecAddExperience(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim u, v, ch As Integer
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 Then
                For v = 0 To game.Data.UnitObj(u).SFCount
                    ch = game.Data.UnitObj(u).SFList(v)
                    If game.Data.SFObj(ch).People = dat1 Or dat1 = -1 Then
                        game.Data.SFObj(ch).Xp += dat2
                        If dat3 > game.Data.SFObj(ch).Xp Then
                            game.Data.SFObj(ch).Xp = dat3
                        End If
                        If game.Data.SFObj(ch).Xp > dat4 Then
                            game.Data.SFObj(ch).Xp = dat4
                        End If
                    End If

                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Upgrades each SF of every non-predefined unit along its type's UpgradeToo chain for as long
    ''' as CanUpgrade allows. A chain A to B to C ends on C in one call. The loop stops only when
    ''' CanUpgrade returns False.
    ''' </summary>
    Sub ExecMaxResearch(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim u, v, ch As Integer
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 Then
                For v = 0 To game.Data.UnitObj(u).SFCount

                    While game.HandyFunctionsObj.CanUpgrade(game.Data.UnitObj(u).SFList(v), u, True)
                        game.Data.SFObj(game.Data.UnitObj(u).SFList(v)).Type = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(u).SFList(v)).Type).UpgradeToo
                    End While
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Hex (dat1, dat2) on the event map is given card dat3 as its CardUponConquest.
    ''' </summary>
    Sub ExecHexActionCard(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).CardUponConquest = dat3


    End Sub

    ''' <summary>
    ''' Only the first AI power layer (index 0) of regime reg is written, at cell (x, y).
    ''' </summary>
    Sub ExecChangeAIPower(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal pow As Integer, ByVal datastring As String)
        game.Data.RegimeObj(reg).AIPower(0).Value(x, y) = pow

    End Sub
    ''' <summary>
    ''' Only stores the file name in TempEventWav and plays nothing itself.
    ''' </summary>
    Sub ExecPlayEventWav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.EditObj.TempEventWav = datastring

    End Sub
    ''' <summary>
    ''' dat1 becomes the campaign room bitmap, and the other arguments are unused.
    ''' </summary>
    Sub ExecChangeCampaignRoomBackground(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.EditObj.CampaignRoomBitmap = dat1

    End Sub

    Sub ExecsetCampaignRoomtitle(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        game.EditObj.CampaignRoomTitle = datastring
    End Sub
    ''' <summary>
    ''' A dat2 of 1 switches the regime to AI with production bonus dat3. Any other value switches
    ''' AI off and resets the bonus to 0.
    ''' </summary>
    Sub ExecChangeAI(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)

        If dat2 = 1 Then
            game.Data.RegimeObj(dat1).AI = True
            game.Data.RegimeObj(dat1).ProdBonus = dat3
        Else
            game.Data.RegimeObj(dat1).AI = False
            game.Data.RegimeObj(dat1).ProdBonus = 0
        End If
    End Sub
    ''' <summary>
    ''' The file is looked up in the "sound/" folder under AppPath. With intro sound on it plays
    ''' now. Otherwise the path is only kept in LastSong.
    ''' </summary>
    Sub ExecPlayEventbackgroundWav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        If game.EditObj.IntroSoundOn = True Then
            SoundMod.PlayEventBackground(game.AppPath & "sound/" & datastring, game.EditObj)
        Else

            SoundMod.LastSong = game.AppPath & "sound/" & datastring
        End If
    End Sub

    ''' <summary>
    ''' Same as the previous handler, but dat1 is a string path taken relative to AppPath itself,
    ''' with no "sound/" prefix added.
    ''' </summary>
    Sub ExecPlayEventbackgroundWav2(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        If game.EditObj.IntroSoundOn = True Then
            SoundMod.PlayEventBackground(game.AppPath & dat1, game.EditObj)
        Else

            SoundMod.LastSong = game.AppPath & dat1
        End If
    End Sub



    ''' <summary>
    ''' Resolves the historical unit and the two area IDs to indices and stores them as temporary
    ''' defend and attack targets. Any stance outside 1..3 falls back to 2.
    ''' </summary>
    Sub ExecHistoricalMove(ByVal his As Integer, ByVal def As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        Dim hy As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)

        game.Data.HistoricalUnitObj(hy).TempDefend = game.HandyFunctionsObj.GetAreaByID(def)
        game.Data.HistoricalUnitObj(hy).TempAttack = game.HandyFunctionsObj.GetAreaByID(att)
        If stance < 1 Or stance > 3 Then
            stance = 2
        End If
        game.Data.HistoricalUnitObj(hy).TempStance = stance

    End Sub

    ''' <summary>
    ''' Sets the historical unit's MaxPresent to maxy after resolving its ID.
    ''' </summary>
    Sub ExecHistoricalMaxRecruit(ByVal his As Integer, ByVal maxy As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)

        Dim hy As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)

        game.Data.HistoricalUnitObj(hy).MaxPresent = maxy

    End Sub
    ''' <summary>
    ''' Only the card's picture index changes, and nothing is checked.
    ''' </summary>
    Sub ExecReplaceActionCardEventPic(ByVal cardnr As Integer, ByVal eventpicnr As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        game.Data.ActionCardObj(cardnr).EventPicNr = eventpicnr


    End Sub

    Sub ExecDeleteActionCard(ByVal cardnr As Integer, ByVal maxy As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)

        game.Data.RemoveActionCard(cardnr, False)

    End Sub

    ''' <summary>
    ''' Sets the historical unit's Type to maxy after resolving its ID.
    ''' </summary>
    Sub ExecHistoricalUnitType(ByVal his As Integer, ByVal maxy As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        Dim hy As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        game.Data.HistoricalUnitObj(hy).Type = maxy
    End Sub


    ''' <summary>
    ''' Copies the AI group of historical unit his2's units onto every unit of historical unit his.
    ''' If several units belong to his2, the last one in unit order decides the group.
    ''' </summary>
    Sub ExecHistoricalToGroup(ByVal his As Integer, ByVal his2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim gr As Integer
        Dim hy As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        Dim hy2 As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his2)

        Dim u As Integer
        If hy > -1 And hy2 > -1 Then
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).Historical = hy2 Then
                    gr = game.Data.UnitObj(u).AIGroup
                End If
            Next
        End If
        ' gr starts at 0. An unresolved ID (-1), no matching unit, or a group of 0 therefore
        ' leaves every unit unchanged.
        If gr > 0 Then
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).Historical = hy Then
                    game.Data.UnitObj(u).AIGroup = gr
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Sets game.EditObj.TempHisUnit for a later add-unit action. A his below 1 clears it to -1. A
    ''' cop of 1 clones the historical unit and names the clone from the expanded datastring. Any
    ''' other cop just points at the existing unit.
    ''' </summary>
    Sub ExecHistoricalUnitForAddUnit(ByVal his As Integer, ByVal cop As Integer, ByVal nr As Integer, ByVal val4 As Integer, ByVal datastring As String)

        If his < 1 Then
            game.EditObj.TempHisUnit = -1
        Else

            Dim c, d As Integer
            Dim hy As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)

            Dim cc As Integer = 1
            Dim bb, cb, db, dbb As String
            Dim b1, b2, b3, b5 As Integer
            ' Expands "[tempstring]N[/tempstring]" tags with RealTempString(N) until none remain.
            While cc = 1
                cc = 0
                b1 = InStr(datastring, "[tempstring]", CompareMethod.Binary)
                If b1 > 0 Then
                    b2 = InStr(datastring, "[/tempstring]", CompareMethod.Binary)
                    If b2 > b1 And b2 > 0 Then
                        cb = Mid$(datastring, b1 + Len("[tempstring]"), b2 - (b1 + Len("[tempstring]")))
                        b5 = Val(cb)
                        db = game.Data.RealTempString(b5)
                        bb = Left$(datastring, b1 - 1) & db & Mid$(datastring, b2 + Len("[/tempstring]"))
                        datastring = bb
                        cc = 1
                    End If
                End If
            End While

            ' Runs after the tempstring pass, so tempvar tags carried in by a temp string are
            ' expanded as well.
            cc = 1
            While cc = 1
                cc = 0
                b1 = InStr(datastring, "[tempvar]", CompareMethod.Binary)
                If b1 > 0 Then
                    b2 = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                    If b2 > b1 And b2 > 0 Then
                        cb = Mid$(datastring, b1 + Len("[tempvar]"), b2 - (b1 + Len("[tempvar]")))
                        b5 = Val(cb)
                        db = Trim(Str$(game.Data.TempVar(b5)))
                        bb = Left$(datastring, b1 - 1) & db & Mid$(datastring, b2 + Len("[/tempvar]"))
                        datastring = bb
                        cc = 1
                    End If
                End If
            End While
            ' Expands "[gamevar]N[/gamevar]" tags with GameSlot(N) until none remain.
            cc = 1
            While cc = 1
                cc = 0
                b1 = InStr(datastring, "[gamevar]", CompareMethod.Binary)
                If b1 > 0 Then
                    b2 = InStr(datastring, "[/gamevar]", CompareMethod.Binary)
                    If b2 > b1 And b2 > 0 Then
                        cb = Mid$(datastring, b1 + Len("[gamevar]"), b2 - (b1 + Len("[gamevar]")))
                        b5 = Val(cb)
                        db = Trim(Str$(game.Data.GameSlot(b5)))
                        bb = Left$(datastring, b1 - 1) & db & Mid$(datastring, b2 + Len("[/gamevar]"))
                        datastring = bb
                        cc = 1
                    End If
                End If
            End While
            ' Handles one "[regimevar]R,S[/regimevar]" tag, replacing it with RegimeSlot(S) of
            ' regime R.
            b1 = InStr(datastring, "[regimevar]", CompareMethod.Binary)
            If b1 > 0 Then
                b2 = InStr(datastring, "[/regimevar]", CompareMethod.Binary)
                If b2 > b1 And b2 > 0 Then
                    cb = Mid$(datastring, b1 + Len("[regimevar]"), b2 - (b1 + Len("[regimevar]")))
                    ' Without a comma the tag stays in the text unchanged.
                    b3 = InStr(cb, ",", CompareMethod.Binary)
                    If b3 > 0 Then


                        db = Left$(cb, b3 - 1)
                        b5 = Val(db)
                        db = Mid$(cb, b3 + 1)
                        Dim b4 As Integer = Val(db)
                        db = Trim(Str$(game.Data.RegimeObj(b5).RegimeSlot(b4)))
                        bb = Left$(datastring, b1 - 1) & db & Mid$(datastring, b2 + Len("[/regimevar]"))
                        datastring = bb
                        cc = 1


                    End If
                End If
            End If


            If cop = 1 Then
                game.Data.AddHistoricalUnit()
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter) = game.Data.HistoricalUnitObj(hy).Clone

                ' The first comma splits datastring into the unit's name (left) and its counter
                ' string (right).
                c = InStr(datastring, ",", CompareMethod.Binary)
                If c > 0 Then
                    If nr > 0 Then
                        bb = Trim(Str$(nr))
                        ' Units digit 1, 2 or 3 gives st, nd or rd, except 11, 12 and 13, which
                        ' take th. Example: 22 gives 22nd, 112 gives 112th, 101 gives 101st.
                        If (nr + 10) Mod 10 = 1 And (nr + 100) Mod 100 <> 11 Then
                            bb = bb & "st"
                        ElseIf (nr + 10) Mod 10 = 2 And (nr + 100) Mod 100 <> 12 Then
                            bb = bb & "nd"
                        ElseIf (nr + 10) Mod 10 = 3 And (nr + 100) Mod 100 <> 13 Then
                            bb = bb & "rd"
                        Else
                            bb = bb & "th"
                        End If

                        ' Example: "Infantry Division,ID" with nr 3 gives the name "3rd Infantry
                        ' Division" and the counter string "3ID".
                        bb = bb & " " & Left$(datastring, c - 1)
                        cb = Trim(Str$(nr)) & Mid$(datastring, c + 1)
                    Else
                        bb = Left$(datastring, c - 1)
                        cb = Mid$(datastring, c + 1)
                    End If
                Else
                    ' With no comma, the name is the ordinal plus the whole text and the counter
                    ' string is just the number. When nr is 0 or less, both are the whole text.
                    If nr > 0 Then
                        bb = Trim(Str$(nr))
                        If (nr + 10) Mod 10 = 1 And (nr + 100) Mod 100 <> 11 Then
                            bb = bb & "st"
                        ElseIf (nr + 10) Mod 10 = 2 And (nr + 100) Mod 100 <> 12 Then
                            bb = bb & "nd"
                        ElseIf (nr + 10) Mod 10 = 3 And (nr + 100) Mod 100 <> 13 Then
                            bb = bb & "rd"
                        Else
                            bb = bb & "th"
                        End If


                        bb = bb & " " & datastring
                        cb = Trim(Str$(nr))
                    Else
                        bb = datastring
                        cb = datastring
                    End If
                End If
                ' Points the pending add-unit at the new clone, which sits at
                ' HistoricalUnitCounter.
                game.EditObj.TempHisUnit = (game.Data.HistoricalUnitCounter)
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name = bb
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).CounterString = cb
                ' A val4 above 0 overrides the Counter. Otherwise the clone keeps the source's
                ' value.
                If val4 > 0 Then
                    game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Counter = val4
                End If
            Else
                game.EditObj.TempHisUnit = (hy)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Moves unit unr to the front of its hex's unit list and shifts the units before it back one
    ''' place. Example: [4, 7, 9] with unr 9 becomes [9, 4, 7]. Units off the map (X or Y of -1) or
    ''' carried on board another (OnBoard above -1) are left alone.
    ''' </summary>
    Sub ExecUnitOnTop(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        'is alleen voor map().. [0] niet voor campaignmaps, helaas.
        Dim c, b, d As Integer
        Dim x, y As Integer
        x = game.Data.UnitObj(unr).X
        y = game.Data.UnitObj(unr).Y
        If x = -1 Then Exit Sub
        If y = -1 Then Exit Sub
        If game.Data.UnitObj(unr).OnBoard > -1 Then Exit Sub
        For c = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter

            d = game.Data.MapObj(0).HexObj(x, y).UnitList(c)
            If d = unr Then
                ' Shifting from the unit's own slot downward overwrites that slot first, so no
                ' other entry is lost.
                For b = c To 1 Step -1
                    game.Data.MapObj(0).HexObj(x, y).UnitList(b) = game.Data.MapObj(0).HexObj(x, y).UnitList(b - 1)

                Next
                game.Data.MapObj(0).HexObj(x, y).UnitList(0) = unr
                Exit Sub
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds moddy to the readiness of unit unr's SFs that match people ppl and SF type unit group
    ''' sftypegroup, where -1 in either acts as a wildcard. The result is clamped to 0..100. An
    ''' index outside the unit range does nothing.
    ''' </summary>
    Sub ExecUnitRdnModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)

        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub

        End If
        Dim c, d As Integer
        For c = 0 To game.Data.UnitObj(unr).SFCount
            d = game.Data.UnitObj(unr).SFList(c)
            If game.Data.SFObj(d).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(d).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(d).Rdn += moddy
                    If 0 > game.Data.SFObj(d).Rdn Then

                        game.Data.SFObj(d).Rdn = 0
                    End If
                    If game.Data.SFObj(d).Rdn > 100 Then

                        game.Data.SFObj(d).Rdn = 100


                    End If

                End If


            End If
        Next
    End Sub

    ''' <summary>
    ''' Same filters and clamping as the readiness modifier, applied to morale.
    ''' </summary>
    Sub ExecUnitMorModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)

        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub

        End If
        Dim c, d As Integer
        For c = 0 To game.Data.UnitObj(unr).SFCount
            d = game.Data.UnitObj(unr).SFList(c)
            If game.Data.SFObj(d).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(d).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(d).Mor += moddy


                    If 0 > game.Data.SFObj(d).Mor Then

                        game.Data.SFObj(d).Mor = 0
                    End If
                    If game.Data.SFObj(d).Mor > 100 Then

                        game.Data.SFObj(d).Mor = 100
                    End If

                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Changes morale by moddy percent of its current value. The product goes through integer e, so
    ''' it is rounded to the nearest whole number, with halves going to the even one. Example: Mor
    ''' 50 with moddy -30 gives -15 and ends at 35. Mor 45 with moddy 10 gives 4.5, which becomes 4.
    ''' </summary>
    Sub ExecUnitMorModifierPercentual(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)

        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub

        End If
        Dim c, d, e As Integer
        For c = 0 To game.Data.UnitObj(unr).SFCount
            d = game.Data.UnitObj(unr).SFList(c)
            If game.Data.SFObj(d).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(d).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    e = game.Data.SFObj(d).Mor * moddy / 100
                    game.Data.SFObj(d).Mor += e

                    If 0 > game.Data.SFObj(d).Mor Then

                        game.Data.SFObj(d).Mor = 0
                    End If
                    If game.Data.SFObj(d).Mor > 100 Then

                        game.Data.SFObj(d).Mor = 100
                    End If
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Same filters as the other modifiers, applied to experience. Experience is clamped between 0
    ''' and the cap held in RuleVar(81) rather than 100.
    ''' </summary>
    Sub ExecUnitXpModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)

        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub

        End If
        Dim c, d As Integer
        For c = 0 To game.Data.UnitObj(unr).SFCount
            d = game.Data.UnitObj(unr).SFList(c)
            If game.Data.SFObj(d).People = ppl Or ppl = -1 Then
                If game.Data.SFTypeObj(game.Data.SFObj(d).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(d).Xp += moddy

                    If 0 > game.Data.SFObj(d).Xp Then

                        game.Data.SFObj(d).Xp = 0
                    End If
                    If game.Data.SFObj(d).Xp > game.Data.RuleVar(81) Then

                        game.Data.SFObj(d).Xp = game.Data.RuleVar(81)
                    End If
                End If

            End If
        Next
    End Sub

End Class
