' Runs the two-step flow for relieving a leader from office and keeps the character relation and
' skill logs. Hardcoded_Gui_Relieve_Popup reads the chosen character from the UDS key "CHOICE" and
' prices three relieve options (better job, other job, no job) in political points. It shows them,
' plus a cancel button, as vidcom buttons that each carry a "DECISION" value.
' Hardcoded_Gui_Relieve_Commence reads CHOICE and DECISION back, works out the cost again with
' largely the same formulas, applies the approval and seniority effects, rewrites the character
' row in list 196 and deducts the points. SkillLog appends rows to skill log list 499, which
' Helper_SkillLogSynopsis_ByChar groups into averaged rows per character.
' Helper_GetLeaderRelationLog joins matching entries from relation log list 372.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Builds the confirmation dialog only. Nothing in the game data changes here; the costs worked
    ''' out below become labels and blocked flags on the buttons, and the same arithmetic must be
    ''' repeated in Hardcoded_Gui_Relieve_Commence for the shown price to match what is charged.
    ''' </summary>
    Public Sub Hardcoded_Gui_Relieve_Popup(ByVal feedback As Integer)
        'popup asking for relieve confirmation
        Dim counter As Integer
        Dim help As Integer
        Dim help2 As String
        Dim tridx2 As Integer
        Dim textString As String
        Dim textString2 As String
        Dim selectedCharId As Integer
        Dim stringCounter As Integer
        Dim regimeId As Integer
        ' Both names point at the "SE_Data" library; each table below is resolved by library name
        ' and list id through CheckStringlistID, then mapped to an index into
        ' game.Data.StringListObj by GetStringListByID.
        Dim altTridx As String = "SE_Data"
        Dim tableData As String = "SE_Data"
        Dim eventType As Integer

        Dim response As String
        Dim textName As String
        Dim textName2 As String


        Dim buttonList As StringListClass
        Dim key As String

        Dim PlotCode As Integer
        Dim varDet As String
        Dim vardetCode As Integer

        'connected variables
        Dim IOtridx As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim PresentTridx As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim tabPresent As Integer = game.HandyFunctionsObj.GetStringListByID(PresentTridx)

        Dim trIdX As Integer
        Dim tabF As Integer
        Dim tabT1 As Integer
        Dim tabT2 As Integer
        Dim tabT3 As Integer
        Dim tabT4 As Integer
        Dim tabT As Integer
        Dim tabFP As Integer
        Dim tabM As Integer
        Dim regimeIdY As Integer
        Dim tabTridx As Integer
        Dim tabAlt As Integer
        Dim tabUnions As Integer
        Dim tabSecret As Integer
        Dim tabFaction As Integer

        trIdX = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 123, 0, 0))
        tabFaction = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 160, 0, 0))
        tabT1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 148, 0, 0))
        tabT2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 144, 0, 0))
        tabT3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 149, 0, 0))
        tabT4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 166, 0, 0))
        tabF = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 156, 0, 0))
        ' Id of the regime whose turn it is; it keys the rows of tabAlt and the seniority,
        ' prestige and social standing rankings.
        regimeIdY = game.Data.RegimeObj(game.Data.Turn).id
        tabTridx = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 196, 0, 0))
        tabFP = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 204, 0, 0))
        tabAlt = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 210, 0, 0))
        tabSecret = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))

        ' Val returns 0 for an empty or non-numeric key, and the selectedCharId > 0 test below
        ' then skips the whole dialog body.
        selectedCharId = Val(CheckUDSKey("CHOICE", "", 0, 0))

        counter = selectedCharId

        Const modCheck As Boolean = True

        ' Rows of tabTridx (list 196) are addressed by character id: column 2 is read as response,
        ' 3 and 4 as the two name parts, 6 as title and 7 as office type.
        response = game.Data.StringListObj(tabTridx).GetData(0, counter, 2)
        textName = game.Data.StringListObj(tabTridx).GetData(0, counter, 3)
        textName2 = game.Data.StringListObj(tabTridx).GetData(0, counter, 4)
        Dim jobName As String
        jobName = Helper_GetCharacterJobTitle(counter, False, False)
        textString = textName & " " & textName2

        Dim y1 As Integer
        Dim y2 As Integer
        Dim y3 As Integer
        Dim text As String
        Dim width As Integer
        Dim headerHeight As Integer
        Dim modifierX As Integer
        Dim modifierY As Integer

        ' The flag is set only when politics is enabled and tabSecret holds a row whose column 0
        ' is this character and column 1 is 100959; FindRow2 returns -1 when no row matches.
        Dim isDudeSecretaryEnabled As Boolean = False
        If game.EventRelatedObj.Helper_PolticsEnabled = True Then
            If game.Data.StringListObj(tabSecret).FindRow2(0, counter, 1, 100959) > -1 Then
                isDudeSecretaryEnabled = True
            End If
        End If

        ' POPUP is set and the IO buffer cleared before any hidden field or button is added, so a
        ' stale dialog never mixes with this one.
        SetUDSKey("POPUP", 1)
        IO_AddClear()

        modifierX = 50
        modifierY = 50
        width = 800
        If selectedCharId > 0 Then

            ' This event id is attached to every button row below, so the choice the player makes
            ' is routed to it.
            PlotCode = CheckGetEventByLib("SE_Present", 538, 0, 0)

            'the key for the event
            IO_AddHidden("CHOICE", selectedCharId)

            ' Sound and vidcom setup use the character id, so the selected leader is the one who
            ' answers on screen.
            Helper_PlayWav_Acknowledged(counter, False)

            Helper_Vidcom_Setup(counter, True)
            modifierX = 50
            modifierY = 260
            textString = game.Data.StringListObj(tabT2).GetData(0, selectedCharId, 1)

            If isDudeSecretaryEnabled = True Then
                textString = "'Sir, I am offended you even consider this. I have always did the utmost for you. Are you sure?'"
            Else
                textString = "'Sir, are you sure you want to relieve me of duty?'"
            End If


            Dim prestige As Integer


            Dim title As Integer
            Dim officeType As Integer
            ' Title and office type feed Helper_Get_Job_Prestige; the prestige it returns drives
            ' every cost below.
            title = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 6))
            officeType = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 7))
            prestige = Helper_Get_Job_Prestige(title, counter, officeType)


            Dim seniorityRank As Integer
            Dim prestigeRank As Integer
            Dim senPrestRank As Integer
            seniorityRank = Helper_GetCharacterSeniorityRanking(regimeIdY, counter, 0)
            prestigeRank = Helper_GetJobPrestigeRank(regimeIdY, title)
            ' Example: seniority rank 80 and prestige rank 50 give 80*50/100 = 40, squared 1600,
            ' divided by 100 = 16, so the text warns of -16% for the same faction and
            ' Ceiling(16/3) = 6% for other leaders.
            senPrestRank = ((seniorityRank * prestigeRank / 100) ^ 2) / 100

            ' The warning only appears for a positive value. The halving promised in the text
            ' matches Commence, which zeroes the effect for a better job and halves it for another
            ' job.
            If senPrestRank > 0 Then
                textString = textString & vbNewLine & vbNewLine
                textString = textString & "Firing a Leader with " & Helper_GetString(StringSe1.Seniority, seniorityRank).ToLower & " Seniority Ranking (" & seniorityRank.ToString & ") will have the following consequences: "
                textString = textString & "Same Faction members will suffer -" & senPrestRank.ToString & "% to their Relation levels with you. Other Leader will suffer -" & CInt(Math.Ceiling(senPrestRank / 3)).ToString & "%. "
                textString = textString & "If you make a promise for another or better job this effect on other Leaders will be halved."
            End If

            Helper_Vidcom_Text(textString, True)

            Dim influencePoints As Integer
            ' Base cost is prestige/20 rounded up, with a floor of 1. Example: prestige 45 gives
            ' 2.25, rounded up to 3; prestige 0 gives 0, which is raised to 1.
            influencePoints = Math.Ceiling(prestige / 20)
            If influencePoints < 1 Then
                influencePoints = 1
            End If

            Dim tmpPenalty As Integer
            tmpPenalty = 0

            ' Title 8 adds a flat 20 points; Commence also treats title 8 specially by calling
            ' Helper_ResetSecretary.
            If title = 8 Then
                tmpPenalty += 20
            End If

            Dim newJobFee As Integer
            newJobFee = 0
            Dim newJobFeeText As String = ""

            If Helper_PolticsEnabled() = True Then
                Dim compuLevel As Integer
                Dim compuMismatch As Integer


                ' GetData2 finds the tabAlt row whose column 0 is this regime and column 1 is
                ' "compuLevel", and returns its column 2; only a positive level adds the profile
                ' mismatch to the penalty.
                compuLevel = Val(game.Data.StringListObj(tabAlt).GetData2(0, regimeIdY, 1, "compuLevel", 2))
                If compuLevel > 0 Then
                    compuMismatch = republicaObj.Helper_GetCharProfileMatchWithCompu(counter)
                    If compuMismatch > 0 Then
                        'the computer disagrees with firing this leader
                        'he will have to pay higher pp due to this
                        tmpPenalty += compuMismatch
                        newJobFeeText = " Note that the Syndic Computer does not agree with relieving this Leader hence +" & compuMismatch.ToString & " PP will have to be paid for relieving."
                    End If
                End If

                Dim feudalLevel As Integer
                feudalLevel = Val(game.Data.StringListObj(tabAlt).GetData2(0, regimeIdY, 1, "feudalLevel", 2))
                ' And evaluates both sides; the fief check only runs for title 10 when the
                ' regime's feudalLevel entry is positive.
                If feudalLevel > 0 And title = 10 Then 'governor
                    'check if governor is feudalry
                    Dim zId As Integer
                    Dim fiefId As Integer

                    ' Column 7 serves as the zone id here and column 13 as the fief id; both must
                    ' be positive for the check.
                    zId = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 7))
                    fiefId = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 13))
                    If zId > 0 And fiefId > 0 Then
                        Dim fiefSOId As Integer
                        fiefSOId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))

                        Dim isFeudal As Integer
                        isFeudal = Val(game.Data.StringListObj(fiefSOId).GetData(0, fiefId, 16))
                        Dim dynastyFac As Integer
                        Dim ownerFac As Integer
                        dynastyFac = Val(game.Data.StringListObj(tabFaction).GetData2(0, zId, 1, "dynasty", 2))

                        ' A fief id equal to the zone's "dynasty" entry in tabFaction adds 9999,
                        ' which acts as a block marker: every label reads "NO GO" at 9999 or more,
                        ' and the cost then exceeds ResPts unless the regime holds at least that
                        ' many points.
                        If isFeudal > 0 And fiefId = dynastyFac Then
                            tmpPenalty += 9999
                            newJobFeeText = " Note that the Zone of this Governor is a Feudal Fief belonging to its Dynasty Faction. You cannot relieve the Governor according to the Feudal Code."
                        End If
                    End If

                End If


                ' A tabSecret row with value 100901 for this character doubles the base cost into
                ' the penalty, so it also reaches all three option prices.
                If game.Data.StringListObj(tabSecret).FindRow2(0, counter, 1, 100901) > -1 Then 'upgraded military
                    tmpPenalty += influencePoints * 2
                End If

                Dim tabSocialStanding As Integer
                Dim socialStandingRank As Integer
                Dim rankAvailable As Integer
                tabSocialStanding = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(altTridx, 340, 0, 0))
                socialStandingRank = game.EventRelatedObj.Helper_GetCharacterSocialStandingRanking(regimeIdY, counter)
                rankAvailable = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 42))
                ' Social standing rank is scaled by character column 42 over 50, and only a result
                ' above 50 adds a fee. Example: rank 80, column 42 = 50 gives 80; with base cost 3
                ' the fee is 3*80/50 = 4.8, which rounds to 5 when stored as Integer.
                If socialStandingRank > 0 Then
                    socialStandingRank = (socialStandingRank * rankAvailable) / 50
                    If socialStandingRank > 50 Then
                        newJobFee += influencePoints * socialStandingRank / 50
                    End If
                End If
            End If


            modifierX = 50
            modifierY += 40

            Dim noJobBlocked As Integer
            Dim otherJobBlocked As Integer
            Dim betterJobBlocked As Integer
            ' Each option is blocked when its full price exceeds the regime's ResPts. The
            ' better-job price leaves out newJobFee, matching its label and the amount Commence
            ' charges.
            If (influencePoints * 1) + tmpPenalty + newJobFee > game.Data.RegimeObj(game.Data.Turn).ResPts Then noJobBlocked = 1
            If CInt(Math.Ceiling((influencePoints * 2))) + tmpPenalty + newJobFee > game.Data.RegimeObj(game.Data.Turn).ResPts Then otherJobBlocked = 1
            If CInt(Math.Ceiling((influencePoints * 3))) + tmpPenalty > game.Data.RegimeObj(game.Data.Turn).ResPts Then betterJobBlocked = 1

            ' Seven columns per button row: kind ("1" option, "2" cancel), label, key name
            ' DECISION, decision value, blocked flag, tooltip, event id.
            buttonList = New StringListClass(0)
            buttonList.AddCol(0, "New Col")
            buttonList.AddCol(0, "New Col")
            buttonList.AddCol(0, "New Col")
            buttonList.AddCol(0, "New Col")
            buttonList.AddCol(0, "New Col")
            buttonList.AddCol(0, "New Col")
            buttonList.AddCol(0, "New Col")



            modifierY += 40
            ' Better job costs three times the base plus penalties. Example: base 3, no penalties
            ' gives "Better job [9pp]".
            textString = "Better job [" & (influencePoints * 3 + tmpPenalty).ToString & "pp]"
            If tmpPenalty >= 9999 Then
                textString = "Better job [NO GO]"
            End If
            textString2 = "Relieve, but I promise you a BETTER job soon! Promising a better job will improve your relation. " & newJobFeeText
            ' Decision value 1; Commence maps it to the largest approval gain and no seniority
            ' effect.
            buttonList.AddRowWithData("1", textString, "DECISION", "1", betterJobBlocked.ToString, textString2, PlotCode.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            modifierY += 40
            ' Other job costs twice the base plus penalty and fee; Commence halves the seniority
            ' effect for decision 2.
            textString = "Other job [" & (influencePoints * 2 + tmpPenalty + newJobFee).ToString & "pp]"
            If tmpPenalty >= 9999 Then
                textString = "Other job [NO GO]"
            End If
            textString2 = "Relieve, but I promise you a new job soon! Promising a job will reduce the detoriation of your relation. " & newJobFeeText
            buttonList.AddRowWithData("1", textString, "DECISION", "2", otherJobBlocked.ToString, textString2, PlotCode.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            modifierY += 40
            ' No job costs the base plus penalty and fee, the cheapest option but with the full
            ' relation loss in Commence.
            textString = "No job [" & (influencePoints * 1 + tmpPenalty + newJobFee).ToString & "pp]"
            If tmpPenalty >= 9999 Then
                textString = "No job [NO GO]"
            End If
            textString2 = "Relieve with no promises for future job at all. " & newJobFeeText
            buttonList.AddRowWithData("1", textString, "DECISION", "3", noJobBlocked.ToString, textString2, PlotCode.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            modifierY += 40
            textString = "NO, stay at your post please!"
            textString2 = "Cancel relieve order"
            ' Decision 4 is never blocked; Commence skips all changes for any decision of 4 or
            ' above.
            buttonList.AddRowWithData("2", textString, "DECISION", "4", 0.ToString, textString2, PlotCode.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            Call helper_vidcom_buttons(buttonList, True)
        End If
    End Sub
    ''' <summary>
    ''' Carries out the option chosen in the popup. It recomputes the cost instead of receiving it,
    ''' so changes to the pricing in Hardcoded_Gui_Relieve_Popup must be mirrored here.
    ''' </summary>
    Public Sub Hardcoded_Gui_Relieve_Commence(ByVal feedback As Integer)
        'does the relieving event
        Dim counter As Integer
        Dim help As Integer
        Dim help2 As String
        Dim tridx2 As Integer
        Dim textString As String
        Dim textString2 As String
        Dim selectedCharId As Integer
        Dim stringCounter As Integer
        Dim regimeId As Integer
        Dim altTridx As String = "SE_Data"
        Dim tableData As String = "SE_Data"
        Dim eventType As Integer

        Dim response As String
        Dim textName As String
        Dim textName2 As String


        Dim buttonList As StringListClass
        Dim key As String

        Dim PlotCode As Integer
        Dim varDet As String
        Dim vardetCode As Integer

        'connected variables
        Dim IOtridx As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim PresentTridx As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim tabPresent As Integer = game.HandyFunctionsObj.GetStringListByID(PresentTridx)

        Dim trIdX As Integer
        Dim tabF As Integer
        Dim tabT1 As Integer
        Dim tabT2 As Integer
        Dim tabT3 As Integer
        Dim tabT4 As Integer
        Dim tabT As Integer
        Dim tabFP As Integer
        Dim tabM As Integer
        Dim regimeIdY As Integer
        Dim tabTridx As Integer
        Dim tabAlt As Integer
        Dim tabUnions As Integer
        Dim tabSecret As Integer
        Dim tabFaction As Integer

        trIdX = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 123, 0, 0))
        tabFaction = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 160, 0, 0))
        tabT1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 148, 0, 0))
        tabT2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 144, 0, 0))
        tabT3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 149, 0, 0))
        tabT4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 166, 0, 0))
        tabF = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 156, 0, 0))
        regimeIdY = game.Data.RegimeObj(game.Data.Turn).id
        tabTridx = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 196, 0, 0))
        tabFP = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 204, 0, 0))
        tabAlt = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tableData, 210, 0, 0))
        tabSecret = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))

        selectedCharId = Val(CheckUDSKey("CHOICE", "", 0, 0))
        ' DECISION holds the value of the pressed button: 1 better job, 2 other job, 3 no job, 4
        ' cancel; a missing key gives 0.
        eventType = Val(CheckUDSKey("DECISION", "", 0, 0))

        counter = selectedCharId

        Const modCheck As Boolean = True

        response = game.Data.StringListObj(tabTridx).GetData(0, counter, 2)
        textName = game.Data.StringListObj(tabTridx).GetData(0, counter, 3)
        textName2 = game.Data.StringListObj(tabTridx).GetData(0, counter, 4)
        Dim jobName As String
        ' The job title and the leader log lines below are read before columns 6 and 7 are
        ' overwritten, so they still name the job being lost.
        jobName = Helper_GetCharacterJobTitle(counter, False, False)
        textString = textName & " " & textName2

        Dim y1 As Integer
        Dim y2 As Integer
        Dim y3 As Integer
        Dim text As String
        Dim width As Integer
        Dim headerHeight As Integer
        Dim modifierX As Integer
        Dim modifierY As Integer

        Dim isDudeSecretaryEnabled As Boolean = False
        If game.EventRelatedObj.Helper_PolticsEnabled = True Then
            If game.Data.StringListObj(tabSecret).FindRow2(0, counter, 1, 100959) > -1 Then
                isDudeSecretaryEnabled = True
            End If
        End If


        ' IO is cleared even on cancel; with decision 4 or a zero character nothing else is added
        ' and no data changes.
        IO_AddClear()

        modifierX = 50
        modifierY = 50
        width = 800
        If selectedCharId > 0 And eventType < 4 Then
            Helper_PlayWav_Acknowledged(counter, False)

            Helper_Vidcom_Setup(counter, False)
            modifierX = 50
            modifierY = 260
            textString = game.Data.StringListObj(tabT2).GetData(0, selectedCharId, 1)

            If isDudeSecretaryEnabled = True Then
                ' Reply lines depend on the decision; values outside 1 to 3 keep the text read
                ' from tabT2.
                If eventType = 1 Then textString = "Pretty words! But you'd better deliver soon, sir!"
                If eventType = 2 Then textString = "I am taking this really personal, sir!"
                If eventType = 3 Then textString = "Just like that? After all my years of service?."
            Else
                If eventType = 1 Then textString = "Thank you for finding met a better job. Eagerly awaiting it."
                If eventType = 2 Then textString = "I hope the new job will be a promotion, sir."
                If eventType = 3 Then textString = "Yes sir, I'll report to the reserve pool."
            End If

            If eventType = 1 Then AddLeaderLog(counter, "Was relieved of his job as " & Helper_GetCharacterJobTitle(counter, False, False) & " and promised a better job.")
            If eventType = 2 Then AddLeaderLog(counter, "Was relieved of his job as " & Helper_GetCharacterJobTitle(counter, False, False) & " and promised a new job.")
            If eventType = 3 Then AddLeaderLog(counter, "Was relieved of his job as " & Helper_GetCharacterJobTitle(counter, False, False) & " without any promise of a new job.")

            textString2 = textString
            Dim directRedirect As Integer
            ' The regime's "word" value acts as a percentage applied to the approval bonus of a
            ' better-job promise.
            directRedirect = Val(game.Data.StringListObj(tabAlt).GetData2(0, regimeIdY, 1, "word", 2))

            Dim fire_salary As Integer
            ' Column 47 is a percentage applied to every approval change. Example: a -22 change
            ' with a value of 50 becomes -11; a value of 0 leaves approval unchanged unless the
            ' secretary flag is set.
            fire_salary = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 47))

            Dim finalApproval As Integer
            ' Column 20 is the current relation with the leader; it is replaced by newApproval at
            ' the end.
            finalApproval = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 20))
            Dim newApproval As Integer

            Dim title As Integer
            Dim officeType As Integer
            title = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 6))
            officeType = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 7))
            Dim prestige As Integer
            prestige = Helper_Get_Job_Prestige(title, counter, officeType)

            Dim influencePoints As Integer
            influencePoints = Math.Ceiling(prestige / 20)
            If influencePoints < 1 Then
                influencePoints = 1
            End If

            Dim tmpPenalty As Integer
            Dim tmpPenaltyAdd As Integer
            tmpPenalty = 0
            tmpPenaltyAdd = 0

            If title = 8 Then
                tmpPenalty += 20
            End If

            Dim newJobFeeText As String = ""

            Dim newJobFee As Integer
            Dim newJobFeeAdd As Integer
            newJobFee = 0
            newJobFeeAdd = 0

            ' Same penalties as the popup, except that the social standing fee is applied without
            ' first testing the rank for a positive value, and the feudal check uses officeType
            ' (column 7) as the zone id.
            If Helper_PolticsEnabled() = True Then
                Dim compuLevel As Integer
                Dim compuMismatch As Integer
                compuLevel = Val(game.Data.StringListObj(tabAlt).GetData2(0, regimeIdY, 1, "compuLevel", 2))
                If compuLevel > 0 Then
                    compuMismatch = republicaObj.Helper_GetCharProfileMatchWithCompu(counter)
                    If compuMismatch > 0 Then
                        'the computer disagrees with firing this leader
                        'he will have to pay higher pp due to this
                        tmpPenalty += compuMismatch
                    End If
                End If

                Dim feudalLevel As Integer
                feudalLevel = Val(game.Data.StringListObj(tabAlt).GetData2(0, regimeIdY, 1, "feudalLevel", 2))
                If feudalLevel > 0 And title = 10 Then 'governor
                    'check if governor is feudalry
                    Dim fiefId As Integer

                    fiefId = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 13))
                    If officeType > 0 And fiefId > 0 Then
                        Dim fiefSOId As Integer
                        fiefSOId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))

                        Dim isFeudal As Integer
                        isFeudal = Val(game.Data.StringListObj(fiefSOId).GetData(0, fiefId, 16))
                        Dim dynastyFac As Integer
                        Dim ownerFac As Integer
                        dynastyFac = Val(game.Data.StringListObj(tabFaction).GetData2(0, officeType, 1, "dynasty", 2))

                        If isFeudal > 0 And fiefId = dynastyFac Then
                            tmpPenalty += 9999
                        End If
                    End If

                End If

                If game.Data.StringListObj(tabSecret).FindRow2(0, counter, 1, 100901) > -1 Then 'upgraded military
                    tmpPenalty += influencePoints * 2
                End If

                Dim tabSocialStanding As Integer
                Dim socialStandingRank As Integer
                Dim rankAvailable As Integer
                tabSocialStanding = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(altTridx, 340, 0, 0))
                socialStandingRank = game.EventRelatedObj.Helper_GetCharacterSocialStandingRanking(regimeIdY, counter)
                rankAvailable = Val(game.Data.StringListObj(tabTridx).GetData(0, counter, 42))
                socialStandingRank = (socialStandingRank * rankAvailable) / 50
                If socialStandingRank > 50 Then
                    newJobFee += influencePoints * socialStandingRank / 50
                End If
            End If

            ' newJobFeeAdd is reused here as the approval change in percent and tmpPenaltyAdd as
            ' the value stored in column 10. Example for decision 1: prestige 40 gives Min(20, 30)
            ' = 20; with a "word" value of 50 that becomes 10, and column 10 gets 50, or 40 when
            ' politics is enabled.
            If eventType = 1 Then
                'better job promise adds to approval
                newJobFeeAdd = Math.Min(20, (100 - prestige) / 2)
                newJobFeeAdd = (newJobFeeAdd * directRedirect) / 100
                tmpPenaltyAdd = Math.Max(0, prestige + newJobFeeAdd)
                If game.EventRelatedObj.Helper_PolticsEnabled = True Then
                    tmpPenaltyAdd = prestige
                End If

                ' The charge equals the popup's better-job price: three times the base plus
                ' penalty, without newJobFee.
                influencePoints = CInt(Math.Ceiling(influencePoints * 3)) + tmpPenalty
            ElseIf eventType = 2 Then
                ' Math.Round rounds halves to even: prestige 45 gives -22 approval and 22 stored,
                ' not 23.
                newJobFeeAdd = -Math.Round(prestige / 2)
                tmpPenaltyAdd = Math.Round(prestige / 2)
                influencePoints = CInt(Math.Ceiling(influencePoints * 2)) + tmpPenalty + newJobFee
            ElseIf eventType = 3 Then
                newJobFeeAdd = -prestige
                tmpPenaltyAdd = 0
                ' No job charges the base plus penalty and fee, as shown on the third button.
                influencePoints += +tmpPenalty + newJobFee
            End If

            ' Integer division results are stored back as Integer, so the scaled value is rounded.
            If newJobFeeAdd <> 0 Then newJobFeeAdd = (newJobFeeAdd * fire_salary) / 100

            ' Negative or zero changes lower approval by that percentage of its current value.
            ' With the secretary flag set the change is averaged with -100: -11 becomes -55.5,
            ' rounded to -56, and approval 60 drops by CInt(33.6) = 34 to 26.
            If newJobFeeAdd <= 0 Then
                'relieve penalty  if dude secretary is around
                If isDudeSecretaryEnabled = True Then
                    newJobFeeAdd = (-100 + newJobFeeAdd) / 2
                    If newJobFeeAdd < -100 Then newJobFeeAdd = -100
                End If
                newApproval = finalApproval - CInt(finalApproval * Math.Abs(newJobFeeAdd) / 100)
                If newApproval < 0 Then newApproval = 0
            Else
                ' Positive changes go through Helper_GetInversePercentage and are capped at 100.
                newApproval = finalApproval + Helper_GetInversePercentage(finalApproval, newJobFeeAdd, 100)
                If newApproval > 100 Then newApproval = 100
            End If

            modifierY += 40
            ' A change of zero counts as an improvement and is logged as "+0"; the same signed
            ' amount goes to the relation log and to the screen text.
            If newApproval - finalApproval >= 0 Then
                textString = "Relation is improved with +" & (newApproval - finalApproval).ToString & " points."
                Helper_LeaderRelationLog(counter, "+" & (newApproval - finalApproval).ToString & " due to Relieve leader.")
            Else
                textString = "Relation is diminished with " & (newApproval - finalApproval).ToString & " points."
                Helper_LeaderRelationLog(counter, (newApproval - finalApproval).ToString & " due to Relieve leader.")
            End If
            textString2 = textString2 & vbNewLine & textString

            'changes in respect of all
            Dim seniorityRank As Integer
            Dim prestigeRank As Integer
            Dim senPrestRank As Integer
            seniorityRank = Helper_GetCharacterSeniorityRanking(regimeIdY, counter, 0)
            prestigeRank = Helper_GetJobPrestigeRank(regimeIdY, title)
            ' Same formula as the popup. The better-job promise cancels the effect, another job
            ' halves it (rounded when stored) and no job keeps it, and the result is applied
            ' negated to other leaders.
            senPrestRank = ((seniorityRank * prestigeRank / 100) ^ 2) / 100

            If eventType = 1 Then
                senPrestRank = 0
            ElseIf eventType = 2 Then
                senPrestRank = senPrestRank / 2
            ElseIf eventType = 3 Then
                senPrestRank = senPrestRank
            End If


            Helper_DoSeniorityChangeEffects(regimeIdY, counter, -senPrestRank)


            modifierY += 40
            ' senPrestRank is a square scaled down, then zeroed or halved, so it is never negative
            ' and this line is always added, even at 0%.
            If senPrestRank >= 0 Then
                textString = "Relation decline with Leaders of same Faction is " & senPrestRank.ToString & "%.. And " & CInt(Math.Ceiling(senPrestRank / 3)).ToString & "% for others."
                textString2 = textString2 & vbNewLine & textString
            End If


            ' The character becomes title 1 with no office; column 9 keeps the old title and
            ' column 30 the old prestige. This must follow every read of columns 6 and 7 above.
            game.Data.StringListObj(tabTridx).SetData(0, counter, 6, 1, False)
            game.Data.StringListObj(tabTridx).SetData(0, counter, 7, 0, False)

            game.Data.StringListObj(tabTridx).SetData(0, counter, 9, title, False)
            game.Data.StringListObj(tabTridx).SetData(0, counter, 30, prestige, False)

            ' After Helper_ResetSecretary, the new secretary is found as the row with column 6 = 8
            ' and column 5 = this regime, and its id (column 0) is used for the name.
            If title = 8 Then
                're order secretary
                Helper_ResetSecretary(regimeIdY)

                Dim secCounter As Integer
                secCounter = Val(game.Data.StringListObj(tabTridx).GetData2(6, 8, 5, regimeIdY, 0))
                If secCounter > -1 Then
                    Dim secResponse As String
                    Dim secName As String
                    Dim secName2 As String
                    secResponse = game.Data.StringListObj(tabTridx).GetData(0, secCounter, 2)
                    secName = game.Data.StringListObj(tabTridx).GetData(0, secCounter, 3)
                    secName2 = game.Data.StringListObj(tabTridx).GetData(0, secCounter, 4)
                    textString2 = textString2 & vbNewLine & secName & " " & secName2 & " has been assigned by your Bureaucracy to take the office of Secretary."
                End If
            End If

            Helper_Vidcom_Text(textString2, False)
            ' Passing Nothing leaves no decision buttons, and the CLOSEPOPUP field that follows
            ' closes the dialog.
            helper_vidcom_buttons(Nothing, False)

            IO_AddHidden("CLOSEPOPUP", 1)

            ' ResPts is not checked here; the blocked flags that stop unaffordable choices are set
            ' only in the popup.
            game.Data.RegimeObj(game.Data.Turn).ResPts -= influencePoints


            ' Column 10 stores the promise value and column 11 the promise kind, with decision 3
            ' stored as 0 (no promise); column 21 stamps the current round and column 20 the new
            ' relation.
            game.Data.StringListObj(tabTridx).SetData(0, counter, 8, 0, False)
            game.Data.StringListObj(tabTridx).SetData(0, counter, 10, tmpPenaltyAdd, False)
            If eventType = 3 Then eventType = 0
            game.Data.StringListObj(tabTridx).SetData(0, counter, 11, eventType, False)
            game.Data.StringListObj(tabTridx).SetData(0, counter, 21, game.Data.Round, False)
            game.Data.StringListObj(tabTridx).SetData(0, counter, 20, newApproval, False)

            'remove from reserve
            help = Val(game.Data.StringListObj(tabTridx).GetData2(6, 6, 7, counter, 0))
            If help > 0 Then
                game.Data.StringListObj(tabTridx).SetData(0, help, 6, 6, False)
                game.Data.StringListObj(tabTridx).SetData(0, help, 7, 0, False)
            End If


            'mark army as "off duty" i.e. not worth anything for army support
            If title = 2 Or title = 3 Or title = 4 Then
                ' For titles 2 to 4, the office type is a historical unit id; -1 means the unit no
                ' longer exists.
                help = game.HandyFunctionsObj.GetHistoricalUnitByID(officeType)
                If help > -1 Then
                    game.Data.HistoricalUnitObj(help).SetHisVarValue(61, 0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins with newlines the text (column 2) of every list 372 row whose column 0 equals the
    ''' character's column 5 value, column 1 equals type and column 4 equals charId; returns "" when
    ''' none match.
    ''' </summary>
    Public Function Helper_GetLeaderRelationLog(ByVal charId As Integer, ByVal type As Integer) As String
        Dim counter As Integer
        Dim tabRelLog As Integer
        Dim tabChar As Integer

        tabRelLog = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 372, 0, 0))
        tabChar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))

        Dim charIdX As Integer
        Dim relId As Integer


        charIdX = Val(game.Data.StringListObj(tabChar).GetData(0, charId, 5))

        Helper_GetLeaderRelationLog = ""
        ' Length is used as the last row index, so the loop runs to it inclusive.
        For counter = 0 To game.Data.StringListObj(tabRelLog).Length
            relId = Val(game.Data.StringListObj(tabRelLog).Data(counter, 0))
            If relId = charIdX Then
                If CInt(Val(game.Data.StringListObj(tabRelLog).Data(counter, 1))) = type Then
                    If CInt(Val(game.Data.StringListObj(tabRelLog).Data(counter, 4))) = charId Then
                        If Helper_GetLeaderRelationLog.Length > 0 Then Helper_GetLeaderRelationLog = Helper_GetLeaderRelationLog & vbNewLine
                        Helper_GetLeaderRelationLog = Helper_GetLeaderRelationLog & game.Data.StringListObj(tabRelLog).Data(counter, 2)
                    End If
                End If
            End If
        Next counter

    End Function


    ''' <summary>
    ''' Merges skill log rows of one character into one output row per group: rows with the same
    ''' text (column 4), skill type (column 1) and column 5/6 pair. Each output row holds the text,
    ''' the average bonus with its addendum, a location, the skill type name and the average base
    ''' value.
    ''' </summary>
    Public Function Helper_SkillLogSynopsis_ByChar(ByVal charId As Integer) As StringListClass

        Dim tridx As Integer
        Dim tabSkillLog As Integer
        Dim tabChar As Integer
        Dim tabZone As Integer
        Dim tabSkillType As Integer
        Dim tabTasks As Integer
        Dim tabSpy As Integer
        Dim tabTaskLevel As Integer

        tabSkillLog = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 499, 0, 0))
        tabChar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        tabZone = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        tabSkillType = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0))
        tabTasks = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 189, 0, 0))

        Dim counter As Integer
        Dim counter2 As Integer
        Dim helpC As Integer
        Dim logChar As Integer
        Dim skillType As Integer
        Dim instanceId2 As Integer
        Dim timeSpan As Integer
        Dim timeFrame As Integer
        Dim instanceStringId As Integer
        Dim bonusType As Integer
        Dim instanceType As Integer
        Dim instanceId As Integer
        Dim bonusAmount As Integer
        Dim helper As Integer
        Dim helper2 As Integer
        Dim helper3 As Integer
        Dim helperString As String
        Dim sortString As String
        Dim instanceString As String
        Dim locationString As String
        Dim locationRes As Integer
        Dim bonusAddendum As String

        Dim bonusCount As SimpleList


        Dim baseBonus As Integer
        Dim workEfficiency As Integer
        Dim locationType As String
        Dim locationId As Integer

        ' Output columns: instance text, bonus text, location, skill type name, base bonus.
        Dim outputTable = New StringListClass(0)
        outputTable.AddCol(0, "New Col")
        outputTable.AddCol(0, "New Col")
        outputTable.AddCol(0, "New Col")
        outputTable.AddCol(0, "New Col")
        outputTable.AddCol(0, "New Col")

        Dim totalBonusAvailable As Integer

        Dim usedList() As Boolean
        bonusCount = New SimpleList

        Dim respCharId As Integer
        respCharId = Val(game.Data.StringListObj(tabChar).GetData(0, charId, 5))

        ' The table is returned empty when the skill log list resolves to an id below 1.
        If tabSkillLog < 1 Then Return outputTable

        If game.Data.StringListObj(tabSkillLog).Length > -1 Then

            ' One flag per log row, sized past Length so index Length is valid; a row flagged true
            ' has already been counted in an earlier group.
            ReDim usedList(game.Data.StringListObj(tabSkillLog).Length + 1)

            For counter = 0 To game.Data.StringListObj(tabSkillLog).Length
                logChar = Val(game.Data.StringListObj(tabSkillLog).Data(counter, 0))
                ' The outer loop does not test usedList; for a row already grouped, the inner scan
                ' finds nothing, bonusCount stays empty and no output row is added.
                If logChar = charId Then

                    instanceString = game.Data.StringListObj(tabSkillLog).Data(counter, 4)
                    skillType = Val(game.Data.StringListObj(tabSkillLog).Data(counter, 1))
                    instanceType = Val(game.Data.StringListObj(tabSkillLog).Data(counter, 5))
                    instanceId = Val(game.Data.StringListObj(tabSkillLog).Data(counter, 6))
                    instanceId2 = Val(game.Data.StringListObj(tabSkillLog).Data(counter, 7))
                    bonusAddendum = game.Data.StringListObj(tabSkillLog).Data(counter, 9)

                    bonusCount = New SimpleList
                    bonusAmount = 0
                    baseBonus = 0
                    totalBonusAvailable = 0

                    ' The scan starts at the seeding row, so each group is opened by its earliest
                    ' row and includes it. timeSpan and timeFrame hold columns 5 and 6 of the
                    ' candidate row and must equal the seed's instanceType and instanceId.
                    For counter2 = counter To game.Data.StringListObj(tabSkillLog).Length

                        If usedList(counter2) = False Then

                            helpC = Val(game.Data.StringListObj(tabSkillLog).Data(counter2, 0))
                            If helpC = charId Then
                                helperString = game.Data.StringListObj(tabSkillLog).Data(counter2, 4)
                                If helperString = instanceString Then
                                    helper = Val(game.Data.StringListObj(tabSkillLog).Data(counter2, 1))
                                    If skillType = helper Then
                                        helper2 = Val(game.Data.StringListObj(tabSkillLog).Data(counter2, 2))
                                        helper3 = Val(game.Data.StringListObj(tabSkillLog).Data(counter2, 8))
                                        timeSpan = Val(game.Data.StringListObj(tabSkillLog).Data(counter2, 5))
                                        timeFrame = Val(game.Data.StringListObj(tabSkillLog).Data(counter2, 6))
                                        ' Each matched row adds weight 1 under the key column 7 +
                                        ' 1000, so the weights summed below equal the number of
                                        ' rows in the group.
                                        instanceStringId = Val(game.Data.StringListObj(tabSkillLog).Data(counter2, 7)) + 1000
                                        If instanceType = timeSpan And instanceId = timeFrame Then
                                            bonusCount.AddWeight(instanceStringId, 1, 0, 0, 0, 0, 0, True, False, False)
                                            bonusAmount = bonusAmount + helper3
                                            baseBonus = baseBonus + helper2
                                            usedList(counter2) = True
                                        End If
                                    End If
                                End If
                            End If

                        End If

                    Next counter2

                    If bonusCount.Counter > -1 Then

                        For counter2 = 0 To bonusCount.Counter
                            totalBonusAvailable = totalBonusAvailable + bonusCount.Weight(counter2)
                        Next counter2

                        sortString = game.Data.StringListObj(tabSkillType).GetData(0, skillType, 1)
                        ' The divisor is at least 1 because the seed row always matches itself.
                        ' CInt rounds halves to even: bonuses 4, 5 and 7 average 16/3 = 5.33,
                        ' giving 5.
                        baseBonus = CInt(baseBonus / totalBonusAvailable)
                        bonusAmount = CInt(bonusAmount / totalBonusAvailable)

                        locationString = ""
                        ' Instance type 1 names a historical unit, 2 a zone looked up by id in
                        ' column 0 with its name in column 7, and 3 a task name from column 1; any
                        ' other type leaves the location empty.
                        If instanceType = 1 Then
                            helper = game.HandyFunctionsObj.GetHistoricalUnitByID(instanceId)
                            If helper > -1 Then locationString = game.Data.HistoricalUnitObj(helper).Name
                        ElseIf instanceType = 2 Then
                            helper = game.Data.StringListObj(tabZone).FindRow(0, instanceId)
                            If helper > -1 Then locationString = "Zone: " & game.Data.StringListObj(tabZone).Data(helper, 7)
                        ElseIf instanceType = 3 Then
                            locationString = "Task: " & game.Data.StringListObj(tabTasks).GetData(0, instanceId, 1)
                        End If


                        outputTable.AddRowWithData(instanceString, bonusAmount.ToString & bonusAddendum, locationString, sortString, baseBonus.ToString)

                    End If

                End If

            Next counter
        End If

        Return outputTable
    End Function

    ''' <summary>
    ''' Appends one row per roll: column 0 charId, 1 skillId, 2 roll, 3 the character's column 5
    ''' value, 4 bonusTypeText, 5 instanceType, 6 bonusInstance, 7 bonusInstance2, 8 bonusValue, 9
    ''' addendum. The synopsis reads column 4 as the group text, column 2 as base bonus and column 8
    ''' as bonus.
    ''' </summary>
    Public Sub SkillLog(ByVal charId As Integer, ByVal skillId As Integer, ByVal roll As Integer, ByVal bonusTypeText As String _
                        , ByVal bonusValue As Integer, ByVal instanceType As Integer, ByVal bonusInstance As Integer, ByVal bonusInstance2 As Integer, Optional ByVal bonusAddendum As String = "")
        Dim tableSkillLog As Integer
        Dim tableCharacter As Integer
        Dim respCharId As Integer


        tableSkillLog = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 499, 0, 0))

        ' Nothing is logged when list 499 cannot be found; the character table is only resolved
        ' after this check.
        If tableSkillLog > -1 Then
            tableCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            respCharId = Val(game.Data.StringListObj(tableCharacter).GetData(0, charId, 5))
            game.Data.StringListObj(tableSkillLog).AddRowWithData(charId.ToString, skillId.ToString, roll.ToString, respCharId.ToString, bonusTypeText.ToString, instanceType.ToString, bonusInstance.ToString, _
                                                                   bonusInstance2.ToString, bonusValue.ToString, bonusAddendum, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

    End Sub

End Class
