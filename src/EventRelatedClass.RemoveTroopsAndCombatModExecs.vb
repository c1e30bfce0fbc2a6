' Applies scripted event effects to the shared game state in game.Data. The effects are: thinning
' or deleting troops, scaling supply, setting offensive and defensive modifiers, writing hex
' labels, granting or revoking research, and setting regime and location-type flags. The
' troop-removal methods share one pattern. They pick units (all units, units under a historical
' HQ, or the units on one hex of game.EditObj.EventMap), roll each item of every matching SF entry
' against a percentage, and pass the count to game.HandyFunctionsObj.RemoveTroops. Units left with
' no SF entries are then deleted unless they are HQs. ExecReadinessLossByArea leaves its count of
' affected units in TempVar(999), and ExecSetLabel appends that value to its label text when it is
' positive.
Partial Public Class EventRelatedClass
    Public Sub ExecRemoveTroopsGlobal(ByVal sftypegroup As Int32, ByVal people As Int32, ByVal reinftype As Integer, ByVal percentage As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim x As Int32
        Dim y As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        ' The filters sftypegroup, people and reinftype each accept -1 as "match anything";
        ' percentage is applied per item, not per SF entry.
        sfcounter = 0
        ' Units are walked from the highest index down, so if RemoveUnit renumbers units above the
        ' one removed, the units still to be visited keep their indices.
        For i = game.Data.UnitCounter To 0 Step -1
            ' Only units whose PreDef is -1 are touched; every other unit is skipped entirely.
            If game.Data.UnitObj(i).PreDef = -1 Then
                x = game.Data.UnitObj(i).X
                y = game.Data.UnitObj(i).Y
                ' SFCount is recorded before any removal, so the deletion test below can tell a
                ' unit that was emptied by this call (stacksize > -1) from one that already had no
                ' SF entries.
                stacksize = game.Data.UnitObj(i).SFCount
                units_selected = New SimpleList
                ' SF entries are walked from the last index down, so any shrinking of SFList
                ' caused by RemoveTroops cannot skip an entry that has not been visited yet.
                For j = game.Data.UnitObj(i).SFCount To 0 Step -1
                    sfslot = game.Data.UnitObj(i).SFList(j)
                    sfcounter += 1
                    Type = game.Data.SFObj(sfslot).Type
                    ppl = game.Data.SFObj(sfslot).People
                    xp = game.Data.SFObj(sfslot).Xp
                    rdn = game.Data.SFObj(sfslot).Rdn
                    ap = game.Data.SFObj(sfslot).Ap
                    mor = game.Data.SFObj(sfslot).Mor
                    entr = game.Data.SFObj(sfslot).CurrentEntrench
                    amount_left = 0
                    ' Each of the three tests passes either on an exact match or when its
                    ' parameter is -1. For example, sftypegroup -1, people 2 and reinftype -1
                    ' selects every SF entry whose People is 2, whatever its type group or
                    ' reinforcement type.
                    If (game.Data.SFTypeObj(Type).UnitGroup = sftypegroup Or sftypegroup = -1) And (game.Data.SFObj(sfslot).People = people Or people = -1) And (game.Data.SFTypeObj(Type).ReinforcementType = reinftype Or reinftype = -1) Then
                        ' Each item in the SF entry's Qty gets its own roll, so the number removed
                        ' varies from call to call. For example, with Qty 4, percentage 50 and
                        ' rolls 12, 73, 50, 91, amount_left ends at 2.
                        For dummy = 1 To game.Data.SFObj(sfslot).Qty
                            ' Or evaluates both sides, so a roll is drawn even when percentage
                            ' exceeds 99. Any percentage of 100 or more removes every item of the
                            ' entry.
                            If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                amount_left += 1
                            End If
                        Next
                    End If
                    If amount_left > 0 Then
                        ' The troops are removed by type, people and move type through
                        ' RemoveTroops rather than by slot. The slot's values were read before
                        ' this call, so the loop does not depend on the slot's state afterwards.
                        game.HandyFunctionsObj.RemoveTroops(i, Type, ppl, amount_left, game.Data.SFObj(sfslot).MoveType)
                    End If
                Next
                ' A unit is deleted only if it had SF entries at the start, now has none, and is
                ' not an HQ. Passing a percentage of 999 or more also deletes emptied HQs.
                If stacksize > -1 And game.Data.UnitObj(i).SFCount = -1 And (game.Data.UnitObj(i).IsHQ = False Or percentage >= 999) Then
                    ' The selection is cleared before deletion so the editor is not left pointing
                    ' at a unit index that no longer exists.
                    If game.EditObj.UnitSelected = i Then
                        game.EditObj.UnitSelected = -1
                    End If
                    ' A unit with X of -1 has no hex position, so there is no hex unit list to
                    ' take it out of.
                    If x > -1 Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(i)
                    End If
                    ' The unit is taken off the event map's hex list first, and only then deleted
                    ' from the unit array.
                    game.Data.RemoveUnit(i, Nothing, False)
                End If
            End If
        Next
    End Sub

    Public Sub ExecRemoveTroopsHistorical(ByVal sftypegroup As Int32, ByVal his As Int32, ByVal reinftype As Integer, ByVal percentage As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim x As Int32
        Dim y As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList
        Dim succeed As Boolean

        sfcounter = 0
        ' The walk runs from the highest index down, as in ExecRemoveTroopsGlobal, and only units
        ' with an HQ are considered.
        For i = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).HQ > -1 Then
                succeed = False
                ' A unit matches when its direct HQ's historical unit has ID his. Its HQ's own HQ
                ' is checked as well, but only inside this branch. A unit whose direct HQ has no
                ' historical entry is therefore never matched through the grand-HQ.
                If game.Data.UnitObj(game.Data.UnitObj(i).HQ).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(i).HQ).Historical).ID = his Then
                        succeed = True
                    End If
                    ' This tests the second level of the chain, so a unit two levels below the
                    ' named historical HQ is also thinned.
                    If game.Data.UnitObj(game.Data.UnitObj(i).HQ).HQ > -1 Then
                        If game.Data.UnitObj(game.Data.UnitObj(game.Data.UnitObj(i).HQ).HQ).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(game.Data.UnitObj(i).HQ).HQ).Historical).ID = his Then
                                succeed = True
                            End If
                        End If
                    End If
                    If succeed Then
                        x = game.Data.UnitObj(i).X
                        y = game.Data.UnitObj(i).Y
                        units_selected = New SimpleList
                        For j = game.Data.UnitObj(i).SFCount To 0 Step -1
                            sfslot = game.Data.UnitObj(i).SFList(j)
                            sfcounter += 1
                            Type = game.Data.SFObj(sfslot).Type
                            ppl = game.Data.SFObj(sfslot).People
                            xp = game.Data.SFObj(sfslot).Xp
                            rdn = game.Data.SFObj(sfslot).Rdn
                            ap = game.Data.SFObj(sfslot).Ap
                            mor = game.Data.SFObj(sfslot).Mor
                            entr = game.Data.SFObj(sfslot).CurrentEntrench
                            amount_left = 0
                            ' Unlike the global variant, there is no people filter here; only unit
                            ' group and reinforcement type are tested, each with -1 as a wildcard.
                            If (game.Data.SFTypeObj(Type).UnitGroup = sftypegroup Or sftypegroup = -1) And (game.Data.SFTypeObj(Type).ReinforcementType = reinftype Or reinftype = -1) Then
                                For dummy = 1 To game.Data.SFObj(sfslot).Qty
                                    If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                        amount_left += 1
                                    End If
                                Next
                            End If
                            If amount_left > 0 Then
                                game.HandyFunctionsObj.RemoveTroops(i, Type, ppl, amount_left, game.Data.SFObj(sfslot).MoveType)
                            End If
                        Next
                        ' An emptied unit is deleted whenever it is not an HQ; there is no
                        ' stacksize test and no percentage override for HQs in this variant.
                        If game.Data.UnitObj(i).SFCount = -1 And game.Data.UnitObj(i).IsHQ = False Then
                            If game.EditObj.UnitSelected = i Then
                                game.EditObj.UnitSelected = -1
                            End If
                            If x > -1 Then
                                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(i)
                            End If
                            game.Data.RemoveUnit(i, Nothing, False)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    Public Sub ExecRemoveSupplyHistorical(ByVal his As Int32, ByVal percentage As Int32, ByVal data1 As Int32, ByVal data2 As Int32, ByVal datastring As String)
        Dim i As Int32
        Dim x As Int32
        Dim y As Int32
        Dim units_selected As SimpleList
        Dim succeed As Boolean

        For i = game.Data.UnitCounter To 0 Step -1
            ' AndAlso stops the HQ lookup when HQ is -1. And and AndAlso share one precedence and
            ' group from left to right, so the first two tests are evaluated together before the
            ' lookup.
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).HQ > -1 AndAlso game.Data.UnitObj(game.Data.UnitObj(i).HQ).Historical > -1 Then
                ' Only the direct HQ is matched against his; the grand-HQ is not consulted here.
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(i).HQ).Historical).ID = his Then
                    x = game.Data.UnitObj(i).X
                    y = game.Data.UnitObj(i).Y
                    units_selected = New SimpleList
                    ' Supply is scaled to percentage of its current value; for example, Supply 250
                    ' with percentage 40 gives CInt(100.0) = 100. CInt rounds halves to the even
                    ' integer, so 2.5 becomes 2.
                    game.Data.UnitObj(i).Supply = CInt(game.Data.UnitObj(i).Supply * (percentage / 100.0))
                    ' SupplyConsume is overwritten with data1 for every matched unit, whatever the
                    ' percentage is.
                    game.Data.UnitObj(i).SupplyConsume = data1
                End If
            End If
        Next
    End Sub

    Public Sub ExecRemoveTroopsByReinforcementType(ByVal ix As Int32, ByVal iy As Int32, ByVal rgroup As Int32, ByVal percentage As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList
        Dim add As Int32
        Dim UnitNr As Int32
        Dim IsAreaHQ As Boolean

        ' When ix is -1 the hex pass is skipped, and iy is then read as a unit index by the second
        ' pass below.
        If ix > -1 Then
            ' The hex's units are walked from the last list entry down, because emptied units are
            ' taken out of this same list inside the loop.
            For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
                UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
                units_selected = New SimpleList
                For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                    sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                    sfcounter += 1
                    Type = game.Data.SFObj(sfslot).Type
                    ppl = game.Data.SFObj(sfslot).People
                    xp = game.Data.SFObj(sfslot).Xp
                    rdn = game.Data.SFObj(sfslot).Rdn
                    ap = game.Data.SFObj(sfslot).Ap
                    mor = game.Data.SFObj(sfslot).Mor
                    entr = game.Data.SFObj(sfslot).CurrentEntrench
                    amount_left = 0
                    ' Only the reinforcement type is filtered; rgroup -1 matches every SF entry.
                    If game.Data.SFTypeObj(Type).ReinforcementType = rgroup Or rgroup = -1 Then
                        For dummy = 1 To game.Data.SFObj(sfslot).Qty
                            If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                amount_left += 1
                            End If
                        Next
                    End If
                    If amount_left > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(UnitNr, Type, ppl, amount_left, game.Data.SFObj(sfslot).MoveType)
                    End If
                Next
                ' Emptied non-HQ units on the hex are removed from the hex list and deleted, as in
                ' the other hex-based variants.
                If game.Data.UnitObj(UnitNr).SFCount = -1 And game.Data.UnitObj(UnitNr).IsHQ = False Then
                    If game.EditObj.UnitSelected = UnitNr Then
                        game.EditObj.UnitSelected = -1
                    End If
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(UnitNr)
                    game.Data.RemoveUnit(UnitNr, Nothing, False)
                End If
            Next
        End If
        ' The second pass walks upward over all units and only thins troops. It neither deletes
        ' units nor changes hex lists, so indices stay stable during the walk.
        For i = 0 To game.Data.UnitCounter
            ' The candidates are placed units with no hex position (X = -1). When ix is -1, the
            ' single unit whose index equals iy is also a candidate, whether or not its PreDef is
            ' -1.
            If (game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X = -1) Or (ix = -1 And iy = i) Then
                add = 0
                If ix = -1 And iy = i Then
                    add = 1
                End If
                ' An off-map unit qualifies when the unit named by its OnBoard field stands at
                ' (ix, iy). AndAlso keeps the OnBoard lookup from running when OnBoard is -1.
                If game.Data.UnitObj(i).OnBoard > -1 AndAlso (game.Data.UnitObj(game.Data.UnitObj(i).OnBoard).X = ix And game.Data.UnitObj(game.Data.UnitObj(i).OnBoard).Y = iy) Then
                    add = 1
                End If
                ' A candidate with add still 0 is off the map but not linked to this hex, so it is
                ' left alone.
                If add = 1 Then
                    UnitNr = i
                    units_selected = New SimpleList
                    For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                        sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                        sfcounter += 1
                        Type = game.Data.SFObj(sfslot).Type
                        ppl = game.Data.SFObj(sfslot).People
                        xp = game.Data.SFObj(sfslot).Xp
                        rdn = game.Data.SFObj(sfslot).Rdn
                        ap = game.Data.SFObj(sfslot).Ap
                        mor = game.Data.SFObj(sfslot).Mor
                        entr = game.Data.SFObj(sfslot).CurrentEntrench
                        amount_left = 0
                        If game.Data.SFTypeObj(Type).ReinforcementType = rgroup Or rgroup = -1 Then
                            For dummy = 1 To game.Data.SFObj(sfslot).Qty
                                If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                    amount_left += 1
                                End If
                            Next
                        End If
                        If amount_left > 0 Then
                            game.HandyFunctionsObj.RemoveTroops(UnitNr, Type, ppl, amount_left, game.Data.SFObj(sfslot).MoveType)
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    Public Sub ExecRemoveTroopsByPeople(ByVal ix As Int32, ByVal iy As Int32, ByVal ppl2 As Int32, ByVal percentage As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        ' There is no -1 guard here, so ix and iy must name a valid hex of the event map.
        For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            Dim UnitNr As Int32
            UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
            units_selected = New SimpleList
            For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                sfcounter += 1
                Type = game.Data.SFObj(sfslot).Type
                ppl = game.Data.SFObj(sfslot).People
                xp = game.Data.SFObj(sfslot).Xp
                rdn = game.Data.SFObj(sfslot).Rdn
                ap = game.Data.SFObj(sfslot).Ap
                mor = game.Data.SFObj(sfslot).Mor
                entr = game.Data.SFObj(sfslot).CurrentEntrench
                ' People must equal ppl2 exactly; there is no wildcard value. Matching SF entries
                ' are rolled per item as in the other removal methods.
                If ppl = ppl2 Then
                    amount_left = 0
                    For dummy = 1 To game.Data.SFObj(sfslot).Qty
                        If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            amount_left += 1
                        End If
                    Next
                    If amount_left > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(UnitNr, Type, ppl, amount_left, game.Data.SFObj(sfslot).MoveType)
                    End If
                End If
            Next
            If game.Data.UnitObj(UnitNr).SFCount = -1 And game.Data.UnitObj(UnitNr).IsHQ = False Then
                If game.EditObj.UnitSelected = UnitNr Then
                    game.EditObj.UnitSelected = -1
                End If
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(UnitNr)
                game.Data.RemoveUnit(UnitNr, Nothing, False)
            End If
        Next
    End Sub

    Public Sub ExecRemoveTroopsByLowMorale(ByVal ix As Int32, ByVal iy As Int32, ByVal mor2 As Int32, ByVal percentage As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        ' The hex's unit list is walked backwards, because emptied units are removed from it
        ' during the walk.
        For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            Dim UnitNr As Int32
            UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
            units_selected = New SimpleList
            For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                sfcounter += 1
                Type = game.Data.SFObj(sfslot).Type
                ppl = game.Data.SFObj(sfslot).People
                xp = game.Data.SFObj(sfslot).Xp
                rdn = game.Data.SFObj(sfslot).Rdn
                ap = game.Data.SFObj(sfslot).Ap
                mor = game.Data.SFObj(sfslot).Mor
                entr = game.Data.SFObj(sfslot).CurrentEntrench
                ' The test is inclusive: with mor2 of 30, an SF entry with Mor 30 is rolled and
                ' one with Mor 31 is not.
                If mor <= mor2 Then
                    amount_left = 0
                    For dummy = 1 To game.Data.SFObj(sfslot).Qty
                        If DrawMod.RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            amount_left += 1
                        End If
                    Next
                    If amount_left > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(UnitNr, Type, ppl, amount_left, game.Data.SFObj(sfslot).MoveType)
                    End If
                End If
            Next
            If game.Data.UnitObj(UnitNr).SFCount = -1 And game.Data.UnitObj(UnitNr).IsHQ = False Then
                If game.EditObj.UnitSelected = UnitNr Then
                    game.EditObj.UnitSelected = -1
                End If
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(UnitNr)
                game.Data.RemoveUnit(UnitNr, Nothing, False)
            End If
        Next
    End Sub

    Public Sub ExecSetCardQuickButton(ByVal card As Int32, ByVal quickmode As Int32, ByVal smally As Int32, ByVal slot As Int32, ByVal datastring As String)
        ' Both values are stored as given, with no range check on card.
        game.Data.ActionCardObj(card).quickButton = quickmode
        game.Data.ActionCardObj(card).quickSmall = smally
    End Sub

    Public Sub ExecSetLabel(ByVal x As Int32, ByVal y As Int32, ByVal type As Int32, ByVal slot As Int32, ByVal datastring As String)
        ' A positive TempVar(999), as left by ExecReadinessLossByArea, is appended to the text.
        ' Str puts a leading space before non-negative numbers and Trim removes it, so "Hit: "
        ' with TempVar(999) of 4 becomes "Hit: 4".
        If game.Data.TempVar(999) > 0 Then
            datastring &= Trim(Str(game.Data.TempVar(999)))
        End If
        ' Types up to 10 go to MakeSpecificAutoLabels on the map in game.EditObj.MapSelected.
        ' Larger types set the secondary label directly on map 0.
        If type <= 10 Then
            game.HandyFunctionsObj.MakeSpecificAutoLabels(x, y, game.EditObj.MapSelected, type, datastring, True)
        Else
            ' The type is shifted down by 10 for the secondary label, so a type of 13 stores
            ' LabelType2 3.
            type -= 10
            game.Data.MapObj(0).HexObj(x, y).LabelText2 = datastring
            game.Data.MapObj(0).HexObj(x, y).LabelType2 = type
        End If
    End Sub

    Public Sub ExecSetSmallLabel(ByVal x As Int32, ByVal y As Int32, ByVal texty As String, ByVal dat4 As Int32, ByVal datastring As String)
        ' The small label is always written on map 0, whatever game.EditObj.EventMap or
        ' MapSelected hold.
        game.Data.MapObj(0).HexObj(x, y).SmallLabel = texty
        game.Data.MapObj(0).HexObj(x, y).SmallLabelType = dat4
    End Sub

    Public Sub ExecSetLabel2(ByVal x As Int32, ByVal y As Int32, ByVal type As Int32, ByVal stringy As String, ByVal datastring As String)
        ' This follows the same split as ExecSetLabel, but takes its text from stringy and never
        ' appends TempVar(999).
        If type <= 10 Then
            game.HandyFunctionsObj.MakeSpecificAutoLabels(x, y, game.EditObj.MapSelected, type, stringy, True)
        Else
            type -= 10
            game.Data.MapObj(0).HexObj(x, y).LabelText2 = stringy
            game.Data.MapObj(0).HexObj(x, y).LabelType2 = type
        End If
    End Sub

    Public Sub ExecReadinessLossByArea(ByVal areaslot As Int32, ByVal areavalue As Int32, ByVal rdnloss As Int32, ByVal chance As Int32, ByVal datastring As String)
        Dim loss_rdn As Int32
        Dim i As Int32
        Dim dummy As Int32
        Dim sflink As Int32
        Dim amountlost As Int32
        Dim affected As Int32

        affected = 0
        For i = 0 To game.Data.UnitCounter
            ' A unit qualifies when it is placed, stands on a hex whose AreaCode(areaslot) equals
            ' areavalue, and belongs to a regime that is not asleep. It must also pass a chance
            ' roll. Rnd returns a value from 0 up to but not including 1, so a chance of 100
            ' always passes.
            If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 AndAlso game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).AreaCode(areaslot) = areavalue AndAlso Not game.Data.RegimeObj(game.Data.UnitObj(i).Regime).Sleep AndAlso Rnd() * 100 <= chance Then
                amountlost = 0
                ' Every SF entry of a qualifying unit loses readiness; there is no type or people
                ' filter.
                For dummy = 0 To game.Data.UnitObj(i).SFCount
                    sflink = game.Data.UnitObj(i).SFList(dummy)
                    ' The loss is proportional to current readiness and uses floating division.
                    ' For example, Rdn 80 with rdnloss 25 loses CInt(20.0) = 20 and drops to 60.
                    game.Data.SFObj(sflink).Rdn -= CInt(game.Data.SFObj(sflink).Rdn * (rdnloss / 100))
                    amountlost += 1
                Next
                ' A unit is counted as affected only when it had at least one SF entry to reduce.
                If amountlost > 0 Then
                    affected += 1
                End If
            End If
        Next
        ' The count always overwrites TempVar(999), even when it is 0, so ExecSetLabel appends
        ' nothing after a pass that hit no units.
        game.Data.TempVar(999) = affected
    End Sub

    Public Sub ExecOffensiveMod(ByVal ix As Int32, ByVal iy As Int32, ByVal sftypegroup As Int32, ByVal tmod As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim UnitNr As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        ' Every unit in the hex's list is visited; the modifier is written to SF entries and
        ' leaves the units themselves unchanged.
        For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
            units_selected = New SimpleList
            For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                sfcounter += 1
                Type = game.Data.SFObj(sfslot).Type
                ppl = game.Data.SFObj(sfslot).People
                xp = game.Data.SFObj(sfslot).Xp
                rdn = game.Data.SFObj(sfslot).Rdn
                ap = game.Data.SFObj(sfslot).Ap
                mor = game.Data.SFObj(sfslot).Mor
                entr = game.Data.SFObj(sfslot).CurrentEntrench
                ' OffMod is overwritten with tmod, not added to, so calling this twice leaves the
                ' second value. A sftypegroup of -1 applies it to every SF entry on the hex.
                If game.Data.SFTypeObj(Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfslot).OffMod = tmod
                End If
            Next
        Next
    End Sub

    Public Sub ExecDefensiveMod(ByVal ix As Int32, ByVal iy As Int32, ByVal sftypegroup As Int32, ByVal tmod As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim UnitNr As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
            units_selected = New SimpleList
            For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                sfcounter += 1
                Type = game.Data.SFObj(sfslot).Type
                ppl = game.Data.SFObj(sfslot).People
                xp = game.Data.SFObj(sfslot).Xp
                rdn = game.Data.SFObj(sfslot).Rdn
                ap = game.Data.SFObj(sfslot).Ap
                mor = game.Data.SFObj(sfslot).Mor
                entr = game.Data.SFObj(sfslot).CurrentEntrench
                ' This uses the same unit-group filter as ExecOffensiveMod, but overwrites DefMod
                ' instead.
                If game.Data.SFTypeObj(Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfslot).DefMod = tmod
                End If
            Next
        Next
    End Sub

    Public Sub ExecRegimeSetting(ByVal regNr As Int32, ByVal type As Int32, ByVal vally As Int32, ByVal data4 As Int32, ByVal datastring As String)
        ' Out-of-range regime numbers are ignored without error.
        If regNr > -1 And regNr <= game.Data.RegimeCounter Then
            ' Only setting type 1 is handled; any other type changes nothing. For type 1, a vally
            ' of 0 or less turns the flag off and any positive value turns it on.
            If type = 1 Then
                If vally <= 0 Then
                    game.Data.RegimeObj(regNr).UseAlternateActionCardPics = False
                Else
                    game.Data.RegimeObj(regNr).UseAlternateActionCardPics = True
                End If
            End If
        End If
    End Sub

    Public Sub ExecOffensiveModByPeople(ByVal ix As Int32, ByVal iy As Int32, ByVal people As Int32, ByVal tmod As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim UnitNr As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
            units_selected = New SimpleList
            For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                sfcounter += 1
                Type = game.Data.SFObj(sfslot).Type
                ppl = game.Data.SFObj(sfslot).People
                xp = game.Data.SFObj(sfslot).Xp
                rdn = game.Data.SFObj(sfslot).Rdn
                ap = game.Data.SFObj(sfslot).Ap
                mor = game.Data.SFObj(sfslot).Mor
                entr = game.Data.SFObj(sfslot).CurrentEntrench
                ' The filter is on SF entry people, with -1 matching all; OffMod is overwritten
                ' with tmod.
                If game.Data.SFObj(sfslot).People = people Or people = -1 Then
                    game.Data.SFObj(sfslot).OffMod = tmod
                End If
            Next
        Next
    End Sub

    Public Sub ExecDefensiveModByPeople(ByVal ix As Int32, ByVal iy As Int32, ByVal people As Int32, ByVal tmod As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim UnitNr As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter To 0 Step -1
            UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(i)
            units_selected = New SimpleList
            For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                sfcounter += 1
                Type = game.Data.SFObj(sfslot).Type
                ppl = game.Data.SFObj(sfslot).People
                xp = game.Data.SFObj(sfslot).Xp
                rdn = game.Data.SFObj(sfslot).Rdn
                ap = game.Data.SFObj(sfslot).Ap
                mor = game.Data.SFObj(sfslot).Mor
                entr = game.Data.SFObj(sfslot).CurrentEntrench
                ' This mirrors ExecOffensiveModByPeople, but overwrites DefMod.
                If game.Data.SFObj(sfslot).People = people Or people = -1 Then
                    game.Data.SFObj(sfslot).DefMod = tmod
                End If
            Next
        Next
    End Sub

    Public Sub ExecOffensiveModByRegime(ByVal regnr As Int32, ByVal pplnr As Int32, ByVal sftypegroup As Int32, ByVal tmod As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim x As Int32
        Dim y As Int32
        Dim UnitNr As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        ' Both bounds are inclusive, so the loops cover indices 0 through MapWidth and 0 through
        ' MapHeight of the event map. Only units listed on a hex are reached; units with no hex
        ' position are not.
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                    UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                    units_selected = New SimpleList
                    ' Regime is tested per unit and -1 matches every regime. People and unit group
                    ' are then tested per SF entry, each also with -1 as a wildcard.
                    If game.Data.UnitObj(UnitNr).Regime = regnr Or regnr = -1 Then
                        For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                            sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                            sfcounter += 1
                            Type = game.Data.SFObj(sfslot).Type
                            ppl = game.Data.SFObj(sfslot).People
                            xp = game.Data.SFObj(sfslot).Xp
                            rdn = game.Data.SFObj(sfslot).Rdn
                            ap = game.Data.SFObj(sfslot).Ap
                            mor = game.Data.SFObj(sfslot).Mor
                            entr = game.Data.SFObj(sfslot).CurrentEntrench
                            ' Both filters must pass before OffMod is overwritten with tmod.
                            If (game.Data.SFObj(sfslot).People = pplnr Or pplnr = -1) And (game.Data.SFTypeObj(Type).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                                game.Data.SFObj(sfslot).OffMod = tmod
                            End If
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    Public Sub ExecDefensiveModByRegime(ByVal regnr As Int32, ByVal pplnr As Int32, ByVal sftypegroup As Int32, ByVal tmod As Int32, ByVal datastring As String)
        Dim mycounter As Int32
        Dim dummy As Int32
        Dim i As Int32
        Dim j As Int32
        Dim x As Int32
        Dim y As Int32
        Dim UnitNr As Int32
        Dim stacksize As Int32
        Dim sfcounter As Int32
        Dim sfslot As Int32
        Dim Type As Int32
        Dim ppl As Int32
        Dim xp As Int32
        Dim rdn As Int32
        Dim ap As Int32
        Dim mor As Int32
        Dim entr As Int32
        Dim amount_left As Int32
        Dim sfcounter2 As Int32
        Dim units_selected As SimpleList

        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                For i = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                    UnitNr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                    units_selected = New SimpleList
                    If game.Data.UnitObj(UnitNr).Regime = regnr Or regnr = -1 Then
                        For j = game.Data.UnitObj(UnitNr).SFCount To 0 Step -1
                            sfslot = game.Data.UnitObj(UnitNr).SFList(j)
                            sfcounter += 1
                            Type = game.Data.SFObj(sfslot).Type
                            ppl = game.Data.SFObj(sfslot).People
                            xp = game.Data.SFObj(sfslot).Xp
                            rdn = game.Data.SFObj(sfslot).Rdn
                            ap = game.Data.SFObj(sfslot).Ap
                            mor = game.Data.SFObj(sfslot).Mor
                            entr = game.Data.SFObj(sfslot).CurrentEntrench
                            ' This uses the same regime, people and unit-group filters as
                            ' ExecOffensiveModByRegime, but writes DefMod.
                            If (game.Data.SFObj(sfslot).People = pplnr Or pplnr = -1) And (game.Data.SFTypeObj(Type).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                                game.Data.SFObj(sfslot).DefMod = tmod
                            End If
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    Public Sub ExecSetResearch(ByVal reg As Int32, ByVal res As Int32, ByVal val As Int32, ByVal slot As Int32, ByVal datastring As String)
        Dim SFCounter As Int32
        Dim i As Int32
        Dim j As Int32
        Dim check As Int32
        Dim counter As Int32

        ' A val of 1 grants research field res to regime reg; any other value revokes it.
        If val = 1 Then
            ' The field is set before the loops, so the ResField(res) test in the model loop below
            ' already sees it granted.
            game.Data.RegimeObj(reg).ResField(res) = True
            For i = 0 To game.Data.ItemTypeCounter
                ' An item type is affected when res appears in any of its five ResFieldNeeded
                ' slots (indices 0 to 4).
                If game.Data.ItemTypeObj(i).ResFieldNeeded(0) = res Or game.Data.ItemTypeObj(i).ResFieldNeeded(1) = res Or game.Data.ItemTypeObj(i).ResFieldNeeded(2) = res Or game.Data.ItemTypeObj(i).ResFieldNeeded(3) = res Or game.Data.ItemTypeObj(i).ResFieldNeeded(4) = res Then
                    ' Only item types with a Blocks entry take part. Production of the item type
                    ' named in Blocks is switched over to item type i.
                    If game.Data.ItemTypeObj(i).Blocks > -1 Then
                        SFCounter = game.Data.ItemTypeObj(i).Blocks
                        For j = 0 To game.Data.LocCounter
                            ' Locations are filtered by the owner of their hex on the event map
                            ' against game.Data.Turn, which is not necessarily the reg parameter.
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(j).X, game.Data.LocObj(j).Y).Regime = game.Data.Turn Then
                                check = 0
                                ' Production slots 0 through 3 are each checked; a slot is
                                ' switched only if it currently makes the blocked item and
                                ' CanProduceItem reports that i can be produced there.
                                Do
                                    If game.Data.LocObj(j).Production(check) = game.Data.ItemTypeObj(i).Blocks Then
                                        If game.HandyFunctionsObj.CanProduceItem(j, game.Data.Turn, i, -1, False, True).result Then
                                            game.Data.LocObj(j).Production(check) = i
                                            counter += 1
                                        End If
                                    End If
                                    check += 1
                                Loop Until check > 3
                            End If
                        Next
                    End If
                End If
            Next
            Dim s As Int32
            Dim sftypecount As Int32
            Dim sfused As Int32
            Dim amountbuilt As Int32
            For i = 0 To game.Data.SFTypeCounter
                ' Only SF types with a positive ModelID that belong to this regime are considered
                ' for model auto-improvement.
                If game.Data.SFTypeObj(i).ModelID > 0 And game.Data.SFTypeObj(i).ModelRegime = reg Then
                    sftypecount = game.Data.SFTypeCounter
                    sfused = game.Data.SFTypeObj(i).ModelItemType
                    amountbuilt = 0
                    s = 0
                    If game.Data.SFTypeObj(i).ModelAutoImprovement(res) Then
                        ' The improvement event fires only when ModelLastState(res) is still 0, an
                        ' event number above 0 is set, and the regime holds the field. The
                        ' condition uses AndAlso, so the ResField test is reached only after the
                        ' first two pass.
                        If game.Data.SFTypeObj(i).ModelLastState(res) = 0 And game.Data.SFTypeObj(i).ModelImproveEvent(res) > 0 AndAlso game.Data.RegimeObj(reg).ResField(res) Then
                            ' The specific event runs immediately. sftypecount carries
                            ' SFTypeCounter and sfused carries the model's ModelItemType;
                            ' amountbuilt and s start at 0.
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(i).ModelImproveEvent(res), 0, 0, 0, 0, sftypecount, amountbuilt, s, sfused, False)
                            ' Marking the state as 1 makes the event fire once per SF type and
                            ' field, even if research is granted again later.
                            game.Data.SFTypeObj(i).ModelLastState(res) = 1
                        End If
                    End If
                End If
            Next
        Else
            ' The field is cleared first, so the production checks below run after the revocation.
            game.Data.RegimeObj(reg).ResField(res) = False
            For i = 0 To game.Data.ItemTypeCounter
                If game.Data.ItemTypeObj(i).ResFieldNeeded(0) = res Or game.Data.ItemTypeObj(i).ResFieldNeeded(1) = res Or game.Data.ItemTypeObj(i).ResFieldNeeded(2) = res Or game.Data.ItemTypeObj(i).ResFieldNeeded(3) = res Or game.Data.ItemTypeObj(i).ResFieldNeeded(4) = res Then
                    For j = 0 To game.Data.LocCounter
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.LocObj(j).X, game.Data.LocObj(j).Y).Regime = game.Data.Turn Then
                            check = 0
                            Do
                                ' A slot is cleared only if it makes an item needing res and
                                ' CanProduceItem now reports failure. -1 leaves the slot empty,
                                ' and no replacement item is put in its place.
                                If game.Data.LocObj(j).Production(check) = i Then
                                    If Not game.HandyFunctionsObj.CanProduceItem(j, game.Data.Turn, i, -1, False, True).result Then
                                        game.Data.LocObj(j).Production(check) = -1
                                    End If
                                End If
                                check += 1
                            Loop Until check > 3
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    Public Sub ExecLoad_UnitTransfer(ByVal regnr As Int32, ByVal areaslot As Int32, ByVal perhex As Int32, ByVal tmod As Int32, ByVal datastring As String)
        ' Three regime fields are set; tmod and datastring are not used.
        game.Data.RegimeObj(regnr).LoadTransferUnit = True
        game.Data.RegimeObj(regnr).LoadAreaSlot = areaslot
        game.Data.RegimeObj(regnr).LoadPerHex = perhex
    End Sub

    Public Sub ExecLoad_ResearchTransfer(ByVal regnr As Int32, ByVal dat2 As Int32, ByVal perhex As Int32, ByVal tmod As Int32, ByVal datastring As String)
        ' Only the flag is set; dat2, perhex and tmod are not used.
        game.Data.RegimeObj(regnr).LoadResearchTransfer = True
    End Sub

    Public Sub ExecLoad_LocTypeBuildable(ByVal loctyp As Int32, ByVal sett As Int32, ByVal perhex As Int32, ByVal tmod As Int32, ByVal datastring As String)
        ' Only a sett of exactly 1 makes the location type buildable; 0, 2 or any other value
        ' makes it unbuildable.
        If sett = 1 Then
            game.Data.LocTypeObj(loctyp).Buildable = True
        Else
            game.Data.LocTypeObj(loctyp).Buildable = False
        End If
    End Sub

End Class
