' Charges each turn's upkeep for a regime's active laws and flags some laws to go nominal when
' funds fall short, plus helpers for per-law cost, a single law's minimum upkeep and whether a law
' is in effect. ChargeCostsForLaws reads the law-impact table and groups the current regime's
' active laws by type: 1 costs BP, 2 costs PP and 3 costs credits. For each group it computes a
' charge from available funds, applies floors and caps, deducts it and records it under lawcost_*.
' It then rolls nominal flags and adds report rows and one detailed report. Helper_GetLawCost
' supplies every law's percentage weight to both ChargeCostsForLaws and Helper_GetMinimumLawCost,
' and all methods share string lists located through CheckStringlistID.
Option Strict Off
Option Explicit On


Partial Public Class RepublicaClass
    

    ''' <summary>
    ''' Runs for the regime whose turn it is. Types are handled in the order BP, PP, credits, and
    ''' each group with at least one active law adds one report row and one paragraph to the
    ''' detailed report.
    ''' </summary>
    Public Sub ChargeCostsForLaws()
        Dim regimeSLstring As String = "SE_Politics"
        Dim dataSLstring As String = "SE_Data"
        ' Every lookup and write below is keyed by this regime id, so calling this outside the
        ' regime's own turn would charge the wrong regime.
        Dim myRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim statSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))
        Dim dataSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataSLstring, 200, 0, 0))
        Dim cyclesSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataSLstring, 143, 0, 0))
        Dim poptaskSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataSLstring, 210, 0, 0))
        Dim advsyndicateSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataSLstring, 306, 0, 0))
        Dim laws As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(regimeSLstring, 572, 0, 0))
        Dim lawimpact As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(regimeSLstring, 573, 0, 0))
        Dim facSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 169, 0, 0))
        Dim terrSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 168, 0, 0))
        Dim reportSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 372, 0, 0))
        Dim resSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 255, 0, 0))
        Dim popSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 289, 0, 0))
        Dim fedsyndicateSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 123, 0, 0))
        Dim regionSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 160, 0, 0))

        ' Makes sure the law-impact list has columns up to index 9 before any row is read or
        ' written. Tables created before those columns existed are widened here.
        If game.Data.StringListObj(lawimpact).Width < 9 Then
            game.Data.StringListObj(lawimpact).AddCol(8, "NomNow")
        End If
        If game.Data.StringListObj(lawimpact).Width < 10 Then
            game.Data.StringListObj(lawimpact).AddCol(9, "NomEndTurn")
        End If

        ' Resets all three recorded law costs to 0 first, so a type with no active laws still
        ' reports 0 this turn instead of last turn's value.
        game.Data.StringListObj(poptaskSL).SetData2(0, myRegimeID, 1, "lawcost_bp", 2, 0, True)
        game.Data.StringListObj(poptaskSL).SetData2(0, myRegimeID, 1, "lawcost_pp", 2, 0, True)
        game.Data.StringListObj(poptaskSL).SetData2(0, myRegimeID, 1, "lawcost_crd", 2, 0, True)

        Dim status As Integer
        Dim typ As String
        Dim abstract As String
        Dim sum As Integer
        Dim myLaw As Integer
        Dim lawid As Integer
        Dim lawtyp As Integer
        Dim lawQtyCat As Integer
        Dim i As Integer
        Dim b As Integer
        Dim f As Single
        ' Indexed by law type, and only slots 1 to 3 are filled. Each list holds law id as key and
        ' cost percentage as weight.
        Dim typSpecific(3) As SimpleList
        Dim no As Integer
        Dim aktCost As Integer = 0
        Dim myFactor As Single
        Dim prevFunds As Integer
        Dim chgFunds As Integer
        Dim kk As Integer
        Dim nomCount As Integer
        Dim avgTechs As Integer
        Dim regWeight As Integer
        Dim finalReportString As String = ""


        For i = 1 To 3
            typSpecific(i) = New SimpleList
        Next i

        ' The apparatchik value per thousand scales the extra worker weight added per region in
        ' the credits branch. A value of 0 or less adds nothing.
        Dim bpBonus As Integer = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "apparatchik", 2)))
        Dim havePolAcademy As Boolean = False
        Dim aktRep As Integer = 0
        Dim aktDiscount As Integer = 0
        ' When the regime has feat 516, every law's percentage cost is cut to 60%, rounded up.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(myRegimeID, 516) > 0 Then havePolAcademy = True
        ' aktRep is still 0 here, so this scans every row of the law-impact list, up to and
        ' including Length.
        For b = aktRep To game.Data.StringListObj(lawimpact).Length
            myLaw = CInt(Val(game.Data.StringListObj(lawimpact).Data(b, 1)))
            If myLaw = myRegimeID Then
                status = CInt(Val(game.Data.StringListObj(lawimpact).Data(b, 2)))
                ' Only rows with status 1 count as active. Other statuses cost nothing.
                If status = 1 Then
                    lawid = CInt(Val(game.Data.StringListObj(lawimpact).Data(b, 0)))
                    ' The law type comes from column 11 of the laws list row for this law id, and
                    ' the quantity category from column 12. Types outside 1 to 3 are skipped.
                    lawtyp = CInt(Val(game.Data.StringListObj(laws).GetData(0, lawid, 11)))
                    If lawtyp >= 1 And lawtyp <= 3 Then
                        lawQtyCat = CInt(Val(game.Data.StringListObj(laws).GetData(0, lawid, 12)))
                        sum = Helper_GetLawCost(lawtyp, lawQtyCat)
                        ' Math.Ceiling keeps the reduced cost from rounding down, for example 10
                        ' becomes 6 and 7 becomes 5 (from 4.2).
                        If havePolAcademy = True Then sum = Math.Ceiling(sum * 0.6)
                        typSpecific(lawtyp).Add(lawid, sum, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next b
        ' The stat value is scaled so that 1000 or less gives 1, then square-rooted and capped at
        ' 3. For example, 4000 gives f = 2, and 9000 or more gives 3. f multiplies the credits
        ' minimum below.
        f = CInt(Val(game.Data.StringListObj(statSL).GetData(0, 51, 2))) / 1000
        If f < 1 Then f = 1
        f = CSng(Math.Sqrt(f))
        If f > 3 Then f = 3
        typ = ""
        abstract = ""
        For i = 1 To 3
            ' Counter is the last used index, so -1 means no active law of this type and the whole
            ' block, report line included, is skipped.
            If typSpecific(i).Counter > -1 Then
                typ = ""
                typ = typ & typSpecific(i).Counter + 1 & " Laws are active that cost "
                If i = 1 Then typ = typ & "BP"
                If i = 2 Then typ = typ & "PP"
                If i = 3 Then typ = typ & "Credits"
                typ = typ & ". "
                Dim myMod As Single = 1
                ' Percentages combine multiplicatively, not additively. For example, laws costing
                ' 10 and 20 leave 0.9 × 0.8 = 0.72 of the funds, a 28% charge.
                For no = typSpecific(i).Counter To 0 Step -1
                    aktRep = 100 - typSpecific(i).Weight(no)
                    myMod = myMod * (aktRep / 100)
                Next no
                If myMod < 0 Then myMod = 0
                If myMod > 1 Then myMod = 1
                ' roundFactor keeps the unadjusted kept fraction, because myMod may be pushed
                ' toward 1 in the credits branch while the region discount below needs the
                ' original value.
                Dim roundFactor As Single = myMod
                Dim aktLaw As Integer = 0
                Dim aktCosts As Integer = 0
                Dim aktReserves As Integer = 0
                Dim minus As Integer = 0
                ' rest is the charged percentage shown in the report. It is 28 for the example
                ' above, and it is recomputed from the real charge before use.
                aktRep = CInt(myMod * 100)
                Dim rest As Integer = 100 - aktRep
                Dim myRegID As Integer = 0
                Dim costFunds As Integer
                Dim freeFunds As Integer
                If i = 1 Then myRegID = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "bp", 2))) ' avaiable Funds
                If i = 2 Then myRegID = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "PPGain", 2))) ' avaiable Funds
                prevFunds = myRegID
                Dim allFunds As Integer
                If i = 3 Then
                    ' Available credits are the regime's credits minus the credits held in the
                    ' resource list. The full credit total is kept separately as costFunds.
                    myRegID = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "credits", 2))) - CInt(Val(game.Data.StringListObj(resSL).GetData2(0, myRegimeID, 1, "credits", 2))) ' avaiable Funds
                    costFunds = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "credits", 2))) ' dedicated Funds
                    myRegID = Math.Max(myRegID, 0)
                    costFunds = Math.Max(costFunds, 0)
                    ' If the available credits are under about half of the total, the charge is
                    ' taken from the total instead, but with myMod moved halfway to 1 twice. This
                    ' cuts the charged fraction to a quarter: 0.72 becomes 0.86, then 0.93. The
                    ' displayed rest is only halved.
                    If CInt(myRegID * myMod) < CInt(costFunds * 0.5 * myMod) Then
                        myRegID = costFunds
                        myMod = (1 + myMod) / 2
                        myMod = (1 + myMod) / 2
                        rest = CInt(rest / 2)
                    End If
                    If myRegID < 0 Then myRegID = 0
                    ' Base charge is the part of the funds not kept. For example, 1000 credits
                    ' with myMod 0.72 gives 280. allFunds remembers it for the half floor below.
                    minus = myRegID - CInt(myRegID * myMod)
                    allFunds = minus
                    prevFunds = myRegID
                    Dim capFactor As Integer = 0
                    Dim weightFactor As Integer = 0
                    Dim drivenAdvByFeds As Integer = 0
                    Dim advperDay As Integer = 0
                    ' Sums, over every region whose federation row (column 8) belongs to this
                    ' regime, a worker-and-tech weight and ten times the region's private credit
                    ' growth.
                    For aktRep = 0 To game.Data.StringListObj(fedsyndicateSL).Length
                        If CInt(Val(game.Data.StringListObj(fedsyndicateSL).Data(aktRep, 8))) = myRegimeID Then
                            aktLaw = CInt(Val(game.Data.StringListObj(fedsyndicateSL).Data(aktRep, 0)))
                            no = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "privateCreditsGrowth", 2))) ' credits
                            aktCosts = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "pop", 2))) ' pop
                            aktReserves = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "worker", 2))) ' worker
                            aktDiscount = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "workerHapiness", 2))) ' trueworker
                            avgTechs = CInt(Val(game.Data.StringListObj(popSL).GetData(0, aktLaw, 2))) ' avg mono techs
                            ' A region's weight is its workers times its average techs, and the
                            ' optional apparatchik bonus adds to it. For example, bonus 500, 10
                            ' workers and 2 techs add ceiling(0.5 × 10 × 18) = 90.
                            regWeight = avgTechs * aktReserves
                            advperDay += aktReserves + aktCosts
                            If bpBonus > 0 Then
                                myFactor = 1
                                myFactor = bpBonus / 1000
                                kk = CInt(Math.Ceiling(myFactor * aktReserves * (Math.Max(1.1, avgTechs) * 9)))
                                regWeight += kk
                            End If
                            weightFactor = weightFactor + regWeight
                            capFactor = capFactor + no * 10
                        End If
                    Next aktRep
                    ' Both sums are scaled down by 10. CInt rounds halves to even.
                    weightFactor = CInt(weightFactor / 10)
                    capFactor = CInt(capFactor / 10)
                    myFactor = roundFactor
                    ' In VB, And binds tighter than Or, so this runs whenever weightFactor is
                    ' positive, or when capFactor is positive and the kept fraction lies in [0,
                    ' 1).
                    If (weightFactor > 0) Or (capFactor > 0) And (myFactor < 1) And (myFactor >= 0) Then
                        weightFactor = weightFactor * 2
                        capFactor = CInt(capFactor / 2)
                        aktDiscount = Math.Max(weightFactor, capFactor)
                        aktDiscount = CInt(aktDiscount * (1 - myFactor))
                        ' The charge is first capped by the larger of twice the weight and half
                        ' the capacity, scaled by the charged fraction (1 - myFactor).
                        If minus > aktDiscount Then minus = aktDiscount
                        weightFactor = CInt(weightFactor / 4)
                        capFactor = CInt(capFactor / 4)
                        aktDiscount = Math.Max(weightFactor, capFactor)
                        aktDiscount = CInt(aktDiscount * (1 - myFactor))
                        ' It is then raised to a quarter of those same values, scaled the same
                        ' way. Finally it is never allowed below half the base charge. For
                        ' example, base 280 with weight 100, capacity 50 and fraction 0.28 caps at
                        ' 56, then rises to 140.
                        If aktDiscount > minus Then minus = aktDiscount
                        If CInt(allFunds / 2) > minus Then minus = CInt(allFunds / 2)
                    End If

                    ' Every credit group pays at least 40 × f per active law. For example, f = 2
                    ' with three laws gives 240, even when that exceeds the available credits.
                    kk = CInt(40 * f * (typSpecific(i).Counter + 1))
                    If kk > minus Then minus = kk
                    ' rest now holds the real charge as a percentage of the funds base, and it can
                    ' exceed 100 when the floors outgrow the funds. Math.Max guards against
                    ' dividing by zero.
                    rest = CInt(minus / Math.Max(1, myRegID) * 100)


                    myRegID = myRegID - minus
                    If myRegID < 0 Then myRegID = 0
                Else
                    ' For BP and PP the base charge is simply the unkept fraction of BP or PP
                    ' gain.
                    If myRegID < 0 Then myRegID = 0
                    minus = myRegID - CInt(myRegID * myMod)
                    If i = 1 Then
                        aktCosts = 0
                        aktReserves = 0
                        ' The BP floor grows with the regime's total population plus workers
                        ' across its federation regions.
                        For aktRep = 0 To game.Data.StringListObj(fedsyndicateSL).Length
                            If CInt(Val(game.Data.StringListObj(fedsyndicateSL).Data(aktRep, 8))) = myRegimeID Then
                                aktLaw = CInt(Val(game.Data.StringListObj(fedsyndicateSL).Data(aktRep, 0)))
                                aktDiscount = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "pop", 2))) ' pop
                                aktReserves = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "worker", 2))) ' worker
                                aktCosts += aktDiscount
                                aktCosts += aktReserves
                            End If
                        Next aktRep
                        aktLaw = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "adminLevel", 2))) ' adminlevel
                        If aktLaw > 0 Then
                            ' The floor is (pop+workers)/40 × adminLevel²/10 × number of BP laws.
                            ' For example, 4000 with adminLevel 3 and one law gives 90.
                            kk = CInt((aktCosts / 40) * (Math.Max(1, aktLaw) * Math.Max(1, aktLaw) / 10)) * (typSpecific(i).Counter + 1)
                            ' After a hard cap at 250, each band above 200, 150, 100 and 50 is
                            ' compressed in turn. For example, 90 becomes 82, and the cap of 250
                            ' ends at 125 (250→210→174→144→125).
                            If kk > 250 Then kk = 250
                            If kk > 200 Then kk = CInt(200 + (kk - 200) * 0.2)
                            If kk > 150 Then kk = CInt(150 + (kk - 150) * 0.4)
                            If kk > 100 Then kk = CInt(100 + (kk - 100) * 0.6)
                            If kk > 50 Then kk = CInt(50 + (kk - 50) * 0.8)
                            If minus < kk Then minus = kk
                        End If
                        ' The whole BP charge, base or floor, is halved and rounded up.
                        minus = CInt(Math.Ceiling(minus / 2))
                    End If
                    If i = 2 Then
                        aktCosts = 0
                        For aktRep = 0 To typSpecific(i).Counter
                            ' PP laws cost at least 1 PP each, or 2 when the law's percentage is
                            ' 20 or more.
                            If typSpecific(i).Weight(aktRep) >= 20 Then aktCosts += 2 Else aktCosts += 1
                        Next aktRep
                        If aktCosts > minus Then minus = aktCosts
                    End If
                    rest = CInt(minus / Math.Max(1, myRegID) * 100)
                    myRegID = myRegID - minus
                    If myRegID < 0 Then myRegID = 0
                End If
                If i = 1 Then game.Data.StringListObj(poptaskSL).SetData2(0, myRegimeID, 1, "bp", 2, myRegID, False)
                ' PP is deducted from the regime's research points, not from the PPGain value the
                ' charge was based on.
                If i = 2 Then game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - minus
                ' This clamp runs for every type, so research points that are already negative are
                ' reset to 0 even on a BP or credits pass.
                If game.Data.RegimeObj(game.Data.Turn).ResPts < 0 Then game.Data.RegimeObj(game.Data.Turn).ResPts = 0
                If i = 3 Then
                    ' Credits are deducted from the full credit total even when the charge was
                    ' based on the available part, and the total never goes below 0.
                    costFunds = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "credits", 2))) - minus
                    costFunds = Math.Max(0, costFunds)
                    game.Data.StringListObj(poptaskSL).SetData2(0, myRegimeID, 1, "credits", 2, costFunds, False)
                End If
                If rest < 0 Then rest = 0
                If rest > 100 Then
                    typ = typ & " This would cost us more than " & rest.ToString & "%"
                Else
                    typ = typ & " This cost us " & rest.ToString & "%"
                End If
                If i = 1 Then
                    typ = typ & " BP (" & minus.ToString & " BP to be precise)."
                    game.Data.StringListObj(poptaskSL).SetData2(0, myRegimeID, 1, "lawcost_bp", 2, minus, True)
                End If
                If i = 2 Then
                    typ = typ & " PP (" & minus.ToString & " PP to be precise)."
                    game.Data.StringListObj(poptaskSL).SetData2(0, myRegimeID, 1, "lawcost_pp", 2, minus, True)
                End If
                If i = 3 Then
                    typ = typ & " Credits (" & minus.ToString & " Crd to be precise)."
                    game.Data.StringListObj(poptaskSL).SetData2(0, myRegimeID, 1, "lawcost_crd", 2, minus, True)
                End If
                kk = 0
                ' The nominal chance grows as the charge exceeds the funds. For example, rest 200
                ' gives 100 - 50 = 50%, and rest 125 gives 20%. At 100 or less the chance is 0.
                If rest > 100 Then
                    kk = 100 - CInt(100 / rest * 100)
                    If kk < 0 Then kk = 0
                    If kk > 100 Then kk = 100
                Else
                    kk = 0
                End If
                nomCount = 0
                ' Rolls once for every active law of this type. Next(0, 100) returns 0 to 99, so
                ' with kk = 0 every law is set to "0", which clears flags left from earlier turns.
                For b = 0 To game.Data.StringListObj(lawimpact).Length
                    myLaw = CInt(Val(game.Data.StringListObj(lawimpact).Data(b, 1)))
                    If myLaw = myRegimeID Then
                        status = CInt(Val(game.Data.StringListObj(lawimpact).Data(b, 2)))
                        If status = 1 Then
                            lawid = CInt(Val(game.Data.StringListObj(lawimpact).Data(b, 0)))
                            lawQtyCat = CInt(Val(game.Data.StringListObj(laws).GetData(0, lawid, 9)))
                            lawtyp = CInt(Val(game.Data.StringListObj(laws).GetData(0, lawid, 11)))
                            If lawtyp = i Then
                                If DrawMod.RandyNumber.Next(0, 100) < kk Then
                                    game.Data.StringListObj(lawimpact).Data(b, 10) = "1"
                                    nomCount = nomCount + 1
                                Else
                                    game.Data.StringListObj(lawimpact).Data(b, 10) = "0"
                                End If
                            End If
                        End If
                    End If
                Next b
                ' aktCosts keeps the full charge for the report, while minus is cut back to the
                ' funds that were actually there.
                aktCosts = minus
                If minus > prevFunds Then minus = prevFunds
                If rest > 100 Or nomCount > 0 Then
                    typ = typ & " We did not have enough funding to pay Upkeep for all Laws."
                End If
                If ((nomCount > 0) Or (rest > 100)) And (kk > 0) Then
                    typ = typ & " " & nomCount.ToString & " Laws will turn Nominal at end turn. Nominal Chance for each Law was: " & kk.ToString & "%."
                End If
                If i = 1 Then
                    ' The report row holds the regime, a per-type code (31, 32, 33), the message,
                    ' "0", the capped charge and the full charge, padded with empty fields.
                    game.Data.StringListObj(reportSL).AddRowWithData(myRegimeID.ToString, "31", typ, "0", minus.ToString, aktCosts.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
                If i = 2 Then
                    game.Data.StringListObj(reportSL).AddRowWithData(myRegimeID.ToString, "32", typ, "0", minus.ToString, aktCosts.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
                If i = 3 Then
                    game.Data.StringListObj(reportSL).AddRowWithData(myRegimeID.ToString, "33", typ, "0", minus.ToString, aktCosts.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
                ' Paragraphs for the different law types are separated by a blank line.
                If finalReportString.Length > 0 Then finalReportString = finalReportString & vbNewLine & vbNewLine
                finalReportString = finalReportString & typ
            End If
        Next i

        ' No detailed report is added when the regime has no active law of any type.
        If finalReportString.Length > 0 Then
            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.AdvPoliticsLawCost, 0, finalReportString, -1)
        End If


    End Sub


    ''' <summary>
    ''' Estimates one law's upkeep as if it were the only law of its type, using the same formulas
    ''' as ChargeCostsForLaws. Credits use the region discounts and a floor of 40 × f. BP uses the
    ''' halved admin-level floor, PP gives 1 or 2, and other types give 0.
    ''' </summary>
    Public Function Helper_GetMinimumLawCost(lawId As Integer) As Integer
        Dim cond1 As Single
        Dim myreg As Integer
        Dim myreg1 As Integer
        Dim myreg2 As Integer
        Dim i As Integer
        Dim b As Integer
        Dim f As Single
        Dim typSpecific(3) As SimpleList
        Dim no As Integer
        Dim aktCost As Integer = 0
        Dim myFactor As Single
        Dim prevFunds As Integer
        Dim chgFunds As Integer
        Dim statSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))

        Dim regimeSLstring As String = "SE_Politics"
        Dim dataSLstring As String = "SE_Data"
        Dim myRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim dataSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataSLstring, 200, 0, 0))
        Dim cyclesSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataSLstring, 143, 0, 0))
        Dim poptaskSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataSLstring, 210, 0, 0))
        Dim advsyndicateSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataSLstring, 306, 0, 0))
        Dim laws As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(regimeSLstring, 572, 0, 0))
        Dim lawimpact As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(regimeSLstring, 573, 0, 0))
        Dim facSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 169, 0, 0))
        Dim terrSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 168, 0, 0))
        Dim reportSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 372, 0, 0))
        Dim resSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 255, 0, 0))
        Dim popSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 289, 0, 0))
        Dim fedsyndicateSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 123, 0, 0))
        Dim regionSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataSLstring, 160, 0, 0))

        If game.Data.StringListObj(lawimpact).Width < 9 Then
            game.Data.StringListObj(lawimpact).AddCol(8, "NomNow")
        End If
        If game.Data.StringListObj(lawimpact).Width < 10 Then
            game.Data.StringListObj(lawimpact).AddCol(9, "NomEndTurn")
        End If

        Dim bpBonus As Integer = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "apparatchik", 2)))
        Dim havePolAcademy As Boolean = False
        If game.EventRelatedObj.CheckHardHasRegimeFeat(myRegimeID, 516) > 0 Then havePolAcademy = True
        myreg1 = 0
        myreg2 = 0
        ' myreg1 becomes the law's percentage cost and myreg2 its type, with the same feat 516
        ' reduction as in charging.
        myreg1 = CInt(Val(game.Data.StringListObj(laws).GetData(0, lawId, 12)))
        myreg2 = CInt(Val(game.Data.StringListObj(laws).GetData(0, lawId, 11)))
        myreg1 = Helper_GetLawCost(myreg2, myreg1)
        If havePolAcademy = True Then myreg1 = Math.Ceiling(myreg1 * 0.6)
        f = CInt(Val(game.Data.StringListObj(statSL).GetData(0, 51, 2))) / 1000
        If f < 1 Then f = 1
        f = CSng(Math.Sqrt(f))
        If f > 3 Then f = 3
        Dim prev1 As String = ""
        Dim prev2 As String = ""
        myreg = myreg2
        Dim typ As String = ""
        cond1 = 1
        Dim roundFactor As Single = 0.0F
        Dim aktRep As Integer
        ' cond1 is the kept fraction for this single law, for example 0.9 for a cost of 10.
        aktRep = 100 - myreg1
        cond1 = cond1 * (aktRep / 100)
        If cond1 < 0 Then cond1 = 0
        If cond1 > 1 Then cond1 = 1
        roundFactor = cond1
        aktRep = CInt(cond1 * 100)
        Dim rest As Integer = 100 - aktRep
        Dim myRegID As Integer = 0
        Dim costFunds As Integer
        Dim freeFunds As Integer
        If myreg = 1 Then myRegID = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "bp", 2))) ' avaiable Funds
        If myreg = 2 Then myRegID = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "PPGain", 2))) ' avaiable Funds
        prevFunds = myRegID
        Dim allFunds As Integer
        Dim minus As Integer
        Dim aktLaw As Integer
        Dim aktDiscount As Integer
        Dim aktReserves As Integer
        Dim avgTechs As Integer
        Dim regimeFormula As Integer
        Dim regimeFormulaWorker As Integer
        Dim regimeFeatureAvail As Integer
        If myreg = 3 Then
            myRegID = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "credits", 2))) - CInt(Val(game.Data.StringListObj(resSL).GetData2(0, myRegimeID, 1, "credits", 2))) ' avaiable Funds
            costFunds = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "credits", 2))) ' dedicated Funds
            myRegID = Math.Max(myRegID, 0)
            costFunds = Math.Max(costFunds, 0)
            ' The same switch to full credits at a quarter of the charge as in ChargeCostsForLaws.
            If CInt(myRegID * cond1) < CInt(costFunds * 0.5 * cond1) Then
                myRegID = costFunds
                cond1 = (1 + cond1) / 2
                cond1 = (1 + cond1) / 2
                rest = CInt(rest / 2)
            End If
            If myRegID < 0 Then myRegID = 0
            minus = myRegID - CInt(myRegID * cond1)
            allFunds = minus
            prevFunds = myRegID
            Dim capFactor As Integer = 0
            Dim weightFactor As Integer = 0
            Dim drivenAdvByFeds As Integer = 0
            Dim advperDay As Integer = 0
            For aktRep = 0 To game.Data.StringListObj(fedsyndicateSL).Length
                If CInt(Val(game.Data.StringListObj(fedsyndicateSL).Data(aktRep, 8))) = myRegimeID Then
                    aktLaw = CInt(Val(game.Data.StringListObj(fedsyndicateSL).Data(aktRep, 0)))
                    no = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "privateCreditsGrowth", 2))) ' credits
                    aktCost = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "pop", 2))) ' pop
                    aktReserves = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "worker", 2))) ' worker
                    aktDiscount = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, aktLaw, 1, "workerHapiness", 2))) ' trueworker
                    avgTechs = CInt(Val(game.Data.StringListObj(popSL).GetData(0, aktLaw, 2))) ' avg mono techs
                    ' myRegID is reused here as the per-region weight. The base charge and
                    ' prevFunds were already taken from it above.
                    myRegID = avgTechs * aktReserves
                    advperDay += aktReserves + aktCost
                    If bpBonus > 0 Then
                        myFactor = 1
                        myFactor = bpBonus / 1000
                        regimeFormulaWorker = CInt(Math.Ceiling(myFactor * aktReserves * (Math.Max(1.1, avgTechs) * 9)))
                        myRegID += regimeFormulaWorker
                    End If
                    weightFactor = weightFactor + myRegID
                    capFactor = capFactor + no * 10
                End If
            Next aktRep
            weightFactor = CInt(weightFactor / 10)
            capFactor = CInt(capFactor / 10)
            myFactor = roundFactor
            If (weightFactor > 0) Or (capFactor > 0) And (myFactor < 1) And (myFactor >= 0) Then
                weightFactor = weightFactor * 2
                capFactor = CInt(capFactor / 2)
                aktDiscount = Math.Max(weightFactor, capFactor)
                aktDiscount = CInt(aktDiscount * (1 - myFactor))
                If minus > aktDiscount Then minus = aktDiscount
                weightFactor = CInt(weightFactor / 4)
                capFactor = CInt(capFactor / 4)
                aktDiscount = Math.Max(weightFactor, capFactor)
                aktDiscount = CInt(aktDiscount * (1 - myFactor))
                If aktDiscount > minus Then minus = aktDiscount
                If CInt(allFunds / 2) > minus Then minus = CInt(allFunds / 2)
            End If

            ' The credits floor is fixed at one law, 40 × f.
            regimeFormulaWorker = CInt(40 * f * (0 + 1))
            If regimeFormulaWorker > minus Then minus = regimeFormulaWorker

            Return minus

        End If
        If myreg = 1 Then
            Dim lastFedID As Integer = 0
            Dim lastReg As Integer = 0
            Dim lastReportID As Integer = 0
            Dim lastWorker As Integer = 0
            For aktRep = 0 To game.Data.StringListObj(fedsyndicateSL).Length
                If CInt(Val(game.Data.StringListObj(fedsyndicateSL).Data(aktRep, 8))) = myRegimeID Then
                    lastReportID = CInt(Val(game.Data.StringListObj(fedsyndicateSL).Data(aktRep, 0)))
                    lastReg = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, lastReportID, 1, "pop", 2))) ' pop
                    lastWorker = CInt(Val(game.Data.StringListObj(regionSL).GetData2(0, lastReportID, 1, "worker", 2))) ' worker
                    lastFedID += lastReg
                    lastFedID += lastWorker
                End If
            Next aktRep
            aktLaw = CInt(Val(game.Data.StringListObj(poptaskSL).GetData2(0, myRegimeID, 1, "adminLevel", 2))) ' adminlevel
            If aktLaw > 0 Then
                minus = CInt((lastFedID / 40) * (Math.Max(1, aktLaw) * Math.Max(1, aktLaw) / 10))
                If minus > 250 Then minus = 250
                If minus > 200 Then minus = CInt(200 + (minus - 200) * 0.2)
                If minus > 150 Then minus = CInt(150 + (minus - 150) * 0.4)
                If minus > 100 Then minus = CInt(100 + (minus - 100) * 0.6)
                If minus > 50 Then minus = CInt(50 + (minus - 50) * 0.8)
                ' costFunds is an Integer local that was never assigned on this path, so it is 0
                ' and the result is just the tapered admin floor. The base percentage charge that
                ' ChargeCostsForLaws also considers is not included here, and an adminLevel of 0
                ' or less returns 0.
                If costFunds < minus Then costFunds = minus
            End If
            costFunds = CInt(Math.Ceiling(costFunds / 2))
            Return costFunds

        End If
        If myreg = 2 Then
            ' PP laws cost 2 when their percentage is 20 or more, otherwise 1.
            If myreg1 >= 20 Then Return 2 Else Return 1
        End If


        Return 0
    End Function


    ''' <summary>
    ''' Gives a law's upkeep as a percentage of its resource: 7 for BP laws and 10 for any other
    ''' type, doubled for quantity category 2. Type 0 or quantity category 0 gives 0.
    ''' </summary>
    Public Function Helper_GetLawCost(lawType As Integer, lawQtyCat As Integer) As Integer
        Dim myFactor As Integer
        Dim res As Integer = 10
        If lawType = 1 Then res = 7
        If lawQtyCat = 2 Then res = res * 2
        If lawQtyCat = 0 Then res = 0
        If lawType = 0 Then res = 0
        Dim i As Integer
        Dim a As Integer
        i = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))


        ' Stat row 80 caches a value copied once from row 42. -1 marks it unset, and the first
        ' call stores row 42's value so later calls reuse it.
        a = CInt(Val(game.Data.StringListObj(i).GetData(0, 42, 2)))
        myFactor = CInt(Val(game.Data.StringListObj(i).GetData(0, 80, 2)))
        If myFactor = -1 Then
            myFactor = a
            game.Data.StringListObj(i).SetData(0, 80, 2, myFactor, True)
        End If
        ' A cached value under 10 halves every cost, with CInt rounding halves to even: 7 gives 4,
        ' 14 gives 7, 20 gives 10.
        If myFactor < 10 Then
            res = CInt(res / 2)
        End If
        Return res


    End Function

    ''' <summary>
    ''' True only when the regime (the current turn's regime by default) has this law at status 1
    ''' and it is not flagged nominal. Before the first round or turn it is always false.
    ''' </summary>
    Public Function Helper_HasLaw(lawId As Integer, Optional regId As Integer = -1) As Boolean
        If game.Data.Round < 1 Or game.Data.Turn < 1 Then Return False
        If regId = -1 Then regId = game.Data.RegimeObj(game.Data.Turn).id
        Dim regimeSLstring As String = "SE_Politics"
        ' List 573 is the same law-impact list the other methods call lawimpact. Column 0 is the
        ' law, column 1 the regime and column 2 the status.
        Dim laws As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(regimeSLstring, 573, 0, 0))
        Dim aktRep As Integer = CInt(Val(game.Data.StringListObj(laws).FindRow2(0, lawId, 1, regId)))
        Dim hasLaw As Integer = -1
        ' FindRow2 gives -1 when no row matches, which leaves hasLaw at -1 and the result false.
        If aktRep > -1 Then
            hasLaw = CInt(Val(game.Data.StringListObj(laws).Data(aktRep, 2)))
            ' The nominal column is only checked once the list is wide enough, so older tables are
            ' read without it.
            If game.Data.StringListObj(laws).Width >= 10 Then
                Dim nominal As Integer = CInt(Val(game.Data.StringListObj(laws).Data(aktRep, 9)))
                If nominal = 1 Then hasLaw = -1
            End If
        End If
        If hasLaw = 1 Then Return True Else Return False
    End Function

End Class
