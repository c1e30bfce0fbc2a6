' Prunes and merges the fronts stored in this matrix's Value grid, and builds smoothed copies of a
' value grid. The pruning methods treat a positive Value below 1000000 as a front id. They first
' tally each distinct id into a SimpleList with a weight. They then clear a front's hexes to 0, or
' relabel them to a neighbouring front's id, checking the six hex neighbours returned by
' HexNeighbour. The averaging functions leave Me unchanged and return a new AIMatrix of the same
' size. In it, each cell is averaged only over cells that have the same value in an owner matrix.
' Width and Height are inclusive upper bounds throughout.
Partial Public Class AIMatrix



    ''' <summary>
    ''' Works in two passes over the grid. The first pass weighs every front. The second clears a
    ''' light front when it touches a heavier front in a given weight band. Nothing is merged; the
    ''' cleared hexes simply become 0.
    ''' </summary>
    Public Sub RemoveSmallestRegularFronts()
        Dim b As Integer
        Dim s As SimpleList
        s = New SimpleList
        ' The FindNr check lets each id be tallied once, at its first hex in scan order. The inner
        ' full-map loop then counts all hexes that carry that id.
        For x = 0 To Width
            For y = 0 To Height
                If Value(x, y) > 0 And Value(x, y) < 1000000 Then
                    If s.FindNr(Value(x, y), -1, -1, -1, -1, -1) < 0 Then
                        Dim counta As Integer
                        Dim vp As Integer

                        counta = 0
                        For sx = 0 To Width
                            For sy = 0 To Height
                                If Value(sx, sy) = Value(x, y) Then
                                    counta = counta + 1
                                    ' From product 6 on, a hex with VP adds CInt(Sqrt(VP + AIVP))
                                    ' on top of its count of 1. For example, VP 5 plus AIVP 4
                                    ' gives 9, so the hex adds 1 + 3 = 4.
                                    If ai.game.Data.Product >= 6 Then
                                        If ai.game.Data.MapObj(0).HexObj(sx, sy).VP > 0 Then
                                            vp = ai.game.Data.MapObj(0).HexObj(sx, sy).VP
                                            vp = vp + ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(sx, sy)
                                            counta = counta + CInt(Math.Sqrt(vp))
                                        End If

                                    End If
                                End If
                            Next
                        Next
                        ' The weight is the front's hex count plus any VP bonus. s.Weight(b) and
                        ' s.Id(b) are later read by the same index b.
                        s.Add(Value(x, y), counta, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next
        Next

        Dim angrenzende_value As Integer
        Dim id_to_check As Integer
        Dim r As Coordinate
        Dim gefunden As Integer

        Dim grosser_front_treshhold As Integer
        Dim kleiner_front_treshhold_for_removal As Integer
        ' Example with VAR_FRONTLINE_MAX_LENGTH 8 and VAR_FRONTLINE_DEPTH 3, so the product is 24.
        ' Consistent mode gives a small-front limit of 6 and a removal cap of CInt(15.84) = 16.
        ' Otherwise the limit is 12 and the cap is 9999.
        If ai.VAR_CONSISTENT_OPPORTUNITY = True Then
            grosser_front_treshhold = ai.VAR_FRONTLINE_MAX_LENGTH * ai.VAR_FRONTLINE_DEPTH / 4
            kleiner_front_treshhold_for_removal = ai.VAR_FRONTLINE_MAX_LENGTH * ai.VAR_FRONTLINE_DEPTH * 0.66
        Else
            grosser_front_treshhold = ai.VAR_FRONTLINE_MAX_LENGTH * ai.VAR_FRONTLINE_DEPTH / 2
            kleiner_front_treshhold_for_removal = 9999
        End If
        Dim checki As Integer

        ' Counter is the highest used index, so the loop runs to it inclusively.
        For b = 0 To s.Counter
            ' Only fronts lighter than the threshold are candidates for clearing.
            If s.Weight(b) < grosser_front_treshhold Then
                gefunden = 0
                For x = 0 To Width
                    For y = 0 To Height
                        If Value(x, y) = s.Id(b) Then
                            checki = 1
                            Do
                                ' Direction numbers 1 to 6 give the six hex neighbours. Neighbours
                                ' that are off the map are skipped through onmap.
                                r = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, checki)
                                If r.onmap = True Then
                                    angrenzende_value = Value(r.x, r.y)
                                    If angrenzende_value > 0 Then
                                        id_to_check = s.FindNr(angrenzende_value, -1, -1, -1, -1, -1)
                                        If id_to_check > -1 And s.Id(b) <> angrenzende_value Then
                                            ' A neighbour counts only if its front is a different
                                            ' listed front and its weight lies between the
                                            ' threshold and the removal cap, inclusive. Its id
                                            ' must also be below 100000. Ids of 100000 and above
                                            ' are tallied in s but never count as a neighbour
                                            ' here.
                                            If s.Weight(id_to_check) >= grosser_front_treshhold And angrenzende_value < 100000 And s.Weight(id_to_check) <= kleiner_front_treshhold_for_removal Then
                                                gefunden = gefunden + 1
                                            End If
                                        End If
                                    End If
                                End If
                                checki = checki + 1
                            Loop Until checki > 6
                        End If
                    Next
                Next
                ' One qualifying contact is enough to clear the front. Cleared hexes become 0, so
                ' fronts handled later no longer see this front as a neighbour. Their own weights
                ' in s are not recomputed.
                If gefunden >= 1 Then
                    For x = 0 To Width
                        For y = 0 To Height
                            If Value(x, y) = s.Id(b) Then
                                Value(x, y) = 0
                            End If
                        Next
                    Next
                End If

            End If
        Next


    End Sub


    ''' <summary>
    ''' Builds numbered groups from hexes where tOwner is 2 and tEnemySupply is at least 999. It
    ''' then reshapes the fronts around those groups in four stages: relabelling hexes of short
    ''' mixed-contact fronts, reweighting, clearing light fronts, and refilling empty own hexes
    ''' beside the groups. Returns True if any stage changed a Value.
    ''' </summary>
    Public Function RemoveSmallestRegularFrontsAroundEncircledEnemy(ByRef tOwner As AIMatrix, ByRef tEnemySupply As AIMatrix) As Boolean
        Dim alles_erfolgreich_entfernt As Boolean
        alles_erfolgreich_entfernt = False

        Dim enemy_concentration_fronts As AIMatrix
        enemy_concentration_fronts = New AIMatrix(ai)
        Dim enemy_concentration_mask As AIMatrix
        enemy_concentration_mask = New AIMatrix(ai)
        Dim FrontCounter As Integer = 0
        ' The mask marks every hex that meets the group condition, with 1. The expansion below is
        ' confined to it.
        For x = 0 To Width
            For y = 0 To Height
                enemy_concentration_mask.Value(x, y) = 0
                If tEnemySupply.Value(x, y) >= 999 And tOwner.Value(x, y) = 2 Then
                    enemy_concentration_mask.Value(x, y) = 1
                End If
            Next
        Next

        For x = 0 To Width
            For y = 0 To Height

                ' Each unlabelled hex that meets the condition starts a new group number.
                ' ExpandSpecificValueForSameRegimeWithinMask is given range 12 and the mask. Hexes
                ' already labelled by an earlier expansion fail the zero test and start no new
                ' group.
                If tOwner.Value(x, y) = 2 And tEnemySupply.Value(x, y) >= 999 And enemy_concentration_fronts.Value(x, y) = 0 Then
                    FrontCounter = FrontCounter + 1
                    enemy_concentration_fronts.Value(x, y) = FrontCounter

                    enemy_concentration_fronts.ExpandSpecificValueForSameRegimeWithinMask(FrontCounter, 12, enemy_concentration_mask)

                End If
            Next
        Next

        Dim liste As SimpleList
        liste = New SimpleList
        Dim liste2 As SimpleList
        liste2 = New SimpleList

        Dim checki As Integer
        Dim r As Coordinate

        For x = 0 To Width
            For y = 0 To Height
                ' Gathers contact statistics per front. Only a front that qualifies is added to
                ' liste. Any other front is evaluated again at each of its hexes, with the same
                ' result each time.
                If Value(x, y) > 0 And Value(x, y) < 1000000 Then
                    If liste.FindNr(Value(x, y), -1, -1, -1, -1, -1) < 0 Then
                        Dim Abstaende_to_enemy_here As Integer = 0
                        Dim my_value As Integer = Value(x, y)

                        Dim nr_neighbouring_own_hexes_in_range_1_which_are_enemy_controlled_front As Integer = 0
                        Dim nr_neighbouring_own_hexes_in_range_2_which_are_enemy_controlled_front As Integer = 0
                        Dim nr_enemy_role_front_hexes_in_range_1 As SimpleList = New SimpleList

                        For sx = 0 To Width
                            For sy = 0 To Height
                                ' Only the front's hexes where tOwner is 1 are examined. Each of
                                ' their tOwner-2 neighbours is counted once per touching hex.
                                If Value(sx, sy) = Value(x, y) And tOwner.Value(sx, sy) = 1 Then
                                    Dim pr1 As Boolean
                                    pr1 = False
                                    checki = 1
                                    Do
                                        r = ai.game.HandyFunctionsObj.HexNeighbour(sx, sy, 0, checki)

                                        If r.onmap = True Then
                                            If tOwner.Value(r.x, r.y) = 2 Then
                                                pr1 = True
                                                ' Contacts with a labelled group raise the first
                                                ' counter and record that group's number. Contacts
                                                ' with any other tOwner-2 hex raise the second
                                                ' counter.
                                                If enemy_concentration_fronts.Value(r.x, r.y) > 0 Then
                                                    nr_neighbouring_own_hexes_in_range_1_which_are_enemy_controlled_front = nr_neighbouring_own_hexes_in_range_1_which_are_enemy_controlled_front + 1
                                                    nr_enemy_role_front_hexes_in_range_1.AddWeight(enemy_concentration_fronts.Value(r.x, r.y), 1, 0, 0, 0, 0, 0, True, False, False)
                                                Else
                                                    nr_neighbouring_own_hexes_in_range_2_which_are_enemy_controlled_front = nr_neighbouring_own_hexes_in_range_2_which_are_enemy_controlled_front + 1
                                                End If

                                            End If
                                        End If
                                        checki = checki + 1
                                    Loop Until checki > 6
                                    ' Abstaende_to_enemy_here counts the front's hexes that touch
                                    ' at least one tOwner-2 hex, not the contacts themselves.
                                    If pr1 = True Then

                                        Abstaende_to_enemy_here = Abstaende_to_enemy_here + 1

                                    End If

                                End If
                            Next
                        Next

                        ' A front that touches only labelled groups falls into the empty branch
                        ' and is never added to liste. Only fronts that touch both kinds of
                        ' tOwner-2 hex can qualify.
                        If nr_neighbouring_own_hexes_in_range_1_which_are_enemy_controlled_front > 0 And nr_neighbouring_own_hexes_in_range_2_which_are_enemy_controlled_front = 0 Then


                        ElseIf nr_neighbouring_own_hexes_in_range_1_which_are_enemy_controlled_front > 0 And nr_neighbouring_own_hexes_in_range_2_which_are_enemy_controlled_front > 0 Then
                            ' With VAR_FRONTLINE_MAX_LENGTH 8, the limit is 6. A mixed front with
                            ' 5 contact hexes joins liste; one with 6 does not.
                            If Abstaende_to_enemy_here < ai.VAR_FRONTLINE_MAX_LENGTH * 0.75 Then
                                liste.AddWeight(my_value, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If

                        ' liste2 stores one entry per pair: the group number as Id and the front
                        ' id in Data1. The two-key FindNr keeps a pair from being stored twice
                        ' when a front is evaluated repeatedly.
                        For b = 0 To nr_enemy_role_front_hexes_in_range_1.Counter
                            If liste2.FindNr(nr_enemy_role_front_hexes_in_range_1.Id(b), my_value, -1, -1, -1, -1) = -1 Then
                                liste2.AddWeight(nr_enemy_role_front_hexes_in_range_1.Id(b), 1, my_value, 0, 0, 0, 0, False, False, False)
                            End If
                        Next

                    End If
                End If
            Next
        Next


        Dim angrenzende_value As Integer
        Dim id_to_check As Integer
        Dim gefunden As Integer

        ' Stage two handles each front in liste that touches a group. Its hexes beside the group
        ' are handed over to neighbouring fronts that also touch a group and are not themselves in
        ' liste.
        For a = 0 To liste.Counter
            Dim front_id As Integer = liste.Id(a)
            For b = 0 To liste2.Counter
                Dim data_id As Integer = liste2.Data1(b)
                If front_id = data_id Then
                    Dim liste3 As SimpleList
                    liste3 = New SimpleList
                    ' liste3 collects the other group-touching fronts that are not in liste. It is
                    ' used only to skip the relabelling when no such front exists.
                    For c = 0 To liste2.Counter
                        If liste2.Data1(c) <> front_id Then
                            Dim ID1 As Integer
                            ID1 = liste2.Data1(c)
                            If liste.FindNr(ID1, -1, -1, -1, -1, -1) = -1 Then
                                liste3.AddWeight(ID1, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    Next
                    If liste3.Counter <= -1 Then
                        ' Nothing
                    Else
                        ' Up to 21 sweeps are made. Setting e to 99 ends the loop after the first
                        ' sweep that changes nothing.
                        For e = 0 To 20
                            Dim LineOfChangeMap(,) As Boolean
                            ReDim LineOfChangeMap(Width, Height)
                            For cx = 0 To Width
                                For cy = 0 To Height
                                    ' The change map is reset each sweep.
                                    LineOfChangeMap(cx, cy) = False
                                Next
                            Next
                            Dim Change As Integer = 0
                            For x = 0 To Width
                                For y = 0 To Height
                                    If front_id = Value(x, y) Then
                                        Dim nachbar_ist_eigener_feindaufmarschhex As Integer = 0
                                        checki = 1
                                        Do
                                            r = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, checki)
                                            If r.onmap = True Then
                                                If tOwner.Value(r.x, r.y) = 2 Then
                                                    If enemy_concentration_fronts.Value(r.x, r.y) > 0 Then
                                                        nachbar_ist_eigener_feindaufmarschhex = 1
                                                    End If
                                                End If
                                            End If
                                            checki = checki + 1
                                        Loop Until checki > 6
                                        ' Only hexes of front_id that touch a labelled group are
                                        ' relabelled.
                                        If nachbar_ist_eigener_feindaufmarschhex = 1 Then


                                            checki = 1
                                            Do
                                                r = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, checki)
                                                If r.onmap = True Then
                                                    If tOwner.Value(r.x, r.y) = 1 Then
                                                        ' The source neighbour must be an own hex (tOwner 1)
                                                        ' belonging to another front. That front must not be
                                                        ' in liste and must be found by liste2.FindData, so
                                                        ' it must itself touch a group.
                                                        If Value(r.x, r.y) > 0 And Value(r.x, r.y) <> front_id Then
                                                            If liste.FindNr(Value(r.x, r.y), -1, -1, -1, -1, -1) = -1 Then
                                                                If liste2.FindData(Value(r.x, r.y), 1) > -1 Then
                                                                    ' A hex relabelled in this sweep cannot pass its new
                                                                    ' id on within the same sweep. So ids spread by one
                                                                    ' hex per sweep. A later matching neighbour in the
                                                                    ' same direction scan can still overwrite the id
                                                                    ' just assigned.
                                                                    If LineOfChangeMap(r.x, r.y) = False Then
                                                                        LineOfChangeMap(x, y) = True
                                                                        Value(x, y) = Value(r.x, r.y)
                                                                        Change = 1
                                                                        alles_erfolgreich_entfernt = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                checki = checki + 1
                                            Loop Until checki > 6
                                        End If
                                    End If
                                Next
                            Next
                            If Change = 0 Then
                                e = 99
                            End If
                        Next
                    End If
                    ' Exit For stops after the first liste2 entry for this front. Each front in
                    ' liste is relabelled at most once, even when it touches several groups.
                    Exit For

                End If
            Next
        Next

        Dim liste5 As SimpleList
        liste5 = New SimpleList
        ' Stage three reweights the fronts. Each hex adds 1 plus the VP bonus. The counters add
        ' one per tOwner-2 contact and one per contact whose tEnemySupply is at least 999.
        For x = 0 To Width
            For y = 0 To Height
                If Value(x, y) > 0 And Value(x, y) < 1000000 Then
                    If liste5.FindNr(Value(x, y), -1, -1, -1, -1, -1) < 0 Then
                        Dim counta As Integer
                        Dim neighbourcounta As Integer
                        Dim enemycounta As Integer
                        Dim hexcounta As Integer
                        Dim vp As Integer
                        counta = 0
                        neighbourcounta = 0
                        enemycounta = 0
                        For sx = 0 To Width
                            For sy = 0 To Height
                                If Value(sx, sy) = Value(x, y) Then
                                    hexcounta = 0
                                    checki = 1
                                    Do
                                        r = ai.game.HandyFunctionsObj.HexNeighbour(sx, sy, 0, checki)
                                        If r.onmap = True Then
                                            If tOwner.Value(r.x, r.y) = 2 Then
                                                neighbourcounta = neighbourcounta + 1

                                                If tEnemySupply.Value(r.x, r.y) >= 999 Then
                                                    enemycounta = enemycounta + 1
                                                End If
                                            End If
                                        End If
                                        checki = checki + 1
                                    Loop Until checki > 6
                                    hexcounta = hexcounta + 1
                                    If ai.game.Data.Product >= 6 Then
                                        If ai.game.Data.MapObj(0).HexObj(sx, sy).VP > 0 Then
                                            vp = ai.game.Data.MapObj(0).HexObj(sx, sy).VP
                                            vp = vp + ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(sx, sy)
                                            hexcounta = hexcounta + CInt(Math.Sqrt(vp))
                                        End If
                                    End If
                                    counta = counta + hexcounta


                                End If
                            Next
                        Next
                        ' Scales the weight down by the share of contacts whose supply is at least
                        ' 999. For example, counta 20, 10 contacts and 5 of them at 999 or more
                        ' give 2 + CInt(9) = 11.
                        If neighbourcounta > 0 And enemycounta > 0 Then
                            counta = counta * 0.1 + CInt(counta * 0.9 * (neighbourcounta - enemycounta) / neighbourcounta)
                        End If
                        ' With at most three quarters of the contacts at 999 or more, the weight
                        ' triples: 11 becomes 33 in the example. A front with no contacts has 0 <=
                        ' 0, so it is tripled too. When every contact is at 999 or more, only the
                        ' 10 percent remains.
                        If enemycounta <= neighbourcounta * 0.75 Then
                            counta = counta * 3
                        End If
                        liste5.Add(Value(x, y), counta, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next
        Next


        Dim grosser_front_treshhold_2 As Integer
        ' This threshold always uses half of VAR_FRONTLINE_MAX_LENGTH times VAR_FRONTLINE_DEPTH,
        ' whatever VAR_CONSISTENT_OPPORTUNITY is set to.
        grosser_front_treshhold_2 = ai.VAR_FRONTLINE_MAX_LENGTH * ai.VAR_FRONTLINE_DEPTH / 2
        For z = 0 To liste5.Counter
            If liste5.Weight(z) < grosser_front_treshhold_2 Then
                gefunden = 0


                For x = 0 To Width
                    For y = 0 To Height
                        If Value(x, y) = liste5.Id(z) Then
                            checki = 1
                            Do
                                r = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, checki)
                                If r.onmap = True Then
                                    angrenzende_value = Value(r.x, r.y)
                                    If angrenzende_value > 0 Then
                                        id_to_check = liste5.FindNr(angrenzende_value, -1, -1, -1, -1, -1)
                                        If id_to_check > -1 And liste5.Id(z) <> angrenzende_value Then
                                            ' A light front is cleared when it touches another
                                            ' light front that is at least as heavy and has an id
                                            ' below 100000. Between two touching fronts of equal
                                            ' weight, the one earlier in liste5 is cleared. The
                                            ' other then sees only zeros there and survives.
                                            If liste5.Weight(id_to_check) >= liste5.Weight(z) And liste5.Weight(id_to_check) < grosser_front_treshhold_2 And angrenzende_value < 100000 Then
                                                gefunden = gefunden + 1
                                            End If
                                        End If
                                    End If
                                End If
                                checki = checki + 1
                            Loop Until checki > 6
                        End If
                    Next
                Next
                ' Sets the result flag before clearing. A cleared front's weight stays in liste5.
                If gefunden >= 1 Then
                    alles_erfolgreich_entfernt = True
                    For x = 0 To Width
                        For y = 0 To Height
                            If Value(x, y) = liste5.Id(z) Then
                                Value(x, y) = 0
                            End If
                        Next
                    Next
                End If

            End If
        Next


        ' Stage four runs up to 21 sweeps. Each sweep fills empty own hexes beside a labelled
        ' group with the id of a bordering front that touches a group and is not in liste.
        For e = 0 To 20
            Dim LineOfChangeMap(,) As Boolean
            ReDim LineOfChangeMap(Width, Height)
            For cx = 0 To Width
                For cy = 0 To Height
                    LineOfChangeMap(cx, cy) = False
                Next
            Next
            Dim Change As Integer = 0
            For x = 0 To Width
                For y = 0 To Height
                    If enemy_concentration_fronts.Value(x, y) > 0 Then
                        Dim nachbar_ist_eigener_feindaufmarschhex As Integer = 0
                        checki = 1
                        Do
                            r = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, checki)
                            If r.onmap = True Then
                                ' Looks for the first own neighbour whose Value is below 1. Exit
                                ' Do leaves r pointing at that hex, and it is the only hex this
                                ' group hex can fill in this sweep.
                                If tOwner.Value(r.x, r.y) = 1 _
                                And Value(r.x, r.y) < 1 Then
                                    nachbar_ist_eigener_feindaufmarschhex = 1
                                    Exit Do
                                End If
                            End If
                            checki = checki + 1
                        Loop Until checki > 6
                        If nachbar_ist_eigener_feindaufmarschhex = 1 Then


                            checki = 1
                            Do
                                Dim r2 As Coordinate
                                ' Scans r's neighbours for an assigned own hex. r must still be 0,
                                ' so a hex filled earlier in this sweep is not filled again.
                                r2 = ai.game.HandyFunctionsObj.HexNeighbour(r.x, r.y, 0, checki)
                                If r2.onmap = True Then
                                    If tOwner.Value(r2.x, r2.y) = 1 _
                                   And Value(r2.x, r2.y) > 0 And _
                                   Value(r.x, r.y) = 0 Then
                                        If liste.FindNr(Value(r2.x, r2.y), -1, -1, -1, -1, -1) = -1 Then
                                            If liste2.FindData(Value(r2.x, r2.y), 1) > -1 Then
                                                ' A source filled in the same sweep is not used
                                                ' again. Exit Do takes the first valid source in
                                                ' direction order.
                                                If LineOfChangeMap(r2.x, r2.y) = False Then
                                                    LineOfChangeMap(r.x, r.y) = True
                                                    Value(r.x, r.y) = Value(r2.x, r2.y)
                                                    Change = 1
                                                    alles_erfolgreich_entfernt = True
                                                    Exit Do
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                checki = checki + 1
                            Loop Until checki > 6
                        End If
                    End If
                Next
            Next
            If Change = 0 Then
                e = 99
            End If
        Next

        ' True if stage two or four relabelled a hex or stage three cleared a front. Stage one
        ' only builds lists.
        Return alles_erfolgreich_entfernt
    End Function

    ''' <summary>
    ''' Merges fronts that no empty own hex borders into the neighbouring front they touch most,
    ''' provided their retreat values allow it. A front is a candidate when it is small or its mean
    ''' retreat is high.
    ''' </summary>
    Public Sub RemoveExposedNonNeccFronts()
        Dim angrenzende_value As Integer
        Dim r As Coordinate
        Dim liste5 As SimpleList
        liste5 = New SimpleList
        For x = 0 To Width
            For y = 0 To Height
                If Value(x, y) > 0 And Value(x, y) < 1000000 Then
                    If liste5.FindNr(Value(x, y), -1, -1, -1, -1, -1) < 0 Then
                        Dim enemycounta As Integer

                        enemycounta = 0

                        For sx = 0 To Width
                            For sy = 0 To Height
                                If Value(sx, sy) = Value(x, y) Then
                                    enemycounta = enemycounta + 1
                                End If
                            Next
                        Next


                        ' Here the weight is the plain hex count, with no VP bonus.
                        liste5.Add(Value(x, y), enemycounta, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next
        Next


        Dim checki As Integer

        ' A front with fewer hexes than VAR_FRONTLINE_MAX_LENGTH counts as small.
        Dim treshy As Integer = ai.VAR_FRONTLINE_MAX_LENGTH
        Dim a, b, c As Integer
        For a = 0 To liste5.Counter
            Dim checka, checkb, checkc, checkd As Integer
            checka = 0
            checkb = 0
            checkc = 0
            checkd = 0
            Dim roe2 As Integer = 9999
            Dim liste6 As SimpleList
            liste6 = New SimpleList
            ' checkc counts the front's hexes, and checkd sums their VAR_MATRIX_RETREAT values.
            ' roe2 keeps the smallest of those values, starting from 9999.
            For b = 0 To Width
                For c = 0 To Height
                    If Value(b, c) = liste5.Id(a) Then
                        checkc = checkc + 1
                        checkd = checkd + ai.VAR_MATRIX_RETREAT.Value(b, c)
                        If ai.VAR_MATRIX_RETREAT.Value(b, c) < roe2 Then
                            roe2 = ai.VAR_MATRIX_RETREAT.Value(b, c)
                        End If
                        checki = 1
                        Do
                            r = ai.game.HandyFunctionsObj.HexNeighbour(b, c, 0, checki)
                            If r.onmap = True Then
                                angrenzende_value = Value(r.x, r.y)
                                If angrenzende_value > 0 And angrenzende_value <> liste5.Id(a) Then
                                    ' The front's own id is skipped here, so liste6 holds only
                                    ' the ids of other fronts, and the chosen id is never the
                                    ' front itself.
                                    checka = checka + 1
                                    If liste6.FindNr(angrenzende_value, -1, -1, -1, -1, -1) > -1 Then
                                        liste6.Weight(liste6.FindNr(angrenzende_value, -1, -1, -1, -1, -1)) += 1
                                    Else
                                        liste6.Add(angrenzende_value, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                ElseIf angrenzende_value <= 0 Then
                                    ' checkb counts contacts with unassigned hexes that belong to
                                    ' the regime whose turn it is. A single such contact keeps the
                                    ' front from being merged.
                                    If ai.game.Data.MapObj(0).HexObj(r.x, r.y).Regime = ai.game.Data.Turn Then
                                        checkb = checkb + 1
                                    End If
                                End If
                            End If
                            checki = checki + 1
                        Loop Until checki > 6

                    End If
                Next
            Next
            ' checkd becomes the mean retreat, rounded to Integer. For example, values 60, 80 and
            ' 70 give 70.
            If checkc > 0 Then
                checkd = checkd / checkc
            Else
                checkd = 100
            End If
            ' Example: with treshy 8, a 5-hex front qualifies by size. A larger front qualifies
            ' only when its mean retreat is at least 200. It must also touch another front, touch
            ' no empty hex of the turn regime, and have a smallest retreat above 50.
            If liste5.Weight(a) < treshy Or checkd >= 200 Then
                If checka >= 1 And checkb <= 0 Then
                    If roe2 > 50 Then
                        Dim the_one As Integer
                        the_one = 0
                        ' checka >= 1 guarantees liste6 has at least one entry. liste6 weights
                        ' count contacts per neighbouring front, and the id at index 0 after
                        ' ReverseSort is taken.
                        If liste6.Counter > -1 Then
                            liste6.ReverseSort()
                            the_one = liste6.Id(0)
                        End If
                        For b = 0 To Width
                            For c = 0 To Height


                                ' The whole front is relabelled. liste5 keeps the old weights, so
                                ' the receiving front is still judged by its count from before the
                                ' merge.
                                If Value(b, c) = liste5.Id(a) Then
                                    Value(b, c) = the_one
                                End If
                            Next
                        Next
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Multithreaded variant of the same-owner smoothing. It reads the arrays directly and returns
    ''' a new matrix.
    ''' </summary>
    Public Function AverageValuesForSameRegime_Fast(ByVal range As Integer, ByVal owner As AIMatrix, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal OnlyOwnerX As Integer = -1) As AIMatrix

        Dim rang As Integer = range

        Dim maxx As Integer = Me.Width
        Dim maxy As Integer = Me.Height

        Dim newVal As AIMatrix
        newVal = New AIMatrix(ai, Width, Height, Top, Left)

        ' These are array references, so newValues writes land in newVal.
        Dim oldValues(,) As Integer = Value
        Dim ownerValues(,) As Integer = owner.Value
        Dim newValues(,) As Integer = newVal.Value

        ' Each parallel iteration writes only column x of newValues and only reads oldValues and
        ' ownerValues, so the iterations never write the same cell. Columns run from 0 to Width
        ' and rows from 0 to maxy.
        Parallel.For(0, Me.Width + 1, Sub(x)

                                      Dim maxValue As Integer


                                      For y = 0 To maxy

                                          ' A cell that fails this test is not written. It keeps
                                          ' whatever the new matrix was created with.
                                          If oldValues(x, y) > 0 Or OnlyHigher0Hexes = False Then
                                              If OnlyOwnerX = -1 Or OnlyOwnerX = ownerValues(x, y) Then

                                                  Dim total As Integer
                                                  total = 0
                                                  Dim count As Integer
                                                  count = 0
                                                  Dim checkRange As Integer
                                                  ' The windows for checkRange 0 to rang are nested,
                                                  ' so nearer cells are counted more often. A cell at
                                                  ' distance d is summed rang - d + 1 times. For rang
                                                  ' 1, the centre counts twice and each neighbour
                                                  ' once.
                                                  For checkRange = 0 To rang
                                                      Dim minx As Integer = x - checkRange
                                                      Dim miny As Integer = y - checkRange
                                                      If minx < 0 Then
                                                          minx = 0
                                                      End If
                                                      If miny < 0 Then
                                                          miny = 0
                                                      End If
                                                      Dim rangeMaxX As Integer = x + checkRange
                                                      Dim rangeMaxY As Integer = y + checkRange
                                                      If rangeMaxX > maxx Then
                                                          rangeMaxX = maxx
                                                      End If
                                                      If rangeMaxY > maxy Then
                                                          rangeMaxY = maxy
                                                      End If
                                                      Dim xx As Integer
                                                      Dim yy As Integer
                                                      For xx = minx To rangeMaxX
                                                          For yy = miny To rangeMaxY
                                                              If xx <= maxx And xx >= 0 And yy <= maxy And yy >= 0 Then
                                                                  If ownerValues(x, y) = ownerValues(xx, yy) Then
                                                                      If oldValues(xx, yy) > 0 Or OnlyHigher0Hexes = False Then
                                                                          count = count + 1
                                                                          total = total + oldValues(xx, yy)
                                                                          If oldValues(xx, yy) > maxValue Then
                                                                              maxValue = oldValues(xx, yy)
                                                                          End If
                                                                      End If
                                                                  End If

                                                              End If
                                                          Next
                                                      Next
                                                  Next

                                                  If count > 0 Then
                                                      If total > 60 Then
                                                          total = total
                                                      End If

                                                      ' Adds 0.25 to the mean before Integer rounding.
                                                      ' Example with rang 1 and a 3x3 same-owner block:
                                                      ' centre 6 and others 2 give total 12 + 16 = 28 and
                                                      ' count 10. So (28 + 2.5) / 10 = 3.05, which becomes
                                                      ' 3.
                                                      total = (total + count * 0.25) / count
                                                      ' The result is capped at maxValue, the largest
                                                      ' counted value tracked by the loop.
                                                      If total > maxValue Then
                                                          total = maxValue
                                                      End If
                                                      newValues(x, y) = total
                                                  Else
                                                      newValues(x, y) = oldValues(x, y)

                                                  End If
                                              Else
                                                  newValues(x, y) = oldValues(x, y)
                                              End If
                                          End If
                                      Next
                                  End Sub)
        Return newVal


    End Function
    ''' <summary>
    ''' Single-threaded smoothing. Each cell in the square window of the given range is counted once
    ''' if it has the same owner value, and also a positive Value when OnlyHigher0Hexes is set.
    ''' </summary>
    Public Function AverageValuesForSameRegime(ByVal range As Integer, ByVal owner As AIMatrix, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal OnlyOwnerX As Integer = -1) As AIMatrix
        Dim newval As AIMatrix
        Dim maxValue As Integer = -9999

        Dim m As MapClass = ai.game.Data.MapObj(0)
        newval = New AIMatrix(ai, Width, Height, Top, Left)
        For x = 0 To Width
            For y = 0 To Height

                ' A cell that fails this test is not written in newval.
                If Value(x, y) > 0 Or OnlyHigher0Hexes = False Then
                    If OnlyOwnerX = -1 Or OnlyOwnerX = owner.Value(x, y) Then

                        Dim total As Integer
                        total = 0
                        Dim count As Integer
                        count = 0

                        ' The window is clipped to the grid by the bounds test, not by the loop
                        ' limits.
                        For xx = x - range To x + range

                            For yy = y - range To y + range

                                If xx <= Width And xx >= 0 And yy <= Height And yy >= 0 Then

                                    If owner.Value(x, y) = owner.Value(xx, yy) Then

                                        If Value(xx, yy) > 0 Or OnlyHigher0Hexes = False Then
                                            count = count + 1
                                            total = total + Value(xx, yy)

                                            If Value(xx, yy) > maxValue Then
                                                maxValue = Value(xx, yy)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        If count > 0 Then
                            If total > 60 Then
                                total = total
                            End If

                            ' Example with range 1 and a 3x3 same-owner block: centre 6 and others
                            ' 2 give total 22 and count 9. So (22 + 2.25) / 9 is about 2.69, which
                            ' rounds to 3.
                            total = (total + count * 0.25) / count

                            ' Capped at maxValue. It is declared once for the whole call, so it
                            ' holds the largest counted value met in any window so far.
                            If total > maxValue Then
                                total = maxValue
                            End If

                            newval.Value(x, y) = total
                        Else
                            newval.Value(x, y) = Value(x, y)
                        End If
                    Else
                        newval.Value(x, y) = Value(x, y)
                    End If

                End If
            Next
        Next


        Return newval

    End Function

    ''' <summary>
    ''' Sums the same-owner window and divides it by dividy. The result is capped at maxValue and
    ''' floored at the cell's own value. Cells where vp is 1 or more keep their value.
    ''' </summary>
    Public Function AverageAndDivideValuesForSameRegime_NotForVP(ByVal range As Integer, ByVal vp As AIMatrix, ByVal owner As AIMatrix, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal OnlyOwnerX As Integer = -1, Optional ByVal dividy As Integer = 1) As AIMatrix
        Dim newval As AIMatrix
        Dim maxValue As Integer = -9999

        Dim m As MapClass = ai.game.Data.MapObj(0)
        newval = New AIMatrix(ai, Width, Height, Top, Left)
        For x = 0 To Width
            For y = 0 To Height

                If Value(x, y) > 0 Or OnlyHigher0Hexes = False Then
                    If OnlyOwnerX = -1 Or OnlyOwnerX = owner.Value(x, y) Then
                        ' Hexes with a vp value of at least 1 are copied unchanged.
                        If vp.Value(x, y) < 1 Then
                            Dim total As Integer
                            total = 0
                            Dim count As Integer
                            count = 0

                            For xx = x - range To x + range

                                For yy = y - range To y + range

                                    If xx <= Width And xx >= 0 And yy <= Height And yy >= 0 Then

                                        If owner.Value(x, y) = owner.Value(xx, yy) Then

                                            If Value(xx, yy) > 0 Or OnlyHigher0Hexes = False Then
                                                count = count + 1
                                                total = total + Value(xx, yy)

                                                If Value(xx, yy) > maxValue Then
                                                    maxValue = Value(xx, yy)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next

                            If count > 0 Then
                                If total > 1000 Then
                                    total = total
                                End If
                                ' Example with range 1: centre 4 and eight neighbours of 2 give
                                ' 20. With dividy 4 that is 5, provided maxValue is at least 5.
                                ' With dividy 0, the Double division gives infinity, which cannot
                                ' be stored in an Integer.
                                total = total / dividy

                                If total > maxValue Then
                                    total = maxValue
                                End If
                                ' The floor ensures the smoothing never lowers a cell's own value.
                                If total < Value(x, y) Then
                                    total = Value(x, y)
                                End If
                                newval.Value(x, y) = total
                            Else
                                newval.Value(x, y) = Value(x, y)
                            End If
                        Else
                            newval.Value(x, y) = Value(x, y)
                        End If
                    Else
                        newval.Value(x, y) = Value(x, y)
                    End If

                End If
            Next
        Next


        Return newval

    End Function


    ''' <summary>
    ''' Extends the divide-and-smooth rule. Options restrict it to one cell, skip cells that lean
    ''' towards the other owner, and switch range 1 to true hex neighbours. In that mode, road
    ''' bonuses and river blocking apply per direction.
    ''' </summary>
    Public Function AverageAndDivideValuesForSameRegime(ByVal range As Integer, ByVal owner As AIMatrix, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal OnlyOwnerX As Integer = -1, Optional ByVal dividy As Integer = 1, Optional ByVal notAboveVP As Integer = -1, Optional ByVal ifRoadMultiply As Integer = -1, Optional ByVal dontCrossRiverWithoutBridge As Boolean = False, Optional ByVal onlySpecX As Integer = -1, Optional ByVal onlySpecY As Integer = -1, Optional ByVal blockIntoZOC As Boolean = False) As AIMatrix
        Dim newval As AIMatrix
        Dim maxValue As Integer = -9999

        Dim m As MapClass = ai.game.Data.MapObj(0)
        newval = New AIMatrix(ai, Width, Height, Top, Left)

        Dim ZOCRange As Integer = 3
        If ai.VAR_ZONES_TYPE = 1 Then
            ZOCRange = 4
        End If

        For x = 0 To Width
            For y = 0 To Height
                ' With onlySpecX set, only the cell (onlySpecX, onlySpecY) is recomputed. Every
                ' other cell is copied.
                If onlySpecX = -1 Or (onlySpecX = x And onlySpecY = y) Then
                    If Value(x, y) > 0 Or OnlyHigher0Hexes = False Then
                        If OnlyOwnerX = -1 Or OnlyOwnerX = owner.Value(x, y) Then
                            Dim valueOK As Boolean = True

                            ' Sums the six neighbours' values by owner. The cell keeps its value
                            ' if the other-owner sum exceeds a third of the same-owner sum. For
                            ' example, 10 against 20 gives 10 > 6.6, so it is blocked. When both
                            ' sums are 0, it is not blocked.
                            If blockIntoZOC = True Then
                                Dim sumEnemyZOC As Integer = 0
                                Dim sumFriendlyZOC As Integer = 0
                                Dim zOCChecki As Integer = 0
                                Dim r As Coordinate
                                Do
                                    r = ai.TempHexNeighbour(x, y, zOCChecki)
                                    If r.onmap = True Then
                                        If r.x >= 0 And r.x <= Width Then
                                            If r.y >= 0 And r.y <= Height Then
                                                If owner.Value(x, y) <> owner.Value(r.x, r.y) Then
                                                    sumEnemyZOC = sumEnemyZOC + Value(r.x, r.y)
                                                Else
                                                    sumFriendlyZOC = sumFriendlyZOC + Value(r.x, r.y)
                                                End If
                                            End If
                                        End If
                                    End If
                                    zOCChecki = zOCChecki + 1
                                Loop Until zOCChecki > 5

                                If sumEnemyZOC > sumFriendlyZOC * 0.33 Then
                                    valueOK = False
                                End If
                            End If

                            Dim total As Integer
                            total = 0
                            Dim count As Integer
                            count = 0


                            If valueOK = True Then
                                ' Range 1 uses the six hex neighbours from TempHexNeighbour,
                                ' directions 0 to 5, in place of a square. The centre cell is not
                                ' included.
                                If range = 1 Then

                                    ' The map hex is found by converting matrix coordinates with
                                    ' GetRealX and Left, and by adding Top to y. The same
                                    ' direction index is used for its Bridge, RiverType and
                                    ' RoadType.
                                    Dim hex As HexClass = ai.game.Data.MapObj(0).HexObj(ai.GetRealX(x, Left), y + Top)
                                    Dim ckecir As Integer = 0
                                    Dim r As Coordinate
                                    Do
                                        r = ai.TempHexNeighbour(x, y, ckecir)
                                        If r.onmap = True Then
                                            If r.x >= 0 And r.x <= Width Then
                                                If r.y >= 0 And r.y <= Height Then
                                                    ' With dontCrossRiverWithoutBridge, a direction
                                                    ' counts only if it has a bridge or its RiverType is
                                                    ' -1.
                                                    If dontCrossRiverWithoutBridge = False Or (hex.Bridge(ckecir) = True Or hex.RiverType(ckecir) = -1) Then
                                                        If owner.Value(x, y) = owner.Value(r.x, r.y) Then

                                                            If Value(r.x, r.y) > 0 Or OnlyHigher0Hexes = False Then
                                                                count = count + 1
                                                                ' An ifRoadMultiply of 2 or more multiplies a
                                                                ' neighbour's value when a road leads that way.
                                                                ' maxValue still tracks the unmultiplied values.
                                                                If ifRoadMultiply < 2 Then
                                                                    total = total + Value(r.x, r.y)
                                                                Else
                                                                    If hex.RoadType(ckecir) > -1 Then
                                                                        total = total + (Value(r.x, r.y) * ifRoadMultiply)
                                                                    Else
                                                                        total = total + Value(r.x, r.y)
                                                                    End If
                                                                End If

                                                                If Value(r.x, r.y) > maxValue Then
                                                                    maxValue = Value(r.x, r.y)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ckecir = ckecir + 1
                                    Loop Until ckecir > 5

                                Else
                                    ' Other ranges use the clipped square window, which includes
                                    ' the centre cell.
                                    For xx = x - range To x + range

                                        For yy = y - range To y + range

                                            If xx <= Width And xx >= 0 And yy <= Height And yy >= 0 Then

                                                If owner.Value(x, y) = owner.Value(xx, yy) Then

                                                    If Value(xx, yy) > 0 Or OnlyHigher0Hexes = False Then
                                                        count = count + 1
                                                        total = total + Value(xx, yy)

                                                        If Value(xx, yy) > maxValue Then
                                                            maxValue = Value(xx, yy)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Next
                                End If

                                If count > 0 Then
                                    If onlySpecX > -1 Then
                                        count = count
                                    End If

                                    If total > 1000 Then
                                        total = total
                                    End If
                                    ' Divides, then caps at maxValue and floors at the cell's own
                                    ' value. For example, four neighbours of 3 and two road
                                    ' neighbours of 3 with multiplier 2 give 24. With dividy 2
                                    ' that is 12, which is then capped at the largest value
                                    ' counted so far.
                                    total = total / dividy

                                    If total > maxValue Then
                                        total = maxValue
                                    End If
                                    If total < Value(x, y) Then
                                        total = Value(x, y)
                                    End If
                                    newval.Value(x, y) = total
                                Else
                                    ' count is 0 when no direction qualifies, for example with no
                                    ' same-owner neighbour or every direction blocked by a river.
                                    ' The cell then keeps its value.
                                    newval.Value(x, y) = Value(x, y)
                                End If
                            Else
                                newval.Value(x, y) = Value(x, y)
                            End If
                        Else
                            newval.Value(x, y) = Value(x, y)
                        End If
                    Else
                        newval.Value(x, y) = Value(x, y)
                    End If
                Else
                    newval.Value(x, y) = Value(x, y)
                End If
            Next
        Next


        Return newval

    End Function


End Class
