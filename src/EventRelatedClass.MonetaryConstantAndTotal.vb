' Measures how much money exists in the game world against the population, goods and troops that
' back it, and uses the change in that ratio between rounds to move money into or out of the
' treasuries and to set a technology effect. MonetaryConstant sums money (pop credits, public
' budgets, regime credits, treasury amounts) into r4 and the backing quantity (population,
' workers, a quarter of freefolk, FindWeight results at locations and HQ units, qualifying
' subformation sizes) into r5, then scales r4 / r5 by 1000. The faction list keeps that ratio in
' row 50 and the tech effect in row 51 between calls, so the comparison always runs against
' whatever the previous call stored. MonetaryTotal repeats the same loops and returns only the
' money sum r4.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Does nothing in round 1, only seeds rows 50 and 51 in round 2, and from round 3 on compares
    ''' the new ratio with the one stored by the previous call before overwriting it.
    ''' </summary>
    Public Sub MonetaryConstant()

        'Calculate economic inflation due to short supply: from last round to current round

        Dim tu As String = "SE_Data"
        Dim tu2 As String = "SE_Trade"
        Dim Code As Integer, a As Integer, b As Integer, c As Integer, d As Integer, e As Integer, f As Integer
        Dim SQN As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 123, 0, 0))    'Rebel groups
        Dim SQN9 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 160, 0, 0))     'Technology
        Dim SQN11 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu2, 252, 0, 0))     'Treasury
        Dim SQN14 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 400, 0, 0))      'Monetary History
        Dim SQN1 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tu, 306, 0, 0))      'Species
        Dim SQN10 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 156, 0, 0))      'Factions
        Dim SQN0 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 308, 0, 0))       'Trait
        Dim SQ17 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 210, 0, 0))       'Regime
        ' Rows 37 and 39 of the faction list, column 2, give the two species IDs the subformation
        ' loop compares against; they are read even in round 1, before the early exit.
        Dim FactionID As Integer = Val(game.Data.StringListObj(SQN10).GetData(0, 37, 2))
        Dim SpeciesID4 As Integer = Val(game.Data.StringListObj(SQN10).GetData(0, 39, 2))  'default species
        ' Round 1 has no earlier ratio to compare with, so nothing is summed or stored; row 50 is
        ' first written in round 2.
        If game.Data.Round = 1 Then Exit Sub
        Dim ai As Integer, aj As Integer, ap As Integer, aw As Integer
        Dim ag As Integer, ah As Integer
        Dim aa As Integer, Code3 As Integer, ai2 As Integer, Code5 As Integer, Code8 As Integer, Bf As Integer, ak As Integer
        Dim i2 As Integer, SfTQN As Integer, espid As Integer, speciesID As Integer, Bv As Integer
        Dim f8 As Single, f9 As Single, f7 As Single, f10 As Single
        Dim EconomicHealth As Integer, EconomicHealthOld As Integer, mtid As Integer, mtqty As Integer, f2 As Integer
        ' r4 collects money amounts and r5 the quantity the money is measured against; their ratio
        ' drives everything after the loops.
        Dim r4 As Integer = 0
        Dim r5 As Integer = 0
        'Obtain existing money in the system: paper money
        For Code = 0 To game.Data.StringListObj(SQN).Length
            ' ap is the key paired with a value name in each technology-list lookup below.
            ap = Val(game.Data.StringListObj(SQN).Data(Code, 0))
            aj = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "pop", 2))
            aw = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "freefolk", 2))
            ag = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "worker", 2))
            ah = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "popCredits", 2))    'the amount of itemID 45
            aa = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "publicBudget", 2))   'the amount of itemID 46
            r4 = r4 + ah
            r4 = r4 + aa
            r5 = r5 + aj
            r5 = r5 + ag
            ' Freefolk count at a quarter, and CInt rounds halves to even, so 10 freefolk give
            ' CInt(2.5) = 2 while 14 give CInt(3.5) = 4.
            r5 = r5 + CInt(aw / 4)
            ' Column 6 holds a character ID; 0 or less means the group adds no location items to
            ' r5.
            Code3 = Val(game.Data.StringListObj(SQN).Data(Code, 6))
            If Code3 > 0 Then
                'Obtain the location ID from character ID
                ai2 = game.HandyFunctionsObj.GetLocationByID(Code3)
                ' Only a non-negative location index is used, and locations without an item
                ' collection are skipped.
                If ai2 > -1 Then
                    If IsNothing(game.Data.LocObj(ai2).items) = False Then
                        ' Only the FindWeight results for 9 and 12 add to r5; no other items at
                        ' the location are counted.
                        Code8 = game.Data.LocObj(ai2).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                        d = game.Data.LocObj(ai2).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                        r5 = r5 + Code8
                        r5 = r5 + d
                    End If
                End If
            End If
        Next Code
        'faction credits
        For Code = 0 To game.Data.RegimeCounter
            Code5 = game.Data.RegimeObj(Code).id
            ' Every regime index from 0 to RegimeCounter adds its credits from the regime list to
            ' the money total.
            Bf = Val(game.Data.StringListObj(SQ17).GetData2(0, Code5, 1, "credits", 2))
            r4 = r4 + Bf
        Next Code
        'Treasuries
        For Code = 0 To game.Data.StringListObj(SQN11).Length
            ' Column 1 is the treasury amount, the same column the inflation and deflation loops
            ' later shrink or grow.
            ak = Val(game.Data.StringListObj(SQN11).Data(Code, 1))
            r4 = r4 + ak
        Next Code

        'Field Forces
        For Code = 0 To game.Data.UnitCounter
            ' Only units with X above -1 and PreDef equal to -1 contribute; VB's And evaluates
            ' both conditions.
            If game.Data.UnitObj(Code).X > -1 And game.Data.UnitObj(Code).PreDef = -1 Then
                'Field Forces
                For i2 = 0 To game.Data.UnitObj(Code).SFCount
                    Code3 = game.Data.UnitObj(Code).SFList(i2)
                    SfTQN = game.Data.SFObj(Code3).Qty   'Unit Qty   
                    aw = game.Data.SFObj(Code3).People
                    ' Only subformations with a People index above 0 add to r5, so one without a
                    ' People entry contributes nothing however large its Qty.
                    If aw > 0 Then  'special character
                        espid = game.Data.PeopleObj(aw).tv0
                        speciesID = Val(game.Data.StringListObj(SQN1).GetData(0, espid, 1))
                        ' Order matters: the SpeciesID4 check runs first, so a species equal to
                        ' both IDs is quartered rather than zeroed; Qty 10 becomes CInt(2.5) = 2.
                        If speciesID = SpeciesID4 Then
                            SfTQN = CInt(SfTQN / 4)
                        ElseIf speciesID = FactionID Then
                            SfTQN = 0
                        Else
                            ' Any other species counts in full unless its nonhuman trait value is
                            ' above 0.
                            Bv = Val(game.Data.StringListObj(SQN0).GetData2(0, espid, 1, "nonhuman", 2))
                            If Bv > 0 Then
                                SfTQN = 0
                            End If
                        End If
                        r5 = r5 + SfTQN
                    End If
                Next i2
                'Units, HQ only, items bought in advance
                If game.Data.UnitObj(Code).IsHQ = True Then
                    ' HQ units whose item list is empty (Counter -1) skip the FindWeight calls.
                    If game.Data.UnitObj(Code).items.list.Counter > -1 Then
                        Code8 = game.Data.UnitObj(Code).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                        d = game.Data.UnitObj(Code).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                        r5 = r5 + Code8
                        r5 = r5 + d
                    End If
                End If
            End If
        Next Code

        'Calculate
        f8 = r4 / r5

        ' Worked example: r4 = 5000 and r5 = 2000 give f8 = 2.5 and EconomicHealth = 2500; a
        ' higher value means more money per unit of backing.
        EconomicHealth = CInt(f8 * 1000)
        ' Round 2 only stores the baseline ratio and clears the tech effect, so the first real
        ' comparison happens in round 3.
        If game.Data.Round = 2 Then    'Round 2, initial setup
            game.Data.StringListObj(SQN10).SetData(0, 50, 2, EconomicHealth, False)
            game.Data.StringListObj(SQN10).SetData(0, 51, 2, 0, False)
            Exit Sub
        End If

        ' Row 50 holds the ratio stored in the previous round, so each later round is compared
        ' with the round before it, and then the current ratio is stored for the next round.
        EconomicHealthOld = Val(game.Data.StringListObj(SQN10).GetData(0, 50, 2))
        ' Row 50 is overwritten before branching, so the branches below work only from the two
        ' local values.
        game.Data.StringListObj(SQN10).SetData(0, 50, 2, EconomicHealth, False)
        If EconomicHealth > EconomicHealthOld Then  'inflation
            ' The rise is taken relative to the new value: old 2000 and new 2100 give 100 / 2100 ≈
            ' 0.048, which the cap below cuts to 0.03.
            f9 = (EconomicHealth - EconomicHealthOld) / EconomicHealth
            If f9 > 0.03 Then
                f9 = 0.03
            End If
            'Convert some money into monetary treasure
            For Code = 0 To game.Data.StringListObj(SQN11).Length
                mtid = Val(game.Data.StringListObj(SQN11).Data(Code, 0))    'the treasure ID
                mtqty = Val(game.Data.StringListObj(SQN11).Data(Code, 1))   'the treasure amount
                If mtqty > 0 Then
                    ' A treasury of 1000 at the 0.03 cap loses 30 and keeps 970; amounts up to 16
                    ' round to 0 and are left untouched and unlogged, since 16 * 0.03 = 0.48 but
                    ' 17 * 0.03 = 0.51 rounds to 1.
                    f2 = CInt(mtqty * f9)
                    If f2 > 0 Then
                        mtqty = mtqty - f2
                        ' The reduced amount is written back keyed by the treasure ID from column
                        ' 0, not by the loop index.
                        game.Data.StringListObj(SQN11).SetData(0, mtid, 1, mtqty, False)
                        ' Each change is logged in the monetary history with the treasure ID, the
                        ' current round and the moved amount in the text; the deflation loop
                        ' writes the same text.
                        game.Data.StringListObj(SQN14).AddRowWithData(mtid.ToString, game.Data.Round.ToString, "-1", "31", f2.ToString & " sealed in Treasures", 0.ToString, 0.ToString, 0.ToString, (-1).ToString, (-1).ToString, 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                End If
            Next Code
            'Tech level. 50% of the inflation is possibly restored by collecting taxes and printing money
            f7 = ((EconomicHealth - EconomicHealthOld) / EconomicHealth)
            ' Uses the uncapped relative rise, so the tech effect is not limited by the 3%
            ' treasury cap: 100 / 2100 * 500 ≈ 23.8 gives f2 = 24.
            f2 = CInt(f7 * 500)
            ' From Designer 184 on the curve flattens above 10 instead of 50; each step compresses
            ' only the part above its threshold and later steps see the reduced value, so 24
            ' becomes 10 + CInt(14 / 1.5) = 19 and no later step applies.
            If CInt(Val(game.Data.Designer)) >= 184 Then
                If f2 > 10 Then f2 = 10 + CInt((f2 - 10) / 1.5)
                If f2 > 20 Then f2 = 20 + CInt((f2 - 20) / 1.66)
                If f2 > 30 Then f2 = 30 + CInt((f2 - 30) / 2)
                If f2 > 40 Then f2 = 40 + CInt((f2 - 40) / 2.5)
                If f2 > 50 Then f2 = 50 + CInt((f2 - 50) / 3)
                If f2 > 60 Then f2 = 60 + CInt((f2 - 60) / 3.5)
                If f2 > 70 Then f2 = 70 + CInt((f2 - 70) / 4)
                If f2 > 80 Then f2 = 80 + CInt((f2 - 80) / 5)
                If f2 > 90 Then f2 = 90 + CInt((f2 - 90) / 6)
                ' Both curves end with a hard ceiling of 95 for the value stored in row 51.
                If f2 > 95 Then f2 = 95
            Else
                ' Below Designer 184, values up to 50 pass unchanged, so 24 stays 24; 70 becomes
                ' 50 + CInt(20 / 1.5) = 63 and then 60 + CInt(3 / 2) = 62.
                If f2 > 50 Then f2 = 50 + CInt((f2 - 50) / 1.5)
                If f2 > 60 Then f2 = 60 + CInt((f2 - 60) / 2)
                If f2 > 70 Then f2 = 70 + CInt((f2 - 70) / 2.5)
                If f2 > 80 Then f2 = 80 + CInt((f2 - 80) / 3)
                If f2 > 90 Then f2 = 90 + CInt((f2 - 90) / 4)
                If f2 > 95 Then f2 = 95
            End If
            'tech effect
            game.Data.StringListObj(SQN10).SetData(0, 51, 2, f2, False)
        ElseIf EconomicHealth < EconomicHealthOld Then    'deflation: two possible causes: credit crunch and creation of new storage space for wealth
            ' The fall is taken relative to the old value and capped like the rise: old 2500 and
            ' new 2400 give 100 / 2500 = 0.04, cut to 0.03.
            f10 = (EconomicHealthOld - EconomicHealth) / EconomicHealthOld
            If f10 > 0.03 Then
                f10 = 0.03
            End If
            For Code = 0 To game.Data.StringListObj(SQN11).Length
                mtid = Val(game.Data.StringListObj(SQN11).Data(Code, 0))    'the treasure ID
                mtqty = Val(game.Data.StringListObj(SQN11).Data(Code, 1))   'the treasure amount
                If mtqty > 0 Then
                    f2 = CInt(mtqty * f10)
                    If f2 > 0 Then
                        ' Positive treasury amounts grow by the same rounding rule, so 1000
                        ' becomes 1030, and each increase is logged like the inflation case.
                        mtqty = mtqty + f2
                        game.Data.StringListObj(SQN11).SetData(0, mtid, 1, mtqty, False)
                        game.Data.StringListObj(SQN14).AddRowWithData(mtid.ToString, game.Data.Round.ToString, "-1", "31", f2.ToString & " sealed in Treasures", 0.ToString, 0.ToString, 0.ToString, (-1).ToString, (-1).ToString, 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                End If
            Next Code
            ' A falling ratio never leaves a tech effect; row 51 is reset here, as it is when the
            ' ratio is unchanged.
            game.Data.StringListObj(SQN10).SetData(0, 51, 2, 0, False)
        Else
            'Delete every techresult
            game.Data.StringListObj(SQN10).SetData(0, 51, 2, 0, False)
        End If

    End Sub

    ''' <summary>
    ''' Returns the same money sum that MonetaryConstant uses as its numerator, with no round check
    ''' and without reading or writing rows 50 and 51.
    ''' </summary>
    Public Function MonetaryTotal() As Integer

        'Calculate the total monetary amount

        Dim tu As String = "SE_Data"
        Dim tu2 As String = "SE_Trade"
        Dim Code As Integer, a As Integer, b As Integer, c As Integer, d As Integer, e As Integer, f As Integer
        Dim SQN As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 123, 0, 0))    'Rebel groups
        Dim SQN9 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 160, 0, 0))     'Technology
        Dim SQN11 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu2, 252, 0, 0))     'Treasury
        Dim SQN14 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 400, 0, 0))      'Monetary History
        Dim SQN1 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tu, 306, 0, 0))      'Species
        Dim SQN10 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 156, 0, 0))      'Factions
        Dim SQN0 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 308, 0, 0))       'Trait
        Dim SQ17 As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tu, 210, 0, 0))       'Regime
        Dim FactionID As Integer = Val(game.Data.StringListObj(SQN10).GetData(0, 37, 2))
        Dim SpeciesID4 As Integer = Val(game.Data.StringListObj(SQN10).GetData(0, 39, 2))  'default species
        Dim ai As Integer, aj As Integer, ap As Integer, aw As Integer
        Dim ag As Integer, ah As Integer
        Dim aa As Integer, Code3 As Integer, ai2 As Integer, Code5 As Integer, Code8 As Integer, Bf As Integer, ak As Integer
        Dim i2 As Integer, SfTQN As Integer, espid As Integer, speciesID As Integer, Bv As Integer

        Dim r4 As Integer = 0
        Dim r5 As Integer = 0
        'Obtain existing money in the system: paper money
        For Code = 0 To game.Data.StringListObj(SQN).Length
            ap = Val(game.Data.StringListObj(SQN).Data(Code, 0))
            aj = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "pop", 2))
            aw = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "freefolk", 2))
            ag = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "worker", 2))
            ah = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "popCredits", 2))    'the amount of itemID 45
            aa = Val(game.Data.StringListObj(SQN9).GetData2(0, ap, 1, "publicBudget", 2))   'the amount of itemID 46
            r4 = r4 + ah
            r4 = r4 + aa
            r5 = r5 + aj
            r5 = r5 + ag
            ' Freefolk are quartered with the same half-to-even rounding as in MonetaryConstant.
            r5 = r5 + CInt(aw / 4)
            Code3 = Val(game.Data.StringListObj(SQN).Data(Code, 6))
            If Code3 > 0 Then
                'Obtain the location ID from character ID
                ai2 = game.HandyFunctionsObj.GetLocationByID(Code3)
                If ai2 > -1 Then
                    If IsNothing(game.Data.LocObj(ai2).items) = False Then
                        Code8 = game.Data.LocObj(ai2).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                        d = game.Data.LocObj(ai2).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                        r5 = r5 + Code8
                        r5 = r5 + d
                    End If
                End If
            End If
        Next Code
        'faction credits
        For Code = 0 To game.Data.RegimeCounter
            Code5 = game.Data.RegimeObj(Code).id
            Bf = Val(game.Data.StringListObj(SQ17).GetData2(0, Code5, 1, "credits", 2))
            r4 = r4 + Bf
        Next Code
        'Treasuries
        For Code = 0 To game.Data.StringListObj(SQN11).Length
            ' Treasury amounts count fully here, so the inflation branch of MonetaryConstant
            ' lowers this result and the deflation branch raises it.
            ak = Val(game.Data.StringListObj(SQN11).Data(Code, 1))
            r4 = r4 + ak
        Next Code

        'Field Forces
        For Code = 0 To game.Data.UnitCounter
            ' The same unit filter and species rules as in MonetaryConstant decide what each
            ' subformation adds to r5.
            If game.Data.UnitObj(Code).X > -1 And game.Data.UnitObj(Code).PreDef = -1 Then
                'Field Forces
                For i2 = 0 To game.Data.UnitObj(Code).SFCount
                    Code3 = game.Data.UnitObj(Code).SFList(i2)
                    SfTQN = game.Data.SFObj(Code3).Qty   'Unit Qty   
                    aw = game.Data.SFObj(Code3).People
                    If aw > 0 Then  'special character
                        espid = game.Data.PeopleObj(aw).tv0
                        speciesID = Val(game.Data.StringListObj(SQN1).GetData(0, espid, 1))
                        If speciesID = SpeciesID4 Then
                            SfTQN = CInt(SfTQN / 4)
                        ElseIf speciesID = FactionID Then
                            SfTQN = 0
                        Else
                            Bv = Val(game.Data.StringListObj(SQN0).GetData2(0, espid, 1, "nonhuman", 2))
                            If Bv > 0 Then
                                SfTQN = 0
                            End If
                        End If
                        r5 = r5 + SfTQN
                    End If
                Next i2
                'Units, HQ only, items bought in advance
                If game.Data.UnitObj(Code).IsHQ = True Then
                    If game.Data.UnitObj(Code).items.list.Counter > -1 Then
                        Code8 = game.Data.UnitObj(Code).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                        d = game.Data.UnitObj(Code).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                        r5 = r5 + Code8
                        r5 = r5 + d
                    End If
                End If
            End If
        Next Code

        ' The result is money alone, never divided by r5, so it rises with every credit, budget
        ' and treasury amount.
        Return r4

    End Function

End Class
