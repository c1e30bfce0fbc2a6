' Four decision handlers apply a choice the player made on a pending story event: a speech goal, a
' faction's job demand, model evaluation settings, and a research objective. Each one resolves its
' string list handles through CheckStringlistID and GetStringListByID, then reads the choice from
' UDS keys. It rewrites rows in the shared game.Data.StringListObj tables and deletes the event's
' row from the SE_Present table, matching the story id in column 11. It then acknowledges through
' the vidcom helpers, unless a hidden run writes a detailed report instead. The message text is
' built up while the tables are changed, so it is only complete once the mutation steps have
' finished.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Resolves a speech decision for the regime whose turn it is. A choice of 0 is a vague speech
    ''' that costs 5% of the regime's "word" stat and drops every pending speech row. Any other
    ''' choice keeps the matching row, raises one regime stat, and deletes the regime's other
    ''' pending rows.
    ''' </summary>
    Public Sub ExecHardcodedDecision_Speech_Make(ByVal storyId As Integer, Optional ByVal isHidden As Boolean = False)
        Const IO As String = "SE_IO"
        Dim SE_Data As String = "SE_Data"
        Dim stringlistIO As Integer = CheckStringlistID(IO, 158, 0, 0)

        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim j As Integer

        ' Each handle is found in two steps: CheckStringlistID maps a library name and number to a
        ' string list id, and GetStringListByID turns that id into the index used with
        ' game.Data.StringListObj.
        Dim CHARLIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        Dim CHARLIST_CATEGORY As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))

        'Stringlist data indexes in MASTER STORY file
        Dim POSTURE_DECISION As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))

        'Character Table
        CHARLIST = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        'Category Table
        CHARLIST_CATEGORY = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))

        Dim FACTIONLIST_CATEGORY1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        'Faction Department location Table
        Dim FACTION_DEPARTMENT As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 289, 0, 0))

        Dim MASTERDAT1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim MASTERDAT2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim MASTERDAT3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 184, 0, 0))
        Dim MASTERDAT4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 188, 0, 0))

        Dim SE_General As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))       'Stringlist Table

        Dim REGIME_STAT_DATA As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SE_Data, 210, 0, 0))

        Dim POSTURE_DECISION_OVERRIDE As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))
        Dim CHARLIST_CATEGORY_POSTURE As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 200, 0, 0))
        Dim POSTURE_LIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 202, 0, 0))

        Dim PLOTWORK1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 387, 0, 0))
        Dim PLOTWORK2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 397, 0, 0))
        Dim PLOTWORK3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 398, 0, 0))
        Dim POLL_OBJECT_DATA As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 256, 0, 0))

        Dim SPEECH_LIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 388, 0, 0))
        REGIME_STAT_DATA = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 210, 0, 0))

        ' UDS values arrive as text and go through Val, so a missing or non-numeric value becomes
        ' 0, which this method treats as the vague choice.
        Dim charId As Integer = Val(CheckUDSKey("CHARID", "", 0, 0))
        storyId = Val(CheckUDSKey("STORYID", "", 0, 0))
        Dim stringId_INSTANCE As Integer = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        Dim daDecision As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        ' The key is built from the choice number, so choice 2 reads "FEATDEMANDROW2", a row index
        ' into PLOTWORK2 that is used later to find the stat to raise.
        Dim dressDemandRow As Integer = Val(CheckUDSKey("FEATDEMANDROW" + daDecision.ToString, "", 0, 0))
        Dim changedDemands As New SimpleList

        Dim isChanged As Boolean = False
        If isHidden = True Then
            ' A hidden run has no character picked by the player, so the reporting character comes
            ' from Helper_GetCharacterId with the regime id.
            charId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        End If
        Dim a1 As String = game.Data.StringListObj(CHARLIST_CATEGORY).GetData(0, charId, 2)
        Dim s1 As String = game.Data.StringListObj(CHARLIST_CATEGORY).GetData(0, charId, 3)
        Dim s2 As String = game.Data.StringListObj(CHARLIST_CATEGORY).GetData(0, charId, 4)
        Dim jobTitle As String = Helper_GetCharacterJobTitle(charId, False, False)
        Dim reporter As String = s1 + " " + s2
        Dim text As String = ""
        If isHidden = True Then
            ' A hidden run always takes the vague-speech path, whatever CHOICE held.
            daDecision = 0
        End If
        'we update the lastSpeechDecision value because this is used in regime arc calculations as well.
        game.Data.StringListObj(REGIME_STAT_DATA).SetData2(0, regimeId, 1, "lastSpeechDecision", 2, game.Data.Round, True)

        If daDecision = 0 Then
            ' The loop walks backwards so that RemoveRow only shifts rows that have already been
            ' visited.
            For j = game.Data.StringListObj(PLOTWORK3).Length To 0 Step -1
                Dim speechStringId As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 0))
                Dim speechCharId As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 8))
                Dim speechAction As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 9))
                Dim speechDecision As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 11))
                ' A pending speech row for this regime has its own id in column 0, -1 in column 8
                ' and 99 in column 9.
                If speechStringId = regimeId And speechCharId = -1 And speechAction = 99 Then
                    game.Data.StringListObj(PLOTWORK3).RemoveRow(j)
                End If
            Next
            If isHidden = False Then
                text = "Your speech was deliberately vague."
            End If
            Dim wordAbility As Integer = Val(game.Data.StringListObj(REGIME_STAT_DATA).GetData2(0, regimeId, 1, "word", 2))
            ' CInt rounds half to even, so a word score of 60 loses 3 (giving 57) and a score of
            ' 50 loses 2, because 2.5 rounds to 2.
            Dim wordAbilityNew As Integer = wordAbility - CInt(wordAbility * 0.05)
            Dim newAbilityLevel As Integer = wordAbilityNew - wordAbility
            game.Data.StringListObj(REGIME_STAT_DATA).SetData2(0, regimeId, 1, "word", 2, wordAbilityNew, True)
            ' newAbilityLevel is new minus old, so it is zero or negative and the text reads, for
            ' example, "decreased with -3 points."
            text += vbCrLf & "Word Score decreased with " & newAbilityLevel.ToString & " points."
        Else
            For j = game.Data.StringListObj(PLOTWORK3).Length To 0 Step -1
                Dim speechStringId As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 0))
                Dim speechCharId As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 1))
                Dim speechCharId2 As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 8))
                Dim speechAction As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 9))
                Dim speechDecision As Integer = Val(game.Data.StringListObj(PLOTWORK3).Data(j, 11))
                If speechStringId = regimeId And speechCharId2 = -1 And speechAction = 99 Then
                    ' The chosen row is kept but its column 9 is set to "0", so it no longer
                    ' counts as pending action 99 on later passes. Rows for the other options are
                    ' deleted.
                    If speechDecision = daDecision Then
                        game.Data.StringListObj(PLOTWORK3).Data(j, 9) = "0"
                        If isHidden = False Then
                            text = "You stated your goal as: " + game.Data.StringListObj(PLOTWORK3).Data(j, 12)
                        End If
                        'now we add regime stat for the subject on which speech has been made on
                        Dim speechSubjectRow As Integer = Val(game.Data.StringListObj(PLOTWORK2).Data(dressDemandRow, 0))
                        ' The stat name is found through two tables: PLOTWORK2 row dressDemandRow
                        ' gives a key in column 0, and the PLOTWORK1 row with that key holds the
                        ' stat name in column 5.
                        Dim speechSubjectStat As String = game.Data.StringListObj(PLOTWORK1).GetData(0, speechSubjectRow, 5)
                        ' Names of two characters or fewer are skipped, so an empty or missing
                        ' column 5 changes no stat. This block runs once for each matching pending
                        ' row.
                        If speechSubjectStat.Length > 2 Then
                            Dim oldValue As Integer = Val(game.Data.StringListObj(REGIME_STAT_DATA).GetData2(0, regimeId, 1, speechSubjectStat, 2))
                            ' The raise comes from Helper_GetInversePercentage on the current
                            ' value with 10 and 100, and it is added on top of the old value.
                            Dim changeValue As Integer = Helper_GetInversePercentage(oldValue, 10, 100)
                            oldValue = oldValue + changeValue
                            game.Data.StringListObj(REGIME_STAT_DATA).SetData2(0, regimeId, 1, speechSubjectStat, 2, oldValue, False)
                            text = text & vbCrLf & vbCrLf & speechSubjectStat & " profile increased with +" & changeValue.ToString & " points."
                        End If
                    Else
                        ' Pending rows whose option was not chosen are discarded here.
                        game.Data.StringListObj(PLOTWORK3).RemoveRow(j)
                    End If
                End If
            Next
        End If

        'Remove speech events from SE_present
        storyId = Val(CheckUDSKey("STORYID", "", 0, 0))
        ' The storyId parameter is overwritten by the STORYID UDS key, and the first SE_Present
        ' row whose column 11 holds that id is removed, so the event is not offered again.
        Dim rownumb As Integer = game.Data.StringListObj(SE_General).FindRow(11, storyId)
        game.Data.StringListObj(SE_General).RemoveRow(rownumb)

        ' Only a visible run shows the acknowledgement on the vidcom with the character's audio.
        If isHidden = False Then
            IO_AddClear()
            Helper_PlayWav_Acknowledged(charId, False)
            Helper_Vidcom_Setup(charId, False)
            Helper_Vidcom_Text(text, False)
            helper_vidcom_buttons(Nothing, False)
        End If

        ' A hidden run reuses jobTitle as the report text and files it as a DecisionMade report
        ' for the character.
        If isHidden = True Then
            jobTitle = "You did not show up for your scheduled speech. "
            jobTitle = jobTitle & text
            Helper_AddDetailedReport(DetailType.DecisionMade, charId, jobTitle, -1)
        End If
    End Sub

    ''' <summary>
    ''' Resolves a faction's job demand. A refusal cuts the faction's happiness in column 5 to 85%.
    ''' An acceptance raises it, recruits a new character tied to the faction, and rebuilds that
    ''' character's scheduled event rows from the faction's entries in POSTURE_LIST.
    ''' </summary>
    Public Sub ExecHardcodedDecision_Faction_Job(ByVal storyId As Integer, Optional ByVal isHidden As Boolean = False)
        Const IO As String = "SE_IO"
        Dim SE_Data As String = "SE_Data"
        Dim stringlistIO As Integer = CheckStringlistID(IO, 158, 0, 0)

        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim i As Integer
        Dim j As Integer
        Dim faction As String
        Dim CHARLIST_CATEGORY As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        Dim CHARLIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SCHEDULED_EVENTS As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 197, 0, 0))

        'Stringlist data indexes in MASTER STORY file
        Dim POSTURE_DECISION As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))
        Dim DECISION_DATA As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 143, 0, 0))

        'Character Table
        CHARLIST_CATEGORY = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        'Category Table
        CHARLIST = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))

        Dim FACTIONLIST_CATEGORY1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        'Faction Department location Table
        Dim FACTION_DEPARTMENT As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 289, 0, 0))

        Dim MASTERDAT1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim MASTERDAT2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim MASTERDAT3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 184, 0, 0))
        Dim MASTERDAT4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 188, 0, 0))

        Dim SE_General As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))       'Stringlist Table

        Dim REGIME_STAT_DATA As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SE_Data, 210, 0, 0))

        Dim POSTURE_DECISION_OVERRIDE As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))
        Dim REGIME_STATOID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 200, 0, 0))
        Dim POSTURE_LIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 202, 0, 0))

        Dim PLOTWORK1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 387, 0, 0))
        Dim PLOTWORK2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 397, 0, 0))
        Dim PLOTWORK3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 398, 0, 0))
        Dim POLL_OBJECT_DATA As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 256, 0, 0))

        Dim FUNDING_LIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 388, 0, 0))
        REGIME_STAT_DATA = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 210, 0, 0))

        Dim charId As Integer = Val(CheckUDSKey("CHARID", "", 0, 0))
        storyId = Val(CheckUDSKey("STORYID", "", 0, 0))
        Dim stringId_INSTANCE As Integer = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        Dim stringId_FACTION As Integer = Val(CheckUDSKey("FACTIONID", "", 0, 0))
        ' ACCEPT is read as 0 for a refusal; any other value takes the accept branch.
        Dim daDecision As Integer = Val(CheckUDSKey("ACCEPT", "", 0, 0))
        Dim demandId As Integer = Val(CheckUDSKey("DEMANDID", "", 0, 0))
        Dim factionDemandSupport As Integer = Val(game.Data.StringListObj(DECISION_DATA).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 2))

        Dim changedDemands As New SimpleList

        Dim isChanged As Boolean = False
        If isHidden = True Then
            ' A hidden run reports through the character that Helper_GetCharacterId returns for
            ' the regime.
            charId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)

        End If
        Dim a2 As String = game.Data.StringListObj(CHARLIST).GetData(0, charId, 2)
        Dim s1 As String = game.Data.StringListObj(CHARLIST).GetData(0, charId, 3)
        Dim s2 As String = game.Data.StringListObj(CHARLIST).GetData(0, charId, 4)
        Dim jobTitle As String = Helper_GetCharacterJobTitle(charId, False, False)
        Dim reporter As String = s1 + " " + s2
        Dim text As String = ""

        ' Both branches use the row of REGIME_STATOID keyed by the faction id: column 4 holds the
        ' faction name and column 5 its happiness.
        If daDecision = 0 Then
            'refuses
            Dim loyaltyValue As Integer = Val(game.Data.StringListObj(REGIME_STATOID).GetData(0, stringId_FACTION, 5))
            faction = game.Data.StringListObj(REGIME_STATOID).GetData(0, stringId_FACTION, 4)
            If isHidden = False Then
                text = "Your refusal brings the " + faction + " much dissappointment."
            End If
            ' With a happiness of 40, the new value is 34 (40 times 0.85) and the text reports a
            ' drop of 6.
            Dim loyaltyValueNew As Integer = Val(loyaltyValue * 0.85)
            Dim newLoyaltyLevel As Integer = loyaltyValue - loyaltyValueNew
            text += vbCrLf & "Happiness of " & faction & " decreased with -" & newLoyaltyLevel.ToString & " points."
            game.Data.StringListObj(REGIME_STATOID).SetData(0, stringId_FACTION, 5, loyaltyValueNew, False)
        Else
            'accepts

            faction = game.Data.StringListObj(REGIME_STATOID).GetData(0, stringId_FACTION, 4)
            Dim loyaltyValue As Integer = Val(game.Data.StringListObj(REGIME_STATOID).GetData(0, stringId_FACTION, 5))
            Dim changeAmount As Integer = 10
            ' The increase is whatever GetInversePercentage returns for the current value with
            ' changeAmount 10 and a base of 100, and newLoyaltyLevel records that difference for
            ' the message.
            Dim loyaltyValueNew As Integer = loyaltyValue + GetInversePercentage(loyaltyValue, changeAmount, 100)

            Dim newLoyaltyLevel As Integer = loyaltyValueNew - loyaltyValue
            game.Data.StringListObj(REGIME_STATOID).SetData(0, stringId_FACTION, 5, loyaltyValueNew, False)
            If isHidden = False Then
                text = "The " + faction + " is pleased that you accepted."
            End If
            text += vbCrLf & "Happiness of " & faction & " increased with +" & newLoyaltyLevel.ToString & " points."

            'we add a new character to the characterlist
            Dim characterLevel As Integer = Val(game.Data.StringListObj(DECISION_DATA).GetData(0, regimeId, 2))
            ' The recruit's a4 value starts at 1. A first roll below 25 makes it 2; otherwise a
            ' separate second roll below 5 makes it 3, so 3 comes up in about 3.75% of cases.
            Dim a4 As Integer = 1
            If DrawMod.RandyNumber.Next(0, 100) < 25 Then
                a4 = 2
            ElseIf DrawMod.RandyNumber.Next(0, 100) < 5 Then
                a4 = 3
            End If
            'We take a look at the meritocracy board. The higher the level of the board, the higher a4 will go.
            Dim meritocracy As Integer = Val(game.Data.StringListObj(POSTURE_LIST).GetData2(0, stringId_FACTION, 1, "meritocracy", 2))
            ' The faction's meritocracy entry in POSTURE_LIST adds to a4. At 6 or more it adds 1,
            ' plus another 1 on a 25% roll. At 5 it adds 1, and at 4 it adds 1 on a 50% roll. The
            ' highest possible a4 is therefore 5, and a base of 2 at meritocracy 6 ends at 3 or 4.
            If meritocracy >= 6 Then
                a4 = a4 + 1
                If DrawMod.RandyNumber.Next(0, 100) < 25 Then
                    a4 = a4 + 1
                End If
            ElseIf meritocracy >= 5 Then
                a4 = a4 + 1
            ElseIf meritocracy >= 4 Then
                If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    a4 = a4 + 1
                End If
            End If
            Dim a3 As Integer = -1
            ' a3 stays -1 unless politics is on and the faction's column 16 is positive; in that
            ' case the faction's column 6 is passed to the roll.
            If Helper_PolticsEnabled() = True Then
                'In politics we want to add a relationship to our faction in the new recruit.
                If Val(game.Data.StringListObj(REGIME_STATOID).GetData(0, stringId_FACTION, 16)) > 0 Then
                    a3 = Val(game.Data.StringListObj(REGIME_STATOID).GetData(0, stringId_FACTION, 6))
                End If
            End If
            ' The character level comes from DECISION_DATA column 2 for this regime, and x is the
            ' row of the new character in the character table.
            Dim x As Integer = Helper_RollCharacter(characterLevel, game.HandyFunctionsObj.GetRegimeByID(regimeId), SE_Data, 0, 0, "Was entered into your service by " + faction + ".", -1, a4, -1, False, -1, -1, False, a3, True)
            Dim s As String = Helper_GetCharacterName(x)
            text = text + vbCrLf & s & " has reported to the Reserve Pool and is eager to get an assignment."
            ' The new character's columns 19 and 20 start at the faction's updated happiness, and
            ' column 13 links the character to the faction id.
            game.Data.StringListObj(CHARLIST).SetData(0, x, 19, loyaltyValueNew, False)
            game.Data.StringListObj(CHARLIST).SetData(0, x, 20, loyaltyValueNew, False)
            game.Data.StringListObj(CHARLIST).SetData(0, x, 13, stringId_FACTION, False)

            ' Any scheduled event rows already keyed to the new character are deleted, walking
            ' backwards so removals skip no row, before fresh rows are added.
            j = game.Data.StringListObj(SCHEDULED_EVENTS).Length
            Do While (j >= 0)
                If Val(game.Data.StringListObj(SCHEDULED_EVENTS).Data(j, 0)) = x Then
                    game.Data.StringListObj(SCHEDULED_EVENTS).RemoveRow(j)
                End If
                j += -1
            Loop

            ' Each POSTURE_LIST row belonging to the faction is copied into SCHEDULED_EVENTS as
            ' the character id plus that row's columns 1 and 2.
            For i = 0 To game.Data.StringListObj(POSTURE_LIST).Length
                If Val(game.Data.StringListObj(POSTURE_LIST).Data(i, 0)) = stringId_FACTION Then
                    game.Data.StringListObj(SCHEDULED_EVENTS).AddRowWithData(x.ToString, game.Data.StringListObj(POSTURE_LIST).Data(i, 1), game.Data.StringListObj(POSTURE_LIST).Data(i, 2))
                End If
            Next

        End If


        'Remove speech events from SE_present
        storyId = Val(CheckUDSKey("STORYID", "", 0, 0))
        ' The pending demand event is located by the STORYID key in column 11 of SE_Present and
        ' removed.
        Dim rownumb As Integer = game.Data.StringListObj(SE_General).FindRow(11, storyId)
        game.Data.StringListObj(SE_General).RemoveRow(rownumb)
        If isHidden = False Then
            IO_AddClear()
            Helper_PlayWav_Acknowledged(charId, False)
            Helper_Vidcom_Setup(charId, False)
            Helper_Vidcom_Text(text, False)
            helper_vidcom_buttons(Nothing, False)
        End If


        If isHidden = True Then
            ' The report wording covers only ACCEPT values 0 and 1; any other value leaves the
            ' sentence without an ending before the result text.
            jobTitle = "In absence of instructions and concerning a demand of " + faction + " I decided "
            If daDecision = 0 Then
                jobTitle = jobTitle & "to deny them."
            End If
            If daDecision = 1 Then
                jobTitle = jobTitle & "to accept their demand."
            End If
            jobTitle = jobTitle & text
            Helper_AddDetailedReport(DetailType.DecisionMade, charId, jobTitle, -1)
        End If
    End Sub

    ''' <summary>
    ''' Stores the player's model evaluation settings from every FLAG input. It then removes the
    ''' event and schedules a "confirmModelEval" round 12 rounds ahead in the regime stat data.
    ''' </summary>
    Public Sub ExecHardcodedDecision_SetModelEval(ByVal storyId As Integer)
        Const IO As String = "SE_IO"
        Dim SE_Data As String = "SE_Data"
        Dim stringlistIO As Integer = CheckStringlistID(IO, 158, 0, 0)

        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim i As Integer
        Dim CHARLIST_CATEGORY As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        Dim CHARLIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim POSTURE_DECISION As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))

        'Character Table
        CHARLIST_CATEGORY = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        'Category Table
        CHARLIST = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))

        Dim FACTIONLIST_CATEGORY1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        'Faction Department location Table
        Dim FACTION_DEPARTMENT As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 289, 0, 0))

        Dim MASTERDAT1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim MASTERDAT2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim MASTERDAT3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 184, 0, 0))
        Dim MASTERDAT4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 188, 0, 0))

        Dim SE_General As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))       'Stringlist Table

        Dim REGIME_STAT_DATA As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SE_Data, 210, 0, 0))

        Dim POSTURE_DECISION_OVERRIDE As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))

        REGIME_STAT_DATA = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 210, 0, 0))

        Dim PLOTWORK1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 225, 0, 0))
        Dim PLOTWORK2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 228, 0, 0))
        Dim POLL_OBJECT_DATA As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 299, 0, 0))

        Dim charId As Integer = Val(CheckUDSKey("CHARID", "", 0, 0))
        Dim changeSettings As Integer = Val(CheckUDSKey("FLAG", "", 0, 0))
        ' Every UDS input whose key contains "FLAG" in any letter case is applied, so one decision
        ' can set several evaluations. Values of zero or below are ignored.
        For i = 0 To game.EditObj.UDSinputCounter
            If InStr(UCase(game.EditObj.UDSinputKey(i)), "FLAG") > 0 Then
                changeSettings = Val(game.EditObj.UDSinputValue(i))
                If changeSettings > 0 Then
                    'We split the number sent into tens and ones. The tens designate the model eval, the ones designate the model item to change.
                    Dim modelEval As Integer = System.Math.Floor(changeSettings / 10)
                    ' A value of 37 splits into evaluation row 3 and item 7; values of 10 or more
                    ' are needed to reach any row other than 0.
                    Dim modelItemToSet As Integer = changeSettings - (modelEval * 10)
                    ' The evaluation row's column 9 records the chosen item, and its column 5
                    ' gives the id under which the choice is also written into POLL_OBJECT_DATA
                    ' for this regime.
                    Dim modelItemToSetId As Integer = Val(game.Data.StringListObj(PLOTWORK2).GetData(0, modelEval, 5))
                    game.Data.StringListObj(PLOTWORK2).SetData(0, modelEval, 9, modelItemToSet, False)
                    game.Data.StringListObj(POLL_OBJECT_DATA).SetData2(0, modelItemToSetId, 1, regimeId, 2, modelItemToSet, True)
                End If
            End If
        Next
        Dim changedDemands As New SimpleList
        Dim isChanged As Boolean = False

        Dim a4 As String = game.Data.StringListObj(CHARLIST).GetData(0, charId, 2)
        Dim s1 As String = game.Data.StringListObj(CHARLIST).GetData(0, charId, 3)
        Dim s2 As String = game.Data.StringListObj(CHARLIST).GetData(0, charId, 4)
        Dim jobTitle As String = Helper_GetCharacterJobTitle(charId, False, False)
        Dim reporter As String = s1 + " " + s2

        ' Unlike the other handlers, this one uses the storyId argument as passed to find the
        ' SE_Present row.
        Dim rowNumb As Integer = game.Data.StringListObj(SE_General).FindRow(11, storyId)
        game.Data.StringListObj(SE_General).RemoveRow(rowNumb)

        Dim text As String = "Understood, sir. Your model qualifications wishes have been noted. "
        Helper_PlayWav_Acknowledged(charId, False)
        Helper_Vidcom_Setup(charId, False)
        Helper_Vidcom_Text(text, False)
        helper_vidcom_buttons(Nothing, False)

        ' "confirmModelEval" is set to the current round plus 12, so it always lies 12 rounds
        ' after this decision.
        game.Data.StringListObj(REGIME_STAT_DATA).SetData2(0, regimeId, 1, "confirmModelEval", 2, game.Data.Round + 12, True)


    End Sub

    ''' <summary>
    ''' Sets a research objective for the instance given in INSTANCE1ID. A choice of 0 leaves the
    ''' stored focus untouched and reports that no target was assigned. Other choices are written
    ''' into PLAYER_FOCUS_1 and named from RESEARCH_OBJECTIVES_LIST.
    ''' </summary>
    Public Sub ExecHardcodedDecision_SetResearchObjective(ByVal storyId As Integer)
        Const IO As String = "SE_IO"
        Dim SE_Data As String = "SE_Data"
        Dim stringlistIO As Integer = CheckStringlistID(IO, 158, 0, 0)

        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim CHARLIST_CATEGORY As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        Dim CHARLIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim POSTURE_DECISION As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))

        'Character Table
        CHARLIST_CATEGORY = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        'Category Table
        CHARLIST = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))

        Dim FACTIONLIST_CATEGORY1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        Dim MASTERDAT1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim MASTERDAT2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim MASTERDAT3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 184, 0, 0))
        Dim MASTERDAT4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 188, 0, 0))

        Dim SE_General As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))       'Stringlist Table
        Dim PLAYER_FOCUS_1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 185, 0, 0))       'Stringlist Table
        Dim PLAYER_FOCUS_2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 189, 0, 0))       'Stringlist Table
        Dim PLAYER_SCENARIO_VARIABLES As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 186, 0, 0))
        Dim RESEARCH_OBJECTIVES_LIST As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 190, 0, 0))

        Dim daDecision As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim stringIdInstance As Integer = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        Dim instanceId As Integer = stringIdInstance
        Dim changedDemands As New SimpleList
        ' Two candidate speakers are looked up. charid3 depends on the instance, and charId2 is
        ' used when charid3 comes back below 1.
        Dim charId2 As Integer = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        Dim charid3 As Integer = Helper_GetCharacterId(regimeId, 5, instanceId, 0, -1)
        Dim isChanged As Boolean = False
        ' isChanged only marks a refusal here; it prevents the focus write below.
        If daDecision = 0 Then
            'refuses
            isChanged = True
        End If

        If isChanged = False Then
            ' The focus is stored in column 4 of the PLAYER_FOCUS_1 row whose column 0 is the
            ' instance and whose column 1 is 4.
            game.Data.StringListObj(PLAYER_FOCUS_1).SetData2(0, instanceId, 1, 4, 4, daDecision, False)
        End If
        Dim researchObjectiveString As String
        ' Column 1 of the objective list row keyed by the choice gives the name shown in the
        ' acknowledgement.
        If daDecision > 0 Then
            researchObjectiveString = game.Data.StringListObj(RESEARCH_OBJECTIVES_LIST).GetData(0, daDecision, 1)
        Else
            researchObjectiveString = "nothing. No research target has been assigned."
        End If
        ' "confirmResearch" is stamped with the current round for this instance, for both a
        ' refusal and a chosen objective.
        game.Data.StringListObj(PLAYER_SCENARIO_VARIABLES).SetData2(0, instanceId, 1, "confirmResearch", 2, game.Data.Round, True)
        If charid3 < 1 Then
            charid3 = charId2
        End If

        Dim a4 As String = game.Data.StringListObj(CHARLIST).GetData(0, charid3, 2)
        Dim s1 As String = game.Data.StringListObj(CHARLIST).GetData(0, charid3, 3)
        Dim s2 As String = game.Data.StringListObj(CHARLIST).GetData(0, charid3, 4)
        Dim jobTitle As String = Helper_GetCharacterJobTitle(charid3, False, False)
        Dim reporter As String = s1 + " " + s2
        ' The SE_Present row must match both the story id in column 11 and the instance in column
        ' 12, so events for other instances of the same story stay pending.
        Dim rowNumb As Integer = game.Data.StringListObj(SE_General).FindRow2(11, storyId, 12, stringIdInstance)
        game.Data.StringListObj(SE_General).RemoveRow(rowNumb)
        Dim text As String = "Acknowledged sir.  We are focusing on " + researchObjectiveString + "."
        Helper_PlayWav_Acknowledged(charid3, False)
        Helper_Vidcom_Setup(charid3, False)
        Helper_Vidcom_Text(text, False)
        helper_vidcom_buttons(Nothing, False)
    End Sub
End Class
