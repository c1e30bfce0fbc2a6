' Ranks one region's factions and zones for feudal and fanatic assignment, using the shared game
' string lists. The feudal check first builds a population table of the region's non-capital
' zones. It then builds a weighted faction table from each zone's owning faction. Depending on its
' mode flags, it returns either the filtered faction table or the zones large enough to keep,
' optionally only those tagged with a faction. The fanatic check builds only a faction table,
' weighted differently, and Helper_ZoneBecomeFief clears the column 14 value of holding rows for a
' zone.
Partial Public Class RepublicaClass

    ''' <summary>
    ''' Each call returns exactly one list. modeFacList wins over modeZoneList, and with neither set
    ''' an empty list comes back, though the dynasty clean-up and all scoring still run first.
    ''' modeOnlyChangingZones acts at two stages: factions whose column 16 value is below 1 are
    ''' ignored while scoring, and in zone mode only zones tagged with a faction are returned.
    ''' </summary>
    Function CheckBestFactionsOrZonesForFeudal(ByVal regId As Integer, ByVal forFeudalLevel As Integer, ByVal modeFacList As Boolean, ByVal modeZoneList As Boolean, ByVal modeNewFacListOnly As Boolean, ByVal modeMaximizeTo2Factions As Boolean, ByVal modeOnlyChangingZones As Boolean) As SimpleList
        Dim sList As String = "SE_Data"
        Dim sList2 As String = "SE_Politics"
        Dim tList As SimpleList, retFacList As SimpleList
        Dim tInt As Integer, i As Integer, j As Integer, z As Integer
        ' Each list name is resolved to a list index once here. The lists are then read by row and
        ' column through game.Data.StringListObj.
        Dim syndicList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 200, 0, 0))
        Dim charList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 143, 0, 0))
        Dim ancesList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 210, 0, 0))
        Dim objList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 306, 0, 0))
        Dim PoliticsFeaturesList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList2, 572, 0, 0))
        Dim PoliticsValueList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList2, 573, 0, 0))
        Dim moodList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 169, 0, 0))
        Dim fertList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 168, 0, 0))
        Dim deityList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 372, 0, 0))
        Dim tagList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 255, 0, 0))
        Dim realmList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 123, 0, 0))
        Dim populationList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 160, 0, 0))
        Dim factionList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 202, 0, 0))
        Dim zoneList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim relitList As Integer = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim zoneId As Integer, factionId As Integer, zoneRegid As Integer, zoneEpId As Integer, regCapZoneId As Integer, zoneType As Integer
        Dim zPop As Integer
        Dim syndicHere As Boolean
        Dim fac As Integer, facSynd As Integer, factionScore As Integer, facLaw As Integer, facDem As Integer, facMer As Integer, tmpInt2 As Integer
        Dim mayorCharId As Integer

        ' Get Pop of Capital-Zone
        regCapZoneId = CInt(Val(game.Data.StringListObj(charList).GetData(0, regId, 12)))
        zoneEpId = CInt(Val(game.Data.StringListObj(realmList).GetData(6, regCapZoneId, 0)))
        ' Capital population is pop plus worker, and it serves only as the yardstick for the
        ' one-tenth cut in zone mode.
        zPop = CInt(Val(game.Data.StringListObj(populationList).GetData2(0, zoneEpId, 1, "pop", 2)))
        zPop = zPop + CInt(Val(game.Data.StringListObj(populationList).GetData2(0, zoneEpId, 1, "worker", 2)))

        ' Prepare Tmp-List Zones with Population - Dynasties - Mayor Lineage
        tList = New SimpleList()
        ' Builds tList with one entry per zone of the region except the capital. Later steps read
        ' the zone's pop plus worker back as Weight and its dynasty as Data1, and Data2 is filled
        ' in later with a faction that should gain ground there.
        For i = 0 To game.Data.StringListObj(realmList).Length
            zoneId = CInt(Val(game.Data.StringListObj(realmList).Data(i, 0)))
            zoneRegid = CInt(Val(game.Data.StringListObj(realmList).Data(i, 8)))
            If zoneRegid = regId Then
                If zoneId <> zoneEpId Then
                    tInt = CInt(Val(game.Data.StringListObj(populationList).GetData2(0, zoneId, 1, "dynasty", 2)))
                    If tInt > 0 Then
                        ' A dynasty counts only while its row in the syndic list has a positive
                        ' column 16 value. Otherwise the stored dynasty is cleared in the
                        ' population list itself, a lasting write made on every call whatever the
                        ' mode.
                        j = CInt(Val(game.Data.StringListObj(syndicList).GetData(0, tInt, 16)))
                        If j <= 0 Then
                            game.Data.StringListObj(populationList).SetData2(0, zoneId, 1, "dynasty", 2, 0, False)
                            tInt = 0
                        End If
                    Else
                        tInt = 0
                    End If
                    j = CInt(Val(game.Data.StringListObj(populationList).GetData2(0, zoneId, 1, "pop", 2)))
                    j = j + CInt(Val(game.Data.StringListObj(populationList).GetData2(0, zoneId, 1, "worker", 2)))

                    ' The dynasty id is looked up in the same syndic list as faction ids, which is
                    ' why later loops compare Data1 directly against faction ids.
                    tList.Add(zoneId, j, tInt, 0, 0, 0, 0, True, False)
                End If
            End If
        Next

        ' Check Factions of every zone
        retFacList = New SimpleList()
        ' Scores every zone of the region with a type from 1 to 10 by its owning faction, and each
        ' qualifying zone adds to that faction's entry in retFacList.
        For i = 0 To game.Data.StringListObj(zoneList).Length
            zoneId = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 0)))
            zoneRegid = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 5)))
            zoneType = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 6)))
            factionId = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 13)))
            syndicHere = False
            If factionId > 0 Then
                ' A faction whose column 4 text contains "syndic", in any letter case, is left out
                ' of feudal scoring altogether.
                tInt = InStr(game.Data.StringListObj(syndicList).GetData(0, factionId, 4).ToLower, "syndic")
                If tInt > 0 Then syndicHere = True
            End If

            ' MODE only CHANGING ZONES
            If modeOnlyChangingZones AndAlso factionId > 0 Then
                tInt = CInt(Val(game.Data.StringListObj(syndicList).GetData(0, factionId, 16)))
                If tInt < 1 Then factionId = 0
            End If

            ' Check
            If factionId > 0 And zoneRegid = regId And zoneType >= 1 And zoneType <= 10 And syndicHere = False Then
                ' Calculate Weight for that zone
                facLaw = CInt(Val(game.Data.StringListObj(factionList).GetData2(0, factionId, 1, "autocracy", 2)))
                facMer = CInt(Val(game.Data.StringListObj(factionList).GetData2(0, factionId, 1, "meritocracy", 2)))
                facDem = CInt(Val(game.Data.StringListObj(factionList).GetData2(0, factionId, 1, "democracy", 2)))
                ' Meritocracy raises the score from 4 upward, lowers it from 1 to 3 (a 0 leaves it
                ' alone) and counts double, while autocracy and democracy only pull it down from
                ' 4. Example: meritocracy 5, autocracy 4 and democracy 2 give (5-3)*2 - (4-3) = 3.
                factionScore = 0
                If facMer >= 4 Then factionScore = factionScore + (facMer - 3)
                If facMer > 0 And facMer <= 3 Then factionScore = factionScore - (4 - facMer)
                factionScore = factionScore * 2
                If facLaw >= 4 Then factionScore = factionScore - (facLaw - 3)
                If facDem >= 4 Then factionScore = factionScore - (facDem - 3)
                ' Only factions with a positive column 6 value produce a weight. facSynd is also
                ' compared with the zone id below, giving that one zone triple weight.
                facSynd = CInt(Val(game.Data.StringListObj(syndicList).GetData(0, factionId, 6)))
                If facSynd > 0 Then
                    ' Get Char of Vassal of Target-Region
                    fac = game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(regId, zoneId, 0)

                    ' Penalty
                    tInt = CInt(Val(game.Data.StringListObj(relitList).FindRow2(0, zoneId, 1, 100902)))
                    If tInt > -1 Then
                        fac = CInt(fac / 2)
                    End If
                    ' Calc Char Quality
                    zoneEpId = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 1)))
                    fac = CInt(fac * zoneEpId / 5)

                    ' Weight if Facmayor
                    If zoneId = facSynd Then fac = fac * 3

                    ' Change Weight with faction score
                    If factionScore > 0 Then
                        fac = fac + CInt(fac * (factionScore / 3))
                    ElseIf factionScore < 0 Then
                        fac = fac - CInt(fac * (Math.Abs(factionScore) / 6))
                        If fac < 0 Then fac = 0
                    End If

                    ' Add Weight - Override!
                    retFacList.AddWeight(factionId, fac, 0, 0, 0, 0, 0, True, False, False)
                    ' The value built up in Data1 here is what the next loop divides the faction's
                    ' weight by.
                    retFacList.AddData(factionId, 1, 1)
                End If
            End If
        Next

        ' Calculate Level of Faction
        For i = 0 To retFacList.Counter
            retFacList.Weight(i) = CInt(retFacList.Weight(i) / Math.Max(1, retFacList.Data1(i)))

            tInt = 0
            For z = 0 To tList.Counter
                If tList.Data1(z) = retFacList.Id(i) Then
                    retFacList.Weight(i) = CInt(retFacList.Weight(i) * 1.5)
                    tInt = tInt + 1
                End If
            Next
            If tInt = 0 Then
                retFacList.Weight(i) = CInt(retFacList.Weight(i) / 2)
            End If
        Next
        ' Both lists are sorted by weight, highest first. The next loop therefore handles the
        ' strongest factions first and the most populous tList zones first.
        retFacList.ReverseSortHighSpeed(False)
        tList.ReverseSortHighSpeed(False)

        ' Check Minimum Level of forFeudalLevel
        For i = 0 To retFacList.Counter
            tmpInt2 = 0
            For z = 0 To tList.Counter
                If tList.Data1(z) = retFacList.Id(i) Then tmpInt2 = tmpInt2 + 1
            Next
            If tmpInt2 < forFeudalLevel Then
                ' Less than minimum! Add!
                For z = 0 To tList.Counter
                    If tList.Data1(z) <= 0 And tList.Data2(z) <= 0 Then
                        tList.Data2(z) = retFacList.Id(i)
                        Exit For
                    End If
                Next
            End If
        Next


        ' Remove Factions without mayor - add to flag for later display
        If modeFacList Then
            For i = retFacList.Counter To 0 Step -1
                mayorCharId = CInt(Val(game.Data.StringListObj(syndicList).GetData(0, retFacList.Id(i), 16)))
                If mayorCharId <= 0 Then
                    retFacList.Data2(i) = 1
                End If
            Next
            ' Keeping only indices 0 and 1 leaves the two highest-weighted factions, since the
            ' list is sorted. Walking backwards keeps the remaining indices valid while entries
            ' are removed.
            If modeMaximizeTo2Factions Then
                ' limit to two factions, remove all others
                For i = retFacList.Counter To 0 Step -1
                    If i > 1 Then
                        retFacList.RemoveNr(i)
                    End If
                Next
            End If
            ' This filter runs after the cap to two, so it returns zero, one or two factions. A
            ' flagged faction ranked third or lower is not brought in when one of the top two has
            ' a mayor.
            If modeNewFacListOnly Then
                ' List only factions without mayor
                For i = retFacList.Counter To 0 Step -1
                    mayorCharId = CInt(Val(game.Data.StringListObj(syndicList).GetData(0, retFacList.Id(i), 16)))
                    If mayorCharId > 0 Then
                        retFacList.RemoveNr(i)
                    End If
                Next
            End If

            Return retFacList
        End If


        ' Remove Zones with too little population compared to the capital
        If modeZoneList Then
            For i = tList.Counter To 0 Step -1
                If tList.Weight(i) < zPop / 10 Then
                    tList.RemoveNr(i)
                End If
            Next
            ' MODE only CHANGING ZONES
            If modeOnlyChangingZones Then
                For i = tList.Counter To 0 Step -1
                    If tList.Data2(i) < 1 Then
                        tList.RemoveNr(i)
                    End If
                Next
            End If
            Return tList
        End If

        ' With neither mode flag set, an empty list is returned, but the dynasty clearing above
        ' has already been written.
        Return New SimpleList()
    End Function

    ''' <summary>
    ''' Uses the same zone scan as the feudal check, but faction weights start from a fixed base of
    ''' 100 instead of character seniority. Syndic factions are kept at reduced weight rather than
    ''' skipped, and there is no dynasty bonus, minimum-level pass or mode filtering. The result
    ''' holds every scoring faction of the region, sorted by weight, highest first.
    ''' </summary>
    Function CheckBestFactionsForFanatic(ByVal regId As Integer, ByVal forFanaticLevel As Integer) As SimpleList
        Dim sList As String = "SE_Data"
        Dim sList2 As String = "SE_Politics"
        Dim tListFact As SimpleList
        Dim tInt As Integer, i As Integer
        Dim syndicList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 200, 0, 0))
        Dim charList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 143, 0, 0))
        Dim ancesList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 210, 0, 0))
        Dim objList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 306, 0, 0))
        Dim PoliticsFeaturesList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList2, 572, 0, 0))
        Dim PoliticsValueList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList2, 573, 0, 0))
        Dim moodList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 169, 0, 0))
        Dim fertList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 168, 0, 0))
        Dim deityList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 372, 0, 0))
        Dim tagList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 255, 0, 0))
        Dim realmList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 123, 0, 0))
        Dim populationList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 160, 0, 0))
        Dim factionList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sList, 202, 0, 0))
        Dim zoneList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim relitList As Integer = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim zoneId As Integer, factionId As Integer, zoneRegid As Integer, zoneEpId As Integer, regCapZoneId As Integer, zoneType As Integer
        Dim zPop As Integer
        Dim facSynd As Integer, factionScore As Integer, facLaw As Integer, facDem As Integer, facMer As Integer, facEnf As Integer
        Dim checkMayorDeityId As Integer, tmpInt3 As Integer

        ' Get Pop of Capital-Zone
        regCapZoneId = CInt(Val(game.Data.StringListObj(charList).GetData(0, regId, 12)))
        zoneEpId = CInt(Val(game.Data.StringListObj(realmList).GetData(6, regCapZoneId, 0)))
        zPop = CInt(Val(game.Data.StringListObj(populationList).GetData2(0, zoneEpId, 1, "pop", 2)))
        zPop = zPop + CInt(Val(game.Data.StringListObj(populationList).GetData2(0, zoneEpId, 1, "worker", 2)))

        ' Check Factions of every zone
        tListFact = New SimpleList()
        For i = 0 To game.Data.StringListObj(zoneList).Length
            zoneId = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 0)))
            zoneRegid = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 5)))
            zoneType = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 6)))
            factionId = CInt(Val(game.Data.StringListObj(zoneList).Data(i, 13)))
            ' These flags are declared inside the loop, so they reset for each zone. syndicHere
            ' marks a "syndic" faction, syndicUse takes column 17, and relitUse is set when column
            ' 16 is positive.
            Dim syndicHere As Boolean = False
            Dim syndicUse As Integer = 0
            Dim relitUse As Boolean = False
            If factionId > 0 Then
                tInt = InStr(game.Data.StringListObj(syndicList).GetData(0, factionId, 4).ToLower, "syndic")
                If tInt > 0 Then syndicHere = True
                tInt = CInt(Val(game.Data.StringListObj(syndicList).GetData(0, factionId, 17)))
                If tInt > 0 Then syndicUse = tInt
                tInt = CInt(Val(game.Data.StringListObj(syndicList).GetData(0, factionId, 16)))
                If tInt > 0 Then relitUse = True
            End If

            ' Check
            If factionId > 0 And zoneRegid = regId And zoneType >= 1 And zoneType <= 10 Then
                ' Calculate Weight for that zone
                facLaw = CInt(Val(game.Data.StringListObj(factionList).GetData2(0, factionId, 1, "autocracy", 2)))
                facMer = CInt(Val(game.Data.StringListObj(factionList).GetData2(0, factionId, 1, "meritocracy", 2)))
                facDem = CInt(Val(game.Data.StringListObj(factionList).GetData2(0, factionId, 1, "democracy", 2)))
                facEnf = CInt(Val(game.Data.StringListObj(factionList).GetData2(0, factionId, 1, "enforcement", 2)))
                ' Autocracy counts double in both directions and enforcement once, each rewarding
                ' values of 4 and above and penalising 1 to 3, while meritocracy and democracy
                ' only subtract from 4. Example: autocracy 5, enforcement 4, meritocracy 0 and
                ' democracy 5 give (5-3)*2 + 1 - 2 = 3.
                factionScore = 0
                If facLaw >= 4 Then factionScore = factionScore + (facLaw - 3)
                If facLaw > 0 And facLaw <= 3 Then factionScore = factionScore - (4 - facLaw)
                factionScore = factionScore * 2
                If facEnf >= 4 Then factionScore = factionScore + (facEnf - 3)
                If facEnf > 0 And facEnf <= 3 Then factionScore = factionScore - (4 - facEnf)
                If facMer >= 4 Then factionScore = factionScore - (facMer - 3)
                If facDem >= 4 Then factionScore = factionScore - (facDem - 3)
                facSynd = CInt(Val(game.Data.StringListObj(syndicList).GetData(0, factionId, 6)))
                If facSynd > 0 Then
                    ' Get Char of Fanatic of Target-Region
                    checkMayorDeityId = 100
                    tmpInt3 = CInt(Val(game.Data.StringListObj(relitList).FindRow2(0, zoneId, 1, 100902)))
                    If tmpInt3 > -1 Then
                        checkMayorDeityId = CInt(checkMayorDeityId / 2)
                    End If
                    tmpInt3 = CInt(Val(game.Data.StringListObj(relitList).FindRow2(0, zoneId, 1, 100959)))
                    If tmpInt3 > -1 Then
                        checkMayorDeityId = CInt(checkMayorDeityId / 2)
                    End If
                    tmpInt3 = CInt(Val(game.Data.StringListObj(relitList).FindRow2(0, zoneId, 1, 100960)))
                    If tmpInt3 > -1 Then
                        checkMayorDeityId = CInt(checkMayorDeityId / 2)
                    End If

                    ' Calculate Weight
                    If syndicHere Then checkMayorDeityId = CInt(checkMayorDeityId / 2)
                    If relitUse Then checkMayorDeityId = CInt(checkMayorDeityId / 2)

                    ' Divide by existing usage
                    If syndicUse > 0 Then
                        checkMayorDeityId = CInt(checkMayorDeityId / syndicUse)
                    End If

                    ' Change Weight with faction score
                    If factionScore > 0 Then
                        checkMayorDeityId = checkMayorDeityId + CInt(checkMayorDeityId * (factionScore / 3))
                    ElseIf factionScore < 0 Then
                        checkMayorDeityId = checkMayorDeityId - CInt(checkMayorDeityId * (Math.Abs(factionScore) / 6))
                        If checkMayorDeityId < 0 Then checkMayorDeityId = 0
                    End If

                    ' Add Weight - Override!

                    tListFact.AddWeight(factionId, checkMayorDeityId, 0, 0, 0, 0, 0, True, False, False)
                    ' As in the feudal check, Data1 is the divisor applied to the faction's weight
                    ' after the loop.
                    tListFact.AddData(factionId, 1, 1)
                End If
            End If
        Next

        ' Calculate Level of Faction
        For i = 0 To tListFact.Counter
            ' Dividing by Data1 (at least 1) gives each faction a per-zone weight, and no
            ' population or dynasty adjustment follows.
            tListFact.Weight(i) = CInt(tListFact.Weight(i) / Math.Max(1, tListFact.Data1(i)))
        Next
        tListFact.ReverseSortHighSpeed(False) ' Sort Descending

        Return tListFact
    End Function

    ''' <summary>
    ''' Walks every holding row and writes "0" into column 14 of each row whose column 0 equals
    ''' zoneId and whose column 14 value is positive. All matching rows are changed, not just the
    ''' first, and rows already at 0 or below are left as they are.
    ''' </summary>
    Sub Helper_ZoneBecomeFief(ByVal zoneId As Integer)
        Dim sList As String = "SE_Data"
        Dim sList2 As String = "SE_Politics"
        Dim i As Integer
        Dim realmList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 123, 0, 0))
        Dim holdingList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(sList, 148, 0, 0))
        Dim tID As Integer, tRegID As Integer
        For i = 0 To game.Data.StringListObj(holdingList).Length
            tID = CInt(Val(game.Data.StringListObj(holdingList).Data(i, 0)))
            tRegID = CInt(Val(game.Data.StringListObj(holdingList).Data(i, 14)))
            If tID = zoneId And tRegID > 0 Then
                game.Data.StringListObj(holdingList).Data(i, 14) = "0"
            End If
        Next
    End Sub

End Class
