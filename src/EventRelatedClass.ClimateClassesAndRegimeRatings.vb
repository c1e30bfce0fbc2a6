' Maps vegetation numbers to class names, picks a zone economy routine by game phase, and
' recomputes how the current regime rates against every ranked regime. Helper_RegimeRatings reads
' string lists from the SE_Data library and scores each rating column for every ranked regime. It
' spreads those scores over a band from 0 to 100 by sorted position and writes the current
' regime's result into the s4 list. It then stores population, zone and victory percentages for
' each ranked regime, pools them across diplomatic pacts, and may declare the current regime the
' winner. Ranked regimes are those whose s2 row has 1 in column 1.
Partial Public Class EventRelatedClass

    Function Helper_GetVegClass(ByVal vegNr As Integer) As String
        If vegNr = 1 Then
            Return "permafrost"
        ElseIf vegNr = 2 Then
            Return "subarctic"
        ElseIf vegNr <= 3 Then
            Return "dry"
        ElseIf vegNr >= 4 And vegNr <= 5 Then
            Return "arid"
        ElseIf vegNr >= 6 And vegNr <= 7 Then
            Return "wet"
        ElseIf vegNr = 8 Or vegNr = 21 Then
            Return "very wet"
        ElseIf vegNr = 11 Then
            Return "deep desert"
        ElseIf vegNr = 12 Then
            Return "waterless"
        Else
            Return ""
        End If
    End Function
    Function Helper_GetTemperatureClass(ByVal c As Integer) As String

    End Function
    Sub ExecMakeZoneEconomy(ByVal dataLib As String, ByVal dataId As Integer, ByVal free As Integer, ByVal gameSetup As Integer, ByVal datastring As String)
        Dim s1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 160, 0, 0))

        ' gameSetup 3 and 2 run the late and early setups. 1 runs the standard pass with its last
        ' flag True. Any other value runs it with False and then refreshes trade prices.
        If gameSetup = 3 Then 'this is only for the very late game setup
            DoZoneEconomyLate(dataLib, dataId)
        ElseIf gameSetup = 2 Then 'this is for the start of the game
            DoZoneEconomyEarly(dataLib, dataId)
        ElseIf gameSetup = 1 Then
            DoZoneEconomy(dataLib, dataId, free, True)
        Else
            DoZoneEconomy(dataLib, dataId, free, False)
            TradeNewPrices()
        End If

    End Sub
    Public Sub Helper_RegimeRatings()
        Dim dataLib As String = "SE_Data"
        ' Most lists below are looked up in SE_Data, so nothing is computed when that library is
        ' absent.
        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub
        Dim x As Integer
        Dim eva As Integer
        Dim regi As Integer
        Dim art As Integer
        Dim ha As Integer
        Dim seg As Integer
        Dim i1 As Integer
        Dim w As Integer
        Dim value0 As Integer
        Dim value1 As Integer
        Dim value2 As Integer
        Dim value3 As Integer
        Dim value4 As Integer
        Dim i As Integer
        Dim r As Integer
        Dim hh As Integer
        Dim hwx As Integer
        Dim hwy As Integer
        Dim nrOfColumns As Integer
        Dim id As Integer
        Dim girl As Integer
        Dim rank As Integer
        Dim prestige As Integer
        Dim girlssf As Integer
        Dim information As String

        ' Each list is located by number in its library through CheckStringlistID, and that result
        ' is turned into an index into StringListObj.
        Dim s5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim s4 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 210, 0, 0))
        Dim s6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        Dim s15 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))

        Dim s17 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0)) 'army type traits
        Dim s18 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        Dim s19 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0)) 'ambition traits
        Dim s20 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 160, 0, 0))
        Dim s21 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 256, 0, 0))
        Dim s22 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 257, 0, 0))

        s20 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 160, 0, 0))

        Dim s7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 275, 0, 0))
        Dim s8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 288, 0, 0))
        Dim s9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 291, 0, 0))
        Dim s13 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0)) 'officers
        Dim s14 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0)) 'meetings
        Dim s10 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0)) ' segments
        Dim s11 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0)) 'girl
        Dim s2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        Dim s12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 297, 0, 0))
        Dim s16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 228, 0, 0))

        Dim s22b As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 292, 0, 0))


        hwy = game.Data.MapObj(0).MapWidth
        hwx = game.Data.MapObj(0).MapHeight
        ' rank holds the current regime's id, not its index. Every per-column rating is written
        ' under this key.
        rank = game.Data.RegimeObj(game.Data.Turn).id

        'initialize 
        Dim b1 As New SimpleList
        ' Columns 1 to 21 are always scored. Column 22 is added only when politics is enabled.
        nrOfColumns = 21
        If game.EventRelatedObj.Helper_PolticsEnabled = True Then nrOfColumns = 22
        'determine value
        For x = 1 To nrOfColumns
            Dim reqField As String = ""
            Dim sInfo1 As String = ""
            value4 = 0
            Dim invertedScale As Boolean = False
            ' For columns 1 to 7, value4 is the s13 column whose numbers are averaged. For 8 to 16
            ' and 22, sInfo1 names the s4 field that is read. Columns 17 to 21 are computed from
            ' other lists below.
            If x = 1 Then
                reqField = "charismaRating"
                value4 = 37
            End If
            If x = 2 Then
                reqField = "seniorityRating"
                value4 = 34
            End If
            If x = 3 Then
                reqField = "ambitionRating"
                value4 = 47
            End If
            If x = 4 Then
                reqField = "loyaltyRating"
                value4 = 19
            End If

            If x = 5 Then
                reqField = "warRating"
                value4 = 36
            End If
            If x = 6 Then
                reqField = "ageRating"
                value4 = 16
                ' Age is the only column ranked in the opposite order, through the sort that
                ' follows the regime loop.
                invertedScale = True
            End If
            If x = 7 Then
                reqField = "willpowerRating"
                value4 = 39
            End If

            If x = 8 Then
                reqField = "popularityRating"
                sInfo1 = "popularity"
            End If
            If x = 9 Then
                reqField = "taxationRating"
                sInfo1 = "salesTax"
            End If
            If x = 10 Then
                reqField = "cultureRating"
                sInfo1 = "culture"
            End If
            If x = 11 Then
                reqField = "qolRating"
                sInfo1 = "qol"
            End If
            If x = 12 Then
                reqField = "techRating"
                sInfo1 = "tech"
            End If
            If x = 13 Then
                reqField = "wordRating"
                sInfo1 = "word"
            End If
            If x = 14 Then
                reqField = "sizeRating"
                sInfo1 = "size"
            End If
            If x = 15 Then
                reqField = "fearRating"
                sInfo1 = "fear"
            End If
            If x = 16 Then
                reqField = "workerPercentRating"
                sInfo1 = "workerPercent"
            End If
            If x = 17 Then
                reqField = "friendsRating"
            End If
            If x = 18 Then
                reqField = "tariffsRating"
            End If
            If x = 19 Then
                reqField = "modelCountRating"
            End If

            If x = 20 Then
                reqField = "casualtiesRating"
            End If

            If x = 21 Then
                reqField = "expanseRating"
            End If
            If x = 22 Then
                reqField = "virtusRating"
                sInfo1 = "virtus"
            End If
            ' These arrays have RegimeCounter + 1 slots and are recreated for each column, so
            ' officer sums start at zero every time.
            Dim sumValue(game.Data.RegimeCounter) As Integer
            Dim nrvalue(game.Data.RegimeCounter) As Integer
            b1 = New SimpleList
            Dim nrOfRanks As Integer = 0
            ' Only ranked regimes count in nrOfRanks and can enter b1. In b1, Id is the regime
            ' index and Weight is the raw value.
            For i = 0 To game.Data.RegimeCounter
                i1 = Val(game.Data.StringListObj(s2).GetData(0, game.Data.RegimeObj(i).id, 1))
                If i1 = 1 Then
                    nrOfRanks += 1
                    If x >= 1 And x <= 7 Then
                        ' This is a prestige-weighted average over the s13 rows whose column 5
                        ' matches the regime id. Example: values 60 and 30 with prestige 2 and 1
                        ' give 150 / 3 = 50. A regime with no rows or zero prestige adds no b1
                        ' entry but still counts in nrOfRanks.
                        For w = 0 To game.Data.StringListObj(s13).Length
                            If CInt(Val(game.Data.StringListObj(s13).Data(w, 5))) = game.Data.RegimeObj(i).id Then
                                girl = Val(game.Data.StringListObj(s13).Data(w, 0))
                                art = Val(game.Data.StringListObj(s13).Data(w, 6))
                                prestige = Helper_Get_Job_Prestige(art, girl, -1)
                                seg = Val(game.Data.StringListObj(s13).Data(w, value4))
                                sumValue(i) += seg * prestige
                                nrvalue(i) += prestige
                            End If
                        Next
                        If nrvalue(i) > 0 Then
                            eva = sumValue(i) / nrvalue(i)
                            b1.Add(i, eva)
                        End If
                    ElseIf x >= 8 And x <= 16 Then
                        ' Columns 8 to 16 and 22 take the raw value straight from the named s4
                        ' field of this regime.
                        eva = Val(game.Data.StringListObj(s4).GetData2(0, game.Data.RegimeObj(i).id, 1, sInfo1, 2))
                        b1.Add(i, eva)
                    ElseIf x = 22 Then
                        eva = Val(game.Data.StringListObj(s4).GetData2(0, game.Data.RegimeObj(i).id, 1, sInfo1, 2))
                        b1.Add(i, eva)
                    ElseIf x = 17 Then 'friends
                        ' This is a weighted average of column 3 over this regime's "relation"
                        ' rows in s7. Each row is weighted by CInt(10 / the other regime's s2
                        ' column 1 value): 1 weighs 10, 2 weighs 5, 4 weighs 2 (2.5 rounds to
                        ' even), and 20 or more weighs 0. With no weighted rows the score is 0.
                        value2 = 0
                        value3 = 0
                        For w = 0 To game.Data.StringListObj(s7).Length
                            seg = Val(game.Data.StringListObj(s7).Data(w, 0))

                            If seg = game.Data.RegimeObj(i).id Then
                                eva = Val(game.Data.StringListObj(s7).Data(w, 1))
                                information = game.Data.StringListObj(s7).Data(w, 2)
                                If information = "relation" Then
                                    value0 = Val(game.Data.StringListObj(s2).GetData(0, eva, 1))
                                    If value0 > 0 Then
                                        value1 = Val(game.Data.StringListObj(s7).Data(w, 3))
                                        value2 += value1 * CInt(10 / value0)
                                        value3 += CInt(10 / value0)
                                    End If
                                End If

                            End If
                        Next
                        If value3 > 0 Then
                            value2 = value2 / value3
                            b1.Add(i, value2)
                        Else
                            b1.Add(i, 0)
                        End If

                    ElseIf x = 18 Then 'friends negativ
                        value2 = 0
                        value3 = 0
                        For w = 0 To game.Data.StringListObj(s12).Length
                            seg = Val(game.Data.StringListObj(s12).Data(w, 0))

                            If seg = game.Data.RegimeObj(i).id Then
                                eva = Val(game.Data.StringListObj(s12).Data(w, 1))
                                value1 = Val(game.Data.StringListObj(s12).Data(w, 2))
                                ' value4 is reused here as scratch. The column index it held is
                                ' not needed for this column, and it is reset after scoring.
                                value4 = Val(game.Data.StringListObj(s12).Data(w, 3))

                                value0 = Val(game.Data.StringListObj(s2).GetData(0, eva, 1))
                                If value0 > 0 Then
                                    value1 = Val(game.Data.StringListObj(s12).Data(w, 2))
                                    ' The weighting is the same as for relations, but the averaged
                                    ' value is the sum of columns 2 and 3 of the s12 row.
                                    value2 += (value1 + value4) * CInt(10 / value0)
                                    value3 += CInt(10 / value0)
                                End If


                            End If
                        Next
                        If value3 > 0 Then
                            value2 = value2 / value3
                            b1.Add(i, value2)
                        Else
                            b1.Add(i, 0)
                        End If
                    ElseIf x = 19 Then 'weapons

                        ' This gathers into c1 the subformations of the regime's units that have
                        ' PreDef -1 and a historical unit whose variable 11 is at most 0. Each
                        ' subformation type is looked up in s16 by regime id (column 2) and type
                        ' id (column 5). It is kept only when column 0 is positive and column 9 is
                        ' not 1. The score is c1's entry count, or 0 when c1 is empty.
                        Dim c1 As New SimpleList
                        For w = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(w).PreDef = -1 And game.Data.UnitObj(w).Regime = i Then
                                girl = game.Data.UnitObj(w).Historical
                                If girl > -1 Then
                                    If game.Data.HistoricalUnitObj(girl).GiveHisVarValue(11) <= 0 Then
                                        For r = 0 To game.Data.UnitObj(w).SFCount
                                            girlssf = game.Data.UnitObj(w).SFList(r)
                                            girl = game.Data.SFTypeObj(game.Data.SFObj(girlssf).Type).Id
                                            eva = Val(game.Data.StringListObj(s16).GetData2(2, game.Data.RegimeObj(i).id, 5, girl, 0))
                                            seg = Val(game.Data.StringListObj(s16).GetData2(2, game.Data.RegimeObj(i).id, 5, girl, 9))

                                            If eva > 0 And Not seg = 1 Then

                                                c1.AddWeight(eva, 1)

                                            End If
                                        Next r
                                    End If
                                End If
                            End If
                        Next w
                        If c1.Counter > -1 Then
                            b1.Add(i, c1.Counter + 1)
                        Else
                            b1.Add(i, 0)
                        End If
                    ElseIf x = 20 Then 'friends negativ
                        value2 = 0
                        value3 = 0
                        For w = 0 To game.Data.StringListObj(s22b).Length
                            ' Here column 1 is compared with the regime index i, not with its id.
                            If CInt(Val(game.Data.StringListObj(s22b).Data(w, 1))) = i AndAlso game.Data.StringListObj(s22b).Data(w, 0) = "Casualties" AndAlso game.Data.StringListObj(s22b).Data(w, 2) = "Casualties" Then
                                eva = Val(game.Data.StringListObj(s22b).Data(w, 3))
                                value1 = Val(game.Data.StringListObj(s22b).Data(w, 4))
                                'you need to check if there is enough information
                                If eva >= game.Data.Round - 19 Then
                                    value0 = game.Data.Round - eva
                                    value0 = 100 - CInt(100 * value0 / 20)
                                    value2 += value1 * value0
                                    value3 += value0
                                End If
                            End If
                        Next
                        If value3 > 0 Then
                            value2 = value2 / value3
                            b1.Add(i, value2)
                        Else
                            b1.Add(i, 0)
                        End If
                    ElseIf x = 21 Then 'friends negativ
                        value2 = 0
                        value3 = 0
                        ' ha is the regime's current size from s4. Each past Size row contributes
                        ' current size minus recorded size, so growth gives a positive score.
                        ha = Val(game.Data.StringListObj(s4).GetData2(0, game.Data.RegimeObj(i).id, 1, "size", 2))
                        For w = 0 To game.Data.StringListObj(s22b).Length
                            If CInt(Val(game.Data.StringListObj(s22b).Data(w, 1))) = i AndAlso game.Data.StringListObj(s22b).Data(w, 0) = "National" AndAlso game.Data.StringListObj(s22b).Data(w, 2) = "Size" Then
                                eva = Val(game.Data.StringListObj(s22b).Data(w, 3))
                                value1 = Val(game.Data.StringListObj(s22b).Data(w, 4))
                                'you need to check if there is enough information
                                If eva < game.Data.Round And eva >= game.Data.Round - 20 Then
                                    value0 = game.Data.Round - eva
                                    value0 = 100 - CInt(100 * value0 / 21)
                                    value2 += (ha - value1) * 100 * value0
                                    value3 += 100 * value0
                                End If
                            End If
                        Next
                        If value3 > 0 Then
                            value2 = value2 / value3
                            b1.Add(i, value2)
                        Else
                            b1.Add(i, 0)
                        End If
                    End If
                End If

            Next i
            ' Sort and ReverseSort order entries by weight in opposite directions. That choice
            ' decides whether high raw values end up at the low or the high end of the band.
            If invertedScale = False Then
                b1.Sort()
            Else
                b1.ReverseSort()
            End If
            ' The band widens by 10 on each side for every extra ranked regime and is clamped to
            ' 0..100. Four ranked regimes give 20 to 80, and six or more give 0 to 100.
            Dim low As Integer = 50
            Dim high As Integer = 50
            low -= (nrOfRanks - 1) * 10
            high += (nrOfRanks - 1) * 10
            If low < 0 Then low = 0
            If high > 100 Then high = 100

            ' The first entry gets low and the last gets high. Middle entries get low + CInt((high
            ' - low) * (w + 1) / (Counter + 2)), so four entries in 20..80 score 20, 44, 56 and
            ' 80. A single entry gets the midpoint.
            For w = 0 To b1.Counter
                If b1.Counter > 0 Then
                    If w = 0 Then
                        b1.Data1(w) = low
                    ElseIf w = b1.Counter Then
                        b1.Data1(w) = high
                    Else
                        b1.Data1(w) = low + CInt((high - low) * (w + 1) / (b1.Counter + 2))
                    End If
                Else
                    b1.Data1(w) = CInt((low + high) / 2)
                End If
            Next
            value4 = 0
            eva = 0
            ' Entries with the same raw value as the current regime share the mean of their band
            ' scores. For example, a tie at positions scored 44 and 56 gives 50. If the current
            ' regime has no entry, the column is written as 0.
            w = b1.FindNr(game.Data.Turn, -1, -1, -1, -1, -1)
            value1 = 0
            If w > -1 Then
                For i1 = 0 To b1.Counter
                    If b1.Id(i1) = game.Data.Turn Or b1.Weight(i1) = b1.Weight(w) Then
                        value4 += b1.Data1(i1)
                        eva += 1
                    End If
                Next
                If eva > 0 Then
                    value1 = CInt(value4 / eva)
                End If
            End If

            game.Data.StringListObj(s4).SetData2(0, rank, 1, reqField, 2, value1, True)
        Next
        Dim val1(game.Data.RegimeCounter) As Integer
        Dim val2(game.Data.RegimeCounter) As Integer
        Dim val3(game.Data.RegimeCounter) As Integer
        Dim total As Integer = 0
        Dim total2 As Integer = 0
        ' This sums the pop and worker values, with negatives clamped to 0, of every s6 row with 1
        ' in column 1 into total. The same amount goes into val1 of the regime whose id is in
        ' column 8 when that regime exists. Rows without such a regime still count in total, so
        ' regime shares can add up to less than 1000.
        For w = 0 To game.Data.StringListObj(s6).Length
            id = Val(game.Data.StringListObj(s6).Data(w, 0)) 'girl
            regi = Val(game.Data.StringListObj(s6).Data(w, 1)) 'rank
            value1 = Val(game.Data.StringListObj(s6).Data(w, 8)) 'party
            If regi = 1 Then
                value4 = Val(game.Data.StringListObj(s20).GetData2(0, id, 1, "pop", 2))
                eva = Val(game.Data.StringListObj(s20).GetData2(0, id, 1, "worker", 2))
                If value4 < 0 Then value4 = 0
                If eva < 0 Then eva = 0
                total += value4 + eva
                If value1 > 0 Then
                    value2 = game.HandyFunctionsObj.GetRegimeByID(value1)
                    If value2 > -1 Then
                        val1(value2) += value4 + eva
                    End If
                End If
            End If


        Next
        ' Every non-sea hex counts in total2, and each one with an owner also counts in val2 under
        ' the owning regime index. Unowned land still counts toward the total.
        For r = 0 To game.Data.MapObj(0).MapWidth
            For hh = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(r, hh).LandscapeType).IsSea = False Then
                    total2 += 1
                    If game.Data.MapObj(0).HexObj(r, hh).Regime > -1 Then
                        val2(game.Data.MapObj(0).HexObj(r, hh).Regime) += 1
                    End If
                End If
            Next
        Next

        ' These floors of 1 prevent division by zero when there is no population or no land.
        If total < 1 Then total = 1
        If total2 < 1 Then total2 = 1
        For w = 0 To game.Data.StringListObj(s2).Length
            id = Val(game.Data.StringListObj(s2).Data(w, 0)) 'id
            regi = Val(game.Data.StringListObj(s2).Data(w, 1))
            If regi = 1 Then 'see if it has a rank
                value2 = game.HandyFunctionsObj.GetRegimeByID(id)
                If value2 > -1 Then
                    ' Shares are stored in tenths of a percent. Example: 250 of 1000 population
                    ' gives 250, 30 of 200 land hexes gives 150, and victoryScore is CInt((250 +
                    ' 150) / 2) = 200.
                    value4 = 1000 * val1(value2) / total
                    game.Data.StringListObj(s4).SetData2(0, id, 1, "populationPercentage", 2, value4, True)

                    eva = 1000 * val2(value2) / total2

                    game.Data.StringListObj(s4).SetData2(0, id, 1, "zonePercentage", 2, eva, True)
                    value4 = CInt((value4 + eva) / 2)
                    game.Data.StringListObj(s4).SetData2(0, id, 1, "victoryScore", 2, value4, True)
                End If
            End If
        Next
        Dim b2 As SimpleList
        Dim b3 As SimpleList
        b1 = New SimpleList
        b2 = New SimpleList
        b3 = New SimpleList
        ' b2 holds each ranked regime's index as Id, victoryScore as Weight, and the population
        ' and zone percentages as Data1 and Data2, read back from s4.
        For w = 0 To game.Data.StringListObj(s2).Length
            id = Val(game.Data.StringListObj(s2).Data(w, 0)) 'id
            regi = Val(game.Data.StringListObj(s2).Data(w, 1))
            If regi = 1 Then 'see if it has a rank
                value2 = game.HandyFunctionsObj.GetRegimeByID(id)
                If value2 > -1 Then
                    value4 = Val(game.Data.StringListObj(s4).GetData2(0, id, 1, "populationPercentage", 2))
                    eva = Val(game.Data.StringListObj(s4).GetData2(0, id, 1, "zonePercentage", 2))
                    value1 = Val(game.Data.StringListObj(s4).GetData2(0, id, 1, "victoryScore", 2))
                    b2.Add(value2, value1, value4, eva, 0, 0, 0)
                End If
            End If
        Next
        b2.ReverseSort()
        ' Each regime is copied into b3. Right after that copy, the scores of every other regime
        ' whose s7 dippact value from this regime to that one is 3 or more are added to it. The
        ' Add must come first because the sums target b3.Counter, which is the entry just added.
        For r = 0 To b2.Counter
            w = game.Data.RegimeObj(b2.Id(r)).id
            b1.Add(b2.Id(r), b2.Weight(r), b2.Data1(r), b2.Data2(r), 0, 0, 0, False)
            b3.Add(b2.Id(r), b2.Weight(r), b2.Data1(r), b2.Data2(r), 0, 0, 0, False)
            For i = 0 To b2.Counter
                If Not r = i Then
                    hh = game.Data.RegimeObj(b2.Id(i)).id
                    value2 = Val(game.Data.StringListObj(s7).GetData3(0, w, 1, hh, 2, "dippact", 3))
                    If value2 >= 3 Then
                        b3.Weight(b3.Counter) += b2.Weight(i)
                        b3.Data1(b3.Counter) += b2.Data1(i)
                        b3.Data2(b3.Counter) += b2.Data2(i)
                    End If
                End If
            Next
        Next
        b3.ReverseSort()

        ' The win threshold defaults to 500, which is half of the 1000 scale. It is replaced by
        ' ten times the s5 value in the row keyed 123, at the column given by the row keyed 79,
        ' when that value is positive.
        id = 500
        value4 = Val(game.Data.StringListObj(s5).GetData(0, 79, 2))
        eva = Val(game.Data.StringListObj(s5).GetData(0, 123, value4))
        If eva > 0 Then id = eva * 10
        ' The current regime wins only while Winner is -1, when its pooled score tops b3 and
        ' exceeds the threshold. Every other bloc within 250 of it must also be a dippact partner
        ' at level 3 or more. Example: with threshold 500, own score 620 and a rival at 400
        ' without a pact, the gap of 220 is under 250, so there is no win.
        If b3.Counter > -1 And game.Data.Winner = -1 Then
            If b3.Id(0) = game.Data.Turn Then
                eva = 0
                If b3.Weight(0) > id Then
                    eva = 1
                    For i = 0 To b3.Counter
                        If Not i = 0 Then
                            hh = game.Data.RegimeObj(b3.Id(i)).id
                            value2 = Val(game.Data.StringListObj(s7).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, hh, 2, "dippact", 3))
                            If b3.Weight(0) - b3.Weight(i) < 250 And value2 < 3 Then
                                eva = 0
                            End If
                        End If
                    Next
                End If
                If eva = 1 Then
                    ExecSetWinner(game.Data.Turn, 0, 0, 0, "")
                End If
            End If
        End If
    End Sub

End Class
