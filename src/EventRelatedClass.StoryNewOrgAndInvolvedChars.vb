' Builds the character-related pieces of political events: a leader portrait with tooltip and
' relation badge, a per-character score of how a decision's profile is received, the weighted list
' of characters involved in a decision, and the screen for choosing a new organisation. Every
' routine first turns numbered string-list references into list indexes through CheckStringlistID
' and GetStringListByID, then reads rows keyed by a character, regime or organisation id. Routines
' that take SimpleList arguments ByRef can change the caller's lists. The portrait and story
' routines only queue IO_ calls, so the order of those calls decides what is drawn on top.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Queues one clickable portrait, using event pic id 100000 + charId, with a tooltip and a
    ''' relation-change value attached. The frame and tinted-picture code further down does not
    ''' change what is queued here. The result depends on whether the portrait's regime matches
    ''' regimeIdAsking, on the character's function id and on the portrait width.
    ''' </summary>
    Public Sub Helper_AddPortraitUdsCode(ByVal charId As Integer, ByVal x As Integer, ByVal y As Integer, _
                                                ByVal w As Integer, ByVal h As Integer, ByVal regimeIdAsking As Integer, _
                                                ByVal emotionalOverruleValue As Integer, ByVal mouseKey As String, _
                                                ByVal mouseValue As Integer, ByVal mouseEvent As Integer, _
                                                Optional ByVal hideFrame As Boolean = False, _
                                                Optional ByVal mouseOverText As String = "", Optional ByVal alternateTemporaryPicName As String = "", _
                                                Optional ByVal relChange As Integer = 0, Optional ByVal specialModus As Integer = 0)

        Dim stringListName As String = "SE_Data"

        ' All eight list indexes are resolved before any read, so every later GetData call works
        ' on the same SE_Data lists. Only the numeric references passed to CheckStringlistID
        ' choose the list.
        Dim charListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 204, 0, 0)) 'SL_CharFunctionlist / charFunctionList
        Dim regimeListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 143, 0, 0)) 'SL_Regimes / regimes
        Dim charFunctionListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0)) 'SL_Chars / chars
        Dim traitListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 306, 0, 0)) 'SL_Characters / characters
        Dim visualListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListName, 310, 0, 0)) 'SL_CharVisuals / charVisuals
        Dim charRelListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListName, 275, 0, 0)) 'SL_CharRelations / charRelations
        Dim leaderCharRegimeListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 200, 0, 0)) 'SL_RegimeLeaders / regimeLeaders
        Dim groupCharListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 202, 0, 0)) 'SL_ParListMembers / parListMembers

        Dim leaderSatisf As Integer
        Dim leaderStatus As Integer
        Dim charRegimeId As Integer
        Dim regimeSlot As Integer
        Dim leaderGroupId As Integer

        ' Values are read with Val and then CInt, so an empty or non-numeric cell becomes 0 and
        ' does not throw an error.
        Dim oldRel As Integer = CInt(Val(game.Data.StringListObj(charFunctionListId).GetData(0, charId, 20)))

        charRegimeId = CInt(Val(game.Data.StringListObj(charFunctionListId).GetData(0, charId, 5)))
        leaderSatisf = CInt(Val(game.Data.StringListObj(charFunctionListId).GetData(0, charId, 37)))
        leaderStatus = CInt(Val(game.Data.StringListObj(charFunctionListId).GetData(0, charId, 15)))
        Dim funcId As Integer = CInt(Val(game.Data.StringListObj(charFunctionListId).GetData(0, charId, 6)))
        Dim doCharID As Integer = CInt(Val(game.Data.StringListObj(charFunctionListId).GetData(0, charId, 8)))

        Dim initLeaderSAtisf As Integer
        Dim initOldRel As Integer
        ' Two lookups chain together here: the character's regime id selects regimeSlot, and
        ' regimeSlot selects the leaderGroupId that picks the portrait row in the visuals list.
        regimeSlot = CInt(Val(game.Data.StringListObj(regimeListId).GetData(0, charRegimeId, 2)))
        leaderGroupId = CInt(Val(game.Data.StringListObj(traitListID).GetData(0, regimeSlot, 1)))

        ' initOldRel keeps the stored relation before any of the adjustments below, and that raw
        ' value is what the tooltip shows.
        initLeaderSAtisf = oldRel
        initOldRel = oldRel
        ' Clamps the incoming badge value to two digits while keeping its sign: 150 becomes 99 and
        ' -300 becomes -99. Values of 998 or more, -998 or less, and the sentinel -9999 pass
        ' through unchanged.
        If relChange >= 100 And relChange <= 997 Then
            relChange = 99
        End If
        If relChange <= -100 And relChange >= -997 Then
            relChange = -99
        End If

        Dim filePortr As String
        ' The portrait file name and the adjusted relation are only computed when no alternate
        ' picture name is given. With an alternate name, oldRel keeps the raw stored value.
        If alternateTemporaryPicName.Length < 1 Then
            If leaderStatus = 1 Then
                filePortr = game.Data.StringListObj(visualListId).GetData(0, leaderGroupId, 4)
            Else
                filePortr = game.Data.StringListObj(visualListId).GetData(0, leaderGroupId, 5)
            End If

            ' For the asking regime's own leader: stored relation 60 with satisfaction 10 gives 60
            ' - 25 + 10 = 45. For a foreign leader the regime-to-regime "relation" value is used
            ' instead, plus 20 and capped at 100, so 90 becomes 100.
            If charRegimeId = regimeIdAsking Then
                oldRel -= 25
                oldRel += leaderSatisf
            Else
                oldRel = CInt(Val(game.Data.StringListObj(charRelListID).GetData3(0, regimeIdAsking, 1, charRegimeId, 2, "relation", 3)))
                oldRel += 20
                If oldRel > 100 Then oldRel = 100
            End If

            ' Each emotional overrule code shifts the result by a fixed amount: 1 adds 50, 2 adds
            ' 25, 3 subtracts 25 and 4 subtracts 50. Any other value leaves it alone.
            If emotionalOverruleValue = 1 Then oldRel += 50
            If emotionalOverruleValue = 2 Then oldRel += 25
            If emotionalOverruleValue = 3 Then oldRel -= 25
            If emotionalOverruleValue = 4 Then oldRel -= 50

            If oldRel > 39 AndAlso oldRel < 70 Then
            End If
        End If
        ' orgShortForm, orgLongForm and the org colour values are only assigned when orgid > 0,
        ' and every later read of them is behind the same orgid > 0 test.
        Dim orgid As Integer = CInt(Val(game.Data.StringListObj(charFunctionListId).GetData(0, charId, 13)))
        Dim orgShortForm, orgLongForm As String

        Dim orgr As Integer
        Dim orgg As Integer
        Dim orgb As Integer

        If orgid > 0 Then
            orgr = CInt(Val(game.Data.StringListObj(leaderCharRegimeListId).GetData(0, orgid, 7)))
            orgg = CInt(Val(game.Data.StringListObj(leaderCharRegimeListId).GetData(0, orgid, 8)))
            orgb = CInt(Val(game.Data.StringListObj(leaderCharRegimeListId).GetData(0, orgid, 9)))

            orgShortForm = game.Data.StringListObj(leaderCharRegimeListId).GetData(0, orgid, 4)
            orgLongForm = game.Data.StringListObj(leaderCharRegimeListId).GetData(0, orgid, 10)
        End If


        ' The default tooltip is used whenever mouseOverText is empty. The extra lines are only
        ' appended when a caller text is given and the portrait belongs to the asking regime.
        Dim mouseOver As String = "Portrait of leader"
        If mouseOverText.Length > 0 Then
            mouseOver = mouseOverText
            If charRegimeId = regimeIdAsking Then

                ' Function ids of 11 and above mark the leader as outside direct control.
                ' mouseEvent is forced to 0 here, which sends the IO_AddEventPic calls below down
                ' their no-click branch.
                If funcId >= 11 Then
                    mouseOver &= vbNewLine & "This Leader is not in your direct control."
                    mouseEvent = 0
                Else
                    ' Function id 8 hides the relation score line, and the score printed is the
                    ' unadjusted initOldRel.
                    If funcId <> 8 Then
                        mouseOver &= vbNewLine & "Your Relation score " & initOldRel.ToString & "."
                    End If
                    If orgid > 0 Then
                        mouseOver &= vbNewLine & "Leader is a member of " & orgShortForm & " (" & orgLongForm & ")."
                    End If
                    If mouseEvent > 0 Then
                        mouseOver &= vbNewLine & "Click to get more info."
                    End If
                End If
            End If

        End If


        ' currTurnRelChange is the badge value given to IO_AddEventPic, and -9999 means no badge.
        ' Function id 12 gets no badge unless doCharID is 21. Otherwise the badge shows only for
        ' the asking regime's own leaders drawn at least 55 wide; narrower or foreign portraits
        ' get 0.
        Dim currTurnRelChange As Integer = 0
        If (Not (funcId = 12) Or doCharID = 21) Then
            'only display rel change with leader

            If charRegimeId = regimeIdAsking And w >= 55 Then
                currTurnRelChange = relChange
            Else
                currTurnRelChange = 0
            End If

        Else
            currTurnRelChange = -9999
        End If

        ' Foreign portraits that were not already set to -9999 end up with a badge value of 0.
        If charRegimeId <> regimeIdAsking And currTurnRelChange <> -9999 Then
            'no rel value for foreign figures if you check button

            oldRel = CInt(Val(game.Data.StringListObj(charRelListID).GetData3(0, regimeIdAsking, 1, charRegimeId, 2, "relation", 3)))
            currTurnRelChange = oldRel
            currTurnRelChange = 0


        End If
        ' A caller passing relChange = -9999 always suppresses the badge, whatever the rules above
        ' chose.
        If relChange = -9999 Then
            currTurnRelChange = -9999
        End If

        ' specialModus 2 queues the picture with no click action and its own fixed trailing
        ' arguments. Mode 1 and the default mode each use the caller's click key and value only
        ' when mouseEvent > 0. Mode 1 also passes a fixed set of four extra values before the
        ' badge.
        If specialModus = 2 Then
            IO_AddEventPic(x, y, w, h, 100000 + charId, mouseOver, 0, "", 0, 0, 0, 0, 255, currTurnRelChange)
        ElseIf specialModus = 1 Then
            If mouseEvent > 0 Then
                IO_AddEventPic(x, y, w, h, 100000 + charId, mouseOver, mouseEvent, mouseKey, _
                                mouseValue, 255, 255, 255, 220, currTurnRelChange)
            Else
                IO_AddEventPic(x, y, w, h, 100000 + charId, mouseOver, 0, "", _
                                0, 255, 255, 255, 220, currTurnRelChange)
            End If

        Else
            If mouseEvent > 0 Then
                IO_AddEventPic(x, y, w, h, 100000 + charId, mouseOver, mouseEvent, mouseKey, _
                                mouseValue, currTurnRelChange)
            Else
                IO_AddEventPic(x, y, w, h, 100000 + charId, mouseOver, 0, "", _
                                0, currTurnRelChange)
            End If

        End If


        If alternateTemporaryPicName.Length < 1 And 0 = 1 Then
            If filePortr.Length > 1 Then
                Dim slotId As Integer = game.HandyFunctionsObj.GetRegimeByID(charRegimeId)
                If slotId > -1 Then
                    Dim colorR As Integer = game.Data.RegimeObj(slotId).Red
                    Dim colorG As Integer = game.Data.RegimeObj(slotId).Green
                    Dim colorB As Integer = game.Data.RegimeObj(slotId).Blue
                    Dim picColor As System.Drawing.Color
                    picColor = System.Drawing.Color.FromArgb(255, colorR, colorG, colorB)
                    IO_AddTemporaryPic(x, y, w, h, filePortr, picColor, 0)
                End If
            End If

        End If


        If hideFrame = False And False = True Then
            Dim eventPicId As Integer

            eventPicId = game.Data.FindEventPic("gui_ornament_military_empire.png", 26, "SE_Present")
            Dim newXFrame As Integer = CInt(64 * (w / 200))
            Dim newYFrame As Integer = CInt(4 * (w / 200))

            Dim Framew As Integer = CInt(210 * (w / 200))
            Dim Frameh As Integer = CInt(210 * (h / 200))
            If Framew < 210 Then
                Framew += 1
            End If
            If Frameh < 210 Then
                Frameh += 1
            End If

            Dim ov As Integer = CInt((Framew - w) / 2)

            If orgid > 0 And charRegimeId = regimeIdAsking Then
                If Framew >= 80 Then
                    IO_AddEventPic(x - ov, y - ov, Framew, Frameh, eventPicId)
                    If funcId <> 12 Then
                        eventPicId = game.Data.FindEventPic("ol4_left_org.png", 111, "SE_Present")
                        IO_AddEventPic(x - ov, y - ov, Framew, Frameh, eventPicId, "", -1, orgr, _
                                orgg, orgb, 255)
                        IO_AddTextCenter(orgLongForm, x - 14 + Framew - newXFrame, y + CInt(Frameh / 15) - 8, newXFrame - newYFrame + 20, IO_ColNr.White, IO_FontNr.Digital)
                    End If
                ElseIf Framew >= 60 Then
                    IO_AddEventPic(x - ov, y - ov, Framew, Frameh, eventPicId)


                    If funcId <> 12 Then
                        eventPicId = game.Data.FindEventPic("ol4_left_org.png", 111, "SE_Present")
                        IO_AddEventPic(x - ov, y - ov, Framew, Frameh, eventPicId, "", -1, orgr, _
                                orgg, orgb, 255)
                        IO_AddTextCenter(orgLongForm, x - 12 + Framew - newXFrame, y + CInt(Frameh / 15) - 8, newXFrame - newYFrame + 20, IO_ColNr.White, IO_FontNr.VerySmall)
                    End If
                Else

                    orgr = CInt((255 + orgr) / 2)
                    orgg = CInt((255 + orgg) / 2)
                    orgb = CInt((255 + orgb) / 2)
                    IO_AddEventPic(x - ov, y - ov, Framew, Frameh, eventPicId, "", -1, _
                                orgr, orgg, orgb, 255)
                End If
            ElseIf charRegimeId = regimeIdAsking Then

                IO_AddEventPic(x - ov, y - ov, Framew, Frameh, eventPicId)
            Else

                IO_AddEventPic(x - ov, y - ov, Framew, Frameh, eventPicId)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Scores each character in charList against the weighted profile entries of a decision and
    ''' returns a SimpleList of charId and net score, with only non-zero scores included. As a side
    ''' effect it removes every entry with a positive Data1 (a leader group) from the caller's
    ''' charList.
    ''' </summary>
    Public Function Helper_GetRawRelationalChangeOfDecision(ByRef charList As SimpleList, ByRef profileList As SimpleStringList, Optional ByVal decTitle As String = "") As SimpleList

        Dim stringListName As String = "SE_Data"

        Dim leaderRelProfileListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0)) 'SL_Chars / chars
        Dim colLevelId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 197, 0, 0)) 'chararetypecollevel / chararetypecollevel
        Dim charProfileListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 202, 0, 0)) 'SL_ParListMembers / parListMembers


        Dim charId As Integer
        Dim charWeight As Integer
        Dim i As Integer
        Dim c As Integer
        Dim profileTildeId As String
        Dim profileWeight As Integer
        Dim weightedRes As Integer
        Dim relValue As Integer
        Dim avValue As Integer
        Dim leaderGroupID As Integer
        Dim isRes As Boolean = False
        Dim row As Integer
        ' A title containing "resign decision", in any letter case, caps each positive profile
        ' contribution at 1, so resigning cannot gain large approval from one profile entry.
        If decTitle.Length > 1 Then
            If InStr(decTitle.ToLower, "resign decision") > 0 Then
                isRes = True
            End If
        End If

        Dim result As New SimpleList
        ' A VB For loop evaluates charList.Counter only once. Because entries are removed inside
        ' the loop, the explicit check on the next line stops the loop once c passes the shrunken
        ' list.
        For c = 0 To charList.Counter
            If c > charList.Counter Then Exit For
            weightedRes = 0
            charId = charList.Id(c)
            charWeight = charList.Weight(c)
            avValue = 0
            leaderGroupID = charList.Data1(c)

            For i = 0 To profileList.Counter
                profileTildeId = profileList.Id(i)
                profileWeight = profileList.Weight(i)

                ' Characters without a leader group are looked up by charId in one list. Group
                ' members are looked up by their group id in another. Both lookups use the profile
                ' id as the second key, and a result of 0 or less means no opinion, so the entry
                ' is skipped.
                If leaderGroupID < 1 Then
                    relValue = CInt(Val(game.Data.StringListObj(colLevelId).GetData2(0, charId, 1, profileTildeId, 2)))
                Else
                    relValue = CInt(Val(game.Data.StringListObj(charProfileListId).GetData2(0, leaderGroupID, 1, profileTildeId, 2)))
                End If


                If relValue > 0 Then

                    row = 0
                    ' Both sign branches apply the same mapping: relValue 4, 5 and 6 give
                    ' +ceil(w/2), +w and +2w, while 3, 2 and 1 give the negatives. With weight 3:
                    ' value 4 gives ceil(1.5) = 2 and value 1 gives -6. With weight -3: value 4
                    ' gives ceil(-1.5) = -1 and value 1 gives +6. A weight of 0 leaves row at 0,
                    ' so the entry is not counted.
                    If profileWeight > 0 Then
                        If relValue = 4 Then row = CInt(Math.Ceiling(profileWeight * 0.5))
                        If relValue = 5 Then row = Math.Ceiling(profileWeight * 1)
                        If relValue = 6 Then row = Math.Ceiling(profileWeight * 2)
                        If relValue = 3 Then row = CInt(Math.Ceiling(profileWeight * 0.5)) * -1
                        If relValue = 2 Then row = Math.Ceiling(profileWeight * 1) * -1
                        If relValue = 1 Then row = Math.Ceiling(profileWeight * 2) * -1

                    ElseIf profileWeight < 0 Then

                        If relValue = 3 Then row = CInt(Math.Ceiling(profileWeight * 0.5)) * -1
                        If relValue = 2 Then row = Math.Ceiling(profileWeight * 1) * -1
                        If relValue = 1 Then row = Math.Ceiling(profileWeight * 2) * -1

                        If relValue = 4 Then row = CInt(Math.Ceiling(profileWeight * 0.5))
                        If relValue = 5 Then row = Math.Ceiling(profileWeight * 1)
                        If relValue = 6 Then row = Math.Ceiling(profileWeight * 2)
                    End If

                    If row <> 0 Then
                        ' The resign cap only lowers positive rows above 1. Negative rows are
                        ' never capped.
                        If isRes = True And row > 1 Then
                            row = 1
                        End If

                        weightedRes += row
                        avValue += 1
                    End If
                End If
            Next
            ' Only characters with a non-zero net score are put into the result. A total of 0
            ' means they are left out entirely.
            If Not weightedRes = 0 Then


                result.Add(charId, weightedRes, 0, 0, False, 0, 0, True, False)

                ' Group entries are removed from the caller's list in both branches. FindNr finds
                ' the entry by charId, and c is moved back only when the removed slot is at or
                ' before c, so the next loop step does not skip an entry.
                If leaderGroupID > 0 Then
                    Dim remNr As Integer = charList.FindNr(charId, 0, -1, -1, -1, -1)
                    charList.RemoveNr(remNr)
                    If remNr > -1 And remNr <= c Then c -= 1
                End If
            Else
                ' Here the current slot c is removed directly and c is stepped back so the entry
                ' that moves into slot c is processed next.
                If leaderGroupID > 0 Then
                    charList.RemoveNr(c)
                    c -= 1
                End If
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Gathers the characters affected by a decision on a zone, council, department or unit of the
    ''' current turn's regime into a SimpleList. Each entry holds an id and a weight, and later
    ''' steps raise weights but never lower them.
    ''' </summary>
    Public Function Helper_GetInvolvedChars(ByVal decision As DecisionType, ByVal instanceId As Integer, Optional ByVal includeCompu As Boolean = False) As SimpleList
        Dim stringListName As String = "SE_Data"

        Dim charRegimeListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0)) 'SL_Chars / chars
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim charId As Integer
        Dim regimeVar As Integer
        Dim departId As Integer
        Dim councId As Integer
        Dim funcId As Integer
        Dim cabId As Integer
        Dim i As Integer
        Dim zoneListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 123, 0, 0)) 'SL_districts / districts
        Dim councListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 184, 0, 0)) 'SL_Councils / councils
        Dim charListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 200, 0, 0)) 'SL_RegimeLeaders / regimeLeaders
        Dim compuListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 188, 0, 0)) 'SL_ComputerList / computerList
        Dim departListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 160, 0, 0)) 'SL_Departments / departments
        Dim configListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 210, 0, 0)) 'SL_RegimeConfig / regimeConfig

        Dim charList As New SimpleList
        Dim modSeat As Integer

        Dim featur As Integer
        Dim feuda As Boolean
        Dim parId As Integer
        Dim ministe As Integer
        Dim cLevel As Integer

        Dim liegeId As Integer = 0


        ' liegeId stays 0 unless this is a zone decision with politics enabled and a positive
        ' feudalLevel in the regime config. In that case it takes the positive "dynasty" value
        ' read for instanceId. The final pass only multiplies weights for entries that match this
        ' lieges id.
        If decision = decisiontype.Zone Then
            If game.EventRelatedObj.Helper_PolticsEnabled = True Then

                featur = CInt(Val(game.Data.StringListObj(configListID).GetData2(0, regimeId, 1, "feudalLevel", 2)))
                If featur > 0 Then
                    regimeVar = CInt(Val(game.Data.StringListObj(departListId).GetData2(0, instanceId, 1, "dynasty", 2)))
                    If regimeVar > 0 Then
                        liegeId = regimeVar
                    End If
                End If
            End If

        End If


        ' ministe is only read when politics is enabled. Otherwise it stays 0, and the loop below
        ' then never treats an entry as feudal.
        feuda = False
        If game.EventRelatedObj.Helper_PolticsEnabled = True Then
            parId = CInt(Val(game.Data.StringListObj(charListId).GetData(0, charId, 16)))
            ministe = CInt(Val(game.Data.StringListObj(configListID).GetData2(0, regimeId, 1, "feudalLevel", 2)))
            If ministe > 0 And parId > 0 Then
                feuda = True
            End If
        End If


        ' Each leader row of the current regime with a positive cabId is added with cabId as its
        ' id and the charId as its third value. Its weight is 100, or 100 × (feudalLevel + 1) when
        ' feudal, so feudalLevel 2 gives 300.
        For i = 0 To game.Data.StringListObj(charListId).Length
            charId = CInt(Val(game.Data.StringListObj(charListId).Data(i, 0)))
            regimeVar = CInt(Val(game.Data.StringListObj(charListId).Data(i, 3)))
            cabId = CInt(Val(game.Data.StringListObj(charListId).Data(i, 6)))
            parId = CInt(Val(game.Data.StringListObj(charListId).Data(i, 16)))
            feuda = (ministe > 0 And parId > 0)

            If regimeVar = regimeId Then

                If cabId > 0 Then
                    If feuda = True Then
                        cLevel = CInt(Val(game.Data.StringListObj(configListID).GetData2(0, regimeId, 1, "feudalLevel", 2)))

                        charList.Add(cabId, 100 * (cLevel + 1), charId, 0, False, 0, 0, True, False)
                    Else
                        charList.Add(cabId, 100, charId, 0, False, 0, 0, True, False)
                    End If

                End If
            End If

        Next

        ' Every non-unit decision also pulls in the regime's characters whose column 6 is 4, 5 or
        ' 6. They get weight 100, or 50 for zone and department decisions. They are added without
        ' checking for an existing entry.
        If decision <> decisiontype.Unit Then
            For i = 0 To game.Data.StringListObj(charRegimeListId).Length
                regimeVar = CInt(Val(game.Data.StringListObj(charRegimeListId).Data(i, 5)))
                If regimeVar = regimeId Then
                    cabId = CInt(Val(game.Data.StringListObj(charRegimeListId).Data(i, 6)))
                    If cabId = 4 Or cabId = 5 Or cabId = 6 Then
                        charId = CInt(Val(game.Data.StringListObj(charRegimeListId).Data(i, 0)))
                        modSeat = 100
                        If decision = decisiontype.Zone Then modSeat = 50
                        If decision = decisiontype.Department Then modSeat = 50
                        charList.Add(charId, modSeat, False, 0, False, 0, 0, True, False)

                    End If
                End If
            Next
        End If

        ' For a council decision the council is instanceId itself. For a department decision the
        ' council is found through two lookups starting from the department. That council's holder
        ' is then merged in with weight 200 for council decisions and 100 for department
        ' decisions.
        If decision = decisiontype.Council Or decision = decisiontype.Department Then
            'get chief
            If decision = decisiontype.Council Then
                councId = instanceId
            End If
            If decision = decisiontype.Department Then
                regimeVar = CInt(Val(game.Data.StringListObj(councListID).GetData(0, instanceId, 1)))
                councId = CInt(Val(game.Data.StringListObj(compuListId).GetData(0, regimeVar, 3)))
            End If

            regimeVar = CInt(Val(game.Data.StringListObj(charRegimeListId).GetData2(6, 5, 7, councId, 0)))
            If regimeVar > 0 Then

                modSeat = 100
                If decision = decisiontype.Council Then modSeat = 200
                ' Merge rule used in every block below: a new id is added, and an existing id only
                ' has its weight raised if modSeat is higher. For example, an entry already at 100
                ' becomes 200, while one at 500 stays 500.
                funcId = charList.FindNr(regimeVar, -1, -1, -1, -1, -1)
                If funcId = -1 Then
                    charList.Add(regimeVar, modSeat, False, 0, False, 0, 0, True, False)
                Else
                    If modSeat > charList.Weight(funcId) Then charList.Weight(funcId) = modSeat

                End If

            End If
        End If
        ' The department's own holder gets weight 200. It is found with the same lookup as the
        ' council holder, but keyed by the department id.
        If decision = decisiontype.Department Then
            councId = instanceId
            regimeVar = CInt(Val(game.Data.StringListObj(charRegimeListId).GetData2(6, 5, 7, councId, 0)))
            If regimeVar > 0 Then

                modSeat = 200
                funcId = charList.FindNr(regimeVar, -1, -1, -1, -1, -1)
                If funcId = -1 Then
                    charList.Add(regimeVar, modSeat, False, 0, False, 0, 0, True, False)
                Else
                    If modSeat > charList.Weight(funcId) Then charList.Weight(funcId) = modSeat

                End If
            End If
        End If
        ' The zone holder is found by the same kind of lookup using a different key column and the
        ' zone id. That holder gets weight 200.
        If decision = decisiontype.Zone Then
            regimeVar = CInt(Val(game.Data.StringListObj(charRegimeListId).GetData2(6, 10, 7, instanceId, 0)))
            If regimeVar > 0 Then

                modSeat = 200
                funcId = charList.FindNr(regimeVar, -1, -1, -1, -1, -1)
                If funcId = -1 Then
                    charList.Add(regimeVar, modSeat, False, 0, False, 0, 0, True, False)
                Else
                    If modSeat > charList.Weight(funcId) Then charList.Weight(funcId) = modSeat

                End If
            End If
        End If

        ' For units, the first commander is merged in at weight 200. There is no check that a
        ' commander was found, so an id of 0 can be added.
        If decision = decisiontype.Unit Then
            regimeVar = Helper_GetFirstCommander(instanceId)
            modSeat = 200
            funcId = charList.FindNr(regimeVar, -1, -1, -1, -1, -1)
            If funcId = -1 Then
                charList.Add(regimeVar, modSeat, False, 0, False, 0, 0, True, False)
            Else
                If modSeat > charList.Weight(funcId) Then charList.Weight(funcId) = modSeat

            End If
        End If

        ' When asked for, and when both a matching character and a positive "compuLevel" exist,
        ' that character is appended at weight 500 without any duplicate check.
        If includeCompu = True Then
            If game.EventRelatedObj.Helper_PolticsEnabled = True Then

                regimeVar = CInt(Val(game.Data.StringListObj(charRegimeListId).GetData2(5, regimeId, 8, 21, 0)))
                cLevel = CInt(Val(game.Data.StringListObj(configListID).GetData2(0, regimeId, 1, "compuLevel", 2)))
                If regimeVar > 0 And cLevel > 0 Then

                    modSeat = 500
                    charList.Add(regimeVar, modSeat, False, 0, False, 0, 0, True, False)
                End If
            End If

        End If
        ' Feudal multiplier: an entry whose organisation's column-16 value equals liegeId has its
        ' weight multiplied by feudalLevel + 1, so 200 with level 1 becomes 400. A positive
        ' departId is required and liegeId is 0 outside zone decisions, so only zone decisions can
        ' match.
        If game.EventRelatedObj.Helper_PolticsEnabled = True Then

            For i = 0 To charList.Counter

                regimeVar = CInt(Val(game.Data.StringListObj(charRegimeListId).GetData(0, charList.Id(i), 13)))
                If regimeVar > 0 Then

                    departId = CInt(Val(game.Data.StringListObj(charListId).GetData(0, regimeVar, 16)))
                    If departId > 0 Then
                        If departId = liegeId Then
                            cLevel = CInt(Val(game.Data.StringListObj(configListID).GetData2(0, regimeId, 1, "feudalLevel", 2)))
                            charList.Weight(i) = charList.Weight(i) * (cLevel + 1)

                        End If
                    End If
                End If
            Next
        End If

        Return charList
    End Function
#Region "Story25"
#End Region

#Region "Story26"
    ''' <summary>
    ''' Builds the "New organisation" story screen. It shows an intro letter, then one tile per
    ''' possible organisation in a three-column grid, each with its cost and an Add button. A final
    ''' "None" tile and a closing line follow. The player's click returns "CHOICE" with the
    ''' organisation id, or "ID" 0 for none.
    ''' </summary>
    Public Sub ExecHardcodedStory_NewOrg(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim stringListName As String = "SE_Data"

        Dim tempPicStackListID As Integer

        ' This list id is only resolved here and is not read again in this routine.
        tempPicStackListID = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim regimeId As Integer

        regimeId = game.Data.RegimeObj(game.Data.Turn).id
        Dim EGov As Integer
        Dim claimListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0)) 'SL_EO_Claimslist, eOClaimsList
        Dim charListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0)) 'SL_Chars / chars
        Dim colLevelId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 204, 0, 0)) 'SL_CharFunctionlist / charFunctionList
        claimListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0)) 'SL_EO_Claimslist, eOClaimsList
        charListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0)) 'SL_Chars / chars
        EGov = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 123, 0, 0)) 'SL_districts / districts
        Dim charFunctionListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 148, 0, 0)) 'SL_Commands / commands
        Dim charCommandListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 144, 0, 0)) 'SL_ComStk / comStk
        Dim funcListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 184, 0, 0)) 'SL_Councils / councils
        Dim compuListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 188, 0, 0)) 'SL_ComputerList / computerList
        Dim listId2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 210, 0, 0)) 'SL_RegimeConfig / regimeConfig
        Dim royalDecreeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 169, 0, 0)) 'SL_StoryOutc /StoryOutc
        Dim royalDecreeOptionListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 168, 0, 0)) 'SL_StoryArg / storyArg

        Dim relLeaderId As Integer
        relLeaderId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)

        Dim sourceOrgList As New SimpleList
        Dim leaderName As String = game.Data.StringListObj(charListId).GetData(0, relLeaderId, 2)
        Dim sFirst As String = game.Data.StringListObj(charListId).GetData(0, relLeaderId, 3)
        Dim sLast As String = game.Data.StringListObj(charListId).GetData(0, relLeaderId, 4)
        Dim charJobTitle As String = Helper_GetCharacterJobTitle(relLeaderId, False, False)
        Dim xStart As Integer
        Dim xMod As Integer

        Dim yStart As Integer
        Dim mText As String
        ' The story id is stored as a hidden value so the choice handler can tell which story the
        ' player's click belongs to.
        IO_AddHidden("STORYID", storyId)
        mText = "New organisation"

        Helper_TextIntro(mText, 0, -1, 0)

        Dim suffix As String

        suffix = sFirst & " " & sLast

        ' Despite the names, xStart is the vertical row position and yStart the horizontal column
        ' offset. They are passed to IO_AddTemporaryPic in that order, and that routine takes x
        ' then y.
        xStart = 100

        mText = "Sir," & vbNewLine & vbNewLine
        mText &= "There are opportunities to enlarge our administration with a new organisation." & vbNewLine
        mText &= "Which new organisation should we add to our government administration?"

        IO_AddText(mText, 0, xStart, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xStart += 80


        xStart += 20

        Dim cost As Integer
        Dim decTitle As String
        Dim instName As String
        Dim w As Integer
        xMod = 0

        ' EGov is reassigned from a list index to an event id, and this event id is what every
        ' button below sends.
        EGov = CheckGetEventByLib("SE_Present", 517, 0, 0)

        sourceOrgList = Helper_GetNewOrgsPossibleList()

        Dim i As Integer
        ' (i + 3) Mod 3 equals i Mod 3 here, so the columns are placed at offsets 0, 280 and 560.
        ' Tile i = 4, for example, sits in the middle column of the second row.
        For i = 0 To sourceOrgList.Counter

            yStart = xMod
            If (i + 3) Mod 3 = 1 Then
                yStart += 280
            ElseIf (i + 3) Mod 3 = 2 Then
                yStart += 560
            End If
            ' A 220 by 90 translucent white block (alpha 100) is drawn first so the text and
            ' button added afterwards sit on top of it.
            IO_AddTemporaryPic(yStart, xStart, 220, 90, "shadow/random/whiteblock4.png", System.Drawing.Color.FromArgb(100, 255, 255, 255), 0)

            instName = game.Data.StringListObj(compuListId).GetData(0, sourceOrgList.Id(i), 1)
            decTitle = game.Data.StringListObj(compuListId).GetData(0, sourceOrgList.Id(i), 5)
            cost = 0
            ' REGIMEID and ROUND are written into the outcome list before each evaluation, so the
            ' cost formula named by the organisation's decision title is computed for this regime
            ' and round. An empty title leaves the cost at 0.
            game.Data.StringListObj(royalDecreeListID).SetData(0, "REGIMEID", 1, regimeId, False)
            game.Data.StringListObj(royalDecreeListID).SetData(0, "ROUND", 1, game.Data.Round, False)
            If decTitle.Length > 0 Then
                cost = CheckLogicStringStart(game.Data.StringListObj(royalDecreeOptionListID).ID, game.Data.StringListObj(royalDecreeListID).ID, decTitle, 0, Nothing)

            End If
            Dim lastExpand As Integer
            Dim roundToAdd As Integer
            ' Discount for waiting: a stored round below 1 is treated as 1, then 1 is added. Each
            ' round after that takes off 3 percent, up to 80 percent. Last expansion in round 5,
            ' now round 15, cost 200: 6 < 15, so 27 percent, and 200 - floor(54) = 146.
            lastExpand = CInt(Val(game.Data.StringListObj(listId2).GetData2(0, regimeId, 1, "lastNewOrgRound", 2)))
            If lastExpand < 1 Then
                lastExpand = 1
            End If
            If lastExpand > 0 Then
                lastExpand += 1
                If lastExpand < game.Data.Round Then
                    roundToAdd = (game.Data.Round - lastExpand) * 3
                    If roundToAdd > 80 Then roundToAdd = 80
                    cost -= CInt(Math.Floor(cost * roundToAdd / 100))
                End If
            End If

            mText = instName & vbNewLine & "Cost: " & cost.ToString & " PP"
            IO_AddText(mText, yStart, xStart, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


            suffix = ""
            ' The button's w argument is 1 when the regime's ResPts cannot cover the cost and 0
            ' otherwise. The tooltip text changes to match.
            If cost > game.Data.RegimeObj(game.Data.Turn).ResPts Then
                w = 1
                suffix = "You do not have the PP to add this organisation"
            Else
                w = 0
                suffix &= "Click to spend " & cost.ToString & " PP to add " & _
                                instName & " to your administration"
            End If


            IO_AddButton("Add", yStart, xStart + 50, 100, "CHOICE", sourceOrgList.Id(i), w, suffix, EGov, 0)


            ' The row only advances after the third column is filled, so every three tiles share
            ' one row.
            If (i + 3) Mod 3 = 2 Then
                xStart += 100
            End If

        Next

        ' After the loop i equals Counter + 1, so the "None" tile takes the next free grid slot,
        ' in the same row when that row still has space. An empty option list (Counter of -1) puts
        ' it in the first column.
        yStart = xMod
        If (i + 3) Mod 3 = 1 Then
            yStart += 280
        ElseIf (i + 3) Mod 3 = 2 Then
            yStart += 560
        End If

        IO_AddTemporaryPic(yStart, xStart, 220, 90, "shadow/random/whiteblock4.png", System.Drawing.Color.FromArgb(100, 255, 255, 255), 0)

        mText = "No organisational additions" & vbNewLine & "Cost: 0 PP"

        IO_AddText(mText, yStart, xStart, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        w = 0

        suffix = "Postpone this decision for some time."
        ' The "None" button returns key "ID" with value 0 instead of "CHOICE", so the handler can
        ' tell postponement apart from picking an organisation.
        IO_AddButton("None", yStart, xStart + 50, 100, "ID", 0, w, suffix, EGov, 0)

        ' The closing text starts at column 0 one row below the last tile row, whatever column the
        ' "None" tile used.
        xStart += 100
        yStart = xMod
        mText = "Your Cabinet fully supports you on any choice you prefer." & vbNewLine & Helper_TextExtro(0, -1)
        IO_AddText(mText, 0, xStart, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


    End Sub

#End Region

End Class
