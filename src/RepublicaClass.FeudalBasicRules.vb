' Applies one regime's per-turn feudal rules to shared string-list tables: leader rows, factions,
' fief data, leader feats and the faction history list. With a feudal level below 1 it strips
' dynasty claims from the regime's fiefs and, on non-AI calls, lets leaders drift out of active
' factions and disbands factions that are too small. With the monarch ruler feat it may grant one
' fief to a faction and, on non-AI calls, reshapes leader feats and faction membership. The steps
' run in a fixed order, and later steps read rows the earlier ones changed, such as cleared
' memberships and removed Aristocrat feats.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic

Partial Public Class RepublicaClass

    ''' <summary>
    ''' regId selects the regime whose rows are processed. Passing useAI as True skips the
    ''' leader-driven steps (leaving, adaptation and disbanding). It keeps only the fief removal and
    ''' the fief grant, which depend on feudalLevel and the monarch flag alone.
    ''' </summary>
    Public Sub Feudal_BasicRules(ByVal regId As Integer, Optional ByVal useAI As Boolean = False)
        Dim zoneId As Integer
        Dim dynastyFactionId As Integer
        Dim checkFacActive As Integer
        Dim checkFacRegId As Integer
        Dim checkFac_LeaderId As Integer
        Dim checkLeaderId As Integer
        Dim checkIsFactionId As Integer
        Dim Temp As Integer
        Dim Temp2 As Integer
        Dim Temp4 As Integer
        Dim leaderTableId1 As Integer
        Dim foundRow As Integer
        Dim foundString As String
        Dim checkIsLeader As Integer
        Dim checkRow As Integer
        Dim counter As Integer
        Dim checkFac_Name As String
        Dim listId1 As SimpleList
        Dim checkRegName As String
        Dim checkText As String
        Dim searchId As Integer
        Dim checkRegId As Integer
        Dim finalChanceToLeave As Integer
        Dim profile_Dynastic As Integer
        Dim foundVal As Integer
        Dim foundVal2 As Integer
        Dim reportText As String
        Dim zoneName As String
        Dim cinTempTableId As Integer
        Dim cinIdNumber As Integer
        Dim indexDiploThisLeader As Integer
        Dim indexTyrant As Integer
        Dim indexRuthlessness As Integer
        Dim dumLeaderOligarch As Boolean
        Dim countOfCharismaticInFaction As Integer
        Dim foundRowValue As Integer
        Dim foundRowValue2 As Integer
        Dim regAristocratRow As Integer
        Dim checkProfile_Meritocracy As Integer
        Dim isAdjourned As Boolean
        Dim checkHistFactionId As Integer
        Dim checkFac_Turn As Integer
        Dim checkValue As Integer
        Dim proFlag As Boolean

        Dim sld_Name As String = "SE_Data"
        Dim sld_Pol As String = "SE_Politics"

        Const sld_Politics_DiploRelationsTableId As Integer = 572
        Const sld_Politics_DiploRelsExtTableId As Integer = 573
        Const sld_Data_FactionsHistTableId As Integer = 143
        Const sld_Data_FactionsTableId As Integer = 169

        ' Each table id here comes from the same two-step lookup: CheckStringlistID takes a
        ' library name and a numeric key, and GetStringListByID turns the result into the index
        ' that later code passes to game.Data.StringListObj.
        Dim factionTableID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sld_Name, 200, 0, 0))
        Dim factionTableId2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sld_Name, 202, 0, 0))
        Dim factionHistTableId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sld_Name, sld_Data_FactionsHistTableId, 0, 0))
        Dim treatyTypeId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sld_Name, 210, 0, 0))
        Dim regTableId2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sld_Name, 306, 0, 0))
        Dim DiploRelationsTableId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sld_Pol, sld_Politics_DiploRelationsTableId, 0, 0))
        Dim DiploRelExtTableID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sld_Pol, sld_Politics_DiploRelsExtTableId, 0, 0))
        Dim FactionsTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, sld_Data_FactionsTableId, 0, 0))
        Dim ZonesTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 123, 0, 0))
        Dim FeudalFiefTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 160, 0, 0))
        Dim SubUnitsAllegianceTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 168, 0, 0))
        Dim regimesTempTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 372, 0, 0))
        Dim UnitsTableId2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 255, 0, 0))
        Dim FaLHTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 398, 0, 0))
        Dim FeatsTableId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 197, 0, 0))
        Dim RegimesMainTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 189, 0, 0))
        Dim RegimesTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 184, 0, 0))
        Dim EventLogTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 185, 0, 0))
        leaderTableId1 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim LeaderFeatsTable As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim lTempTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        Dim DiploRelTableId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 593, 0, 0))
        Dim rulerFeatsTableId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 388, 0, 0))

        checkValue = 10
        ' FindRow2 takes column-value pairs, so this looks for a ruler-feat row with 11 in column
        ' 1 and regId in column 0. A result of -1 means no such row, and the flags below then stay
        ' False. foundRulerMonarch gates the fief grant and the feudal code adaptation further
        ' down.
        Dim RulerFoundName As Integer = Val(game.Data.StringListObj(rulerFeatsTableId).FindRow2(1, 11, 0, regId))
        Dim foundRuler As Boolean
        Dim RulerFoundMonarch As Integer = Val(game.Data.StringListObj(rulerFeatsTableId).FindRow2(1, 28, 0, regId))
        Dim foundRulerMonarch As Boolean
        Dim RulerFoundOligarch As Integer = Val(game.Data.StringListObj(rulerFeatsTableId).FindRow2(1, 29, 0, regId))
        Dim foundRulerOligarch As Boolean
        If RulerFoundName > -1 Then foundRuler = True
        If RulerFoundMonarch > -1 Then foundRulerMonarch = True
        If RulerFoundOligarch > -1 Then foundRulerOligarch = True

        'check feudal level
        Dim feudalLevel As Integer = Val(game.Data.StringListObj(treatyTypeId).GetData2(0, regId, 1, "feudalLevel", 2))

        Dim virtus As Integer = Val(game.Data.StringListObj(treatyTypeId).GetData2(0, regId, 1, "virtus", 2))
        Dim feudalNotAllowed_Oligarchy As Integer = Val(game.Data.StringListObj(treatyTypeId).GetData2(0, regId, 1, "oligarchyScore", 2))

        Dim isLeaderLeader As Integer
        Dim isFeatLeader As Integer

        Dim StatusText As String
        Dim maxSizeScore As Integer

        Dim TotalZoneCount As Integer
        ' TotalZoneCount counts leader rows, not zones. A row counts when column 5 equals regId,
        ' column 6 is positive and not 12, and column 26 differs from regId. The disband step uses
        ' this total to set the minimum membership of a dynasty.
        TotalZoneCount = 0

        checkLeaderId = 0
        For checkIsLeader = 0 To game.Data.StringListObj(leaderTableId1).Length
            isLeaderLeader = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 5))
            isFeatLeader = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 6))
            searchId = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 26))
            If isLeaderLeader = regId And isFeatLeader <> 12 And searchId <> regId And isFeatLeader > 0 Then TotalZoneCount = TotalZoneCount + 1
        Next

        proFlag = False

        If game.Data.Turn = 2 Then RulerFoundName = RulerFoundName
        'if no feudal level
        If feudalLevel < 1 And useAI = False Then

            ' Only runs on non-AI calls when the regime has no feudal level. Each leader of this
            ' regime whose column 6 lies in 1..10 and whose faction row has a positive column 16
            ' gets one random chance to leave that faction.
            For checkIsLeader = 0 To game.Data.StringListObj(leaderTableId1).Length
                checkLeaderId = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 0))
                isLeaderLeader = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 5))
                isFeatLeader = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 6))
                If isLeaderLeader = regId And (isFeatLeader > 0 And isFeatLeader <= 10) Then
                    checkIsFactionId = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 13))
                    Temp2 = Val(game.Data.StringListObj(factionTableID).GetData(0, checkIsFactionId, 16))
                    Temp = Val(game.Data.StringListObj(factionTableID).GetData(0, checkIsFactionId, 5))
                    ' Temp2 is the faction's column 16 and Temp its column 5. Only a positive
                    ' column 16 puts the leader at risk, while Temp later scales the chance down.
                    If Temp2 > 0 Then
                        checkRegId = Val(game.Data.StringListObj(factionTableID).GetData(0, checkIsFactionId, 6))
                        checkRegName = game.Data.StringListObj(factionTableID).GetData(0, checkIsFactionId, 4)
                        ' finalChanceToLeave is in hundredths of a percent and is compared against
                        ' a roll in 0..9999, so the base of 100 is 1%. A column 82 profile below
                        ' 66 multiplies it.
                        finalChanceToLeave = 100
                        profile_Dynastic = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 82))
                        ' Example: profile_Dynastic 20 gives 100*9=900, then 900 + CInt(900*46/3)
                        ' = 900+13800 = 14700. Profile 50 gives 300 + CInt(300*16/3) = 1900. A
                        ' profile of 66 or more keeps 100.
                        If profile_Dynastic < 33 Then
                            finalChanceToLeave = finalChanceToLeave * 9
                            finalChanceToLeave = finalChanceToLeave + CInt(finalChanceToLeave * ((66 - profile_Dynastic) / 3))
                        ElseIf profile_Dynastic < 66 Then
                            finalChanceToLeave = finalChanceToLeave * 3
                            finalChanceToLeave = finalChanceToLeave + CInt(finalChanceToLeave * ((66 - profile_Dynastic) / 3))
                        End If

                        If checkRegId > 0 Then
                            ' foundVal2 is a net relation: columns 2 and 3 of the row keyed by the
                            ' faction's column 6 id and this leader, minus column 2 of the reverse
                            ' row. Only a positive net lowers the chance below.
                            foundVal2 = CInt(Val(game.Data.StringListObj(DiploRelTableId).GetData2(0, checkRegId, 1, checkLeaderId, 2)))
                            foundVal2 = foundVal2 + CInt(Val(game.Data.StringListObj(DiploRelTableId).GetData2(0, checkRegId, 1, checkLeaderId, 3)))

                            'other way around
                            foundVal2 = foundVal2 - CInt(Val(game.Data.StringListObj(DiploRelTableId).GetData2(0, checkLeaderId, 1, checkRegId, 2)))

                            ' The thresholds are tested from the top, so only the first match
                            ' applies. Above 9000 removes the chance, above 5000 divides it by 30,
                            ' and so on down to halving above 500; a net of 500 or less leaves it
                            ' unchanged. With Option Strict Off each Double quotient is rounded
                            ' back into the Integer, so 1900/30 becomes 63.
                            If foundVal2 > 0 Then
                                If foundVal2 > 9000 Then
                                    finalChanceToLeave = 0
                                ElseIf foundVal2 > 5000 Then
                                    finalChanceToLeave = finalChanceToLeave / 30
                                ElseIf foundVal2 > 2000 Then
                                    finalChanceToLeave = finalChanceToLeave / 10
                                ElseIf foundVal2 > 1000 Then
                                    finalChanceToLeave = finalChanceToLeave / 5
                                ElseIf foundVal2 > 500 Then
                                    finalChanceToLeave = finalChanceToLeave / 2
                                End If
                            End If
                        End If

                        ' Temp acts as a percentage of protection: 50 halves the chance and 100
                        ' zeroes it. A value above 100 makes the chance negative, so the roll
                        ' below can never succeed.
                        finalChanceToLeave = finalChanceToLeave * ((100 - Temp) / 100)

                        'max 33%
                        If finalChanceToLeave > 3300 Then finalChanceToLeave = 3300

                        'if leader is leader, no chance to leave
                        If checkLeaderId = checkRegId Then finalChanceToLeave = 0

                        ' Before this roll the chance is capped at 3300, a third, and set to 0
                        ' when the leader is the id in the faction's column 6. Continuing the
                        ' example, 1900 with a net relation of 2500 becomes 190, then 95 with Temp
                        ' 50, so the leader leaves on a roll below 95, about 0.95%.
                        If DrawMod.RandyNumber.Next(0, 10000) < finalChanceToLeave Then
                            ' Writing "0" to column 13 is how this method clears membership, and
                            ' later steps in the same call then treat the leader as factionless.
                            ' The Aristocrat feat row is removed with it, because the adaptation
                            ' step ties that feat to an active faction.
                            Me.game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 13) = "0"
                            game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Left " & checkRegName & " because its Dynastic nature is considered obsolete.")

                            'remove aristocrat feat for that leader
                            foundVal = Val(game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, checkLeaderId, 1, 100938))
                            If foundVal > -1 Then Me.game.Data.StringListObj(LeaderFeatsTable).RemoveRow(foundVal)

                            'add report
                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, checkIsFactionId, game.EventRelatedObj.GetLeaderName(checkLeaderId, True) & " has left because the Leader considered the Dynastic nature of the Faction obsolete.", -1)
                        End If
                    End If
                End If
            Next
        End If

        'remove dynasties for all fiefs for this state
        If feudalLevel < 1 Then

            ' Runs for AI and non-AI calls alike. Every zone whose column 8 equals regId has its
            ' fief 'dynasty' value reset to 0. counter records only the zones that had a positive
            ' value, so zones without a dynasty are not counted.
            counter = 0
            For checkRow = 0 To game.Data.StringListObj(ZonesTableId).Length
                If CInt(Val(game.Data.StringListObj(ZonesTableId).Data(checkRow, 8))) = regId Then
                    zoneId = Val(game.Data.StringListObj(ZonesTableId).Data(checkRow, 0))
                    foundVal = Val(game.Data.StringListObj(FeudalFiefTableId).GetData2(0, zoneId, 1, "dynasty", 2))
                    If foundVal > 0 Then
                        counter = counter + 1
                        game.Data.StringListObj(FeudalFiefTableId).SetData2(0, zoneId, 1, "dynasty", 2, 0, False)
                    End If
                End If
            Next

            ' One cinematic and one regime report summarise all cleared fiefs, and nothing is
            ' reported when counter is 0.
            If counter > 0 Then
                reportText = "With the Feudal Code now defunct: " & counter.ToString & " Fiefs have been lost to the Dynasties."

                'add cinematic
                cinTempTableId = game.HandyFunctionsObj.GetStringListByID(Me.game.Data.RuleVar(971))
                ' The new cinematic id comes from the highest value in column 0 of the cinematic
                ' list. It is divided by 10, converted back to Integer with banker's rounding,
                ' clamped to 0 and incremented, with a floor of 1. Example: a highest value of 47
                ' gives 4.7, rounded to 5, so the id is 6; 45 gives 4.5, rounded to 4, so the id
                ' is 5.
                cinIdNumber = game.Data.StringListObj(cinTempTableId).GetHighestValue(0, False)
                cinIdNumber = cinIdNumber / 10
                If cinIdNumber < 0 Then cinIdNumber = 0
                cinIdNumber = cinIdNumber + 1
                If cinIdNumber < 1 Then cinIdNumber = 1

                'add to list
                game.EventRelatedObj.Helper_AddCinematic(cinIdNumber, "Feudal Code Defunct", reportText, "", "shadow/complex1/feudal1.jpg", 3, -1, Nothing, -1, -1, "", "")

                'report text
                game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, reportText, -1)

            End If
        End If

        FeudalFiefTableId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 160, 0, 0))
        ZonesTableId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sld_Name, 123, 0, 0))

        'grant dynastic status to most important provinces of state
        If feudalLevel >= 1 And foundRulerMonarch = True Then

            ' Also runs on AI calls. CheckBestFactionsOrZonesForFeudal returns a SimpleList in
            ' which Id holds a zone id and Data2 a faction id, and entries without a positive
            ' faction id are skipped.
            listId1 = CheckBestFactionsOrZonesForFeudal(regId, feudalLevel, False, True, False, False, True)
            For checkIsLeader = 0 To listId1.Counter
                If listId1.Data2(checkIsLeader) > 0 Then
                    foundString = game.Data.StringListObj(factionTableID).GetData(0, listId1.Data2(checkIsLeader), 4)

                    ' The faction id becomes the zone's 'dynasty' value, the same field the
                    ' removal step resets to 0. Helper_ZoneBecomeFief is then applied to the zone.
                    game.Data.StringListObj(FeudalFiefTableId).SetData2(0, listId1.Id(checkIsLeader), 1, "dynasty", 2, listId1.Data2(checkIsLeader), True)
                    Helper_ZoneBecomeFief(listId1.Id(checkIsLeader))

                    'add report
                    zoneName = game.Data.StringListObj(ZonesTableId).GetData(0, listId1.Id(checkIsLeader), 7)
                    reportText = "In accordance with the Feudal Code the " & foundString & " has acquired the fief '" & zoneName & "'"

                    'add cinematic
                    cinTempTableId = game.HandyFunctionsObj.GetStringListByID(Me.game.Data.RuleVar(971))
                    cinIdNumber = game.Data.StringListObj(cinTempTableId).GetHighestValue(0, False)
                    cinIdNumber = cinIdNumber / 10
                    If cinIdNumber < 0 Then cinIdNumber = 0
                    cinIdNumber = cinIdNumber + 1
                    If cinIdNumber < 1 Then cinIdNumber = 1

                    'add to list
                    game.EventRelatedObj.Helper_AddCinematic(cinIdNumber, "Feudal Code", reportText, "", "shadow/complex1/feudal" & feudalLevel.ToString & ".jpg", 3, -1, Nothing, -1, -1, "", "")

                    'report text
                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, reportText, -1)

                    ' Exit For limits the grant to the first entry with a positive faction id, so
                    ' each call gives away at most one fief.
                    Exit For
                End If
            Next
        End If

        'adaption of feudal code
        If foundRulerMonarch = True And useAI = False Then

            ' Runs on non-AI calls with the monarch ruler feat, whatever feudalLevel is. Each
            ' leader of this regime with column 6 in 1..10 passes a chain of steps: losing one
            ' disfavoured feat, gaining or losing Aristocrat, being expelled, or a meritocracy
            ' rise.
            For checkIsLeader = 0 To game.Data.StringListObj(leaderTableId1).Length
                checkLeaderId = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 0))
                isLeaderLeader = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 5))
                isFeatLeader = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 6))
                If isLeaderLeader = regId And (isFeatLeader > 0 And isFeatLeader <= 10) Then
                    checkIsFactionId = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 13))
                    ' These row indices are read before any removal for this leader. Each is used
                    ' only while no row has yet been removed for the leader, which
                    ' dumLeaderOligarch tracks.
                    indexDiploThisLeader = Val(game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, checkLeaderId, 1, 100902)) 'Oligarch
                    indexTyrant = Val(game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, checkLeaderId, 1, 100959)) 'Tyrant
                    indexRuthlessness = Val(game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, checkLeaderId, 1, 100960)) 'Sadist
                    Temp2 = Val(game.Data.StringListObj(factionTableID).GetData(0, checkIsFactionId, 16))
                    checkRegId = Val(game.Data.StringListObj(factionTableID).GetData(0, checkIsFactionId, 6))
                    checkFac_Name = game.Data.StringListObj(factionTableID).GetData(0, checkIsFactionId, 4)
                    ' dumLeaderOligarch marks that this leader has already been changed in this
                    ' pass. Every later step checks it, so each leader gets at most one change per
                    ' call.
                    dumLeaderOligarch = False
                    countOfCharismaticInFaction = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 42))

                    ' checkRegId is the faction's column 6, the id the leaving step treats as the
                    ' faction's leader, and that leader loses Oligarch without a roll. Because of
                    ' the ElseIf chain, only the first of Oligarch, Tyrant and Sadist that is
                    ' found is considered.
                    If indexDiploThisLeader > -1 And checkRegId = checkLeaderId Then
                        game.Data.StringListObj(LeaderFeatsTable).RemoveRow(indexDiploThisLeader)
                        game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Lost 'Oligarch' Leader Feat because adapting to Dynastic thinking.")
                        dumLeaderOligarch = True
                    ElseIf indexDiploThisLeader > -1 Then
                        If Temp2 > 0 Then
                            ' All three rolls must pass. Each Next(0, 100) > c succeeds with
                            ' probability (99 - c)/100, and the last needs a roll above 50, 49
                            ' times in 100. With countOfCharismaticInFaction at 20 that is
                            ' 0.79*0.79*0.49, about 31%; at 0 it is about 48%.
                            If DrawMod.RandyNumber.Next(0, 100) > countOfCharismaticInFaction AndAlso DrawMod.RandyNumber.Next(0, 100) > countOfCharismaticInFaction AndAlso DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                game.Data.StringListObj(LeaderFeatsTable).RemoveRow(indexDiploThisLeader)
                                game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Lost 'Oligarch' Leader Feat because adapting to Dynastic thinking.")
                                dumLeaderOligarch = True
                            End If
                        End If
                    ElseIf indexTyrant > -1 Then
                        If Temp2 > 0 Then
                            If DrawMod.RandyNumber.Next(0, 100) > countOfCharismaticInFaction AndAlso DrawMod.RandyNumber.Next(0, 100) > countOfCharismaticInFaction AndAlso DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                game.Data.StringListObj(LeaderFeatsTable).RemoveRow(indexTyrant)
                                game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Lost 'Tyrant' Leader Feat because adapting to Dynastic thinking.")
                                dumLeaderOligarch = True
                            End If
                        End If
                    ElseIf indexRuthlessness > -1 Then
                        If Temp2 > 0 Then
                            If DrawMod.RandyNumber.Next(0, 100) > countOfCharismaticInFaction AndAlso DrawMod.RandyNumber.Next(0, 100) > countOfCharismaticInFaction AndAlso DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                game.Data.StringListObj(LeaderFeatsTable).RemoveRow(indexRuthlessness)
                                game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Lost 'Sadist' Leader Feat because adapting to Dynastic thinking.")
                                dumLeaderOligarch = True
                            End If
                        End If
                    End If

                    'add aristocrat feat to leaders of a dynastic faction
                    foundRowValue = Val(game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, checkLeaderId, 1, 100938))
                    ' Only reached with dumLeaderOligarch False. A leader in an active faction
                    ' (positive column 16) who lacks Aristocrat gains it, and one who holds it
                    ' while the faction is not active loses it.
                    If foundRowValue < 0 And Temp2 > 0 And dumLeaderOligarch = False Then
                        game.Data.StringListObj(LeaderFeatsTable).AddRowWithData(checkLeaderId.ToString, "100938", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Gained 'Aristocrat' Leader Feat because member of Dynastic Faction.")
                        dumLeaderOligarch = True
                    ElseIf foundRowValue > -1 And Temp2 < 1 And dumLeaderOligarch = False Then
                        'remove aristocrat feat if not member of dynastic faction
                        game.Data.StringListObj(LeaderFeatsTable).RemoveRow(foundRowValue)
                        game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Lost 'Aristocrat' Leader Feat because no longer a member of Dynastic Faction.")
                        dumLeaderOligarch = True
                    End If

                    'kick oligarchs out of the dynasty
                    If dumLeaderOligarch = False Then
                        ' Both feats are looked up on the faction's column 6 id, so the expulsion
                        ' rules below depend on that id's feats, not on this leader's.
                        regAristocratRow = Val(game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, checkRegId, 1, 100938)) 'Aristocrat
                        foundRowValue2 = Val(game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, checkRegId, 1, 100902)) 'Oligarch
                        ' Expels an Oligarch from an active faction whose column 6 id holds
                        ' Aristocrat, once the round minus column 16 exceeds a roll of 1 to 5.
                        ' Example: column 16 of 10 in round 13 gives 3, which beats a roll of 1 or
                        ' 2. foundRowValue is the leader's own Aristocrat row, still valid because
                        ' nothing has been removed for this leader yet.
                        If Temp2 > 0 And regAristocratRow > -1 AndAlso game.Data.Round - Temp2 > DrawMod.RandyNumber.Next(1, 6) AndAlso indexDiploThisLeader > -1 Then
                            game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 13) = "0"
                            game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Was kicked out of " & checkFac_Name & " for being an Oligarch.")
                            If foundRowValue > -1 Then Me.game.Data.StringListObj(LeaderFeatsTable).RemoveRow(foundRowValue)

                            'add report
                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, checkIsFactionId, game.EventRelatedObj.GetLeaderName(checkLeaderId, True) & " has been kicked out for being an Oligarch.", -1)
                            dumLeaderOligarch = True
                        End If

                        'kick leaders that are not oligarchic enough out
                        If Temp2 < 1 And foundRowValue2 > -1 AndAlso (indexDiploThisLeader < 0 And countOfCharismaticInFaction < DrawMod.RandyNumber.Next(20, 60) And countOfCharismaticInFaction < DrawMod.RandyNumber.Next(20, 60)) Then
                            ' Reached when the faction is not active, its column 6 id holds
                            ' Oligarch, this leader lacks Oligarch, and
                            ' countOfCharismaticInFaction is below two separate rolls in 20..59. A
                            ' value of 19 or less always passes that test, and 59 or more never
                            ' does.
                            game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 13) = "0"
                            game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Was kicked out of " & checkFac_Name & " for not being Oligarchic enough.")

                            'add report
                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, checkIsFactionId, game.EventRelatedObj.GetLeaderName(checkLeaderId, True) & " has been kicked out for not being Oligarchic enough.", -1)
                            dumLeaderOligarch = True
                        End If
                    End If

                    'raise meritocracy profile
                    If dumLeaderOligarch = False Then
                        ' Only a leader who held Aristocrat before this pass and had no other
                        ' change reaches the meritocracy rise.
                        If foundRowValue > -1 Then
                            profile_Dynastic = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 82))
                            ' Both rolls lie in 60..99 and must exceed profile_Dynastic. A profile
                            ' below 60 always passes and 99 or more never does; at 80 each roll
                            ' passes 19 times in 40, about 23% for both.
                            If DrawMod.RandyNumber.Next(60, 100) > profile_Dynastic Then
                                If DrawMod.RandyNumber.Next(60, 100) > profile_Dynastic Then
                                    checkProfile_Meritocracy = Helper_CharProfilePlusMinus3(checkLeaderId, "meritocracy")
                                    ' Meritocracy rises by at most one per call and is never
                                    ' raised above 3; a value already at 3 is left as it is.
                                    If checkProfile_Meritocracy < 3 Then
                                        checkProfile_Meritocracy = checkProfile_Meritocracy + 1
                                        Helper_SetCharProfilePlusMinus3(checkLeaderId, "meritocracy", checkProfile_Meritocracy)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        'disband dynasties with too few members
        If feudalLevel < 1 And useAI = False Then

            ' Faction rows are walked from the end because rows are removed inside the loop.
            ' Removing the current or a later row then leaves the unvisited lower rows in place.
            For checkRow = game.Data.StringListObj(factionTableID).Length To 0 Step -1
                checkFacActive = Val(game.Data.StringListObj(factionTableID).Data(checkRow, 16))
                checkFacRegId = Val(game.Data.StringListObj(factionTableID).Data(checkRow, 3))

                'if active and part of selected state
                If checkFacRegId = regId And checkFacActive > 0 Then
                    ' Only active factions (positive column 16) that belong to this regime by
                    ' column 3 are checked. dynastyFactionId is column 0, the key that leader
                    ' column 13 and history column 8 refer to.
                    dynastyFactionId = Val(game.Data.StringListObj(factionTableID).Data(checkRow, 0))
                    checkFac_LeaderId = Val(game.Data.StringListObj(factionTableID).Data(checkRow, 6))

                    ' Temp4 counts every leader row of this regime whose column 13 equals the
                    ' faction id, whatever column 6 holds.
                    Temp4 = game.Data.StringListObj(leaderTableId1).GetData2Count(5, regId, 13, dynastyFactionId)
                    ' The minimum membership grows with TotalZoneCount: 1 below 30, 2 from 30 to
                    ' 59, and 3 at 60 or more. Example: a total of 45 gives 2, so a faction with
                    ' one member is disbanded.
                    maxSizeScore = 1
                    If TotalZoneCount >= 30 Then
                        maxSizeScore = 2
                    End If
                    If TotalZoneCount >= 60 Then
                        maxSizeScore = 3
                    End If

                    ' The history list is scanned from the end so removals skip no rows. Rows for
                    ' this faction with column 9 below 99 are deleted on every check, while a row
                    ' with 99 marks the faction as adjourned and keeps it from being disbanded in
                    ' this call.
                    isAdjourned = False
                    For checkIsLeader = game.Data.StringListObj(FaLHTableId).Length To 0 Step -1
                        checkHistFactionId = Val(game.Data.StringListObj(FaLHTableId).Data(checkIsLeader, 8))
                        checkFac_Turn = Val(game.Data.StringListObj(FaLHTableId).Data(checkIsLeader, 9))
                        If checkHistFactionId > 0 And checkHistFactionId = dynastyFactionId And checkFac_Turn < 99 Then
                            game.Data.StringListObj(FaLHTableId).RemoveRow(checkIsLeader)
                        ElseIf checkHistFactionId > 0 And checkHistFactionId = dynastyFactionId And checkFac_Turn = 99 Then
                            isAdjourned = True
                        End If
                    Next

                    If isAdjourned = False Then
                        If Temp4 < maxSizeScore Then
                            'all members leave
                            For checkIsLeader = 0 To game.Data.StringListObj(leaderTableId1).Length
                                ' Every leader of this regime with column 6 in 1..10 who belongs
                                ' to the faction is released and loses Aristocrat, with a log
                                ' entry and a faction report. This happens before the faction row
                                ' is deleted, so the reports can still read its name.
                                checkLeaderId = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 0))
                                isLeaderLeader = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 5))
                                isFeatLeader = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 6))
                                checkIsFactionId = Val(game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 13))
                                If isLeaderLeader = regId And (isFeatLeader > 0 And isFeatLeader <= 10) And checkIsFactionId = dynastyFactionId Then
                                    checkText = game.Data.StringListObj(factionTableID).GetData(0, checkIsFactionId, 4)

                                    Me.game.Data.StringListObj(leaderTableId1).Data(checkIsLeader, 13) = "0"
                                    game.EventRelatedObj.AddLeaderLog(checkLeaderId, "Left " & checkText & " because the Dynasty has been disbanded.")

                                    'remove aristocrat feat for that leader
                                    foundVal = Val(game.Data.StringListObj(LeaderFeatsTable).FindRow2(0, checkLeaderId, 1, 100938))
                                    If foundVal > -1 Then Me.game.Data.StringListObj(LeaderFeatsTable).RemoveRow(foundVal)

                                    'add report
                                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, checkIsFactionId, game.EventRelatedObj.GetLeaderName(checkLeaderId, True) & " has left " & checkText & " because the Dynasty has been disbanded.", -1)
                                End If
                            Next

                            'add report
                            foundRow = game.Data.StringListObj(factionTableID).FindRow(0, dynastyFactionId)
                            ' FindRow locates the faction by its id, and its name is read into
                            ' StatusText before RemoveRow deletes the row.
                            StatusText = game.Data.StringListObj(factionTableID).Data(foundRow, 4)
                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, dynastyFactionId, StatusText & " has been disbanded.", -1)

                            'delete faction
                            game.Data.StringListObj(factionTableID).RemoveRow(foundRow)

                            'remove any previous adjournments
                            For checkIsLeader = game.Data.StringListObj(FaLHTableId).Length To 0 Step -1
                                ' After the faction is gone, every history row for it is deleted
                                ' whatever column 9 holds, so no adjournment outlives the faction.
                                checkHistFactionId = Val(game.Data.StringListObj(FaLHTableId).Data(checkIsLeader, 8))
                                checkFac_Turn = Val(game.Data.StringListObj(FaLHTableId).Data(checkIsLeader, 9))
                                If checkHistFactionId > 0 And checkHistFactionId = dynastyFactionId And checkFac_Turn < 99 Then
                                    game.Data.StringListObj(FaLHTableId).RemoveRow(checkIsLeader)
                                ElseIf checkHistFactionId > 0 And checkHistFactionId = dynastyFactionId And checkFac_Turn = 99 Then
                                    game.Data.StringListObj(FaLHTableId).RemoveRow(checkIsLeader)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        End If
    End Sub


End Class
