' Helpers that turn lists of subformation types, reinforcement ids, units and string-list rows
' into SimpleList tallies. Helper_GetReinfListForToe reads reinforcement ids and quantities from a
' table row, and Helper_GetReinfListForOob adds those up over an OOB row's slots.
' Helper_GetReinfListForUnit measures a unit against its historical predefined unit and returns
' the shortfall. Such reinforcement lists feed Helper_GetSFtypes_ForReinfList, which picks a
' regime's subformation types from a string list, or Helper_GetSHQSFTypeListtForReinfList, which
' takes matching subformations from an HQ unit. The two item-list helpers turn weighted type lists
' into item totals. Everything is read from game.Data; only the caller's shqAlreadyUsed list is
' written, in its Data5 column.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' SL ids are SF type indices and weights are counts. Each type's per-unit amounts in
    ''' SFTypeVar(61) to SFTypeVar(67) are multiplied by the count and added into seven fixed item
    ''' classes. For example, a weight of 3 with SFTypeVar(62) = 4 adds 12 to fuel. Entries that
    ''' share an item class add up across all of SL.
    ''' </summary>
    Public Function Helper_ItemList_ForSFTypeList(ByVal SL As SimpleList, Optional ByVal includeSupplyReserve As Boolean = False, Optional ByVal supplyReserveMod As Single = 1, Optional subtractSFtype As Integer = -1) As SimpleList

        Dim c As String
        c = "SE_Data"
        Dim i As Integer

        Dim stId As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 236, 0, 0))
        Dim stFuel As Integer
        Dim stAmmo As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 238, 0, 0))
        Dim stRations As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 237, 0, 0))
        Dim stSpare8 As Integer
        Dim stSpare9 As Integer
        Dim stSpare10 As Integer
        stSpare8 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 169, 0, 0))
        stSpare9 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 168, 0, 0))
        stSpare10 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 225, 0, 0))
        stFuel = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 228, 0, 0))

        Dim newSL As SimpleList = New SimpleList
        Dim n1, n2, n3, n4, n6, n7, n8 As Integer

        ' Counter is the last index, with -1 meaning empty, so an empty SL returns an empty list.
        For i = 0 To SL.Counter
            Dim id, w As Integer
            id = SL.Id(i)
            w = SL.Weight(i)

            n1 = game.Data.SFTypeObj(id).SFTypeVar(61) 'NO LONGER USES REGULAR AMMO, DEFINED AS STOCK
            n2 = game.Data.SFTypeObj(id).SFTypeVar(62)
            n3 = game.Data.SFTypeObj(id).SFTypeVar(63)
            n4 = game.Data.SFTypeObj(id).SFTypeVar(64)
            n6 = game.Data.SFTypeObj(id).SFTypeVar(65)
            n7 = game.Data.SFTypeObj(id).SFTypeVar(66)
            n8 = game.Data.SFTypeObj(id).SFTypeVar(67)

            newSL.AddWeight(ItemClassEnum.supplies, n1 * w, 0, 0, 0, 0, 0, True, False, False)
            newSL.AddWeight(ItemClassEnum.fuel, n2 * w, 0, 0, 0, 0, 0, True, False, False)
            newSL.AddWeight(ItemClassEnum.rations, n3 * w, 0, 0, 0, 0, 0, True, False, False)
            newSL.AddWeight(ItemClassEnum.spare11, n4 * w, 0, 0, 0, 0, 0, True, False, False)
            newSL.AddWeight(ItemClassEnum.spare12, n6 * w, 0, 0, 0, 0, 0, True, False, False)
            newSL.AddWeight(ItemClassEnum.artilleryAmmo, n7 * w, 0, 0, 0, 0, 0, True, False, False)
            newSL.AddWeight(ItemClassEnum.airAmmo, n8 * w, 0, 0, 0, 0, 0, True, False, False)

            ' With subtractSFtype set, the same seven per-unit amounts of that type, times this
            ' entry's count, are taken back off the running totals. Totals from earlier entries
            ' can be reduced as well, not just this entry's own additions.
            If subtractSFtype > -1 Then
                n1 = game.Data.SFTypeObj(subtractSFtype).SFTypeVar(61) 'NO LONGER USES REGULAR AMMO
                n2 = game.Data.SFTypeObj(subtractSFtype).SFTypeVar(62)
                n3 = game.Data.SFTypeObj(subtractSFtype).SFTypeVar(63)
                n4 = game.Data.SFTypeObj(subtractSFtype).SFTypeVar(64)
                n6 = game.Data.SFTypeObj(subtractSFtype).SFTypeVar(65)
                n7 = game.Data.SFTypeObj(subtractSFtype).SFTypeVar(66)
                n8 = game.Data.SFTypeObj(subtractSFtype).SFTypeVar(67)

                newSL.RemoveWeight(ItemClassEnum.supplies, n1 * w, 0, 0, 0, 0, 0, True, False, True)
                newSL.RemoveWeight(ItemClassEnum.fuel, n2 * w, 0, 0, 0, 0, 0, True, False, True)
                newSL.RemoveWeight(ItemClassEnum.rations, n3 * w, 0, 0, 0, 0, 0, True, False, True)
                newSL.RemoveWeight(ItemClassEnum.spare11, n4 * w, 0, 0, 0, 0, 0, True, False, True)
                newSL.RemoveWeight(ItemClassEnum.spare12, n6 * w, 0, 0, 0, 0, 0, True, False, True)
                newSL.RemoveWeight(ItemClassEnum.artilleryAmmo, n7 * w, 0, 0, 0, 0, 0, True, False, True)
                newSL.RemoveWeight(ItemClassEnum.airAmmo, n8 * w, 0, 0, 0, 0, 0, True, False, True)
                ' Clearing zero-or-lower entries on every pass keeps later entries from adding
                ' onto a total that is already negative.
                newSL.removeWeight0orLower()
            End If

            ' The reserve is only added when nothing is being subtracted, so subtractSFtype
            ' overrides includeSupplyReserve.
            If includeSupplyReserve = True And subtractSFtype = -1 Then
                Dim stam, sta1, sta2, star1, star2, star3 As Integer
                ' All six column numbers are offsets from the base column held in the
                ' itemClassSetup rule variable. Base+9, +8 and +7 hold per-unit reserve amounts,
                ' and base+5, +2 and +0 hold the item class each amount goes into.
                stam = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 5
                sta1 = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 2
                sta2 = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 0
                star1 = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 9
                star2 = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 8
                star3 = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 7

                Dim varSupp, varRat, varFuel As Integer
                ' Math.Ceiling rounds the scaled amount up. For example, an amount of 3 with w = 5
                ' and supplyReserveMod = 0.5 gives 7.5, which becomes 8.
                varSupp = Math.Ceiling(game.Data.SFTypeObj(id).SFTypeVar(star1) * w * supplyReserveMod)
                varRat = Math.Ceiling(game.Data.SFTypeObj(id).SFTypeVar(star2) * w * supplyReserveMod)
                varFuel = Math.Ceiling(game.Data.SFTypeObj(id).SFTypeVar(star3) * w * supplyReserveMod)

                ' Only positive reserves are added. The item class comes from the type's own
                ' variable, so different types can put their reserves into different classes.
                If varSupp > 0 Then newSL.AddWeight(game.Data.SFTypeObj(id).SFTypeVar(stam), varSupp, 0, 0, 0, 0, 0, True, False, False)
                If varRat > 0 Then newSL.AddWeight(game.Data.SFTypeObj(id).SFTypeVar(sta1), varRat, 0, 0, 0, 0, 0, True, False, False)
                If varFuel > 0 Then newSL.AddWeight(game.Data.SFTypeObj(id).SFTypeVar(sta2), varFuel, 0, 0, 0, 0, 0, True, False, False)

            End If

        Next

        Return newSL

    End Function

    ''' <summary>
    ''' Unlike Helper_ItemList_ForSFTypeList, the item classes here are read per type.
    ''' SFTypeVar(45), (47) and (50) name the classes, and SFTypeVar(52), (53) and (54) give the
    ''' per-unit amounts.
    ''' </summary>
    Public Function Helper_SupplyItemList_ForSFTypeList(ByVal SL As SimpleList) As SimpleList

        Dim c As String
        c = "SE_Data"
        Dim i As Integer

        Dim stId As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 236, 0, 0))
        Dim stFuel As Integer
        Dim stAmmo As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 238, 0, 0))
        Dim stRations As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 237, 0, 0))
        Dim stSpare8 As Integer
        Dim stSpare9 As Integer
        Dim stSpare10 As Integer
        stSpare8 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 169, 0, 0))
        stSpare9 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 168, 0, 0))
        stSpare10 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 225, 0, 0))
        stFuel = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 228, 0, 0))

        Dim newSL As SimpleList = New SimpleList
        Dim n1, n2, n3 As Integer

        For i = 0 To SL.Counter
            Dim id, w As Integer
            id = SL.Id(i)
            w = SL.Weight(i)

            n1 = game.Data.SFTypeObj(id).SFTypeVar(52)
            n2 = game.Data.SFTypeObj(id).SFTypeVar(53)
            n3 = game.Data.SFTypeObj(id).SFTypeVar(54)

            ' The class and the amount are paired by position. For example, a weight of 4 with
            ' SFTypeVar(52) = 2 adds 8 to the class named in SFTypeVar(45).
            newSL.AddWeight(game.Data.SFTypeObj(id).SFTypeVar(45), n1 * w, 0, 0, 0, 0, 0, True, False, False)
            newSL.AddWeight(game.Data.SFTypeObj(id).SFTypeVar(47), n2 * w, 0, 0, 0, 0, 0, True, False, False)
            newSL.AddWeight(game.Data.SFTypeObj(id).SFTypeVar(50), n3 * w, 0, 0, 0, 0, 0, True, False, False)

        Next

        Return newSL

    End Function

    ''' <summary>
    ''' Each RL entry is a reinforcement id and a wanted count. The function turns these into a list
    ''' of SF type indices, each weight being that type's share of the count. Data5 holds the type
    ''' index and Data3 a bonus that starts at 0.
    ''' </summary>
    Public Function Helper_GetSFtypes_ForReinfList(ByVal RL As SimpleList, ByVal qualityLevel2 As Boolean, ByVal qualityLevel3 As Boolean, ByVal qualityLevel4 As Boolean, ByVal qualityLevel5 As Boolean, ByVal regId As Integer, Optional ByVal OnlyForReinfTypes As Boolean = False, Optional ByVal getHighestVersion As Boolean = True, Optional ByRef allowedSfTypeList As SimpleList = Nothing, Optional airAIqualityRules As Boolean = False) As SimpleList

        Dim c As String
        c = "SE_Data"
        Dim i, r As Integer
        Dim sl As SimpleList
        Dim y, a, b, epoch, mat, regNr, extraData1 As Integer
        Dim p, q As Integer
        Dim z As Integer

        Dim stId As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 236, 0, 0))
        Dim stFuel As Integer
        Dim stAmmo As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 238, 0, 0))
        Dim stRations As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 237, 0, 0))
        Dim stSpare8 As Integer
        Dim stSpare9 As Integer
        Dim stSpare10 As Integer
        stSpare8 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 169, 0, 0))
        stSpare9 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 168, 0, 0))
        stSpare10 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 225, 0, 0))
        stFuel = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 228, 0, 0))

        Dim stRiq As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 299, 0, 0))

        sl = New SimpleList

        For i = 0 To RL.Counter

            Dim reinfId, reinfTypeId, w As Integer
            reinfId = RL.Id(i)
            reinfTypeId = game.HandyFunctionsObj.GetReinfTypeByID(reinfId)
            w = RL.Weight(i)

            Dim tempTypeList As SimpleList = New SimpleList
            Dim tempHigherVersionList As SimpleList = New SimpleList


            ' In this mode the first SF type, by index, whose ReinforcementType matches gets the
            ' whole count. If no type matches, nothing is added for this entry.
            If OnlyForReinfTypes = True Then

                For p = 0 To game.Data.SFTypeCounter

                    If game.Data.SFTypeObj(p).ReinforcementType = reinfTypeId Then
                        sl.Add(p, w, 0, 0, 0, 0, 0, True, False)
                        Exit For
                    End If

                Next

            Else

                Dim sfTypeInt As Integer

                ' Each row of this string list gives a regime in column 2, an epoch in column 4,
                ' an SF type id in column 5 and a group key in column 6. Only rows for regId that
                ' name a type are used.
                For p = 0 To game.Data.StringListObj(stFuel).Length
                    a = Val(game.Data.StringListObj(stFuel).Data(p, 0))
                    b = Val(game.Data.StringListObj(stFuel).Data(p, 1))
                    regNr = Val(game.Data.StringListObj(stFuel).Data(p, 2))
                    epoch = Val(game.Data.StringListObj(stFuel).Data(p, 4))
                    mat = Val(game.Data.StringListObj(stFuel).Data(p, 5))
                    z = Val(game.Data.StringListObj(stFuel).Data(p, 6))
                    extraData1 = Val(game.Data.StringListObj(stFuel).Data(p, 9))

                    ' A row with no group key gets a key of its own, 1000000 plus the type id, so
                    ' it never competes with other rows.
                    If z < 1 Then
                        z = 1000000 + mat
                    End If

                    If regNr = regId And mat > 0 Then


                        sfTypeInt = game.HandyFunctionsObj.GetSFTypeByID(mat)

                        Dim bypass1 As Boolean = False
                        Dim allowed1 As Boolean = True
                        ' A type missing from allowedSfTypeList is not dropped. It goes down the
                        ' else-branch into the alternatives list only.
                        If Not IsNothing(allowedSfTypeList) Then
                            If allowedSfTypeList.FindNr(sfTypeInt, -1, -1, -1, -1, -1) = -1 Then allowed1 = False
                        End If

                        ' q is the quality level stored for this type and regime in the quality
                        ' list; 0 means no level restriction.
                        q = Val(game.Data.StringListObj(stRiq).GetData2(0, game.Data.SFTypeObj(sfTypeInt).Id, 1, regId, 2))

                        ' VB's And binds tighter than Or, so each "q = n And qualityLevelN" pair
                        ' is tested on its own. With airAIqualityRules, types with Theater 2 or
                        ' above pass only at quality 5.
                        If game.Data.SFTypeObj(sfTypeInt).ReinforcementType = reinfTypeId AndAlso (q = 0 Or q = 2 And qualityLevel2 = True Or q = 3 And qualityLevel3 = True Or q = 4 And qualityLevel4 = True Or q = 5 And qualityLevel5 = True) AndAlso (game.Data.SFTypeObj(sfTypeInt).Theater < 2 Or airAIqualityRules = False Or q = 5) Then

                            If allowed1 = True Then

                                ' tempTypeList holds one chosen type per group key, with the epoch
                                ' in Weight and the type index in Data1. tempHigherVersionList
                                ' collects the other candidates.
                                r = tempTypeList.FindNr(z, -1, -1, -1, -1, -1)
                                ' With getHighestVersion, the newest epoch in each group wins. For
                                ' example, rows in one group with epochs 2 (type A), 5 (type B)
                                ' and 3 (type C) in that order leave B chosen, while A and C go to
                                ' the alternatives list.
                                If getHighestVersion = True Then
                                    If r > -1 Then
                                        If tempTypeList.Weight(r) < epoch Then 'Weight in tempTypeList is used as 'epoch comparison
                                            tempHigherVersionList.Add(z, tempTypeList.Weight(r), tempTypeList.Data1(r), 0, 0, 0, 0, False, True)
                                            tempTypeList.Weight(r) = epoch
                                            tempTypeList.Data1(r) = sfTypeInt
                                        Else
                                            tempHigherVersionList.Add(z, epoch, sfTypeInt, 0, 0, 0, 0, False, True)
                                        End If
                                    Else
                                        tempTypeList.Add(z, epoch, sfTypeInt, 0, 0, 0, 0, True, False)
                                    End If
                                Else
                                    tempTypeList.Add(z, epoch, sfTypeInt, 0, 0, 0, 0, False, False)
                                End If

                            Else
                                ' Disallowed types are kept per group in the alternatives list,
                                ' keeping only the newest epoch when getHighestVersion is set.
                                r = tempHigherVersionList.FindNr(z, -1, -1, -1, -1, -1)
                                If getHighestVersion = True Then
                                    If r > -1 Then
                                        If tempHigherVersionList.Weight(r) < epoch Then 'Weight in tempTypeList is used as 'epoch comparison
                                            tempHigherVersionList.Weight(r) = epoch
                                            tempHigherVersionList.Data1(r) = sfTypeInt
                                        End If
                                    Else
                                        tempHigherVersionList.Add(z, epoch, sfTypeInt, 0, 0, 0, 0, True, False)
                                    End If
                                Else
                                    tempHigherVersionList.Add(z, epoch, sfTypeInt, 0, 0, 0, 0, False, False)
                                End If

                            End If


                        End If

                    End If

                Next

                ' The wanted count w is split evenly over the chosen types, and the first w Mod k
                ' types get one extra. For example, w = 7 over 3 types gives 3, 2 and 2. With w =
                ' 2 over 3 types, the first two get 1 each, and count1 reaching w stops the third
                ' from being added.
                Dim count1 As Integer = 0

                For p = 0 To tempTypeList.Counter
                    If count1 < w Then
                        Dim n As Integer = w Mod (tempTypeList.Counter + 1)
                        Dim weight As Integer = Math.Floor(w / (tempTypeList.Counter + 1))
                        If p < n Then

                            weight += 1

                        End If
                        sl.Add(tempTypeList.Data1(p), weight, 0, 0, 0, 0, tempTypeList.Data1(p), True, False)
                        count1 = count1 + weight
                    End If

                Next
                ' Alternatives are added with weight 0, so they appear in the result as options
                ' without any count.
                For p = 0 To tempHigherVersionList.Counter
                    sl.Add(tempHigherVersionList.Data1(p), 0, 0, 0, 0, 0, tempHigherVersionList.Data1(p), True, False)
                Next

            End If


        Next

        ' Data5 was set to the type index, so this orders the result by type. In OnlyForReinfTypes
        ' mode every Data5 is 0.
        sl.SortOnData5()

        'CHECK IF THERE IS A RELOCATION, AND IF SO, IF IT HAS FINISHED:
        stRiq = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(c, 388, 0, 0))
        ' stRiq now points at list 388 instead of the quality list. A row for 566, at any index,
        ' adds 15 to every entry's Data3, and one for 572 adds 10. Both can apply, giving 25 from the
        ' starting 0, with a cap of 100.
        q = Val(game.Data.StringListObj(stRiq).FindRow2(1, 566, 0, regId))
        If q > -1 Then

            For r = 0 To sl.Counter
                sl.Data3(r) += 15
                If sl.Data3(r) > 100 Then sl.Data3(r) = 100

            Next

        End If

        q = Val(game.Data.StringListObj(stRiq).FindRow2(1, 572, 0, regId))
        If q > -1 Then

            For r = 0 To sl.Counter
                sl.Data3(r) += 10
                If sl.Data3(r) > 100 Then sl.Data3(r) = 100

            Next

        End If

        Return sl

    End Function

    ''' <summary>
    ''' The function takes subformations from HQ unit shqNr to meet each reinforcement request in
    ''' RL. The result is keyed by type and people (Data2). Weight is the count taken, Data1 the
    ''' HQ's total quantity, and Data3, Data4 and Data5 the experience, readiness and morale.
    ''' </summary>
    Public Function Helper_GetSHQSFTypeListtForReinfList(ByVal RL As SimpleList, ByVal shqNr As Integer, ByVal qualityLevel2 As Boolean, ByVal qualityLevel3 As Boolean, ByVal qualityLevel4 As Boolean, ByVal qualityLevel5 As Boolean, Optional ByRef allowedSfTypeList As SimpleList = Nothing, Optional ByRef peopleList As SimpleList = Nothing, Optional ByVal percentage As Integer = 100, Optional ByRef shqAlreadyUsed As SimpleList = Nothing) As SimpleList
        'This function also allows for an extra parameter to exclude higher qualities than Qual1 or Qual2. Percentage should be a listed number between 0 to 100 to get the given percentage of the number of the reserve soldiers required for full compliancy

        Dim q As Integer
        Dim regId As Integer = game.Data.RegimeObj(game.Data.UnitObj(shqNr).Regime).id

        Dim newSl As New SimpleList
        Dim c As String
        c = "SE_Data"
        Dim i, j As Integer
        Dim p, r As Integer
        Dim foundOne As Boolean


        Dim stId As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 236, 0, 0))
        Dim stAmmo As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 238, 0, 0))
        Dim stRations As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 237, 0, 0))
        Dim stSpare8 As Integer
        Dim stSpare9 As Integer
        stSpare8 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 169, 0, 0))
        stSpare9 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 168, 0, 0))

        Dim stRiq As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 299, 0, 0))


        Dim r1, r2 As Integer
        Dim r3 As Single = 0
        Dim i2 As Integer = 0
        ' One slot per HQ subformation counts how many have been taken from it, across every pass
        ' and every RL entry.
        Dim alreadyExtractedArray() As Integer = New Integer(game.Data.UnitObj(shqNr).SFCount) {}

        For i = 0 To RL.Counter

            r = 0
            foundOne = True

            ' Each pass over the HQ takes at most one from each eligible subformation, so requests
            ' are spread round-robin. For example, wanting 3 with type A qty 2 and type B qty 5:
            ' pass one takes A and B, and pass two takes A, after which r = 3 stops the loop. The
            ' loop also stops when a pass finds nothing.
            While foundOne = True And r < RL.Weight(i)

                foundOne = False

                ' Data5 is reset from Weight on every pass. Quantities already used can then be
                ' held back again in full as the same subformations are visited.
                If IsNothing(shqAlreadyUsed) = False Then
                    For r1 = 0 To shqAlreadyUsed.Counter
                        shqAlreadyUsed.Data5(r1) = shqAlreadyUsed.Weight(r1)
                    Next
                End If

                For j = 0 To game.Data.UnitObj(shqNr).SFCount
                    Dim sfnr, sftn, oldSfWeight, reinfTypeId As Integer
                    sfnr = game.Data.UnitObj(shqNr).SFList(j)
                    sftn = game.Data.SFObj(sfnr).Type
                    Dim allowed As Boolean = True
                    If IsNothing(allowedSfTypeList) = False Then
                        If allowedSfTypeList.FindNr(sftn, -1, -1, -1, -1, -1) = -1 Then allowed = False
                    End If

                    ' When a people list is given, the subformation's people must be on it.
                    ' Without a list, people whose tv1 is 11 to 19 are excluded.
                    Dim bypass As Boolean = True
                    If IsNothing(peopleList) = False Then
                        If peopleList.Counter = -1 Then bypass = True
                        If peopleList.FindNr(game.Data.SFObj(sfnr).People, -1, -1, -1, -1, -1) = -1 Then bypass = False
                    Else
                        If game.Data.PeopleObj(game.Data.SFObj(sfnr).People).tv1 >= 11 AndAlso game.Data.PeopleObj(game.Data.SFObj(sfnr).People).tv1 <= 19 Then bypass = False
                    End If

                    'No need to check theater, that should already be checked when constructing this list

                    oldSfWeight = game.Data.SFObj(sfnr).Qty
                    ' What is still available is the quantity minus what earlier passes took,
                    ' minus any matching type and people entries in shqAlreadyUsed.
                    oldSfWeight -= alreadyExtractedArray(j)
                    reinfTypeId = game.Data.SFTypeObj(sftn).ReinforcementType

                    q = Val(game.Data.StringListObj(stRiq).GetData2(0, game.Data.SFTypeObj(sftn).Id, 1, regId, 2))

                    If IsNothing(shqAlreadyUsed) = False And oldSfWeight > 0 Then
                        For r1 = 0 To shqAlreadyUsed.Counter
                            If shqAlreadyUsed.Id(r1) = sftn AndAlso shqAlreadyUsed.Data5(r1) > 0 AndAlso game.Data.SFObj(sfnr).People = shqAlreadyUsed.Data1(r1) Then 'shqAlreadyUsed.weight is used to denote how many have already been taken from the shq
                                r2 = Math.Min(oldSfWeight, shqAlreadyUsed.Data5(r1)) 'Normally, you can only make max 1 person change, but add this code, so later, more persons can be added if need be.
                                oldSfWeight -= r2
                                shqAlreadyUsed.Data5(r1) -= r2
                            End If
                        Next
                    End If


                    ' r < RL.Weight(i) is checked again here so a pass stops taking once the
                    ' request is met partway through the HQ.
                    If reinfTypeId > -1 And oldSfWeight > 0 And r < RL.Weight(i) Then

                        If game.Data.ReinfId(reinfTypeId) = RL.Id(i) And (q = 0 Or q = 2 And qualityLevel2 = True Or q = 3 And qualityLevel3 = True Or q = 4 And qualityLevel4 = True Or q = 5 And qualityLevel5 = True) Then

                            If allowed = True And bypass = True Then

                                r1 = newSl.FindNr(sftn, -1, game.Data.SFObj(sfnr).People, -1, -1, -1)

                                If r1 <= -1 Then
                                    newSl.AddWeight(sftn, 1, 0, game.Data.SFObj(sfnr).People, 0, 0, sftn, False, False, False)
                                Else
                                    newSl.Weight(r1) += 1
                                End If

                                r += 1
                                alreadyExtractedArray(j) += 1
                                foundOne = True

                            Else
                                ' A matching type that is filtered out by allowedSfTypeList or the
                                ' people rule still gets a zero-weight entry, so it shows up as
                                ' present but not taken.
                                r1 = newSl.FindNr(sftn, -1, game.Data.SFObj(sfnr).People, -1, -1, -1)
                                If r1 <= -1 Then
                                    newSl.AddWeight(sftn, 0, 0, game.Data.SFObj(sfnr).People, 0, 0, sftn, False, False, False)
                                End If
                            End If

                        End If

                    End If

                Next

            End While

        Next

        newSl.SortOnData5()

        'Find SF in shq with reinforcement types which exist on the list, and now in reinforcement level (or higher)
        For j = 0 To game.Data.UnitObj(shqNr).SFCount
            Dim sfnr, sftn, oldSfWeight, reinfTypeId As Integer
            ' This second sweep only fills entries created above. Where several subformations
            ' share a type and people, Data1 sums their quantities and the last one's xp, rdn and
            ' mor win; Data5, the sort key, is replaced by morale.
            sfnr = game.Data.UnitObj(shqNr).SFList(j)
            sftn = game.Data.SFObj(sfnr).Type
            oldSfWeight = game.Data.SFObj(sfnr).Qty
            reinfTypeId = game.Data.SFTypeObj(sftn).ReinforcementType
            Dim xp, rdn, mor As Integer
            'figure out experience
            xp = game.Data.SFObj(sfnr).Xp
            rdn = game.Data.SFObj(sfnr).Rdn
            mor = game.Data.SFObj(sfnr).Mor

            q = Val(game.Data.StringListObj(stRiq).GetData2(0, game.Data.SFTypeObj(sftn).Id, 1, regId, 2))

            If reinfTypeId > -1 And oldSfWeight > 0 And (q = 0 Or q = 2 And qualityLevel2 = True Or q = 3 And qualityLevel3 = True Or q = 4 And qualityLevel4 = True Or q = 5 And qualityLevel5 = True) Then

                r = newSl.FindNr(sftn, -1, game.Data.SFObj(sfnr).People, -1, -1, -1)
                If r > -1 Then
                    newSl.Data3(r) = xp
                    newSl.Data4(r) = rdn
                    newSl.Data5(r) = mor
                    newSl.Data1(r) += oldSfWeight
                End If

            End If

        Next
        'Check if percentage should be different than 100%
        If percentage < 100 Then

            ' sl1 keeps the unscaled counts. Both lists share indices, so sl1(i) and newSl(i) are
            ' the same entry.
            Dim sl1 As SimpleList = newSl.Clone()

            For i = 0 To newSl.Counter
                ' Scaling with Math.Floor can undershoot a group's total. For example, three
                ' entries of weight 1 at 50% all become 0.
                newSl.Weight(i) = Math.Floor(newSl.Weight(i) * percentage / 100)
            Next
            For i2 = 0 To RL.Counter

                Dim reqWeight, tempWeight, foundWeight As Integer
                reqWeight = 0
                tempWeight = 0
                foundWeight = 0
                For i = 0 To sl1.Counter
                    If game.Data.SFTypeObj(sl1.Id(i)).ReinforcementType > -1 Then
                        If game.Data.ReinfId(game.Data.SFTypeObj(sl1.Id(i)).ReinforcementType) = RL.Id(i2) Then
                            'Type is of this reinforcement group, then just add the weight:
                            foundWeight += sl1.Weight(i)
                            tempWeight += newSl.Weight(i)
                        End If
                    End If
                Next

                ' The group target is the floored share of its unscaled total, and a group of
                ' exactly one still gets 1 when percentage is above 0. In the 50% example the
                ' target is 1, so the loop below raises the first entry back to 1.
                reqWeight = Math.Floor(foundWeight * percentage / 100)
                If foundWeight = 1 And percentage > 0 Then reqWeight = 1
                If reqWeight > tempWeight Then

                    ' Entries are raised by one at most, in list order, and never above their
                    ' unscaled weight.
                    For i = 0 To sl1.Counter

                        If game.Data.SFTypeObj(sl1.Id(i)).ReinforcementType > -1 Then
                            If game.Data.ReinfId(game.Data.SFTypeObj(sl1.Id(i)).ReinforcementType) = RL.Id(i2) Then
                                'Type is of this reinforcement group, then just add the weight:

                                If reqWeight > tempWeight Then
                                    If sl1.Weight(i) > newSl.Weight(i) Then
                                        newSl.Weight(i) += 1
                                        tempWeight += 1
                                    End If
                                End If

                            End If
                        End If

                    Next

                End If

            Next


        End If

        'Remove the double ones that are not equal to themselves
        For r = 0 To newSl.Counter
            ' Entries with the same type but different people are merged into the first one,
            ' summing Data1 and Weight. Scanning downward from the end means removing r1 never
            ' shifts an index that is still to be visited.
            For r1 = newSl.Counter To r Step -1
                If r1 > r AndAlso r1 <> r AndAlso newSl.Id(r) = newSl.Id(r1) Then
                    newSl.Data1(r) += newSl.Data1(r1)
                    newSl.Weight(r) += newSl.Weight(r1)
                    newSl.RemoveNr(r1)
                End If
            Next
        Next

        ' The merged copy of shqAlreadyUsed gives, per type, how many have already been used; the
        ' caller's list is left unmerged.
        If IsNothing(shqAlreadyUsed) = False Then
            Dim sl1 As SimpleList = shqAlreadyUsed.Clone()
            'Remove the double ones that are not equal to themselves
            For r = 0 To sl1.Counter
                For r1 = sl1.Counter To r Step -1
                    If r1 > r AndAlso r1 <> r AndAlso sl1.Id(r) = sl1.Id(r1) Then
                        sl1.Data1(r) += sl1.Data1(r1)
                        sl1.Weight(r) += sl1.Weight(r1)
                        sl1.RemoveNr(r1)
                    End If
                Next
            Next

            For r = 0 To sl1.Counter
                For r1 = 0 To newSl.Counter
                    If newSl.Id(r1) = sl1.Id(r) Then
                        ' Available quantity is the percentage share of the HQ total minus what
                        ' was already used, floored at 0, and Weight is capped to it. For example,
                        ' Data1 10 at 100% with 4 used gives 6, so a weight of 8 becomes 6.
                        Dim tempQty As Integer = Math.Floor(newSl.Data1(r1) * percentage / 100)
                        tempQty -= sl1.Weight(r)
                        If tempQty < 0 Then tempQty = 0
                        newSl.Data1(r1) = tempQty
                        If newSl.Data1(r1) < newSl.Weight(r1) Then
                            newSl.Weight(r1) = newSl.Data1(r1)
                        End If
                    End If
                Next
            Next
        End If


        Return newSl

    End Function

    ''' <summary>
    ''' Finds the OOB row whose column 0 equals OobTypeId and sums the reinforcement lists of the
    ''' TOE types in its slots. A TOE type listed in two slots counts twice.
    ''' </summary>
    Public Function Helper_GetReinfListForOob(ByVal OobTypeId As Integer, Optional ByVal ToeTypeId As Integer = -1) As SimpleList

        Dim c As String
        c = "SE_Data"
        Dim r, i As Integer
        Dim newSL As SimpleList

        Dim stOOB As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 236, 0, 0))
        Dim stAmmo As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 238, 0, 0))
        Dim stToe As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 237, 0, 0))
        Dim sta1 As Integer
        Dim sta2 As Integer
        sta1 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 169, 0, 0))
        sta2 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 168, 0, 0))

        newSL = New SimpleList

        r = game.Data.StringListObj(stOOB).FindRow(0, OobTypeId)

        ' Columns 12 to 21 are ten TOE slots. Val gives 0 for empty cells, so unused slots fail z
        ' > 0.
        For i = 12 To 21
            Dim z As Integer
            'First check if the slot is filled and no ToeTypeId is specified OR if ToeTypeId is specified and the slot is identical to that type
            z = Val(game.Data.StringListObj(stOOB).Data(r, i))
            If z > 0 And (ToeTypeId = -1 Or ToeTypeId = z) Then
                Dim tempSL As SimpleList = Helper_GetReinfListForToe(z)
                newSL.AddWeight(tempSL)
            End If
        Next

        Return newSL

    End Function

    ''' <summary>
    ''' Returns how far unit unr falls short of its historical predefined unit, per reinforcement
    ''' id. For example, a target of 10 against 7 held gives 3, while a target of 10 against 12 held
    ''' is dropped. A unit without a historical entry returns an empty list.
    ''' </summary>
    Public Function Helper_GetReinfListForUnit(ByVal unr As Integer) As SimpleList

        Dim c As String
        c = "SE_Data"
        Dim hisId, hisSubPart, q, preDefNr As Integer
        Dim newSL1, newSL2 As SimpleList
        Dim r, i As Integer

        Dim stId As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 236, 0, 0))
        Dim stAmmo As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 238, 0, 0))
        Dim stOOB As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 237, 0, 0))
        Dim sta1 As Integer
        Dim sta2 As Integer
        sta1 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 169, 0, 0))
        sta2 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 168, 0, 0))

        newSL1 = New SimpleList
        newSL2 = New SimpleList

        ' newSL1 tallies what the unit holds now. Subformations with no reinforcement type are not
        ' counted.
        For r = 0 To game.Data.UnitObj(unr).SFCount
            Dim sftn, qty, reinfId As Integer
            sftn = game.Data.SFObj(game.Data.UnitObj(unr).SFList(r)).Type
            qty = game.Data.SFObj(game.Data.UnitObj(unr).SFList(r)).Qty

            If game.Data.SFTypeObj(sftn).ReinforcementType > -1 Then
                reinfId = game.Data.ReinfId(game.Data.SFTypeObj(sftn).ReinforcementType)

                newSL1.AddWeight(reinfId, qty, 0, 0, 0, 0, 0, True, False, False)
            End If

        Next

        hisId = game.Data.UnitObj(unr).Historical
        If hisId > -1 Then

            For q = 0 To 9

                hisSubPart = game.Data.HistoricalUnitObj(hisId).SubParts(q)
                ' Only the subpart whose index equals the unit's HistoricalSubPart is used, so at
                ' most one predefined unit gives the target.
                If hisSubPart > -1 And q = game.Data.UnitObj(unr).HistoricalSubPart Then

                    preDefNr = game.HandyFunctionsObj.GetPreDef(hisSubPart)
                    For r = 0 To game.Data.UnitObj(preDefNr).SFCount
                        Dim sftn, qty, reinfId As Integer
                        sftn = game.Data.SFObj(game.Data.UnitObj(preDefNr).SFList(r)).Type
                        qty = game.Data.SFObj(game.Data.UnitObj(preDefNr).SFList(r)).Qty

                        If game.Data.SFTypeObj(sftn).ReinforcementType > -1 Then
                            reinfId = game.Data.ReinfId(game.Data.SFTypeObj(sftn).ReinforcementType)

                            newSL2.AddWeight(reinfId, qty, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    Next

                End If

            Next

        End If

        ' Subtracting the current holdings and then clearing zero-or-lower entries keeps only the
        ' reinforcement ids still short.
        newSL2.RemoveWeight(newSL1)
        newSL2.removeWeight0orLower()

        Return newSL2

    End Function

    ''' <summary>
    ''' Finds the TOE row whose column 0 equals ToeTypeId and reads its reinforcement id and
    ''' quantity pairs.
    ''' </summary>
    Public Function Helper_GetReinfListForToe(ByVal ToeTypeId As Integer) As SimpleList

        Dim c As String
        c = "SE_Data"
        Dim r, i As Integer
        Dim newSL As SimpleList

        Dim stId As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 236, 0, 0))
        Dim stAmmo As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 238, 0, 0))
        Dim stToe As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 237, 0, 0))
        Dim sta1 As Integer
        Dim sta2 As Integer
        sta1 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 169, 0, 0))
        sta2 = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(c, 168, 0, 0))

        newSL = New SimpleList

        r = game.Data.StringListObj(stToe).FindRow(0, ToeTypeId)

        ' The pairs sit in columns 7/8, 9/10 and so on up to 17/18, six pairs in all. The id is in
        ' the odd column and the quantity in the even one.
        For i = 7 To 17 Step 2

            Dim reinfId, qty As Integer
            reinfId = Val(game.Data.StringListObj(stToe).Data(r, i))
            qty = Val(game.Data.StringListObj(stToe).Data(r, (i + 1)))
            ' Pairs with an empty or zero cell are skipped. The same id given in two pairs is
            ' added up through AddWeight.
            If reinfId > 0 And qty > 0 Then
                newSL.AddWeight(reinfId, qty, 0, 0, 0, 0, 0, True, False, False)
            End If

        Next

        Return newSL

    End Function

End Class
