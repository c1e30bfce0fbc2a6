' Splits a credit amount between public spending and the private credits of the zones owned by the
' regime whose turn it is. On designer values of 251 and up, GetSpendingWithPopRatio sets the
' share kept private, and the rest goes to ActualPublicSpending at the end. The private part is
' shared out by zone population and capped at each zone's population, with any excess booked to
' the zone's trade good. Each share is then optionally taxed into regime credits before it is
' added to the zone's popCredits and workerSpendingIncome and written to the zone log.
Partial Public Class EventRelatedClass

    Public Sub Helper_DivideCreditsOverPopPrivate(logString As String, crd As Integer, useIncomeTax As Boolean, Optional specificZoneOnly As Integer = -1, Optional noPublicSpending As Boolean = False)
        ' Every lookup and write below uses the regime of the current turn, not a regime passed
        ' in.
        Dim regimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim SE_Data As String = "SE_Data"
        ' String-list handles are resolved once: i1 lists zone ids (column 0) with their owning
        ' regime (column 8), i2 holds keyed per-zone values, i3 holds keyed per-regime values, and
        ' i6 and i7 only receive log rows.
        Dim i1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        Dim i2 As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(SE_Data, 160, 0, 0))
        Dim i3 As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(SE_Data, 210, 0, 0))
        Dim TradeGoodStrCrd As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim TradeGoodStrTrade As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim i6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 400, 0, 0))
        Dim i7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 298, 0, 0))

        ' Zero or negative input does nothing at all, not even public spending.
        If crd > 0 Then
            Dim list1 As New SimpleList

            Dim publicSpendingDivide As Single = 1

            ' With noPublicSpending, or designer values below 243, the divide stays 1, so all
            ' credits go private.
            If noPublicSpending = False Then

                'set publicSpendingDivide
                If CInt(Val(game.Data.Designer)) >= 251 Then
                    publicSpendingDivide = GetSpendingWithPopRatio(regimeID, -1, False)
                ElseIf CInt(Val(game.Data.Designer)) >= 243 Then
                    GetSpendingWithPopRatio(regimeID, -1, False)
                End If
            End If
            ' Clamped to 0..1 so the private and public parts never exceed the original amount.
            If publicSpendingDivide > 1 Then publicSpendingDivide = 1
            If publicSpendingDivide < 0 Then publicSpendingDivide = 0

            ' Example: crd 1000 with a ratio of 0.6 gives 600 private (crd) and 400 public
            ' (CrdHelper).
            Dim CrdHelper As Integer = crd
            crd = CrdHelper * publicSpendingDivide
            CrdHelper -= crd
            If crd > 0 Then
                Dim total As Integer
                For t1 = 0 To game.Data.StringListObj(i1).Length
                    Dim zoneId As Integer = Val(game.Data.StringListObj(i1).Data(t1, 0))
                    Dim zoneRegimeID As Integer = Val(game.Data.StringListObj(i1).Data(t1, 8))
                    ' Only zones of this regime are gathered, narrowed to one zone when
                    ' specificZoneOnly is not -1.
                    If (specificZoneOnly = -1 Or specificZoneOnly = zoneId) AndAlso zoneRegimeID = regimeID Then
                        Dim pop As Integer = Val(game.Data.StringListObj(i2).GetData2(0, zoneId, 1, "pop", 2))
                        list1.Add(zoneId, pop, 0, 0, 0, 0, 0, True, False)
                        total += pop
                    End If
                Next
                ' Zones with no population are dropped, so they get no share.
                list1.removeWeight0orLower()
                For i = 0 To list1.Counter
                    ' Weights become per-mille shares: pops 300 and 700 (total 1000) give 300 and
                    ' 700, and pops 1 and 3 give 250 and 750.
                    list1.Weight(i) = list1.Weight(i) * 1000 / total
                Next

                If list1.Counter > -1 Then
                    For i = 0 To list1.Counter
                        Dim zoneId As Integer = list1.Id(i)
                        If specificZoneOnly = -1 Or (specificZoneOnly = zoneId) Then
                            ' Example: crd 500 with weights 300 and 700 gives 150 and 350. Each
                            ' share is rounded, so the shares together can differ slightly from
                            ' crd.
                            Dim zoneCrd As Integer = crd * list1.Weight(i) / 1000
                            Dim pop As Integer = Val(game.Data.StringListObj(i2).GetData2(0, zoneId, 1, "pop", 2))
                            ' A zone never gets more than its population. Example: pop 100 with a
                            ' share of 150 gives a share of 100 and an excess of 50.
                            If pop < zoneCrd Then
                                Dim tchange As Integer = zoneCrd - pop
                                zoneCrd = pop
                                If tchange > 0 Then
                                    Dim tradeID As Integer = Val(game.Data.StringListObj(TradeGoodStrTrade).GetData(0, zoneId, 1))
                                    ' The excess is credited to the zone's trade good and logged
                                    ' in i6. If the zone has no trade good, the excess is not
                                    ' credited anywhere.
                                    If tradeID > 0 Then
                                        Dim amount As Integer = Val(game.Data.StringListObj(TradeGoodStrCrd).GetData(0, tradeID, 1))
                                        amount += tchange
                                        game.Data.StringListObj(i6).AddRowWithData(tradeID.ToString, game.Data.Round.ToString,
                                        game.Data.Turn.ToString,
                                        "25", "", "0", "0", tchange.ToString, zoneId.ToString, regimeID.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        game.Data.StringListObj(TradeGoodStrCrd).SetData(0, tradeID, 1, amount, False)

                                    End If
                                End If

                            End If

                            Dim incomeTax As Integer
                            If useIncomeTax Then

                                incomeTax = Val(game.Data.StringListObj(i3).GetData2(0, regimeID, 1, "incomeTax", 2))
                                ' Zones with any positive occupationMode pay no income tax.
                                Dim occupationMode As Integer = Math.Max(0, CInt(Val(TGame.Data.StringListObj(i2).GetData2(0, zoneId, 1, "occupationMode", 2))))
                                If occupationMode > 0 Then
                                    incomeTax = 0
                                End If

                                ' incomeTax is a percentage. For example, a share of 100 at 20
                                ' gives a tax of 20, which is added to the regime's credits and
                                ' logged in i7.
                                Dim taxCrd As Integer = zoneCrd * incomeTax / 100
                                If taxCrd > 0 Then
                                    Dim creds As Integer = Val(game.Data.StringListObj(i3).GetData2(0, regimeID, 1, "credits", 2))
                                    creds += taxCrd
                                    incomeTax += taxCrd

                                    game.Data.StringListObj(i3).SetData2(0, regimeID, 1, "credits", 2, creds, True)
                                    game.Data.StringListObj(i7).AddRowWithData(regimeID.ToString, (2).ToString, zoneId.ToString,
                                            (7).ToString, taxCrd.ToString)
                                End If
                                ' pop is reused here as the net private amount after tax, for
                                ' example 100 - 20 = 80.
                                pop = zoneCrd - taxCrd
                            Else
                                pop = zoneCrd

                            End If

                            If pop > 0 Then
                                ' popCredits receives the net amount, while workerSpendingIncome
                                ' below receives the gross zone share before tax.
                                Dim creds As Integer = Val(game.Data.StringListObj(i2).GetData2(0, zoneId, 1, "popCredits", 2))
                                creds += pop
                                ' oldCredits holds the total after the addition, which the log
                                ' reports as the current balance.
                                Dim oldCredits = creds

                                game.Data.StringListObj(i2).SetData2(0, zoneId, 1, "popCredits", 2, creds, True)

                                creds = Val(game.Data.StringListObj(i2).GetData2(0, zoneId, 1, "workerSpendingIncome", 2))
                                creds += zoneCrd
                                game.Data.StringListObj(i2).SetData2(0, zoneId, 1, "workerSpendingIncome", 2, creds, True)
                                Helper_ZoneLog(zoneId, "Private Crd increased with +" & pop.ToString & " due to '" & logString &
                                               "'. Now " & oldCredits.ToString & " Crd.", LogType.PrivateEconomy, -1, 0)

                            End If
                        End If
                    Next
                End If

            End If
            ' The public part split off earlier is spent even when no zone received private
            ' credits.
            If CrdHelper > 0 Then
                ActualPublicSpending(regimeID, CrdHelper, -1)
            End If

        End If


    End Sub


End Class
