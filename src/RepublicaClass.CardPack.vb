' Works out how likely each card-pack row tagged 17 in column 12 is to be offered to the human
' regime whose turn it is. Unless asked only to calculate, it writes those weights back into the
' card table and advances a per-regime wait counter that grants card points. The function reads
' the regime's current system, its level and several regime scores from the regime string list.
' From these it builds a 0-100 relation score, a split of 100 across systems 1 to 9, and three
' five-level weight distributions, and returns them all as a SimpleStringList. The parameterless
' Sub runs the full update and discards that list.
Option Strict Off
Option Explicit On

Imports System.Math
Partial Public Class RepublicaClass

    ''' <summary>
    ''' Full run: neither calculation-only mode nor the per-system shares are requested, so the card
    ''' table and wait counter are updated.
    ''' </summary>
    Sub CheckRepublicaCard_CardPack()
        Dim thelist As SimpleStringList
        thelist = CheckRepublicaCard_CardPack(False, False)
    End Sub

    ''' <summary>
    ''' With justCalcNotExecute True, the returned list is built but card weights and the wait
    ''' counter are left untouched. The marking of tag-17 rows and the lookups below still run. With
    ''' neighbours True, nine share entries are appended.
    ''' </summary>
    Function CheckRepublicaCard_CardPack(Optional ByVal justCalcNotExecute As Boolean = False, Optional ByVal neighbours As Boolean = False) As SimpleStringList
        Dim z, k, currentSystem, currentSystemLevel As Integer
        Dim i As Integer
        Dim reg, cards, cardSystem As Integer
        Dim regime_d_data, dontaddhard As Integer
        Dim MaxTotal, toomuch, type As Integer
        Dim tempstring As String
        Dim retval As SimpleStringList
        Dim generator As Random
        Dim cardlist01 As Integer
        Dim regimeid As Integer
        Dim cardlist_CardPack As Integer
        Dim cardlist_Neighbors As Integer
        Dim cardlist_PoPs As Integer
        Dim myrels As Integer
        Dim cardlist_regimedata As Integer
        Dim cardlist_FactionData As Integer
        Dim cardlist_regime As Integer
        Dim cardlist_finance As Integer

        Dim AddIt As Boolean
        Dim dist() As Integer
        Dim CurrentAmount As Single
        Dim dist_neighbors() As Integer

        Dim Rel_Faction As Integer
        Dim Rel_Comp As Integer
        Dim Money As Integer
        Dim digits As Integer
        Dim rels As Integer
        Dim unrest, workers, pops, inequality As Integer
        Dim lobbyadd2 As Integer
        Dim oldRound As Integer
        Dim V As Integer
        Dim faktor As Integer
        Dim Lower_Round_Limit As Integer
        Dim ICrel As Integer
        Dim population As Integer
        Dim territory_data As Integer

        Dim datname As String
        Dim bl, Laws_data As Integer

        Dim tempList As SimpleList
        Dim EnactAdd As Integer
        Dim TempArray() As Integer
        Dim StillFloat As Single

        Dim invent As Integer

        Dim valueA, valueB, sizehex As Integer

        ' Each handle is a string-list index resolved from a numeric id under the SE_Data name.
        ' Every later read and write goes through these handles.
        datname = "SE_Data"
        cardlist_CardPack = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datname, 277, 0, 0))
        cardlist_regimedata = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datname, 345, 0, 0))
        myrels = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datname, 278, 0, 0))
        Laws_data = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datname, 188, 0, 0))
        cardlist_regime = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datname, 210, 0, 0))
        bl = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datname, 292, 0, 0))


        cardlist_FactionData = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        cardlist_finance = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datname, 200, 0, 0))
        cardlist_PoPs = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datname, 123, 0, 0))

        territory_data = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datname, 160, 0, 0))


        ' AI and sleeping regimes get an empty list before any table is touched.
        If game.Data.RegimeObj(game.Data.Turn).AI Then
            Return New SimpleStringList
        End If
        If game.Data.RegimeObj(game.Data.Turn).Sleep Then
            Return New SimpleStringList
        End If


        ' Column 10 is set to "1" on every tag-17 row. This happens in calculation-only mode too,
        ' so a preview still changes the table.
        For z = 0 To game.Data.StringListObj(cardlist_CardPack).Length
            cardlist01 = Val(game.Data.StringListObj(cardlist_CardPack).Data(z, 0))
            reg = Val(game.Data.StringListObj(cardlist_CardPack).Data(z, 12))


            If reg = 17 Then
                game.Data.StringListObj(cardlist_CardPack).Data(z, 10) = "1"
            End If
        Next

        generator = New Random(5531 + game.Data.Round + game.Data.GameID * 29)
        retval = New SimpleStringList

        regimeid = game.Data.RegimeObj(game.Data.Turn).id
        ' In rounds 0 and 1 a real run only primes the wait counter at 11 and returns an empty
        ' list. On the next real run the counter becomes 12, which reaches every round limit
        ' below, so card points are granted at once.
        If game.Data.Round < 2 And justCalcNotExecute = False Then
            game.Data.StringListObj(cardlist_regime).SetData2(0, regimeid, 1, "currentSystemPackWait", 2, 11, True)
            Return retval
        End If


        If game.Data.Turn = 2 Then i = i

        ' These three regime values drive everything below. currentSystem indexes TempArray, and
        ' currentSystemLevel picks the weight tables and the round limit.
        oldRound = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "currentSystemRounds", 2))
        currentSystemLevel = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "currentSystemLevel", 2))
        currentSystem = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "currentSystem", 2))

        ReDim dist(6)
        ReDim dist_neighbors(6)

        ' Base weights for card levels 1 to 5, index 0 unused. As the system level rises, weight
        ' moves from level 1 toward levels 2 to 4, and level 5 stays at zero.
        If currentSystemLevel <= 1 Then
            dist(1) = 300
            dist(2) = 85
            dist(3) = 10
            dist(4) = 5
            dist(5) = 0
        ElseIf currentSystemLevel <= 2 Then
            dist(1) = 266
            dist(2) = 100
            dist(3) = 23
            dist(4) = 8
            dist(5) = 0
        ElseIf currentSystemLevel <= 3 Then
            dist(1) = 233
            dist(2) = 115
            dist(3) = 36
            dist(4) = 12
            dist(5) = 0
        Else
            dist(1) = 200
            dist(2) = 130
            dist(3) = 50
            dist(4) = 15
            dist(5) = 0
        End If


        ' Second table, tilted further toward higher card levels. ICrel blends between this table
        ' and dist: 0 means dist alone, 100 means this table alone.
        If currentSystemLevel <= 1 Then
            dist_neighbors(1) = 200
            dist_neighbors(2) = 130
            dist_neighbors(3) = 50
            dist_neighbors(4) = 15
            dist_neighbors(5) = 0
        ElseIf currentSystemLevel <= 2 Then
            dist_neighbors(1) = 173
            dist_neighbors(2) = 130
            dist_neighbors(3) = 63
            dist_neighbors(4) = 15
            dist_neighbors(5) = 3
        ElseIf currentSystemLevel <= 3 Then
            dist_neighbors(1) = 146
            dist_neighbors(2) = 130
            dist_neighbors(3) = 90
            dist_neighbors(4) = 76
            dist_neighbors(5) = 6
        Else
            dist_neighbors(1) = 120
            dist_neighbors(2) = 130
            dist_neighbors(3) = 90
            dist_neighbors(4) = 50
            dist_neighbors(5) = 10
        End If


        ' ICrel is a relation score, mostly clamped to 0-100, measured differently per system.
        ' tempstring is its label. For a system with no branch, or system 9 before round 11, the
        ' label is empty or bare and ICrel stays 0.
        tempstring = ""
        ICrel = 0
        If game.Data.Round >= 1 Then
            If currentSystem = 1 Then
                ICrel = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "virtus", 2))
                ICrel = ICrel / 10
                tempstring = "Virtus"
            ElseIf currentSystem = 2 Then
                ICrel = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "qolRating", 2))
                ICrel = ICrel / 10
                tempstring = "Comparative QOL Rating"
            ElseIf currentSystem = 3 Then
                ICrel = Helper_CompuRelation(regimeid)
                tempstring = "Relation with Computer"
            ElseIf currentSystem = 4 Then ' party/leadership
                ' Averages column 1 of this regime's faction rows of types 4, 5, 6 or 8, scaled by
                ' 10. Example: values 3 and 5 give 80 over 2 rows, 80/2/45 = 0.889, so digits =
                ' 89.
                MaxTotal = 0
                toomuch = 0
                For z = 0 To game.Data.StringListObj(cardlist_FactionData).Length
                    regime_d_data = Val(game.Data.StringListObj(cardlist_FactionData).Data(z, 5))
                    If regime_d_data = regimeid Then
                        type = Val(game.Data.StringListObj(cardlist_FactionData).Data(z, 6))
                        If type >= 1 And type <= 10 Then
                            If type = 4 Or type = 5 Or type = 6 Or type = 8 Then
                                k = Val(game.Data.StringListObj(cardlist_FactionData).Data(z, 1))
                                MaxTotal += k * 10
                                toomuch += 1
                            End If
                        End If
                    End If
                Next z
                ' Forcing the count to at least 1 keeps the division defined when no row matches,
                ' giving 0.
                If toomuch < 1 Then toomuch = 1
                digits = 100 * (MaxTotal / toomuch / 45)
                If digits > 100 Then digits = 100
                ICrel = digits
                tempstring = "Leader Capacity Level"
            ElseIf currentSystem = 5 Then
                ' Rounded-up average of column 19 over this regime's faction rows of types 1 to
                ' 10.
                MaxTotal = 0
                toomuch = 0
                For z = 0 To game.Data.StringListObj(cardlist_FactionData).Length
                    regime_d_data = Val(game.Data.StringListObj(cardlist_FactionData).Data(z, 5))
                    If regime_d_data = regimeid Then
                        type = Val(game.Data.StringListObj(cardlist_FactionData).Data(z, 6))
                        If type >= 1 And type <= 10 Then
                            faktor = Val(game.Data.StringListObj(cardlist_FactionData).Data(z, 19)) 'leader loyalty
                            MaxTotal += faktor
                            toomuch += 1
                        End If
                    End If
                Next z
                If toomuch < 1 Then toomuch = 1
                MaxTotal = Ceiling(MaxTotal / toomuch)
                ICrel = MaxTotal
                tempstring = "Leader Loyalty"
            ElseIf currentSystem = 6 Then
                ' Rounded-up average of column 5 over finance rows belonging to this regime whose
                ' column 16 is at least 1.
                MaxTotal = 0
                toomuch = 0
                For z = 0 To game.Data.StringListObj(cardlist_finance).Length
                    Rel_Comp = Val(game.Data.StringListObj(cardlist_finance).Data(z, 3))
                    If Rel_Comp = regimeid Then
                        Rel_Faction = Val(game.Data.StringListObj(cardlist_finance).Data(z, 16))
                        If Rel_Faction >= 1 Then
                            regime_d_data = Val(game.Data.StringListObj(cardlist_finance).Data(z, 5))
                            MaxTotal += regime_d_data
                            toomuch += 1
                        End If
                    End If
                Next z
                If toomuch < 1 Then toomuch = 1
                MaxTotal = Ceiling(MaxTotal / toomuch)
                ICrel = MaxTotal
                tempstring = "Dynastic Factions Relation"
            ElseIf currentSystem = 7 Then 'unrest
                ' Unrest is averaged over territories weighted by workers plus pops, so populous
                ' areas count more.
                MaxTotal = 0
                toomuch = 0
                For z = 0 To game.Data.StringListObj(cardlist_PoPs).Length
                    Rel_Comp = Val(game.Data.StringListObj(cardlist_PoPs).Data(z, 8))
                    If Rel_Comp = regimeid Then
                        cardlist01 = Val(game.Data.StringListObj(cardlist_PoPs).Data(z, 0))
                        unrest = Val(game.Data.StringListObj(territory_data).GetData2(0, cardlist01, 1, "unrest", 2))
                        workers = Val(game.Data.StringListObj(territory_data).GetData2(0, cardlist01, 1, "worker", 2))
                        pops = Val(game.Data.StringListObj(territory_data).GetData2(0, cardlist01, 1, "pop", 2))
                        MaxTotal += unrest * (workers + pops)
                        toomuch += workers + pops
                    End If
                Next z
                If toomuch < 1 Then toomuch = 1
                MaxTotal = Ceiling(MaxTotal / toomuch)
                ' Average unrest up to 5 scores 100, and each point above 5 costs 5. Example:
                ' average 12 gives 7, then 35, then 65. Averages of 25 or more give 0.
                MaxTotal -= 5 : If 0 > MaxTotal Then MaxTotal = 0
                MaxTotal = 5 * MaxTotal
                MaxTotal = 100 - MaxTotal
                If MaxTotal < 0 Then MaxTotal = 0
                If MaxTotal > 100 Then MaxTotal = 100
                ICrel = MaxTotal
                tempstring = "Unrest"
            ElseIf currentSystem = 8 Then 'soldiers
                ' Reads this round's manpower figures from the per-round table, keyed by round and
                ' turn.
                MaxTotal = Val(game.Data.StringListObj(bl).GetData3(3, game.Data.Round, 1, game.Data.Turn, 2, "Total Manpower", 4))
                toomuch = Val(game.Data.StringListObj(bl).GetData3(3, game.Data.Round, 1, game.Data.Turn, 2, "Soldiers", 4))
                k = Val(game.Data.StringListObj(bl).GetData3(3, game.Data.Round, 1, game.Data.Turn, 2, "Recruits", 4))
                ' Soldiers plus recruits as a percent of total manpower, then scaled so that 15
                ' percent reaches 100. Example: 60 of 1000 gives 6, and 600/15 = 40.
                unrest = 100 * ((toomuch + k) / MaxTotal)
                workers = (100 * unrest) / 15 : If workers > 100 Then workers = 100
                ICrel = workers
                tempstring = "Percentage of Soldiers"
            ElseIf currentSystem = 9 And game.Data.Round >= 11 Then 'expansion rate
                ' Compares map size now with nine rounds earlier, which is why round 11 is
                ' required. Sizes are floored at 1 to keep the ratio defined.
                MaxTotal = Val(game.Data.StringListObj(bl).GetData3(3, game.Data.Round - 9, 1, game.Data.Turn, 2, "SizeHex", 4))
                toomuch = Val(game.Data.StringListObj(bl).GetData3(3, game.Data.Round, 1, game.Data.Turn, 2, "SizeHex", 4))
                If MaxTotal < 1 Then MaxTotal = 1
                If toomuch < 1 Then toomuch = 1

                If toomuch > MaxTotal Then 'actually expanded
                    ' k is the growth as a percent of the current size, times 10, capped at 100.
                    ' Example: size 90 then 100 gives k = 10, so ICrel = 100. Size 98 then 100
                    ' gives 20. A size that has not grown gives 0.
                    k = 100 * (MaxTotal / toomuch)
                    k = 100 - k 'now reverse so that the closer to a big expanse, the higher the value
                    unrest = Ceiling(100 * (k / 10)) : If unrest > 100 Then unrest = 100
                    ICrel = unrest
                Else
                    ICrel = 0
                End If
                tempstring = "Territorial Expansion"
            ElseIf currentSystem = 9 Then 'no rel to show
                tempstring = "Territorial Expansion"
            End If
        End If


        ' The first two entries always carry the label (code 5) and the relation score (code 4).
        ' Callers read these whatever the system.
        retval.Add(tempstring, 1, 5, 0, 0, 0, 0, False, False)
        retval.Add(ICrel.ToString, 1, 4, ICrel, 0, 0, 0, False, False)

        ReDim TempArray(9)


        ' Regime scores used to spread the 100 share points. rels holds virtus, Money meritocracy,
        ' unrest autocracy, workers democracy, sizehex technocracy and valueA violence. These
        ' locals are reused for unrelated purposes.
        rels = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "virtus", 2))
        Money = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "meritocracy", 2))
        unrest = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "autocracy", 2))
        workers = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "democracy", 2))
        inequality = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "inequalityScore", 2))
        sizehex = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "technocracyScore", 2))
        valueA = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "violencyScore", 2))

        For z = 0 To 9
            TempArray(z) = 0
        Next z
        ' With no current system, the list holds only the label and score rows, and in a real run
        ' no card weights are written.
        If currentSystem < 1 Then Return retval
        ' TempArray(1..9) is each system's share of 100 for card offers. It starts fully on the
        ' current system.
        TempArray(currentSystem) = 100
        ' In systems 1, 4 and 7, virtus below 850 moves up to 50 points to the next system.
        ' Example: virtus 750 gives 100 of 200, so 25 moves, leaving 75 and 25.
        If (currentSystem = 1 Or currentSystem = 4 Or currentSystem = 7) Then
            If rels < 850 Then
                pops = 850 - rels
                If pops > 200 Then pops = 200
                valueB = 50 * (pops / 200)
                TempArray(currentSystem) = 100 - valueB
                TempArray(currentSystem + 1) = valueB
            End If
        End If
        ' In systems 2, 5 and 8, virtus above 550 moves up to 50 points to the previous system, by
        ' the same 200-point scale.
        If (currentSystem = 2 Or currentSystem = 5 Or currentSystem = 8) Then
            If rels > 550 Then
                pops = rels - 550
                If pops > 200 Then pops = 200
                valueB = 50 * (pops / 200)
                TempArray(currentSystem) = 100 - valueB
                TempArray(currentSystem - 1) = valueB
            End If
        End If

        ' Meritocracy above 25 gives system 4 up to 50 points and scales the 1/2 pair down by the
        ' same percent. Example: 75/25 with meritocracy 45 gives 20, and the pair becomes 60/20.
        If currentSystem = 1 And Money > 25 Then
            pops = Money - 25
            If pops > 50 Then pops = 50
            TempArray(4) = pops
            TempArray(1) = TempArray(1) * (100 - pops) / 100
            TempArray(2) = TempArray(2) * (100 - pops) / 100
        End If
        If currentSystem = 7 And Money > 25 Then
            pops = Money - 25
            If pops > 50 Then pops = 50
            TempArray(4) = pops
            TempArray(7) = TempArray(7) * (100 - pops) / 100
            TempArray(8) = TempArray(8) * (100 - pops) / 100
        End If
        ' For system 4, democracy and then autocracy each claim two thirds of their excess,
        ' rounded. System 1's democracy share is also scaled by the autocracy percent, so the
        ' order of these blocks matters.
        If currentSystem = 4 And workers > 25 Then
            pops = workers - 25
            If pops > 50 Then pops = 50
            pops = CInt(pops * 0.66)
            TempArray(1) = pops
            TempArray(4) = TempArray(4) * (100 - pops) / 100
            TempArray(5) = TempArray(5) * (100 - pops) / 100
        End If
        If currentSystem = 4 And unrest > 25 Then
            pops = unrest - 25
            If pops > 50 Then pops = 50
            pops = CInt(pops * 0.66)
            TempArray(7) = pops
            TempArray(4) = TempArray(4) * (100 - pops) / 100
            TempArray(5) = TempArray(5) * (100 - pops) / 100
            TempArray(1) = TempArray(1) * (100 - pops) / 100
        End If

        ' Within each tier of three systems, a tier score moves its percent of the first system's
        ' share to the second, rounded up. Inequality moves 1 to 2, technocracy 4 to 5 and
        ' violence 7 to 8. Example: 60 with inequality 10 moves 6.
        If TempArray(1) > 0 And inequality > 0 Then
            If currentSystem >= 1 And currentSystem <= 3 Then
                unrest = Ceiling((TempArray(1) * inequality) / 100)
                TempArray(1) -= unrest : TempArray(2) += unrest
            End If
        End If
        If TempArray(4) > 0 And sizehex > 0 Then
            If currentSystem >= 4 And currentSystem <= 6 Then
                unrest = Ceiling((TempArray(4) * sizehex) / 100)
                TempArray(4) -= unrest : TempArray(5) += unrest
            End If
        End If
        If TempArray(7) > 0 And valueA > 0 Then
            If currentSystem >= 7 And currentSystem <= 9 Then
                unrest = Ceiling((TempArray(7) * valueA) / 100)
                TempArray(7) -= unrest : TempArray(8) += unrest
            End If
        End If
        ' Rounding can leave the total off 100. The loops below take one point from, or add one
        ' point to, each nonzero share in order from system 1 until the total is exactly 100. A
        ' cap of 200 passes bounds the work.
        unrest = 0
        For z = 1 To 9
            unrest += TempArray(z)
        Next z
        digits = 0

        If unrest > 100 Then
            Do Until unrest <= 100
                digits += 1
                For z = 1 To 9
                    If TempArray(z) > 0 Then
                        TempArray(z) -= 1
                        unrest -= 1
                        If unrest <= 100 Then Exit For
                    End If
                Next z
                If digits > 200 Then Exit Do
            Loop
        End If
        digits = 0
        If unrest < 100 Then
            Do Until unrest >= 100
                digits += 1
                For z = 1 To 9
                    If TempArray(z) > 0 Then
                        TempArray(z) += 1
                        unrest += 1
                        If unrest >= 100 Then Exit For
                    End If
                Next z
                If digits > 200 Then Exit Do
            Loop
        End If


        ' Pass 1 stores the base table, pass 2 the higher-level table, and pass 3 the blend by
        ' ICrel. Entries are keyed dontaddhard*100 + level, for example 301-305 for the blend.
        For dontaddhard = 1 To 3

            tempList = New SimpleList
            ' A leading zero entry fills index 0, so Weight(z) for z = 1 to 5 lines up with card
            ' levels 1 to 5.
            tempList.Add(0, 0, 0, 0, 0, 0, 0, True, False)
            For z = 1 To 5
                ' Linear blend. Example: level 1 with ICrel 40 gives 300*0.6 + 200*0.4 = 260 for
                ' card level 1.
                CurrentAmount = (dist(z) * (1 - ICrel / 100)) + (dist_neighbors(z) * (ICrel / 100))
                unrest = CurrentAmount
                If dontaddhard = 1 Then unrest = dist(z)
                If dontaddhard = 2 Then unrest = dist_neighbors(z)
                tempList.Add(z, unrest, 0, 0, 0, 0, 0, False, False)
            Next z

            ' Weights are converted by PercentifyReal1000s before they are read into the result.
            tempList.PercentifyReal1000s()
            For z = 1 To 5
                retval.Add((dontaddhard * 100 + z).ToString, 1, dontaddhard, z, tempList.Weight(z), 0, 0, False, False)
            Next
            tempList.DivideWeight(10)

        Next dontaddhard


        ' Entries a1 to a9 expose the final share per system, with codes 11 to 19.
        If neighbours = True Then
            For z = 1 To 9
                retval.Add("a" + z.ToString, 1, 10 + z, TempArray(z), 0, 0, 0, False, False)
            Next z
        End If

        ' Everything above this point is shared by previews and real runs. Only real runs continue
        ' to the writes below.
        If justCalcNotExecute = True Then Return retval

        For z = 0 To game.Data.StringListObj(cardlist_CardPack).Length
            cardlist01 = Val(game.Data.StringListObj(cardlist_CardPack).Data(z, 0))
            reg = Val(game.Data.StringListObj(cardlist_CardPack).Data(z, 12))


            If reg = 17 Then
                ' For each tag-17 card: column 29 together with column 37 decides eligibility.
                ' Column 37 is also checked as a regime feat id. Column 38 is the card's system,
                ' and column 39 its level, clamped to 1-5 to index the tables.
                cards = Val(game.Data.StringListObj(cardlist_CardPack).Data(z, 29))
                cardlist_neighbors = Val(game.Data.StringListObj(cardlist_CardPack).Data(z, 37))
                cardSystem = Val(game.Data.StringListObj(cardlist_CardPack).Data(z, 38))
                lobbyadd2 = Val(game.Data.StringListObj(cardlist_CardPack).Data(z, 39))
                If lobbyadd2 > 5 Then lobbyadd2 = 5
                If lobbyadd2 < 1 Then lobbyadd2 = 1
                AddIt = False
                If cards = 100 And cardlist_neighbors > 0 Then AddIt = True
                EnactAdd = 0
                ' Card weight = blended level weight times the system's share percent, times 10.
                ' Example: 260 with share 75 gives 195, so column 9 gets 1950.
                StillFloat = (dist(lobbyadd2) * (1 - ICrel / 100)) + (dist_neighbors(lobbyadd2) * (ICrel / 100))

                StillFloat = (StillFloat * TempArray(cardSystem)) / 100

                If StillFloat > 0 Then StillFloat = StillFloat
                EnactAdd = StillFloat * 10

                If AddIt = True Then

                    ' A card from another system keeps its weight only if it is the second system
                    ' of the current tier (2, 5 or 8). Its tier score divided by 15, truncated,
                    ' must also reach the last digit of column 37. Example: inequality 40 gives 2,
                    ' so digits 3 and up get 0.
                    If currentSystem <> cardSystem Then

                        population = cardlist_neighbors - 10 * CInt(Int(cardlist_neighbors / 10))

                        If currentSystem >= 1 And currentSystem <= 3 And inequality > 0 And cardSystem = 2 Then
                            If Int(inequality / 15) < population Then EnactAdd = 0
                        ElseIf currentSystem >= 4 And currentSystem <= 6 And sizehex > 0 And cardSystem = 5 Then
                            If Int(sizehex / 15) < population Then EnactAdd = 0
                        ElseIf currentSystem >= 7 And currentSystem <= 9 And valueA > 0 And cardSystem = 8 Then
                            If Int(valueA / 15) < population Then EnactAdd = 0
                        Else
                            EnactAdd = 0
                        End If

                    Else
                        EnactAdd = EnactAdd
                    End If

                    ' The last digit of column 37 is also a minimum system level. Example: 1234
                    ' needs currentSystemLevel 4 or more.
                    population = cardlist_neighbors - 10 * CInt(Int(cardlist_neighbors / 10))
                    If currentSystemLevel < population Then EnactAdd = 0

                    ' Weight is zeroed when the regime already holds the feat in column 37, or
                    ' when the card-count check for this card id returns at least one.
                    If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeid, cardlist_neighbors) > 0 Then EnactAdd = 0
                    If game.EventRelatedObj.CheckHardcoded_CardIdCount(cardlist01, -1) >= 1 Then EnactAdd = 0

                    EnactAdd = EnactAdd

                End If
                ' A nonzero UserDebugAct4 overrides every tag-17 card: 1000 for cards of that
                ' system, 0 for all others. It is cleared after the loop, so it affects one run
                ' only.
                If game.UserDebugAct4 > 0 Then
                    If game.UserDebugAct4 = cardSystem Then
                        EnactAdd = 1000
                    Else
                        EnactAdd = 0
                    End If
                End If

                ' Rows that fail the column 29/37 test keep their computed weight here. Only those
                ' that pass go through the zeroing rules and get column 15 set.
                game.Data.StringListObj(cardlist_CardPack).Data(z, 9) = EnactAdd.ToString

                If AddIt = True Then game.Data.StringListObj(cardlist_CardPack).Data(z, 15) = "1"


            End If
        Next z
        game.UserDebugAct4 = 0

        If game.Data.Turn = 2 Then i = i

        oldRound = Math.Max(oldRound, 1)

        ' Rounds between grants shrink with system level: 12 at level 0 or below, then 10, 8, 6,
        ' and 5 from level 4 up.
        Lower_Round_Limit = 12
        If currentSystemLevel = 1 Then Lower_Round_Limit = 10
        If currentSystemLevel = 2 Then Lower_Round_Limit = 8
        If currentSystemLevel = 3 Then Lower_Round_Limit = 6
        If currentSystemLevel >= 4 Then Lower_Round_Limit = 5

        ' The counter is floored at 0 and incremented once per real run. On reaching the limit it
        ' resets to 0 and the regime gains 4 polCardPoints. Example: at level 2, a stored 7
        ' becomes 8, which triggers the grant.
        V = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "currentSystemPackWait", 2))
        If V < 0 Then V = 0
        V += 1

        If V >= Lower_Round_Limit Then
            V = 0

            invent = Val(game.Data.StringListObj(cardlist_regime).GetData2(0, regimeid, 1, "polCardPoints", 2))
            invent += 4

            game.Data.StringListObj(cardlist_regime).SetData2(0, regimeid, 1, "polCardPoints", 2, invent, True)

        End If

        ' The counter is written back on every real run, whether or not points were granted.
        game.Data.StringListObj(cardlist_regime).SetData2(0, regimeid, 1, "currentSystemPackWait", 2, V, True)


        Return retval

    End Function


End Class
