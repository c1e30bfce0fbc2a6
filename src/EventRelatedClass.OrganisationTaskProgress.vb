' Advances the task rows of one organisation for the regime whose turn it is, then checks which
' asset types that regime has newly unlocked. Task rows in SL_RE carry each task's BP and target.
' Each row is matched to SL_OP definitions by task id and by the organisation's SL_RG column 1
' value, which supply the task's name, efficiency limit, skill and production settings. Rows are
' handled in two passes: pass 1 runs research, model development and OOB operationalisation, which
' hand their BP to discovery rows 1, 2 and 3 when they have no target. Pass 2 runs discoveries,
' production and prospecting, so handed-over BP is spent in the same call. Results are scaled by
' the director relation percentage and skill roll, written back into game.Data string lists and
' map hexes, and reported through Helper_AddDetailedReport.
Option Strict Off
Option Explicit On
Imports System.Math
Imports ICSharpCode
Imports Newtonsoft
Imports PdfSharp

Partial Public Class EventRelatedClass


    ''' <summary>
    ''' instance1id is taken as the organisation whose SL_RE rows are processed; the regime comes
    ''' from game.Data.Turn, not from the parameters, so the caller must invoke this while that
    ''' regime's turn is current.
    ''' </summary>
    Public Sub ExecHardcodedStory_Rules_OrganisationTaskProgress(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        'STORYID: 158  
        'STORYTITLE: Organisation Task Progress  
        'STORYDESC: Handles the task progress with direct assignment to organisations.
        ''=========================================================================================
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Library name passed to CheckStringlistID for every list index below and to FindLibVar
        ' when prospecting reads hex variables.
        Dim dataLib As String = "SE_Data"
        Dim tempid As Integer
        Dim regimeId As Integer
        Dim mymissionid As Integer
        Dim myMissionRegimeId As Integer
        ' Several temporaries keep a fixed role across the task blocks: tempint is the current
        ' task id, templong6 the task's BP after the efficiency limit, templong12 the task's
        ' target id from SL_RE column 4, tempint8 the director skill percentage (100 means no
        ' bonus), tempint9 the skill id from the task definition and tempint15 the SL_SK value
        ' rolled for that skill. The rest are reused freely inside each block.
        Dim templong As Integer, templong2 As Integer
        Dim templong3 As Integer, templong4 As Integer
        Dim templong5 As Integer, templong6 As Integer
        Dim templong7 As Integer, templong8 As Integer
        Dim templong9 As Integer, templong10 As Integer
        Dim templong11 As Integer, templong12 As Integer
        Dim templong13 As Integer, templong14 As Integer
        Dim templong15 As Integer, templong16 As Integer
        Dim templong17 As Integer, templong18 As Integer
        Dim templong19 As Integer, templong20 As Integer
        Dim templong21 As Integer
        Dim tempint As Integer, tempint2 As Integer
        Dim tempint3 As Integer, tempint4 As Integer
        Dim tempint5 As Integer, tempint6 As Integer
        Dim tempint7 As Integer, tempint8 As Integer
        Dim tempint9 As Integer, tempint10 As Integer
        Dim tempint11 As Integer, tempint12 As Integer
        Dim tempint13 As Integer, tempint14 As Integer
        Dim tempint15 As Integer, tempint16 As Integer
        Dim tempint17 As Integer, tempint19 As Integer
        Dim tempint20 As Integer, tempint21 As Integer
        Dim tempint22 As Integer, tempint23 As Integer
        Dim tempint24 As Integer, tempint25 As Integer
        Dim tamp As Integer
        ' Percentage from Helper_GetDirectorBonusPercentage; BP is multiplied by dirBonus / 100,
        ' and the reports print dirBonus - 100, so 100 is neutral.
        Dim dirBonus As Integer
        Dim focusId As Integer
        Dim cntHigh As Integer, cntLow As Integer
        Dim bonusPct As Integer, resBonus As Integer, milResBonus As Integer
        ' Both start at 0 because they are only assigned inside the two research branches, while
        ' the research report tests them once progress is gained.
        Dim dataRetrievalBonus As Integer = 0
        Dim roboticsBonus As Integer = 0
        Dim extraBP As Integer
        Dim targetDiff As Integer
        Dim researchPts As Integer, researchBP As Integer
        Dim choice1 As Integer, choice2 As Integer, choice3 As Integer, choice4 As Integer
        Dim choice5 As Integer, choice6 As Integer, choice7 As Integer
        Dim oldPts As Integer, devBP As Integer
        Dim prodType As Integer
        Dim resType As Integer
        Dim prospectBonus As Integer
        Dim hexX As Integer, hexY As Integer
        Dim bpAssigned As Integer, improved As Integer, techBonus As Integer
        Dim cineId As Integer, cineList As Integer, cineRow As Integer, cineVal As Integer
        Dim cnt As Integer, cnt2 As Integer, cnt3 As Integer
        Dim cnt5 As Integer, cnt6 As Integer
        Dim tempbool As Boolean, tempbool2 As Boolean
        Dim tempbool4 As Boolean
        Dim NIF As Boolean
        Dim innovationFeat As Boolean
        Dim msgtxt As String
        Dim entryidtxt As String
        Dim usernametxt As String
        Dim usernametxt2 As String
        Dim bonustxt As String
        Dim debugtxt As String
        Dim txt1 As String, txt2 As String
        Dim mstr As String
        Dim tempstr As String, tempstr3 As String
        Dim tempmiss As String
        Dim logictxt As String
        Dim discoveryTxt As String
        Dim multiplier As Single
        Dim tempmult As Single
        Dim tempSRand As Random
        Dim SL As SimpleList

        ' String list rows are matched on this regime id, whereas unit and hex ownership checks
        ' further down compare against game.Data.Turn itself.
        regimeId = game.Data.RegimeObj(game.Data.Turn).id
        NIF = False
        ' A CheckHardHasRegimeFeat result above 0 sets NIF, which is read only by the per-point
        ' research rolls, where it lowers their threshold by 15.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 526) > 0 Then
            NIF = True
        End If

        ' Each SL_ value is a StringListObj index resolved from a list id in the data library;
        ' every game.Data.StringListObj access below goes through these indices. The literal
        ' "SE_Data" here names the same library as dataLib.
        Dim SL_GT As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim SL_AC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 186, 0, 0))
        Dim SL_AR As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))
        Dim SL_RO As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 190, 0, 0))
        Dim SL_FT As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 210, 0, 0))
        Dim SL_SK As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        Dim SL_TD As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 204, 0, 0))
        Dim SL_TS As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 191, 0, 0))
        SL_SK = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        Dim SL_MT As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        Dim SL_UT As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 160, 0, 0))

        Dim SL_TF As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        Dim SL_SD As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))
        Dim SL_RG As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 184, 0, 0))
        Dim SL_RE As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 185, 0, 0))
        Dim SL_OP As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 189, 0, 0))
        Dim SL_RD As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 188, 0, 0))
        Dim SL_SKA As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 211, 0, 0))
        Dim SL_MTD As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 225, 0, 0))
        Dim SL_MTO As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 228, 0, 0))
        Dim SL_UQ As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        Dim SL_UD As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))
        Dim SL_NT As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 236, 0, 0))
        Dim SL_FTA As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 203, 0, 0))
        Dim SL_TOOB As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 238, 0, 0))
        Dim SL_AF As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 243, 0, 0))
        Dim SL_TS2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 288, 0, 0))

        tempbool4 = False
        ' tempbool4 is true only when politics is enabled and the regime's compuLevel is at least
        ' 1. While it is false, a task 13 row is dropped in the clearing step and skipped in both
        ' passes; while true, task 13 lies in the 10 to 50 range and is produced like any other
        ' production task.
        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            ' GetData2(0, key, 1, name, 2) reads column 2 of the row whose column 0 is the key and
            ' column 1 the name; SL_FT and SL_AC use this row-per-named-value layout for the
            ' regime and organisation values read and written below.
            tempint2 = CInt(Val(game.Data.StringListObj(SL_FT).GetData2(0, regimeId, 1, "compuLevel", 2)))
            If tempint2 >= 1 Then
                tempbool4 = True
            End If
        End If

        'Parse current organisation
        '--------------------------
        mymissionid = instance1id
        ' The organisation's SL_RG column 1 value; task definitions (SL_OP column 2) and candidate
        ' techfields, model types and OOBs are matched against it, and the military research bonus
        ' applies only when it equals 2.
        myMissionRegimeId = CInt(Val(game.Data.StringListObj(SL_RG).GetData(0, mymissionid, 1)))

        ''Set detailed report variables
        game.Data.StringListObj(SL_UQ).SetData(0, "ORGID", 1, mymissionid, False)
        game.Data.StringListObj(SL_UQ).SetData(0, "REGIMEID", 1, regimeId, False)
        game.Data.StringListObj(SL_UQ).SetData(0, "REGID", 1, regimeId, False)
        game.Data.StringListObj(SL_UQ).SetData(0, "ROUND", 1, game.Data.Round, False)


        'Clear task list
        '-------------------
        For cnt = game.Data.StringListObj(SL_RE).Length To 0 Step -1
            tempint2 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 0)))
            If mymissionid = tempint2 Then
                tempint = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 1)))
                If tempint = 13 And tempbool4 = False Then
                    templong5 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 2)))
                    templong6 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 3)))
                    ' Exit For after the first recipient adds the values once; because the scan
                    ' runs downward, the recipient is the highest-indexed non-13 row of this
                    ' organisation.
                    For cnt2 = game.Data.StringListObj(SL_RE).Length To 0 Step -1 'Move the BP to another task of this organisation
                        tempint2 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt2, 0)))
                        If mymissionid = tempint2 Then
                            tempint = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt2, 1)))
                            If tempint = 13 And tempbool4 = False Then
                            Else
                                templong3 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt2, 2)))
                                templong4 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt2, 3)))
                                templong3 = templong3 + templong5
                                templong4 = templong4 + templong6
                                game.Data.StringListObj(SL_RE).Data(cnt2, 2) = CStr(templong3)
                                game.Data.StringListObj(SL_RE).Data(cnt2, 3) = CStr(templong4)
                                Exit For
                            End If
                        End If
                    Next
                    ' The row is removed whether or not a recipient was found, and the outer Exit
                    ' For right after means at most one task 13 row is removed per call and
                    ' shifted indices are never revisited.
                    game.Data.StringListObj(SL_RE).RemoveRow(cnt)
                    Exit For
                End If
            End If
        Next

        ' Pass 1 handles tasks 4, 5 and 6, which may move their BP into the column 3 of this
        ' organisation's task 1, 2 or 3 rows; pass 2 handles tasks 1, 2, 3, 10 to 50 and 51, so
        ' that moved BP is consumed in this same call. Reordering the passes would leave
        ' transferred BP idle until the next call.
        For cnt6 = 1 To 2

            ' Each of the organisation's rows is compared against every SL_OP definition; a row is
            ' acted on once for each definition that matches it in a pass.
            For cnt = 0 To game.Data.StringListObj(SL_RE).Length 'Run through existing tasks
                tempint2 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 0))) 'find all task lines with this ID
                If mymissionid = tempint2 Then
                    tempint = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 1))) 'tempint is taskID in mission

                    If tempint = 13 And tempbool4 = False Then

                    Else

                        ' Reset per task row, so the efficiency-limit message is reported at most
                        ' once per row per call.
                        tempbool = False


                        For cnt5 = 0 To game.Data.StringListObj(SL_OP).Length 'run through task definitions
                            ' Columns 2 to 4 are re-read from SL_RE on every definition check,
                            ' which is how pass 2 sees BP that pass 1 moved into the discovery
                            ' rows and targets written during pass 1.
                            templong5 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 2)))
                            templong6 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 3))) 'How much BP used
                            templong12 = CInt(Val(game.Data.StringListObj(SL_RE).Data(cnt, 4)))

                            tempint5 = CInt(Val(game.Data.StringListObj(SL_OP).Data(cnt5, 2)))
                            ' A definition applies when its column 0 equals the task id and its
                            ' column 2 equals the organisation's SL_RG value; rows holding no BP
                            ' in column 3 are skipped entirely, producing no report.
                            If tempint = CInt(Val(game.Data.StringListObj(SL_OP).Data(cnt5, 0))) And tempint5 = myMissionRegimeId And templong6 > 0 Then
                                msgtxt = game.Data.StringListObj(SL_OP).Data(cnt5, 1)
                                ' Column 4 is the SL_FT key that production adds its output to,
                                ' column 5 the production type, column 6 a percentage applied to
                                ' production, column 7 the efficiency limit in BP and column 8 the
                                ' skill id.
                                entryidtxt = game.Data.StringListObj(SL_OP).Data(cnt5, 4)
                                usernametxt = game.Data.StringListObj(SL_OP).Data(cnt5, 5)
                                usernametxt2 = game.Data.StringListObj(SL_OP).Data(cnt5, 6)
                                bonustxt = game.Data.StringListObj(SL_OP).Data(cnt5, 7)
                                tempint9 = CInt(Val(game.Data.StringListObj(SL_OP).Data(cnt5, 8)))

                                tempint8 = 100
                                debugtxt = ""
                                If tempint9 > 0 Then

                                    ' Skill name from SL_FTA column 1, used only in report text.
                                    debugtxt = game.Data.StringListObj(SL_FTA).GetData(0, tempint9, 1)
                                End If

                                ' Column 0 of the SL_SK row whose column 5 is the regime, column 6
                                ' is 5 and column 7 is this organisation; 0 or less means no skill
                                ' roll and tempint8 stays 100.
                                tempint15 = CInt(Val(game.Data.StringListObj(SL_SK).GetData3(5, regimeId, 6, 5, 7, mymissionid, 0)))
                                tempint11 = 0
                                tempint12 = 0
                                If tempint15 > 0 Then
                                    ' Only the part of the roll above 100 counts: a roll of 130
                                    ' gives tempint12 = 30 and tempint8 = 130, i.e. +30% BP later,
                                    ' while a roll of 90 leaves tempint8 at 100, so the skill can
                                    ' never lower output. tempint11 keeps the raw roll for
                                    ' SkillLog.
                                    tempint3 = CheckHardcoded_SkillRoll(tempint15, tempint9, True, 30, False, False, False, False, False, False)
                                    tempint11 = tempint3
                                    tempint3 = tempint3 - 100
                                    tempint12 = 0
                                    If tempint3 > 0 Then
                                        tempint12 = tempint3
                                        tempint8 = 100 + tempint12
                                    End If

                                End If

                                ' BP above the limit in column 7 counts with diminishing returns:
                                ' the limit plus excess^0.85. Example: limit 100 and 200 BP give
                                ' an excess of 100, 100^0.85 is about 50.1, so the task works with
                                ' 150 BP.
                                If CInt(Val(bonustxt)) > 0 Then

                                    templong9 = CInt(Val(bonustxt))
                                    templong2 = templong6
                                    If templong2 > templong9 Then
                                        templong = templong2 - templong9
                                        templong2 = templong9
                                        templong2 = templong2 + CInt(Math.Pow(CDbl(templong), 0.85))
                                    End If
                                    ' The message is written only in pass 1, so for pass 2 tasks
                                    ' it reflects the row's BP before pass 1 transfers; the pass 2
                                    ' reduction of a larger, post-transfer total is applied
                                    ' without a message.
                                    If templong6 > templong2 And cnt6 = 1 Then

                                        templong = templong6 - templong2

                                        If Not tempbool Then
                                            txt1 = "Task '" & msgtxt & "' received " & templong6.ToString & "BP. This is more than the optimal efficiency limit of " & templong9.ToString & "BP. BP has been reduced with -" & templong.ToString & " to " & templong2.ToString & "BP."

                                            Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)
                                            tempbool = True
                                        End If
                                    End If
                                    ' From here on every block and every BP transfer uses the
                                    ' reduced value, in both passes.
                                    templong6 = templong2

                                End If


                                ' At most one block below acts for a given pass and task id, since
                                ' each block tests a distinct pass and task id combination; task
                                ' ids outside these combinations do nothing beyond the limit check
                                ' above.
                                If mymissionid = tempint2 And templong6 > 0 Then
                                    ' Model type discovery: draw one undiscovered model type by
                                    ' weight, give it a cost, and discover it if the accumulated
                                    ' points cover that cost; otherwise the points are banked in
                                    ' SL_AC "discoveryPoints".
                                    If cnt6 = 2 And tempint = 2 Then
                                        'Discovery Progress in Model Types
                                        '---------------------------------
                                        If tempint15 > 0 Then SkillLog(tempint15, tempint9, tempint11, msgtxt & " Bonus", tempint12, 3, tempint, 0, "%")

                                        SL = New SimpleList
                                        dirBonus = Helper_GetDirectorBonusPercentage(regimeId, mymissionid)

                                        For cnt2 = 0 To game.Data.StringListObj(SL_MTD).Length 'Find model types we can discover
                                            tempid = CInt(Val(game.Data.StringListObj(SL_MTD).Data(cnt2, 0))) 'id of MType
                                            templong9 = CInt(Val(game.Data.StringListObj(SL_MTD).Data(cnt2, 3))) 'Size
                                            logictxt = game.Data.StringListObj(SL_MTD).Data(cnt2, 6)
                                            templong11 = CInt(Val(game.Data.StringListObj(SL_MTD).Data(cnt2, 7)))
                                            templong13 = CInt(Val(game.Data.StringListObj(SL_MTD).Data(cnt2, 8)))
                                            ' A model type qualifies when either column 7 or
                                            ' column 8 matches the organisation's SL_RG value, the
                                            ' regime has no SL_MTO row for it yet, and its column
                                            ' 6 logic string, if any, evaluates above 0.
                                            If (templong11 = myMissionRegimeId Or templong13 = myMissionRegimeId) Then
                                                If game.Data.StringListObj(SL_MTO).FindValue2(1, tempid.ToString, 2, regimeId.ToString) = False Then

                                                    If logictxt.Length > 0 Then
                                                        tempint3 = CheckLogicStringStart(game.Data.StringListObj(SL_UD).ID, game.Data.StringListObj(SL_UQ).ID, logictxt, 0, Nothing)
                                                        If tempint3 > 0 Then
                                                            ' Weight is a random 10 to 109 (Next excludes its
                                                            ' upper bound) and Data1 holds the size from column
                                                            ' 3, which becomes the base discovery cost.
                                                            SL.Add(tempid, DrawMod.RandyNumber.Next(10, 110), templong9, 0, 0, 0, 0, True, False)

                                                        End If
                                                    Else
                                                        SL.Add(tempid, DrawMod.RandyNumber.Next(10, 110), templong9, 0, 0, 0, 0, True, False)

                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' Banked points from earlier calls; a negative stored
                                        ' value is treated as 0.
                                        tempint3 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "discoveryPoints", 2)))
                                        If tempint3 < 0 Then tempint3 = 0
                                        templong8 = tempint3
                                        templong7 = templong6

                                        ' Only fresh BP is scaled; banked points are added
                                        ' afterwards unscaled. Example: 100 BP with dirBonus 110
                                        ' and tempint8 120 give 110 then 132, plus 40 banked = 172
                                        ' points.
                                        templong6 = CInt(templong6 * dirBonus / 100) 'Just Director Efficiency Bonus
                                        templong6 = CInt(templong6 * tempint8 / 100) 'Now Applying the Director Skill Bonus
                                        If tempint3 > 0 Then templong6 = templong6 + tempint3
                                        tempint14 = 0
                                        ' 9999 marks "no candidate drawn"; it stays 9999 when the
                                        ' list is empty or the drawn cost is 9999 or more, and the
                                        ' report then says a discovery is not possible.
                                        tempint10 = 9999
                                        ' Seeded with GameID times (Turn + 1), so the same game,
                                        ' turn and candidate list give the same pick.
                                        cnt2 = SL.GetRandomSlotbasedOnWeightWithSeed(game.Data.GameID * (game.Data.Turn + 1))
                                        If SL.Counter > -1 Then 'Do we actually have a possible research target?
                                            ' The cost factor is seeded only by GameID and the
                                            ' candidate's id, so a given model type gets the same
                                            ' 60% to 139% factor every turn of a game. Example:
                                            ' size 200 with a factor of 75 costs 150.
                                            tempSRand = New Random(game.Data.GameID * Math.Max(1, SL.Id(cnt2)))
                                            tempint13 = tempSRand.Next(60, 140)
                                            SL.Data1(cnt2) = CInt(SL.Data1(cnt2) * tempint13 / 100)
                                            If SL.Data1(cnt2) < tempint10 Then tempint10 = SL.Data1(cnt2)
                                            ' Success marks the model type in SL_MTO for this
                                            ' regime, which removes it from future candidate lists
                                            ' through the FindValue2 check above.
                                            If templong6 >= SL.Data1(cnt2) Then
                                                game.Data.StringListObj(SL_MTO).SetData2(1, SL.Id(cnt2), 2, regimeId, 4, 0, True)
                                                tempint14 = SL.Id(cnt2)

                                                ' All accumulated points are consumed, including any
                                                ' surplus over the cost; on failure the whole
                                                ' boosted total is banked by the SetData2 call that
                                                ' follows.
                                                templong6 = 0
                                            End If
                                        End If

                                        'Set remaining BP
                                        game.Data.StringListObj(SL_AC).SetData2(0, mymissionid, 1, "discoveryPoints", 2, templong6, True)

                                        ' templong7 is the fresh BP before the director bonuses
                                        ' and templong8 the banked points read at the start.
                                        txt1 = "Model Type Discovery work used " & templong7.ToString & " fresh BP and " & templong8.ToString & " BP of previous Model Type Discovery work. "
                                        txt1 = txt1 & vbCrLf & "Director Relation Bonus was: " & (dirBonus - 100).ToString & "%. "
                                        If tempint9 > 0 Then txt1 = txt1 & vbCrLf & "Director " & debugtxt & " Skill Bonus was: " & (tempint8 - 100).ToString & "%. "
                                        txt1 = txt1 & vbCrLf
                                        If tempint14 > 0 Then
                                            txt1 = txt1 & "Resulting in the model discovery of the Model Type " & game.Data.StringListObj(SL_MTD).GetData(0, tempint14, 1) & ". "

                                        Else
                                            txt1 = txt1 & "Not resulting in a discovery this round. "
                                            If tempint10 >= 9999 Then txt1 = txt1 & "A discovery is currently not possible. "
                                        End If
                                        ' The task report goes out on every run of this block; a
                                        ' discovery also gets its own ModelTypeDiscovered entry
                                        ' carrying the model type id.
                                        Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)

                                        If tempint14 > 0 Then
                                            txt1 = "We discovered a new Model Type: " & game.Data.StringListObj(SL_MTD).GetData(0, tempint14, 1) & "."
                                            Helper_AddDetailedReportPlusData(DetailType.ModelTypeDiscovered, mymissionid, txt1, -1, tempint14)
                                        End If

                                    End If

                                    ' Techfield discovery: same draw, cost and banking scheme as
                                    ' model types, with a discovery focus and an innovation feat
                                    ' adjusting the points.
                                    If cnt6 = 2 And tempint = 1 Then
                                        'Discovery Progress in Techfields
                                        '--------------------------------

                                        If tempint15 > 0 Then SkillLog(tempint15, tempint9, tempint11, msgtxt & " Bonus", tempint12, 3, tempint, 0, "%")

                                        SL = New SimpleList

                                        dirBonus = Helper_GetDirectorBonusPercentage(regimeId, mymissionid)
                                        focusId = 0
                                        tempbool2 = False
                                        innovationFeat = False
                                        ' Feat 514 on the regime doubles the scaled techfield
                                        ' discovery points below.
                                        If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 514) > 0 Then innovationFeat = True
                                        ' The discovery focus is read only when game.Data.Designer
                                        ' parses to 178 or more; otherwise focusId stays 0 and no
                                        ' candidate is treated as focused.
                                        If CInt(Val(game.Data.Designer)) >= 178 Then
                                            focusId = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "discoveryFocus", 2)))
                                        End If


                                        ' Candidates are SL_RO rows not yet present in SL_AR for
                                        ' this regime; column 5 supplies the base cost and column
                                        ' 10 names another tech the regime must already know.
                                        For cnt2 = 0 To game.Data.StringListObj(SL_RO).Length 'Find techfields we can discover
                                            tempid = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 0))) 'id of techfield
                                            tempint5 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 2)))
                                            templong9 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 3))) 'Org ID
                                            templong10 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 4))) 'Regime ID
                                            tempint6 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 5)))
                                            tempint7 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 10))) 'tech diff
                                            tempint17 = 1
                                            If tempint7 > 0 Then
                                                ' When column 10 is set, the regime's SL_AR level in
                                                ' that tech must be at least 1, otherwise tempint17
                                                ' becomes 0 and the row is skipped.
                                                tempint17 = CInt(Val(game.Data.StringListObj(SL_AR).GetData2(0, tempint7, 1, regimeId, 2)))
                                                If tempint17 < 1 Then tempint17 = 0
                                            End If

                                            tempstr3 = game.Data.StringListObj(SL_RO).Data(cnt2, 7)

                                            ' When a row names both a column 3 and a column 4
                                            ' value, column 4 is ignored if SL_RG holds a positive
                                            ' value for this regime and the column 3 value, so
                                            ' column 4 only counts when that lookup finds nothing.
                                            If templong9 > 0 And templong10 > 0 Then

                                                tamp = CInt(Val(game.Data.StringListObj(SL_RG).GetData2(2, regimeId, 1, templong9, 0)))
                                                If tamp > 0 Then templong10 = 0
                                            End If
                                            If (templong9 = myMissionRegimeId Or templong10 = myMissionRegimeId) And tempint17 > 0 Then

                                                If game.Data.StringListObj(SL_AR).FindValue2(0, tempid.ToString, 1, regimeId.ToString) = False Then
                                                    tempint3 = 1
                                                    If tempstr3.Length > 0 Then


                                                        tempint3 = CheckLogicStringStart(game.Data.StringListObj(SL_UD).ID, game.Data.StringListObj(SL_UQ).ID, tempstr3, 0, Nothing)
                                                    End If
                                                    ' Unlike the other candidate checks, the logic
                                                    ' string result here must be exactly 1, not merely
                                                    ' above 0.
                                                    If tempint3 = 1 Then
                                                        If focusId = tempint7 And focusId > 0 Then
                                                            ' Focused candidates get weights of roughly 22 to 27
                                                            ' million against at most 109 for the rest, so any
                                                            ' focused candidate will almost certainly be drawn;
                                                            ' tempbool2 records that the focus found a target.
                                                            SL.Add(tempid, DrawMod.RandyNumber.Next(90, 110) * 250123, tempint6, 0, 0, 0, 0, True, False)
                                                            tempbool2 = True
                                                        Else
                                                            SL.Add(tempid, DrawMod.RandyNumber.Next(10, 110), tempint6, 0, 0, 0, 0, True, False)
                                                        End If


                                                    End If

                                                End If
                                            End If
                                        Next

                                        tempint3 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "discoveryPoints", 2)))

                                        If tempint3 < 0 Then tempint3 = 0
                                        templong8 = tempint3
                                        templong7 = templong6

                                        ' Order matters: 90 BP with neutral bonuses and an active
                                        ' focus gives 90 / 3 = 30, the innovation feat doubles
                                        ' that to 60, then 20 banked points make 80.
                                        templong6 = CInt(templong6 * dirBonus / 100) 'Just Director Efficiency Bonus
                                        templong6 = CInt(templong6 * tempint8 / 100) 'Now Applying the Director Skill Bonus
                                        If tempbool2 = True Then templong6 = CInt(templong6 / 3)
                                        If innovationFeat = True Then templong6 = templong6 * 2
                                        If tempint3 > 0 Then templong6 = templong6 + tempint3
                                        tempint10 = 9999
                                        tempint14 = 0
                                        If SL.Counter > -1 Then


                                            cnt2 = SL.GetRandomSlotbasedOnWeightWithSeed(game.Data.GameID * (game.Data.Turn + 1))
                                            tempSRand = New Random(game.Data.GameID * Math.Max(1, SL.Id(cnt2)))
                                            tempint13 = tempSRand.Next(60, 140)
                                            SL.Data1(cnt2) = CInt(SL.Data1(cnt2) * tempint13 / 100)
                                            If SL.Data1(cnt2) < tempint10 Then tempint10 = SL.Data1(cnt2)
                                            If templong6 >= SL.Data1(cnt2) Then
                                                ' A discovered techfield gets an SL_AR row for this
                                                ' regime at level 0; the research task (4) then
                                                ' picks techs whose SL_AR level is 0 to 99 and
                                                ' raises it toward 100.
                                                game.Data.StringListObj(SL_AR).SetData2(0, SL.Id(cnt2), 1, regimeId, 2, 0, True) 'Set their knowledge level in this tech
                                                tempint14 = SL.Id(cnt2)

                                                templong6 = 0
                                            End If

                                        End If

                                        'Set remaining BP
                                        game.Data.StringListObj(SL_AC).SetData2(0, mymissionid, 1, "discoveryPoints", 2, templong6, True)

                                        txt1 = "Tech Discovery work used " & templong7.ToString & " fresh BP and " & templong8.ToString & " BP of previous discovery work. "
                                        txt1 = txt1 & vbCrLf & "Director Relation Bonus was: " & (dirBonus - 100).ToString & "%. "
                                        If tempint9 > 0 Then txt1 = txt1 & vbCrLf & "Director " & debugtxt & " Skill Bonus was: " & (tempint8 - 100).ToString & "%. "
                                        If tempbool2 = True Then txt1 = txt1 & vbCrLf & "Penalty -66% due to Discovery Focus being used."
                                        If innovationFeat = True Then txt1 = txt1 & vbCrLf & "National Innovation Foundation Feat gave +100% bonus."
                                        ' A focus that matched no candidate this turn is reported
                                        ' and reset to 0 in SL_AC, so later turns draw without it
                                        ' until it is set again.
                                        If tempbool2 = False And focusId > 0 Then
                                            txt1 = txt1 & vbCrLf & "Discovery Focus could not be used because no discoveries left. Has been disabled."
                                            game.Data.StringListObj(SL_AC).SetData2(0, mymissionid, 1, "discoveryFocus", 2, 0, False)
                                        End If
                                        txt1 = txt1 & vbCrLf

                                        If tempint14 > 0 Then
                                            ' Column 1 of SL_RO is the techfield name and column 8
                                            ' the text quoted as the researchers' remark.
                                            txt1 = txt1 & "Resulting in the discovery of the techfield " & game.Data.StringListObj(SL_RO).GetData(0, tempint14, 1) & ". The researchers say: '" & game.Data.StringListObj(SL_RO).GetData(0, tempint14, 8) & "'."

                                        Else
                                            txt1 = txt1 & "Not resulting in a discovery this round. "
                                            If tempint10 >= 9999 Then txt1 = txt1 & "A discovery is currently not possible. "
                                        End If

                                        Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)

                                        If tempint14 > 0 Then
                                            txt1 = "We discovered a new tech: '" & game.Data.StringListObj(SL_RO).GetData(0, tempint14, 1) & "'. " & game.Data.StringListObj(SL_RO).GetData(0, tempint14, 8)
                                            Helper_AddDetailedReportPlusData(DetailType.TechFieldDiscovered, mymissionid, txt1, -1, tempint14)
                                        End If

                                    End If

                                    ' OOB discovery: candidates are SL_NT rows the regime has no
                                    ' SL_TOOB row for; weights are rebalanced between ids of 800
                                    ' and above and ids below 800 before the same seeded draw and
                                    ' cost scheme.
                                    If cnt6 = 2 And tempint = 3 Then
                                        'Discovery Progress in OOBs
                                        '--------------------------

                                        If tempint15 > 0 Then SkillLog(tempint15, tempint9, tempint11, msgtxt & " Bonus", tempint12, 3, tempint, 0, "%")

                                        SL = New SimpleList

                                        dirBonus = Helper_GetDirectorBonusPercentage(regimeId, mymissionid)
                                        cntLow = 0
                                        cntHigh = 0
                                        For cnt2 = 0 To game.Data.StringListObj(SL_NT).Length 'Find OOBs we can discover
                                            tempid = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 0))) 'id of OOB
                                            tempmiss = game.Data.StringListObj(SL_NT).Data(cnt2, 5)
                                            templong11 = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 7)))
                                            templong14 = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 9)))
                                            tempint7 = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 10)))

                                            ' Column 9 or column 10 must equal the organisation's
                                            ' SL_RG value; column 5 is an optional logic string
                                            ' and column 7 the base cost.
                                            If templong14 = myMissionRegimeId Or tempint7 = myMissionRegimeId Then
                                                tempint3 = 1
                                                If tempmiss.Length > 0 Then tempint3 = CheckLogicStringStart(game.Data.StringListObj(SL_UD).ID, game.Data.StringListObj(SL_UQ).ID, tempmiss, 0, Nothing)
                                                If tempint3 > 0 AndAlso game.Data.StringListObj(SL_TOOB).FindValue2(0, tempid.ToString, 1, regimeId.ToString) = False Then

                                                    SL.Add(tempid, DrawMod.RandyNumber.Next(10, 110), templong11, 0, 0, 0, 0, True, False)

                                                    ' Counts how many candidates fall on each side of id
                                                    ' 800, for the weight rebalancing below.
                                                    If tempid >= 800 Then
                                                        cntHigh += 1
                                                    Else
                                                        cntLow += 1
                                                    End If
                                                End If

                                            End If
                                        Next
                                        ' Rebalancing swaps the two groups' total weight: with 2
                                        ' ids at or above 800 and 8 below, high weights are
                                        ' multiplied by 4 and low ones by 0.25, giving the small
                                        ' group about 80% of the draw. It is skipped when either
                                        ' group is empty.
                                        If cntHigh > 0 And cntLow > 0 Then
                                            ' The division yields a Double stored in a Single;
                                            ' Option Strict Off allows this narrowing.
                                            multiplier = cntHigh / cntLow

                                            tempmult = (cntLow / cntHigh)

                                            For cnt2 = 0 To SL.Counter
                                                If SL.Id(cnt2) >= 800 Then
                                                    SL.Weight(cnt2) = CInt(SL.Weight(cnt2) * tempmult)
                                                Else
                                                    SL.Weight(cnt2) = CInt(SL.Weight(cnt2) * multiplier)
                                                End If
                                            Next
                                        End If

                                        tempint3 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "discoveryPoints", 2)))
                                        If tempint3 < 0 Then tempint3 = 0
                                        templong8 = tempint3
                                        templong7 = templong6

                                        templong6 = CInt(templong6 * dirBonus / 100) 'Just Director Efficiency Bonus
                                        templong6 = CInt(templong6 * tempint8 / 100) 'Now Applying the Director Skill Bonus
                                        If tempint3 > 0 Then templong6 = templong6 + tempint3
                                        tempint14 = 0
                                        tempint10 = 9999
                                        If SL.Counter > -1 Then

                                            ' Unlike the other discovery draws, this seed uses
                                            ' Turn + SL.Counter, so the pick also depends on how
                                            ' many candidates there are.
                                            cnt2 = SL.GetRandomSlotbasedOnWeightWithSeed(game.Data.GameID * (game.Data.Turn + SL.Counter))
                                            tempSRand = New Random(game.Data.GameID * Math.Max(1, SL.Id(cnt2)))
                                            tempint13 = tempSRand.Next(60, 140)
                                            SL.Data1(cnt2) = CInt(SL.Data1(cnt2) * tempint13 / 100)
                                            If SL.Data1(cnt2) < tempint10 Then tempint10 = SL.Data1(cnt2)
                                            If templong6 >= SL.Data1(cnt2) Then

                                                ' Column 2 is set to 1 for this regime, which is the
                                                ' discovered state that the operationalisation task
                                                ' (6) looks for.
                                                game.Data.StringListObj(SL_TOOB).SetData2(0, SL.Id(cnt2), 1, regimeId, 2, 1, True)
                                                tempint14 = SL.Id(cnt2)

                                                templong6 = 0
                                            End If

                                        End If

                                        'Set remaining BP
                                        game.Data.StringListObj(SL_AC).SetData2(0, mymissionid, 1, "discoveryPoints", 2, templong6, True)

                                        txt1 = "OOB Discovery work used " & templong7.ToString & " fresh BP and " & templong8.ToString & " BP of previous discovery work. "
                                        txt1 = txt1 & vbCrLf & "Director Relation Bonus was: " & (dirBonus - 100).ToString & "%. "
                                        If tempint9 > 0 Then txt1 = txt1 & vbCrLf & "Director " & debugtxt & " Skill Bonus was: " & (tempint8 - 100).ToString & "%. "
                                        txt1 = txt1 & vbCrLf
                                        If tempint14 > 0 Then
                                            txt1 = txt1 & "Resulting in the discovery of the OOB " & game.Data.StringListObj(SL_NT).GetData(0, tempint14, 1) & "."
                                        Else
                                            txt1 = txt1 & "Not resulting in a discovery this round."
                                            If tempint10 >= 9999 Then txt1 = txt1 & "A discovery is currently not possible. "
                                        End If

                                        Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)

                                        If tempint14 > 0 Then
                                            txt1 = "We discovered a new OOB: " & game.Data.StringListObj(SL_NT).GetData(0, tempint14, 1) & "."

                                            Helper_AddDetailedReportPlusData(DetailType.OOBDiscovered, mymissionid, txt1, -1, tempint14)
                                        End If

                                    End If
                                    ' Research: pick a target tech if none is set, then raise the
                                    ' regime's SL_AR level toward 100 using either proportional
                                    ' points or per-BP random rolls, depending on the tech's
                                    ' column 2.
                                    If cnt6 = 1 And tempint = 4 Then
                                        'Progression of Research on Techs
                                        '--------------------------------
                                        If tempint15 > 0 Then SkillLog(tempint15, tempint9, tempint11, msgtxt & " Bonus", tempint12, 3, tempint, 0, "%")
                                        ' No target yet (column 4 below 1): build a candidate
                                        ' list; -1 in column 4 is handled differently below and
                                        ' always leads to the BP transfer.
                                        If templong12 < 1 Then

                                            SL = New SimpleList


                                            For cnt2 = 0 To game.Data.StringListObj(SL_RO).Length 'Find techfields we can research
                                                tempid = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 0))) 'id of techfield
                                                tempint5 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 2)))
                                                templong9 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 3))) 'Org ID
                                                templong10 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 4))) 'Regime ID
                                                tempint6 = CInt(Val(game.Data.StringListObj(SL_RO).Data(cnt2, 5)))

                                                ' Same column 3 and column 4 rule as in techfield
                                                ' discovery, here using tempint3 for the SL_RG
                                                ' lookup.
                                                If templong9 > 0 And templong10 > 0 Then
                                                    tempint3 = CInt(Val(game.Data.StringListObj(SL_RG).GetData2(2, regimeId, 1, templong9, 0)))
                                                    If tempint3 > 0 Then templong10 = 0
                                                End If
                                                If templong9 = myMissionRegimeId Or templong10 = myMissionRegimeId Then


                                                    ' Only techs already discovered (an SL_AR row
                                                    ' exists) and below level 100 can become research
                                                    ' targets.
                                                    If game.Data.StringListObj(SL_AR).FindValue2(0, tempid.ToString, 1, regimeId.ToString) = True Then
                                                        templong5 = CInt(Val(game.Data.StringListObj(SL_AR).GetData2(0, tempid, 1, regimeId, 2)))
                                                        If templong5 >= 0 And templong5 < 100 Then
                                                            ' The weight favours low levels: level 20 gives 80
                                                            ' to 89, level 90 gives 10 to 19; the entry left in
                                                            ' slot 0 after SL.ReverseSort becomes the target.
                                                            SL.Add(tempid, 100 - templong5 + DrawMod.RandyNumber.Next(0, 10), 0, 0, 0, 0, 0, True, False)
                                                        End If

                                                    End If


                                                End If
                                            Next

                                            SL.ReverseSort()
                                            If SL.Counter > -1 And Not templong12 = -1 Then
                                                'At least one tech in the list

                                                templong12 = SL.Id(0)
                                                ' The chosen target is stored in column 4 of this
                                                ' organisation's task row and templong12 now holds
                                                ' it, so research proceeds with it in the same pass.
                                                game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, tempint, 4, SL.Id(0), False)

                                                txt1 = "We have set our research objective to tech: " & game.Data.StringListObj(SL_RO).GetData(0, templong12, 1) & "."
                                                Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)

                                            Else
                                                ' With no target, or with -1 marking no target set,
                                                ' this row's BP (already cut by the efficiency
                                                ' limit) moves into column 3 of the task 1 row and
                                                ' this row's column 3 is zeroed; pass 2 then spends
                                                ' it on techfield discovery.
                                                templong2 = CInt(Val(game.Data.StringListObj(SL_RE).GetData2(0, mymissionid, 1, 1, 3)))

                                                game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, 4, 3, 0, False)
                                                templong2 = templong2 + templong6
                                                game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, 1, 3, templong2, False)
                                                If templong12 = -1 Then
                                                    txt1 = "Since we have no research target set in this organisation we have transferred our " & templong6.ToString & " research BP to the discovery task."
                                                Else
                                                    txt1 = "Since we have not discovered any tech's yet that could be researched in this organisation we have transferred our " & templong6.ToString & " research BP to the discovery task."
                                                End If
                                                Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)
                                            End If


                                        End If
                                        ' The target may come from the row or from the selection
                                        ' just made.
                                        If templong12 > 0 Then

                                            txt1 = ""

                                            ' Current level from SL_AR (0 to 100); column 6 of
                                            ' SL_RO is the amount the formulas below divide by,
                                            ' and column 10 is compared against fixed ids for the
                                            ' robotics bonus.
                                            templong2 = CInt(Val(game.Data.StringListObj(SL_AR).GetData2(0, templong12, 1, regimeId, 2))) 'current progress in research
                                            tempint3 = CInt(Val(game.Data.StringListObj(SL_RO).GetData(0, templong12, 6))) 'total research needed
                                            targetDiff = CInt(Val(game.Data.StringListObj(SL_RO).GetData(0, templong12, 10))) 'tech diff

                                            dirBonus = Helper_GetDirectorBonusPercentage(regimeId, mymissionid)

                                            ' A zero requirement is replaced by 999999, so such a
                                            ' tech advances almost never instead of dividing by
                                            ' zero.
                                            If tempint3 = 0 Then tempint3 = 999999

                                            templong = templong6
                                            templong3 = 0
                                            templong4 = templong2
                                            ' Column 2 selects the formula: 1 gives proportional
                                            ' points, 2 per-BP random rolls; any other value gains
                                            ' nothing but still writes the level and the report.
                                            tempint5 = CInt(Val(game.Data.StringListObj(SL_RO).GetData(0, templong12, 2))) 'Is this research or discovery ?

                                            bonusPct = 0
                                            resBonus = 0
                                            milResBonus = 0
                                            extraBP = 0

                                            If tempint5 = 1 Then 'Discovery

                                                ' Points are 100 × BP / requirement; 50 BP against
                                                ' 200 gives 25 points.
                                                templong3 = CInt((100 * (templong6 / tempint3)))
                                                ' When the proportional gain rounds to 0, one point
                                                ' is still granted with chance BP / (requirement /
                                                ' 100): 20 BP against 5000 gives 0.4, rounded to 0,
                                                ' then Next(0, 50) < 20 succeeds 40% of the time.
                                                If templong3 = 0 And DrawMod.RandyNumber.Next(0, Math.Max(1, CInt(tempint3 / 100))) < templong6 Then
                                                    templong3 = 1
                                                End If
                                                bonusPct = 0
                                                resBonus = CInt(Val(game.Data.StringListObj(SL_FT).GetData2(0, regimeId, 1, "resBonus", 2)))
                                                milResBonus = CInt(Val(game.Data.StringListObj(SL_FT).GetData2(0, regimeId, 1, "milResBonus", 2)))
                                                If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 534) > 0 Then
                                                    dataRetrievalBonus = 33
                                                Else
                                                    dataRetrievalBonus = 0
                                                End If
                                                ' Feat 533 adds 50% only when column 10 of the
                                                ' target is one of the listed ids.
                                                If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 533) > 0 Then
                                                    If targetDiff = 204 Or targetDiff = 209 Or targetDiff = 213 Or targetDiff = 214 Or targetDiff = 218 Then
                                                        roboticsBonus = 50
                                                    Else
                                                        roboticsBonus = 0
                                                    End If
                                                Else
                                                    roboticsBonus = 0
                                                End If


                                                bonusPct += resBonus
                                                ' The military research bonus counts only when the
                                                ' organisation's SL_RG value is 2.
                                                If myMissionRegimeId <> 2 Then
                                                    milResBonus = 0
                                                End If
                                                bonusPct += milResBonus
                                                bonusPct += dataRetrievalBonus
                                                bonusPct += roboticsBonus

                                                ' extraBP is only reported; the bonus itself is
                                                ' applied to the points on the next line.
                                                extraBP += CInt(templong6 * bonusPct / 100)
                                                ' Bonus percentage, director relation and skill are
                                                ' applied to the points in turn: 25 points with +33%
                                                ' give 33, ×1.1 gives 36, ×1.2 gives 43.
                                                templong3 += CInt(templong3 * bonusPct / 100)
                                                templong3 = CInt(templong3 * dirBonus / 100)
                                                templong3 = CInt(templong3 * tempint8 / 100)
                                                templong2 += templong3
                                                ' Reaching 100 caps the level, clears the target in
                                                ' column 4 and resets SL_AC "confirmResearch", so
                                                ' the next pass 1 picks a new target.
                                                If templong2 >= 100 Then
                                                    templong2 = 100
                                                    templong6 = 0
                                                    game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, tempint, 4, 0, False)
                                                    game.Data.StringListObj(SL_AC).SetData2(0, mymissionid, 1, "confirmResearch", 2, 0, False)
                                                End If

                                                ' Reported only when this call crosses 100, not when
                                                ' the tech was already complete.
                                                If templong4 < 100 And templong2 >= 100 Then
                                                    txt1 = "Research complete: " & game.Data.StringListObj(SL_RO).GetData(0, templong12, 1) & "."
                                                    Helper_AddDetailedReportPlusData(DetailType.Reached100Tech, mymissionid, txt1, -1, templong12)
                                                End If
                                                '
                                            ElseIf tempint5 = 2 Then 'Research

                                                ' Per-BP research: the bonuses enlarge the BP pool,
                                                ' and each BP then gets a random chance of one point
                                                ' that shrinks as the level rises.
                                                researchPts = 0 'Actually used research points
                                                researchBP = templong6 'BP available for research
                                                bonusPct = 0
                                                resBonus = CInt(Val(game.Data.StringListObj(SL_FT).GetData2(0, regimeId, 1, "resBonus", 2)))
                                                milResBonus = CInt(Val(game.Data.StringListObj(SL_FT).GetData2(0, regimeId, 1, "milResBonus", 2)))
                                                If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 534) > 0 Then
                                                    dataRetrievalBonus = 33
                                                Else
                                                    dataRetrievalBonus = 0
                                                End If
                                                bonusPct += resBonus
                                                bonusPct += dataRetrievalBonus
                                                If myMissionRegimeId <> 2 Then
                                                    milResBonus = 0
                                                End If
                                                bonusPct += milResBonus
                                                If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 533) > 0 Then
                                                    If targetDiff = 204 Or targetDiff = 209 Or targetDiff = 213 Or targetDiff = 214 Or targetDiff = 218 Then
                                                        roboticsBonus = 50
                                                    Else
                                                        roboticsBonus = 0
                                                    End If
                                                Else
                                                    roboticsBonus = 0
                                                End If
                                                bonusPct += roboticsBonus

                                                extraBP += CInt(researchBP * bonusPct / 100) 'Calc total bonus BP

                                                ' The +1 fallback tests the already enlarged pool,
                                                ' so it applies only when BP × bonus is still under
                                                ' half a point; e.g. 3 BP with a 10% bonus gets one
                                                ' extra BP 10% of the time.
                                                researchBP = researchBP + CInt(researchBP * bonusPct / 100)

                                                If CInt(researchBP * bonusPct / 100) = 0 And DrawMod.RandyNumber.Next(0, 100) < bonusPct Then
                                                    researchBP += 1
                                                End If
                                                researchBP = CInt(researchBP * dirBonus / 100) 'Director BP Bonus

                                                researchBP = CInt(researchBP * tempint8 / 100) 'Now Applying the Director Skill Bonus

                                                ' Each BP first needs Next(1, requirement) to return
                                                ' 1, which has chance 1 / (requirement − 1), and
                                                ' certainty for a requirement of 1 or 2; then two
                                                ' rolls of 0 to 100 must both exceed a threshold
                                                ' that grows with the level and with points gained
                                                ' this call.
                                                For cnt3 = 1 To researchBP
                                                    If DrawMod.RandyNumber.Next(1, Math.Max(1, tempint3)) = 1 Then
                                                        If NIF = True Then
                                                            ' With NIF the threshold is 15 lower but never under
                                                            ' 33: at level 50 each roll passes when above 35,
                                                            ' about 65 of 101 outcomes, so both pass about 41%
                                                            ' of the time.
                                                            If DrawMod.RandyNumber.Next(0, 101) > Math.Max(33, templong2 + researchPts - 15) Then
                                                                If DrawMod.RandyNumber.Next(0, 101) > Math.Max(33, templong2 + researchPts - 15) Then
                                                                    researchPts += 1
                                                                End If
                                                            End If
                                                        Else
                                                            ' When Designer parses to 186 or more the threshold
                                                            ' is floored at 33, so a low-level tech still fails
                                                            ' both rolls about 56% of the time (each passes 67
                                                            ' of 101 outcomes); below 186 there is no floor.
                                                            If CInt(Val(game.Data.Designer)) >= 186 Then
                                                                If DrawMod.RandyNumber.Next(0, 101) > Math.Max(33, templong2 + researchPts) Then
                                                                    If DrawMod.RandyNumber.Next(0, 101) > Math.Max(33, templong2 + researchPts) Then
                                                                        researchPts += 1
                                                                    End If
                                                                End If
                                                            Else
                                                                If DrawMod.RandyNumber.Next(0, 101) > templong2 + researchPts Then
                                                                    If DrawMod.RandyNumber.Next(0, 101) > templong2 + researchPts Then
                                                                        researchPts += 1
                                                                    End If
                                                                End If
                                                            End If


                                                        End If
                                                    End If

                                                Next
                                                ' templong3 is the number of points gained, kept for
                                                ' the report.
                                                templong3 = researchPts
                                                templong2 += templong3

                                                If templong4 < 100 And templong2 >= 100 Then
                                                    txt1 = "Research complete: " & game.Data.StringListObj(SL_RO).GetData(0, templong12, 1) & "."
                                                    Helper_AddDetailedReportPlusData(DetailType.Reached100Tech, mymissionid, txt1, -1, templong12)
                                                End If


                                                ' Same completion handling as the proportional
                                                ' branch; the cap follows the completion report
                                                ' here, which reads the uncapped level.
                                                If templong2 >= 100 Then
                                                    templong2 = 100
                                                    templong6 = 0
                                                    game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, tempint, 4, 0, False)
                                                    game.Data.StringListObj(SL_AC).SetData2(0, mymissionid, 1, "confirmResearch", 2, 0, False)
                                                End If

                                            End If
                                            templong6 = templong6 - tempint3

                                            ' The level is written back every run, capped at 100
                                            ' when research completed.
                                            game.Data.StringListObj(SL_AR).SetData2(0, templong12, 1, regimeId, 2, templong2, True)



                                            ' Markup read by the report display: old level, gained
                                            ' levels, maximum 100 and the tech name.
                                            txt1 = txt1 & "[[progressbar::" & templong4.ToString & "," & (templong2 - templong4).ToString & ",100," & game.Data.StringListObj(SL_RO).GetData(0, templong12, 1) & "]]"

                                            txt1 = txt1 & "With " & templong.ToString & " BP available we have gained " & templong3.ToString & " research points. "
                                            If templong3 > 0 Then txt1 = txt1 & game.Data.StringListObj(SL_RO).GetData(0, templong12, 1) & " tech level is now at " & templong2.ToString & ". "

                                            If templong3 > 0 And resBonus > 0 Then txt1 = txt1 & "Research Bonus was: +" & resBonus.ToString & "%. "
                                            If templong3 > 0 And milResBonus > 0 Then txt1 = txt1 & "Military Research Bonus was: +" & milResBonus.ToString & "%. "

                                            If templong3 > 0 And dataRetrievalBonus > 0 Then txt1 = txt1 & "Data Retrieval Regime Feat Bonus was: +" & dataRetrievalBonus.ToString & "%. "
                                            If templong3 > 0 And roboticsBonus > 0 Then txt1 = txt1 & "Robotics Obsession Regime Feat Bonus was: +" & roboticsBonus.ToString & "%. "

                                            If extraBP > 0 Then txt1 = txt1 & "Research Bonus(es) gave " & extraBP.ToString & " extra BP."
                                            txt1 = txt1 & vbCrLf & "Director Relation Bonus was: " & (dirBonus - 100).ToString & "%. "
                                            If tempint9 > 0 Then txt1 = txt1 & vbCrLf & "Director " & debugtxt & " Skill Bonus was: " & (tempint8 - 100).ToString & "%. "
                                            txt1 = txt1 & vbCrLf

                                            Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)

                                        End If
                                    End If

                                    ' Development: add scaled BP to the SL_MTO order named in
                                    ' column 4 and create the model through Helper_NewModel once
                                    ' its points reach the total; without an order the BP moves to
                                    ' the model discovery row.
                                    If cnt6 = 1 And tempint = 5 Then
                                        'Development progress
                                        '--------------------
                                        If tempint15 > 0 Then SkillLog(tempint15, tempint9, tempint11, msgtxt & " Bonus", tempint12, 3, tempint, 0, "%")

                                        If templong12 > 0 Then
                                            ' templong12 is an SL_MTO row id here: column 7 holds
                                            ' accumulated points, column 8 the total needed,
                                            ' column 1 the model type and column 3 the model name.
                                            templong2 = CInt(Val(game.Data.StringListObj(SL_MTO).GetData(0, templong12, 7))) 'current pts
                                            tempint3 = CInt(Val(game.Data.StringListObj(SL_MTO).GetData(0, templong12, 8))) 'total pts
                                            txt1 = ""
                                            dirBonus = Helper_GetDirectorBonusPercentage(regimeId, mymissionid)

                                            devBP = templong6

                                            bonusPct = CInt(Val(game.Data.StringListObj(SL_FT).GetData2(0, regimeId, 1, "designBonus", 2)))
                                            ' The design bonus is added before the director
                                            ' factors: 100 BP with +20% design, dirBonus 110 and
                                            ' no skill give 120, then 132.
                                            devBP += CInt(devBP * (bonusPct / 100)) 'Add designer bonus
                                            devBP = CInt(devBP * dirBonus / 100) 'Now Applying the Director Efficiency Bonus

                                            devBP = CInt(devBP * tempint8 / 100) 'Now Applying the Director Skill Bonus
                                            oldPts = templong2
                                            templong2 += devBP

                                            ' Points are written back before the completion check,
                                            ' so an order that completes keeps its final total.
                                            game.Data.StringListObj(SL_MTO).SetData(0, templong12, 7, templong2, False)

                                            ' Percentage for the report, capped at 100: total 400,
                                            ' 300 already, +120 gives 420, i.e. 105, capped to 100
                                            ' and treated as finished.
                                            templong8 = CInt(templong2 * 100 / tempint3)
                                            If templong8 > 100 Then
                                                templong8 = 100
                                            End If
                                            If templong8 < 100 Then
                                                txt1 = "With " & templong6.ToString & " BP available we have advanced to " & templong8.ToString & "% of development. "
                                            Else
                                                txt1 = "With " & templong6.ToString & " BP available we have finished the development. "
                                            End If

                                            templong21 = CInt(Val(game.Data.StringListObj(SL_MTO).GetData(0, templong12, 1))) 'Mtype ID of this order
                                            ' Progress bar values are percentages of the total,
                                            ' before and after this call.
                                            templong19 = CInt(oldPts * 100 / tempint3)
                                            templong20 = CInt(templong2 * 100 / tempint3)

                                            txt1 = txt1 & "[[progressbar::" & templong19.ToString & "," & (templong20 - templong19).ToString & ",100," & game.Data.StringListObj(SL_MTO).GetData(0, templong12, 3) & ",New " & game.Data.StringListObj(SL_MTD).GetData(0, templong21, 1) & " Model]]"
                                            If bonusPct > 0 Then txt1 = txt1 & "Design Bonus was +" & bonusPct.ToString & "%. "


                                            txt1 = txt1 & vbCrLf & "Director Relation Bonus was: " & (dirBonus - 100).ToString & "%. "
                                            If tempint9 > 0 Then txt1 = txt1 & vbCrLf & "Director " & debugtxt & " Skill Bonus was: " & (tempint8 - 100).ToString & "%. "

                                            txt1 = txt1 & vbCrLf
                                            ' The seven SL_AC choice values are read every run but
                                            ' used only when the development completes.
                                            choice1 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "choice1", 2)))
                                            choice2 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "choice2", 2)))
                                            choice3 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "choice3", 2)))
                                            choice4 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "choice4", 2)))
                                            choice5 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "choice5", 2)))
                                            choice6 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "choice6", 2)))
                                            choice7 = CInt(Val(game.Data.StringListObj(SL_AC).GetData2(0, mymissionid, 1, "choice7", 2)))

                                            If templong8 >= 100 Then

                                                ' The skill value tempint15 is passed on to
                                                ' Helper_NewModel along with the stored choices.
                                                Helper_NewModel(templong12, choice1, choice2, choice3, regimeId, choice4, choice5, choice6, choice7, False, False, tempint15, 0)


                                                ' Clears the order in the task 5 row and resets
                                                ' SL_AC "confirmDevelopment".
                                                game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, 5, 4, 0, False)
                                                game.Data.StringListObj(SL_AC).SetData2(0, mymissionid, 1, "confirmDevelopment", 2, 0, False)

                                                mstr = "New development of model complete: " & game.Data.StringListObj(SL_MTO).GetData(0, templong12, 3) & "."
                                                txt1 &= mstr

                                                Helper_AddDetailedReportPlusData(DetailType.ModelDeveloped, mymissionid, mstr, -1, templong12)
                                            End If
                                            Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)
                                        Else
                                            ' No order: this row's BP is added to column 3 of the
                                            ' task 2 row and this row's column 3 is zeroed, so
                                            ' pass 2 spends it on model type discovery.
                                            templong2 = CInt(Val(game.Data.StringListObj(SL_RE).GetData2(0, mymissionid, 1, 2, 3))) 'get currently not yet specified development
                                            templong2 = templong2 + templong6 'and add BP to that.
                                            game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, 2, 3, templong2, False)
                                            game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, 5, 3, 0, False)
                                            txt1 = "Since we are not working on developing a specific model in this organisation we have transferred our " & templong6.ToString & " development BP to the model discovery task."
                                            Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)
                                        End If

                                    End If
                                    ' OOB operationalisation: pick a discovered but not
                                    ' operationalised OOB when no target is set, give it a cost,
                                    ' then add scaled BP until the cost is met, which marks it and
                                    ' its whole group as operationalised.
                                    If cnt6 = 1 And tempint = 6 Then
                                        'OOB operationalisation progress
                                        '------------------
                                        If tempint15 > 0 Then SkillLog(tempint15, tempint9, tempint11, msgtxt & " Bonus", tempint12, 3, tempint, 0, "%")

                                        ' No target yet: candidates must match the organisation's
                                        ' SL_RG value, pass their logic string and have an SL_TOOB
                                        ' row for this regime.
                                        If templong12 < 1 Then
                                            SL = New SimpleList


                                            For cnt2 = 0 To game.Data.StringListObj(SL_NT).Length 'Find OOBs we can operationalise
                                                tempid = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 0))) 'id of OOB
                                                tempmiss = game.Data.StringListObj(SL_NT).Data(cnt2, 5)
                                                templong14 = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 9)))
                                                tempint7 = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 10)))

                                                If templong14 = myMissionRegimeId Or tempint7 = myMissionRegimeId Then

                                                    tempint3 = 1
                                                    If tempmiss.Length > 0 Then
                                                        tempint3 = CheckLogicStringStart(game.Data.StringListObj(SL_UD).ID, game.Data.StringListObj(SL_UQ).ID, tempmiss, 0, Nothing)
                                                    End If
                                                    If tempint3 > 0 Then

                                                        If game.Data.StringListObj(SL_TOOB).FindValue2(0, tempid.ToString, 1, regimeId.ToString) = True Then
                                                            templong5 = CInt(Val(game.Data.StringListObj(SL_TOOB).GetData2(0, tempid, 1, regimeId, 2)))
                                                            tempint16 = CInt(Val(game.Data.StringListObj(SL_TOOB).GetData2(0, tempid, 1, regimeId, 4)))

                                                            ' Column 2 = 1 is the discovered state set by OOB
                                                            ' discovery and column 4 below 1 means not yet
                                                            ' operationalised.
                                                            If templong5 = 1 And tempint16 < 1 Then
                                                                SL.Add(tempid, DrawMod.RandyNumber.Next(0, 100), 0, 0, 0, 0, 0, True, False)
                                                            End If


                                                        End If

                                                    End If
                                                End If
                                            Next

                                            ' Weights are random 0 to 99, so the entry left in
                                            ' slot 0 after SL.ReverseSort is effectively a random
                                            ' candidate.
                                            SL.ReverseSort()
                                            If SL.Counter > -1 Then


                                                'At least one OOB in the list

                                                templong12 = SL.Id(0)
                                                game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, tempint, 4, SL.Id(0), False)

                                                ' The cost grows with the square root of a tenth of
                                                ' the number of this regime's SL_TOOB rows with
                                                ' column 4 = 1: base 100 with 25 such rows gives
                                                ' CInt(2.5) = 2 (CInt rounds halves to even) and 100
                                                ' × 1.414 = 141. Below 15 rows the factor stays 1.
                                                templong5 = CInt(Val(game.Data.StringListObj(SL_NT).GetData(0, SL.Id(0), 11))) 'Base Cost
                                                tempint4 = game.Data.StringListObj(SL_TOOB).GetData2Count(1, regimeId, 4, 1)
                                                tempint4 = CInt(tempint4 / 10)
                                                If tempint4 < 1 Then tempint4 = 1
                                                templong5 = CInt(templong5 * Math.Sqrt(tempint4))

                                                ' Column 5 is the points gathered and column 6 the
                                                ' cost, reset here for the new target.
                                                game.Data.StringListObj(SL_TOOB).SetData2(0, SL.Id(0), 1, regimeId, 5, 0, False)
                                                game.Data.StringListObj(SL_TOOB).SetData2(0, SL.Id(0), 1, regimeId, 6, templong5, False)

                                                txt1 = "We have set our operationalisation objective to OOB: " & game.Data.StringListObj(SL_NT).GetData(0, templong12, 1) & "."
                                                Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)
                                            Else
                                                ' No candidate: this row's BP is added to column 3
                                                ' of the task 3 row and this row's column 3 is
                                                ' zeroed, so pass 2 spends it on OOB discovery.
                                                templong2 = CInt(Val(game.Data.StringListObj(SL_RE).GetData2(0, mymissionid, 1, 3, 3))) 'get currently not yet specified OOB

                                                templong2 = templong2 + templong6 'and add BP to that.
                                                game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, 3, 3, templong2, False)
                                                game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, 6, 3, 0, False)
                                                txt1 = "Since we are not working on operationalising a specific OOB in this organisation we have transferred our " & templong6.ToString & " development BP to the OOB discovery task."
                                                Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)
                                            End If
                                        End If

                                        If templong12 > 0 Then


                                            templong2 = CInt(Val(game.Data.StringListObj(SL_TOOB).GetData2(0, templong12, 1, regimeId, 5))) 'current pts
                                            tempint3 = CInt(Val(game.Data.StringListObj(SL_TOOB).GetData2(0, templong12, 1, regimeId, 6))) 'total pts
                                            dirBonus = Helper_GetDirectorBonusPercentage(regimeId, mymissionid)

                                            devBP = templong6
                                            ' No design bonus here; only the director relation and
                                            ' skill factors scale the BP.
                                            devBP = CInt(devBP * dirBonus / 100) 'Now Applying the Director Efficiency Bonus

                                            devBP = CInt(devBP * tempint8 / 100) 'Now Applying the Director Skill Bonus

                                            oldPts = templong2
                                            templong2 += devBP
                                            game.Data.StringListObj(SL_TOOB).SetData2(0, templong12, 1, regimeId, 5, templong2, False)
                                            ' The percentage only decides completion and wording;
                                            ' the message and progress bar show raw points against
                                            ' the cost.
                                            templong8 = CInt(templong2 * 100 / tempint3)

                                            If templong8 > 100 Then
                                                templong8 = 100

                                            End If

                                            If templong8 < 100 Then
                                                txt1 = "With " & templong6.ToString & " BP available we have advanced to " & templong2.ToString & " points of OOB development. "
                                            Else
                                                txt1 = "With " & templong6.ToString & " BP available we have finished the OOB development. "

                                            End If


                                            txt1 = txt1 & "[[progressbar::" & oldPts.ToString & "," & (templong2 - oldPts).ToString & "," & tempint3.ToString & "," & game.Data.StringListObj(SL_NT).GetData(0, templong12, 1) & "]]"


                                            txt1 = txt1 & vbCrLf & "Director Relation Bonus was: " & (dirBonus - 100).ToString & "%. "
                                            If tempint9 > 0 Then txt1 = txt1 & vbCrLf & "Director " & debugtxt & " Skill Bonus was: " & (tempint8 - 100).ToString & "%. "

                                            txt1 = txt1 & vbCrLf
                                            ' Completion clears the target in column 4, resets
                                            ' SL_AC "confirmOob" and sets column 4 of the OOB's
                                            ' SL_TOOB row to 1.
                                            If templong8 >= 100 Then
                                                game.Data.StringListObj(SL_RE).SetData2(0, mymissionid, 1, 6, 4, 0, False)
                                                game.Data.StringListObj(SL_AC).SetData2(0, mymissionid, 1, "confirmOob", 2, 0, False)

                                                game.Data.StringListObj(SL_TOOB).SetData2(0, templong12, 1, regimeId, 4, 1, False)

                                                templong9 = CInt(Val(game.Data.StringListObj(SL_NT).GetData(0, templong12, 3))) 'Org Group

                                                txt2 = ""
                                                ' Every SL_NT row in the same group (column 3) that
                                                ' the regime has no SL_TOOB row for yet gets one
                                                ' straight away; rows already discovered but not
                                                ' operationalised are left unchanged.
                                                For cnt2 = 0 To game.Data.StringListObj(SL_NT).Length
                                                    templong15 = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 0))) 'OOB ID
                                                    tempstr = game.Data.StringListObj(SL_NT).Data(cnt2, 1) 'name
                                                    tempint22 = CInt(Val(game.Data.StringListObj(SL_NT).Data(cnt2, 3))) 'group
                                                    If tempint22 = templong9 Then
                                                        If game.Data.StringListObj(SL_TOOB).FindValue2(0, templong15.ToString, 1, regimeId.ToString) = False Then
                                                            ' The new row gets column 2 = 1 (discovered) and
                                                            ' column 4 = 1 (operationalised), so these OOBs skip
                                                            ' both discovery and operationalisation.
                                                            game.Data.StringListObj(SL_TOOB).AddRowWithData(templong15.ToString, regimeId.ToString, "1", "0", "1", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                            If txt2.Length > 0 Then txt2 &= ", "
                                                            txt2 &= tempstr

                                                        End If
                                                    End If
                                                Next

                                                ' The report lists the group members added above
                                                ' before the OOB that was completed.
                                                mstr = "Operationalisation of OOB complete: "
                                                If txt2.Length > 0 Then mstr &= txt2 & " and "
                                                mstr &= game.Data.StringListObj(SL_NT).GetData(0, templong12, 1) & "."

                                                Helper_AddDetailedReportPlusData(DetailType.OOBOperationalised, mymissionid, mstr, -1, templong12)

                                            End If


                                            Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)
                                        End If


                                    End If
                                    ' Production: convert BP into an amount of the SL_FT value
                                    ' keyed by the definition's column 4, using the regime's
                                    ' relevant assets as a scale when the production type is
                                    ' positive.
                                    If cnt6 = 2 And tempint >= 10 And tempint <= 50 Then
                                        'Progression of Production
                                        '-------------------------
                                        If tempint15 > 0 Then SkillLog(tempint15, tempint9, tempint11, msgtxt & " Bonus", tempint12, 3, tempint, 0, "%")
                                        ' A non-numeric column 5 gives 0 through Val, which
                                        ' selects the plain BP path below.
                                        prodType = CInt(Val(usernametxt))
                                        templong2 = 0
                                        tempint3 = 0
                                        ' Types 1 to 99 sum, over the regime's SL_MT rows, the
                                        ' SL_SD column prodType of each SL_TF entry whose column 0
                                        ' matches the SL_MT row's id; only positive values count.
                                        If prodType > 0 And prodType < 100 Then 'Normal Production
                                            For cnt2 = 0 To game.Data.StringListObj(SL_MT).Length
                                                templong13 = CInt(Val(game.Data.StringListObj(SL_MT).Data(cnt2, 8)))
                                                If templong13 = regimeId Then
                                                    For cnt3 = 0 To game.Data.StringListObj(SL_TF).Length
                                                        tempint19 = CInt(Val(game.Data.StringListObj(SL_TF).Data(cnt3, 1)))
                                                        templong16 = CInt(Val(game.Data.StringListObj(SL_SD).GetData(0, tempint19, prodType))) 'how much does this type produce?
                                                        If templong16 > 0 And CInt(Val(game.Data.StringListObj(SL_TF).Data(cnt3, 0))) = CInt(Val(game.Data.StringListObj(SL_MT).Data(cnt2, 0))) Then

                                                            templong2 += templong16
                                                        End If
                                                    Next
                                                End If
                                            Next
                                        ElseIf prodType = 101 Then
                                            ' Type 101 counts the regime's SL_MT rows.
                                            For cnt2 = 0 To game.Data.StringListObj(SL_MT).Length
                                                templong13 = CInt(Val(game.Data.StringListObj(SL_MT).Data(cnt2, 8)))
                                                If templong13 = regimeId Then
                                                    templong2 += 1
                                                End If
                                            Next
                                        ElseIf prodType = 102 Then
                                            templong8 = 0
                                            ' Types 102, 104, 105 and 106 sum Qty over every SF of
                                            ' the current turn's units with PreDef -1; 102 counts
                                            ' all groups, 104 group 3, 105 groups 1 and 6, 106
                                            ' group 1.
                                            For cnt2 = 0 To game.Data.UnitCounter

                                                ' Unit ownership is compared with game.Data.Turn,
                                                ' not with regimeId.
                                                If game.Data.UnitObj(cnt2).Regime = game.Data.Turn Then
                                                    If game.Data.UnitObj(cnt2).PreDef = -1 Then
                                                        For cnt3 = 0 To game.Data.UnitObj(cnt2).SFCount

                                                            templong5 = game.Data.UnitObj(cnt2).SFList(cnt3)
                                                            templong10 = game.Data.SFTypeObj(game.Data.SFObj(templong5).Type).UnitGroup
                                                            templong11 = game.Data.SFObj(templong5).Qty
                                                            templong8 += templong11

                                                        Next

                                                    End If
                                                End If
                                            Next
                                            templong2 = templong8
                                        ElseIf prodType = 103 Then
                                            ' Type 103 counts SL_SK rows whose column 5 is this
                                            ' regime.
                                            For cnt2 = 0 To game.Data.StringListObj(SL_SK).Length
                                                tempint6 = CInt(Val(game.Data.StringListObj(SL_SK).Data(cnt2, 5))) 'regime ID
                                                If tempint6 = regimeId Then
                                                    templong2 += 1
                                                End If
                                            Next
                                        ElseIf prodType = 104 Then 'Troops
                                            templong8 = 0
                                            For cnt2 = 0 To game.Data.UnitCounter

                                                If game.Data.UnitObj(cnt2).Regime = game.Data.Turn Then
                                                    If game.Data.UnitObj(cnt2).PreDef = -1 Then
                                                        For cnt3 = 0 To game.Data.UnitObj(cnt2).SFCount

                                                            templong5 = game.Data.UnitObj(cnt2).SFList(cnt3)
                                                            templong10 = game.Data.SFTypeObj(game.Data.SFObj(templong5).Type).UnitGroup
                                                            templong11 = game.Data.SFObj(templong5).Qty
                                                            If templong10 = 3 Then
                                                                templong8 += templong11
                                                            End If

                                                        Next

                                                    End If
                                                End If
                                            Next
                                            templong2 = templong8
                                        ElseIf prodType = 105 Then 'Veh
                                            templong8 = 0
                                            For cnt2 = 0 To game.Data.UnitCounter

                                                If game.Data.UnitObj(cnt2).Regime = game.Data.Turn Then
                                                    If game.Data.UnitObj(cnt2).PreDef = -1 Then
                                                        For cnt3 = 0 To game.Data.UnitObj(cnt2).SFCount

                                                            templong5 = game.Data.UnitObj(cnt2).SFList(cnt3)
                                                            templong10 = game.Data.SFTypeObj(game.Data.SFObj(templong5).Type).UnitGroup
                                                            templong11 = game.Data.SFObj(templong5).Qty
                                                            If templong10 = 1 Or templong10 = 6 Then
                                                                templong8 += templong11
                                                            End If

                                                        Next

                                                    End If
                                                End If
                                            Next
                                            templong2 = templong8
                                        ElseIf prodType = 106 Then
                                            templong8 = 0
                                            For cnt2 = 0 To game.Data.UnitCounter

                                                If game.Data.UnitObj(cnt2).Regime = game.Data.Turn Then
                                                    If game.Data.UnitObj(cnt2).PreDef = -1 Then
                                                        For cnt3 = 0 To game.Data.UnitObj(cnt2).SFCount

                                                            templong5 = game.Data.UnitObj(cnt2).SFList(cnt3)
                                                            templong10 = game.Data.SFTypeObj(game.Data.SFObj(templong5).Type).UnitGroup
                                                            templong11 = game.Data.SFObj(templong5).Qty
                                                            If templong10 = 1 Then
                                                                templong8 += templong11
                                                            End If

                                                        Next

                                                    End If
                                                End If
                                            Next
                                            templong2 = templong8
                                        ElseIf prodType = 108 Then 'Spies
                                            ' Type 108 sums the positive "spies" values in SL_TS2
                                            ' for this regime across every SL_MT id.
                                            For cnt2 = 0 To game.Data.StringListObj(SL_MT).Length
                                                tempid = CInt(Val(game.Data.StringListObj(SL_MT).Data(cnt2, 0)))
                                                tempint25 = CInt(Val(game.Data.StringListObj(SL_TS2).GetData3(0, regimeId, 1, tempid, 2, "spies", 3)))
                                                If tempint25 > 0 Then
                                                    templong2 += tempint25
                                                End If

                                            Next
                                        End If

                                        ' Types that no branch above handles (for example 100 or
                                        ' 107) keep an asset value of 0 and still use this
                                        ' formula, with the floor below lifting the asset value.
                                        If prodType > 0 Then
                                            tempint3 = 0
                                            If CInt(Val(usernametxt2)) > 0 Then
                                                ' Column 6, when positive, scales the asset value as
                                                ' a percentage.
                                                templong2 = CInt(templong2 * CInt(Val(usernametxt2)) / 100)
                                            End If
                                            ' The asset value is floored at a tenth of the BP and
                                            ' at 1, which keeps the BP-to-asset ratio at about 10
                                            ' at most.
                                            If templong2 < CInt(templong6 / 10) Then
                                                templong2 = CInt(templong6 / 10)
                                            End If
                                            If templong2 < 1 Then templong2 = 1

                                            If templong6 > templong2 Then
                                                ' With BP below the asset value, output is linear:
                                                ' 100 BP against 200 gives 12.5, rounded to 12.
                                                ' Above it, output grows with the fourth root: 160
                                                ' BP against an asset value floored to 16 gives 25 ×
                                                ' 1.778, i.e. 44.
                                                tempint3 = CInt(25 * Math.Sqrt(Math.Sqrt(templong6 / templong2)))
                                            Else
                                                tempint3 = CInt(25 * templong6 / templong2)

                                            End If
                                            ' Output over 25 keeps only the square root of the
                                            ' excess: 44 becomes 25 + 4 = 29, so the floor above
                                            ' holds this path to roughly 29 before director
                                            ' bonuses.
                                            If tempint3 > 25 Then
                                                tempint3 = 25 + CInt(Math.Sqrt(tempint3 - 25))
                                            End If
                                        Else
                                            ' Without a positive production type, output is the BP
                                            ' itself, scaled by column 6 when positive.
                                            tempint3 = templong6
                                            If CInt(Val(usernametxt2)) > 0 Then
                                                tempint3 = CInt(tempint3 * CInt(Val(usernametxt2)) / 100)
                                            End If
                                        End If

                                        dirBonus = Helper_GetDirectorBonusPercentage(regimeId, mymissionid)
                                        tempint3 = CInt(tempint3 * dirBonus / 100) 'Now Applying the Director Efficiency Bonus


                                        tempint3 = CInt(tempint3 * tempint8 / 100) 'Now Applying the Director Skill Bonus

                                        ' Current stock under the column 4 key, read before the
                                        ' report text is built; the report states only this call's
                                        ' output.
                                        templong8 = CInt(Val(game.Data.StringListObj(SL_FT).GetData2(0, regimeId, 1, entryidtxt, 2)))
                                        If templong2 > 0 Then


                                            txt1 = "With " & templong6.ToString & " BP assigned to support " & msgtxt & " and relevant assets worth " & templong2.ToString & " we managed to create " & tempint3.ToString & " " & entryidtxt & ". "
                                        Else
                                            txt1 = "With " & templong6.ToString & " BP assigned to support " & msgtxt & " we managed to create " & tempint3.ToString & " " & entryidtxt & ". "
                                        End If


                                        txt1 = txt1 & vbCrLf & "Director Relation Bonus was: " & (dirBonus - 100).ToString & "%. "
                                        If tempint9 > 0 Then txt1 = txt1 & vbCrLf & "Director " & debugtxt & " Skill Bonus was: " & (tempint8 - 100).ToString & "%. "
                                        txt1 = txt1 & vbCrLf

                                        ' A stored amount of 0 or below is not added, so the new
                                        ' total is then just this call's output.
                                        If templong8 > 0 Then

                                            tempint3 += templong8
                                        End If

                                        ' The total is written back under the same key, creating
                                        ' the SL_FT entry if the trailing True permits it.
                                        game.Data.StringListObj(SL_FT).SetData2(0, regimeId, 1, entryidtxt, 2, tempint3, True)


                                        Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)
                                    End If
                                    ' Prospecting: spend scaled BP on reducing the undiscovered
                                    ' mineral level of the regime's resource hexes, revealing a
                                    ' hex when its level reaches 0.
                                    If cnt6 = 2 And tempint = 51 Then
                                        'Prospecting progress
                                        '-------------------------

                                        If tempint15 > 0 Then SkillLog(tempint15, tempint9, tempint11, msgtxt & " Bonus", tempint12, 3, tempint, 0, "%")
                                        ' Row 42 column 2 of SL_GT; an empty or zero value becomes
                                        ' 5, and any value below 5 doubles the prospecting points
                                        ' later.
                                        prospectBonus = CInt(Val(game.Data.StringListObj(SL_GT).GetData(0, 42, 2))) 'Special Prospecting Bonus
                                        If prospectBonus = 0 Then
                                            prospectBonus = 5
                                        End If
                                        If templong6 > 0 Then
                                            SL = New SimpleList
                                            ' Library variable indices looked up once and used to
                                            ' read each hex's zone, mining type and undiscovered
                                            ' level.
                                            tempint21 = game.Data.FindLibVar("Zones", dataLib)
                                            tempint22 = game.Data.FindLibVar("MiningEase", dataLib)
                                            tempint23 = game.Data.FindLibVar("MiningType", dataLib)
                                            tempint24 = game.Data.FindLibVar("MiningDiscovery", dataLib)
                                            For hexX = 0 To game.Data.MapObj(0).MapWidth
                                                For hexY = 0 To game.Data.MapObj(0).MapHeight
                                                    tempint20 = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tempint21) 'Zone
                                                    templong7 = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tempint24) 'Level of undiscovered Minerals
                                                    resType = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tempint23) 'Type of Resources
                                                    ' Only hexes on map 0 owned by the current turn
                                                    ' regime, in a zone, with a resource type and
                                                    ' undiscovered level above 0 become candidates; the
                                                    ' level becomes the weight and x, y are kept in
                                                    ' Data1 and Data2.
                                                    If game.Data.MapObj(0).HexObj(hexX, hexY).Regime = game.Data.Turn And tempint20 > 0 Then
                                                        If resType > 0 And templong7 > 0 Then SL.Add(hexX * 1000 + hexY, templong7, hexX, hexY, 0, 0, 0, True, False)
                                                    End If

                                                Next
                                            Next
                                            mstr = ""
                                            bpAssigned = templong6
                                            dirBonus = Helper_GetDirectorBonusPercentage(regimeId, mymissionid)
                                            ' The regime's level in tech 117, capped at 100, adds
                                            ' CInt(level / 50) to dirBonus: 100 adds 2, 75 adds 2,
                                            ' 25 adds 0.
                                            techBonus = CInt(Val(game.Data.StringListObj(SL_AR).GetData2(0, 117, 1, regimeId, 2))) 'tech bonus
                                            If techBonus > 100 Then
                                                techBonus = 100
                                            End If
                                            dirBonus += CInt(techBonus / 50)

                                            tempint15 = CInt(Val(game.Data.StringListObj(SL_SK).GetData3(6, 5, 5, regimeId, 7, mymissionid, 0)))

                                            templong17 = 0
                                            templong18 = 0

                                            ' The × 100 and / 100 cancel, so the points are BP ×
                                            ' (dirBonus + skill − 100), with the two bonuses added
                                            ' rather than multiplied: 50 BP with 110 and 120 give
                                            ' 6500 points, and neutral bonuses give BP × 100.
                                            templong6 = CInt(templong6 * 100 * (dirBonus + tempint8 - 100) / 100)
                                            If prospectBonus < 5 Then
                                                templong6 = templong6 * 2
                                            End If

                                            ' improved records the points before spending; the
                                            ' report shows this figure even when points run out of
                                            ' hexes.
                                            improved = templong6
                                            ' Each step re-sorts and works on the entry in the
                                            ' last slot (SL.Counter); the loop ends when points
                                            ' run out or that entry's remaining level is 0.
                                            While templong6 > 0 And SL.Counter > -1
                                                SL.ReverseSortHighSpeed(False)
                                                ' Every hex visit costs one point on top of the
                                                ' level it removes.
                                                templong6 -= 1
                                                If SL.Weight(SL.Counter) > 0 Then
                                                    hexX = SL.Data1(SL.Counter)
                                                    hexY = SL.Data2(SL.Counter)
                                                    tempint24 = game.Data.FindLibVar("MiningDiscovery", dataLib)
                                                    templong7 = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tempint24) 'Level of undiscovered Minerals

                                                    ' Points and level cancel each other: with 6499
                                                    ' points left, a 3000 level hex is emptied leaving
                                                    ' 3499, then a 5000 level hex drops to 1502 and the
                                                    ' points end.
                                                    If templong6 > templong7 Then
                                                        templong6 -= templong7
                                                        templong7 = 0
                                                    Else
                                                        templong7 -= templong6
                                                        templong6 = 0
                                                    End If
                                                    ' The weight tracks the remaining level, so an
                                                    ' emptied hex sorts by weight 0 from now on.
                                                    SL.Weight(SL.Counter) = templong7

                                                    templong17 += 1

                                                    tempint21 = game.Data.FindLibVar("Zones", dataLib)
                                                    tempint22 = game.Data.FindLibVar("MiningEase", dataLib)
                                                    tempint23 = game.Data.FindLibVar("MiningType", dataLib)


                                                    game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(tempint24, templong7)
                                                    ' A level below 1 means the hex's resources are
                                                    ' revealed; templong18 counts these discoveries for
                                                    ' the report.
                                                    If templong7 < 1 Then

                                                        resType = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tempint23)
                                                        templong18 += 1
                                                        tempid = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tempint21)

                                                        ' The zone id read from the hex selects the SL_MT
                                                        ' row whose column 7 names the location in the
                                                        ' message.
                                                        tempstr3 = game.Data.StringListObj(SL_MT).GetData(0, tempid, 7)
                                                        If mstr.Length > 0 Then mstr &= vbCrLf

                                                        discoveryTxt = ""
                                                        If resType = 1 Then
                                                            discoveryTxt = discoveryTxt & "Discovered fuel deposits in " & tempstr3 & " (" & hexX.ToString & "," & hexY.ToString & ")."
                                                        End If
                                                        If resType = 2 Then
                                                            discoveryTxt = discoveryTxt & "Discovered metal deposits in " & tempstr3 & " (" & hexX.ToString & "," & hexY.ToString & ")."
                                                        End If
                                                        If resType = 3 Then
                                                            discoveryTxt = discoveryTxt & "Discovered rare metal deposits in " & tempstr3 & " (" & hexX.ToString & "," & hexY.ToString & ")."
                                                        End If
                                                        If resType = 4 Then
                                                            discoveryTxt = discoveryTxt & "Discovered radioactives in " & tempstr3 & " (" & hexX.ToString & "," & hexY.ToString & ")."
                                                        End If
                                                        If resType = 5 Then
                                                            discoveryTxt = discoveryTxt & "Discovered water deposits in " & tempstr3 & " (" & hexX.ToString & "," & hexY.ToString & ")."
                                                        End If
                                                        ' mstr accumulates every discovery of this call, so
                                                        ' each later cinematic receives the text of all
                                                        ' earlier ones too.
                                                        mstr &= discoveryTxt
                                                        ' The new cinematic id is one past the highest
                                                        ' column 0 value of the cinematic list divided by
                                                        ' 10: a highest value of 50 gives 6.
                                                        cineList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                                                        cineId = game.Data.StringListObj(cineList).GetHighestValue(0, False)
                                                        cineId = CInt(cineId / 10)
                                                        If cineId < 0 Then cineId = 0
                                                        cineId += 1
                                                        If cineId < 1 Then cineId = 1
                                                        txt2 = discoveryTxt
                                                        Helper_AddCinematic(cineId, mstr, txt2, "", "shadow/complex1/120.jpg", 3, -1, Nothing, -1, -1, "", "")
                                                        If game.HandyFunctionsObj.useNewGfxVidcom("", -1) = True Then
                                                            ' Rows are keyed by cineId × 10 (60 for id 6) and
                                                            ' store the resource type and zone id in column 8; a
                                                            ' value of 0 or below adds no row.
                                                            cineRow = cineId * 10
                                                            cineVal = resType

                                                            If cineVal > 0 Then
                                                                game.Data.StringListObj(cineList).AddRowWithData(cineRow.ToString, "", "", "116", "", "", "", "", cineVal.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                            End If
                                                            cineVal = tempid

                                                            If cineVal > 0 Then
                                                                game.Data.StringListObj(cineList).AddRowWithData(cineRow.ToString, "", "", "101", "", "", "", "", cineVal.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                            End If

                                                        End If


                                                    End If
                                                Else
                                                    ' The entry in the last slot has no level left, so
                                                    ' the remaining points are dropped and the loop
                                                    ' stops.
                                                    templong6 = 0
                                                End If

                                            End While
                                            ' The figure reported as improvement is the total
                                            ' points before spending, not the amount actually
                                            ' used.
                                            txt1 = "With " & bpAssigned.ToString & " BP assigned to prospecting we managed to improve prospecting levels with " & improved.ToString & " points. " & templong18.ToString & " resource hexes have been discovered. " & mstr

                                            txt1 = txt1 & vbCrLf & "Director Relation Bonus was: " & (dirBonus - 100).ToString & "%. "
                                            If tempint9 > 0 Then txt1 = txt1 & vbCrLf & "Director " & debugtxt & " Skill Bonus was: " & (tempint8 - 100).ToString & "%. "
                                            txt1 = txt1 & vbCrLf
                                            ' techBonus here is the capped tech level itself,
                                            ' printed with a percent sign.
                                            txt1 = txt1 & " Tech Bonus was: " & techBonus.ToString & "%. "

                                            Helper_AddDetailedReport(DetailType.RegularTaskReport, mymissionid, txt1, -1, tempint)

                                        End If
                                    End If

                                End If
                            End If
                        Next

                    End If

                End If
            Next

        Next


        'Increase Availability of assets
        '-------------------------------
        For cnt2 = 0 To game.Data.StringListObj(SL_SD).Length
            ' Runs once per call after both passes, whatever tasks the organisation has: checks
            ' each SL_SD asset type for newly met availability conditions for this regime.
            tempid = CInt(Val(game.Data.StringListObj(SL_SD).Data(cnt2, 0))) 'id of asset type
            tempint = CInt(Val(game.Data.StringListObj(SL_SD).Data(cnt2, 2)))
            tempstr = game.Data.StringListObj(SL_SD).Data(cnt2, 1) 'String simple name of asset type
            tempint4 = CInt(Val(game.Data.StringListObj(SL_SD).Data(cnt2, 5)))
            debugtxt = game.Data.StringListObj(SL_SD).Data(cnt2, 6)

            ' Types with a column 6 logic string of at most one character are skipped.
            If debugtxt.Length > 1 Then 'Only run if there is a logic string for possible access

                tempint2 = CInt(Val(game.Data.StringListObj(SL_AF).GetData2(0, regimeId, 1, tempid, 2))) 'is this asset available to this regime ?
                ' Only types the regime has no SL_AF value of 1 or more for, and whose column 2 is
                ' at most 1, are re-evaluated.
                If tempint2 < 1 And tempint <= 1 Then 'No this regime hasn't got access yet so check again

                    tempint2 = CheckLogicStringStart(game.Data.StringListObj(SL_UD).ID, game.Data.StringListObj(SL_UQ).ID, debugtxt, 0, Nothing)
                    If tempint2 >= 1 Then

                        ' Storing 1 in SL_AF keeps this type from being re-evaluated on later
                        ' calls.
                        game.Data.StringListObj(SL_AF).SetData2(0, regimeId, 1, tempid, 2, 1, True)
                        ' Unlocks in round 1 are recorded silently; from round 2 a NewAssetType
                        ' report with the asset id is added.
                        If game.Data.Round > 1 Then

                            txt1 = ""
                            ' Column 5 picks the wording: 1 for types the regime constructs, 0 for
                            ' types the private economy constructs.
                            If tempint4 = 1 Then
                                If tempint = 0 Then
                                    txt1 = "We can now construct " & tempstr & "."
                                ElseIf tempint > 0 Then
                                    txt1 = "We can now construct " & tempstr & "."
                                End If
                            End If
                            If tempint4 = 0 Then

                                If tempint = 0 Then
                                    txt1 = "Private economy will now be able to construct " & tempstr & "."
                                ElseIf tempint > 0 Then
                                    txt1 = "Private economy will now be able to construct " & tempstr & "."
                                End If
                            End If

                            Helper_AddDetailedReportPlusData(DetailType.NewAssetType, -1, txt1, -1, tempid)
                        End If

                    End If
                End If
            End If
        Next

    End Sub


End Class
