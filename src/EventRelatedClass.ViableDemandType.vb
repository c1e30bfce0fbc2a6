' Picks one demand type at random from a weighted list of candidate ids supplied by the caller. It
' then works out that type's target value, deadline and labels from the active regime's current
' statistics. Helper_GetViableDemandType first reads the regime's levels, averages and counts from
' string lists resolved through CheckStringlistID. It then runs up to nine passes, each drawing an
' id from DL, steering away from types whose statistic is already high, and computing the chosen
' type's target. A type that cannot produce a demand is removed from DL before the next draw.
' Results leave through the ByRef parameters, and the return value is the chosen type id or 0.
Imports WindowsApplication1.DrawMod
Imports irrKlang
Imports Newtonsoft.Json

Partial Public Class EventRelatedClass
    ''' <summary>
    ''' mode changes three things: mode 1 returns 0 on the first two rounds, only a mode other than
    ''' 2 can produce type 1, and mode 2 pushes the deadline further out at the end. DL is changed
    ''' in place: id 1 may have its weight halved, and every rejected id is removed, so the caller
    ''' sees a smaller list afterwards. The outputs t1 to t4, data1 to data3, keyname1 and deadline
    ''' only matter when the return is non-zero, and keyname2 is never written. profile is a key
    ''' name read from the regime's tech-level row for types 1 and 56.
    ''' </summary>
    Function Helper_GetViableDemandType(ByVal mode As Integer, ByRef DL As SimpleList, ByRef t1 As Integer, ByRef t2 As Integer, ByRef t3 As Integer, ByRef t4 As Integer, ByRef data1 As String, ByRef data2 As String, ByRef data3 As String, ByRef keyname1 As String, ByRef keyname2 As String, ByRef deadline As Integer, ByRef profile As String) As Integer
        'mode 1: fixing information/ a choice has to be made
        'mode 2: feedback immediately after choice has been made
        Dim a, b, c, d, e, f, g, h, i, j, k, l, m, o, p, r, s, t, u, v, w, x, y, z, AR As Integer
        ' Every list lookup below resolves its numeric id inside this "SE_Data" group through
        ' CheckStringlistID, then turns it into a StringListObj index with GetStringListByID.
        Dim temp As String = "SE_Data"
        Dim Bonus, Bonus2, Bonus3A, Bonus3B As Integer
        Dim ValueAdjust, ValueAdjust2 As Double
        Dim az, aa, ab, ac, ad, ae, af, ag, ah, ai, aj, ak, al, am, an, ao, ap, aq, ar2, InitialCount, MinimumCount, incCounter, AveragePrice As Integer
        Dim profileEnd As Integer = 0
        ' CurLoc and CurRegime are reused scratch values: in type 2 CurLoc holds a relation value,
        ' and in type 91 it holds a regime-list entry.
        Dim CurLoc, CurRegime, LocX, LocY As Integer
        Dim LargestCounter As Integer
        Dim IncludeThis As Integer
        Dim NewsMode As Boolean

        Dim CheckStringListLink As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        ' The id of the regime whose turn it is; every statistic read and ownership test below is
        ' made against it.
        Dim ActReg As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim ListRelation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 275, 0, 0))
        Dim ListCasualty As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 191, 0, 0))
        Dim Listmercenaries As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 196, 0, 0))
        Dim ListDipClearanceInput As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 204, 0, 0))
        ListCasualty = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 191, 0, 0))
        Listmercenaries = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 196, 0, 0))

        Dim ListName, ListPlayer As Integer
        Dim ListLocation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 123, 0, 0))
        Dim ListUnits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 160, 0, 0))
        Dim ListSupport As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 289, 0, 0))

        Dim ListCountry As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 148, 0, 0))
        Dim ListMapHex As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 144, 0, 0))
        Dim ListDisasters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 184, 0, 0))
        Dim ListRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 143, 0, 0))
        Dim ListObjects As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 188, 0, 0))

        ListUnits = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(temp, 160, 0, 0))
        ListCasualty = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 191, 0, 0))
        Listmercenaries = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 196, 0, 0))
        ListLocation = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 123, 0, 0))
        ListName = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 200, 0, 0))
        ListPlayer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 202, 0, 0))
        Dim ListPlayerInput As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 387, 0, 0))
        Dim ListMessage As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 397, 0, 0))
        Dim ListMessage2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 398, 0, 0))
        Dim ListEconomy As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 256, 0, 0))
        Dim ListSpying As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 388, 0, 0))

        Dim ListTechlevel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 210, 0, 0))
        Dim ListPlayerRel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(temp, 157, 0, 0))

        ' Each combined level is the whole part times 100 plus the fraction, so techLevel "1" with
        ' techLevelFraction "30" gives 130. The 80 thresholds in the draw loop and the 30 and 50
        ' bands of types 81 to 83 compare against this combined number.
        Dim MyTechlevel As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "techLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "techLevelFraction", 2)))
        Dim MyAdminLevel As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "adminLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "adminLevelFraction", 2)))
        Dim MyCultureLevel As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "cultureLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "cultureLevelFraction", 2)))

        ' This check comes after all the list lookups, so those lookups still run when mode 1
        ' leaves early on round 0 or 1 without a demand.
        If game.Data.Round <= 1 And mode = 1 Then
            Return 0
        End If

        'get units input
        Dim MyPercentageSoldiers As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "percentageSoldiers", 2)))
        ' Each My value is one GetData2 read for ActReg and a named key, passed through Val and
        ' CInt, so non-numeric text becomes 0.
        Dim MyPercentageWorkers As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "percentageWorkers", 2)))
        'get technologies
        Dim MyAverageSecurity As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageSecurity", 2)))
        Dim MyAverageHealth As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageHealth", 2)))
        Dim MyAverageEntertainment As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageEntertainment", 2)))
        Dim MyAverageEducation As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageEducation", 2)))
        Dim MyAverageQOL As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageQOL", 2)))
        'economy related
        Dim MyResearchLevels As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "levelsResearch", 2)))
        Dim MyIndustryLevels As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "levelsIndustry", 2)))
        Dim MyMiningLevels As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "levelsMining", 2)))
        Dim MyPrivateLevels As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "levelsPrivate", 2)))
        Dim MyGrandMonuments As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "levelsGrandMonuments", 2)))
        'happiness status
        Dim MyAverageMorale As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageMorale", 2)))
        Dim MyAveragePopHappiness As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averagePopHapiness", 2)))
        Dim MyAverageWorkerHappiness As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageWorkerHapiness", 2)))

        ' countMapHex feeds type 51, where it is measured against MapWidth times MapHeight.
        Dim MyTerritorySize As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "countMapHex", 2)))

        Dim MyVP As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "countVP", 2)))
        Dim MyBP As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "countBP", 2)))
        Dim MyLeaders As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "countLeaders", 2)))

        Dim MyPeaceRegimes As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "countPeaceRegimes", 2)))

        Dim MyAverageDipRelation As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageDipRelation", 2)))
        Dim MyAverageCasualties As Integer = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "averageLongtermCasualties", 2)))
        MyBP = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, "countBP", 2)))

        'check if spy as agenda
        t1 = CInt(Val(game.Data.StringListObj(ListSpying).FindRow2(1, 11, 0, ActReg)))
        t2 = CInt(Val(game.Data.StringListObj(ListSpying).FindRow2(1, 28, 0, ActReg)))
        t3 = CInt(Val(game.Data.StringListObj(ListSpying).FindRow2(1, 29, 0, ActReg)))
        Dim IncludeNewsX = False 'if True, include news about specific data.
        If t1 > -1 Then IncludeNewsX = True
        Dim IncludeNewsP = False 'if True, include news about planning. 
        If t2 > -1 Then IncludeNewsP = True
        Dim IncludeNewsE = False 'if True, include news about executing
        If t3 > -1 Then IncludeNewsE = True

        ' DoCounter turns True as soon as a drawn type produces a demand. DoCounter2 counts
        ' passes, so the loop runs at most nine times.
        Dim DoCounter As Boolean = False
        Dim DoCounter2 As Integer = 0
        AR = 0
        CurLoc = 0
        CurRegime = 0
        ' Halves the weight of id 1 once per call, never below 1, using CInt's round-half-to-even:
        ' weight 7 becomes 4 and weight 5 becomes 2. Because DL is ByRef, the lower weight stays
        ' in the caller's list.
        t1 = DL.FindNr(1, -1, -1, -1, -1, -1)
        If t1 > -1 Then
            If DL.Weight(t1) > 1 Then
                DL.Weight(t1) = Math.Max(1, CInt(DL.Weight(t1) / 2))
            End If
        End If
        'start choosing
        Do While DL.Counter > -1 And DoCounter = False And DoCounter2 < 9
            ' AR may be rewritten several times below; only its final value in a pass decides
            ' which type block runs.
            AR = DL.GetRandomIdbasedOnWeight() 'random choice (weight)
            Dim newsCheck As Boolean = False
            'fix sliders for culture and admin and tech
            If AR = 82 And MyCultureLevel > 80 Then AR = 83
            If AR = 83 And MyAdminLevel > 80 Then AR = 81
            If AR = 81 And MyTechlevel > 80 Then AR = 82
            ' If the rotated id is still over its threshold, one fresh draw is taken from DL. That
            ' draw is checked again by the lines that follow.
            If AR = 82 And MyCultureLevel > 80 Then AR = DL.GetRandomIdbasedOnWeight()
            If AR = 83 And MyAdminLevel > 80 Then AR = DL.GetRandomIdbasedOnWeight()
            If AR = 81 And MyTechlevel > 80 Then AR = DL.GetRandomIdbasedOnWeight()
            'fix culture and admin and tech sliders
            If AR = 82 And MyCultureLevel > 80 Then newsCheck = True
            If AR = 83 And MyAdminLevel > 80 Then newsCheck = True
            If AR = 81 And MyTechlevel > 80 Then newsCheck = True
            'mood related sliders mayb have a combined random value
            If AR = 42 And DL.FindNr(43, -1, -1, -1, -1, -1) > -1 And MyAveragePopHappiness > 90 Then AR = 43
            If AR = 43 And DL.FindNr(41, -1, -1, -1, -1, -1) > -1 And MyAverageWorkerHappiness > 90 Then AR = 41
            If AR = 41 And DL.FindNr(82, -1, -1, -1, -1, -1) > -1 And MyAverageMorale > 90 And MyCultureLevel <= 80 Then AR = 82
            ' Ids 51, 52 and 53 are fallbacks for a mood type over 90, tried in that order. Once
            ' AR has changed to one of them, the later lines for 41 to 43 no longer match.
            If AR = 42 And DL.FindNr(51, -1, -1, -1, -1, -1) > -1 And MyAveragePopHappiness > 90 Then AR = 51
            If AR = 43 And DL.FindNr(51, -1, -1, -1, -1, -1) > -1 And MyAverageWorkerHappiness > 90 Then AR = 51
            If AR = 41 And DL.FindNr(51, -1, -1, -1, -1, -1) > -1 And MyAverageMorale > 90 Then AR = 51
            If AR = 42 And DL.FindNr(52, -1, -1, -1, -1, -1) > -1 And MyAveragePopHappiness > 90 Then AR = 52
            If AR = 43 And DL.FindNr(52, -1, -1, -1, -1, -1) > -1 And MyAverageWorkerHappiness > 90 Then AR = 52
            If AR = 41 And DL.FindNr(52, -1, -1, -1, -1, -1) > -1 And MyAverageMorale > 90 Then AR = 52
            If AR = 42 And DL.FindNr(53, -1, -1, -1, -1, -1) > -1 And MyAveragePopHappiness > 90 Then AR = 53
            If AR = 43 And DL.FindNr(53, -1, -1, -1, -1, -1) > -1 And MyAverageWorkerHappiness > 90 Then AR = 53
            If AR = 41 And DL.FindNr(53, -1, -1, -1, -1, -1) > -1 And MyAverageMorale > 90 Then AR = 53
            'mood related fixing
            If AR = 42 And MyAveragePopHappiness > 90 Then newsCheck = True
            If AR = 43 And MyAverageWorkerHappiness > 90 Then newsCheck = True
            If AR = 41 And MyAverageMorale > 90 Then newsCheck = True
            Dim maxLoop As Integer = 0
            ' The redraw loop takes up to 99 fresh draws from DL. Each draw is rechecked against
            ' the same six thresholds, and the loop stops at the first pick that passes.
            Do While newsCheck = True And maxLoop < 99
                maxLoop += 1
                AR = DL.GetRandomIdbasedOnWeight() 'random choice (weight)
                newsCheck = False
                'mood related fixing
                If AR = 42 And MyAveragePopHappiness > 90 Then newsCheck = True
                If AR = 43 And MyAverageWorkerHappiness > 90 Then newsCheck = True
                If AR = 41 And MyAverageMorale > 90 Then newsCheck = True
                'fix culture and admin and tech sliders
                If AR = 82 And MyCultureLevel > 80 Then newsCheck = True
                If AR = 83 And MyAdminLevel > 80 Then newsCheck = True
                If AR = 81 And MyTechlevel > 80 Then newsCheck = True

                ' After 50 failed redraws, AR is forced into the happiness block through
                ' RandyNumber.Next(21, 26) and accepted without further checks here. Those types
                ' still apply their own under-90 guard further down.
                If newsCheck = True And maxLoop > 50 Then
                    AR = RandyNumber.Next(21, 26)
                    newsCheck = False
                End If
            Loop
            If maxLoop > 98 Then
                'randomly allocate the filler values for regime status
                t1 = RandyNumber.Next(0, 100)
                If t1 < 25 Then
                    AR = 31
                ElseIf t1 < 50 Then
                    AR = 32
                ElseIf t1 < 75 Then
                    AR = 33
                Else
                    AR = 34
                End If
            End If
            'give in to player pressure
            If mode <> 2 Then
                ' Type 1 only exists outside mode 2. In mode 2 it falls through with DoCounter
                ' still False and is removed from DL at the end of the pass.
                If AR = 1 Then
                    ' t1 is the regime's current value under the key passed in profile. The target
                    ' t3 adds GetInversePercentage(t1, t2, 100) to it, with t2 coming from the
                    ' pressure roll.
                    t1 = Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, profile, 2)) 'check value
                    t2 = Helper_RollDice(6, 2) + 6 'pressure chart
                    t3 = t1 + GetInversePercentage(t1, t2, 100)
                    ' data1 carries the target value as text for the caller; the same pattern
                    ' holds in every accepted type.
                    data1 = t3.ToString
                    t4 = Helper_RollDice(6, 4) + 8 'months till deadline
                    ' Every accepted type sets deadline to the current round plus its own offset
                    ' t4; mode 2 adjusts it once more after the loop.
                    deadline = game.Data.Round + t4
                    DoCounter = True
                End If
            End If
            'jump to specific location
            If AR = 2 Then
                Dim TmpSupporterlist As New SimpleList
                'find a supporter you share on the same location
                For x = 0 To game.Data.StringListObj(ListLocation).Length
                    z = Val(game.Data.StringListObj(ListLocation).Data(x, 0))
                    y = Val(game.Data.StringListObj(ListLocation).Data(x, 8)) 'owner
                    If y = ActReg Then
                        For v = 0 To game.Data.StringListObj(ListPlayerRel).Length
                            a = Val(game.Data.StringListObj(ListPlayerRel).Data(v, 0))
                            b = Val(game.Data.StringListObj(ListPlayerRel).Data(v, 1))
                            c = -1
                            If a = z Then
                                c = b
                            ElseIf b = z Then
                                c = a
                            End If
                            ' A linked location qualifies when several conditions hold together.
                            ' Its column 6 value d, later resolved as a location id, is positive.
                            ' The relation between ActReg and its regime, held in CurLoc, is below
                            ' 50. Its regime differs from ActReg. ActReg's own location has a
                            ' positive "city" entry in the units list. It is then added with
                            ' weight 10 and its map X and Y.
                            If c > 0 Then
                                d = Val(game.Data.StringListObj(ListLocation).GetData(0, c, 6)) 'locowner
                                CurRegime = Val(game.Data.StringListObj(ListLocation).GetData(0, c, 8))
                                CurLoc = Val(game.Data.StringListObj(ListRelation).GetData3(0, y, 1, CurRegime, 2, "relation", 3))
                                If d > 0 And CurLoc < 50 Then
                                    If CurRegime <> ActReg Then
                                        ar2 = game.HandyFunctionsObj.GetLocationByID(d)
                                        a = 0
                                        a = CInt(Val(game.Data.StringListObj(ListUnits).GetData2(0, z, 1, "city", 2)))
                                        If a > 0 Then
                                            TmpSupporterlist.Add(d, 10, game.Data.LocObj(ar2).X, game.Data.LocObj(ar2).Y, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
                ' This fallback runs only when the first scan found nothing. It repeats the scan
                ' but adds linked locations by their column 10 and 11 hex coordinates with Id -1.
                ' Both coordinates must be non-negative and not both 0, and the hex must not be
                ' sea. The relation must be below 50 with a different regime; no city check
                ' applies.
                If TmpSupporterlist.Counter = -1 Then
                    For x = 0 To game.Data.StringListObj(ListLocation).Length
                        z = Val(game.Data.StringListObj(ListLocation).Data(x, 0))
                        y = Val(game.Data.StringListObj(ListLocation).Data(x, 8)) 'owner
                        If y = ActReg Then
                            For v = 0 To game.Data.StringListObj(ListPlayerRel).Length
                                a = Val(game.Data.StringListObj(ListPlayerRel).Data(v, 0))
                                b = Val(game.Data.StringListObj(ListPlayerRel).Data(v, 1))
                                c = -1
                                If a = z Then
                                    c = b
                                ElseIf b = z Then
                                    c = a
                                End If
                                If c > 0 Then
                                    d = Val(game.Data.StringListObj(ListLocation).GetData(0, c, 6)) 'locowner
                                    CurRegime = Val(game.Data.StringListObj(ListLocation).GetData(0, c, 8))
                                    LocX = Val(game.Data.StringListObj(ListLocation).GetData(0, c, 10))
                                    LocY = Val(game.Data.StringListObj(ListLocation).GetData(0, c, 11))
                                    If LocX >= 0 Then
                                        If LocY >= 0 Then
                                            If game.HandyFunctionsObj.IsHexSea(LocX, LocY, 0) = False Then
                                                AR2 = Val(game.Data.StringListObj(ListRelation).GetData3(0, y, 1, CurRegime, 2, "relation", 3))
                                                If AR2 < 50 And CurRegime <> ActReg And (LocX > 0 Or LocY > 0) Then
                                                    TmpSupporterlist.Add(-1, 10, LocX, LocY, 0, 0, 0, False, False)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
                ' A slot is drawn with a fresh seed. A positive Id means a map location: data1 and
                ' data2 come from that location and data3 is "1". Id -1 means a bare hex, named
                ' through GetHexName, with data3 "0". If both scans found nothing, type 2 gives no
                ' demand and is removed.
                If TmpSupporterlist.Counter > -1 Then
                    d = TmpSupporterlist.GetRandomSlotbasedOnWeightWithSeed(RandyNumber.Next(0, 9000))
                    ar2 = -1
                    If TmpSupporterlist.Id(d) > 0 Then
                        d = TmpSupporterlist.Id(d)
                        ar2 = game.HandyFunctionsObj.GetLocationByID(d)
                        data1 = game.Data.LocObj(ar2).X.ToString
                        data2 = game.Data.LocObj(ar2).Y.ToString
                        keyname1 = game.Data.LocObj(ar2).Name
                        data3 = "1" 'has hMapLoc
                    Else
                        data1 = TmpSupporterlist.Data1(d).ToString
                        data2 = TmpSupporterlist.Data2(d).ToString
                        keyname1 = game.HandyFunctionsObj.GetHexName(TmpSupporterlist.Data1(d), TmpSupporterlist.Data2(d), 0, False)
                        data3 = "0" 'has no MapLoc but Hex
                    End If
                    t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                    deadline = game.Data.Round + t4
                    DoCounter = True
                End If
            End If
            'support soldiers
            If AR = 11 Then
                ' Types 11 and 12 raise the soldier or worker percentage by one roll, with no
                ' ceiling applied.
                t1 = MyPercentageSoldiers
                t2 = Helper_RollDice(3, 1)
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
            End If
            If AR = 12 Then
                t1 = MyPercentageWorkers
                t2 = Helper_RollDice(3, 1)
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
            End If
            'support raise happiness
            If AR = 21 And MyAverageSecurity < 90 Then
                t1 = MyAverageSecurity
                t2 = Helper_RollDice(4, 2) + 1
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 3
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "average Security"
            End If
            If AR = 22 And MyAverageHealth < 90 Then
                t1 = MyAverageHealth
                t2 = Helper_RollDice(4, 2) + 1
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 3
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "average Health"
            End If
            If AR = 23 And MyAverageEntertainment < 90 Then
                t1 = MyAverageEntertainment
                t2 = Helper_RollDice(4, 2) + 1
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 3
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "average Entertainment"
            End If
            If AR = 24 And MyAverageEducation < 90 Then
                t1 = MyAverageEducation
                t2 = Helper_RollDice(4, 2) + 1
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 3
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "average Education"
            End If
            If AR = 25 And MyAverageQOL < 90 Then
                t1 = MyAverageQOL
                ' Type 25 uses Helper_RollDice(2, 3) with no added 1, unlike types 21 to 24.
                t2 = Helper_RollDice(2, 3)
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 3
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "average QOL"
            End If
            'support better regimes
            If AR = 31 Then
                ' The Ifs overlap and the last true one wins. 5 levels give 6, 12 give 14, and 30
                ' give 30 plus Helper_RollDice(4, 1).
                t1 = MyResearchLevels
                If t1 < 10 Then t3 = t1 + 1
                If t1 >= 10 Then t3 = t1 + 2
                If t1 >= 25 Then t3 = t1 + Helper_RollDice(4, 1)
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                data1 = t3.ToString
                DoCounter = True
                keyname1 = "Bureaucratic"
            End If
            If AR = 32 Then
                t1 = MyMiningLevels
                If t1 < 10 Then t3 = t1 + 1
                If t1 >= 10 Then t3 = t1 + 2
                If t1 >= 25 Then t3 = t1 + Helper_RollDice(4, 1)
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                data1 = t3.ToString
                DoCounter = True
                keyname1 = "Mining"
            End If
            If AR = 33 Then
                t1 = MyIndustryLevels
                If t1 < 10 Then t3 = t1 + 1
                If t1 >= 10 Then t3 = t1 + 2
                If t1 >= 25 Then t3 = t1 + Helper_RollDice(4, 1)
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                data1 = t3.ToString
                DoCounter = True
                keyname1 = "Industry"
            End If
            If AR = 34 Then
                t1 = MyPrivateLevels
                If t1 < 10 Then t3 = t1 + 1
                If t1 >= 10 Then t3 = t1 + 2
                If t1 >= 25 Then t3 = t1 + Helper_RollDice(4, 1)
                ' For 100 or more private levels this line overrides the 25 band, so 120 levels
                ' give 120 plus Helper_RollDice(3, 2).
                If t1 >= 100 Then t3 = t1 + Helper_RollDice(3, 2)
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                data1 = t3.ToString
                DoCounter = True
                keyname1 = "Private"
            End If
            'support rise of populace
            If AR = 41 Then
                ' The mood types add a roll plus 1 to the current average. They carry no 90 guard
                ' here; the over-90 cases were already steered away earlier in the pass.
                t1 = MyAverageMorale
                t2 = Helper_RollDice(4, 1) + 1
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "Soldiers Morale"
            End If
            If AR = 42 Then
                t1 = MyAveragePopHappiness
                t2 = Helper_RollDice(4, 1) + 1
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "Population Happiness"
            End If
            If AR = 43 Then
                t1 = MyAverageWorkerHappiness
                t2 = Helper_RollDice(4, 1) + 1
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "Worker Happiness"
            End If
            'support support and hold land
            If AR = 51 Then
                t1 = MyTerritorySize
                ' The territory target grows by a share of the whole map. On a 100 by 100 map with
                ' RandyNumber.Next giving 20, t2 is 10000 * 20 / 1000 = 200 hexes.
                t2 = CInt(game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * RandyNumber.Next(10, 30) / 1000)
                t3 = t1 + t2
                data1 = t3.ToString
                ' The demand is only accepted while the target stays below 66% of all hexes, which
                ' is 6600 on that map. Otherwise data1 is still set, but the type is removed.
                If t3 < CInt(game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.66) Then
                    t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                    deadline = game.Data.Round + t4
                    DoCounter = True
                End If

            End If
            If AR = 52 Then
                t1 = MyVP
                ' The victory-point rise is a roll plus 20 under 150, a roll plus 10 from 150, and
                ' a flat 30 from 500. The target is then kept at least 11 above t1 and capped at
                ' 1000.
                If t1 < 150 Then t3 = t1 + Helper_RollDice(40, 1) + 20
                If t1 >= 150 Then t3 = t1 + Helper_RollDice(30, 1) + 10
                If t1 >= 500 Then t3 = t1 + 30
                If t1 + 11 > t3 Then t3 = t1 + 11
                If t3 >= 1000 Then t3 = 1000
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                Dim t5 As Integer = t3 - t1
                ' Larger maps shrink the rise and stretch the deadline. A 100 by 100 map has 10000
                ' hexes, which is over 9800. So with t1 = 100, t3 = 145 and t4 = 8, the rise 45
                ' becomes 15, the target becomes 115 and the deadline lies 16 rounds ahead.
                Dim t6 As Integer = game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight
                If t6 > 16200 Then
                    t5 = CInt(t5 / 4)
                    t4 = CInt(t4 * 2.5)
                ElseIf t6 > 9800 Then
                    t5 = CInt(t5 / 3)
                    t4 = t4 * 2
                ElseIf t6 > 7200 Then
                    t5 = CInt(t5 / 2)
                    t4 = CInt(t4 * 1.66)
                ElseIf t6 > 5000 Then
                    t5 = CInt(t5 / 1.5)
                    t4 = CInt(t4 * 1.33)
                End If
                ' Keeps the rise at 1 or more after the division.
                If t5 < 1 Then t5 = 1
                t3 = t1 + t5
                deadline = game.Data.Round + t4
                data1 = t3.ToString
                DoCounter = True
            End If
            If AR = 53 Then
                t1 = MyLeaders
                ' The bands overlap as in the level types. 14 leaders use the first band, 20 the
                ' second, and 60 the third, which adds 1 more.
                If t1 < 15 Then t3 = t1 + Helper_RollDice(2, 1)
                If t1 >= 15 Then t3 = t1 + Helper_RollDice(3, 1)
                If t1 >= 50 Then t3 = t1 + Helper_RollDice(4, 1) + 1
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                data1 = t3.ToString
                DoCounter = True
            End If
            If AR = 54 Then
                t1 = MyPeaceRegimes
                t3 = t1 + 1
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                data1 = t3.ToString
                DoCounter = True
            End If
            'support better health/relations
            If AR = 55 Then
                t1 = MyAverageDipRelation
                t2 = Helper_RollDice(4, 1) + 2
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
            End If
            If AR = 56 Then
                'youre warmonger by supporting more war reasons to lower relation(s)
                t1 = Val(game.Data.StringListObj(ListTechlevel).GetData2(0, ActReg, 1, profile, 2)) 'check value
                t2 = Helper_RollDice(6, 3) + 6 'pressure chart
                t3 = t1 - CInt(t1 * t2 / 100)
                If t3 > 0 And game.Data.Round >= 20 Then
                    data1 = t3.ToString
                    t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                    deadline = game.Data.Round + t4
                    DoCounter = True
                End If
            End If
            'player asks for money
            If AR = 71 Then
                t1 = MyBP
                t2 = Helper_RollDice(6, 2) + 6 'pressure chart
                ' The money target is a rolled percentage on top of the current BP.
                t3 = t1 + CInt(t1 * t2 / 100)
                ValueAdjust = t3 - t1
                'adjust if higher than 100 but still depending on overall BP
                If ValueAdjust > 100 Then
                    If t1 > 2000 Then ValueAdjust = CInt(ValueAdjust * 0.8)
                    If t1 > 2750 Then ValueAdjust = CInt(ValueAdjust * 0.6)
                    If t1 > 3500 Then ValueAdjust = CInt(ValueAdjust * 0.5)
                    If t1 > 4250 Then ValueAdjust = CInt(ValueAdjust * 0.4)
                    If t1 > 5000 Then ValueAdjust = CInt(ValueAdjust * 0.4)
                    If t1 > 6500 Then ValueAdjust = CInt(ValueAdjust * 0.4)
                    If t1 > 8500 Then ValueAdjust = CInt(ValueAdjust * 0.4)
                    If ValueAdjust < 100 Then ValueAdjust = 100
                    t3 = t1 + ValueAdjust
                End If
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
            End If
            'player asks to advance levels
            If AR = 81 Then
                ' Tech, culture and admin compare the combined levels from the top against three
                ' bands: below 30, from 30 and from 50. The last matching band wins, so 40 uses
                ' the 30 band. Their deadline offset uses Helper_RollDice(4, 3).
                t1 = MyTechlevel
                If t1 < 30 Then t2 = (Helper_RollDice(20, 1) + 30)
                If t1 >= 30 Then t2 = (Helper_RollDice(15, 1) + 20)
                If t1 >= 50 Then t2 = (Helper_RollDice(10, 1) + 10)
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 3) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "Tech"
            End If

            If AR = 82 Then
                t1 = MyCultureLevel
                If t1 < 30 Then t2 = (Helper_RollDice(20, 1) + 30)
                If t1 >= 30 Then t2 = (Helper_RollDice(15, 1) + 20)
                If t1 >= 50 Then t2 = (Helper_RollDice(10, 1) + 10)
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 3) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "Civilisation"
            End If
            If AR = 83 Then
                t1 = MyAdminLevel
                If t1 < 30 Then t2 = (Helper_RollDice(20, 1) + 30)
                If t1 >= 30 Then t2 = (Helper_RollDice(15, 1) + 20)
                If t1 >= 50 Then t2 = (Helper_RollDice(10, 1) + 10)
                t3 = t1 + t2
                data1 = t3.ToString
                t4 = Helper_RollDice(4, 3) + 4 'months till deadline
                deadline = game.Data.Round + t4
                DoCounter = True
                keyname1 = "Admin"
            End If
            'player must defend a good cause
            If AR = 91 Then
                ' Type 91 repeats the linked-location scan of type 2 but collects regimes instead.
                ' The linked location's column 8 regime must be positive and differ from ActReg.
                ' Its regime index must be above 1, and its column 6 value positive. ActReg must
                ' be neither its "protector" nor its "master".
                Dim TmpSupporterlist As New SimpleList
                'find a supporter you share on the same location
                For x = 0 To game.Data.StringListObj(ListLocation).Length
                    z = Val(game.Data.StringListObj(ListLocation).Data(x, 0))
                    y = Val(game.Data.StringListObj(ListLocation).Data(x, 8)) 'owner
                    If y = ActReg Then
                        For v = 0 To game.Data.StringListObj(ListPlayerRel).Length
                            a = Val(game.Data.StringListObj(ListPlayerRel).Data(v, 0))
                            b = Val(game.Data.StringListObj(ListPlayerRel).Data(v, 1))
                            c = -1
                            If a = z Then
                                c = b
                            ElseIf b = z Then
                                c = a
                            End If
                            If c > 0 Then
                                d = Val(game.Data.StringListObj(ListLocation).GetData(0, c, 6)) 'locowner
                                CurRegime = Val(game.Data.StringListObj(ListLocation).GetData(0, c, 8))
                                ' IncludeThis is the "dipClear" entry between the two regimes. A
                                ' regime whose column 1 in the regime list is 1 has IncludeThis
                                ' forced to 1, so it can only qualify through RegimeRel = 1.
                                IncludeThis = Val(game.Data.StringListObj(ListRelation).GetData3(0, y, 1, CurRegime, 2, "dipClear", 3))
                                If CurRegime > 0 Then
                                    ar2 = game.HandyFunctionsObj.GetRegimeByID(CurRegime)
                                    CurLoc = CInt(Val(game.Data.StringListObj(ListRegime).GetData(0, CurRegime, 1)))
                                    If CurLoc = 1 Then IncludeThis = 1 'consider all us regimes 
                                    If d > 0 And ar2 > 1 And CurRegime <> ActReg Then
                                        af = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, CurRegime, 1, "protector", 2)))
                                        ae = CInt(Val(game.Data.StringListObj(ListTechlevel).GetData2(0, CurRegime, 1, "master", 2)))
                                        'skip if I am protector
                                        If ae <> ActReg And af <> ActReg Then
                                            ' A regime is added when the current regime's
                                            ' RegimeRel to it is 1 or its dipClear is below 1. A
                                            ' regime reached through several linked locations is
                                            ' added once per link.
                                            If game.Data.RegimeObj(game.Data.Turn).RegimeRel(ar2) = 1 Or IncludeThis < 1 Then
                                                TmpSupporterlist.Add(CurRegime, 10, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next

                If TmpSupporterlist.Counter > -1 Then
                    ' data1 carries the chosen regime's id and keyname1 its name. If no regime
                    ' qualified, type 91 is removed.
                    CurRegime = TmpSupporterlist.GetRandomIdbasedOnWeight()
                    ar2 = game.HandyFunctionsObj.GetRegimeByID(CurRegime)
                    data1 = CurRegime.ToString
                    keyname1 = game.Data.RegimeObj(ar2).Name
                    t4 = Helper_RollDice(4, 2) + 4 'months till deadline
                    deadline = game.Data.Round + t4
                    DoCounter = True
                End If
            End If

            'player asks to thank a monument
            If AR = 92 Then
                t1 = MyGrandMonuments
                t3 = t1 + 1
                ' Past six monuments, the target adds Helper_RollDice(2, 1) instead of a flat 1.
                If t1 > 6 Then t3 = t1 + Helper_RollDice(2, 1)
                t4 = Helper_RollDice(4, 3) + 4 'months till deadline
                deadline = game.Data.Round + t4
                data1 = t3.ToString
                DoCounter = True
                keyname1 = "Monument"
            End If

            ' Removing the failed id stops later passes from drawing it again in this call. The
            ' removal stays in the caller's list because DL is ByRef.
            If DoCounter = False Then
                DL.Remove(AR)
            End If
            ' Counts every pass, whether or not it set a demand.
            DoCounter2 += 1
        Loop
        'trigger
        If AR > 0 And DoCounter = True Then

            ' In mode 2 the deadline is first raised to at least six rounds ahead, then pushed
            ' four more. At round 30 a deadline of 33 becomes 36 and then 40, while 45 becomes 49.
            If mode = 2 Then
                If deadline < game.Data.Round + 6 Then
                    deadline = game.Data.Round + 6
                End If
                deadline = deadline + 4
            End If

            ' AR holds the last drawn type, and its outputs were set in that pass. If no pass set a
            ' demand, 0 is returned.
            Return AR
        End If
        Return 0
    End Function
End Class
