' Builds at most one random political event per call for a player-run regime whose ideology scores
' have drifted far enough, and writes it as linked rows into the game's shared string-list tables.
' The method reads the regime's ideology scores and ritual rows, then turns each qualifying score
' into weighted candidates, one per zone. Two seeded weighted draws pick first a kind and then a
' zone, and a percentage roll that grows with the score decides whether the event fires. When it
' fires, the chosen kind fills the title, body text, up to three choices, their scripts, stances
' and amounts. These are appended under one fresh event id and three fresh choice ids, so every
' row written links back to the same event.
Imports System.Math
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib
Imports System.Drawing.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports irrklang
Imports Newtonsoft.Json
Imports System.Net.Http
Imports SharpDX.Mathematics
Imports SharpDX.DXGI
Imports SharpDX


Partial Public Class RepublicaClass


    ''' <summary>
    ''' Entry point per regime id. It returns without effect for an unknown, AI-run or sleeping
    ''' regime and in rounds below 5. Everything it adds goes into string lists under game.Data, so
    ''' a later call can add a second event with its own fresh ids.
    ''' </summary>
    Public Sub MakePoliticsDSD_Momentum_Imperfection(RegId As Integer)

        ' GetRegimeByID maps the id to an index into RegimeObj; a negative result means there is
        ' no such regime.
        Dim TRid = game.HandyFunctionsObj.GetRegimeByID(RegId)
        If TRid < 0 Then Exit Sub
        If game.Data.RegimeObj(TRid).AI = True Then Exit Sub
        If game.Data.RegimeObj(TRid).Sleep = True Then Exit Sub
        ' The first rounds never raise these events; only round 5 and later pass.
        If game.Data.Round < 5 Then Exit Sub

        Dim s_data As String = "SE_Data"
        Dim s_politics As String = "SE_Politics"

        ' Each CheckStringlistID and GetStringListByID pair resolves a list, given its group name
        ' and number, to an index into StringListObj. All later reads and the final inserts go
        ' through these indexes.
        Dim tId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 200, 0, 0))
        Dim tIdResponse As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 202, 0, 0))
        Dim tIdRegVirtus As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 143, 0, 0))
        Dim tIdRegIdeologies As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 210, 0, 0))
        Dim tIdChoiceSets As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 306, 0, 0))
        Dim tIdFocusZone As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_politics, 572, 0, 0))
        Dim tIdFiltersZone As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_politics, 573, 0, 0))
        Dim tIdFiltersSpecial As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 169, 0, 0))
        Dim tId_Special As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 168, 0, 0))
        Dim tId_OldSpecials As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 372, 0, 0))


        Dim tIdSE_ZONES As Integer
        tIdSE_ZONES = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 123, 0, 0))
        Dim tIdSE_REGZONES As Integer
        tIdSE_REGZONES = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 160, 0, 0))
        Dim tId_PopsData As Integer
        tId_PopsData = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 255, 0, 0))
        Dim tIdSE_HiddenFlags As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 197, 0, 0))
        Dim tIdZoneFlags As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 189, 0, 0))
        Dim tIdSE_SensorDirections As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 184, 0, 0))
        Dim tIdRegSensor As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 185, 0, 0))
        Dim tId_structure As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim tIdSE_Scripts As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim tId_Unitclasses As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        Dim tId_FleetComputers As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 198, 0, 0))
        Dim tId_RegRights As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 288, 0, 0))
        Dim tIdNos As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 292, 0, 0))
        Dim tIdRandomEvents As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 191, 0, 0))
        Dim tIdReports As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 260, 0, 0))
        Dim tIdReportLinks As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 359, 0, 0))
        Dim tId_Choices As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 261, 0, 0))
        Dim tId_ChoiceResults As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 262, 0, 0))
        Dim tId_ChoiceData As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 263, 0, 0))
        Dim tId_ChoiceResultData As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 264, 0, 0))
        Dim tId_Gfx As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 265, 0, 0))
        Dim tId_ChoiceResultGuided As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(s_data, 300, 0, 0))


        Dim tIdPantheonRegime As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 289, 0, 0))
        Dim tId_Rituals As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 388, 0, 0))
        Dim tId_expoints As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(s_data, 340, 0, 0))

        Dim x As Integer = 10
        Dim a, RowID, RowID1 As Integer
        Dim tStr, tStr1 As String
        Dim tInt, tInt1, tInt2, tData26, tData27 As Integer
        Dim tRes11 As String


        'first check the pantheon gods that the regime and its planets follow..


        Dim HasVirtus As Boolean
        Dim HasDoctrine As Boolean
        Dim HasTrad As Boolean

        ' FindRow2 returns -1 when no row matches, so the three flags below record whether a
        ' ritual row for RegId exists with 11, 28 or 29. The inequality and violency candidates
        ' need HasVirtus, and the technocracy candidate needs HasDoctrine.
        Dim tPant As Integer = game.Data.StringListObj(tId_Rituals).FindRow2(1, 11, 0, RegId)
        Dim tSect As Integer = game.Data.StringListObj(tId_Rituals).FindRow2(1, 28, 0, RegId)
        Dim tTrad As Integer = game.Data.StringListObj(tId_Rituals).FindRow2(1, 29, 0, RegId)


        If tPant > -1 Then HasVirtus = True
        If tSect > -1 Then HasDoctrine = True
        If tTrad > -1 Then HasTrad = True

        ''GET REGIME data

        Dim RulerStance As Integer
        Dim RuleVirtus As Integer
        Dim RuleVirtusTradition As Integer
        Dim RuleVirtusTradition2 As Integer
        Dim RuleTeoScore As Integer
        Dim RuleDeoScore As Integer
        Dim RuleMorScore As Integer
        Dim RuleWellScore As Integer
        Dim RuleAscScore As Integer


        ' Ideology values are read by key from the regime's rows and passed through Val, so a
        ' non-numeric value reads as 0.
        RulerStance = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "virtus", 2)))
        RuleVirtus = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "apparatchik", 2)))
        RuleVirtusTradition = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "feudalLevel", 2)))
        RuleVirtusTradition2 = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "compuLevel", 2)))
        RuleVirtusTradition = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "fanaticLevel", 2)))

        RuleTeoScore = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "oligarchyScore", 2)))
        RuleDeoScore = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "tyrannyScore", 2)))
        ' These three scores are floored at 0. They gate candidate kinds 1, 2 and 3 at 300, 300
        ' and 100 below.
        RuleMorScore = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "moralityScore", 2))))
        RuleWellScore = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "wellbeingScore", 2))))
        RuleAscScore = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "ascendencyScore", 2))))
        RuleMorScore = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "moralityScore", 2))))
        RuleWellScore = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "wellbeingScore", 2))))
        RuleAscScore = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "ascendencyScore", 2))))

        ' The inequality, technocracy and violency scores are not floored. Each gates its
        ' candidate kind at 30, and that score times 10 becomes the kind's draw score.
        Dim tInequality As Integer = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "inequalityScore", 2)))
        Dim tTechnocracy As Integer = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "technocracyScore", 2)))
        Dim tViolency As Integer = CInt(Val(game.Data.StringListObj(tIdRegIdeologies).GetData2(0, RegId, 1, "violencyScore", 2)))

        Dim PopID As Integer

        ' PopID comes from column 12 of the regime's row, and tJusID is the zone id found through
        ' it in SE_ZONES. The zone matching tJusID gets the larger weights, and it is the only
        ' zone added for kinds 4 and 5.
        PopID = CInt(Val(game.Data.StringListObj(tIdRegVirtus).GetData(0, RegId, 12)))
        Dim tJusID As Integer
        tJusID = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).GetData(6, PopID, 0)))

        ''1 DSD
        Dim ZoneId As Integer
        Dim popsRow As Integer
        Dim tZId As Integer
        Dim tVal As Integer
        Dim tPoss As Integer
        Dim tSearch As Integer

        ' rList holds one candidate per qualifying zone and kind. Id is the kind (1 morality, 2
        ' wellbeing, 3 ascendency, 4 inequality, 5 technocracy, 6 violency). Weight picks the
        ' zone, Data1 is always 1, Data2 is the score that weights the kind and sets the fire
        ' chance, and Data3 is the zone id.
        Dim rList As New SimpleList

        ' Kind 1 needs a morality score of at least 300 and adds every zone the regime holds.
        If RuleMorScore >= 300 Then
            tVal = 100

            ' Zone rows whose column 8 equals RegId belong to this regime; every other row is
            ' passed over.
            For popsRow = 0 To game.Data.StringListObj(tIdSE_ZONES).Length
                tZId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 8)))
                If tZId = RegId Then
                    ZoneId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 0)))

                    ' The unrest, pop and worker values are looked up by key in SE_REGZONES for
                    ' this zone id.
                    tInt1 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "unrest", 2)))
                    tInt2 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "danger", 2)))
                    tData26 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "pop", 2)))
                    tData27 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "worker", 2)))
                    tInt = CInt(Val(game.Data.StringListObj(tId_structure).GetData2(6, 10, 7, ZoneId, 0)))

                    ' The weight grows with head count and unrest: pop 40, worker 20 and unrest 10
                    ' give 60 * 15 / 100 = 9. A zone with no pop and no workers weighs 0.
                    tVal = CInt((tData26 + tData27) * ((tInt1 + 5) / 100))

                    ' The tJusID zone counts four times as much, so the zone in the example weighs
                    ' 36 there.
                    If tJusID = ZoneId Then
                        tVal = tVal * 4
                    End If

                    ' Data2 carries the raw score, so a morality score of 400 is stored as 400.
                    rList.Add(1, tVal, 1, RuleMorScore, ZoneId, 0, 0, False, False)


                End If
            Next
        End If

        ' Kind 2 uses the kind 1 weighting, gated by a wellbeing score of at least 300.
        If RuleWellScore >= 300 Then
            tVal = 100
            For popsRow = 0 To game.Data.StringListObj(tIdSE_ZONES).Length
                tZId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 8)))
                If tZId = RegId Then
                    ZoneId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 0)))

                    tInt1 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "unrest", 2)))
                    tInt2 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "danger", 2)))
                    tData26 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "pop", 2)))
                    tData27 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "worker", 2)))
                    tInt = CInt(Val(game.Data.StringListObj(tId_structure).GetData2(6, 10, 7, ZoneId, 0)))

                    tVal = CInt((tData26 + tData27) * ((tInt1 + 5) / 100))

                    If tJusID = ZoneId Then
                        tVal = tVal * 4
                    End If

                    rList.Add(2, tVal, 1, RuleWellScore, ZoneId, 0, 0, False, False)


                End If
            Next
        End If

        ' Kind 3 uses the same weighting but needs an ascendency score of only 100.
        If RuleAscScore >= 100 Then
            tVal = 100
            For popsRow = 0 To game.Data.StringListObj(tIdSE_ZONES).Length
                tZId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 8)))
                If tZId = RegId Then
                    ZoneId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 0)))

                    tInt1 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "unrest", 2)))
                    tInt2 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "danger", 2)))
                    tData26 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "pop", 2)))
                    tData27 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "worker", 2)))
                    tInt = CInt(Val(game.Data.StringListObj(tId_structure).GetData2(6, 10, 7, ZoneId, 0)))

                    tVal = CInt((tData26 + tData27) * ((tInt1 + 5) / 100))

                    If tJusID = ZoneId Then
                        tVal = tVal * 4
                    End If

                    rList.Add(3, tVal, 1, RuleAscScore, ZoneId, 0, 0, False, False)


                End If
            Next

        End If

        ' Kind 4 needs inequality of at least 30 and a HasVirtus row. Only the tJusID zone is
        ' added, always with weight 100.
        If tInequality >= 30 And HasVirtus = True Then
            tVal = 100
            For popsRow = 0 To game.Data.StringListObj(tIdSE_ZONES).Length
                tZId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 8)))
                If tZId = RegId Then
                    ZoneId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 0)))

                    tInt1 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "unrest", 2)))
                    tInt2 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "danger", 2)))
                    tData26 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "pop", 2)))
                    tData27 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "worker", 2)))
                    tInt = CInt(Val(game.Data.StringListObj(tId_structure).GetData2(6, 10, 7, ZoneId, 0)))


                    If tJusID = ZoneId Then
                        ' Data2 is the score times 10, so inequality 45 is stored as 450 and
                        ' weighs like a morality score of 450 in the kind draw.
                        rList.Add(4, tVal, 1, tInequality * 10, ZoneId, 0, 0, False, False)
                    End If


                End If
            Next

        End If


        ' Kind 5 mirrors kind 4 for technocracy of at least 30, but needs HasDoctrine instead.
        If tTechnocracy >= 30 And HasDoctrine = True Then
            tVal = 100
            For popsRow = 0 To game.Data.StringListObj(tIdSE_ZONES).Length
                tZId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 8)))
                If tZId = RegId Then
                    ZoneId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 0)))

                    tInt1 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "unrest", 2)))
                    tInt2 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "danger", 2)))
                    tData26 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "pop", 2)))
                    tData27 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "worker", 2)))
                    tInt = CInt(Val(game.Data.StringListObj(tId_structure).GetData2(6, 10, 7, ZoneId, 0)))


                    If tJusID = ZoneId Then
                        rList.Add(5, tVal, 1, tTechnocracy * 10, ZoneId, 0, 0, False, False)
                    End If


                End If
            Next
        End If


        ' Kind 6 needs violency of at least 30 and HasVirtus, and it adds only zones whose unrest
        ' is above 2.
        If tViolency >= 30 And HasVirtus = True Then
            tVal = 100

            For popsRow = 0 To game.Data.StringListObj(tIdSE_ZONES).Length
                tZId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 8)))
                If tZId = RegId Then
                    ZoneId = CInt(Val(game.Data.StringListObj(tIdSE_ZONES).Data(popsRow, 0)))

                    tInt1 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "unrest", 2)))
                    tInt2 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "danger", 2)))
                    tData26 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "pop", 2)))
                    tData27 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, ZoneId, 1, "worker", 2)))
                    tInt = CInt(Val(game.Data.StringListObj(tId_structure).GetData2(6, 10, 7, ZoneId, 0)))

                    If tInt1 > 2 Then
                        ' The weight formula is the one used for kinds 1 to 3, but here the tJusID
                        ' zone is only doubled.
                        tVal = CInt((tData26 + tData27) * ((tInt1 + 5) / 100))

                        If tJusID = ZoneId Then
                            tVal = tVal * 2
                        End If
                        rList.Add(6, tVal, 1, tViolency * 10, ZoneId, 0, 0, False, False)
                    End If


                End If
            Next
        End If

        ' tForceSpec is set to False here, so the kind draw below always runs and the forced pick
        ' after the zone draw is skipped.
        Dim tForceSpec As Boolean = False
        If tForceSpec = False Then
            Dim tNewWList As New SimpleList

            ' Stage one draws a kind. Each candidate with positive weight adds one entry with Id
            ' 1000*kind+Data1 (2001 for wellbeing) and weight Data2*10. A kind present in three
            ' zones therefore gets three entries, and three times the chance of the same score
            ' held in one zone.
            For a = 0 To rList.Counter
                If rList.Weight(a) > 0 Then
                    tNewWList.Add((1000 * (rList.Id(a))) + (rList.Data1(a)), rList.Data2(a) * 10, rList.Id(a), rList.Data1(a), 0, 0, 0, True, False)
                End If

            Next
            ' The seed is Round*Turn*(GameID/4200) converted by CInt, so the same game, round and
            ' turn always draw the same slot from the same list.
            tInt = tNewWList.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.Round * game.Data.Turn * (game.Data.GameID / 4200)))
            ' Any valid drawn slot narrows rList to the entries of the drawn kind.
            If tInt > -1 Then
                ' The loop walks from the end, so RemoveNr shifting later entries down never
                ' disturbs an index not yet visited.
                For a = rList.Counter To 0 Step -1
                    ' In the drawn slot, Data1 holds the kind and Data2 holds the tag 1, so this
                    ' test checks both halves of the 1000*kind+Data1 key.
                    If rList.Id(a) = tNewWList.Data1(tInt) And rList.Data1(a) = tNewWList.Data2(tInt) Then

                    Else
                        rList.RemoveNr(a)
                    End If
                Next

            End If

        End If

        Dim tRnd As Integer

        ' Stage two picks one zone among the remaining candidates by their zone weights, using its
        ' own seed Round*Turn*(GameID/600). Between zones of 36 and 9, the first is four times as
        ' likely. If stage one found no slot, rList still holds every kind at this point.
        tRnd = rList.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.Round * game.Data.Turn * (game.Data.GameID / 600)))

        If tForceSpec = True Then
            For a = 0 To rList.Counter
                If rList.Id(a) = game.Data.Round Then
                    tRnd = a
                End If
            Next
        End If

        ' With no candidates at all the method ends here, before any field is read from rList.
        If rList.Counter = -1 Then Exit Sub

        ' tPoss is the kind number that selects one of the event branches below. RowID is the
        ' chosen zone id, which kinds 2 and 4 read.
        tPoss = rList.Id(tRnd)
        tSearch = rList.Data1(tRnd)
        RowID = rList.Data3(tRnd)
        RowID1 = rList.Data4(tRnd)

        ' x is the percent chance that the event fires. It is 5 at a draw score of 300 and moves
        ' 15 points per 700. Example: score 400 gives 15*(40-30)/70 = 2.1, rounded to 2, plus 5 =
        ' 7. Inequality 100 (stored as 1000) gives 15*70/70+5 = 20. Ascendency 100 gives -4+5 = 1.
        x = CInt((15 * ((CInt(rList.Data2(tRnd) / 10)) - 30) / 70)) + 5
        If tForceSpec = True Then x = 100

        ' Next(1, 101) returns 1 to 100. A roll above x clears tPoss to 0, so no branch below
        ' matches and nothing is written.
        If DrawMod.RandyNumber.Next(1, 101) > x Then tPoss = 0
        tStr = ""
        tStr1 = ""
        tRes11 = ""
        Dim tRes As String = ""
        Dim tdat1 As String = ""
        Dim tdat2 As String = ""
        Dim tdat3 As String = ""
        Dim tData7 As Integer = 0
        Dim tData16 As Integer = 0
        Dim tData19 As Integer = 0
        Dim tData6 As Integer = 0
        Dim tData15 As Integer = 0
        Dim tData18 As Integer = 0

        Dim tRow10 As Integer
        Dim tRow11 As Integer
        Dim tRow12 As Integer

        ' tInt is reused to hold the new event id, one above the highest id in the random-events
        ' list. tRow10 to tRow12 are three consecutive choice ids above every existing one, taken
        ' before any choice row is added.
        tInt = game.Data.StringListObj(tIdRandomEvents).GetHighestValue(0, False) + 1
        tRow10 = game.Data.StringListObj(tId_Choices).GetHighestValue(0, False) + 1
        tRow11 = game.Data.StringListObj(tId_Choices).GetHighestValue(0, False) + 2
        tRow12 = game.Data.StringListObj(tId_Choices).GetHighestValue(0, False) + 3

        Dim tChoiceVal1 As Integer = 0
        Dim tChoiceVal2 As Integer = 0
        Dim tChoiceVal3 As Integer = 0
        Dim tdat7 As String = ""
        Dim tdat8 As String = ""
        Dim tdat9 As String = ""
        Dim tResult1 As String = ""
        Dim tResult2 As String = ""
        Dim tResult3 As String = ""
        Dim tdat4 As String = ""
        Dim tdat5 As String = ""
        Dim tdat6 As String = ""
        Dim tint9 As Integer = 0
        Dim tint10 As Integer = 0
        Dim tint11 As Integer = 0
        ' responseprima stays -1 unless an event branch runs, and the output block requires it to
        ' be above -1.
        Dim responseprima As Integer = -1
        Dim tScriptText As String = ""
        Dim tImage As String = ""
        Dim tLinkTitle As String = ""
        Dim tLinkText As String = ""
        Dim rImage As String = ""
        Dim tGuide1 As String = ""
        Dim tGuide2 As String = ""
        Dim tGuide3 As String = ""

        ' Kind 1 offers three choices: suppression by script, persuasion with a PP amount of 15
        ' via tData16, or letting unrest rise.
        If tPoss = 1 Then
            responseprima = 3

            tStr = "Peace movement protests in <ZONENAME>"

            tRnd = DrawMod.RandyNumber.Next(0, 100)

            ' The body text is chosen by the morality score band.
            If RuleMorScore > -5 Then
                tStr1 = "People have been upset with our <NATION> seeming to slowly turn away from high morality standards. Protests out in the streets are going to cause Unrest."
            Else
                If RuleMorScore >= -10 Then
                    tStr1 = "People have been upset with seriously reduced sense of morality in our <NATION>. Big protests out in the streets are going to cause Unrest."
                Else

                    tStr1 = "People have been upset with our <NATION>'s morality nosedive . Big protests out in the streets are going to cause Unrest."
                End If
            End If

            tRes = "What do we do?"

            ' Each choice gets a label (tdat1 to tdat3) and a stance key with amount (tdat4 to
            ' tdat6, tint9 to tint11) that later becomes a REGKEY adjustment. It also gets a guide
            ' line, a script (tdat7 to tdat9) and result text, all written under that choice's row
            ' id.
            tdat1 = "Surpress the protests"
            tdat4 = "fist"
            tint9 = 5
            tChoiceVal1 = 1
            tGuide1 = "Times are a changing, arent they?"
            ' Scripts are stored as text with REGKEY, ZONEKEY and ZONEID placeholders and are
            ' evaluated elsewhere. Calls such as min(100, ...) keep unrest at or below 100.
            tdat7 = "exe(346,42,81,ZONEID,100); REGKEY.morality=REGKEY.morality-dth(1,6);"
            tResult1 = "<LOCALTEMPTEXT>"

            tdat2 = "Try to convince them it is temporary"
            tdat5 = "mind"
            tint10 = 5
            tGuide2 = "It is temporary, isn't it?"
            tData16 = 15
            tdat8 = "REGKEY.morality=REGKEY.morality+5; ZONEKEY.unrest=ZONEKEY.unrest+dth(1,10); ZONEKEY.unrest=min(100,ZONEKEY.unrest);"
            tResult2 = "We used all our communications means ."

            tdat3 = "Nothing"
            tdat6 = "commerce"
            tint11 = 3
            tGuide3 = "Let them get it out of their system, sir"
            tdat9 = "ZONEKEY.unrest=ZONEKEY.unrest+dth(4,10); ZONEKEY.unrest=min(100,ZONEKEY.unrest);"
            tResult3 = "There was much Unrest, but eventually the protests died down."

            ' rImage, tLinkTitle and tLinkText feed the report-link row, and the link text repeats
            ' the event body.
            rImage = "virtusMorality.jpg"
            tLinkTitle = "Negative Morality Momentum"
            tLinkText = tStr1


        End If
        ' Kind 2: tInt1 is rolled from the chosen zone's pop plus workers divided by 5, so 60
        ' gives Helper_RollDice(5, 12). Through tData6 it becomes the credits amount of the first
        ' choice.
        If tPoss = 2 Then

            tData26 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, RowID, 1, "pop", 2)))
            tData27 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, RowID, 1, "worker", 2)))
            tInt2 = tData26 + tData27
            tInt2 = CInt(tInt2 / 5)
            tInt1 = game.EventRelatedObj.Helper_RollDice(5, tInt2)

            responseprima = 3

            tStr = "Living standards in <ZONENAME>"

            tRnd = DrawMod.RandyNumber.Next(0, 100)

            If RuleWellScore > -5 Then
                tStr1 = "People have been irritated by their reduced purchasing power. A recent protein price rise has triggered much unhappiness."
            Else
                If RuleWellScore >= -10 Then
                    tStr1 = "People have been upset about living standards decreasing recently. The Populace of <ZONENAME> is growing unhappy."
                Else

                    tStr1 = "People are shocked by recent price rises and noticable reductions in living standards. The Populace of <ZONENAME> is growing unhappy."
                End If
            End If

            tRes = "What do we do?"

            tdat1 = "Give exceptional tax rebate"
            tdat4 = "commerce"
            tint9 = 5
            tChoiceVal1 = 1
            tGuide1 = "That will help them buy what they need."
            tData6 = tInt1
            ' The first choice has an empty script; its effect is carried by the credits row
            ' written for tData6.
            tdat7 = ""
            tResult1 = "The Populace was impressed by your generosity."

            tdat2 = "Ration where neccessary"
            tdat5 = "government"
            tint10 = 5
            tGuide2 = "They'll have to make do with what is allocated."

            ' Rationing lowers pop and worker happiness by larger dice in lower bands, and max(0,
            ' ...) keeps both at or above 0.
            If RuleWellScore > -5 Then
                tdat8 = "ZONEKEY.popHapiness=ZONEKEY.popHapiness-dth(3,10); ZONEKEY.workerHapiness=ZONEKEY.workerHapiness-dth(2,10); ZONEKEY.popHapiness=max(0,ZONEKEY.popHapiness); ZONEKEY.workerHapiness=max(0,ZONEKEY.workerHapiness);"
            Else
                If RuleWellScore >= -10 Then
                    tdat8 = "ZONEKEY.popHapiness=ZONEKEY.popHapiness-dth(4,10); ZONEKEY.workerHapiness=ZONEKEY.workerHapiness-dth(3,10); ZONEKEY.popHapiness=max(0,ZONEKEY.popHapiness); ZONEKEY.workerHapiness=max(0,ZONEKEY.workerHapiness);"
                Else
                    tdat8 = "ZONEKEY.popHapiness=ZONEKEY.popHapiness-dth(5,10); ZONEKEY.workerHapiness=ZONEKEY.workerHapiness-dth(4,10); ZONEKEY.popHapiness=max(0,ZONEKEY.popHapiness); ZONEKEY.workerHapiness=max(0,ZONEKEY.workerHapiness);"
                End If
            End If

            ' tdat3, tdat6, tGuide3 and tResult3 stay empty for this kind, so no third-choice rows
            ' are written.
            tResult2 = "Nobody is starving due to this measure, but the Populace is not taking the reversal in 'wellbeing' very well."

            rImage = "virtusWellbeing.jpg"
            tLinkTitle = "Negative Wellbeing Momentum"
            tLinkText = tStr1


        End If

        ' Kind 3 offers two choices. tInt2 is the morale loss in percent, with a base of 10, 20 or
        ' 30 by band before the roll.
        If tPoss = 3 Then

            responseprima = 0

            tStr = "Troops are losing faith"

            tRnd = DrawMod.RandyNumber.Next(0, 100)
            tInt2 = 10
            If RuleAscScore > -5 Then
                tStr1 = "Soldiers are starting to have some doubts about our supriority, due to recent small setbacks."
                tInt2 = 10
            Else
                If RuleAscScore >= -10 Then
                    tStr1 = "Soldiers are starting to doubt our military chances and feel like we are entering a retrograde phase."
                    tInt2 = 20
                Else

                    tStr1 = "Soldiers are starting to doubt our chances of victory as they feel they are fighting a losing and retrograde war."
                    tInt2 = 30
                End If
            End If
            ' Next excludes its upper bound, so a base of 10 yields 5 to 11, which becomes 10 to
            ' 16 after the +5.
            tInt2 = DrawMod.RandyNumber.Next(CInt(tInt2 / 2), tInt2 + 2) + 5
            tRes = "What do we do?"

            tdat1 = "Tell them the tide will change soon!"
            tdat4 = "enforcement"
            tint9 = 5
            tChoiceVal1 = 1
            tGuide1 = "There are always up and downs! keep a stiff upper lip!"
            ' The same tInt2 goes into both the script and the result text, so the percent shown
            ' matches the percent applied.
            tdat7 = "exe(346,9,0,REGID," & tInt2.ToString & ");"
            tResult1 = "Sir, they dont really believe us. Our troops had their Morale reduced with -" & tInt2.ToString & "%."

            tdat2 = "Do utmost do convince them this is temporary"
            tdat5 = "heart"
            tint10 = 5
            tGuide2 = "It is temporary, isn't it?"
            tData16 = 20
            ' The second choice halves the loss with CInt, which rounds halves to even: 13 gives 6
            ' and 15 gives 8.
            tdat8 = "exe(346,9,0,REGID," & CInt(tInt2 / 2).ToString & ");"
            tResult2 = "Sir, the troops would like to believe us, but they still have some serious doubts left. Our troops had their Morale reduced with -" & CInt(tInt2 / 2).ToString & "%."

            rImage = "virtusAscendency.jpg"
            tLinkTitle = "Negative Ascendency Momentum"
            tLinkText = tStr1


        End If


        ' Kind 4: RowID is the tJusID zone, since that is the only zone added for this kind, and
        ' tInt1 is rolled as in kind 2.
        If tPoss = 4 Then

            tData26 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, RowID, 1, "pop", 2)))
            tData27 = CInt(Val(game.Data.StringListObj(tIdSE_REGZONES).GetData2(0, RowID, 1, "worker", 2)))
            tInt2 = tData26 + tData27
            tInt2 = CInt(tInt2 / 5)
            tInt1 = game.EventRelatedObj.Helper_RollDice(5, tInt2)


            responseprima = 3

            tStr = "Rich immigrants in <ZONENAME>"

            tRnd = CInt(DrawMod.RandyNumber.Next(CInt(tInequality / 2), tInequality) * tInt1 / 25)
            tStr1 = "The inequality levels in <ZONENAME> are growing famous. Rich immigrants from far and wide are finding ways to move to our Capital."


            tRes = "Do we welcome them with open arms?"

            tdat1 = "Yes"
            tdat4 = "commerce"
            tint9 = 15
            tChoiceVal1 = 1
            tGuide1 = "Their wealth will give a boost to our economy."
            tdat7 = "ZONEKEY.pop=ZONEKEY.pop+dth(2,4); ZONEKEY.popCredits=ZONEKEY.popCredits+" & tInt1.ToString & ";"
            tResult1 = "Welcoming them with open arms seems to have resulted in even more of them arriving."

            tdat2 = "No"
            tdat5 = "heart"
            tint10 = 15
            tGuide2 = "Of course we don't. This inequality is going to sap our solidarity."
            ' tInt1 is halved only after tdat7 has been built. The first choice therefore keeps
            ' the full credits and the second gets half, for example 40 and 20.
            tInt1 = CInt(tInt1 / 2)
            tdat8 = "ZONEKEY.pop=ZONEKEY.pop+dth(1,4); ZONEKEY.popCredits=ZONEKEY.popCredits+" & tInt1.ToString & ";"
            tResult2 = "You don't welcome the newcomers, but they still buy prime real estate in the center of our capital."

            rImage = "virtusInequality.jpg"
            tLinkTitle = "High Inequality"
            tLinkText = tStr1


        End If

        ' Kind 5: the first choice adds both stratagems plus a PP amount of 25 via tData7. The
        ' second choice adds one of the two, chosen by a coin roll.
        If tPoss = 5 Then

            responseprima = 0

            tStr = "Technocrats to the rescue"

            tRnd = CInt(DrawMod.RandyNumber.Next(Math.Min(CInt(tInequality / 2), tInequality), Math.Max(CInt(tInequality / 2), tInequality)) * tTrad / 25)
            tStr1 = "The huge resources available to our technocrats have been put to very good use. In parallel-research teams they have made some breakthroughs on the scientific front. "

            tRes = "What do we do?"

            tdat1 = "Do the utmost to maximalize this"
            tdat4 = "government"
            tint9 = 15
            tChoiceVal1 = 1
            tGuide1 = "Technological progress is priceless."
            tData7 = 25
            tdat7 = "exe(346,33,2305,REGID); exe(346,33,1003,REGID);"
            tResult1 = "Much progress is made thanks to our able technocrats. 2 Stratagems have been added to our deck: 'Decode GR' and 'Breakthrough Now!'"

            tdat2 = "Applaud, but nothing else"
            tdat5 = "enforcement"
            tint10 = 15
            tGuide2 = "Great news! Now hand it over!"


            ' Next(0, 100) < 50 holds for 50 of the 100 possible values.
            If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                tdat8 = "exe(346,33,2305,REGID);"
                tResult2 = "Much progress is made thanks to our able technocrats. 1 Stratagem has been added to our deck: 'Decode GR'"
            Else
                tdat8 = " exe(346,33,1003,REGID);"
                tResult2 = "Much progress is made thanks to our able technocrats. 1 Stratagem has been added to our deck: 'Breakthrough Now!'"
            End If

            rImage = "virtusTechnocracy.jpg"
            tLinkTitle = "High Technocracy"
            tLinkText = tStr1


        End If

        ' Kind 6: the first choice runs a script and lowers unrest by dice, floored at 0. The
        ' second lowers unrest by the violency score taken as a percent.
        If tPoss = 6 Then

            responseprima = 3

            tStr = "Capitalize on high Violency"

            tRnd = CInt(DrawMod.RandyNumber.Next(Math.Min(CInt(tInequality / 2), tInequality), Math.Max(CInt(tInequality / 2), tInequality)) * tTrad / 25)
            tStr1 = "The Unrest in <ZONENAME> is open to severe reduction by capitalizing on our reputation for Violency. Note that if we sent in the troops we don't expect many causalties on either side. Our reputation will do our job for us. Mostly..."


            tRes = "What do we do?"

            tdat1 = "Send in the troops!"
            tdat4 = "fist"
            tint9 = 15
            tChoiceVal1 = 1
            tGuide1 = "Violence is most instructive when we do show, not tell."
            tdat7 = "exe(346,42,82,ZONEID,100); REGKEY.morality=REGKEY.morality-dth(1,6); ZONEKEY.unrest=ZONEKEY.unrest-dth(1,3); ZONEKEY.unrest=max(0,ZONEKEY.unrest);"
            tResult1 = "<LOCALTEMPTEXT>"

            tdat2 = "Just threaten some violence"
            tdat5 = "enforcement"
            tint10 = 15
            tGuide2 = "No need to actually harm our Populace, sir."
            tTrad = CInt(tTrad / 2)
            ' tViolency is written into the script as a number. With violency 40 and unrest 50 the
            ' script works out 50 - 50*40/100 = 30.
            tdat8 = "ZONEKEY.unrest=ZONEKEY.unrest-(ZONEKEY.unrest*" & tViolency.ToString & "/100);"
            tResult2 = "Our soldiers and security troops marched through the neighbourhoods with high Unrest and the crowds mostly evaporated. Problem is not completely solved though, sir. "

            rImage = "virtusViolency.jpg"
            tLinkTitle = "High Violency"
            tLinkText = tStr1


        End If

        Dim tChance As Integer

        ' Only a branch that ran sets both responseprima and a nonzero tPoss. The kinds here use
        ' response types 0 and 3, which give tChance 40 and 60.
        If responseprima > -1 And tPoss > 0 Then
            If responseprima = 1 Then tChance = 50
            If responseprima = 0 Then tChance = 40
            If responseprima = 2 Then tChance = 40
            If responseprima = 3 Then tChance = 60
            If responseprima = 4 Then tChance = 40

            ' The random-event row is keyed by the new event id tInt and carries the title,
            ' response type, chance and question tRes. The reports row holds the body text under
            ' the same id.
            game.Data.StringListObj(tIdRandomEvents).AddRowWithData(tInt.ToString, "1", tStr, responseprima.ToString, "0", "0", tScriptText, "", "", "DSD", "501", "1", tChance.ToString, "", tRes, "1", "299", "299", "4", "", "1", tImage, "0", "", "", "", "", "", "")

            game.Data.StringListObj(tIdReports).AddRowWithData(tInt.ToString, "1", "", "1", tStr1, tRes11, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            ' The report link shows rImage from the shadow/complex1/ folder. Response type 4
            ' writes 17 in its eighth field; every other type writes 3.
            If responseprima = 4 Then
                game.Data.StringListObj(tIdReportLinks).AddRowWithData(tInt.ToString, "", "", tLinkTitle, tLinkText, "", "shadow/complex1/" & rImage, "17", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            Else
                If responseprima = 3 Then
                    game.Data.StringListObj(tIdReportLinks).AddRowWithData(tInt.ToString, "", "", tLinkTitle, tLinkText, "", "shadow/complex1/" & rImage, "3", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                Else

                    game.Data.StringListObj(tIdReportLinks).AddRowWithData(tInt.ToString, "", "", tLinkTitle, tLinkText, "", "shadow/complex1/" & rImage, "3", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If

            ' Choice rows link each new choice id to the event id. The first two are always
            ' written; the third only when tdat3 is set, as in kind 1.
            game.Data.StringListObj(tId_Choices).AddRowWithData(tRow10.ToString, tInt.ToString, "", tdat1, tChoiceVal1.ToString)
            game.Data.StringListObj(tId_Choices).AddRowWithData(tRow11.ToString, tInt.ToString, "", tdat2, tChoiceVal2.ToString)

            If tdat3.Length > 1 Then
                game.Data.StringListObj(tId_Choices).AddRowWithData(tRow12.ToString, tInt.ToString, "", tdat3, tChoiceVal3.ToString)

            End If
            ' A stance row (key, 1, amount) is written for a choice only when its key is longer
            ' than one character.
            If tdat4.Length > 1 Then
                game.Data.StringListObj(tId_ChoiceData).AddRowWithData(tRow10.ToString, tdat4, "1", tint9.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If
            If tdat5.Length > 1 Then
                game.Data.StringListObj(tId_ChoiceData).AddRowWithData(tRow11.ToString, tdat5, "1", tint10.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If
            If tdat6.Length > 1 Then
                game.Data.StringListObj(tId_ChoiceData).AddRowWithData(tRow12.ToString, tdat6, "1", tint11.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If

            Dim tTestINT As Integer
            Dim tTest1 As String
            Dim tTest14 As String
            ' Each stance also becomes a REGKEY script row. A positive amount adds inv(value,
            ' amount), a negative one removes that percent of the value, and zero writes nothing.
            ' For example, fist with 5 gives REGKEY.fist = REGKEY.fist + inv(REGKEY.fist,5).
            If tdat4.Length > 0 Then
                tTestINT = tint9
                tTest1 = tdat4
                tTest14 = ""
                If tTestINT > 0 Then tTest14 = "REGKEY." & tTest1 & " = REGKEY." & tTest1 & " + inv(" & "REGKEY." & tTest1 & "," & Math.Abs(tTestINT).ToString & ")"
                If tTestINT < 0 Then tTest14 = "REGKEY." & tTest1 & " = REGKEY." & tTest1 & "  - (" & "REGKEY." & tTest1 & " * " & Math.Abs(tTestINT).ToString & "/100)"
                If tTest14.Length > 0 Then game.Data.StringListObj(tId_ChoiceResultData).AddRowWithData(tRow10.ToString, "", "", tTest14, "")

            End If

            If tdat5.Length > 0 Then
                tTestINT = tint10
                tTest1 = tdat5
                tTest14 = ""
                If tTestINT > 0 Then tTest14 = "REGKEY." & tTest1 & " = REGKEY." & tTest1 & " + inv(" & "REGKEY." & tTest1 & "," & Math.Abs(tTestINT).ToString & ")"
                If tTestINT < 0 Then tTest14 = "REGKEY." & tTest1 & " = REGKEY." & tTest1 & "  - (" & "REGKEY." & tTest1 & " * " & Math.Abs(tTestINT).ToString & "/100)"
                If tTest14.Length > 0 Then game.Data.StringListObj(tId_ChoiceResultData).AddRowWithData(tRow11.ToString, "", "", tTest14, "")

            End If

            If tdat6.Length > 0 Then
                tTestINT = tint11
                tTest1 = tdat6
                tTest14 = ""
                If tTestINT > 0 Then tTest14 = "REGKEY." & tTest1 & " = REGKEY." & tTest1 & " + inv(" & "REGKEY." & tTest1 & "," & Math.Abs(tTestINT).ToString & ")"
                If tTestINT < 0 Then tTest14 = "REGKEY." & tTest1 & " = REGKEY." & tTest1 & "  - (" & "REGKEY." & tTest1 & " * " & Math.Abs(tTestINT).ToString & "/100)"
                If tTest14.Length > 0 Then game.Data.StringListObj(tId_ChoiceResultData).AddRowWithData(tRow12.ToString, "", "", tTest14, "")

            End If

            ' Result rows pair a choice's script with its text. The first is always written, even
            ' with an empty script as in kind 2; the others only when result text exists.
            game.Data.StringListObj(tId_ChoiceResultData).AddRowWithData(tRow10.ToString, "0", "", tdat7, tResult1)

            If tResult2.Length > 1 Then
                game.Data.StringListObj(tId_ChoiceResultData).AddRowWithData(tRow11.ToString, "0", "", tdat8, tResult2)

            End If
            If tResult3.Length > 1 Then
                game.Data.StringListObj(tId_ChoiceResultData).AddRowWithData(tRow12.ToString, "0", "", tdat9, tResult3)

            End If
            ' Guide lines go to the gfx list under each choice's id, only for choices that have
            ' one.
            If tGuide1.Length > 1 Then
                game.Data.StringListObj(tId_Gfx).AddRowWithData(tRow10.ToString, "0", "1", tGuide1, "0")

            End If
            If tGuide2.Length > 1 Then
                game.Data.StringListObj(tId_Gfx).AddRowWithData(tRow11.ToString, "0", "1", tGuide2, "0")

            End If
            If tGuide3.Length > 1 Then
                game.Data.StringListObj(tId_Gfx).AddRowWithData(tRow12.ToString, "0", "1", tGuide3, "0")

            End If

            ' PP and credits amounts go to the choice-results list keyed by choice id, and only
            ' when positive. Of these six amounts, only tData7, tData16 and tData6 are given
            ' values in this method.
            If tData7 > 0 Then
                game.Data.StringListObj(tId_ChoiceResults).AddRowWithData(tRow10.ToString, "1", "PP", tData7.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If
            If tData16 > 0 Then
                game.Data.StringListObj(tId_ChoiceResults).AddRowWithData(tRow11.ToString, "1", "PP", tData16.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If
            If tData19 > 0 Then
                game.Data.StringListObj(tId_ChoiceResults).AddRowWithData(tRow12.ToString, "1", "PP", tData19.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If
            If tData6 > 0 Then
                game.Data.StringListObj(tId_ChoiceResults).AddRowWithData(tRow10.ToString, "1", "credits", tData6.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If
            If tData15 > 0 Then
                game.Data.StringListObj(tId_ChoiceResults).AddRowWithData(tRow11.ToString, "1", "credits", tData15.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If
            If tData18 > 0 Then
                game.Data.StringListObj(tId_ChoiceResults).AddRowWithData(tRow12.ToString, "1", "credits", tData18.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            End If
        End If
    End Sub

End Class
