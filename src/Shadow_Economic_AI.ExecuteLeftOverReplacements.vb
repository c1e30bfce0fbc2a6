' Decides whether the unit shqUnitNr holds enough spare replacements to raise a new OOB, and if so
' raises the best-scoring one at that unit's hex. It first totals the replacements in the HQ's own
' subformations. It then subtracts what its subordinate units on the map need and what they
' already carry, and drops entries whose Data1 is 5 or more. The remaining pool is tested against
' each OOB type enabled for RegimeId, and each type that passes gets a score. Every step writes to
' the ai log, which is cleared at the start and written out at the end under a name built from
' logAddition.
Partial Public Class Shadow_Economic_AI

    ''' <summary>
    ''' Returns nothing; logAddition only changes the log name. The method reads the shared fields
    ''' shqUnitNr, shqName, RegimeId, VAR_FORCERATIO and the slot* string-list indexes.
    ''' </summary>
    Sub ExecuteLeftOverReplacements(logAddition As String)
        'format: clean pool of available replacements based on the list of available replacements N.
        'format: make a new list of planned OOBs M based on current lists of units and replacements


        Dim i, j, oobTypeNr, supportplaneInt, tempTypeCount, slotFound, q, w, k, oobId As Integer
        Dim removeArmorPerm As Integer = 0

        Dim supportplaneSL, supportplaneTargetSL, tempReinfArmor As SimpleList
        Dim temp As String

        Dim reinfArmor(99) As SimpleList

        Dim logFilename As String
        logFilename = "9050b_" & logAddition & "_ExecuteLeftOverReplacements"
        ' Clearing first means the written log holds only this run's lines.
        ai.ClearLog()
        ai.AddLog(logFilename)
        ai.AddLog("")
        ai.AddLog("SHQ: " & shqName)
        ai.AddLog("-------------------------")


        Dim plannedOOB, totalSupply, selectedReinf As SimpleList

        plannedOOB = New SimpleList
        totalSupply = New SimpleList

        'get pool of replacements
        q = shqUnitNr
        Dim sfNr, temptype, tempReinfType, tempQty, techcap, technum, regobo As Integer

        ' SFCount is an inclusive upper bound, so SFList is read from 0 to SFCount. totalSupply
        ' keys each entry by the ReinfId of the subformation type's reinforcement type and adds
        ' its Qty as weight. A ReinforcementType of -1 means no replacement type, so that
        ' subformation is skipped.
        For w = 0 To DrawMod.TGame.Data.UnitObj(q).SFCount
            sfNr = DrawMod.TGame.Data.UnitObj(q).SFList(w)
            temptype = DrawMod.TGame.Data.SFObj(sfNr).Type
            tempQty = DrawMod.TGame.Data.SFObj(sfNr).Qty
            techcap = DrawMod.TGame.Data.SFTypeObj(temptype).SFTypeVar(81)
            technum = 0
            regobo = 0
            tempReinfType = DrawMod.TGame.Data.SFTypeObj(temptype).ReinforcementType
            If tempReinfType > -1 Then
                totalSupply.AddWeight(DrawMod.TGame.Data.ReinfId(tempReinfType), tempQty, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next

        Dim repsForTypes As New SimpleList

        'determine how many repls we need for my units

        For i = 0 To DrawMod.Tgame.Data.UnitCounter
            ' A unit counts as a subordinate only if it belongs to the regime whose turn it is,
            ' has PreDef -1, is placed on the map (X > -1) and lies in the HQ chain of shqUnitNr.
            ' The same filter is used again further down.
            If DrawMod.Tgame.Data.UnitObj(i).Regime = DrawMod.Tgame.data.Turn And DrawMod.Tgame.Data.UnitObj(i).PreDef = -1 And DrawMod.Tgame.Data.UnitObj(i).X > -1 Then
                If DrawMod.TGame.HandyFunctionsObj.IsUnitInHQChain(i, shqUnitNr) = True Then

                    For w = 0 To DrawMod.TGame.Data.UnitObj(i).SFCount
                        sfNr = DrawMod.TGame.Data.UnitObj(i).SFList(w)
                        temptype = DrawMod.TGame.Data.SFObj(sfNr).Type
                        tempQty = DrawMod.TGame.Data.SFObj(sfNr).Qty
                        techcap = DrawMod.TGame.Data.SFTypeObj(temptype).SFTypeVar(81)
                        technum = 0
                        regobo = 0
                        tempReinfType = DrawMod.TGame.Data.SFTypeObj(temptype).ReinforcementType

                        ' A need is recorded only if the HQ holds some replacement with the same
                        ' ReinfId and the type has a model reference in SFTypeVar(81) above 0.
                        If tempReinfType > -1 AndAlso totalSupply.FindWeight(DrawMod.TGame.Data.ReinfId(tempReinfType), -1, -1, -1, -1, -1) > 0 Then
                            If techcap > 0 Then
                                ' Column 9 of the regime model row becomes technum, stored as
                                ' Data1. Column 1 points to a model-type row, and column 14 of
                                ' that row must be above 0 for the need to be recorded.
                                technum = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeModels).GetData(0, techcap, 9)))
                                regobo = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeModels).GetData(0, techcap, 1)))

                                regobo = CInt(Val(DrawMod.TGame.Data.StringListObj(slotModelTypes).GetData(0, regobo, 14)))

                                If regobo > 0 Then
                                    repsForTypes.AddWeight(DrawMod.TGame.Data.ReinfId(tempReinfType), tempQty, technum, 0, 0, 0, 0, True, True, False)
                                End If
                            End If
                        End If
                    Next

                End If
            End If
        Next

        Dim repsForMe As New SimpleList
        'also determine how many it has ITSELF
        q = shqUnitNr

        ' Same lookup as for the subordinates, but run over the HQ's own subformations and without
        ' the totalSupply check. The result is the HQ's stock split by ReinfId and technum.
        For w = 0 To DrawMod.TGame.Data.UnitObj(q).SFCount
            sfNr = DrawMod.TGame.Data.UnitObj(q).SFList(w)
            temptype = DrawMod.TGame.Data.SFObj(sfNr).Type
            tempQty = DrawMod.TGame.Data.SFObj(sfNr).Qty
            techcap = DrawMod.TGame.Data.SFTypeObj(temptype).SFTypeVar(81)
            technum = 0
            regobo = 0
            tempReinfType = DrawMod.TGame.Data.SFTypeObj(temptype).ReinforcementType
            If tempReinfType > -1 Then
                If techcap > 0 Then
                    technum = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeModels).GetData(0, techcap, 9)))
                    regobo = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeModels).GetData(0, techcap, 1)))

                    regobo = CInt(Val(DrawMod.TGame.Data.StringListObj(slotModelTypes).GetData(0, regobo, 14)))

                    If regobo > 0 Then
                        repsForMe.AddWeight(DrawMod.TGame.Data.ReinfId(tempReinfType), tempQty, technum, 0, 0, 0, 0, True, True, False)
                    End If
                End If

            End If
        Next

        'now substract allocations for myself from the reps for my OOBs
        For i = 0 To repsForTypes.Counter
            ' Each subordinate need with Data1 from 4 down to 1 consumes HQ stock whose Data1 is
            ' strictly higher. The matching is on Data1 alone, and stock is taken in repsForMe
            ' list order. Example: a need of 10 at Data1 2, with stock of 6 at Data1 5 followed by
            ' 8 at Data1 3, takes 6 and then 4, leaving stock of 0 and 4.
            For j = 4 To 1 Step -1
                If repsForTypes.Weight(i) > 0 And repsForTypes.Data1(i) = j Then
                    For k = 0 To repsForMe.Counter
                        For w = 5 To 1 Step -1
                            If w > j And repsForMe.Weight(k) > 0 And repsForTypes.Weight(i) > 0 And repsForMe.Data1(k) = w Then
                                tempQty = Math.Min(repsForMe.Weight(k), repsForTypes.Weight(i))
                                repsForMe.Weight(k) -= tempQty
                                repsForTypes.Weight(i) -= tempQty
                            End If
                        Next
                    Next
                End If
            Next
        Next
        ' Clears entries used up to zero, so the next matching pass sees only stock that still has
        ' weight.
        repsForMe.removeWeight0orLower()


        'AND ALSO determine how many repls my units have ITSELF
        For i = 0 To DrawMod.Tgame.Data.UnitCounter
            If DrawMod.Tgame.Data.UnitObj(i).Regime = DrawMod.Tgame.data.Turn And DrawMod.Tgame.Data.UnitObj(i).PreDef = -1 And DrawMod.Tgame.Data.UnitObj(i).X > -1 Then
                If DrawMod.TGame.HandyFunctionsObj.IsUnitInHQChain(i, shqUnitNr) = True Then

                    ' The replacements a unit already holds are matched to HQ stock by Id. Stock
                    ' with the highest Data1 is used first (5 down to 0), and the matched amount
                    ' is removed from both lists.
                    tempReinfArmor = DrawMod.TGame.EventRelatedObj.Helper_GetReinfListForUnit(i)

                    If tempReinfArmor.Counter > -1 Then
                        For q = 0 To tempReinfArmor.Counter
                            For j = 5 To 0 Step -1
                                For k = 0 To repsForMe.Counter
                                    If repsForMe.Data1(k) = j AndAlso repsForMe.Id(k) = tempReinfArmor.Id(q) Then
                                        ' Example: the unit holds 3 and the stock entry has 5, so
                                        ' both drop by 3 and the stock keeps 2.
                                        tempQty = Math.Min(tempReinfArmor.Weight(q), repsForMe.Weight(k))
                                        If tempQty > 0 Then
                                            tempReinfArmor.Weight(q) -= tempQty
                                            repsForMe.Weight(k) -= tempQty
                                        End If
                                    End If
                                Next
                            Next
                        Next
                    End If
                End If
            End If
        Next
        repsForMe.removeWeight0orLower()

        'now remove too low quality replacements from repsForMe
        For j = repsForMe.Counter To 0 Step -1
            ' Entries with Data1 of 5 or more are treated as too low quality to hand on. The loop
            ' runs from the end so that removals do not shift entries it has yet to visit.
            If repsForMe.Data1(j) >= 5 Then
                repsForMe.RemoveNr(j)
            End If
        Next

        repsForMe.removeWeight0orLower()

        'what I have left now, I can use for the planned OOBs instead>
        selectedReinf = New SimpleList

        For i = 0 To repsForMe.Counter
            If repsForMe.Weight(i) > 0 Then
                ' Data1 is passed as 0, so selectedReinf keeps only a quantity per Id as the pool
                ' for the OOB checks.
                selectedReinf.AddWeight(repsForMe.Id(i), repsForMe.Weight(i), 0, 0, 0, 0, 0, True, False, False)
                tempTypeCount = DrawMod.Tgame.HandyFunctionsObj.GetReinfTypeByID(repsForMe.Id(i))
                If tempTypeCount > -1 Then
                    ai.AddLog("SHQ has spare: " & repsForMe.Weight(i).ToString & "x " & DrawMod.TGame.Data.ReinfName(tempTypeCount) & " (quality=" & repsForMe.Data1(i).ToString & ")")
                End If
            End If
        Next
        ai.AddLog("-------------------------")


        plannedOOB = New SimpleList
        Dim modFound As Integer

        ' Length is used as the inclusive last row index. Column 0 is the OOB type number, and
        ' column 3 is a key looked up with RegimeId in slotRegimeOobs. A result above 0 means the
        ' type is tried for this regime.
        For i = 0 To DrawMod.TGame.Data.StringListObj(slotOobTypes).Length
            oobTypeNr = CInt(Val(DrawMod.TGame.Data.StringListObj(slotOobTypes).Data(i, 0)))

            supportplaneInt = CInt(Val(DrawMod.TGame.Data.StringListObj(slotOobTypes).Data(i, 3)))
            tempTypeCount = CInt(Val(DrawMod.TGame.Data.StringListObj(slotRegimeOobs).GetData2(0, supportplaneInt, 1, RegimeId, 4)))

            If tempTypeCount > 0 Then
                'determine how many
                supportplaneSL = DrawMod.TGame.EventRelatedObj.Helper_GetReinfListForOob(oobTypeNr, -1)

                ' Each OOB type is tested against a fresh clone of the pool. Adding 1 per needed
                ' Id and then subtracting the OOB's needs leaves pool + 1 - need, so an entry goes
                ' negative only when the pool is short by more than one.
                supportplaneTargetSL = selectedReinf.Clone
                For j = 0 To supportplaneSL.Counter
                    supportplaneTargetSL.AddWeight(supportplaneSL.Id(j), 1, 0, 0, 0, 0, 0, True, False, False)
                Next
                supportplaneTargetSL.RemoveWeight(supportplaneSL)

                modFound = 1
                For j = 0 To supportplaneTargetSL.Counter
                    If supportplaneTargetSL.Weight(j) < 0 Then
                        tempTypeCount = selectedReinf.FindWeight(supportplaneTargetSL.Id(j), -1, -1, -1, -1, -1)
                        slotFound = supportplaneSL.FindWeight(supportplaneTargetSL.Id(j), -1, -1, -1, -1, -1)
                        ' A shortfall passes as long as the pool covers at least 80% of the need.
                        ' For a need of 10, a pool of 8 gives -1 and a ratio of 0.8, which passes.
                        ' A pool of 7 gives a ratio of 0.7 and rejects the type. The / operator
                        ' divides in floating point here, so the integer operands are not
                        ' truncated.
                        If CSng(tempTypeCount / slotFound) < 0.8 Then
                            modFound = 0
                        End If
                    End If
                Next
                If modFound = 1 Then
                    oobId = CInt(Val(DrawMod.TGame.Data.StringListObj(slotOobTypes).Data(i, 4)))
                    ' Column 2 is cubed and used as the divisor, so larger values give lower
                    ' scores. With VAR_FORCERATIO below 2, a value of 4 gives 256 divided twice by
                    ' ratio/2; a ratio of 1 yields 1024. Otherwise, with the ratio below 1, values
                    ' of 3 or more give twice the cube divided by the ratio; 3 at a ratio of 0.5
                    ' yields 108.
                    supportplaneInt = CInt(Val(DrawMod.TGame.Data.StringListObj(slotOobTypes).Data(i, 2)))
                    If supportplaneInt = 4 And VAR_FORCERATIO < 2 Then
                        supportplaneInt = supportplaneInt * supportplaneInt * supportplaneInt * 4
                        supportplaneInt /= (VAR_FORCERATIO / 2)
                        supportplaneInt /= (VAR_FORCERATIO / 2)
                    ElseIf supportplaneInt >= 3 And VAR_FORCERATIO < 1 Then
                        supportplaneInt = supportplaneInt * supportplaneInt * supportplaneInt * 2
                        supportplaneInt /= VAR_FORCERATIO
                    Else
                        supportplaneInt = supportplaneInt * supportplaneInt * supportplaneInt
                    End If

                    ' Rows whose column 4 is below 1 get a factor of 1000 instead of 10, which
                    ' raises their score a hundredfold.
                    slotFound = 1
                    If oobId < 1 Then
                        slotFound = 100
                    End If
                    slotFound *= 10
                    'total score for this oob
                    tempTypeCount = supportplaneSL.totalWeight * slotFound / supportplaneInt
                    ai.AddLog("OOB Type score: " & DrawMod.TGame.Data.StringListObj(slotOobTypes).Data(i, 1) & " = " & tempTypeCount.ToString)


                    plannedOOB.Add(oobTypeNr, tempTypeCount, 0, 0, 0, 0, 0, True, False)
                End If
            End If

        Next
        ai.AddLog("-------------------------")

        'now check which OOB are top?

        If plannedOOB.Counter > -1 Then
            ' After ReverseSortHighSpeed, the first entry is taken as the chosen OOB, so at most
            ' one OOB is raised per call.
            plannedOOB.ReverseSortHighSpeed(False)
            oobTypeNr = plannedOOB.Id(0)
            temp = DrawMod.TGame.Data.StringListObj(slotOobTypes).GetData(0, oobTypeNr, 1)

            ai.AddLog("SHQ has enough spare troops to create OOB: " & temp)

            Dim xPos, yPos, testVal, varId As Integer

            xPos = DrawMod.TGame.Data.UnitObj(shqUnitNr).X
            yPos = DrawMod.TGame.Data.UnitObj(shqUnitNr).Y
            ' The zones value of the HQ's hex comes from library variable zones in SE_Data and is
            ' passed to Helper_RaiseOOB. If that value is 0 or less, nothing is raised, though the
            ' log line above is still written.
            varId = data.FindLibVar("zones", "SE_Data")
            testVal = data.MapObj(0).HexObj(xPos, yPos).GetHexLibVarValue(varId)


            If testVal > 0 Then
                ai.game.EventRelatedObj.Helper_RaiseOOB(oobTypeNr, RegimeId, testVal, xPos, yPos, True, -1, -1, -1, False, Nothing, Nothing, Nothing, 100, 4, 1)
            End If

        Else
            ai.AddLog("SHQ does not have enough spare troops to create OOB: " & temp)
        End If


        ai.AddLog("-------------------------")
        ai.AddLog("End.")

        ' Writes all collected lines under logFilename, the same name added as the log's first
        ' line.
        ai.WriteLog(logFilename)

    End Sub

End Class
