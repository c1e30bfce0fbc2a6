' Builds the Laws Overview screen for the regime whose turn it is: an intro paragraph, a row of
' filter check boxes and a table with one row per law. A first pass over the law definitions keeps
' each law whose requirement logic passes and marks it as enacted, possible or low virtus. The
' same pass records each faction's support score and a vote-share weighted average in a second
' list. The intro then reports the law cap, proposal pace and upkeep costs. A second pass reads
' the check box states back through UDS keys, uses them as filters, and writes the visible rows
' with per-cell tooltips into a shared table list that is drawn last.
Partial Public Class EventRelatedClass

#Region "DareToShare1"

    ''' <summary>
    ''' The two instance ids are not read here, and storyId is only written as a hidden STORYID
    ''' value on the screen. All lists are located again on each call through CheckStringlistID and
    ''' GetStringListByID, each resolved to an index into game.Data.StringListObj.
    ''' </summary>
    Sub ExecHardcodedStory_LawOverview(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim nr As Integer
        Dim costType As Integer
        Dim totalPara As Integer
        Dim idPara As Integer
        Dim virtusPara As Integer
        Dim menuOptCat1 As Integer
        Dim menuOptCat2 As Integer
        Dim menuOptCat3 As Integer
        Dim menuOptCat4 As Integer
        Dim menuOptCat9 As Integer
        Dim valueStringID_SE_data As String = "SE_Data"
        Dim menuOpt1 As Integer
        Dim menuOpt2 As Integer
        Dim menuOpt3 As Integer
        Dim idInfolabel As Integer
        Dim menuOptCheck As Integer
        Dim idCost As Integer
        ' Holds intent entries: Id is the law number, Weight the score, and Data1 either a faction
        ' number for a single faction's score or 0 for the weighted average of all factions.
        Dim listDeviation As SimpleList
        Dim tmp As Integer
        Dim idx As Integer
        Dim idx2 As Integer
        Dim maxLaws As Integer
        Dim newCallLawsMode As Integer
        Dim hasPoliticalBody As Boolean
        Dim xPosStart As Integer
        Dim lawsPace As Integer
        Dim bodyRequestName As String
        Dim valueStringID_SE_politics As String = "SE_Politics"
        Dim currentPlayerNr As Integer
        Dim idProfile As Integer
        Dim introText As String
        Dim stateText As String
        Dim lawText As String
        Dim fundingText As String
        Dim labelText As String
        Dim labelText2 As String
        Dim categoryText As String
        Dim intentText As String
        Dim requirementText As String
        Dim tooltipText As String
        Dim categoryTooltip As String
        Dim intentTooltip As String
        Dim idCharPoliticalBody As Integer
        Dim useStringID_SE_IO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' The id of the regime whose turn it is; the regime stats, bodies, law state, faction and
        ' upkeep lookups below are all keyed by it.
        idProfile = game.Data.RegimeObj(game.Data.Turn).id
        Dim listAssets As Integer
        Dim listIDTurn As Integer
        Dim listIDBases As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 372, 0, 0))
        Dim listIDBlocks As Integer
        Dim listIDPollution As Integer
        Dim listIDFactions As Integer
        Dim idPolitics As Integer
        Dim idBlock As Integer
        Dim idList As Integer
        Dim listIDRegel As Integer
        Dim listIDReligion As Integer
        Dim listIDRechte As Integer
        Dim listIDPolitics As Integer
        Dim listIDProfile As Integer
        Dim listIDBodies As Integer
        Dim listIDRegimeStats As Integer
        Dim idLawPara As Integer
        Dim listIDGrowth As Integer
        Dim listIDSexuality As Integer
        Dim listIDDemo As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 191, 0, 0))
        listIDBlocks = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 196, 0, 0))
        listIDProfile = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 204, 0, 0))
        listIDDemo = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 191, 0, 0))
        Dim listIDLaws As Integer
        Dim listIDPropaganda As Integer
        Dim listIDChars As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 123, 0, 0))
        listAssets = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 148, 0, 0))
        listIDTurn = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 144, 0, 0))
        listIDRegel = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 184, 0, 0))
        listIDRechte = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 185, 0, 0))
        listIDLaws = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 189, 0, 0))
        listIDPolitics = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 188, 0, 0))
        listIDReligion = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 186, 0, 0))
        listIDPropaganda = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 190, 0, 0))
        listIDSexuality = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 187, 0, 0))
        listIDFactions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(valueStringID_SE_data, 200, 0, 0))
        listIDGrowth = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(valueStringID_SE_data, 143, 0, 0))
        listIDRegimeStats = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(valueStringID_SE_data, 210, 0, 0))
        listIDPollution = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(valueStringID_SE_data, 306, 0, 0))
        ' The law definition list: column 0 is the law number, 2 the name, 4 a requirement logic
        ' string, 6 a virtus threshold, 7 and 8 the core and secondary profiles, 9 the
        ' description, 10 the effects, 11 the cost type, and 13 to 20 the voter block attitudes.
        idList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(valueStringID_SE_politics, 572, 0, 0))
        ' The law state list, searched below by law number, regime id and the value 1; its column
        ' 3 value is stored as the list entry's weight.
        idLawPara = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(valueStringID_SE_politics, 573, 0, 0))
        idPolitics = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(valueStringID_SE_data, 169, 0, 0))
        idBlock = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(valueStringID_SE_data, 168, 0, 0))

        ' Widens the law state list to at least ten columns by adding NomNow at index 8 and then
        ' NomEndTurn at index 9. The order matters, because the second check only passes once the
        ' first column has been added.
        If game.Data.StringListObj(idLawPara).Width < 9 Then game.Data.StringListObj(idLawPara).AddCol(8, "NomNow")
        If game.Data.StringListObj(idLawPara).Width < 10 Then game.Data.StringListObj(idLawPara).AddCol(9, "NomEndTurn")

        Dim localList As StringListClass
        Dim idTable As Integer
        Dim isParliament As Boolean
        Dim isPolitburo As Boolean
        Dim isSenate As Boolean
        Dim resultPara As Integer
        Dim costBP2 As Integer
        Dim resultPara2 As Integer
        Dim costPP2 As Integer
        Dim resultPara3 As Integer
        Dim costC2 As Integer
        Dim checkInit As Integer
        Dim attitudePara As Integer
        Dim tableHeight As Integer
        Dim xPos2 As Integer
        Dim yPos As Integer

        ' Indexes 1 to 8 line up with definition columns 13 to 20 through idx2 - 12, so column 13
        ' prints as Population and column 20 as Militia; slots 0, 9 and 10 are never reached by
        ' that loop.
        Dim voterBlockNames(10) As String
        voterBlockNames(0) = ""
        voterBlockNames(1) = "Population"
        voterBlockNames(2) = "Worker"
        voterBlockNames(3) = "Apparatchik"
        voterBlockNames(4) = "Soldiers"
        voterBlockNames(5) = "Traders"
        voterBlockNames(6) = "Leaders"
        voterBlockNames(7) = "Cabinet Leaders"
        voterBlockNames(8) = "Militia"
        voterBlockNames(9) = ""

        ' The regime's current virtus from its row in the regime stats list. It is compared with
        ' ten times a law's virtus threshold to tell possible laws from low-virtus ones.
        Dim virtusLegalResourcesPara As Integer = Val(game.Data.StringListObj(listIDRegimeStats).GetData2(0, idProfile, 1, "virtus", 2))

        Dim listLaws As New SimpleList

        idCharPoliticalBody = Helper_GetCharacterId(idProfile, 8, 0, 0, -1)
        hasPoliticalBody = False

        'check cabinet/politburo/senate
        listIDBodies = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(valueStringID_SE_data, 388, 0, 0))
        ' Each lookup searches the bodies list for a row with 11, 28 or 29 and this regime's id. A
        ' result of -1 means no match, so each flag is set only when a matching row exists.
        resultPara = Val(game.Data.StringListObj(listIDBodies).FindRow2(1, 11, 0, idProfile))
        resultPara2 = Val(game.Data.StringListObj(listIDBodies).FindRow2(1, 28, 0, idProfile))
        resultPara3 = Val(game.Data.StringListObj(listIDBodies).FindRow2(1, 29, 0, idProfile))
        If resultPara > -1 Then isParliament = True
        If resultPara2 > -1 Then isSenate = True
        If resultPara3 > -1 Then isPolitburo = True

        introText = ""
        bodyRequestName = ""
        If isParliament = True Then bodyRequestName = "Parliament"
        If isSenate = True Then bodyRequestName = "Senate"
        If isPolitburo = True Then bodyRequestName = "Politburo"

        IO_AddHidden("STORYID", storyId)

        idInfolabel = CheckGetEventByLib("SE_Present", 517, 0, 0)

        introText = "Laws Overview"

        ' yPos accumulates the height of everything placed so far, so each later element is drawn
        ' below the one before it.
        yPos += Helper_TextIntro(introText, 1, 0, 0)
        listLaws = New SimpleList
        listDeviation = New SimpleList

        Dim categoryPara As Integer
        Dim weightedScore As Integer
        Dim totalWeight As Integer
        Dim idLaw As Integer
        Dim showLaw As Boolean
        Dim costTypeText As String
        Dim nomNow As Integer
        Dim nomEndTurn As Integer
        Dim stateInfoText As String
        Dim supportScore As ModifierPlusText

        ' First pass. listLaws gets one entry per kept law: Id is the law number, Weight the
        ' stored state value, Data1 the state (1 enacted, 0 possible, -1 low virtus) and Data2 the
        ' category.
        For idx = 0 To game.Data.StringListObj(idList).Length
            nr = Val(game.Data.StringListObj(idList).Data(idx, 0))
            ' Rows with a law number of zero or less, blank rows among them, are skipped.
            If nr <= 0 Then Continue For

            virtusPara = Val(game.Data.StringListObj(idList).Data(idx, 6))
            requirementText = game.Data.StringListObj(idList).Data(idx, 4)

            resultPara = 1
            ' A requirement string of length 0 or 1 counts as none and leaves resultPara at 1, so
            ' the law is kept. A longer string is evaluated against the block and politics lists,
            ' and the law is kept only for a result above 0.
            If requirementText.Length > 1 Then
                resultPara = game.EventRelatedObj.CheckLogicStringStart(game.Data.StringListObj(idBlock).ID, game.Data.StringListObj(idPolitics).ID, requirementText, 0, Nothing)
            End If
            If resultPara > 0 Then
                categoryPara = 0
                ' The category comes from the hundreds of the law number: 245 gives 2 (Tough) and
                ' 930 gives 9 (Constitutional). Numbers below 100 or from 500 to 899 stay at
                ' category 0, which no category box filters and which leaves the category cell
                ' empty.
                If nr >= 100 And nr <= 199 Then categoryPara = 1
                If nr >= 200 And nr <= 299 Then categoryPara = 2
                If nr >= 300 And nr <= 399 Then categoryPara = 3
                If nr >= 400 And nr <= 499 Then categoryPara = 4
                If nr >= 900 And nr <= 999 Then categoryPara = 9

                ' Any matching state row marks the law as enacted, whatever its column 3 value;
                ' that value only becomes the entry's weight.
                resultPara = game.Data.StringListObj(idLawPara).FindRow3(0, nr, 1, idProfile, 2, 1)
                If resultPara > -1 Then
                    resultPara2 = Val(game.Data.StringListObj(idLawPara).Data(resultPara, 3)) ' 1=enable, 0=can be enabled, -1=is lower than it should - virtus dependent so different every turn
                    listLaws.Add(nr, resultPara2, 1, categoryPara, 0, 0, 0, True, False)
                Else
                    ' For a law that is not enacted, a threshold of 0 always counts as possible.
                    ' Otherwise the law is possible only while ten times its threshold exceeds the
                    ' regime's virtus. With threshold 5, virtus 40 gives 50 > 40 and a possible
                    ' law, while virtus 60 makes it Low Virtus.
                    If virtusPara = 0 Or virtusPara * 10 > virtusLegalResourcesPara Then 'virtus
                        listLaws.Add(nr, 0, 0, categoryPara, 0, 0, 0, True, False)
                    Else
                        listLaws.Add(nr, 0, -1, categoryPara, 0, 0, 0, True, False)
                    End If
                End If

                ' The law number is kept in idLaw because nr is overwritten with each faction
                ' number inside the loop below.
                idLaw = nr
                weightedScore = 0
                totalWeight = 0

                ' check the members of this group
                For idx2 = 0 To game.Data.StringListObj(listIDFactions).Length
                    ' Only factions of this regime (column 3) with a positive vote share in column
                    ' 11 count, and that share is the faction's weight in the average.
                    idPara = Val(game.Data.StringListObj(listIDFactions).Data(idx2, 3))
                    If idPara <> idProfile Then Continue For

                    totalPara = Val(game.Data.StringListObj(listIDFactions).Data(idx2, 11))
                    If totalPara <= 0 Then Continue For

                    resultPara2 += 1
                    lawText &= ControlChars.NewLine
                    categoryText &= ControlChars.NewLine
                    intentText &= ControlChars.NewLine
                    requirementText &= ControlChars.NewLine

                    nr = Val(game.Data.StringListObj(listIDFactions).Data(idx2, 0))

                    ' Each faction's score for the law becomes its own listDeviation entry with
                    ' the faction number as Data1; the intent tooltip reads these entries back
                    ' later.
                    supportScore = republicaObj.Helper_FactionLawSupportScore(nr, idLaw)
                    resultPara = supportScore.moddy
                    listDeviation.Add(idLaw, resultPara, nr, 0, 0, 0, 0, False, False)

                    ' Accumulates scores weighted by vote share. For example, shares 60 and 40
                    ' with scores +10 and -5 give (600 - 200) / 100 = 4.
                    weightedScore += resultPara * totalPara
                    totalWeight += totalPara
                Next
                If totalWeight > 0 Then
                    ' The /= divides as floating point and converts back to Integer with
                    ' round-half-to-even, so 350 / 100 gives 4 and 250 / 100 gives 2. When no
                    ' faction qualifies, no division happens and the average is 0.
                    weightedScore /= totalWeight
                Else
                    weightedScore = 0
                End If

                ' The average is stored with Data1 0 so it stays apart from the per-faction
                ' entries. The display pass looks it up with 0 as its second key.
                listDeviation.Add(idLaw, weightedScore, 0, 0, 0, 0, 0, False, False)

            End If

        Next

        introText = "An overview of all Laws. "

        ' maxLaws and lawsPace are only reported in the intro text; nothing on this screen
        ' enforces them.
        maxLaws = Val(game.Data.StringListObj(listIDRegimeStats).GetData2(0, idProfile, 1, "maxLaws", 2))
        lawsPace = Val(game.Data.StringListObj(listIDRegimeStats).GetData2(0, idProfile, 1, "lawsPace", 2))
        introText &= "Current max number of Laws is: " & maxLaws.ToString & ". On average every " & lawsPace.ToString & " rounds a new Law will be proposed."

        ' Rows 31, 32 and 33 of the bases list hold this regime's BP, PP and credit upkeep. Column
        ' 4 is the amount shown as paid, and column 5 is the required amount, read only when the
        ' list is wide enough.
        resultPara = Val(game.Data.StringListObj(listIDBases).GetData2(0, idProfile, 1, 31, 4))
        resultPara2 = Val(game.Data.StringListObj(listIDBases).GetData2(0, idProfile, 1, 32, 4))
        resultPara3 = Val(game.Data.StringListObj(listIDBases).GetData2(0, idProfile, 1, 33, 4))
        costBP2 = 0
        costPP2 = 0
        costC2 = 0

        If game.Data.StringListObj(listIDBases).Width >= 5 Then
            costBP2 = Val(game.Data.StringListObj(listIDBases).GetData2(0, idProfile, 1, 31, 5))
            costPP2 = Val(game.Data.StringListObj(listIDBases).GetData2(0, idProfile, 1, 32, 5))
            costC2 = Val(game.Data.StringListObj(listIDBases).GetData2(0, idProfile, 1, 33, 5))
        End If

        checkInit = 0 '0 = no cost text yet, 1= cost text
        introText &= " Law Upkeep, at start turn, cost us: "
        ' A resource is listed when either its paid or its required amount is positive, and a
        ' required amount above the paid one adds a shortfall note.
        If resultPara > 0 Or costBP2 > 0 Then
            introText &= resultPara.ToString & " BP"
            checkInit = 1
        End If

        If costBP2 > resultPara Then
            introText &= " (of " & costBP2.ToString & " BP required)"
        End If

        If resultPara2 > 0 Or costPP2 > 0 Then
            ' The comma goes only before the second and later parts. For example, BP 3 of 5, no PP
            ' and Crd 2 of 2 produce "3 BP (of 5 BP required), 2 Crd".
            If checkInit = 1 Then introText &= ", "
            introText &= resultPara2.ToString & " PP"
            checkInit = 1

            If costPP2 > resultPara2 Then
                introText &= " (of " & costPP2.ToString & " PP required)"
            End If
        End If

        If resultPara3 > 0 Or costC2 > 0 Then
            If checkInit = 1 Then introText &= ", "
            introText &= resultPara3.ToString & " Crd"
            checkInit = 1
            If costC2 > resultPara3 Then
                introText &= " (of " & costC2.ToString & " Crd required)"
            End If
        End If
        ' When no resource had any upkeep, the sentence ends in "nothing".
        If checkInit = 0 Then introText &= "nothing"

        introText &= ". Note that you can click any Law in the overview to get a detailed Law Popup with the option to Call for a Vote yourself (either enact or retract)."

        ' The text wraps at 560 pixels, and the returned height plus 10 pixels of spacing moves
        ' yPos below it.
        yPos += IO_AddTextAndReturnHeight(introText, 0, yPos, 560, IO_ColNr.Black, IO_FontNr.Regular)
        yPos += 10

#Region "UDS"

        ' While NEWCALLLAWS1 reads 0, the default box states below are applied. The screen then
        ' writes NEWCALLLAWS1 = 1 as a hidden value.
        newCallLawsMode = Val(CheckUDSKey("NEWCALLLAWS1", "", 0, 0))
        IO_AddHidden("NEWCALLLAWS1", 1)
        menuOptCheck = 1
        idInfolabel = 1
        ' Turns on the editor's inside-tab open mode with a fresh list holding a single entry for
        ' id 1.
        With game.EditObj
            .UdsInsideTabOpenMode = True
            .udsInsideTabOpenModeList = New SimpleList
            .udsInsideTabOpenModeList.Add(idInfolabel, 1, 0, 0, 0, 0, 0, True, False)
        End With
        menuOpt1 = 0
        menuOpt1 = Val(CheckUDSKey("ENACT", "", 0, 0))
        If menuOpt1 < 0 Then menuOpt1 = 0 'indicates this is a new menu!
        menuOpt2 = 0
        menuOpt2 = Val(CheckUDSKey("ENACT2", "", 0, 0))
        If menuOpt2 < 0 Then menuOpt2 = 0 'indicates this is a new menu!
        menuOpt3 = 0
        menuOpt3 = Val(CheckUDSKey("ENACT3", "", 0, 0))
        If menuOpt3 < 0 Then menuOpt3 = 0 'indicates this is a new menu!
        'categories
        menuOptCat1 = 0
        menuOptCat1 = Val(CheckUDSKey("CATY", "", 0, 0))
        If menuOptCat1 < 0 Then menuOptCat1 = 0 'indicates this is a new menu!
        menuOptCat2 = 0
        menuOptCat2 = Val(CheckUDSKey("CATY2", "", 0, 0))
        If menuOptCat2 < 0 Then menuOptCat2 = 0 'indicates this is a new menu!
        menuOptCat3 = 0
        menuOptCat3 = Val(CheckUDSKey("CATY3", "", 0, 0))
        If menuOptCat3 < 0 Then menuOptCat3 = 0 'indicates this is a new menu!
        menuOptCat4 = 0
        menuOptCat4 = Val(CheckUDSKey("CATY4", "", 0, 0))
        If menuOptCat4 < 0 Then menuOptCat4 = 0 'indicates this is a new menu!
        menuOptCat9 = 0
        menuOptCat9 = Val(CheckUDSKey("CATY9", "", 0, 0))
        If menuOptCat9 < 0 Then menuOptCat9 = 0 'indicates this is a new menu!
        ' Defaults for a fresh screen: enacted laws and all five categories are shown, while
        ' possible and low-virtus laws stay hidden until ticked.
        If newCallLawsMode = 0 Then
            menuOpt1 = 1
            menuOptCat1 = 1
            menuOptCat2 = 1
            menuOptCat3 = 1
            menuOptCat4 = 1
            menuOptCat9 = 1
        End If

        ' xPos2 has not been assigned before this point, so both rows of boxes start at x 0.
        xPosStart = xPos2
        tmp = 0
        tmp = 0
        ' Each flag takes its current value from the same UDS key read above. Boxes sit 120 pixels
        ' apart, with the label 40 pixels to the right and 7 pixels higher.
        IO_AddFlag(xPos2, yPos, "Show Enacted Laws in the list below", "ENACT", 1, tmp, menuOpt1, 1, menuOptCheck)
        IO_AddText("Enacted Laws", xPos2 + 40, yPos - 7, 90, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xPos2 += 120

        tmp = 0
        IO_AddFlag(xPos2, yPos, "Show Laws that could be enacted", "ENACT2", 1, tmp, menuOpt2, 2, menuOptCheck)
        IO_AddText("Possible Laws", xPos2 + 40, yPos - 7, 90, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xPos2 += 120

        tmp = 0
        IO_AddFlag(xPos2, yPos, "Show Laws that are require Virtus to be lower than it currently is. The boundary is fuzzy however and they can still be proposed by your Political Body if some Faction is really ideological.", "ENACT3", 1, tmp, menuOpt3, 3, menuOptCheck)
        IO_AddText("Lower Virtus Laws", xPos2 + 40, yPos - 7, 140, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xPos2 = xPosStart

        ' The category boxes go 45 pixels below the state boxes, and the table starts 50 pixels
        ' below the category boxes.
        yPos += 45

        tmp = 0
        IO_AddFlag(xPos2, yPos, "Show Laws of the Social category", "CATY", 1, tmp, menuOptCat1, 4, menuOptCheck)
        IO_AddText("Social Laws", xPos2 + 40, yPos - 7, 90, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xPos2 += 120

        tmp = 0
        IO_AddFlag(xPos2, yPos, "Show Laws of the Tough category", "CATY2", 1, tmp, menuOptCat2, 5, menuOptCheck)
        IO_AddText("Tough Laws", xPos2 + 40, yPos - 7, 60, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xPos2 += 120

        tmp = 0
        IO_AddFlag(xPos2, yPos, "Show Laws of the Popular category", "CATY3", 1, tmp, menuOptCat3, 6, menuOptCheck)
        IO_AddText("Popular Laws", xPos2 + 40, yPos - 7, 90, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xPos2 += 120

        tmp = 0
        IO_AddFlag(xPos2, yPos, "Show Laws of the Militia category", "CATY4", 1, tmp, menuOptCat4, 7, menuOptCheck)
        IO_AddText("Militia Laws", xPos2 + 40, yPos - 7, 90, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xPos2 += 120

        tmp = 0
        IO_AddFlag(xPos2, yPos, "Show Laws of the Constitutional category", "CATY9", 1, tmp, menuOptCat9, 8, menuOptCheck)
        IO_AddText("Const. Laws", xPos2 + 40, yPos - 7, 90, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xPos2 += 120

        yPos += 50

        xPos2 = xPosStart

#End Region

        'table new
        idTable = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        ' The table data lives in a shared SE_IO list that is cleared and rebuilt on every call,
        ' so rows from an earlier render do not remain.
        localList = game.Data.StringListObj(idTable)
        localList.Clear()
        localList.AddCol(0, "STATE".ToUpper)
        localList.AddCol(1, "Law".ToUpper)
        localList.AddCol(2, "Category".ToUpper)
        localList.AddCol(3, "Cost".ToUpper)
        localList.AddCol(4, "Intent".ToUpper)
        localList.AddCol(5, "Funding".ToUpper)

        ' Only the intent column is typed as a number; no type is set for the funding column here.
        localList.ColValueType(0) = NewEnums.LibVarValueType.Text
        localList.ColValueType(1) = NewEnums.LibVarValueType.Text
        localList.ColValueType(2) = NewEnums.LibVarValueType.Text
        localList.ColValueType(3) = NewEnums.LibVarValueType.Text
        localList.ColValueType(4) = NewEnums.LibVarValueType.Number

        ' The column widths add up to 800 pixels, inside the 820-pixel table drawn at the end.
        localList.ColWidth(0) = 100
        localList.ColWidth(1) = 420
        localList.ColWidth(2) = 80
        localList.ColWidth(3) = 60
        localList.ColWidth(4) = 60
        localList.ColWidth(5) = 80

        currentPlayerNr = game.Data.RegimeObj(game.Data.Turn).id
        idCost = CheckGetEventByLib("SE_Present", 1759, 0, 0)

        ' Second pass: each collected law becomes a table row unless the check boxes filter it
        ' out.
        For idx = 0 To listLaws.Counter
            stateText = ""
            lawText = ""
            categoryText = ""
            resultPara3 = 0

            intentTooltip = "Mouse over"

            costTypeText = ""

            ' The shown state comes from Data1: 1 is ENACTED, -1 is Low Virtus, and anything else
            ' is POSSIBLE.
            If listLaws.Data1(idx) = 1 Then
                stateText = "ENACTED"
            ElseIf listLaws.Data1(idx) = -1 Then
                stateText = "Low Virtus"
            Else
                stateText = "POSSIBLE"
            End If

            ' The name and threshold are looked up again by law number. A threshold above 0 is
            ' appended to the name, so 5 shows as " (virtus<5)".
            lawText = game.Data.StringListObj(idList).GetData(0, listLaws.Id(idx), 2)
            virtusPara = Val(game.Data.StringListObj(idList).GetData(0, listLaws.Id(idx), 6))
            If virtusPara > 0 Then
                lawText &= " (virtus<" & virtusPara.ToString & ")"
            End If
            If listLaws.Data2(idx) = 1 Then
                categoryText = "Social"
            ElseIf listLaws.Data2(idx) = 2 Then
                categoryText = "Tough"
            ElseIf listLaws.Data2(idx) = 3 Then
                categoryText = "Popular"
            ElseIf listLaws.Data2(idx) = 4 Then
                categoryText = "Militia"
            ElseIf listLaws.Data2(idx) = 9 Then
                categoryText = "Const."
            End If

            resultPara3 = 0

            ' A law is hidden when either its state box or its category box is unticked, so it
            ' must pass both to appear. Category 0 laws answer only to the state boxes.
            showLaw = True
            If listLaws.Data1(idx) = 1 And menuOpt1 = 0 Then showLaw = False
            If listLaws.Data1(idx) = 0 And menuOpt2 = 0 Then showLaw = False
            If listLaws.Data1(idx) = -1 And menuOpt3 = 0 Then showLaw = False
            If listLaws.Data2(idx) = 1 And menuOptCat1 = 0 Then showLaw = False
            If listLaws.Data2(idx) = 2 And menuOptCat2 = 0 Then showLaw = False
            If listLaws.Data2(idx) = 3 And menuOptCat3 = 0 Then showLaw = False
            If listLaws.Data2(idx) = 4 And menuOptCat4 = 0 Then showLaw = False
            If listLaws.Data2(idx) = 9 And menuOptCat9 = 0 Then showLaw = False

            If showLaw Then
                ' This is the weighted average stored in the first pass; a law without such an
                ' entry shows intent 0.
                resultPara3 = listDeviation.FindNr(listLaws.Id(idx), 0, -1, -1, -1, -1)
                If resultPara3 > -1 Then
                    resultPara3 = listDeviation.Weight(resultPara3)
                Else
                    resultPara3 = 0
                End If

                ' The law tooltip shows the uppercase name with its number, then the description,
                ' effects, both profiles and the voter block attitudes.
                tooltipText = lawText.ToUpper & " (" & listLaws.Id(idx).ToString & ")"

                tooltipText &= ControlChars.NewLine & ControlChars.NewLine
                tooltipText &= game.Data.StringListObj(idList).GetData(0, listLaws.Id(idx), 9)
                tooltipText &= ControlChars.NewLine & ControlChars.NewLine
                tooltipText &= "EFFECTS: " & game.Data.StringListObj(idList).GetData(0, listLaws.Id(idx), 10)
                tooltipText &= ControlChars.NewLine & ControlChars.NewLine
                labelText = game.Data.StringListObj(idList).GetData(0, listLaws.Id(idx), 7)
                labelText2 = game.Data.StringListObj(idList).GetData(0, listLaws.Id(idx), 8)
                tooltipText &= "Core Profile: " & labelText.ToUpper & ControlChars.NewLine & "Secondary Profile: " & labelText2.ToUpper
                tooltipText &= ControlChars.NewLine & ControlChars.NewLine
                tooltipText &= "Voterblock attitudes towards Law:" & ControlChars.NewLine
                idx2 = 13
                Do
                    ' Only non-zero attitudes are listed, positive ones with a leading "+"; for
                    ' example, a value of 2 in column 14 prints "Worker: +2".
                    attitudePara = Val(game.Data.StringListObj(idList).GetData(0, listLaws.Id(idx), idx2))
                    If attitudePara <> 0 Then
                        tooltipText &= voterBlockNames(idx2 - 12) & ": "
                        If attitudePara > 0 Then
                            tooltipText &= "+" & attitudePara.ToString
                        End If
                        If attitudePara <= 0 Then
                            tooltipText &= attitudePara.ToString
                        End If
                        tooltipText &= ControlChars.NewLine
                    End If
                    idx2 += 1
                Loop Until idx2 > 20
                intentTooltip = "AVERAGE FACTION INTENT: "
                If resultPara3 > 0 Then
                    intentTooltip &= "+"
                End If
                intentTooltip &= resultPara3.ToString

                ' Adds one line per faction entry for this law, using the faction's column 4 and
                ' column 10 texts and its vote share from column 11. The faction's score is
                ' fetched again by law and faction number.
                For idx2 = 0 To listDeviation.Counter
                    If listDeviation.Id(idx2) = listLaws.Id(idx) And listDeviation.Data1(idx2) > 0 Then
                        labelText = game.Data.StringListObj(listIDFactions).GetData(0, listDeviation.Data1(idx2), 4)
                        labelText2 = game.Data.StringListObj(listIDFactions).GetData(0, listDeviation.Data1(idx2), 10)
                        totalPara = Val(game.Data.StringListObj(listIDFactions).GetData(0, listDeviation.Data1(idx2), 11))

                        resultPara = listDeviation.FindNr(listLaws.Id(idx), listDeviation.Data1(idx2), -1, -1, -1, -1)
                        If resultPara > -1 Then
                            resultPara = listDeviation.Weight(resultPara)

                            intentTooltip &= ControlChars.NewLine
                            intentTooltip &= labelText & " (" & labelText2 & " has " & totalPara.ToString & "% of vote): "
                            If resultPara > 0 Then
                                intentTooltip &= "+"
                            End If
                            intentTooltip &= resultPara.ToString & " Intent."
                        End If
                    End If
                Next

                ' Each category gets a heading and an explanation; category 0 leaves only "LAW
                ' CATEGORY: ".
                categoryTooltip = "LAW CATEGORY: "
                If listLaws.Data2(idx) = 1 Then
                    categoryTooltip &= "Social Laws".ToUpper
                    categoryTooltip &= ControlChars.NewLine
                    categoryTooltip &= "Social Laws are desired by Factions with high Mind and Government Profiles."
                ElseIf listLaws.Data2(idx) = 2 Then
                    categoryTooltip &= "Tough Laws".ToUpper
                    categoryTooltip &= ControlChars.NewLine
                    categoryTooltip &= "Tough Laws are desired by Factions with high Fist and Enforcement Profiles."
                ElseIf listLaws.Data2(idx) = 3 Then
                    categoryTooltip &= "Popular Laws".ToUpper
                    categoryTooltip &= ControlChars.NewLine
                    categoryTooltip &= "Popular Laws are desired by Factions with high Heart and Commerce Profiles."
                ElseIf listLaws.Data2(idx) = 4 Then
                    categoryTooltip &= "Militia Laws".ToUpper
                    categoryTooltip &= ControlChars.NewLine
                    categoryTooltip &= "Militia Laws are desired by Factions with a high Militia Profile."
                ElseIf listLaws.Data2(idx) = 9 Then
                    categoryTooltip &= "Constitutional Laws".ToUpper
                    categoryTooltip &= ControlChars.NewLine
                    categoryTooltip &= "Constitutional Laws can be desired to ensure that a certain Political System will not be changed (non-violently)."
                End If

                ' Column 11 of the definition picks the upkeep resource. Any other value shows
                ' None and leaves the cost cell's tooltip empty.
                costType = Val(game.Data.StringListObj(idList).GetData(0, listLaws.Id(idx), 11))
                stateInfoText = ""
                If costType = 1 Then
                    costTypeText = "BP"
                    stateInfoText = "If Law is active every start of round you pay Bureaucratic Points for the Law Upkeep."
                ElseIf costType = 2 Then
                    costTypeText = "PP"
                    stateInfoText = "If Law is active every start of round you pay Political Points for the Law Upkeep."
                ElseIf costType = 3 Then
                    costTypeText = "Crd"
                    stateInfoText = "If Law is active every start of round you pay Credits for the Law Upkeep."
                Else
                    costTypeText = "None"
                End If
                fundingText = ""
                labelText = ""
                ' Both nominal values come from the law state row for this law and the current
                ' regime. If a read comes back empty, Val makes it 0, which the checks below treat
                ' as funded.
                nomNow = Val(game.Data.StringListObj(idLawPara).GetData2(0, listLaws.Id(idx), 1, currentPlayerNr, 9))
                nomEndTurn = Val(game.Data.StringListObj(idLawPara).GetData2(0, listLaws.Id(idx), 1, currentPlayerNr, 10))

                ' For enacted laws the pair (now, end of turn) maps to Okay (0,0), Okay* (0,1),
                ' NOMINAL (1,1) and NOMINAL* (1,0), and any other pair gives Unknown. The asterisk
                ' marks a change due at end of turn. Laws that are not enacted show "-".
                If listLaws.Data1(idx) = 1 Then
                    If nomNow = 0 And nomEndTurn = 0 Then
                        fundingText = "Okay"
                        labelText = "The Law is funded and all is well."
                    ElseIf nomNow = 0 And nomEndTurn = 1 Then
                        fundingText = "Okay*"
                        labelText = "The Law is not funded. It is still active but will turn Nominal at end of turn."
                    ElseIf nomNow = 1 And nomEndTurn = 1 Then
                        fundingText = "NOMINAL"
                        labelText = "The Law is not funded. It is currently Nominal and will stay so."
                    ElseIf nomNow = 1 And nomEndTurn = 0 Then
                        fundingText = "NOMINAL*"
                        labelText = "The Law is funded and will end will return functioning as normal at end of turn."
                    Else
                        fundingText = "Unknown"
                        labelText = "The Law is hard to interpret. We are not sure."
                    End If
                Else
                    fundingText = "-"
                    labelText = "This Law is not Enacted."
                End If

                ' Positive intent gets a leading "+", so an average of 4 shows "+4" while -3 shows
                ' "-3".
                intentText = resultPara3.ToString
                If resultPara3 > 0 Then intentText = "+" & intentText

                ' Only the first six values fill the defined columns; the remaining arguments are
                ' empty strings.
                localList.AddRowWithData(stateText, lawText, categoryText, costTypeText, intentText, fundingText, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                ' localList.Length serves as the index of the row just added, the same last-index
                ' meaning the For loops give Length. Each column index gets its own tooltip text.
                localList.TempDesc(localList.Length, 0) = ""
                ' The law cell's tooltip ends with the idCost event id and the law number after #
                ' markers, tying a click on that cell to this law.
                localList.TempDesc(localList.Length, 1) = tooltipText & ControlChars.NewLine & "Click for detailed info on this Law#" & idCost.ToString & "#LAWID#" & listLaws.Id(idx).ToString
                localList.TempDesc(localList.Length, 2) = categoryTooltip
                localList.TempDesc(localList.Length, 3) = stateInfoText
                localList.TempDesc(localList.Length, 4) = intentTooltip
                localList.TempDesc(localList.Length, 5) = labelText
            End If
        Next

        ' The table height follows the screen: a 1080-pixel screen gives 330, or 550 when GuiDown
        ' is set. Anything below 200 is raised to 200, as happens on a 900-pixel screen.
        tableHeight = game.ScreenHeight - 750
        If game.EditObj.GuiDown = True Then tableHeight += 220
        If tableHeight < 200 Then tableHeight = 200

        yPos -= 10
        ' The table is drawn 10 pixels above the running yPos, at x 0 and 820 pixels wide.
        IO_AddTable(idTable, 0, yPos, 820, tableHeight, 25)

    End Sub
#End Region
End Class
