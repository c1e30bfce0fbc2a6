' Sorts the current regime's non-naval units into AI groups. Group data lives in parallel arrays
' indexed by group number (type, name, historical number, last attack, defend, follow-up and
' fall-back values, and top-group link), and each unit stores its group index in AIGroup.
' MakeGroups either imports the groups kept in regime memory, removing those for which GetGroupHQ
' returns -1 and shifting unit indices to match, or starts with no groups and every own unit
' reset. It then runs fixed passes in order: historical HQ groups, attaching units to their HQ's
' group, attaching nearby loose units to groups of type 5 or lower, area-based Kampfgruppe groups
' for the rest, and optional subcorps groups split out of type-5 groups. Each pass picks up only
' units still at group -1, so earlier passes take precedence, and the arrays are trimmed to
' GroupCounter at the end.
Partial Public Class NewAIClass

    ''' <summary>
    ''' tlog only switches logging on. AreaMatrixWide and AreaMatrixNarrow are read at unit
    ''' coordinates, and their values index arrays sized by AreaCount, so both must be filled for
    ''' the current map before this call.
    ''' </summary>
    Public Sub MakeGroups(ByVal tlog As Boolean)
        Dim i As Integer
        Dim mainGroup As Integer
        Dim counter As Integer
        Dim j As Integer
        Dim hqUnitNo As Integer
        Dim histno As Integer
        Dim areaGroupNarrow() As Integer
        Dim areaGroup() As Integer
        Dim tarea As SimpleList
        Dim j2 As Integer
        Dim k As Integer
        Dim x As Integer
        Dim y As Integer
        Dim x2 As Integer
        Dim y2 As Integer
        Dim foundGroup As Integer
        Dim dis As Integer
        Dim tstring() As Integer
        Dim areaNo As Integer

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("MAKE GROUPS:")

        ' areaDefined(n) becomes 1 once area n has a type-1 group, either from an existing HQ or a
        ' newly founded Kampfgruppe. Pass 2d uses it to decide between founding a group and
        ' joining one.
        Dim areaDefined(AreaCount) As Integer
        ' areaGroupNarrow maps an area number to its type-1 group, and areaGroup maps a wide area
        ' number to a historical group of type 5 or lower.
        ReDim areaGroupNarrow(AreaCount)
        ReDim areaGroup(AreaCount)
        ReDim CorpsSource(GroupCounter)
        ReDim CorpsTopGroup(GroupCounter)

        ' Later lookups into areaGroup only use area numbers above 0, so slot 0 is never read and
        ' is left as it is.
        For i = 1 To AreaCount
            areaGroup(i) = -1
        Next

        '1) Maps that already contain groups should have those groups IDs imported from current regime memory
        If game.Data.RegimeObj(game.Data.Turn).AIGroupCounter > -1 Then
            ' A stored counter of -1 means the regime has no saved groups. Otherwise it is the
            ' highest stored index, so each array gets GroupCounter + 1 slots.
            GroupCounter = game.Data.RegimeObj(game.Data.Turn).AIGroupCounter
            ReDim GroupType(GroupCounter)
            ReDim GroupHis(GroupCounter)
            ReDim GroupName(GroupCounter)
            ReDim GroupAttack(GroupCounter)
            ReDim GroupDefend(GroupCounter)
            ReDim GroupFallBack(GroupCounter)
            ReDim GroupFollowUp(GroupCounter)
            ReDim TempGroupTarget(GroupCounter)
            ReDim CorpsLoc(GroupCounter)
            ReDim CorpsTopGroup(GroupCounter)

            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("IMPORT GROUPS FROM REGIME MEMORY")
            ' Groups are copied at their stored index, so the AIGroup values units kept from the
            ' last turn still point at the same group.
            For i = 0 To GroupCounter
                GroupType(i) = game.Data.RegimeObj(game.Data.Turn).AIGroupType(i)
                GroupName(i) = game.Data.RegimeObj(game.Data.Turn).AIGroupName(i)
                GroupHis(i) = game.Data.RegimeObj(game.Data.Turn).AIGroupHis(i)
                GroupAttack(i) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(i)
                GroupDefend(i) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(i)
                GroupFollowUp(i) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(i)
                GroupFallBack(i) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(i)
                CorpsTopGroup(i) = game.Data.RegimeObj(game.Data.Turn).AICorpsTopGroup(i)
                If tlog = True Then AddLog(Trim(Str(i)) & ", " & GroupName(i) & ", Type=" & Trim(Str(GroupType(i))))
            Next

            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("RESET UNITS THAT ARE SET TO NON-EXISTING GROUP")
            ' Only own units with PreDef -1 are checked. A stored group index above the imported
            ' counter is cleared, so the passes below can regroup that unit.
            For i = 0 To game.Data.UnitCounter
                If Me.GetRegime(game.Data.UnitObj(i).Regime) = Me.GetGameDataTurn Then
                    If game.Data.UnitObj(i).PreDef = -1 Then
                        If game.Data.UnitObj(i).AIGroup > GroupCounter Then
                            game.Data.UnitObj(i).AIGroup = -1
                            If tlog = True Then AddLog(game.Data.UnitObj(i).Name & " has been reset to group -1")
                        End If
                        'Also reset HQ if current HQ is not controlled
                        hqUnitNo = game.Data.UnitObj(i).HQ
                        ' An HQ link to a unit of another regime is dropped, so pass 2b cannot
                        ' attach this unit to that HQ's group.
                        If hqUnitNo > -1 Then
                            If Me.GetRegime(game.Data.UnitObj(hqUnitNo).Regime) <> Me.GetGameDataTurn Then
                                game.Data.UnitObj(i).HQ = -1
                            End If
                        End If
                    End If
                End If
            Next

            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("REMOVE GROUPS DUE TO NO UNITS LEFT ASSIGNED TO IT")
            ' The loop walks downwards so shifting the higher groups down by one never skips a
            ' group. For example, with groups 0 to 3 and group 1 lacking an HQ, groups 2 and 3
            ' become 1 and 2, and GroupCounter drops from 3 to 2.
            For i = GroupCounter To 0 Step -1
                hqUnitNo = Me.GetGroupHQ(i)
                If hqUnitNo = -1 Then
                    If tlog = True Then AddLog(Trim(Str(i)) & ", " & GroupName(i) & " is being removed.")
                    For j = i To GroupCounter - 1
                        GroupType(j) = GroupType(j + 1)
                        GroupName(j) = GroupName(j + 1)
                        GroupAttack(j) = GroupAttack(j + 1)
                        GroupDefend(j) = GroupDefend(j + 1)
                        GroupFallBack(j) = GroupFallBack(j + 1)
                        GroupFollowUp(j) = GroupFollowUp(j + 1)
                        GroupHis(j) = GroupHis(j + 1)
                        CorpsTopGroup(j) = CorpsTopGroup(j + 1)
                    Next
                    ' The counter shrinks before the relink loops run, so they cover only the
                    ' surviving groups.
                    GroupCounter -= 1
                    ' Top-group links follow the shift too. A link to the removed group is dropped.
                    For j = 0 To GroupCounter
                        If CorpsTopGroup(j) = i Then
                            CorpsTopGroup(j) = -1
                        ElseIf CorpsTopGroup(j) > i Then
                            CorpsTopGroup(j) -= 1
                        End If
                    Next
                    ' Every own unit whose group index is above i is lowered by one, so the index
                    ' follows the shift. A unit still in group i (off the map) is reset to -1.
                    For j = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(j).PreDef = -1 AndAlso game.Data.UnitObj(j).AIGroup >= i And Me.GetRegime(game.Data.UnitObj(j).Regime) = Me.GetGameDataTurn Then
                            If game.Data.UnitObj(j).AIGroup = i Then
                                game.Data.UnitObj(j).AIGroup = -1
                            Else
                                game.Data.UnitObj(j).AIGroup = game.Data.UnitObj(j).AIGroup - 1
                            End If
                        End If
                    Next
                End If
            Next

        Else
            ' No saved groups exist, so the group arrays are sized by the unit count. Each later
            ' pass grows them with ReDim Preserve as it adds a group.
            ReDim GroupType(game.Data.UnitCounter)
            ReDim GroupHis(game.Data.UnitCounter)
            ReDim GroupName(game.Data.UnitCounter)
            ReDim GroupAttack(game.Data.UnitCounter)
            ReDim GroupDefend(game.Data.UnitCounter)
            ReDim GroupFallBack(game.Data.UnitCounter)
            ReDim GroupFollowUp(game.Data.UnitCounter)
            ReDim TempGroupTarget(GroupCounter)
            ReDim CorpsLoc(GroupCounter)
            ReDim CorpsTopGroup(GroupCounter)

            ' Every area starts with no Kampfgruppe group recorded.
            For i = 0 To AreaCount
                areaGroupNarrow(i) = -1
            Next

            ' With GroupCounter at -1, the first group created gets index 0. Clearing every own
            ' unit's AIGroup makes all of them candidates for the passes below.
            GroupCounter = -1
            For i = 0 To game.Data.UnitCounter
                If Me.GetRegime(game.Data.UnitObj(i).Regime) = Me.GetGameDataTurn Then
                    game.Data.UnitObj(i).AIGroup = -1
                End If
            Next

        End If

        '2) Create new groups based on existing unassigned HQs of corps (historical) or subcorps

        If tlog = True Then
            AddLog("")
            AddLog("START MAKING GROUPS AND ASSIGNING UNITS")
        End If
        ' CorpsTopGroup is grown to a fixed upper bound with its contents kept, so new groups can
        ' store their top-group link. It is trimmed back to GroupCounter at the end.
        ReDim Preserve CorpsTopGroup(990)
        For i = 0 To game.Data.UnitCounter

            '2a) Create unit as a corps group if it is a HQ without a group assigned
            If game.Data.UnitObj(i).PreDef = -1 AndAlso Me.GetRegime(game.Data.UnitObj(i).Regime) = Me.GetGameDataTurn And game.Data.UnitObj(i).AIGroup = -1 AndAlso game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 And Me.GetRegime(game.Data.UnitObj(i).Regime) = Me.GetGameDataTurn And game.Data.UnitObj(i).Historical > -1 AndAlso game.HandyFunctionsObj.HasUnitNavySF(i) = False Then
                ' Only HQ units found a group here. The group type is copied from the HQ's
                ' historical record and the group has no top group.
                If game.Data.UnitObj(i).IsHQ Then
                    histno = game.Data.UnitObj(i).Historical

                    GroupCounter += 1
                    ReDim Preserve GroupType(GroupCounter)
                    ReDim Preserve GroupHis(GroupCounter)
                    ReDim Preserve GroupName(GroupCounter)
                    ReDim Preserve GroupAttack(GroupCounter)
                    ReDim Preserve GroupDefend(GroupCounter)
                    ReDim Preserve GroupFallBack(GroupCounter)
                    ReDim Preserve GroupFollowUp(GroupCounter)
                    GroupType(GroupCounter) = game.Data.HistoricalUnitObj(histno).Type
                    GroupHis(GroupCounter) = histno
                    CorpsTopGroup(GroupCounter) = -1
                    GroupName(GroupCounter) = game.Data.UnitObj(i).Name
                    game.Data.UnitObj(i).AIGroup = GroupCounter

                    x = game.Data.UnitObj(i).X
                    y = game.Data.UnitObj(i).Y
                    ' hqUnitNo is reused here to hold the wide area number of the HQ's hex, not a
                    ' unit number.
                    hqUnitNo = Me.AreaMatrixWide(x, y)

                    ' Only groups of type 5 or lower claim their wide area for pass 2b. When two
                    ' such HQs share an area, the one with the higher unit index wins, because it
                    ' writes last.
                    If hqUnitNo > 0 And GroupType(GroupCounter) <= 5 Then
                        areaGroup(hqUnitNo) = GroupCounter
                    End If

                    If tlog = True Then AddLog("(A) Created Historical Group on " & game.Data.UnitObj(i).Name & ", type=" & Trim(Str(GroupType(GroupCounter))))
                End If
            End If
        Next

        '2b) Assign units to HQs of historical corps if within 5 areas
        For i = 0 To game.Data.UnitCounter
            ' This uses the same filters as 2a but drops the HQ and historical requirements, so
            ' any unassigned non-naval own unit on the map is considered.
            If game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 And Me.GetRegime(game.Data.UnitObj(i).Regime) = Me.GetGameDataTurn AndAlso game.Data.UnitObj(i).AIGroup = -1 AndAlso game.HandyFunctionsObj.HasUnitNavySF(i) = False Then
                hqUnitNo = game.Data.UnitObj(i).HQ
                ' An HQ's own HQ link is ignored. An unassigned HQ then matches neither branch
                ' below and is left for later passes.
                If game.Data.UnitObj(i).IsHQ Then
                    hqUnitNo = -1
                End If
                If hqUnitNo > -1 Then
                    If game.Data.UnitObj(hqUnitNo).AIGroup > -1 Then
                        ' The HQ's group qualifies when its type is 5 or lower. A unit with air
                        ' units qualifies for any group type.
                        If GroupType(game.Data.UnitObj(hqUnitNo).AIGroup) <= 5 Or game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) = True Then
                            histno = game.Data.UnitObj(hqUnitNo).Historical
                            If histno > -1 Then
                                ' The target group comes from GetGroup on the HQ's historical
                                ' number, not from the HQ's own AIGroup. A result of -1 leaves the
                                ' unit unassigned.
                                mainGroup = Me.GetGroup(histno)
                                If mainGroup > -1 Then
                                    x = game.Data.UnitObj(i).X
                                    y = game.Data.UnitObj(i).Y
                                    x2 = game.Data.UnitObj(hqUnitNo).X
                                    y2 = game.Data.UnitObj(hqUnitNo).Y
                                    ' The unit joins in any of these cases: it shares the HQ's
                                    ' wide area, one unit's narrow area equals the other's wide
                                    ' area, it lies within distance 5 of the HQ, or it has air
                                    ' units. For example, a unit 4 hexes away in a different area
                                    ' joins, while one 6 hexes away in a different area stays at
                                    ' -1 for later passes.
                                    foundGroup = 0
                                    If AreaMatrixWide(x, y) = AreaMatrixWide(x2, y2) Then foundGroup = 1
                                    If AreaMatrixNarrow(x, y) = AreaMatrixWide(x2, y2) Then foundGroup = 1
                                    If AreaMatrixWide(x, y) = AreaMatrixNarrow(x2, y2) Then foundGroup = 1
                                    dis = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999)
                                    If dis <= 5 Then foundGroup = 1
                                    If game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) = True Then foundGroup = 1
                                    If foundGroup = 1 Then
                                        If tlog = True Then AddLog("(A2) " & game.Data.UnitObj(i).Name & " has been added to group " & Trim(Str(mainGroup)) & " of HQ: " & game.Data.UnitObj(hqUnitNo).Name)
                                        game.Data.UnitObj(i).AIGroup = mainGroup
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' A unit with no HQ link and no HQ role of its own falls back on the group
                    ' that 2a recorded for its area. The wide area is tried first and the narrow
                    ' area only when the wide value is below 1.
                    If game.Data.UnitObj(i).HQ = -1 And game.Data.UnitObj(i).IsHQ = False Then
                        'no HQ assigned to the unit, see if it can be add to an existing HQ group anyway
                        hqUnitNo = Me.AreaMatrixWide(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)
                        If hqUnitNo < 1 Then hqUnitNo = Me.AreaMatrixNarrow(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)
                        If hqUnitNo > 0 Then
                            If areaGroup(hqUnitNo) > -1 Then
                                game.Data.UnitObj(i).AIGroup = areaGroup(hqUnitNo)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        '2c) Assign units to HQs of subcorps if within 5 areas
        For i = 0 To GroupCounter
            ' This pass covers every group of type 5 or lower, whether it was imported or made in
            ' 2a.
            If GroupType(i) <= 5 Then
                ' A group whose HQ lookup returns -1 cannot attract units here.
                hqUnitNo = Me.GetGroupHQ(i)
                If hqUnitNo > -1 Then
                    For j = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(j).PreDef = -1 AndAlso game.Data.UnitObj(j).X > -1 And Me.GetRegime(game.Data.UnitObj(j).Regime) = Me.GetGameDataTurn And game.Data.UnitObj(j).PreDef = -1 AndAlso game.Data.UnitObj(j).AIGroup = -1 And game.Data.UnitObj(j).IsHQ = False AndAlso game.HandyFunctionsObj.HasUnitNavySF(j) = False Then
                            x = game.Data.UnitObj(j).X
                            y = game.Data.UnitObj(j).Y
                            x2 = game.Data.UnitObj(hqUnitNo).X
                            y2 = game.Data.UnitObj(hqUnitNo).Y
                            ' Area matches apply to every group type. A distance of 5 or less
                            ' counts only for type-1 groups. Direct subordination of the unit to
                            ' the HQ counts only for type-5 groups, and only when rule variable
                            ' 888 equals 1. Air units join in every case.
                            foundGroup = 0
                            If AreaMatrixWide(x, y) = AreaMatrixWide(x2, y2) Then foundGroup = 1
                            If AreaMatrixNarrow(x, y) = AreaMatrixWide(x2, y2) Then foundGroup = 1
                            If AreaMatrixWide(x, y) = AreaMatrixNarrow(x2, y2) Then foundGroup = 1
                            dis = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999)
                            If GroupType(i) = 1 And dis <= 5 Then
                                foundGroup = 1
                            Else
                                If game.Data.RuleVar(888) = 1 And GroupType(i) = 5 Then
                                    If game.Data.UnitObj(j).HQ = hqUnitNo Then foundGroup = 1
                                End If
                            End If
                            If game.HandyFunctionsObj.HasUnitAirSF(j, False, False, False) = True Then foundGroup = 1
                            If foundGroup = 1 Then
                                ' Groups are visited in index order, and later groups only see
                                ' units still at -1, so the lowest-indexed matching group keeps
                                ' the unit.
                                game.Data.UnitObj(j).AIGroup = i
                                If tlog = True Then AddLog("(B) " & game.Data.UnitObj(j).Name & " has been added to group: " & Trim(Str(i)) & ", " & GroupName(i))
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' Each type-1 group with an HQ claims the narrow area of its HQ's hex. Leftover units
        ' there then join it in 2d instead of founding a Kampfgruppe.
        For i = 0 To GroupCounter
            If GroupType(i) = 1 Then
                Dim divNo As Integer = Me.GetGroupHQ(i)
                If divNo > -1 Then
                    areaNo = AreaMatrixNarrow(game.Data.UnitObj(divNo).X, game.Data.UnitObj(divNo).Y)
                    If areaNo > -1 Then
                        areaGroupNarrow(areaNo) = i
                        areaDefined(areaNo) = 1
                    End If
                End If
            End If
        Next
        '2d) Assign units in each area to a Kampfgruppe group (based only on ones without a group)

        For i = 0 To game.Data.UnitCounter
            ' Only units that every earlier pass left at -1 reach this step.
            If game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 And Me.GetRegime(game.Data.UnitObj(i).Regime) = Me.GetGameDataTurn AndAlso game.HandyFunctionsObj.HasUnitNavySF(i) = False AndAlso game.Data.UnitObj(i).AIGroup = -1 Then
                x = game.Data.UnitObj(i).X
                y = game.Data.UnitObj(i).Y

                ' The order here is the reverse of 2b: the narrow area is tried first and the wide
                ' area is the fallback when the narrow value is below 1.
                hqUnitNo = Me.AreaMatrixNarrow(x, y)
                If hqUnitNo < 1 Then hqUnitNo = Me.AreaMatrixWide(x, y)

                If hqUnitNo > 0 Then
                    ' The first leftover unit in an area without a group founds a type-1 group
                    ' with no historical link, named after the area. Later leftovers in that area
                    ' join it. For example, three loose units in one such area produce one new
                    ' group holding all three.
                    If areaDefined(hqUnitNo) = 0 Then
                        GroupCounter += 1
                        ReDim Preserve GroupType(GroupCounter)
                        ReDim Preserve GroupHis(GroupCounter)
                        ReDim Preserve GroupName(GroupCounter)
                        ReDim Preserve GroupAttack(GroupCounter)
                        ReDim Preserve CorpsTopGroup(GroupCounter)
                        ReDim Preserve GroupDefend(GroupCounter)
                        ReDim Preserve GroupFallBack(GroupCounter)
                        ReDim Preserve GroupFollowUp(GroupCounter)

                        CorpsTopGroup(GroupCounter) = -1
                        GroupType(GroupCounter) = 1
                        GroupHis(GroupCounter) = -1
                        GroupName(GroupCounter) = "KAMPFGRUPPE " & Me.GetAreaName(hqUnitNo, False)
                        game.Data.UnitObj(i).AIGroup = GroupCounter
                        areaDefined(hqUnitNo) = 1
                        areaGroupNarrow(hqUnitNo) = GroupCounter
                        If tlog = True Then AddLog("(C) " & game.Data.UnitObj(i).Name & " has been used to base a kampfgruppe on: " & Trim(Str(GroupCounter)) & " , " & GroupName(GroupCounter))
                    Else
                        ' The area is already flagged, but a unit is added only when a group index
                        ' is actually recorded for it.
                        If areaGroupNarrow(hqUnitNo) > -1 Then
                            game.Data.UnitObj(i).AIGroup = areaGroupNarrow(hqUnitNo)
                            If tlog = True Then AddLog("(C) " & game.Data.UnitObj(i).Name & " is added to existing kampfgruppe: " & Trim(Str(areaGroupNarrow(hqUnitNo))) & " , " & GroupName(areaGroupNarrow(hqUnitNo)))
                        End If
                    End If
                End If

            End If
        Next

        '2e) Create subcorps groups if units of a corps are unassigned
        ReDim tstring(1)
        ' Subcorps splitting runs only when rule variable 889 is above 0.
        If game.Data.RuleVar(889) > 0 Then
            For i = 0 To GroupCounter
                'For each corps
                If GroupType(i) = 5 Then
                    ReDim tstring(game.Data.UnitCounter)
                    counter = 0
                    ' tarea collects, for the current type-5 group, the subcorps historical
                    ' numbers found among its units, each with a unit count as its weight.
                    tarea = New SimpleList
                    '... check if any subcorps has not been created as a side-group
                    For j = 0 To game.Data.UnitCounter
                        ' The scan covers own units on the map that currently sit in corps group
                        ' i.
                        If game.Data.UnitObj(j).X > -1 And game.Data.UnitObj(j).PreDef = -1 And Me.GetRegime(game.Data.UnitObj(j).Regime) = Me.GetGameDataTurn AndAlso game.Data.UnitObj(j).AIGroup = i Then
                            histno = game.Data.UnitObj(j).Historical
                            If histno > -1 Then
                                ' Only units whose historical record has type 2 produce an entry.
                                If game.Data.HistoricalUnitObj(histno).Type = 2 Then 'subcorps
                                    tstring(j) = 1
                                    ' j2 counts every own unit of the same group with the same
                                    ' historical number, this one included. The result becomes the
                                    ' entry's weight.
                                    j2 = 0
                                    For k = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(k).PreDef = -1 And game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).PreDef = -1 And Me.GetRegime(game.Data.UnitObj(k).Regime) = Me.GetGameDataTurn AndAlso game.Data.UnitObj(k).AIGroup = i AndAlso histno = game.Data.UnitObj(k).Historical Then
                                            tstring(k) = 1
                                            j2 += 1
                                        End If
                                    Next
                                    tarea.Add(histno, j2, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Next

                    If tarea.Counter > -1 Then
                        For j = 0 To tarea.Counter
                            histno = tarea.Id(j)
                            ' A weight above 1 means at least two own units of the group share
                            ' this historical number. A lone unit stays in the corps group. For
                            ' example, a weight of 3 creates one new type-2 group.
                            If tarea.Weight(j) > 1 Then
                                GroupCounter += 1
                                ReDim Preserve GroupType(GroupCounter)
                                ReDim Preserve GroupHis(GroupCounter)
                                ReDim Preserve GroupName(GroupCounter)
                                ReDim Preserve GroupAttack(GroupCounter)
                                ReDim Preserve CorpsTopGroup(GroupCounter)
                                ReDim Preserve GroupDefend(GroupCounter)
                                ReDim Preserve GroupFallBack(GroupCounter)
                                ReDim Preserve GroupFollowUp(GroupCounter)

                                GroupType(GroupCounter) = 2
                                GroupHis(GroupCounter) = histno
                                ' The new subcorps group links back to the corps group i it was
                                ' split from, through CorpsTopGroup.
                                CorpsTopGroup(GroupCounter) = i
                                GroupName(GroupCounter) = "Subcorps " & game.Data.HistoricalUnitObj(histno).Name
                                ' This loop moves every unit carrying the historical number into
                                ' the new group. It applies no regime, map or PreDef filter.
                                For l = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(l).Historical = histno Then
                                        game.Data.UnitObj(l).AIGroup = GroupCounter
                                    End If
                                Next
                                If tlog = True Then AddLog("(D) Created Subcorps Group on " & GroupName(GroupCounter) & ", type=" & Trim(Str(GroupType(GroupCounter))))
                            End If
                        Next
                    End If
                End If
            Next
        End If


        ' The group arrays are trimmed to exactly GroupCounter + 1 slots. When no group exists,
        ' they keep their earlier size.
        If GroupCounter > -1 Then
            ReDim Preserve GroupType(GroupCounter)
            ReDim Preserve GroupHis(GroupCounter)
            ReDim Preserve GroupName(GroupCounter)
            ReDim Preserve GroupAttack(GroupCounter)
            ReDim Preserve CorpsTopGroup(GroupCounter)
            ReDim Preserve GroupDefend(GroupCounter)
            ReDim Preserve GroupFallBack(GroupCounter)
            ReDim Preserve GroupFollowUp(GroupCounter)
            ReDim Preserve CorpsTopGroup(GroupCounter)
        End If
        ' The strength arrays are recreated empty with one slot per group, so their values must be
        ' computed after this call.
        ReDim CorpsStrength(GroupCounter)
        ReDim CorpsAirStrength(GroupCounter)
        ReDim CorpsTempAirStrength(GroupCounter)


    End Sub


End Class
