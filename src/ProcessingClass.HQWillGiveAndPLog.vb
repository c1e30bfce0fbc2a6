' Chooses which subformation an HQ hands over to reinforce a unit, and keeps a text log in memory
' that can be written to a file. AutoReinforce_HQwillGive collects the unit's subformations and
' the HQ's subformations that match one reinforcement type, move type and people combination.
' Under rule vars 910–912 it drops HQ candidates a land unit could not carry. It then tries three
' passes in turn: new types while the unit is below its ideal count, then types it already holds,
' then any new type. AddPLog and WritePLog share plog and plogcounter; AddPLog appends entries and
' WritePLog writes all of them out, and both do nothing unless super admin rights, the
' LogWriteDuringGame rule var or debug mode is on.
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Returns an SFObj index taken from the HQ's SFList, -1 when the combination is not in
    ''' ideallist or nothing fits, and -2 when nothing fits and the unit is not an HQ or has SFCount
    ''' of 7 or more.
    ''' </summary>
    Public Function AutoReinforce_HQwillGive(hq As Integer, unr As Integer, ideallist As SimpleList, typ As Integer, movtyp As Integer, ppl As Integer, secondaryPhase As Integer) As Integer
        'secondaryPhase = 0: reinforcement type = game.data.SFTypeObj(typ).ReinforcementType
        'secondaryPhase = 1: reinforcement type = game.data.SFTypeObj(typ).ReinforcementType2

        Dim l As Integer = ideallist.FindNr(typ, movtyp, ppl, -1, -1, -1)
        If l = -1 Then Return -1

        Dim rlist As New SimpleList
        Dim ulist As New SimpleList
        Dim avlist As New SimpleList

        Dim rppmax As Integer = 999
        ' With rppmax 1 a value is just Qty: Qty 5 with PowerPts 3 gives 15 normally but 5 here.
        If game.Data.Product = 6 Then rppmax = 1

        l = ideallist.FindNr(typ, movtyp, ppl, -1, -1, -1)
        If l = -1 Then Return -1
        Dim idealqty As Integer = ideallist.Data3(l)
        ' An ideal count of 99 lets an HQ target take the new-type pass below almost regardless of
        ' what it holds.
        If game.Data.UnitObj(unr).IsHQ = True Then idealqty = 99
        Dim nroftyp As Integer = 0
        ' The unit is always matched on the primary ReinforcementType, whatever secondaryPhase is.
        For i = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            Dim tp As Integer = game.Data.SFObj(sf).Type
            l = game.Data.SFTypeObj(tp).ReinforcementType
            Dim mt As Integer = game.Data.SFObj(sf).MoveType
            Dim ppl2 As Integer = game.Data.SFObj(sf).People
            If l = typ And mt = movtyp And ppl2 = ppl Then
                nroftyp = nroftyp + 1
                rlist.Add(tp, game.Data.SFObj(sf).Qty * Math.Min(rppmax, game.Data.SFTypeObj(tp).PowerPts))
            End If
        Next
        rlist.Sort()
        For i = 0 To game.Data.UnitObj(hq).SFCount
            Dim sf As Integer = game.Data.UnitObj(hq).SFList(i)
            Dim tp As Integer = game.Data.SFObj(sf).Type
            If secondaryPhase = 0 Then
                l = game.Data.SFTypeObj(tp).ReinforcementType
            Else
                l = game.Data.SFTypeObj(tp).ReinforcementType2
            End If

            Dim mt As Integer = game.Data.SFObj(sf).MoveType
            Dim ppl2 As Integer = game.Data.SFObj(sf).People
            If l = typ And mt = movtyp And ppl2 = ppl Then
                ' Data1 keeps the HQ's SFObj index, which is the value the function returns.
                ulist.Add(tp, game.Data.SFObj(sf).Qty * Math.Min(rppmax, game.Data.SFTypeObj(tp).PowerPts), sf)
            End If
        Next

        If InStr(game.Data.UnitObj(unr).Name, "***") > 0 Then unr = unr

        ' Rule vars 910–912 hold move types that are left out of the weight and are never removed
        ' below.
        If game.Data.RuleVar(910) > 0 Or game.Data.RuleVar(911) > 0 Or game.Data.RuleVar(912) > 0 Then
            'this block only works for land forces
            If game.HandyFunctionsObj.HasUnitAirSF(unr) = False And game.HandyFunctionsObj.HasUnitNavySF(unr) = False And game.Data.UnitObj(unr).IsHQ = False Then
                ' Weight counts only subformations outside those move types and with no carry
                ' capacity of their own.
                Dim weight As Integer = 0
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    l = game.Data.UnitObj(unr).SFList(i)
                    Dim tp As Integer = game.Data.SFObj(l).Type
                    Dim good As Integer = 1
                    If game.Data.RuleVar(910) = game.Data.SFTypeObj(tp).MoveType Then good = 0
                    If game.Data.RuleVar(911) = game.Data.SFTypeObj(tp).MoveType Then good = 0
                    If game.Data.RuleVar(912) = game.Data.SFTypeObj(tp).MoveType Then good = 0
                    If game.Data.SFTypeObj(tp).CarryCap > 0 Then good = 0
                    If good = 1 Then
                        weight = weight + game.Data.SFTypeObj(tp).Weight * game.Data.SFObj(l).Qty
                    End If
                Next
                Dim movtp As Integer = game.HandyFunctionsObj.GetMoveType(unr)

                Dim hhcarrcap As Integer = 0
                Dim predef As Integer
                ' hhcarrcap stays 0 without a historical subpart, so the check below can never
                ' remove a candidate.
                If game.Data.UnitObj(unr).Historical > -1 Then
                    If game.Data.UnitObj(unr).HistoricalSubPart > -1 Then
                        predef = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).SubParts(game.Data.UnitObj(unr).HistoricalSubPart)
                        If predef > -1 Then
                            predef = game.HandyFunctionsObj.GetPreDef(predef)
                            hhcarrcap = game.HandyFunctionsObj.GetCarryCapPts(predef, 0)
                        End If
                    End If
                End If
                Dim carrcap As Integer = game.HandyFunctionsObj.GetCarryCapPts(unr, 0)

                If ulist.Counter > -1 Then
                    ' The loop runs backwards so that RemoveNr does not shift entries that have
                    ' not been visited yet.
                    For i = ulist.Counter To 0 Step -1
                        Dim tp As Integer = ulist.Id(i)
                        ' Example: weight 40, type weight 20, carrcap 50 and hhcarrcap 80 gives 60
                        ' > 50 and 80 > 50, so the type is removed unless its move type is exempt.
                        If weight + game.Data.SFTypeObj(tp).Weight > carrcap And hhcarrcap > carrcap Then
                            Dim good As Integer = 1
                            If predef > -1 Then
                                If game.HandyFunctionsObj.GetMoveType(predef) = game.Data.SFTypeObj(tp).MoveType Then good = 0
                            End If

                            If game.Data.RuleVar(910) = game.Data.SFTypeObj(tp).MoveType Then good = 0
                            If game.Data.RuleVar(911) = game.Data.SFTypeObj(tp).MoveType Then good = 0
                            If game.Data.RuleVar(912) = game.Data.SFTypeObj(tp).MoveType Then good = 0
                            If good = 1 Then 'only support formation can't move back
                                ulist.RemoveNr(i)
                            End If
                        End If
                    Next
                End If
            End If

        End If

        ' Sorting again after the removals sets the from-the-end order in which the passes below
        ' pick a candidate.
        ulist.Sort()

        Dim allwanted As Integer = 1

        ' First pass: while below the ideal count, give a type the unit does not hold yet.
        If idealqty > nroftyp Then
            For i = ulist.Counter To 0 Step -1
                If rlist.FindNr(ulist.Id(i)) = -1 Then
                    Return ulist.Data1(i)
                End If
            Next
        End If

        ' Second pass: top up a type the unit already holds, following rlist's sorted order.
        If allwanted = 1 Then
            For j = 0 To rlist.Counter
                For i = ulist.Counter To 0 Step -1
                    If ulist.Id(i) = rlist.Id(j) Then
                        Return ulist.Data1(i)
                    End If
                Next
            Next
        End If

        ' Third pass: a type new to the unit, even when the ideal count has been reached.
        For i = ulist.Counter To 0 Step -1
            If rlist.FindNr(ulist.Id(i)) = -1 Then
                Return ulist.Data1(i)
            End If
        Next

        If game.Data.UnitObj(unr).SFCount >= 7 Or game.Data.UnitObj(unr).IsHQ = False Then
            Return -2 'not enough space in formation
        End If
        Return -1
    End Function

    Public Sub WritePLog(s As String)
        If game.SuperAdminRights = False And game.Data.RuleVar(EventRelatedClass.eInt.LogWriteDuringGame) < 1 And game.EventRelatedObj.Helper_IsDebug = False Then Exit Sub
        Dim file As System.IO.StreamWriter
        ' CreateText replaces any existing file with the same name in the logs folder.
        file = System.IO.File.CreateText(game.AppPath + "logs/" + s + ".txt")

        For j = 0 To plogcounter
            file.WriteLine(plog(j))
        Next

        file.Close()
    End Sub

    Public Sub AddPLog(s As String)
        If game.SuperAdminRights = False And game.Data.RuleVar(EventRelatedClass.eInt.LogWriteDuringGame) < 1 And game.EventRelatedObj.Helper_IsDebug = False Then Exit Sub
        plogcounter = plogcounter + 1
        ' Each call grows the array by exactly one element and keeps the earlier entries.
        ReDim Preserve plog(plogcounter)
        plog(plogcounter) = s
    End Sub

End Class
