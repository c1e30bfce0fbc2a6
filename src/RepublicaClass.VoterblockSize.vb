' Sorts a region's people into eight numbered vote groups and returns them as a SimpleList keyed
' by group id. Zone rows whose home region is regId supply commoners and workers. Each of those is
' split into a plain share and an elite share, driven by regime commerce and apparatchik values
' and by zone loyalty. For whole-region queries, unit rows and the regime's armies add unit counts
' and soldier headcounts. Optional steps then equalize group sizes, divide the non-voting groups
' by a faction factor, rescale with PercentifyReal1000s and sort the list.
Option Explicit On
Imports System.Math
Partial Public Class RepublicaClass

    ''' <summary>
    ''' A facId of 0 or less keeps the divisor at 10. Any zoneId other than -1 limits the zone scan
    ''' to that zone and skips both unit scans. adjustForVoteSystem gates both the equalization and
    ''' the division, and realQty skips the final rescale.
    ''' </summary>
    Public Function Helper_VoterblockSize(ByVal regId As Integer, Optional ByVal facId As Integer = -1, Optional zoneId As Integer = -1, Optional ByVal adjustForVoteSystem As Boolean = True, Optional ByVal underHqUnr As Integer = -1, Optional realQty As Boolean = False) As SimpleList
        'Returns the number of people per voterblock in the region, taking into account home regions and adjusted for elite population and for faction establishment.
        '   Returned SimpleList
        '       .ID = votegroupID
        '       weight = number of votes in the votegroup

        Dim zoneRegionId As Integer, homeRegionId As Integer, popId As Integer, unitRegId As Integer, peoId As Integer, sfQty As Integer, sfType As Integer
        Dim homePop As Integer, homeWorker As Integer, soldierPop As Integer, soldierWorker As Integer
        Dim j As Integer, u As Integer, eliteFactor As Integer
        Dim loyaltyFactor As Single
        Dim commerceFactor As Integer, apparatchikFactor As Integer
        Dim popWorker As Integer, freeFolk As Integer
        Dim commerceWorker As Integer, commercePop As Integer
        Dim vote As Integer, votePop As Integer, voteWorker As Integer, voteSoldier As Integer, voteLeader As Integer
        Dim rebel As Integer, insurgent As Integer
        Dim popUnits As Integer, workerUnits As Integer
        ' Group ids: 1 plain commoners, 2 plain workers, 3 worker elite, 4 commoner soldiers, 5
        ' commoner elite, 6 population unit rows, 7 worker unit rows, 8 worker soldiers.
        Dim returnVal As New SimpleList
        Dim factionTypeHQ As Integer, factionTypeAutocracy As Integer, factionTypeDemocracy As Integer, valHQ As Integer
        Dim voteCount As Integer

        Dim workResults As Integer
        Dim workResults6 As Integer, workResults7 As Integer
        Dim f1 As Integer

        Dim strGovernment As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 202, 0, 0))
        Dim strPerks As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        Dim strRegimeData As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        Dim strMisc As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        Dim factionList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
        strGovernment = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 202, 0, 0))
        Dim strFactionType As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim strXref As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        Dim strXref2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        Dim unitList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim strZoneList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        Dim strPop As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))

        vote = 0
        popWorker = 0
        rebel = 0
        soldierPop = 0
        insurgent = 0
        popUnits = 0
        workerUnits = 0
        soldierWorker = 0

        ' Negative or non-numeric regime values clamp to 0, so the elite shares below only move
        ' people out of the plain groups.
        commerceFactor = Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(strRegimeData).GetData2(0, regId, 1, "commerce", 2))))
        apparatchikFactor = Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(strRegimeData).GetData2(0, regId, 1, "apparatchik", 2))))

        ' A zone contributes only if column 6 is positive and its column 8 equals regId; column 0
        ' is the zone id used for the filter and the pop lookup.
        For zoneRegionId = 0 To game.Data.StringListObj(strZoneList).Length
            popId = Val(game.Data.StringListObj(strZoneList).Data(zoneRegionId, 0))

            If (zoneId = -1) Or (popId = zoneId) Then
                homeRegionId = Val(game.Data.StringListObj(strZoneList).Data(zoneRegionId, 8))
                sfType = Val(game.Data.StringListObj(strZoneList).Data(zoneRegionId, 6))
                If sfType > 0 And homeRegionId = regId Then
                    'Home region matches and there is population in this zone
                    'increment home populations by zone numbers
                    homePop = Val(game.Data.StringListObj(strPop).GetData2(0, popId, 1, "pop", 2))
                    homeWorker = Val(game.Data.StringListObj(strPop).GetData2(0, popId, 1, "worker", 2))
                    freeFolk = Val(game.Data.StringListObj(strPop).GetData2(0, popId, 1, "freefolk", 2))

                    eliteFactor = commerceFactor

                    ' The +1 keeps the ratio defined for an empty zone. For example, freeFolk 300
                    ' with pop 200 and worker 99 gives 1.0, then sqrt(1.5)-1 = 0.2247, and times
                    ' 50 that rounds to 11 extra elite points; the cap of 100 is reached only at a
                    ' ratio of 8.5.
                    loyaltyFactor = freeFolk / (homePop + homeWorker + 1)
                    If loyaltyFactor > 0.5 Then
                        loyaltyFactor += 0.5
                        loyaltyFactor = CSng(Sqrt(loyaltyFactor)) - 1
                        eliteFactor += CInt(Min(loyaltyFactor * 50, 100))
                    End If

                    ' eliteFactor is counted per 500, so pop 1000 at factor 50 moves 100 into the
                    ' elite; the next line caps the elite at half the pop, so factors above 250
                    ' change nothing.
                    commercePop = homePop * (eliteFactor / 500)

                    If commercePop > homePop * 0.5 Then commercePop = homePop * 0.5
                    homePop -= commercePop
                    vote += homePop

                    ' Workers use apparatchikFactor per 1000 with no loyalty bonus: 2000 workers
                    ' at 100 moves 200, again capped at half.
                    commerceWorker = homeWorker * apparatchikFactor / 1000

                    If commerceWorker > homeWorker * 0.5 Then commerceWorker = homeWorker * 0.5
                    homeWorker -= commerceWorker
                    popWorker += homeWorker

                    ' Elite shares go to groups 5 and 3 and the remainders to groups 1 and 2, so
                    ' each zone's people are split between groups rather than counted twice.
                    insurgent += commercePop
                    rebel += commerceWorker
                End If
            End If
        Next

        If zoneId = -1 Then
            For unitRegId = 0 To game.Data.StringListObj(unitList).Length
                homeRegionId = Val(game.Data.StringListObj(unitList).Data(unitRegId, 5))
                sfType = Val(game.Data.StringListObj(unitList).Data(unitRegId, 6))
                ' Counts rows, not headcounts, and rows whose column 6 is 12 add nothing.
                If sfType > 0 And homeRegionId = regId Then
                    'Home region matches and there is population in this unit
                    If sfType = 4 Or sfType = 5 Or sfType = 6 Or sfType = 8 Then
                        'Workers
                        workerUnits = workerUnits + 1
                    ElseIf sfType <> 12 Then
                        'Population soldiers
                        popUnits = popUnits + 1
                    End If
                End If
            Next
        End If

        If zoneId = -1 Then
            'Count armies
            For u = 0 To game.Data.UnitCounter
                ' The bounds check guards the RegimeObj lookup; the match uses the regime's id
                ' field, not its index.
                If game.Data.UnitObj(u).Regime > -1 And game.Data.UnitObj(u).Regime <= game.Data.RegimeCounter Then
                    If game.Data.RegimeObj(game.Data.UnitObj(u).Regime).id = regId And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Historical > -1 Then
                        ' Only the named unit and units whose HQ is that unit pass; units further
                        ' down the chain are left out.
                        If (underHqUnr = -1) Or (underHqUnr = u Or game.Data.UnitObj(u).HQ = underHqUnr) Then
                            For j = 0 To game.Data.UnitObj(u).SFCount
                                sfType = game.Data.UnitObj(u).SFList(j)
                                peoId = game.Data.SFObj(sfType).People
                                sfQty = game.Data.SFObj(sfType).Qty

                                ' tv1 up to 10 counts toward commoner soldiers and 11 to 19 toward
                                ' worker soldiers; higher values are ignored.
                                If game.Data.PeopleObj(peoId).tv1 <= 10 Then
                                    soldierPop += sfQty
                                ElseIf game.Data.PeopleObj(peoId).tv1 <= 19 Then
                                    soldierWorker += sfQty
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        End If

        ' A vote flag below 1 marks its groups for division by the faction factor further down.
        voteCount = Val(game.Data.StringListObj(strRegimeData).GetData2(0, regId, 1, "voteSystem", 2))
        votePop = Val(game.Data.StringListObj(strRegimeData).GetData2(0, regId, 1, "votePop", 2))
        voteWorker = Val(game.Data.StringListObj(strRegimeData).GetData2(0, regId, 1, "voteWorker", 2))
        voteSoldier = Val(game.Data.StringListObj(strRegimeData).GetData2(0, regId, 1, "voteSoldier", 2))
        voteLeader = Val(game.Data.StringListObj(strRegimeData).GetData2(0, regId, 1, "voteLeader", 2))

        If adjustForVoteSystem = True Then
            If voteCount = 1 Then
                'Equalize the base pop numbers per votegroup
                workResults = 0
                ' All eight groups are summed, unit row counts together with headcounts, and a
                ' quarter of that becomes the target. For example, vote 600, popWorker 200, rebel
                ' 40, soldierPop 60, insurgent 100, soldierWorker 40 and no units gives 1040/4 =
                ' 260.
                workResults += vote + popWorker + rebel + soldierPop + insurgent + popUnits + workerUnits + soldierWorker
                workResults = workResults / 4
                If workResults > 0 Then
                    If vote > 0 Then
                        f1 = vote
                        ' vote becomes the target and insurgent keeps its ratio to it: 100*260/600
                        ' rounds to 43. The worker pair likewise gives 260 and 52.
                        vote = vote * (workResults / vote)
                        insurgent = insurgent * (vote / f1)
                    End If
                    If popWorker > 0 Then
                        f1 = popWorker
                        popWorker = popWorker * (workResults / popWorker)
                        rebel = rebel * (popWorker / f1)
                    End If
                    ' The soldier pair is scaled together to the target and keeps its mix, so 60
                    ' and 40 become 156 and 104. The unit pair works the same way, and a pair
                    ' totalling zero is left as it is.
                    f1 = soldierPop + soldierWorker
                    workResults6 = f1
                    If workResults6 > 0 Then
                        f1 = f1 * (workResults / workResults6)
                        soldierPop = soldierPop * (f1 / workResults6)
                        soldierWorker = soldierWorker * (f1 / workResults6)
                    End If
                    f1 = popUnits + workerUnits
                    workResults7 = f1
                    If workResults7 > 0 Then
                        f1 = f1 * (workResults / workResults7)
                        popUnits = popUnits * (f1 / workResults7)
                        workerUnits = workerUnits * (f1 / workResults7)
                    End If
                End If
            End If
        End If

        returnVal.Add(1, vote, 0, 0, 0, 0, 0, True, False)
        returnVal.Add(2, popWorker, 0, 0, 0, 0, 0, True, False)
        returnVal.Add(3, rebel, 0, 0, 0, 0, 0, True, False)
        returnVal.Add(4, soldierPop, 0, 0, 0, 0, 0, True, False)
        returnVal.Add(5, insurgent, 0, 0, 0, 0, 0, True, False)
        returnVal.Add(6, popUnits, 0, 0, 0, 0, 0, True, False)
        returnVal.Add(7, workerUnits, 0, 0, 0, 0, 0, True, False)
        returnVal.Add(8, soldierWorker, 0, 0, 0, 0, 0, True, False)
        factionTypeHQ = 10
        valHQ = -1
        If facId > 0 Then
            valHQ = Val(game.Data.StringListObj(factionList).GetData(0, facId, 15))

            factionTypeDemocracy = 0
            ' Both scores are offset by 3, so only raw values above 3 select a branch; democracy
            ' is tested first and wins if both qualify.
            factionTypeDemocracy = Val(game.Data.StringListObj(strGovernment).GetData2(0, facId, 1, "democracy", 2)) - 3
            factionTypeAutocracy = 0
            factionTypeAutocracy = Val(game.Data.StringListObj(strGovernment).GetData2(0, facId, 1, "autocracy", 2)) - 3
            ' The valHQ term shrinks to 0 as valHQ reaches 100. With valHQ 40: democracy 5 gives 1
            ' + CInt(1.8) = 3, autocracy 6 gives 3 + 3 + CInt(4.8) = 11, and neither gives 2 + 5 =
            ' 7.
            If factionTypeDemocracy > 0 Then
                factionTypeHQ = Max(0, 3 - factionTypeDemocracy) + CInt(3 * (Max(0, 100 - valHQ) / 100))
            ElseIf factionTypeAutocracy > 0 Then
                factionTypeHQ = 3 + factionTypeAutocracy + CInt(8 * (Max(0, 100 - valHQ) / 100))
            Else
                factionTypeHQ = 2 + CInt(8 * (Max(0, 100 - valHQ) / 100))
            End If
            ' Democracy with valHQ of 100 or more can yield 0, so this clamp keeps the division
            ' below from dividing by zero.
            If factionTypeHQ < 1 Then factionTypeHQ = 1
        End If

        If adjustForVoteSystem = True Then
            If votePop < 1 Then
                ' Each non-voting group's weight is read back and added again under its id,
                ' divided by the factor. The worker and soldier flags each cover two groups and
                ' the leader flag only group 6; group 7 is never divided.
                returnVal.Add(1, returnVal.FindWeight(1, -1, -1, -1, -1, -1) / factionTypeHQ, 0, 0, 0, 0, 0, True, False)
                returnVal.Add(5, returnVal.FindWeight(5, -1, -1, -1, -1, -1) / factionTypeHQ, 0, 0, 0, 0, 0, True, False)
            End If
            If voteWorker < 1 Then
                returnVal.Add(2, returnVal.FindWeight(2, -1, -1, -1, -1, -1) / factionTypeHQ, 0, 0, 0, 0, 0, True, False)
                returnVal.Add(3, returnVal.FindWeight(3, -1, -1, -1, -1, -1) / factionTypeHQ, 0, 0, 0, 0, 0, True, False)
            End If
            If voteSoldier < 1 Then
                returnVal.Add(4, returnVal.FindWeight(4, -1, -1, -1, -1, -1) / factionTypeHQ, 0, 0, 0, 0, 0, True, False)
                returnVal.Add(8, returnVal.FindWeight(8, -1, -1, -1, -1, -1) / factionTypeHQ, 0, 0, 0, 0, 0, True, False)
            End If
            If voteLeader < 1 Then
                returnVal.Add(6, returnVal.FindWeight(6, -1, -1, -1, -1, -1) / factionTypeHQ, 0, 0, 0, 0, 0, True, False)
            End If
        End If

        If realQty = False Then
            returnVal.PercentifyReal1000s()
        End If

        ' The list is reordered before it is returned, so callers should find groups by id, not by
        ' position.
        returnVal.ReverseSortHighSpeed(False)

        Return returnVal
    End Function

End Class
