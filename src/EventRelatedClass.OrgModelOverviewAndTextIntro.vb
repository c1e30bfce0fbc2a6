' Builds two letter-style event screens for an organisation: a choice of models to start
' developing, and an overview of its current tasks. Both screens begin with Helper_TextIntro and
' end with Helper_TextExtro. Helper_TextIntro draws the subject and sender block and returns a
' height that callers use as the first body y. All data are read by column number from string
' lists resolved through CheckStringlistID and GetStringListByID. Values go through Val, so an
' empty or non-numeric cell reads as 0. Layout is tracked in a running txtpos that each drawn
' block moves down.
Partial Public Class EventRelatedClass
    Inherits Object

    ''' <summary>
    ''' Offers one choice block for each hardcoded model the player owns whose armor or gun type
    ''' matches this organisation's unit type. Blocks are laid out two per row, followed by a "No
    ''' new orders!" block in the next free slot. Each Start Development button sends its model id
    ''' with CHOICE to one event; the abort button sends 1 with ABORT to that same event.
    ''' </summary>
    Public Sub ExecHardcodedStory_SetModelForOrg(storyId As Integer, instance1id As Integer, instance2id As Integer)

        Dim SE_Name As String = "SE_Data"


        Dim IO_Stringlist_Events As Integer = CheckStringlistID("SE_IO", 158, 0, 0)


        Dim s As String
        Dim txtpos As Integer


        ' playerRID is the regime whose turn it is; only model rows owned by it are offered below.
        Dim playerRID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        'Reload
        playerRID = game.Data.RegimeObj(game.Data.Turn).id

        ' Each ..._SLI_Name holds the string list index resolved from an SE_Data library id; rows
        ' are then read by column number.
        Dim DevelopmentLine_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 191, 0, 0))
        Dim DevelLineReport_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 196, 0, 0))
        Dim OrgTask_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 204, 0, 0))

        'Reload in SLI and remove once all old SE are replaced
        DevelopmentLine_SLI_Name = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 191, 0, 0))
        DevelLineReport_SLI_Name = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 196, 0, 0))

        Dim Org_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 123, 0, 0))
        Dim UnitTechBin_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 148, 0, 0))
        Dim GTCB_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 144, 0, 0))
        Dim OrgToDevLine_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 184, 0, 0))
        Dim unitmodel_sli_name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 185, 0, 0))
        Dim hardcodedmodel_sli_name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 189, 0, 0))
        Dim FortModule_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 188, 0, 0))
        Dim GTCF_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 187, 0, 0))
        Dim GTFM_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 190, 0, 0))
        Dim M_Model_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 225, 0, 0))
        Dim M_HardcodedModel_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 228, 0, 0))
        Dim RegimePlayer_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 169, 0, 0))

        ' instance is the organisation id, used as the row key in OrgToDevLine and passed to the
        ' intro and extro.
        Dim instance As Integer = instance1id

        'Find the  Technology to advance for Warfare.
        Dim uam As Integer = Val(game.Data.StringListObj(OrgToDevLine_SLI_Name).GetData(0, instance, 1)) 'Unittype := unitarmortype for which we enacted the ExecHardcodedTech_BinaryTech

        Dim hasnodirector As Boolean = False
        Dim leadercID As Integer
        leadercID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.OrganisationDirector, instance, 0, -1)
        If leadercID < 1 Then
            hasnodirector = True
        End If

        ' Stores the story id, the organisation instance and COMING_IN_FRESH = 1 as hidden values
        ' on the screen being built, alongside the buttons added below.
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)
        IO_AddHidden("COMING_IN_FRESH", 1)

        'MAIN TEXT

        'Intro
        txtpos = Helper_TextIntro("<orgname> overview", 1, instance, 0)

        s = vbCrLf & "Sir," & vbCrLf & vbCrLf

        s = s & "What kind of model should we develop? "
        ' A fixed 105-pixel step reserves room for the greeting and question rather than measuring
        ' their height.
        IO_AddText(s, 0, txtpos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False) : txtpos += 105

        ' One event id serves every button on this screen; the buttons differ only in CHOICE or
        ' ABORT and the value they pass.
        Dim tempevent As Integer = CheckGetEventByLib("SE_Present", 517, 0, 0) 'Start new model line.
        ' modellist records each model already shown with weight 1, so a model id appearing in
        ' several hardcoded rows gets a single block.
        Dim modellist As New SimpleList

        Dim modelID, unittypeid, ownerrid, confdisq, presencetypeid As Integer
        Dim baseCost, newversionCost As Integer
        Dim modelname, MDescr As String
        ' x2adjust is the left edge of the current block: 0 for the left column, 420 for the
        ' right.
        Dim x2adjust As Integer = 0
        ' Each hardcoded model row supplies unit type, model id, owner regime, the
        ' disqualification value and presence type from columns 0, 1, 2, 4 and 5.
        For i = 0 To game.Data.StringListObj(M_HardcodedModel_SLI_Name).Length
            unittypeid = Val(game.Data.StringListObj(M_HardcodedModel_SLI_Name).Data(i, 0))
            modelID = Val(game.Data.StringListObj(M_HardcodedModel_SLI_Name).Data(i, 1))
            ownerrid = Val(game.Data.StringListObj(M_HardcodedModel_SLI_Name).Data(i, 2))
            confdisq = Val(game.Data.StringListObj(M_HardcodedModel_SLI_Name).Data(i, 4))
            presencetypeid = Val(game.Data.StringListObj(M_HardcodedModel_SLI_Name).Data(i, 5))

            ' A row qualifies only when the player owns it, confdisq is zero or more, and
            ' FindWeight finds the model not yet listed (below 1).
            If ownerrid = playerRID And confdisq >= 0 And modellist.FindWeight(modelID, -1, -1, -1, -1, -1) < 1 Then
                'Check unit armortype id matches
                Dim currentarmorTypeID As Integer = Val(game.Data.StringListObj(M_Model_SLI_Name).GetData(0, modelID, 7))
                Dim currentguntypeid As Integer = Val(game.Data.StringListObj(M_Model_SLI_Name).GetData(0, modelID, 8))
                ' uam is compared with both column 7 and column 8 of the model row; a match on
                ' either one is enough.
                If currentarmorTypeID = uam Or currentguntypeid = uam Then
                    'Yes, add.
                    Call IO_AddTemporaryPic(x2adjust, txtpos, 410, 75, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)

                    'MODEL PIC
                    Call IO_AddTemporaryPic(x2adjust + 5, txtpos + 5, 116, 70, "shadow/complex1/model/" & modelID.ToString & ".png", Color.White, 0)
                    ' Marking the model here is what makes the FindWeight test skip later rows
                    ' with the same id.
                    modellist.Add(modelID, 1, 0, 0, 0, 0, 0, True, False)

                    MDescr = Me.game.Data.StringListObj(M_Model_SLI_Name).GetData(0, modelID, 1)


                    ' Helper_GetModelCost is asked twice for the same model, with the second
                    ' argument False and then True; both results feed the short cost line and the
                    ' tooltip.
                    newversionCost = Helper_GetModelCost(modelID, False, 0, game.Data.RegimeObj(game.Data.Turn).id)
                    baseCost = Helper_GetModelCost(modelID, True, 0, game.Data.RegimeObj(game.Data.Turn).id)

                    ' Example: baseCost 50 and newversionCost 120 give "Cost: 50 BP / 120 BP"; a
                    ' baseCost of 0 or -1 gives "Cost: 120 BP"; if both are 0 or less, only "Cost:
                    ' " remains.
                    s = "New model of:" & MDescr & vbCrLf & "Cost: "
                    If baseCost > 0 Then s = s & baseCost.ToString & " BP"
                    If baseCost > 0 Then s = s & " / "
                    If newversionCost > 0 Then s = s & newversionCost.ToString & " BP"

                    Call IO_AddText(s, x2adjust + 120, txtpos, 320, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' The tooltip labels baseCost as the new-version cost and newversionCost as
                    ' the completely-new-model cost; a baseCost of exactly -1 drops the first of
                    ' those two lines.
                    modelname = "Start developing a new model of " & MDescr & "." & vbCrLf & "Cost of new version: " & baseCost.ToString & " BP." & vbCrLf & "Cost of completely new model: " & newversionCost.ToString & " BP."
                    If baseCost = -1 Then modelname = "Start developing a new model of " & MDescr & "." & vbCrLf & "Cost of completely new model: " & newversionCost.ToString & " BP."
                    Call IO_AddButton("Start Development", x2adjust + 120, txtpos + 40, 190, "CHOICE", modelID, 0, modelname, tempevent, 3)

                    ' Alternates columns: a block at x 0 sends the next one to x 420, and a block
                    ' at 420 returns to x 0 and moves txtpos down 80 for a new row. With three
                    ' matches, the first row holds x 0 and 420, the second row holds x 0, and the
                    ' next slot is x 420 on the second row.
                    If x2adjust < 400 Then
                        x2adjust = 420
                    Else
                        x2adjust = 0
                        txtpos += 80
                    End If
                End If
            End If
        Next

        ' The abort block takes the next free slot. It shares the last row when an odd number of
        ' models was shown. Otherwise it starts a fresh row at x 0, which includes the case where
        ' no model matched.
        Call IO_AddTemporaryPic(x2adjust, txtpos, 410, 75, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)

        s = "Do not give any new orders and the organisation will keep doing what it is doing."
        Call IO_AddText(s, x2adjust + 25, txtpos, 380, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        modelname = "Keep the Organisation orders as they are."
        Call IO_AddButton("No new orders!", x2adjust + 25, txtpos + 40, 190, "ABORT", 1, 0, modelname, tempevent, 3)
        ' Moves past the row holding the abort block so the extro starts below it.
        txtpos += 80

        x2adjust = 0

        'Extro
        s = Helper_TextExtro(1, instance)
        ' The extro gets the same instance type 1 and organisation as the intro.
        Call IO_AddText(s, 0, txtpos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

    ''' <summary>
    ''' Lists every task row of this organisation in the unit model list. Each task gets a header, a
    ''' labels column and a values column, plus any start-of-turn log lines the player's Technology
    ''' list holds for that task's development line. Research lines (DevLine 1-3) show discovery
    ''' points and focus. Warfare lines (4-6) show progress and costs for a technology target, a
    ''' build task and a new installation when these exist.
    ''' </summary>
    Public Sub ExecHardcodedStory_Org_Overview(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim SE_Name As String = "SE_Data"
        Dim tstring As String
        Dim leadercID As Integer
        Dim txtpos As Integer

        Dim PrReg As Integer
        Dim DevLine As Integer
        Dim OldToPresent As Integer

        Dim DPoints As Integer

        Dim FocusID As Integer
        Dim FocusName As String = ""
        Dim WFTargetTypeID As Integer
        Dim temSt1 As String = ""
        Dim TECHTARGET As Integer
        Dim tarpoint As Integer
        Dim tarpri As Integer
        Dim temp1 As String

        Dim playerRID As Integer
        Dim hasnodirector As Boolean
        Dim PhysicalREvent As Integer
        Dim NewInstallationEvent As Integer
        Dim OrgID As Integer
        Dim LeaderPriority As Integer
        Dim OrgStartTurn As Integer
        Dim price100 As Single
        Dim remainingPoints As Integer
        Dim fbc, btypecode, bfortmodule, fbp, cbp, achievement As Integer
        Dim buildname As String
        Dim tech, effcost As Integer

        Dim IO_Stringlist_Events As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        playerRID = game.Data.RegimeObj(game.Data.Turn).id
        playerRID = game.Data.RegimeObj(game.Data.Turn).id

        'General info
        Dim Event_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 191, 0, 0))
        Dim PhysicalREvent_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 306, 0, 0))
        Dim DevelLineReport_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 196, 0, 0))
        Dim OrgTask_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 204, 0, 0))

        'Reload in SLI and remove once all old SE are replaced
        Event_SLI_Name = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 191, 0, 0))
        DevelLineReport_SLI_Name = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 196, 0, 0))

        ' Several names here resolve to other library ids than the same names in
        ' ExecHardcodedStory_SetModelForOrg (FortModule is 189 here and 188 there; GTCF is 188
        ' here and 187 there), so lookups copied between the two methods need checking.
        Dim Org_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 123, 0, 0))
        Dim UnitTechBin_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 148, 0, 0))
        Dim GTCB_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 144, 0, 0))
        Dim OrgToDevLine_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 184, 0, 0))
        Dim unitmodel_sli_name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 185, 0, 0))
        Dim FortModule_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 189, 0, 0))
        Dim GTCF_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 188, 0, 0))
        Dim M_Model_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 225, 0, 0))
        Dim M_Unit_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 228, 0, 0))
        Dim M_Fort_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 236, 0, 0))
        Dim M_Buildtask_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 238, 0, 0))

        Dim FocusName_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 143, 0, 0))

        Dim Technology_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 211, 0, 0))
        Dim GenRES_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 186, 0, 0))
        Dim Class_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 187, 0, 0))
        Dim Target_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 190, 0, 0))
        Dim P_Buildtask_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 210, 0, 0))

        Dim bt As New SimpleList

        Dim instance As Integer = instance1id

        ' PrReg is column 1 of this organisation's OrgToDevLine row; it selects the header text
        ' for each task and gates the Customization Points line.
        PrReg = Val(game.Data.StringListObj(OrgToDevLine_SLI_Name).GetData(0, instance, 1))

        hasnodirector = False
        leadercID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.OrganisationDirector, instance, 0, -1)
        If leadercID < 1 Then
            hasnodirector = True
        End If

        'RESEARCH
        DPoints = Val(game.Data.StringListObj(GenRES_SLI_Name).GetData2(0, instance, 1, "discoveryPoints", 2))


        'WARFARE 
        'Dev.line is linked to a Tech.Field.Module task.
        TECHTARGET = Val(game.Data.StringListObj(unitmodel_sli_name).GetData2(0, instance, 1, 4, 4))
        ' TECHTARGET, PhysicalREvent and NewInstallationEvent are looked up once, before the task
        ' loop, so every warfare row in the loop reuses them; tarpoint and tarpri stay 0 when
        ' TECHTARGET is 0 or less.
        tarpoint = 0
        tarpri = 0
        If TECHTARGET > 0 Then
            ' tarpoint is the player's progress on the target (row matched on TECHTARGET and
            ' playerRID). WFTargetTypeID selects binary (1) or linear (2) costing, and tarpri,
            ' from column 6, is the price the costing starts from.
            tarpoint = Val(game.Data.StringListObj(Class_SLI_Name).GetData2(0, TECHTARGET, 1, playerRID, 2))
            WFTargetTypeID = Val(game.Data.StringListObj(Target_SLI_Name).GetData(0, TECHTARGET, 2))
            tarpri = Val(game.Data.StringListObj(Target_SLI_Name).GetData(0, TECHTARGET, 6))
        End If

        'Dev.line is linked to a Building Task (Fort or mil Installation). 
        PhysicalREvent = Val(game.Data.StringListObj(unitmodel_sli_name).GetData2(0, instance, 1, 5, 4))

        'Dev.line is linked to a Construction Task (new Installation). 
        NewInstallationEvent = Val(game.Data.StringListObj(unitmodel_sli_name).GetData2(0, instance, 1, 6, 4))

        'MAIN TEXT

        'Intro
        txtpos = Helper_TextIntro("<orgname> overview", 1, instance, 0) + 15 'ADDED AFTER THE INTRO WAS IMPLEMENTED. COULD CAUSE PROBLEMS WHEN AUDITING OTHER EVENTS!

        tstring = "Sir," & vbCrLf & vbCrLf

        ' The no-director line is added before any task text, so it heads the letter body.
        If hasnodirector = True Then
            tstring = tstring & "This organisation is still without a director." & vbCrLf
        End If

        ' The Customization Points line appears only for PrReg 14 when the Designer value parses
        ' to 104 or more; the points come from the player's row keyed "oobCustomPoints".
        If PrReg = 14 And CInt(Val(game.Data.Designer)) >= 104 Then
            Dim tCP As Integer
            tCP = Val(game.Data.StringListObj(P_Buildtask_SLI_Name).GetData2(0, playerRID, 1, "oobCustomPoints", 2))
            tstring = tstring & "We have " & tCP.ToString & " Customization Points (CP) saved up right now." & vbCrLf
        End If

        tstring = tstring & "Here is an overview of all the Organisations Tasks: "
        ' IO_AddTextAndReturnHeight returns the drawn height, so adding it moves txtpos below the
        ' intro paragraph whatever its line count.
        txtpos = txtpos + IO_AddTextAndReturnHeight(tstring, 0, txtpos, 550, IO_ColNr.Black, IO_FontNr.Regular)
        ' Every unit model row whose column 0 equals this organisation becomes one task block;
        ' rows of other organisations are skipped.
        For h = 0 To game.Data.StringListObj(unitmodel_sli_name).Length
            OrgID = Val(game.Data.StringListObj(unitmodel_sli_name).Data(h, 0))
            If OrgID = instance Then
                ' Adds 20 pixels of spacing above each task block.
                txtpos = txtpos + 20
                DevLine = Val(game.Data.StringListObj(unitmodel_sli_name).Data(h, 1))
                LeaderPriority = Val(game.Data.StringListObj(unitmodel_sli_name).Data(h, 2))
                OrgStartTurn = Val(game.Data.StringListObj(unitmodel_sli_name).Data(h, 3))
                OldToPresent = Val(game.Data.StringListObj(unitmodel_sli_name).Data(h, 4))
                temp1 = game.Data.StringListObj(GTCF_SLI_Name).GetData(0, PrReg, 6) 'Leader

                'Small header with the main event this task is linked to.
                tstring = game.Data.StringListObj(FortModule_SLI_Name).GetData2(0, DevLine, 2, PrReg, 1)
                ' The header is the FortModule row matching DevLine in column 0 and PrReg in
                ' column 2; its measured height plus 6 pixels sets where the details start.
                txtpos = txtpos + IO_AddTextAndReturnHeight(tstring, 0, txtpos, 750, IO_ColNr.Black, IO_FontNr.SmallerHeader) + 6
                'Specific info
                Dim txtpos2 As Integer = txtpos
                'Leader priority
                tstring = "Current Task priority: " & vbCrLf
                ' tstring collects labels and temSt1 collects the matching values, drawn side by
                ' side. Each label line must be paired with exactly one value line, so a bare
                ' vbCrLf is added to temSt1 whenever a label takes a line with no value.
                temSt1 = LeaderPriority.ToString & "%" & vbCrLf

                tstring = tstring & "BP assigned start turn: " & vbCrLf
                temSt1 = temSt1 & OrgStartTurn.ToString & " BP" & vbCrLf


                ' DPoints does not depend on DevLine, so each research line of this organisation
                ' shows the same discovery investment.
                If DevLine >= 1 And DevLine <= 3 Then

                    'Research   :=  1-3 
                    'Warfare    :=  4-6

                    tstring = tstring & "Discovery Investment: " & vbCrLf
                    temSt1 = temSt1 & DPoints.ToString & " BP" & vbCrLf

                    'Research focus
                    If CInt(Val(game.Data.Designer)) >= 178 Then
                        ' This branch runs only when Designer is 178 or more. FocusName falls back
                        ' to "None" when discoveryFocus is 0 or less; otherwise it is column 1 of
                        ' the Target row. The name takes its own uppercased label line, with a
                        ' blank value line beside it.
                        tstring = tstring & "Discovery Focus: " & vbCrLf
                        FocusName = "None"
                        FocusID = Val(game.Data.StringListObj(GenRES_SLI_Name).GetData2(0, instance, 1, "discoveryFocus", 2))
                        If FocusID > 0 Then FocusName = game.Data.StringListObj(Target_SLI_Name).GetData(0, FocusID, 1)
                        temSt1 = temSt1 & vbCrLf
                        tstring = tstring & FocusName.ToUpper() & vbCrLf
                        temSt1 = temSt1 & vbCrLf
                    End If

                End If

                ' Warfare rows can show up to three sections, each only when its id is above 0:
                ' technology target, build task and new installation.
                If DevLine >= 4 And DevLine <= 6 Then
                    'Here we will extract the information for eventual Technological target and Forts or Military units we are working to complete in this dev line.
                    'This is the techTarget for a warfare Task. 
                    If TECHTARGET > 0 Then
                        tstring = tstring & "Progress: " & vbCrLf
                        temSt1 = temSt1 & tarpoint.ToString & "%" & vbCrLf
                        If WFTargetTypeID = 1 Then
                            ' Binary cost per 1% is tarpri / 100, rounded to 2 decimals; tarpri
                            ' 250 gives 2.5 BP.
                            price100 = Math.Round(CSng(tarpri / 100), 2)
                            tstring = tstring & "Cost of 1% progress: " & vbCrLf
                            temSt1 = temSt1 & price100.ToString & " BP" & vbCrLf

                        ElseIf WFTargetTypeID = 2 Then
                            tstring = tstring & "Cost of 1% progress: " & vbCrLf

                            ' Progress of 100 or more counts as complete and prints N/A, which
                            ' also keeps remainingPoints away from 0 in the division below.
                            If tarpoint >= 100 Then
                                'TECH COMPLETED
                                temSt1 = temSt1 & "N/A" & vbCrLf
                            Else

                                remainingPoints = 100 - tarpoint
                                ' Linear cost grows with the square of 100 / remaining points. For
                                ' tarpoint 60 and tarpri 10, remaining is 40, and 2.5 * 2.5 * 10 =
                                ' 62.5 BP. At tarpoint 0 the cost equals tarpri; at 90 it is 100
                                ' times tarpri.
                                price100 = CSng(100 / remainingPoints) * CSng(100 / remainingPoints) * tarpri
                                price100 = Math.Round(price100, 2)
                                temSt1 = temSt1 & price100.ToString & " BP" & vbCrLf
                            End If

                        End If

                        tstring = tstring & "Target:" & vbCrLf
                        temSt1 = temSt1 & vbCrLf
                        ' The target name and its type tag each sit on their own label line, so
                        ' temSt1 gets a blank line for each of them.
                        tstring = tstring & game.Data.StringListObj(Target_SLI_Name).GetData(0, TECHTARGET, 1).ToUpper & vbCrLf
                        temSt1 = temSt1 & vbCrLf
                        If WFTargetTypeID = 1 Then
                            tstring = tstring & "(binary tech)" & vbCrLf
                            temSt1 = temSt1 & vbCrLf

                        ElseIf WFTargetTypeID = 2 Then
                            tstring = tstring & "(linear tech)" & vbCrLf
                            temSt1 = temSt1 & vbCrLf
                        End If

                    End If

                    ' The build task row is found by PhysicalREvent. Column 1 is the build code
                    ' used to name the target, 4 the type code, 6 the fort module, 7 the
                    ' investment so far and 8 the full cost.
                    If PhysicalREvent > 0 Then
                        'Get general variables:
                        fbc = Val(game.Data.StringListObj(M_Unit_SLI_Name).GetData(0, PhysicalREvent, 1)) 'Fortbuildcode   := the code in the Stringlist row = PhysicalREvent.
                        btypecode = Val(game.Data.StringListObj(M_Unit_SLI_Name).GetData(0, PhysicalREvent, 4))
                        bfortmodule = Val(game.Data.StringListObj(M_Unit_SLI_Name).GetData(0, PhysicalREvent, 6))

                        cbp = Val(game.Data.StringListObj(M_Unit_SLI_Name).GetData(0, PhysicalREvent, 7))
                        ' achievement is computed as Double and stored in an Integer by rounding
                        ' to nearest, halves to even. cbp 37 and fbp 80 give 46.25, shown as 46%;
                        ' cbp 1 and fbp 40 give 2.5, shown as 2%.
                        fbp = Val(game.Data.StringListObj(M_Unit_SLI_Name).GetData(0, PhysicalREvent, 8))
                        'Calculate achievement %:
                        achievement = (cbp * 100) / fbp
                        'Instal.type
                        If btypecode = 1 Then
                            ' Type code 1 names the target from the model list by build code.
                            ' Higher codes read the unit list row that matches the build code, the
                            ' fort module, and the type code minus 1.
                            buildname = game.Data.StringListObj(M_Model_SLI_Name).GetData(0, fbc, 1)
                        ElseIf btypecode > 1 Then
                            buildname = game.Data.StringListObj(M_Unit_SLI_Name).GetData3(1, fbc, 6, bfortmodule, 4, (btypecode - 1).ToString, 3)  'unit name
                        End If
                        tstring = tstring & "Progress: " & vbCrLf
                        temSt1 = temSt1 & achievement.ToString & "%" & vbCrLf
                        tstring = tstring & "Effective investment so far: " & vbCrLf
                        temSt1 = temSt1 & cbp.ToString & " BP" & vbCrLf
                        tstring = tstring & "Cost to obtain: " & vbCrLf
                        temSt1 = temSt1 & fbp.ToString & " BP" & vbCrLf
                        tstring = tstring & "Target:" & vbCrLf
                        temSt1 = temSt1 & vbCrLf
                        tstring = tstring & buildname.ToUpper & vbCrLf
                        temSt1 = temSt1 & vbCrLf
                    End If

                    If NewInstallationEvent > 0 Then
                        ' tech and effcost are columns 5 and 6 of the build task row matched on
                        ' the installation id and the player; tech 30 with effcost 120 shows 25%.
                        tech = Val(game.Data.StringListObj(M_Buildtask_SLI_Name).GetData2(0, NewInstallationEvent, 1, playerRID, 5))
                        effcost = Val(game.Data.StringListObj(M_Buildtask_SLI_Name).GetData2(0, NewInstallationEvent, 1, playerRID, 6))
                        ' Same rounding as above; an effcost of zero shows 0%.
                        If effcost <> 0 Then achievement = (tech * 100) / effcost Else achievement = 0
                        ' The installation's display name is column 1 of the Fort list row for the
                        ' same id.
                        buildname = game.Data.StringListObj(M_Fort_SLI_Name).GetData(0, NewInstallationEvent, 1)

                        tstring = tstring & "Progress: " & vbCrLf
                        temSt1 = temSt1 & achievement.ToString & "%" & vbCrLf

                        tstring = tstring & "Effective investment so far: " & vbCrLf
                        temSt1 = temSt1 & tech.ToString & " BP" & vbCrLf

                        tstring = tstring & "Cost to obtain: " & vbCrLf
                        temSt1 = temSt1 & effcost.ToString & " BP" & vbCrLf

                        tstring = tstring & "Target:" & vbCrLf
                        temSt1 = temSt1 & vbCrLf

                        tstring = tstring & buildname.ToUpper & vbCrLf
                        temSt1 = temSt1 & vbCrLf
                    End If

                End If

                ' Values are drawn at x 250 from the same y as the labels, so each value sits on
                ' its label's line. Only the label height advances txtpos, so the values column
                ' must stay no taller than the labels.
                Call IO_AddText(temSt1, 250, txtpos, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                txtpos = txtpos + IO_AddTextAndReturnHeight(tstring, 0, txtpos, 650, IO_ColNr.Black, IO_FontNr.Regular)

                temp1 = ""

                ' Collects this task's start-of-turn log: Technology rows for the player (column
                ' 2) whose column 0 is 4, column 1 is this organisation and column 4 is this
                ' DevLine. The log text comes from column 3.
                For i = 0 To game.Data.StringListObj(Technology_SLI_Name).Length
                    If CInt(Val(game.Data.StringListObj(Technology_SLI_Name).Data(i, 2))) = playerRID Then
                        If CInt(Val(game.Data.StringListObj(Technology_SLI_Name).Data(i, 0))) = 4 Then
                            If CInt(Val(game.Data.StringListObj(Technology_SLI_Name).Data(i, 1))) = instance Then
                                If CInt(Val(game.Data.StringListObj(Technology_SLI_Name).Data(i, 4))) = DevLine Then
                                    ' A line break is inserted only once temp1 holds more than one
                                    ' character, so the entries end up one per line.
                                    If temp1.Length > 1 Then temp1 = temp1 & vbCrLf
                                    temp1 = temp1 & game.Data.StringListObj(Technology_SLI_Name).Data(i, 3)
                                End If
                            End If
                        End If
                    End If
                Next
                If temp1.Length > 0 Then
                    temp1 = "START OF TURN LOG" & vbCrLf & temp1
                    ' The log is placed at x 350 from txtpos2, the top of this task's details. If
                    ' it ends lower than the labels, txtpos moves to its bottom so the next task
                    ' does not overlap it.
                    txtpos2 = Helper_FormatTextToUDS(temp1, 350, txtpos2, 450, 0, 0)
                    If txtpos2 > txtpos Then txtpos = txtpos2
                End If
            End If
        Next
        ' Leaves a 20-pixel gap after the last task before the extro.
        txtpos += 20

        'Extro
        tstring = Helper_TextExtro(1, instance)
        Call IO_AddText(tstring, 0, txtpos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

    ''' <summary>
    ''' Draws the top of a letter-style event screen: the SUBJECT label, the subject line with
    ''' placeholders filled and its first letter uppercased, and, when a sender is found, a portrait
    ''' and FROM block. instanceType chooses how the sender is found and which placeholder is
    ''' replaced. Returns the height of the subject text, which callers use as the y where the body
    ''' starts.
    ''' </summary>
    Public Function Helper_TextIntro(tsubject As String, Optional instanceType As Integer = 0, Optional instanceId As Integer = 0, Optional smallerMode As Integer = 0) As Integer

        'For all History and Current events.

        'Init data:
        Dim SE_Name As String = "SE_Data"

        Dim msg As String

        Dim intro As Integer


        'InstanceTypes:
        '0 take regime as default, 
        '1 orgid-locid
        '2 zoneid
        '3 characterid

        'Org vars
        Dim sentfromcharacterID As Integer
        Dim orgdescr As String

        'Basics
        Dim sentfromcharacterID2 As Integer
        Dim name, loc, location, rolestr As String

        Dim playerRID As Integer  'cputurn
        Dim characterRID As Integer
        Dim r1, r2 As Integer
        Dim OrgSLline, ital As Integer
        Dim rname, currentSubject As String

        'COORDINATE
        Dim OrgToLoc_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 184, 0, 0))
        Dim RegimeCharacter_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 188, 0, 0))
        Dim Character_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 196, 0, 0))
        Dim Location_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 123, 0, 0))
        Dim Zone_SLI_Name As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Name, 200, 0, 0))

        ' Screens 1340 pixels wide or less force the compact layout, whatever smallerMode was
        ' passed.
        If game.ScreenWidth <= 1340 Then
            smallerMode = 1
        End If

        playerRID = game.Data.RegimeObj(game.Data.Turn).id

        characterRID = -1

        'The data for the letter that we want to display:
        'To whom is this letter adressed? 
        OrgSLline = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.Secretary, 0, 0, -1)

        ' OrgSLline holds the secretary's character id and is the fallback sender for every
        ' instance type; type 0 uses it directly.
        If instanceType = 0 Then
            characterRID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.Secretary, 0, 0, -1)
        End If

        ' This label is drawn before any branch, so it appears even when no sender is found.
        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

        If instanceType = 1 Then
            'Regime characterid.
            Dim orgid As Integer = Val(game.Data.StringListObj(OrgToLoc_SLI_Name).GetData(0, instanceId, 1))
            ' orgid is column 1 of the instance's row. RTeam, from column 2 of that org's regime
            ' character row, picks the sender: 1 the organisation director, 2 the colony director.
            ' Any other value, or no director, falls back to the secretary.
            Dim RTeam As Integer = Val(game.Data.StringListObj(RegimeCharacter_SLI_Name).GetData(0, orgid, 2))
            If instanceId > 0 Then

                'Overwrite
                If RTeam = 1 Then
                    characterRID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.OrganisationDirector, instanceId, 0, -1)
                ElseIf RTeam = 2 Then
                    characterRID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.ColonyDirector, instanceId, 0, -1)
                End If
                If characterRID < 1 Then
                    characterRID = OrgSLline
                End If

                ' The organisation's description from column 1 replaces <orgname> in the subject.
                orgdescr = game.Data.StringListObj(RegimeCharacter_SLI_Name).GetData(0, orgid, 1)
                tsubject = tsubject.Replace("<orgname>", orgdescr)
            Else
                characterRID = OrgSLline
                orgdescr = "Secretariate"
            End If

        End If
        'ZONE
        If instanceType = 2 Then
            'addressed to the aristocrat
            characterRID = Val(game.Data.StringListObj(Character_SLI_Name).GetData2(6, 11, 7, instanceId, 0))
            ' Type 2 takes the Character row whose column 6 is 11 and column 7 is the zone id; a
            ' result below 1 falls back to the secretary.
            If characterRID < 1 Then
                characterRID = OrgSLline
            End If
        End If

        'POP
        If instanceType = 7 Then
            'addressed to the governor

            Dim FigureType_SLI_Name As Integer = 30
            ' Type 7 looks for the player's row with column 1 equal to 30, or with 32 if the first
            ' search returns -1. The figure type that matched then supplies RTeam and the name, as
            ' in type 1.
            Dim charId As Integer = Val(game.Data.StringListObj(OrgToLoc_SLI_Name).GetData2(1, FigureType_SLI_Name, 2, playerRID, 0))
            If charId = -1 Then
                FigureType_SLI_Name = 32
                charId = Val(game.Data.StringListObj(OrgToLoc_SLI_Name).GetData2(1, FigureType_SLI_Name, 2, playerRID, 0))
            End If

            Dim RTeam As Integer = Val(game.Data.StringListObj(RegimeCharacter_SLI_Name).GetData(0, FigureType_SLI_Name, 2))

            If charId > 0 Then
                'Overwrite
                If RTeam = 1 Then
                    characterRID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.OrganisationDirector, charId, 0, -1)
                ElseIf RTeam = 2 Then
                    characterRID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.ColonyDirector, charId, 0, -1)
                End If
                If characterRID < 1 Then
                    characterRID = OrgSLline
                End If

                orgdescr = game.Data.StringListObj(RegimeCharacter_SLI_Name).GetData(0, FigureType_SLI_Name, 1)
                tsubject = tsubject.Replace("<orgname>", orgdescr)
            Else
                characterRID = OrgSLline
                orgdescr = "Secretariate"
            End If

        End If

        Dim Unit_SLI_Name As Integer
        'UNIT
        If instanceType = 5 Then
            'find highest ranking of the unit.
            'addressed to the first commander.
            Unit_SLI_Name = game.HandyFunctionsObj.GetHistoricalUnitByID(instanceId)
            ' Types 5 and 6 map the historical unit id to a live unit index. When that is -1,
            ' <unitname> stays in the subject and the sender falls back to the secretary.
            r1 = game.HandyFunctionsObj.GetUnitByHistorical(Unit_SLI_Name)
            If r1 > -1 Then
                rname = game.Data.UnitObj(r1).Name
                tsubject = tsubject.Replace("<unitname>", rname)
                'Addressed to the first commander of this unit.
                characterRID = Helper_GetFirstCommander(instanceId)
            End If

        End If

        'FLEET
        If instanceType = 6 Then
            'find highest ranking of the unit.
            'addressed to the first commander.
            Unit_SLI_Name = game.HandyFunctionsObj.GetHistoricalUnitByID(instanceId)
            r1 = game.HandyFunctionsObj.GetUnitByHistorical(Unit_SLI_Name)
            If r1 > -1 Then
                rname = game.Data.UnitObj(r1).Name
                tsubject = tsubject.Replace("<unitname>", rname)

                'Overwrite
                characterRID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.FleetAdmiral, instanceId, 0, -1)
                ' A fleet letter comes from the fleet admiral, else a commander, else the
                ' secretary; these checks test for exactly -1.
                If characterRID = -1 Then
                    characterRID = Helper_GetCharacterId(playerRID, Enums.CharacterRegimeRole.Commander, instanceId, 0, -1)
                End If

            End If
            If characterRID = -1 Then
                characterRID = OrgSLline
            End If


        End If

        'COLONY
        If instanceType = 3 Then
            'To the zone owner.
            rname = game.Data.StringListObj(Location_SLI_Name).GetData(0, instanceId, 7)
            tsubject = tsubject.Replace("<zonename>", rname)

            ' A colony letter names the zone from column 7 of its Location row and comes from the
            ' Character row with column 6 equal to 10 and column 7 equal to the zone id.
            characterRID = Val(game.Data.StringListObj(Character_SLI_Name).GetData2(6, 10, 7, instanceId, 0))

        End If

        ' Types 4 and 14 use instanceId itself as the sender.
        If instanceType = 4 Or instanceType = 14 Then
            'characterid as instance
            characterRID = instanceId
        End If

        ' Final fallback to the secretary, covering every instance type.
        If characterRID < 1 Then
            characterRID = OrgSLline
        End If

        ' With no sender at all, only the subject is drawn, at 600 + 100 * smallerMode wide since
        ' no FROM block sits beside it, and its height is returned.
        If characterRID < 1 Then
            currentSubject = tsubject
            'reformatting
            currentSubject = Microsoft.VisualBasic.Left(currentSubject, 1).ToUpper & Mid(currentSubject, 2)

            intro = IO_AddTextAndReturnHeight(currentSubject, -3, 12, 600 + smallerMode * 100, IO_ColNr.Black, IO_FontNr.SmallHeader)
            Return intro
        End If

        ' Columns 3 and 4 of the sender's row become the two lines of the FROM block.
        name = game.Data.StringListObj(Character_SLI_Name).GetData(0, characterRID, 2)
        loc = game.Data.StringListObj(Character_SLI_Name).GetData(0, characterRID, 3)
        location = game.Data.StringListObj(Character_SLI_Name).GetData(0, characterRID, 4)
        rolestr = Helper_GetCharacterJobTitle(characterRID, False, False)

        ' sentfromcharacterID2 is the sender's regime; it drives the Defector tag below and
        ' whether the Call button appears.
        sentfromcharacterID2 = Val(game.Data.StringListObj(Character_SLI_Name).GetData(0, characterRID, 5)) 'CharacterRegimeID

        If CInt(Val(game.Data.StringListObj(Character_SLI_Name).GetData(0, characterRID, 6))) <= 1 AndAlso (Not playerRID = sentfromcharacterID2 And CInt(Val(game.Data.StringListObj(Character_SLI_Name).GetData(0, characterRID, 26))) = playerRID) Then
            'If there has been a change in regimes and the character is still working for the new owner. Character status id 1 is active, 0 = Certain Death (killed), -1 = Uncertain Death (lost). 26 = defected status, -1 if in limbo and not affilialed with anyone, RegimeId if temporarly fighting for that faction and 0 if permanently defected.
            rolestr = "(Defector)"
        End If

        'Critical if new events appear in the future!!!
        If instanceType = 4 Or instanceType = 14 Then
            'overwrite 
            characterRID = instanceId
        End If

        'Basics
        sentfromcharacterID = Val(game.Data.StringListObj(Character_SLI_Name).GetData(0, characterRID, 6)) 'CHARACTER STATUS 


        ' Only the first character is uppercased, so a subject starting "research" shows as
        ' "Research" and the rest is left as is; an empty subject stays empty.
        currentSubject = tsubject

        'reformatting
        currentSubject = Microsoft.VisualBasic.Left(currentSubject, 1).ToUpper & Mid(currentSubject, 2)

        ' With a sender, the subject is narrower (500, or 580 in compact mode) to leave room for
        ' the portrait starting near x 600.
        intro = IO_AddTextAndReturnHeight(currentSubject, -3, 12, 500 + smallerMode * 80, IO_ColNr.Black, IO_FontNr.SmallHeader)


        If smallerMode = 0 Then

            ' ital is column 0 of the Zone row whose column 6 is this character. When it is above
            ' 0, that zone's column 10 name is appended as ", leader of ...". Only the full layout
            ' adds this.
            ital = Val(game.Data.StringListObj(Zone_SLI_Name).GetData(6, characterRID, 0))
            If ital > 0 Then
                rname = game.Data.StringListObj(Zone_SLI_Name).GetData(0, ital, 10)
                rolestr = rolestr & ", leader of " & rname
            End If

            If instanceType = 14 Then
                rolestr = rolestr & ", MTH Elder"
            End If

            Call IO_AddEventPic(600, -20, 120, 10000 + game.SE1_PORTRAITPAPER)
            Dim PortraitCurrentText As Integer = game.EventRelatedObj.CheckGetEventByLib("SE_Present", 531, 0, 0)
            ' A status of 11 or more gives the portrait the tooltip saying this is not one of the
            ' player's leaders; lower values offer more information.
            If sentfromcharacterID >= 11 Then
                Call Helper_AddPortraitUdsCode(characterRID, 608, -13, 100, 140, playerRID, 0, "CHARID", characterRID, PortraitCurrentText, True, "The author of this report/decision", "This is not one of your Leaders.", 0, 0)
            Else
                Call Helper_AddPortraitUdsCode(characterRID, 608, -13, 100, 140, playerRID, 0, "CHARID", characterRID, PortraitCurrentText, True, "The author of this report/decision", "Click for more information.", 0, 0)
            End If

            Call IO_AddEventPic(600, -38, 26, 10000 + game.SE1_PAPERCLIP)
            Call IO_AddText("FROM:", 720, 0, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

            'Name and location / organisation
            msg = loc & vbCrLf
            msg = msg & location & vbCrLf

            ' r2 accumulates the FROM block's height, so the job title sits below the name lines
            ' and the Call button below both.
            r2 = IO_AddTextAndReturnHeight(msg, 720, 12, 120, IO_ColNr.Black, IO_FontNr.Regular)
            'Job title
            r2 = r2 + IO_AddTextAndReturnHeight(rolestr, 720, 16 + r2, 120, IO_ColNr.Black, IO_FontNr.Small)
            'Call Character AI event if this is the player.
            If Not sentfromcharacterID = 1 And playerRID = sentfromcharacterID2 And Not sentfromcharacterID = 12 Then
                ' The Call button appears only for senders of the player's regime whose status is
                ' neither 1 nor 12; it passes the character id to the event found for library id
                ' 546.
                Dim tev As Integer = CheckGetEventByLib("SE_Present", 546, 0, 0)
                IO_AddButton("Call", 720, 15 + r2, 80, "CHOICE", characterRID, 0, "Click to call this Leader.", tev, 3)
            End If


        ElseIf smallerMode = 1 Then

            ' Compact layout uses a smaller portrait at x 604, Small font for the FROM lines at x
            ' 670, and a Call button fixed at (755, -10) instead of below the text.
            Call IO_AddEventPic(600, -28, 66, 90, 10000 + game.SE1_PORTRAITPAPER2)
            Dim PortraitCurrentText As Integer = game.EventRelatedObj.CheckGetEventByLib("SE_Present", 531, 0, 0)
            If sentfromcharacterID >= 11 Then
                Call Helper_AddPortraitUdsCode(characterRID, 604, -22, 55, 77, playerRID, 0, "CHARID", characterRID, PortraitCurrentText, True, "The author of this report/decision", "This is not one of your Leaders.", 0, 0)
            Else
                Call Helper_AddPortraitUdsCode(characterRID, 604, -22, 55, 77, playerRID, 0, "CHARID", characterRID, PortraitCurrentText, True, "The author of this report/decision", "Click for more information.", 0, 0)
            End If

            Call IO_AddEventPic(599, -41, 18, 10000 + game.SE1_PAPERCLIP)
            Call IO_AddText("FROM:", 670, -11, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

            'Name and location / organisation
            msg = loc & vbCrLf
            msg = msg & location & vbCrLf

            r2 = IO_AddTextAndReturnHeight(msg, 670, 5, 170, IO_ColNr.Black, IO_FontNr.Small)
            'Job title
            r2 = r2 + IO_AddTextAndReturnHeight(rolestr, 670, 5 + r2, 170, IO_ColNr.Black, IO_FontNr.Small)
            'Call Character AI event if this is the player.
            If Not sentfromcharacterID = 1 And playerRID = sentfromcharacterID2 And Not sentfromcharacterID = 12 Then
                Dim tev As Integer = CheckGetEventByLib("SE_Present", 546, 0, 0)
                IO_AddButton("Call", 755, -10, 60, "CHOICE", characterRID, 0, "Click to call this Leader.", tev, 3)
            End If

        End If



        ' Returns only the subject text's height, not the height of the portrait or FROM block.
        Return intro

    End Function

End Class
