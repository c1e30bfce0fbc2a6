' Builds the text panels shown beside cards for a regime, a unit, a character or a zone. Each
' panel writes text blocks through IO_AddTextAndReturnHeight and moves a running Y coordinate down
' by the height each call returns. The regime, unit and character panels clear the output and
' start at a fixed origin when existingX is negative. Otherwise they append at a position and
' width the caller passes, so they can sit inside a larger panel, while the zone panel always
' clears. Data is read from game string lists resolved through CheckStringlistID and
' GetStringListByID, keyed by stored ids rather than slot numbers. Every panel ends with the
' caller's addendum text drawn in finalAddendumCol.
Partial Public Class EventRelatedClass

#Region "Helpers"

    ''' <summary>
    ''' Regime panel. It reads the current-turn regime's recon, relation and diplomacy values toward
    ''' regNr from string lists. It then draws a label column, a value column 95 pixels to the
    ''' right, and a coloured diplomatic-state word 150 pixels to the right, all starting at the
    ''' same top. regNr is a slot index into RegimeObj, and -1 shows a placeholder headline with no
    ''' detail block. When existingX is negative, existingY and existingWidth are ignored and the
    ''' panel starts at a fixed origin.
    ''' </summary>
    Public Sub Helper_Regime_Info_For_Cards(ByVal regNr As Integer, _
                                        ByVal finalAddendum1 As String, ByVal finalAddendum2 As String, ByVal finalAddendumCol As IO_ColNr, _
                                            Optional ByVal existingX As Integer = -1, Optional ByVal existingY As Integer = -1, _
                                            Optional ByVal existingWidth As Integer = 250)

        ' Every SE_Data lookup below uses this list name; only the numeric argument passed with it
        ' differs.
        Dim stringlistname As String = "SE_Data"

        Dim stringListIO_SEID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringListIO_SE As Integer = game.HandyFunctionsObj.GetStringListByID(stringListIO_SEID)
        Dim stringlistPresentID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        ' GetStringListByID turns the id that CheckStringlistID returns into the index used with
        ' game.Data.StringListObj.
        Dim stringListRegID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 143, 0, 0))
        Dim stringListCharacterID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 196, 0, 0))
        Dim stringListRegID_Ext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 204, 0, 0))
        Dim stringListRegVoteID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 210, 0, 0))
        Dim stringListRegTradeTreatyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 288, 0, 0))
        Dim stringListRegTitheID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 275, 0, 0))
        Dim stringListRegEventID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 297, 0, 0))
        Dim stringListRegFacID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 200, 0, 0))
        Dim stringListFacProfileID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 202, 0, 0))
        Dim stringListCharPosID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 388, 0, 0))
        Dim stringListAISpeciesID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 406, 0, 0))

        Dim headline As String
        Dim d As String

        Dim characterNr As Integer
        Dim regEntry As Integer
        Dim regEntry2 As Integer
        Dim regEntry_ext As Integer
        Dim regType As Integer
        Dim targetRegNr As Integer
        Dim factionEntry As Integer
        Dim factionId As Integer
        Dim factionPosEntry As Integer
        Dim factionSpeciesEntry As Integer
        Dim speciesName As String
        Dim cY As Integer
        Dim k As Integer
        Dim tType As String
        Dim regEventEntry As Integer
        Dim regEventEntry2 As Integer
        Dim targetRelation As Integer

        Dim leaderEntry As Integer
        Dim capitalEntry As Integer
        Dim vassalEntry As Integer
        Dim parliamentFlag As Boolean
        Dim senateFlag As Boolean
        Dim politburoFlag As Boolean

        Dim availableX As Integer
        Dim availableY As Integer
        Dim availableWidth As Integer

        Dim dipClear As Integer
        Dim aiStoryMode As Integer
        Dim aiLoveSingle As Integer
        Dim aiHatred As Integer
        Dim dipStateFinal As String
        Dim tTypeFinal As Integer

        Dim dipState As Integer
        Dim dipTrade As Integer
        Dim dipTech As Integer
        Dim dipPact As Integer
        Dim targetRegimeKnowledge As Integer
        Dim targetRegimeContact As Integer
        Dim targetVoteSystem As Integer
        Dim targetVotePop As Integer
        Dim targetVoteWorker As Integer
        Dim targetVoteSoldier As Integer
        Dim targetVoteLeader As Integer
        Dim targetVoteLast As Integer
        Dim targetVotePeriod As Integer
        Dim regionCount As Integer
        Dim regTitheBars As String
        Dim regTradeTreaties As String


        ' A negative existingX means the panel stands alone: the output is cleared and a fixed
        ' origin of 10,12 with width 340 is used. Otherwise the caller's coordinates are kept and
        ' nothing is cleared.
        If existingX < 0 Then
            IO_AddClear()
            availableX = 10
            availableY = 10 + 2
            availableWidth = 340
        Else
            availableX = existingX
            availableY = existingY
            availableWidth = existingWidth
        End If

        If regNr > -1 Then
            headline = game.Data.RegimeObj(regNr).Name
        Else
            headline = "No regime selected"
        End If
        ' The header is drawn one pixel left of the body text, and its returned height pushes
        ' availableY down so later blocks start below it.
        availableY += IO_AddTextAndReturnHeight("reg: " & headline, availableX - 1, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        availableY += 6

        ' characterNr holds the id, not the slot, of the regime whose turn it is. The relation
        ' rows below are looked up with this viewer id and the target's id.
        characterNr = game.Data.RegimeObj(game.Data.Turn).id

        ' Both regNr and game.Data.Turn are slot numbers, so this compares like with like; viewing
        ' your own regime shows only this note before the addenda.
        If regNr = game.Data.Turn Then
            headline = "You have selected your own regime."
            availableY += IO_AddTextAndReturnHeight(headline, availableX, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)
        ElseIf regNr > -1 Then

            'first step: accumulate required information

            'general information
            regEntry = game.Data.RegimeObj(regNr).id
            ' regType comes from column 1 of the target's regime row. Val yields 0 for text that
            ' does not start with a number, so a missing entry reads as 0 and later shows as "-".
            regType = CInt(Val(game.Data.StringListObj(stringListRegID).GetData(0, regEntry, 1)))
            ' These values are read with the viewer id, the target id and a key name as lookup
            ' arguments. Because of Val, an absent key reads as 0, which the value column shows as
            ' "-" or as the number 0.
            targetRegimeKnowledge = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, characterNr, 1, regEntry, 2, "recon", 3)))
            targetRelation = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, characterNr, 1, regEntry, 2, "relation", 3)))
            dipState = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, characterNr, 1, regEntry, 2, "diprel", 3)))
            dipTrade = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, characterNr, 1, regEntry, 2, "diptrade", 3)))
            dipTech = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, characterNr, 1, regEntry, 2, "dipres", 3)))
            dipPact = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, characterNr, 1, regEntry, 2, "dippact", 3)))
            regEventEntry = CInt(Val(game.Data.StringListObj(stringListRegEventID).GetData2(0, characterNr, 1, regEntry, 2)))
            regEventEntry2 = CInt(Val(game.Data.StringListObj(stringListRegEventID).GetData2(0, characterNr, 1, regEntry, 3)))
            targetVoteSystem = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "voteSystem", 2)))
            targetVotePop = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "votePop", 2)))
            targetVoteWorker = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "voteWorker", 2)))
            targetVoteSoldier = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "voteSoldier", 2)))
            targetVoteLeader = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "voteLeader", 2)))
            targetVoteLast = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "voteLast", 2)))
            targetVotePeriod = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "votePeriod", 2)))
            leaderEntry = CInt(Val(game.Data.StringListObj(stringListCharPosID).FindRow2(1, 11, 0, regEntry)))
            capitalEntry = CInt(Val(game.Data.StringListObj(stringListCharPosID).FindRow2(1, 28, 0, regEntry)))
            vassalEntry = CInt(Val(game.Data.StringListObj(stringListCharPosID).FindRow2(1, 29, 0, regEntry)))
            If leaderEntry > -1 Then parliamentFlag = True
            If capitalEntry > -1 Then senateFlag = True
            If vassalEntry > -1 Then politburoFlag = True
            ' cY remembers the top of the two-column block. Only the label column's height is
            ' added to it, so the value column must not have more lines than the labels to stay
            ' inside the block.
            cY = availableY

            'second step: write information

            'regtype/dip/scan
            headline = "TYPE" & vbNewLine
            ' Each label line must line up with one value line appended to d below, in the same
            ' order: TYPE, REL and RECON, then either four diplomacy rows for majors or one link
            ' row for the rest.
            headline &= "REL" & vbNewLine
            headline &= "RECON" & vbNewLine
            If regType = 1 Then
                headline &= "COMM" & vbNewLine
                headline &= "TRADE" & vbNewLine
                headline &= "RES" & vbNewLine
                headline &= "MIL.PACT" & vbNewLine
            Else
                ' For non-majors, the single link row is labelled by which link is set. A positive
                ' master id wins over a positive protector id, and with neither set the row reads
                ' FRIEND.
                regEntry_ext = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "protector", 2)))
                regEntry2 = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "master", 2)))
                If regEntry2 > 0 Then
                    headline &= "MASTER"
                ElseIf regEntry_ext > 0 Then
                    headline &= "PROTECT"
                Else
                    headline &= "FRIEND"
                End If
                headline &= vbNewLine
            End If

            ' The value column is built in label order, starting with the type word for the TYPE
            ' row.
            If regType = 1 Then
                d = "Major"
            ElseIf regType = 2 Then
                d = "Minor"
            Else
                d = "-"
            End If
            d &= vbNewLine
            d &= targetRelation.ToString & vbNewLine
            d &= targetRegimeKnowledge.ToString & vbNewLine

            If regType = 1 Then
                'major: display real rels
                If dipState = 0 Then d &= "-" Else If dipState = 1 Then d &= "open comm" Else If dipState = 2 Then d &= "embassy" Else If dipState = 3 Then d &= "cult.exchange"
                d &= vbNewLine
                ' The trade row uses the same 0 to 3 mapping; for example, dipTrade = 2 shows
                ' "free trade".
                If dipTrade = 0 Then d &= "-" Else If dipTrade = 1 Then d &= "trade" Else If dipTrade = 2 Then d &= "free trade" Else If dipTrade = 3 Then d &= "open border"
                d &= vbNewLine
                If dipTech = 0 Then d &= "-" Else If dipTech = 1 Then d &= "cooperation" Else If dipTech = 2 Then d &= "exchange" Else If dipTech = 3 Then d &= "joint effort"
                d &= vbNewLine
                ' The pact row shows the military pact level in the same way.
                If dipPact = 0 Then d &= "-" Else If dipPact = 1 Then d &= "non-agression" Else If dipPact = 2 Then d &= "friendship" Else If dipPact = 3 Then d &= "victory"
                d &= vbNewLine

            Else
                'minor: display master/protector
                regEntry_ext = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "protector", 2)))
                ' These are read again with the same arguments as in the label step, so the value
                ' shown matches the label chosen there.
                regEntry2 = CInt(Val(game.Data.StringListObj(stringListRegVoteID).GetData2(0, regEntry, 1, "master", 2)))

                If regEntry2 > 0 Then
                    'vassal of a master
                    targetRegNr = game.HandyFunctionsObj.GetRegimeByID(regEntry2)
                    If targetRegNr = game.Data.Turn Then
                        d &= "You"
                    Else
                        ' Regime names are cut to 15 characters to fit the value column; shorter
                        ' names are kept whole.
                        d &= Left(game.Data.RegimeObj(targetRegNr).Name, 15)
                    End If
                ElseIf regEntry_ext > 0 Then
                    'protectee
                    targetRegNr = game.HandyFunctionsObj.GetRegimeByID(regEntry_ext)
                    If targetRegNr = game.Data.Turn Then
                        d &= "You"
                    Else
                        d &= Left(game.Data.RegimeObj(targetRegNr).Name, 15)
                    End If
                Else
                    d &= "-"
                End If
                d &= vbNewLine

            End If

            ' In debug mode, the target's id and slot are appended after the last value row. This
            ' line has no matching label, so it does not add to the height recorded in cY.
            If game.EventRelatedObj.Helper_IsDebug() Then d &= "ID=" & regEntry.ToString & ", Slot=" & game.HandyFunctionsObj.GetRegimeByID(regEntry).ToString
            ' Labels are drawn at availableX and values 95 pixels to the right, both from the same
            ' top. Only the label height is added to cY.
            cY += IO_AddTextAndReturnHeight(headline, availableX, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)
            IO_AddTextAndReturnHeight(d, availableX + 95, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)

            'dipstate
            dipClear = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, regEntry, 1, characterNr, 2, "dipClear", 3)))
            aiStoryMode = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, regEntry, 1, characterNr, 2, "aiStoryMode", 3)))
            aiLoveSingle = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, regEntry, 1, characterNr, 2, "aiLove", 3)))
            aiHatred = CInt(Val(game.Data.StringListObj(stringListRegTitheID).GetData3(0, regEntry, 1, characterNr, 2, "aiHatred", 3)))
            dipStateFinal = "UNKNOWN"
            tTypeFinal = 1
            ' A relation value of 1 toward regNr is shown as peace, refined by aiStoryMode. Modes
            ' 1 and 2 stay green, modes 3 and 4 turn blue and mode 5 turns red. For example,
            ' aiStoryMode = 4 gives "BLACKMAIL" with tTypeFinal 3, so BlueDark is used. Any other
            ' mode keeps PEACE in green.
            If game.Data.RegimeObj(game.Data.Turn).RegimeRel(regNr) = 1 Then
                dipStateFinal = "PEACE"
                tTypeFinal = 1
                If aiStoryMode = 1 Then dipStateFinal = "ALLIES"
                If aiStoryMode = 2 Then dipStateFinal = "FRIENDS"
                If aiStoryMode = 3 Then dipStateFinal = "COLD" : tTypeFinal = 3
                If aiStoryMode = 4 Then dipStateFinal = "BLACKMAIL" : tTypeFinal = 3
                If aiStoryMode = 5 Then dipStateFinal = "HOSTILE" : tTypeFinal = 2
            ElseIf regType = 2 Then
                'minor
                If dipClear = 1 Then
                    dipStateFinal = "AT WAR"
                    tTypeFinal = 2
                Else
                    dipStateFinal = "UNCLEAR"
                    tTypeFinal = 2
                End If
            ElseIf regType = 4 Then
                dipStateFinal = "UNCLEAR"
                tTypeFinal = 2
            Else
                dipStateFinal = "AT WAR"
                tTypeFinal = 2
            End If
            ' The leading newline puts the state word on the second text row, the REL row, 150
            ' pixels right of the block's left edge. Exactly one of these three calls draws,
            ' because tTypeFinal is always 1, 2 or 3.
            If tTypeFinal = 1 Then IO_AddTextAndReturnHeight(vbNewLine & dipStateFinal, availableX + 150, availableY, availableWidth, IO_ColNr.GreenDarker, IO_FontNr.Regular)
            If tTypeFinal = 2 Then IO_AddTextAndReturnHeight(vbNewLine & dipStateFinal, availableX + 150, availableY, availableWidth, IO_ColNr.Red, IO_FontNr.Regular)
            If tTypeFinal = 3 Then IO_AddTextAndReturnHeight(vbNewLine & dipStateFinal, availableX + 150, availableY, availableWidth, IO_ColNr.BlueDark, IO_FontNr.Regular)
            ' The debug love value is drawn 40 pixels below the block top in a small font, and
            ' only in the relation-1 case where aiLove has meaning for the label.
            If Helper_IsDebug() AndAlso game.Data.RegimeObj(game.Data.Turn).RegimeRel(regNr) = 1 Then
                dipStateFinal = "love=" & aiLoveSingle.ToString
                IO_AddTextAndReturnHeight(dipStateFinal, availableX + 150, availableY + 40, availableWidth, IO_ColNr.Black, IO_FontNr.Small)
            End If
            headline = vbNewLine & vbNewLine & vbNewLine & vbNewLine
            If regType = 1 Then headline &= vbNewLine & vbNewLine & vbNewLine
            d = vbNewLine & vbNewLine & vbNewLine & vbNewLine
            If regType = 1 Then d &= vbNewLine & vbNewLine & vbNewLine
            IO_AddTextAndReturnHeight(headline, availableX + 150, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)
            IO_AddTextAndReturnHeight(d, availableX + 230, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)

            ' The next section starts below the label column, which was measured into cY.
            availableY = cY

            'factiontype/species/faction
            If regType = 1 And False Then
                regEntry_ext = CInt(Val(game.Data.StringListObj(stringListRegID).GetData(0, regEntry, 2)))

                headline = "POLITICS" & vbNewLine
                d = ""
                If targetRegimeKnowledge >= 3 Then
                    If parliamentFlag = True Then d &= "Parliament"
                    If senateFlag = True Then d &= "Senate"
                    If politburoFlag = True Then d &= "Politburo"
                Else
                    d &= "Unknown"
                End If
                d &= vbNewLine

                headline &= "FACTIONS"
                If targetRegimeKnowledge >= 4 Then
                    Dim factionSortlist As New SimpleList
                    Dim targetRegimeContact_MTH As Integer = CInt(Val(game.Data.StringListObj(stringListRegID).GetData(0, regEntry, 13)))
                    For r = 0 To game.Data.StringListObj(stringListRegFacID).Length
                        If CInt(Val(game.Data.StringListObj(stringListRegFacID).Data(r, 3))) = regEntry Then
                            factionId = CInt(Val(game.Data.StringListObj(stringListRegFacID).Data(r, 0)))
                            targetRegimeContact = CInt(Val(game.Data.StringListObj(stringListRegFacID).Data(r, 12)))
                            regionCount = CInt(Val(game.Data.StringListObj(stringListRegFacID).Data(r, 11)))
                            k = regionCount
                            If targetRegimeContact = targetRegimeContact_MTH Then k += 1000
                            factionSortlist.Add(factionId, k, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next
                    factionSortlist.ReverseSort()
                    For k = 0 To factionSortlist.Counter
                        If k <= 2 Then
                            factionEntry = factionSortlist.Id(k)
                            factionSpeciesEntry = CInt(Val(game.Data.StringListObj(stringListRegFacID).GetData(0, factionEntry, 12)))
                            regionCount = CInt(Val(game.Data.StringListObj(stringListRegFacID).GetData(0, factionEntry, 11)))
                            regTitheBars = game.Data.StringListObj(stringListRegFacID).GetData(0, factionEntry, 4)
                            regTradeTreaties = game.Data.StringListObj(stringListRegFacID).GetData(0, factionEntry, 10)
                            factionPosEntry = CInt(Val(game.Data.StringListObj(stringListRegFacID).GetData(0, factionEntry, 6)))
                            tType = ""
                            If targetRegimeKnowledge >= 6 Then
                                If factionSpeciesEntry > 0 Then
                                    speciesName = game.Data.StringListObj(stringListAISpeciesID).GetData(0, factionSpeciesEntry, 3)
                                    tType &= "Percentage of last vote: " & regionCount.ToString & "%" & vbNewLine & "Is AI faction type " & factionSpeciesEntry.ToString & vbNewLine & vbNewLine
                                End If
                                If factionPosEntry > 0 Then
                                    tType &= "Faction leader is " & game.Data.StringListObj(stringListCharacterID).GetData(0, factionPosEntry, 3) & " " & _
                                        game.Data.StringListObj(stringListCharacterID).GetData(0, factionPosEntry, 4) & " (" & Helper_GetCharacterJobTitle(factionPosEntry, False, False) & ")." & vbNewLine & vbNewLine
                                End If
                                tType &= "FACTION PROFILE"
                                For r = 0 To game.Data.StringListObj(stringListFacProfileID).Length
                                    If CInt(Val(game.Data.StringListObj(stringListFacProfileID).Data(r, 0))) = factionEntry Then
                                        regionCount = CInt(Val(game.Data.StringListObj(stringListFacProfileID).Data(r, 2)))
                                        tType &= vbNewLine & game.Data.StringListObj(stringListFacProfileID).Data(r, 1) & " "
                                        If regionCount = 1 Then tType &= "---"
                                        If regionCount = 2 Then tType &= "--"
                                        If regionCount = 3 Then tType &= "-"
                                        If regionCount = 4 Then tType &= "+"
                                        If regionCount = 5 Then tType &= "++"
                                        If regionCount = 6 Then tType &= "+++"
                                    End If
                                Next
                                If k > 0 Then d &= ", "
                                d &= "<<" & regTradeTreaties & ";" & regTitheBars & ";" & tType & ">>"
                            Else
                                If k > 0 Then d &= ", "
                                d &= "<<" & regTradeTreaties & ";" & regTitheBars & ";You need 6 Recon Points on Regime to get more information>>"
                            End If
                        End If
                    Next
                Else
                    d &= "Unknown"
                End If
                IO_AddTextAndReturnHeight(headline, availableX + 0, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)
                IO_AddTextAndReturnHeight(d, availableX + 95, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)

                availableY = cY

            End If


        End If

        ' The addenda close the panel whether or not the detail block ran. The first is pulled up
        ' 2 pixels and drawn in a bigger font, then a 2-pixel gap precedes the second, both in the
        ' caller's colour.
        availableY -= 2
        availableY += IO_AddTextAndReturnHeight(finalAddendum1, availableX, availableY, availableWidth, finalAddendumCol, IO_FontNr.RegularBigger)
        availableY += 2
        availableY += IO_AddTextAndReturnHeight(finalAddendum2, availableX, availableY, availableWidth, finalAddendumCol, IO_FontNr.Regular)


    End Sub


    ''' <summary>
    ''' Unit panel. It draws only the unit's name header, or a placeholder when unitNr is -1,
    ''' followed by the addenda. unitNr is an index into game.Data.UnitObj, and the standalone and
    ''' embedded placement rules match the regime panel.
    ''' </summary>
    Public Sub Helper_Unit_Info_For_Cards(ByVal unitNr As Integer, _
                                        ByVal finalAddendum1 As String, ByVal finalAddendum2 As String, ByVal finalAddendumCol As IO_ColNr, _
                                            Optional ByVal existingX As Integer = -1, Optional ByVal existingY As Integer = -1, _
                                            Optional ByVal existingWidth As Integer = 250)

        Dim stringlistname As String = "SE_Data"

        Dim stringListIO_SEID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringListIO_SE As Integer = game.HandyFunctionsObj.GetStringListByID(stringListIO_SEID)
        Dim stringlistPresentID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim stringListRegID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 143, 0, 0))
        Dim stringListCharacterID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 196, 0, 0))
        Dim stringListRegID_Ext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 204, 0, 0))
        Dim stringListRegVoteID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 210, 0, 0))
        Dim stringListRegTradeTreatyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 288, 0, 0))
        Dim stringListRegTitheID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 275, 0, 0))
        Dim stringListRegEventID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 297, 0, 0))


        Dim headline As String
        Dim availableX As Integer
        Dim availableY As Integer
        Dim availableWidth As Integer


        If existingX < 0 Then
            IO_AddClear()
            availableX = 10
            ' The standalone origin ends at y = 8 (4 plus 4), a little higher than the regime
            ' panel's 12.
            availableY = 4
            availableWidth = 340
            availableY += 4
        Else
            availableX = existingX
            availableY = existingY
            availableWidth = existingWidth
        End If

        If unitNr > -1 Then
            headline = game.Data.UnitObj(unitNr).Name
        Else
            headline = "No Unit selected"
        End If
        ' The header's returned height plus a 6-pixel gap gives the top of the addendum area.
        availableY += IO_AddTextAndReturnHeight("unit: " & headline, availableX - 1, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        availableY += 6

        ' Subtracting 2 pixels here offsets part of the 6-pixel gap above, so the first addendum
        ' sits 4 pixels below the header.
        availableY -= 2
        availableY += IO_AddTextAndReturnHeight(finalAddendum1, availableX, availableY, availableWidth, finalAddendumCol, IO_FontNr.RegularBigger)
        ' The second addendum, and the 2-pixel gap before it, are skipped when it has 0 or 1
        ' characters. Reading Length requires finalAddendum2 not to be Nothing.
        If finalAddendum2.Length > 1 Then
            availableY += 2
            availableY += IO_AddTextAndReturnHeight(finalAddendum2, availableX, availableY, availableWidth, finalAddendumCol, IO_FontNr.Regular)
        End If

    End Sub


    ''' <summary>
    ''' Character panel. charId is the character's id used as the lookup key in the character list,
    ''' not a slot index. Columns 3 and 4 joined by a space form the headline, and the job title
    ''' from Helper_GetCharacterJobTitle is drawn as a second line before the addenda.
    ''' </summary>
    Public Sub Helper_Character_Info_For_Cards(ByVal charId As Integer, _
                                        ByVal finalAddendum1 As String, ByVal finalAddendum2 As String, ByVal finalAddendumCol As IO_ColNr, _
                                            Optional ByVal existingX As Integer = -1, Optional ByVal existingY As Integer = -1, _
                                            Optional ByVal existingWidth As Integer = 250)

        Dim stringlistname As String = "SE_Data"

        Dim stringListIO_SEID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringListIO_SE As Integer = game.HandyFunctionsObj.GetStringListByID(stringListIO_SEID)
        Dim stringlistPresentID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim stringListRegID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 143, 0, 0))
        Dim stringListCharacterID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 196, 0, 0))
        Dim stringListRegID_Ext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 204, 0, 0))
        Dim stringListRegVoteID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 210, 0, 0))
        Dim stringListRegTradeTreatyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 288, 0, 0))
        Dim stringListRegTitheID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 275, 0, 0))
        Dim stringListRegEventID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 297, 0, 0))

        Dim headline As String
        ' e starts empty, so with no character selected the job-title line is drawn with empty
        ' text and its 6-pixel gap is still added.
        Dim e As String = ""
        Dim availableX As Integer
        Dim availableY As Integer
        Dim availableWidth As Integer


        If existingX < 0 Then
            IO_AddClear()
            ' Standalone placement matches the unit panel: origin 10,8 and width 340, after
            ' clearing the output.
            availableX = 10
            availableY = 4
            availableWidth = 340
            availableY += 4
        Else
            availableX = existingX
            availableY = existingY
            availableWidth = existingWidth
        End If

        ' Only -1 or lower counts as "no leader"; any other value is passed straight to the
        ' character lookups.
        If charId > -1 Then
            headline = game.Data.StringListObj(stringListCharacterID).GetData(0, charId, 3) & " " & game.Data.StringListObj(stringListCharacterID).GetData(0, charId, 4)
            e = Helper_GetCharacterJobTitle(charId, False, False)
        Else
            headline = "No leader selected"
        End If
        availableY += IO_AddTextAndReturnHeight(headline, availableX - 1, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        availableY += 6

        ' The job title uses the regular font under the header, and its height advances availableY
        ' before the addenda.
        availableY += IO_AddTextAndReturnHeight(e, availableX - 1, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)
        availableY += 6

        availableY -= 2
        ' Same addendum spacing as the regime panel: the second addendum is drawn even when it is
        ' empty.
        availableY += IO_AddTextAndReturnHeight(finalAddendum1, availableX, availableY, availableWidth, finalAddendumCol, IO_FontNr.RegularBigger)
        availableY += 2
        availableY += IO_AddTextAndReturnHeight(finalAddendum2, availableX, availableY, availableWidth, finalAddendumCol, IO_FontNr.Regular)


    End Sub


    ''' <summary>
    ''' Zone panel. Unlike the other panels, it always clears the output and draws at 10,10 with a
    ''' wider 440-pixel width, with no embedding parameters. zoneId must be greater than 0 to count
    ''' as a zone, so 0 shows the placeholder. The panel has four rows: OWNER, TYPE, RECON and
    ''' SPIES.
    ''' </summary>
    Public Sub Helper_Zone_Info_For_Cards(ByVal zoneId As Integer, _
                                        ByVal finalAddendum1 As String, ByVal finalAddendum2 As String, ByVal finalAddendumCol As IO_ColNr)

        Dim stringlistname As String = "SE_Data"

        Dim stringListIO_SEID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringListIO_SE As Integer = game.HandyFunctionsObj.GetStringListByID(stringListIO_SEID)
        Dim stringlistPresentID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim stringListRegID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 143, 0, 0))
        Dim stringListZoneID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 123, 0, 0))
        Dim stringListRegID_Ext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 204, 0, 0))
        Dim stringListRegVoteID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 210, 0, 0))
        Dim stringListRegTradeTreatyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistname, 288, 0, 0))


        Dim characterNr As Integer
        Dim regEntry_ext As Integer

        Dim headline As String
        Dim e As String
        Dim availableX As Integer
        Dim availableY As Integer
        Dim availableWidth As Integer

        Dim targetVoteSystem As Integer

        IO_AddClear()
        availableX = 10
        availableY = 10
        availableWidth = 440

        If zoneId > 0 Then
            ' Column 7 of the zone row supplies the zone's display name.
            headline = game.Data.StringListObj(stringListZoneID).GetData(0, zoneId, 7)
        Else
            headline = "No zone selected"
        End If
        availableY += IO_AddTextAndReturnHeight("zone: " & headline, availableX, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        availableY += 8

        ' The viewing regime's id keys the zone's recon and spies rows, just as it keys regime
        ' relations in the regime panel.
        characterNr = game.Data.RegimeObj(game.Data.Turn).id
        If zoneId > 0 Then
            ' Column 8 holds the owner's regime id; GetRegimeByID turns it into the slot number
            ' regEntry for RegimeObj.
            Dim factionEntry As Integer = CInt(Val(game.Data.StringListObj(stringListZoneID).GetData(0, zoneId, 8)))
            Dim regEntry As Integer = game.HandyFunctionsObj.GetRegimeByID(factionEntry)
            ' Recon and spies are read with the viewer id, the zone id and a key name. Absent
            ' values read as 0 through Val.
            Dim targetRegimeContact As Integer = CInt(Val(game.Data.StringListObj(stringListRegTradeTreatyID).GetData3(0, characterNr, 1, zoneId, 2, "recon", 3)))
            Dim targetVoteLeader As Integer = CInt(Val(game.Data.StringListObj(stringListRegTradeTreatyID).GetData3(0, characterNr, 1, zoneId, 2, "spies", 3)))

            Dim cY As Integer
            cY = availableY
            ' The label rows fix the order of value lines that e must follow: owner name, type
            ' word, recon count, spies count.
            headline = "OWNER" & vbNewLine
            headline &= "TYPE" & vbNewLine
            headline &= "RECON" & vbNewLine
            headline &= "SPIES"


            ' A positive owner id means the zone is owned. Here regEntry_ext holds the owner's
            ' type from column 1 of its regime row: 1 shows Major, 2 shows Minor, and anything
            ' else leaves the TYPE row blank.
            If factionEntry > 0 Then
                regEntry_ext = CInt(Val(game.Data.StringListObj(stringListRegID).GetData(0, factionEntry, 1)))
                e = game.Data.RegimeObj(regEntry).Name
                targetVoteSystem = CInt(Val(game.Data.StringListObj(stringListZoneID).GetData(0, zoneId, 1)))
                ' When zone column 1 equals 2, the owner's slot is below 2 and the navy is
                ' enabled, the owner name is replaced. The new text is "None" plus the name of the
                ' main trade hub, looked up through two SE_Trade lists.
                If targetVoteSystem = 2 And regEntry < 2 And Helper_NavyEnabled() And zoneId > 0 Then
                    Dim stringListTradeString_SERSlotID As Integer = CheckStringlistID("SE_Trade", 253, 0, 0)
                    Dim stringListTradeString_SERSlot As Integer = game.HandyFunctionsObj.GetStringListByID(stringListTradeString_SERSlotID)
                    Dim stringListMainTradeHub_SERSlotID As Integer = CheckStringlistID("SE_Trade", 252, 0, 0)
                    Dim stringListMainTradeHub_SERSlot As Integer = game.HandyFunctionsObj.GetStringListByID(stringListMainTradeHub_SERSlotID)
                    Dim regEntry2 As Integer
                    ' Column 1 of the zone's row in the trade-string list gives the hub id. A
                    ' value of 0 or a missing entry shows "MTH: None" instead of a name.
                    regEntry2 = CInt(Val(game.Data.StringListObj(stringListTradeString_SERSlot).GetData(0, zoneId, 1)))
                    If regEntry2 > 0 Then
                        e = "None, MTH: " & game.Data.StringListObj(stringListMainTradeHub_SERSlot).GetData(0, regEntry2, 3)
                    Else
                        e = "None, MTH: None"
                    End If
                End If
                ' The debug zone id is appended on the owner line itself, so the row count stays
                ' the same.
                If game.EventRelatedObj.Helper_IsDebug() Then e &= " ZoneID=" & zoneId.ToString
                e &= vbNewLine
                If regEntry_ext = 1 Then e &= "Major"
                If regEntry_ext = 2 Then e &= "Minor"
            Else
                ' An unowned zone shows "-" for the owner and then an empty TYPE row, keeping four
                ' value lines.
                e = "-"
                e &= vbNewLine
            End If
            ' This newline ends the TYPE row in both branches, so RECON and SPIES land on the
            ' third and fourth lines.
            e &= vbNewLine
            e &= targetRegimeContact.ToString & vbNewLine
            e &= targetVoteLeader.ToString & vbNewLine

            ' Labels are drawn at availableX and values 70 pixels to the right. cY grows only by
            ' the label height, and availableY then jumps to that point.
            cY += IO_AddTextAndReturnHeight(headline, availableX, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)
            IO_AddTextAndReturnHeight(e, availableX + 70, availableY, availableWidth, IO_ColNr.Black, IO_FontNr.Regular)
            availableY = cY
        End If

        ' A 6-pixel gap comes before the addenda, and a 4-pixel gap separates the two. The second
        ' addendum is drawn even when it is empty.
        availableY += 6

        availableY += IO_AddTextAndReturnHeight(finalAddendum1, availableX, availableY, availableWidth, finalAddendumCol, IO_FontNr.RegularBigger)
        availableY += 4
        availableY += IO_AddTextAndReturnHeight(finalAddendum2, availableX, availableY, availableWidth, finalAddendumCol, IO_FontNr.Regular)
    End Sub


#End Region


End Class
