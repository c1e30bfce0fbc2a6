' Carries out event actions on units and on the message window. The unit actions walk each unit's
' SFList into SFObj and SFTypeObj, filter subformations by move type, people, unit group or type,
' and change their Ap, OffMod or DefMod; -1 for unr means every unit whose PreDef is -1. Another
' action copies a predefined unit's troops into a unit. The message actions expand bracket tags in
' datastring into values read from game.Data, then write the text, style, name, group and hide
' flags to fields on game.EditObj. Because Execmessagestyle replaces MessageNote while
' ExecAddNoteToMes appends to it, an appended note only survives if it is added after the style
' call.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Adds moddy to the Ap of matching subformations, either in one unit or, when unr is -1, in
    ''' every unit whose PreDef is -1. A subformation matches when movetype is -1 or equals the
    ''' MoveType of its own SFObj or of its SFTypeObj, and when sftypegroup is -1 or equals its
    ''' type's UnitGroup.
    ''' </summary>
    Public Sub ExecUnitApModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal movetype As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)

        Dim sfcounter As Integer
        Dim sfslot As Integer

        If unr = -1 Then

            ' The loop runs to UnitCounter inclusive, so UnitCounter is treated as the last valid
            ' index rather than a count; unr is reused as the counter and no longer holds -1
            ' afterwards.
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    'Changes in actual units
                    For sfcounter = 0 To game.Data.UnitObj(unr).SFCount
                        ' SFCount is likewise used as an inclusive bound, the index of the last
                        ' entry in SFList, and each entry is an index into SFObj.
                        sfslot = game.Data.UnitObj(unr).SFList(sfcounter)
                        If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).MoveType = movetype Or movetype = -1 Or game.Data.SFObj(sfslot).MoveType = movetype Then
                            If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                ' Example: Ap 5 with moddy -8 gives -3, which the next step raises
                                ' to 0; a positive moddy has no upper cap here.
                                game.Data.SFObj(sfslot).Ap = game.Data.SFObj(sfslot).Ap + moddy
                                If 0 > game.Data.SFObj(sfslot).Ap Then
                                    game.Data.SFObj(sfslot).Ap = 0
                                End If
                                ' apReserve is lowered to the Ap of each changed subformation that
                                ' is below it, so after the loop it is at most the smallest
                                ' modified Ap; with Ap 0 from the example above, an apReserve of
                                ' 10 becomes 0. It is never raised here.
                                If game.Data.UnitObj(unr).apReserve > game.Data.SFObj(sfslot).Ap Then game.Data.UnitObj(unr).apReserve = game.Data.SFObj(sfslot).Ap
                            End If
                        End If
                    Next sfcounter
                End If
            Next unr

        Else

            ' Other negative values and indexes past UnitCounter do nothing; only -1 selects every
            ' unit.
            If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

            For sfcounter = 0 To game.Data.UnitObj(unr).SFCount
                sfslot = game.Data.UnitObj(unr).SFList(sfcounter)
                ' Same filter, clamping and apReserve cap as the all-units branch, applied to this
                ' unit's subformations only.
                If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).MoveType = movetype Or movetype = -1 Or game.Data.SFObj(sfslot).MoveType = movetype Then
                    If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                        game.Data.SFObj(sfslot).Ap = game.Data.SFObj(sfslot).Ap + moddy
                        If 0 > game.Data.SFObj(sfslot).Ap Then
                            game.Data.SFObj(sfslot).Ap = 0
                        End If
                        If game.Data.UnitObj(unr).apReserve > game.Data.SFObj(sfslot).Ap Then game.Data.UnitObj(unr).apReserve = game.Data.SFObj(sfslot).Ap
                    End If
                End If
            Next sfcounter

        End If

    End Sub

    ''' <summary>
    ''' Copies the subformations of a predefined unit into unit unr, one subformation at a time.
    ''' </summary>
    Public Sub ExecUnitGiveTroops(ByVal unr As Integer, ByVal predef As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'First check size, if too small quit.
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        ' From here on predef holds the GetPreDef result, which is used directly as the UnitObj
        ' index whose SFList is read.
        predef = game.HandyFunctionsObj.GetPreDef(predef)
        Dim sfcounter As Integer
        Dim sfslot As Integer

        For sfcounter = 0 To game.Data.UnitObj(predef).SFCount
            sfslot = game.Data.UnitObj(predef).SFList(sfcounter)


            ' Each subformation is tested on its own with CanAddTroops against its type, People
            ' and MoveType, so a refused one is skipped while the others are still added.
            If game.HandyFunctionsObj.CanAddTroops(unr, game.Data.SFObj(sfslot).Type, game.Data.SFObj(sfslot).People, game.Data.SFObj(sfslot).MoveType) = True Then
                ' Type, People, Qty, Xp, Rdn and Mor come from the source subformation; the
                ' remaining arguments are fixed literals.
                game.HandyFunctionsObj.AddTroops3(unr, game.Data.SFObj(sfslot).Type, _
                game.Data.SFObj(sfslot).People, _
                game.Data.SFObj(sfslot).Qty, _
                game.Data.SFObj(sfslot).Xp, _
                game.Data.SFObj(sfslot).Rdn, _
                0, game.Data.SFObj(sfslot).Mor, -1, 0, 0, 0, -1, 0, 100)
            End If
        Next sfcounter


    End Sub

    ''' <summary>
    ''' Adds moddy to OffMod of matching subformations in unit unr, or in every unit with PreDef -1
    ''' when unr is -1. ppl must equal People, with -1 for any. sftypegroup is overloaded: 9001
    ''' selects any type with ArtRange above 0, a value of 100 or more selects the single type
    ''' sftypegroup minus 100 in any group, and other values are matched against UnitGroup, with -1
    ''' for any.
    ''' </summary>
    Public Sub ExecUnitOffensiveBonus(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        'Ok for sut we will use individual unit offense bonus for specific units

        Dim killarty As Boolean = False

        Dim sfcounter As Integer
        Dim sfslot As Integer

        Dim unitType As Integer = -1
        ' This test must come before the 100-or-more test: 9001 is reset to -1 here, otherwise it
        ' would be read as type 8901.
        If sftypegroup = 9001 Then
            unitType = -1
            sftypegroup = -1
            killarty = True
        End If
        If sftypegroup >= 100 Then
            ' Example: sftypegroup 105 targets SFObj entries whose Type is 5, and setting
            ' sftypegroup to -1 disables the group filter.
            unitType = sftypegroup - 100
            sftypegroup = -1
        End If
        If unr = -1 Then

            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    'Changes in actual units
                    For sfcounter = 0 To game.Data.UnitObj(unr).SFCount
                        sfslot = game.Data.UnitObj(unr).SFList(sfcounter)
                        ' ppl -1 lets every People value through; any other value must equal the
                        ' subformation's People exactly.
                        If game.Data.SFObj(sfslot).People = ppl Or ppl = -1 Then
                            If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                If game.Data.SFObj(sfslot).Type = unitType Or unitType = -1 Then
                                    ' When killarty is False every type passes; when True only
                                    ' types whose ArtRange is above 0 are changed.
                                    If killarty = False Or game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).ArtRange > 0 Then
                                        game.Data.SFObj(sfslot).OffMod = game.Data.SFObj(sfslot).OffMod + moddy
                                        ' A moddy of 0 does not leave OffMod as is: it resets it
                                        ' to 0, clearing bonuses from earlier calls. Example:
                                        ' OffMod 15 with moddy 0 gives 0, while OffMod 15 with
                                        ' moddy -5 gives 10.
                                        If moddy = 0 Then
                                            game.Data.SFObj(sfslot).OffMod = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next sfcounter
                End If
            Next unr

        Else

            ' Apart from -1, an out-of-range unr leaves every subformation untouched.
            If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

            For sfcounter = 0 To game.Data.UnitObj(unr).SFCount
                sfslot = game.Data.UnitObj(unr).SFList(sfcounter)
                If game.Data.SFObj(sfslot).People = ppl Or ppl = -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                        If game.Data.SFObj(sfslot).Type = unitType Or unitType = -1 Then
                            If killarty = False Or game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).ArtRange > 0 Then
                                game.Data.SFObj(sfslot).OffMod = game.Data.SFObj(sfslot).OffMod + moddy
                                If moddy = 0 Then
                                    game.Data.SFObj(sfslot).OffMod = 0
                                End If
                            End If
                        End If
                    End If
                End If
            Next sfcounter

        End If


    End Sub

    ''' <summary>
    ''' Same scheme as ExecUnitOffensiveBonus applied to DefMod, but without the 9001 artillery
    ''' case: a value of 9001 falls under the rule below and is taken as type 8901.
    ''' </summary>
    Public Sub ExecUnitDefensiveBonus(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)

        Dim sfcounter As Integer
        Dim sfslot As Integer

        Dim unitType As Integer = -1
        If sftypegroup >= 100 Then
            unitType = sftypegroup - 100
            sftypegroup = -1
        End If
        If unr = -1 Then
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    'Changes in actual units
                    For sfcounter = 0 To game.Data.UnitObj(unr).SFCount
                        sfslot = game.Data.UnitObj(unr).SFList(sfcounter)
                        If game.Data.SFObj(sfslot).People = ppl Or ppl = -1 Then
                            If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                If game.Data.SFObj(sfslot).Type = unitType Or unitType = -1 Then
                                    game.Data.SFObj(sfslot).DefMod = game.Data.SFObj(sfslot).DefMod + moddy
                                    ' moddy 0 resets DefMod to 0 for each matching subformation
                                    ' instead of leaving it unchanged.
                                    If moddy = 0 Then
                                        game.Data.SFObj(sfslot).DefMod = 0
                                    End If
                                End If
                            End If
                        End If
                    Next sfcounter
                End If
            Next unr

        Else

            If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

            For sfcounter = 0 To game.Data.UnitObj(unr).SFCount
                sfslot = game.Data.UnitObj(unr).SFList(sfcounter)
                If game.Data.SFObj(sfslot).People = ppl Or ppl = -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                        If game.Data.SFObj(sfslot).Type = unitType Or unitType = -1 Then
                            game.Data.SFObj(sfslot).DefMod = game.Data.SFObj(sfslot).DefMod + moddy
                            If moddy = 0 Then
                                game.Data.SFObj(sfslot).DefMod = 0
                            End If
                        End If
                    End If
                End If
            Next sfcounter

        End If


    End Sub

    ''' <summary>
    ''' Marks one unit as temporarily selectable. Unlike the modifier actions, unr -1 does not mean
    ''' all units and simply returns at the bounds check; nothing here sets the flag back to False.
    ''' </summary>
    Public Sub ExecUnitSelectable(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)

        'First check size, if too small quit.
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub

        game.Data.UnitObj(unr).TempUnitSelectable = True


    End Sub

    ''' <summary>
    ''' Expands the tags in datastring, then stores the text in MessageNote and style in
    ''' MessageStyle. Each replacement uses the first opening tag and the first closing tag of its
    ''' kind, and each loop repeats until a pass replaces nothing. Every well-formed occurrence is
    ''' therefore expanded, and text inserted by one tag is itself scanned for tags afterwards.
    ''' </summary>
    Public Sub Execmessagestyle(ByVal style As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        'deprecated: now [MESSAGESTYLE]style[/MESSAGESTYLE]
        'Display a specific style of window
        'We need the note to be 1 line long to fit, and to keep the size of the window consistent
        'the note will be in [MESSAGENOTE][/MESSAGENOTE]

        'Right now we just want to pop up a general style msg window
        Dim tempstring As String
        Dim temp2 As Integer
        Dim tempstring2 As String
        Dim temp, temp2int As Integer
        Dim temp3, temp4 As Integer
        Dim tempString3 As String

        'Okay, let's get it started
        Dim rerun As Integer = 1
        ' tempstring tags are fully expanded first, so a RealTempString entry that contains
        ' tempvar, gamevar or other tags has those expanded by the later loops.
        Do While rerun = 1
            rerun = 0
            temp = InStr(datastring, "[tempstring]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/tempstring]")
                ' If the first closing tag does not come after the first opening tag, nothing is
                ' replaced and rerun stays 0, so the loop ends and any remaining tags of this kind
                ' stay in the text as written.
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[tempstring]"), temp2 - (temp + Len("[tempstring]")))
                    ' Val reads the leading number and gives 0 for text with no number, so such a
                    ' tag reads entry 0.
                    temp2int = Val(tempstring)
                    tempstring2 = game.Data.RealTempString(temp2int)
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/tempstring]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
        Loop

        'Okay, let's get it started
        rerun = 1
        Do While rerun = 1
            rerun = 0
            temp = InStr(datastring, "[tempvar]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/tempvar]")
                If temp2 > temp And temp2 > 0 Then
                    ' Example: for Hi [tempvar]3[/tempvar]!, temp is 4 and temp2 is 14, so Mid
                    ' starts at 4+9=13 with length 14-13=1 and yields 3. The new text is Left up
                    ' to position 3, the value, then Mid from 14+10=24, which is the !.
                    tempstring = Mid(datastring, temp + Len("[tempvar]"), temp2 - (temp + Len("[tempvar]")))
                    temp2int = Val(tempstring)
                    ' Str puts a leading space before non-negative numbers, which Trim removes: a
                    ' TempVar of 42 is inserted as 42, and -7 as -7.
                    tempstring2 = Trim(Str(game.Data.TempVar(temp2int)))
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/tempvar]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
        Loop
        'This lets one insert data from a [GAMEVAR=][/GAMEVAR] into the string
        '[gamevar]2[/gamevar]
        'Okay, let's get it started
        rerun = 1
        ' This loop handles seven tag kinds in one pass, replacing at most the first occurrence of
        ' each; rerun is set if any of them was replaced, so the pass repeats until none was.
        Do While rerun = 1
            rerun = 0
            temp = InStr(datastring, "[gamevar]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/gamevar]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[gamevar]"), temp2 - (temp + Len("[gamevar]")))
                    temp2int = Val(tempstring)
                    tempstring2 = Trim(Str(game.Data.GameSlot(temp2int)))
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/gamevar]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If

            ' regimename, unitname, hisname and commander take the number inside the tag directly
            ' as the RegimeObj or UnitObj index.
            temp = InStr(datastring, "[regimename]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/regimename]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[regimename]"), temp2 - (temp + Len("[regimename]")))
                    temp2int = Val(tempstring)
                    tempstring2 = game.Data.RegimeObj(temp2int).Name
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/regimename]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
            'This lets one insert data from a [UNITNAME=][/UNITNAME] into the string
            'Okay, let's get it started
            temp = InStr(datastring, "[unitname]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/unitname]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[unitname]"), temp2 - (temp + Len("[unitname]")))
                    temp2int = Val(tempstring)
                    tempstring2 = game.Data.UnitObj(temp2int).Name
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/unitname]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
            'Okay, let's get it started
            temp = InStr(datastring, "[hisname]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/hisname]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[hisname]"), temp2 - (temp + Len("[hisname]")))
                    temp2int = Val(tempstring)
                    ' Historical above -1 links the unit to a HistoricalUnitObj entry, whose Name
                    ' is used; otherwise the unit's own Name is used.
                    If game.Data.UnitObj(temp2int).Historical > -1 Then
                        temp2int = game.Data.UnitObj(temp2int).Historical
                        tempstring2 = game.Data.HistoricalUnitObj(temp2int).Name
                    Else
                        tempstring2 = game.Data.UnitObj(temp2int).Name
                    End If
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/hisname]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
            'Okay, let's get it started
            temp = InStr(datastring, "[commander]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/commander]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[commander]"), temp2 - (temp + Len("[commander]")))
                    temp2int = Val(tempstring)

                    ' For a historical unit the commander's name is used. Otherwise the unit's own
                    ' Name is used instead, and a negative unit index gives "Commander".
                    If temp2int > -1 Then
                        If game.Data.UnitObj(temp2int).Historical > -1 Then
                            temp2int = game.Data.UnitObj(temp2int).Historical
                            tempstring2 = game.Data.HistoricalUnitObj(temp2int).CommanderName
                        Else
                            tempstring2 = game.Data.UnitObj(temp2int).Name
                        End If
                    Else
                        tempstring2 = "Commander"
                    End If

                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/commander]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If


            'Okay, let's get it started
            temp = InStr(datastring, "[regimevar]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/regimevar]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[regimevar]"), temp2 - (temp + Len("[regimevar]")))
                    'tempstring will be "slot,slot"
                    temp3 = InStr(tempstring, ",")

                    ' Without a comma nothing is replaced and this tag does not set rerun, so it
                    ' stays in the text; the outer loop still ends once no other tag changes.
                    ' Example: [regimevar]2,5[/regimevar] finds the comma at position 2, reads
                    ' regime 2 and slot 5, and inserts that RegimeSlot value as trimmed text.
                    If temp3 > 0 Then
                        tempstring2 = Left(tempstring, temp3 - 1)
                        temp2int = Val(tempstring2)
                        tempstring2 = Mid(tempstring, temp3 + 1)
                        temp4 = Val(tempstring2)

                        tempstring2 = Trim(Str(game.Data.RegimeObj(temp2int).RegimeSlot(temp4)))
                        tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/regimevar]"))
                        datastring = tempString3
                        rerun = 1
                    End If
                End If
            End If

            'Insert hexname
            'Okay, let's get it started
            temp = InStr(datastring, "[hexname]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/hexname]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[hexname]"), temp2 - (temp + Len("[hexname]")))
                    'tempstring will be "slot,slot"
                    temp3 = InStr(tempstring, ",")

                    If temp3 > 0 Then
                        tempstring2 = Left(tempstring, temp3 - 1)
                        temp2int = Val(tempstring2)
                        tempstring2 = Mid(tempstring, temp3 + 1)
                        temp4 = Val(tempstring2)

                        ' Example: [hexname]12,7[/hexname] splits at the comma in position 3 into
                        ' 12 and 7, which are passed to GetHexName together with EditObj.EventMap.
                        tempstring2 = game.HandyFunctionsObj.GetHexName(temp2int, temp4, game.EditObj.EventMap, False)
                        tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/hexname]"))
                        datastring = tempString3
                        rerun = 1
                    End If
                End If
            End If

        Loop

        ' Style and note are written only after every tag is expanded, and this overwrites any
        ' MessageNote built earlier, including text appended by ExecAddNoteToMes.
        game.EditObj.MessageStyle = style

        game.EditObj.MessageNote = datastring

    End Sub


    ''' <summary>
    ''' The exact value CLEAR empties MessageNote; any other value is appended with no separator, so
    ''' noteAdd has to include a leading space if one is wanted.
    ''' </summary>
    Public Sub ExecAddNoteToMes(ByVal noteAdd As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Adds note to end of message note

        If noteAdd = "CLEAR" Then
            'black out message note
            game.EditObj.MessageNote = ""
        Else
            game.EditObj.MessageNote = game.EditObj.MessageNote & noteAdd

        End If

    End Sub

    ''' <summary>
    ''' Stores name and group and resets both hide flags on every call, so flags from a previous
    ''' message never carry over; only the value 1 turns a flag on, while 0, 2 or -1 all leave it
    ''' False.
    ''' </summary>
    Public Sub ExecSetMessageNameAndGroup(ByVal name As String, ByVal groupy As Integer, ByVal hideTab As Integer, ByVal hideStart As Integer, ByVal datastring As String)

        'Sets the name of the message and what group it belongs to

        game.EditObj.MessageName = name
        game.EditObj.MessageGroup = groupy

        'Set hide to false
        game.EditObj.MessageHideFromTab = False
        game.EditObj.MessageHideFromStart = False
        'to true if necessary
        If hideTab = 1 Then
            game.EditObj.MessageHideFromTab = True
        End If
        If hideStart = 1 Then
            game.EditObj.MessageHideFromStart = True
        End If

    End Sub


    ''' <summary>
    ''' Uses the same tag replacement as Execmessagestyle. It stores the result in MessageNote2 and
    ''' leaves MessageStyle unchanged.
    ''' </summary>
    Public Sub Execmessagenote2(ByVal style As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        'Deprecated: now using [MESSAGENOTE][/MESSAGENOTE]
        'We need the note to be 1 line long to fit, and to keep the size of the window consistent
        'the note will be in [MESSAGENOTE][/MESSAGENOTE]

        Dim tempstring As String
        Dim temp2 As Integer
        Dim tempstring2 As String
        Dim temp, temp2int As Integer
        Dim temp3, temp4 As Integer
        Dim tempString3 As String

        'Okay, let's get it started
        Dim rerun As Integer = 1
        ' The tag loops below repeat those of Execmessagestyle step for step, so a change to tag
        ' handling has to be made in both methods to keep MessageNote and MessageNote2 expanded
        ' alike.
        Do While rerun = 1
            rerun = 0
            temp = InStr(datastring, "[tempstring]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/tempstring]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[tempstring]"), temp2 - (temp + Len("[tempstring]")))
                    temp2int = Val(tempstring)
                    tempstring2 = game.Data.RealTempString(temp2int)
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/tempstring]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
        Loop

        'Okay, let's get it started
        rerun = 1
        Do While rerun = 1
            rerun = 0
            temp = InStr(datastring, "[tempvar]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/tempvar]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[tempvar]"), temp2 - (temp + Len("[tempvar]")))
                    temp2int = Val(tempstring)
                    tempstring2 = Trim(Str(game.Data.TempVar(temp2int)))
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/tempvar]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
        Loop
        'This lets one insert data from a [GAMEVAR=][/GAMEVAR] into the string
        '[gamevar]2[/gamevar]
        'Okay, let's get it started
        rerun = 1
        ' As in Execmessagestyle, each of the seven tags in this loop is replaced at most once per
        ' pass, and the pass repeats while any replacement happened.
        Do While rerun = 1

            rerun = 0
            temp = InStr(datastring, "[gamevar]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/gamevar]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[gamevar]"), temp2 - (temp + Len("[gamevar]")))
                    temp2int = Val(tempstring)
                    tempstring2 = Trim(Str(game.Data.GameSlot(temp2int)))
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/gamevar]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If


            temp = InStr(datastring, "[regimename]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/regimename]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[regimename]"), temp2 - (temp + Len("[regimename]")))
                    temp2int = Val(tempstring)
                    tempstring2 = game.Data.RegimeObj(temp2int).Name
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/regimename]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
            'This lets one insert data from a [UNITNAME=][/UNITNAME] into the string
            'Okay, let's get it started
            temp = InStr(datastring, "[unitname]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/unitname]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[unitname]"), temp2 - (temp + Len("[unitname]")))
                    temp2int = Val(tempstring)
                    tempstring2 = game.Data.UnitObj(temp2int).Name
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/unitname]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If
            'Okay, let's get it started
            temp = InStr(datastring, "[hisname]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/hisname]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[hisname]"), temp2 - (temp + Len("[hisname]")))
                    temp2int = Val(tempstring)
                    If game.Data.UnitObj(temp2int).Historical > -1 Then
                        temp2int = game.Data.UnitObj(temp2int).Historical
                        tempstring2 = game.Data.HistoricalUnitObj(temp2int).Name
                    Else
                        tempstring2 = game.Data.UnitObj(temp2int).Name
                    End If
                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/hisname]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If

            'Okay, let's get it started
            temp = InStr(datastring, "[commander]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/commander]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[commander]"), temp2 - (temp + Len("[commander]")))
                    temp2int = Val(tempstring)
                    ' As in Execmessagestyle, a negative unit index gives the literal "Commander"
                    ' instead of indexing UnitObj.
                    If temp2int > -1 Then
                        If game.Data.UnitObj(temp2int).Historical > -1 Then
                            temp2int = game.Data.UnitObj(temp2int).Historical
                            tempstring2 = game.Data.HistoricalUnitObj(temp2int).CommanderName
                        Else
                            tempstring2 = game.Data.UnitObj(temp2int).Name
                        End If
                    Else
                        tempstring2 = "Commander"
                    End If

                    tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/commander]"))
                    datastring = tempString3
                    rerun = 1
                End If
            End If

            'Okay, let's get it started
            temp = InStr(datastring, "[regimevar]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/regimevar]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[regimevar]"), temp2 - (temp + Len("[regimevar]")))
                    'tempstring will be "slot,slot"
                    temp3 = InStr(tempstring, ",")

                    ' A regimevar or hexname tag without a comma is left in the text, as in
                    ' Execmessagestyle.
                    If temp3 > 0 Then
                        tempstring2 = Left(tempstring, temp3 - 1)
                        temp2int = Val(tempstring2)
                        tempstring2 = Mid(tempstring, temp3 + 1)
                        temp4 = Val(tempstring2)

                        tempstring2 = Trim(Str(game.Data.RegimeObj(temp2int).RegimeSlot(temp4)))
                        tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/regimevar]"))
                        datastring = tempString3
                        rerun = 1
                    End If
                End If
            End If

            'Insert hexname
            'Okay, let's get it started
            temp = InStr(datastring, "[hexname]")
            If temp > 0 Then
                temp2 = InStr(datastring, "[/hexname]")
                If temp2 > temp And temp2 > 0 Then
                    tempstring = Mid(datastring, temp + Len("[hexname]"), temp2 - (temp + Len("[hexname]")))
                    'tempstring will be "slot,slot"
                    temp3 = InStr(tempstring, ",")

                    If temp3 > 0 Then
                        tempstring2 = Left(tempstring, temp3 - 1)
                        temp2int = Val(tempstring2)
                        tempstring2 = Mid(tempstring, temp3 + 1)
                        temp4 = Val(tempstring2)

                        tempstring2 = game.HandyFunctionsObj.GetHexName(temp2int, temp4, game.EditObj.EventMap, False)
                        tempString3 = Left(datastring, temp - 1) + tempstring2 + Mid(datastring, temp2 + Len("[/hexname]"))
                        datastring = tempString3
                        rerun = 1
                    End If
                End If
            End If

        Loop


        ' MessageNote is not written here, so a note set by Execmessagestyle or ExecAddNoteToMes
        ' stays alongside this second note.
        game.EditObj.MessageNote2 = datastring


    End Sub

End Class
