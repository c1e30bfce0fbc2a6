' Runs a multi-pass dialog in which the current regime adds a reinforcement type to a formation
' type and pays for it in custom points. Each pass reads its state from UDS keys and renders one
' step with IO text, buttons and a slider. It then writes the keys the next pass needs as hidden
' fields, so STEP, INSTANCE1ID, STORYID and the chosen values must be re-emitted on every page.
' Step 1 shows the smallest level's composition, step 2 lists reinforcement types that can be
' added, step 3 picks a quantity, and step 4 clones the three related formation type rows and
' their garrison rows under fresh ids and proposes a name. The finish pass names the copies,
' rebalances some garrison counts, removes the event row and deducts points. The LATERPLEASE and
' ABORT branches end the event and return without touching the formation tables.
Partial Public Class EventRelatedClass

    Public Sub ExecHardcodedDecision_SetCreateCustomOOB(ByVal storyId As Integer)

        Dim data As String = "SE_Data" 'easy correction of wrong naming

        Dim delIO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim curRegID As Integer = game.Data.RegimeObj(game.Data.Turn).id


        'do your own stringlist checks here

        Dim delPresRandom As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 210, 0, 0))  'randomPresent
        ' Each del handle is an index into game.Data.StringListObj, obtained by passing a library
        ' name and id through CheckStringlistID and then GetStringListByID. Every later read and
        ' write goes through these indexes, so changing a library id here redirects all access to
        ' that table.
        Dim delCharData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 191, 0, 0))   'char
        Dim delCharName As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 196, 0, 0))   'name
        Dim delCharTitle As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 204, 0, 0))  'title
        delCharData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 191, 0, 0))
        delCharName = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 196, 0, 0))
        Dim delPhaseForce As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 123, 0, 0)) 'phaseForce
        Dim delTypeOOB As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 148, 0, 0))   'typeOOB
        Dim delStoryVariable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 144, 0, 0))   'storyVariable
        Dim delGameEvents2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 184, 0, 0))   'gameEvents2
        Dim delConcatOOB As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 188, 0, 0))   'concatOOB
        Dim delPresentWorldarea As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        Dim delGenericShipOOB As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 185, 0, 0))
        Dim delFleetTypeOOB As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 189, 0, 0))  'fleetTypeOOB
        Dim delGenericLandOOB As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 186, 0, 0))    'genericLandOOB
        Dim delBriefingRoom As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 190, 0, 0))   'briefingRoom
        Dim delSFTypeData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 225, 0, 0)) 'sfTypeData
        Dim delReinfTypeData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 363, 0, 0))
        Dim delOOBVariantType As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 232, 0, 0))  'oobVariantType
        Dim delDynamicCombatUnitList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 228, 0, 0)) 'dynamicUnitList
        Dim delCharacter As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 169, 0, 0)) 'character
        Dim delAssignment As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 168, 0, 0)) 'assignment
        ' By their use below, delOOBTypeModel rows hold the id in column 0, the name in column 1,
        ' a level in column 2, a family key in column 3, garrison ids in columns 12 and 13, a
        ' variant root in column 29 and a height in column 30. delGarrisonModel rows hold id,
        ' name, a 0/1 flag in column 2 and up to six reinforcement pairs in columns 7 to 18.
        Dim delOOBTypeModel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 236, 0, 0))
        Dim delGarrisonModel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 237, 0, 0))
        Dim delCombatUnitModel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(data, 238, 0, 0))

        'check for udsArray keys with this
        Dim choice As Integer = Val(Me.CheckUDSKey("CHOICE", "", 0, 0))
        ' All dialog state arrives as UDS keys that the previous pass set through buttons, the
        ' slider and hidden fields. Val turns empty or non-numeric text into 0, so a key that was
        ' not carried forward reads as 0.
        Dim abort As Integer = Val(Me.CheckUDSKey("ABORT", "", 0, 0))
        Dim step1 As Integer = Val(Me.CheckUDSKey("STEP", "", 0, 0))
        Dim stepOverrule As Integer = Val(Me.CheckUDSKey("OVERRULESTEP", "", 0, 0))
        ' Only the Finish button sets OVERRULESTEP, and it sets it to 100. That press therefore
        ' overrides the STEP 4 the page carried and reaches the finish block.
        If stepOverrule > 0 Then step1 = stepOverrule
        Dim popVersion As Integer = Val(Me.CheckUDSKey("VERSION", "", 0, 0))
        Dim choice1 As Integer = Val(Me.CheckUDSKey("CHOICE1", "", 0, 0))
        Dim choice2 As Integer = Val(Me.CheckUDSKey("CHOICE2", "", 0, 0))
        Dim choice3 As Integer = Val(Me.CheckUDSKey("CHOICE3", "", 0, 0))
        ' A first call without STEP lands on step 1. The clamps below keep the carried choices
        ' from going negative when they are re-emitted.
        If step1 < 1 Then step1 = 1
        If popVersion < 1 Then popVersion = 0
        If choice1 < 0 Then choice1 = 0
        If choice2 < 0 Then choice2 = 0
        If choice3 < 0 Then choice3 = 0

        ' INSTANCE1ID doubles as posOrgID. Together with storyId it locates the event row in
        ' delPresentWorldarea (story id in column 11, instance id in column 12) that the later,
        ' abort and finish paths remove.
        Dim instance1ID As Integer = Val(Me.CheckUDSKey("INSTANCE1ID", "", 0, 0))
        Dim laterPlease As Integer = Val(Me.CheckUDSKey("LATERPLEASE", "", 0, 0))
        Dim curOOBType As Integer = Val(Me.CheckUDSKey("OOBTYPE", "", 0, 0))
        Dim newOOBType As Integer = Val(Me.CheckUDSKey("NEWOOBTYPE", "", 0, 0))

        ' CUSTOM_ADD marks the add path chosen in step 1, CUSTOM_ADD2 holds the reinforcement
        ' index picked in step 2, and CUSTOM_ADD3 holds the slider quantity from step 3. Step 4
        ' consumes all three when it clones the rows.
        Dim customAdd As Integer = Val(Me.CheckUDSKey("CUSTOM_ADD", "", 0, 0))
        Dim customAdd2 As Integer = Val(Me.CheckUDSKey("CUSTOM_ADD2", "", 0, 0))
        Dim customAdd3 As Integer = Val(Me.CheckUDSKey("CUSTOM_ADD3", "", 0, 0))
        Dim customChange As Integer = Val(Me.CheckUDSKey("CUSTOM_CHANGE", "", 0, 0))
        Dim customDelete As Integer = Val(Me.CheckUDSKey("CUSTOM_DELETE", "", 0, 0))


        ' The points live in the delPresRandom row whose column 0 is the regime id and column 1 is
        ' "oobCustomPoints", with the value in column 2. The finish pass subtracts maxTotalNum
        ' from this value and writes it back.
        Dim custompoints As Integer = Val(game.Data.StringListObj(delPresRandom).GetData2(0, curRegID, 1, "oobCustomPoints", 2))

        'define a few necessary ids to execute the decision code
        Dim posOrgID As Integer = instance1ID
        Dim instance1Type As Integer = Val(game.Data.StringListObj(delGameEvents2).GetData(0, posOrgID, 1))

        Dim instance1List As New SimpleList

        ' The character tied to posOrgID is preferred. When that lookup gives an id below 1, the
        ' regime-wide character found with 8 is used, and the vidcom speaks through whichever was
        ' chosen.
        Dim usercharacterId As Integer = Helper_GetCharacterId(curRegID, 8, 0, 0, -1)
        Dim characterId As Integer = Helper_GetCharacterId(curRegID, 5, posOrgID, 0, -1)
        Dim ministerNameString As String = ""
        If characterId < 1 Then
            characterId = usercharacterId
        End If

        'populate your uds vars
        Dim charName As String = game.Data.StringListObj(delCharName).GetData(0, characterId, 2)
        Dim charFirstName As String = game.Data.StringListObj(delCharName).GetData(0, characterId, 3)
        Dim charSurName As String = game.Data.StringListObj(delCharName).GetData(0, characterId, 4)
        Dim charJobTitle As String = Helper_GetCharacterJobTitle(characterId, False, False)
        Dim characterSecName As String = charFirstName & " " & charSurName

        Dim ministerString As String

        'end populating uds vars

        'not sure why this is here, from the old hardcoded decision system. 
        Me.IO_AddClear()


        ' Returning here emits no hidden fields, so the dialog ends. Writing Round + 10 into
        ' nextCustomQuestion is the same delay the finish pass sets after a completed
        ' customization.
        If laterPlease > 0 Then

            Dim eventId2 As Integer = game.Data.StringListObj(delPresentWorldarea).FindRow2(11, storyId, 12, instance1ID)
            'end the event
            game.Data.StringListObj(delPresentWorldarea).RemoveRow(eventId2)

            game.Data.StringListObj(delPresRandom).SetData2(0, curRegID, 1, "nextCustomQuestion", 2, game.Data.Round + 10, True)

            ministerString = "Allright sir, we'll get back to you later. Have a nice day."

            'have something to set the role so auto response can happen. usually to acknowledged
            Helper_PlayWav_Acknowledged(characterId, False)
            Helper_Vidcom_Setup(characterId, False)

            Helper_Vidcom_Text(ministerString, False)
            helper_vidcom_buttons(Nothing, False)

            Return
        ElseIf abort > 0 Then

            ' ABORT removes the same event row but leaves nextCustomQuestion alone and shows no
            ' vidcom. Instead it sets the interface cue and writes 0 into column 4 of the
            ' delGenericShipOOB row matched by posOrgID in column 0 and 5 in column 1.
            Dim gameEventID As Integer = game.Data.StringListObj(delPresentWorldarea).FindRow2(11, storyId, 12, instance1ID)

            'end the event
            game.Data.StringListObj(delPresentWorldarea).RemoveRow(gameEventID)

            'set interface cue to category
            game.EditObj.interfaceCue = 2
            'end story return to category
            game.Data.StringListObj(delGenericShipOOB).SetData2(0, posOrgID, 1, 5, 4, 0, False)

            Return

        ElseIf choice > 0 Then
            'usually curOOBType
            curOOBType = choice

        End If


        'reset oob instance

        game.Data.StringListObj(delCharacter).SetData(0, "REGID", 1, curRegID, False)
        ' These rows in delCharacter are addressed by the key text in column 0 and have column 1
        ' overwritten on every pass that gets past the early returns.
        game.Data.StringListObj(delCharacter).SetData(0, "REGIMEID", 1, curRegID, False)
        game.Data.StringListObj(delCharacter).SetData(0, "ROUND", 1, game.Data.Round, False)
        game.Data.StringListObj(delCharacter).SetData(0, "ORGID", 1, posOrgID, False)

        ' OOBTYPE is emitted before any step-specific fields, so every later page carries the
        ' source type even when CHOICE is not set.
        Me.IO_AddHidden("OOBTYPE", curOOBType)

        'end general things



        Dim commander1Name As String
        Dim oob1Name As String
        Dim oob1ShortName As String
        Dim name As String
        Dim typeRows As Integer
        Dim row2 As Integer

        'get commanders

        Dim commander1ID As Integer = Val(game.Data.StringListObj(delOOBTypeModel).GetData2(3, curOOBType, 2, 2, 0))
        Dim commander2ID As Integer = Val(game.Data.StringListObj(delOOBTypeModel).GetData2(3, curOOBType, 2, 3, 0))

        ' The confirming buttons pass delMinister in this argument, while the Cancel buttons pass
        ' -1 instead.
        Dim delMinister As Integer = CheckGetEventByLib("SE_Present", 517, 0, 0)
        Dim x1 As Integer = 40
        Dim y1 As Integer = 50
        ' These three sums hold the total pair counts in the garrison rows of commander1ID,
        ' commander2ID and curOOBType. Step 4 uses their ratios to scale the quantity added to
        ' each level.
        Dim firstRowCount As Integer = 0
        Dim secRowCount As Integer = 0
        Dim thirdRowCount As Integer = 0

        commander1Name = game.Data.StringListObj(delOOBTypeModel).GetData(0, commander1ID, 1) 'this will already be short name
        oob1Name = game.Data.StringListObj(delOOBTypeModel).GetData(0, commander2ID, 1) 'this will already be short name
        oob1ShortName = game.Data.StringListObj(delOOBTypeModel).GetData(0, curOOBType, 1)

        ' Column 30 is the height of the source type. It is read before step 4 raises the copy's
        ' height by one, so the cost below always uses the source height.
        Dim height As Integer = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, curOOBType, 30)) 'height of the OOB

        Dim baseNumMenPerInfantry As Integer = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, curOOBType, 11))
        ' For example, 30 men per base and height 2 give 30 * 4 * 3 = 360. With height 0 the
        ' multiplier is skipped, so 15 men per base gives 60, which the floor below raises to 80.
        Dim maxTotalNum As Integer = baseNumMenPerInfantry * 4
        If height > 0 Then
            maxTotalNum *= height + 1
        End If

        If maxTotalNum < 80 Then maxTotalNum = 80

        ' name starts as commander1's name for the step 1 and step 2 prompts. Step 2 then reuses
        ' the same variable for each reinforcement name after its prompt has been built.
        name = game.Data.StringListObj(delOOBTypeModel).GetData(0, commander1ID, 1)


        Dim cnc As Integer
        ' cnc, taken from column 4 of commander1's row, selects both the garrison column used
        ' below and the suffix set at finish (Army/Corps/Brigade for 0,
        ' Division/Regiment/Battalion for 1). Any other value leaves the finish pass without
        ' renaming the formation type rows.
        cnc = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, commander1ID, 4))


        Dim line As Integer
        Dim typeID As Integer
        Dim nextTypeID As Integer
        Dim curTotal As Integer
        Dim extraMen As Integer
        Dim smallLeafID As Integer
        Dim arrayRow As Integer


        'get total number of men in existing op
        Dim cnc1 As Integer = 12
        ' cnc1 is column 12 when cnc is at least 1 and column 13 otherwise. The same column is
        ' later the only one whose copied garrison row receives the new pair.
        If cnc < 1 Then cnc1 = 13
        typeID = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, commander2ID, cnc1))
        typeRows = game.Data.StringListObj(delGarrisonModel).FindRow(0, typeID)
        For line = 1 To 6
            curTotal = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 5))
            nextTypeID = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 6))
            If curTotal > 0 And nextTypeID > 0 Then
                secRowCount += nextTypeID
            End If
        Next
        ' The same sum is taken for the source type's own garrison row and goes into
        ' thirdRowCount.
        typeID = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, curOOBType, cnc1))
        typeRows = game.Data.StringListObj(delGarrisonModel).FindRow(0, typeID)
        For line = 1 To 6
            curTotal = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 5))
            nextTypeID = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 6))
            If curTotal > 0 And nextTypeID > 0 Then
                thirdRowCount += nextTypeID
            End If
        Next
        ' commander1's garrison row is the one shown to the player as the battalion-sized OOB. Its
        ' pairs also fill reinfList and firstRowCount.
        typeID = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, commander1ID, cnc1))
        typeRows = game.Data.StringListObj(delGarrisonModel).FindRow(0, typeID)
        Dim totalNum As Integer = 0
        Dim reinfList As New SimpleList
        For line = 1 To 6
            curTotal = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 5))
            nextTypeID = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 6))
            If curTotal > 0 And nextTypeID > 0 Then
                ' Garrison pairs store reinforcement ids, and GetReinfTypeByID turns one into the
                ' index that ReinfRatio and ReinfName expect. A count of 4 with a ratio of 10 is
                ' listed as "- 40x" followed by the name.
                smallLeafID = game.HandyFunctionsObj.GetReinfTypeByID(curTotal)
                extraMen = nextTypeID * game.Data.ReinfRatio(smallLeafID)
                If ministerNameString.Length > 0 Then
                    ministerNameString &= vbCrLf
                End If
                ministerNameString &= "- " & extraMen.ToString & "x " & game.Data.ReinfName(smallLeafID)
                reinfList.AddWeight(curTotal, nextTypeID, smallLeafID, 0, 0, 0, 0, True, False, False)

                firstRowCount += nextTypeID
            End If
        Next


        ' unitList collects the reinforcement types (column 9 of the SF type data) of this
        ' regime's dynamic combat units whose SF type has Theater 0. These are the candidates for
        ' step 2.
        Dim unitList As New SimpleList
        For x = 0 To game.Data.StringListObj(delDynamicCombatUnitList).Length
            Dim unitRegID As Integer = Val(game.Data.StringListObj(delDynamicCombatUnitList).Data(x, 2))
            If unitRegID = game.Data.RegimeObj(game.Data.Turn).id Then
                Dim sfTypeDataID As Integer = Val(game.Data.StringListObj(delDynamicCombatUnitList).Data(x, 1))
                Dim unitReinfType As Integer = Val(game.Data.StringListObj(delSFTypeData).GetData(0, sfTypeDataID, 9))
                Dim unitSubType As Integer = Val(game.Data.StringListObj(delSFTypeData).GetData(0, sfTypeDataID, 2))
                Dim sfTypeNr As Integer = Val(game.Data.StringListObj(delDynamicCombatUnitList).Data(x, 5))
                If sfTypeNr > 0 Then
                    sfTypeNr = game.HandyFunctionsObj.GetSFTypeByID(sfTypeNr)
                    ' GetSFTypeByID maps the stored id to an SFTypeObj index. The -1 check skips
                    ' ids it cannot resolve before SFTypeObj is indexed.
                    If sfTypeNr > -1 AndAlso game.Data.SFTypeObj(sfTypeNr).Theater = 0 Then
                        unitList.AddWeight(unitReinfType, 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            End If
        Next
        ' Entries recorded in reinfList are removed from the candidates, so step 2 does not offer
        ' what the formation already contains.
        For x = 0 To reinfList.Counter
            unitList.Remove(reinfList.Data1(x))
        Next
        ' Reinforcement types 6 and 1 are never offered, whatever units the regime has.
        unitList.Remove(6)
        unitList.Remove(1)
        ' Step 1 shows the current composition and emits STEP 2 whichever button is pressed. Only
        ' the Add button also sets CUSTOM_ADD, which step 2 needs in order to show the candidate
        ' list.
        If step1 = 1 Then
            ministerString = "Sir," & vbCrLf & vbCrLf & "How are we going to customize '" & name & "' ? Note that the bigger variants of these Formation Type will be adjusted in the same fashion. Also note that you cannot change or remove the the trucks/APCs. They'll be automatically adjusted based on your changes."
            ministerString &= vbCrLf & vbCrLf & "Current battalion sized OOB:" & vbCrLf & ministerNameString

            y1 += Me.IO_AddTextAndReturnHeight(ministerString, x1, y1, 800, IO_ColNr.Black, IO_FontNr.Regular)
            y1 += 20

            ministerString = "Add Reinforcement Type"
            Me.IO_AddText(ministerString, 200, y1 + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ' Counter is the last index, since the loops run from 0 To Counter, so Counter < 5
            ' means at most five pairs and one of the six pair slots still free. Otherwise the
            ' button sets VERSION instead of CUSTOM_ADD, and the next pass shows the plain step 2
            ' page.
            If reinfList.Counter < 5 Then
                Me.IO_AddButton("Add", x1, y1, 150, "CUSTOM_ADD", 1, 0, "Click to add a reinforcement type to this Formation Type.", delMinister, 0)
            Else
                Me.IO_AddButton("Add", x1, y1, 150, "VERSION", 0, 1, "You cannot have more than 6 reinforcement types in a Formation Type.", delMinister, 0)
            End If
            y1 += 35 + 10
            Me.IO_AddButton("Cancel", x1, y1, 150, "VERSION", 0, 0, "Click to cancel making a new model.", -1, 0)

            ' These hidden fields are the only way the next pass learns which event and
            ' organisation it is working on.
            Me.IO_AddHidden("INSTANCE1ID", instance1ID)
            Me.IO_AddHidden("STORYID", storyId)
            Me.IO_AddHidden("STEP", 2)
        End If
        If step1 = 2 And customAdd > 0 Then
            ministerString = "Sir," & vbCrLf & vbCrLf & "What are we going to add to '" & name & "' ?"
            ministerString &= vbCrLf & vbCrLf & "Current battalion sized OOB:" & vbCrLf & ministerNameString

            y1 += Me.IO_AddTextAndReturnHeight(ministerString, x1, y1, 800, IO_ColNr.Black, IO_FontNr.Regular)
            y1 += 20

            ' Each button writes its unitList entry, a reinforcement index, into CUSTOM_ADD2. Step
            ' 3 and step 4 index ReinfName, ReinfRatio and ReinfId with that value.
            For x = 0 To unitList.Counter
                name = game.Data.ReinfName(unitList.Id(x))
                ministerString = "Add '" & name & "' complement."
                Me.IO_AddText(ministerString, 200, y1 + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Me.IO_AddButton("Add", x1, y1, 150, "CUSTOM_ADD2", unitList.Id(x), 0, "Select the Reinforcement Type to add.", delMinister, 0)
                y1 += 35 + 10
            Next
            Me.IO_AddButton("Cancel", x1, y1, 150, "VERSION", 0, 0, "Click to cancel making a new model.", -1, 0)

            Me.IO_AddHidden("INSTANCE1ID", instance1ID)
            Me.IO_AddHidden("STORYID", storyId)
            ' CUSTOM_ADD is carried forward because step 3 re-emits it for step 4.
            Me.IO_AddHidden("CUSTOM_ADD", customAdd)

            Me.IO_AddHidden("STEP", 3)
        ElseIf step1 = 2 Then
            ministerString = "Sir," & vbCrLf & vbCrLf & "Step 2"

            y1 += Me.IO_AddTextAndReturnHeight(ministerString, x1, y1, 800, IO_ColNr.Black, IO_FontNr.Regular)
            y1 += 20

            Me.IO_AddButton("Cancel", x1, y1, 150, "VERSION", 0, 0, "Click to cancel making a new model.", -1, 0)

            Me.IO_AddHidden("INSTANCE1ID", instance1ID)
            Me.IO_AddHidden("STORYID", storyId)

            Me.IO_AddHidden("STEP", 3)
        End If

        ' Step 3 chooses how many of the picked reinforcement go into the smallest level. The
        ' other levels are scaled from this number in step 4.
        If step1 = 3 Then
            ministerString = "Sir," & vbCrLf & vbCrLf & "How many '" & game.Data.ReinfName(customAdd2) & "' are we adding?"

            y1 += Me.IO_AddTextAndReturnHeight(ministerString, x1, y1, 800, IO_ColNr.Black, IO_FontNr.Regular)
            y1 += 20

            Dim minnum As Integer = 1
            Dim divid As Integer = 1
            ' The slider runs from 1 to half the battalion-level pair total, rounded up. For
            ' example, firstRowCount 9 gives Math.Ceiling(4.5) = 5.
            Dim minnum2 As Integer = Math.Ceiling(firstRowCount * 0.5)

            ' The label template multiplies the slider value by the reinforcement's ratio, so it
            ' shows men rather than pair counts.
            ministerString = "[[<value>*" & game.Data.ReinfRatio(customAdd2).ToString & "]] x" & game.Data.ReinfName(customAdd2)
            Me.IO_AddSlider(ministerString, "CUSTOM_ADD3", minnum, divid, minnum2, x1, y1, 550, IO_ColNr.Black, IO_FontNr.Regular, 0)
            y1 += 60
            Me.IO_AddButton("Confirm", x1, y1, 150, "VERSION", 0, 0, "Confirm the quantity in the slider above.", delMinister, 0)
            y1 += 35 + 10
            ' Emptying tempRenameString makes step 4 build a default name, since it keeps only
            ' strings of length 2 or more.
            game.EditObj.tempRenameString = ""
            game.EditObj.tempRenameString2 = ""
            game.EditObj.tempRenameString3 = ""
            Me.IO_AddButton("Cancel", x1, y1, 150, "VERSION", 0, 0, "Click to cancel making a new model.", -1, 0)

            Me.IO_AddHidden("INSTANCE1ID", instance1ID)
            Me.IO_AddHidden("STORYID", storyId)
            Me.IO_AddHidden("CUSTOM_ADD", customAdd)
            Me.IO_AddHidden("CUSTOM_ADD2", customAdd2)

            ' CUSTOM_ADD2 must reach step 4 here, because the cloning reads it and later step 4
            ' pages do not re-emit it.
            Me.IO_AddHidden("STEP", 4)

        ElseIf step1 = 3 Then
            ministerString = "Sir," & vbCrLf & vbCrLf & "Step 3"

            y1 += Me.IO_AddTextAndReturnHeight(ministerString, x1, y1, 800, IO_ColNr.Black, IO_FontNr.Regular)
            y1 += 20

            Me.IO_AddButton("Cancel", x1, y1, 150, "VERSION", 0, 0, "Click to cancel making a new model.", -1, 0)

            Me.IO_AddHidden("INSTANCE1ID", instance1ID)
            Me.IO_AddHidden("STORYID", storyId)

            Me.IO_AddHidden("STEP", 3)
        End If

        If step1 = 4 Then

            ' NEWOOBTYPE is emitted as a hidden field once the copies exist. Re-rendering step 4,
            ' for example after a rename, then skips this block, so the rows are cloned only once
            ' per dialog.
            If newOOBType < 1 Then

                game.EditObj.tempRenameString = ""
                game.EditObj.tempRenameString2 = ""
                game.EditObj.tempRenameString3 = ""


                ' New ids start ten above the highest existing id in column 0. For example, a
                ' highest formation type id of 500 gives base 510: the copy of curOOBType gets
                ' 510, the copy of commander2ID gets 512 and the copy of commander1ID gets 514.
                ' Garrison ids follow the same offsets from their own base.
                Dim theirnewCurOOBType1 As Integer = game.Data.StringListObj(delOOBTypeModel).GetHighestValue(0, False) + 10
                Dim theirnewTypeID As Integer = game.Data.StringListObj(delGarrisonModel).GetHighestValue(0, False) + 10
                Dim sourceOOBType As Integer

                For startnum = 1 To 3

                    Dim newCurOOBType As Integer = theirnewCurOOBType1
                    Dim newTypeID As Integer = theirnewTypeID
                    If startnum = 3 Then
                        sourceOOBType = curOOBType
                        newCurOOBType += 0
                        newTypeID += 0
                    End If
                    If startnum = 2 Then
                        sourceOOBType = commander2ID
                        newCurOOBType += 2
                        newTypeID += 2
                    End If
                    If startnum = 1 Then
                        sourceOOBType = commander1ID
                        newCurOOBType += 4
                        newTypeID += 4
                    End If

                    ' row2 is the source row that is copied, and it stays unchanged except through
                    ' the garrison ids it references.
                    row2 = game.Data.StringListObj(delOOBTypeModel).FindRow(0, sourceOOBType)

                    game.Data.StringListObj(delOOBTypeModel).AddRow(game.Data.StringListObj(delOOBTypeModel).Length)

                    ' Length is the last row index, as the loops over 0 To Length show. Right
                    ' after AddRow it therefore points at the row just added.
                    arrayRow = game.Data.StringListObj(delOOBTypeModel).Length
                    ' Only columns 0 to 28 are copied here. Columns 29 and 30 are set afterwards,
                    ' and only for the copy of curOOBType.
                    For line = 0 To 28
                        game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, line) = game.Data.StringListObj(delOOBTypeModel).Data(row2, line)
                        If line = 0 Then
                            game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, line) = newCurOOBType.ToString
                        End If

                        ' Every copy gets the new base id as its family key. This is what lets the
                        ' commander lookup and the finish pass reach all three copies from
                        ' newOOBType.
                        If line = 3 Then
                            game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, line) = theirnewCurOOBType1.ToString
                        End If


                        ' The copy of curOOBType gets "; REGIMEID==<regime>; oob.<curOOBType>>0;"
                        ' appended to column 5. If the text already ended in ";", for example
                        ' "a;", the result "a;; REGIMEID==7; oob.120>0;" is collapsed to "a;
                        ' REGIMEID==7; oob.120>0;" by the replace below.
                        If startnum = 3 And line = 5 Then
                            game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, line) = game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, line) & "; REGIMEID==" & game.Data.RegimeObj(game.Data.Turn).id.ToString & "; oob." & curOOBType.ToString & ">0;"

                        End If
                        If startnum = 3 And line = 5 Then
                            'get rid of double ';' replace with one.
                            game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, line) = game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, line).Replace(";;", ";")

                        End If

                        ' Any positive garrison id in columns 12 to 21 is redirected to a new id.
                        ' Column cnc1 and every column from 13 up get newTypeID + 1, and otherwise
                        ' newTypeID is used.
                        If line >= 12 And line <= 21 Then
                            typeID = Val(game.Data.StringListObj(delOOBTypeModel).Data(row2, line))
                            If typeID > 0 Then


                                Dim newTypeID2 As Integer = newTypeID
                                ' For example, with newTypeID 310 and cnc1 13, column 12 becomes
                                ' 310 and column 13 becomes 311. With cnc1 12, both columns become
                                ' 311.
                                If cnc1 = line Or line >= 13 Then
                                    newTypeID2 = newTypeID + 1
                                Else
                                    newTypeID2 = newTypeID
                                End If
                                game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, line) = newTypeID2.ToString

                                ' Garrison rows are duplicated only for columns 12 and 13. The new
                                ' row takes the redirected id in column 0, so each copied
                                ' formation type points at its own garrison row.
                                If line <= 13 Then

                                    Dim typeRow As Integer = game.Data.StringListObj(delGarrisonModel).FindRow(0, typeID)
                                    game.Data.StringListObj(delGarrisonModel).AddRow(game.Data.StringListObj(delGarrisonModel).Length)
                                    Dim row As Integer = game.Data.StringListObj(delGarrisonModel).Length
                                    Dim setrow5 As Integer = -1

                                    For line2 = 0 To 18

                                        game.Data.StringListObj(delGarrisonModel).Data(row, line2) = game.Data.StringListObj(delGarrisonModel).Data(typeRow, line2)

                                        If line2 = 0 Then
                                            game.Data.StringListObj(delGarrisonModel).Data(row, line2) = newTypeID2.ToString
                                        End If
                                        ' After this loop, setrow5 is the last odd pair column
                                        ' from 7 to 17 that holds a positive reinforcement id, or
                                        ' -1 when no pair is filled.
                                        If line2 = 7 Or line2 = 9 Or line2 = 11 Or line2 = 13 Or line2 = 15 Or line2 = 17 Then
                                            If CInt(Val(game.Data.StringListObj(delGarrisonModel).Data(row, line2))) > 0 Then
                                                setrow5 = line2

                                            End If
                                        End If
                                    Next

                                    ' The new pair goes into the slot after the last filled one.
                                    ' If pairs 7/8, 9/10 and 11/12 are filled, setrow5 becomes 13,
                                    ' the reinforcement id goes to column 13 and the count to
                                    ' column 14. ReinfId converts the chosen index back to the id
                                    ' format the garrison rows store.
                                    If cnc1 = line And setrow5 > 0 Then
                                        setrow5 += 2
                                        'here gives leaf
                                        game.Data.StringListObj(delGarrisonModel).Data(row, setrow5) = game.Data.ReinfId(customAdd2).ToString
                                        Dim extraaddmen As Integer = customAdd3

                                        If startnum = 1 Then
                                            extraaddmen = customAdd3

                                        ElseIf startnum = 2 Then
                                            ' VB's "/" divides in floating point, so Math.Ceiling
                                            ' rounds a fractional share up. For example, 2 added
                                            ' to a level whose sums are 9 and 20 gives
                                            ' Math.Ceiling(2 * 20 / 9) = Math.Ceiling(4.44) = 5.
                                            extraaddmen = Math.Ceiling(customAdd3 * secRowCount / firstRowCount)
                                        ElseIf startnum = 3 Then
                                            extraaddmen = Math.Ceiling(customAdd3 * thirdRowCount / firstRowCount)
                                        End If

                                        game.Data.StringListObj(delGarrisonModel).Data(row, setrow5 + 1) = extraaddmen.ToString
                                    End If

                                End If
                            End If
                        End If




                    Next
                    ' Only the copy of curOOBType is the new type the player deploys. It becomes
                    ' newOOBType, its height rises by one, and column 29 points at the source's
                    ' variant root, or at the source itself when it has none.
                    If startnum = 3 Then

                        height += 1
                        newOOBType = newCurOOBType

                        Dim oobVariant As Integer = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, curOOBType, 29))
                        If oobVariant < 1 Then oobVariant = curOOBType

                        game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, 29) = oobVariant.ToString
                        game.Data.StringListObj(delOOBTypeModel).Data(arrayRow, 30) = height.ToString

                    End If


                    ' Each copy gets a combat unit model row keyed by its new id and this regime.
                    ' The variant count below counts exactly these rows.
                    game.Data.StringListObj(delCombatUnitModel).AddRowWithData(newCurOOBType.ToString, curRegID.ToString, "1", "0", "1", "999", "999", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                Next
            End If


            charJobTitle = game.Data.StringListObj(delOOBVariantType).Data(instance1List.Id(0), 5)
            ' variantCount starts at 1 and adds one for every formation type sharing the new
            ' type's variant root that has a combat unit model row for this regime. Its Roman
            ' numeral is appended to the default name.
            Dim oobVariant2 As Integer = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, newOOBType, 29))
            Dim variantCount As Integer = 1
            For x2 = 0 To game.Data.StringListObj(delOOBTypeModel).Length
                extraMen = Val(game.Data.StringListObj(delOOBTypeModel).Data(x2, 29))
                'go through it to count how many are there
                If extraMen = oobVariant2 Then
                    If CInt(Val(game.Data.StringListObj(delCombatUnitModel).GetData2(0, CInt(Val(game.Data.StringListObj(delOOBTypeModel).Data(x2, 0))), 1, game.Data.RegimeObj(game.Data.Turn).id, 0))) > 0 Then variantCount += 1
                End If
            Next

            Dim nameout As String = ""
            ' Step 3 and the first step 4 pass empty tempRenameString, so the first render builds
            ' "<root name without Army/Division> <numeral>". A name of two or more characters is
            ' kept across later renders, including one set through the rename button.
            If game.EditObj.tempRenameString.Length < 2 Then
                nameout = game.Data.StringListObj(delOOBTypeModel).GetData(0, oobVariant2 - 0, 1) 'this will already be short name
                nameout = nameout.Replace(" Army", "")
                nameout = nameout.Replace(" Division", "")
                Dim romanNumeral As String = game.HandyFunctionsObj.GetRomanNumerical(variantCount)
                nameout = nameout & " " & romanNumeral
                game.EditObj.tempRenameString = nameout
            Else : nameout = game.EditObj.tempRenameString
            End If

            'IO add text
            ministerString = "Sir," & vbCrLf & vbCrLf & "The current names for this new custom Formation Type are: "
            ministerString &= vbCrLf
            ' The Brigade, Corps and Army lines appear only when cnc is 0. The other three lines
            ' are listed for every cnc.
            If cnc = 0 Then
                ministerString &= "-" & nameout & " Brigade " & vbCrLf
                ministerString &= "-" & nameout & " Corps " & vbCrLf
                ministerString &= "-" & nameout & " Army " & vbCrLf
            End If
            ministerString &= "-" & nameout & " Battalion " & vbCrLf
            ministerString &= "-" & nameout & " Regiment " & vbCrLf
            ministerString &= "-" & nameout & " Division " & vbCrLf
            ministerString &= vbCrLf
            ministerString &= "If you want you can rename the '" & nameout & "' part of these names."

            y1 += Me.IO_AddTextAndReturnHeight(ministerString, x1, y1, 800, IO_ColNr.Black, IO_FontNr.Regular)
            y1 += 20
            'IO add button
            Me.IO_AddButton("RENAME", x1, y1, 200, "HARD_TEMPRENAME", 0, 0, "Click to rename your customized Formation Type", delMinister, 0)
            y1 += 40

            ministerString = "When ready press 'finish' below."

            y1 += Me.IO_AddTextAndReturnHeight(ministerString, x1, y1, 800, IO_ColNr.Black, IO_FontNr.Regular)
            y1 += 20

            ' The Finish button sets OVERRULESTEP to 100 instead of changing STEP. The hidden
            ' fields below still carry everything the finish block reads.
            Me.IO_AddButton("Finish", x1, y1, 150, "OVERRULESTEP", 100, 0, "End the customization process.", delMinister, 0)

            ' CHOICE restores curOOBType on the finish pass, and NEWOOBTYPE gives it the base id
            ' of the three copies.
            Me.IO_AddHidden("CHOICE", choice)
            Me.IO_AddHidden("INSTANCE1ID", instance1ID)
            Me.IO_AddHidden("CHOICE1", choice1)
            Me.IO_AddHidden("CHOICE2", choice2)
            Me.IO_AddHidden("VERSION", popVersion)
            Me.IO_AddHidden("STORYID", storyId)
            Me.IO_AddHidden("NEWOOBTYPE", newOOBType)

            Me.IO_AddHidden("STEP", 4)


        ElseIf step1 > 4 Then
            step1 = 100
        End If


        ' The finish block relies on the copies sitting at newOOBType, newOOBType + 2 and
        ' newOOBType + 4, as step 4 created them.
        If step1 >= 100 Then


            Dim newcopyoob As Integer

            newcopyoob = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, newOOBType, 29))

            'rename type names                

            For startnum = 1 To 3

                'go through 3 times for each thing, do things using newOOBType incrementally

                Dim newRow As Integer = newOOBType
                ' The copy of curOOBType (offset 0) is named as the largest level, offset 2 as the
                ' middle level and offset 4 as the smallest level. The suffixes come from the cnc
                ' set.
                If cnc = 0 Then
                    If startnum = 1 Then
                        game.Data.StringListObj(delOOBTypeModel).SetData(0, newOOBType, 1, game.EditObj.tempRenameString & " Army", False)
                    ElseIf startnum = 2 Then
                        newRow = newOOBType + 2
                        game.Data.StringListObj(delOOBTypeModel).SetData(0, newRow, 1, game.EditObj.tempRenameString & " Corps", False)
                    ElseIf startnum = 3 Then
                        newRow = newOOBType + 4
                        game.Data.StringListObj(delOOBTypeModel).SetData(0, newRow, 1, game.EditObj.tempRenameString & " Brigade", False)
                    End If
                ElseIf cnc = 1 Then
                    If startnum = 1 Then
                        game.Data.StringListObj(delOOBTypeModel).SetData(0, newOOBType, 1, game.EditObj.tempRenameString & " Division", False)
                    ElseIf startnum = 2 Then
                        newRow = newOOBType + 2
                        game.Data.StringListObj(delOOBTypeModel).SetData(0, newRow, 1, game.EditObj.tempRenameString & " Regiment", False)
                    ElseIf startnum = 3 Then
                        newRow = newOOBType + 4
                        game.Data.StringListObj(delOOBTypeModel).SetData(0, newRow, 1, game.EditObj.tempRenameString & " Battalion", False)
                    End If
                End If
                ' Each copy's garrison rows in columns 12 and 13 are renamed by their column 2
                ' flag. A flag of 0 takes the Division/Regiment/Battalion suffix for the level, a
                ' flag of 1 takes Army/Corps/Brigade, and any other flag is left unnamed.
                For line = 12 To 13
                    typeID = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, newRow, line))
                    If typeID > 0 Then
                        smallLeafID = Val(game.Data.StringListObj(delGarrisonModel).GetData(0, typeID, 2))

                        If startnum = 1 Then
                            If smallLeafID = 0 Then
                                game.Data.StringListObj(delGarrisonModel).SetData(0, typeID, 1, game.EditObj.tempRenameString & " Division", False)
                            ElseIf smallLeafID = 1 Then
                                game.Data.StringListObj(delGarrisonModel).SetData(0, typeID, 1, game.EditObj.tempRenameString & " Army", False)
                            End If

                        End If

                        If startnum = 2 Then
                            If smallLeafID = 0 Then
                                game.Data.StringListObj(delGarrisonModel).SetData(0, typeID, 1, game.EditObj.tempRenameString & " Regiment", False)
                            ElseIf smallLeafID = 1 Then
                                game.Data.StringListObj(delGarrisonModel).SetData(0, typeID, 1, game.EditObj.tempRenameString & " Corps", False)
                            End If


                        End If

                        If startnum = 3 Then
                            If smallLeafID = 0 Then
                                game.Data.StringListObj(delGarrisonModel).SetData(0, typeID, 1, game.EditObj.tempRenameString & " Battalion", False)
                            ElseIf smallLeafID = 1 Then
                                game.Data.StringListObj(delGarrisonModel).SetData(0, typeID, 1, game.EditObj.tempRenameString & " Brigade", False)
                            End If
                        End If

                    End If
                Next
            Next

            ' This second pass revisits the same three copies and adjusts only the garrison rows
            ' whose column 2 flag is 0.
            For startnum = 1 To 3

                Dim newRow As Integer = newOOBType
                If startnum = 1 Then
                ElseIf startnum = 2 Then
                    newRow = newOOBType + 2
                ElseIf startnum = 3 Then
                    newRow = newOOBType + 4
                End If

                For combatUnitLoop = 12 To 13
                    extraMen = Val(game.Data.StringListObj(delOOBTypeModel).GetData(0, newRow, combatUnitLoop))
                    If extraMen > 0 Then
                        smallLeafID = Val(game.Data.StringListObj(delGarrisonModel).GetData(0, extraMen, 2))

                        If smallLeafID = 0 Then

                            typeID = extraMen

                            typeRows = game.Data.StringListObj(delGarrisonModel).FindRow(0, typeID)
                            Dim typeinf As Integer = 0, typehvy As Integer = 0
                            For line = 1 To 6
                                curTotal = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 5))
                                nextTypeID = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 6))

                                If curTotal > 0 And nextTypeID > 0 Then
                                    smallLeafID = game.HandyFunctionsObj.GetReinfTypeByID(curTotal)

                                    ' Each pair is sorted by its stored reinforcement id into one
                                    ' of two fixed groups. Ids outside both groups affect neither
                                    ' total.
                                    If curTotal = 26 Or curTotal = 37 Or curTotal = 38 Or curTotal = 40 Or curTotal = 28 Or curTotal = 55 Or curTotal = 66 Or curTotal = 67 Then
                                        typehvy += nextTypeID
                                    ElseIf curTotal = 27 Or curTotal = 34 Then
                                        typeinf += nextTypeID
                                    End If
                                End If
                            Next

                            ' When the first group outnumbers a non-empty second group, every pair
                            ' of the second group gains the whole difference. For example, heavy
                            ' 10 against pairs of 4 and 2 raises both pairs by 4, to 8 and 6, and
                            ' the new counts are written straight into the garrison row.
                            If typeinf > 0 AndAlso typehvy > typeinf Then
                                For line = 1 To 6
                                    curTotal = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 5))
                                    nextTypeID = Val(game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 6))

                                    If curTotal > 0 And nextTypeID > 0 Then
                                        smallLeafID = game.HandyFunctionsObj.GetReinfTypeByID(curTotal)

                                        If curTotal = 27 Or curTotal = 34 Then
                                            nextTypeID += (typehvy - typeinf)
                                            game.Data.StringListObj(delGarrisonModel).Data(typeRows, line * 2 + 6) = nextTypeID.ToString
                                        End If

                                    End If
                                Next

                            End If

                        End If
                    End If

                Next
            Next

            ' The event row is removed only here, on a finished dialog, or in the later and abort
            ' branches.
            Dim gameEventId As Integer = game.Data.StringListObj(delPresentWorldarea).FindRow2(11, storyId, 12, instance1ID)
            'end the event
            game.Data.StringListObj(delPresentWorldarea).RemoveRow(gameEventId)

            ' The cost is maxTotalNum, computed from the source type before the copies existed.
            custompoints -= maxTotalNum
            game.Data.StringListObj(delPresRandom).SetData2(0, curRegID, 1, "oobCustomPoints", 2, custompoints, True)
            ' The next custom question is pushed ten rounds ahead, the same delay used by the
            ' later branch.
            game.Data.StringListObj(delPresRandom).SetData2(0, curRegID, 1, "nextCustomQuestion", 2, game.Data.Round + 10, True)

            ' The confirmation uses tempRenameString, the same base name the finish pass wrote
            ' into the copies.
            ministerString = "The new customized Formation Type '" & game.EditObj.tempRenameString & "' is now available for immediate deployment, sir."

            Helper_PlayWav_Acknowledged(characterId, False)
            Helper_Vidcom_Setup(characterId, False)

            Helper_Vidcom_Text(ministerString, False)
            helper_vidcom_buttons(Nothing, False)


        End If

    End Sub

End Class
