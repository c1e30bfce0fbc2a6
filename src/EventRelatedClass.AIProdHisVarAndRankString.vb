' Applies one-off changes to shared game state held in game.Data (AI production choices, regime AI
' settings, location and location-type stats, historical-unit variables, unit capacities, people
' morale, tactical targets, intercept settings and loaded bitmaps), plus helpers that build a
' character rank title and append zone log rows. Every Exec method takes four values and a
' datastring, and most read only some of them. Across several methods a value of -1 means "leave
' this field unchanged". The Exec methods do not call one another, and none of them returns a
' result. The only call order they need is within a method, for example growing the
' historical-variable arrays before writing the new entry.
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Changes what location loc produces, choosing the new item through a random draw weighted by
    ''' unit power. If fromitemtyp and fromaigroup are both -1, or the location produces nothing,
    ''' one item is put in slot 0. Otherwise each slot whose item matches fromitemtyp, or whose SF
    ''' type scores above zero for fromaigroup, may be replaced. tooaigroup of -1 takes the item
    ''' from ProdGetPPItem instead of FindBestSuitedItemType. A location with no HQ is skipped.
    ''' </summary>
    Sub ExecAIAutoChangeProd(ByVal loc As Integer, ByVal fromitemtyp As Integer, ByVal fromaigroup As Integer, ByVal tooaigroup As Integer, ByVal datastring As String)

        If game.Data.LocObj(loc).HQ = -1 Then Exit Sub

        If game.Data.LocObj(loc).X = 10 And game.Data.LocObj(loc).Y = 3 Then
            loc = loc
        End If

        If game.Data.LocObj(loc).X = 7 And game.Data.LocObj(loc).Y = 10 Then
            loc = loc
        End If

        ' All four slots empty forces the fill-empty branch, whatever the caller passed as the
        ' items to replace.
        If game.Data.LocObj(loc).Production(0) = -1 AndAlso game.Data.LocObj(loc).Production(1) = -1 AndAlso game.Data.LocObj(loc).Production(2) = -1 AndAlso game.Data.LocObj(loc).Production(3) = -1 Then

            fromitemtyp = -1
            fromaigroup = -1
        End If

        ' slot stays 0 in the fill-empty branch, so ProdPercent(0) is the share used there when
        ' sizing the request to FindBestSuitedItemType.
        Dim slot As Integer
        Dim r As Integer

        If fromitemtyp = -1 And fromaigroup = -1 Then

            Dim weight As Integer

            Dim score As Integer

            Dim list As SimpleList
            list = New SimpleList
            Dim totalscore As Integer = 0

            Dim x As Integer

            ' Collects every unit of the current turn's regime in this HQ's chain that has
            ' positive absolute power, keeping each unit's score as its weight and the sum of all
            ' scores in totalscore.
            For r = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(r).Regime = game.Data.Turn Then

                    If game.HandyFunctionsObj.IsUnitInHQChain(r, game.Data.LocObj(loc).HQ) Then

                        score = game.HandyFunctionsObj.GetPowerPtsAbsolute(r, False, True)
                        If score > 0 Then

                            totalscore = totalscore + score

                            list.Add(r, score, 0, 0, 0, 0, 0, True, False)

                        End If
                    End If
                End If
            Next r

            ' With no qualifying unit, nothing is drawn and production is left as it was.
            If totalscore > 0 Then

                ' Roll between 0 and the total power. Example: weights 30 and 70 give a total of
                ' 100, and a roll of 45 passes unit 0 (45 <= 31 is false) and picks unit 1 (45 <=
                ' 101).
                totalscore = CInt(VB.Rnd() * totalscore)


                r = -1
                weight = 0

                For x = 0 To list.Counter

                    weight = weight + list.Weight(x)

                    If totalscore <= weight + 1 Then

                        ' With no target group, the drawn unit does not matter; the item comes
                        ' from ProdGetPPItem for the location.
                        If tooaigroup = -1 Then
                            r = game.AIObj.ProdGetPPItem(loc)
                            Exit For
                        End If


                        r = game.AIObj.FindBestSuitedItemType(list.Id(x), tooaigroup, game.Data.LocObj(loc).ProdPercent(slot) * game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd, loc, True, 30)

                        Exit For

                    End If

                Next x

                ' The item is accepted only if it is an SF type or a supply item. It then takes
                ' the whole output: slot 0 is set to 100% and the other shares are set to 0,
                ' though their item numbers stay in place.
                If r > -1 AndAlso (game.Data.ItemTypeObj(r).IsSFType > -1 Or game.Data.ItemTypeObj(r).IsSupply) Then
                    game.Data.LocObj(loc).Production(0) = r

                    game.Data.LocObj(loc).ProdPercent(0) = 100
                    game.Data.LocObj(loc).ProdPercent(1) = 0
                    game.Data.LocObj(loc).ProdPercent(2) = 0
                    game.Data.LocObj(loc).ProdPercent(3) = 0
                End If
                Exit Sub

            End If

        Else

            ' Each occupied slot is checked independently, so several slots can be replaced in one
            ' call, each with its own unit list and roll.
            For slot = 0 To 3
                r = game.Data.LocObj(loc).Production(slot)
                If r > -1 Then

                    '##########################
                    'Check for changing production

                    Dim ok As Integer = 0

                    ' An exact item match is tested first; the AI-group test runs only when the
                    ' item differs and fromaigroup is set.
                    If r = fromitemtyp Then

                        ok = 1

                    ElseIf fromaigroup > -1 Then

                        ' Items that are not SF types (IsSFType -1) can never match by AI group.
                        Dim z As Integer = game.Data.ItemTypeObj(r).IsSFType
                        If z > -1 Then
                            If game.Data.SFTypeObj(z).AIRoleScore(fromaigroup) > 0 Then

                                ok = 1

                            End If
                        End If

                    End If

                    If ok = 1 Then

                        '##########################
                        'FIND REPLACEMENT


                        Dim weight As Integer

                        Dim score As Integer

                        Dim list As SimpleList
                        list = New SimpleList
                        Dim totalscore As Integer = 0

                        Dim r2 As Integer
                        Dim x As Integer

                        For r2 = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(r2).Regime = game.Data.Turn Then

                                If game.HandyFunctionsObj.IsUnitInHQChain(r2, game.Data.LocObj(loc).HQ) Then

                                    score = game.HandyFunctionsObj.GetPowerPtsAbsolute(r2, False, True)
                                    If score > 0 Then

                                        totalscore = totalscore + score

                                        list.Add(r2, score, 0, 0, 0, 0, 0, True, False)

                                    End If
                                End If
                            End If
                        Next r2

                        If totalscore > 0 Then

                            ' Same weighted roll as the fill-empty branch, redrawn for this slot.
                            totalscore = CInt(VB.Rnd() * totalscore)

                            r2 = -1
                            weight = 0


                            For x = 0 To list.Counter

                                weight = weight + list.Weight(x)

                                If totalscore <= weight + 1 Then


                                    If tooaigroup = -1 Then
                                        r2 = game.AIObj.ProdGetPPItem(loc)
                                        Exit For
                                    End If


                                    ' The request is sized by this slot's share times the location
                                    ' type's MaxProd, for example 50 x 20 = 1000.
                                    r2 = game.AIObj.FindBestSuitedItemType(list.Id(x), tooaigroup, game.Data.LocObj(loc).ProdPercent(slot) * game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd, loc, True, 30)

                                    Exit For

                                End If

                            Next

                            ' Unlike the fill-empty branch, only SF-type items are accepted here,
                            ' and the slot's ProdPercent is not changed.
                            If r2 > -1 AndAlso game.Data.ItemTypeObj(r2).IsSFType > -1 Then
                                game.Data.LocObj(loc).Production(slot) = r2
                            End If
                        End If
                    End If

                End If
            Next slot

        End If

    End Sub

    ''' <summary>
    ''' Sets regime t1's AI combat and move helpers; t2 or t3 of -1 leaves that value unchanged.
    ''' </summary>
    Sub ExecAICombatMoveMod(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        If t2 > -1 Then game.Data.RegimeObj(t1).AIHelpCombat = t2

        If t3 > -1 Then game.Data.RegimeObj(t1).AIHelpMove = t3

    End Sub

    ''' <summary>
    ''' Writes t3 straight into SF type t1's AIRoleScore for group t2; these scores decide which
    ''' slots match in ExecAIAutoChangeProd.
    ''' </summary>
    Sub ExecAIChangeRoleScore(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        game.Data.SFTypeObj(t1).AIRoleScore(t2) = t3

    End Sub

    ''' <summary>
    ''' Swaps loaded graphics: every bitmap whose path contains s1 is reloaded from the path with s1
    ''' replaced by s2.
    ''' </summary>
    Sub ExecChangeSystemGfx(ByVal s1 As String, ByVal s2 As String, ByVal t3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        ' Backslashes are turned into forward slashes in both names and in each stored path, so
        ' matching works whichever separator each side used.
        Dim gfxref As String = s1.Replace("\", "/")
        Dim gfxnew As String = s2.Replace("\", "/")

        Dim i As Integer

        For i = 0 To BitmapStore.Counter
            Dim filetmp As String = BitmapStore.tmpFileName(i).Replace("\", "/")

            ' InStr returns 0 when absent, so only paths containing gfxref are reloaded. Every
            ' occurrence is replaced, for example "gfx\old\a.png" with "old" to "new" gives
            ' "gfx/new/a.png". The system and big flags are kept from the existing entry.
            If InStr(filetmp, gfxref) > 0 Then
                BitmapStore.ReloadFile(i, filetmp.Replace(gfxref, gfxnew), BitmapStore.tmpIsSystem(i), BitmapStore.tmpIsBig(i), True, False)
            End If
        Next i

    End Sub

    Sub ExecAIResourceComplient(ByVal t1 As Integer, ByVal t2 As Integer, ByVal t3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.AIObj.ExecResourceComplient()
    End Sub

    Sub ExecChangeDipOffer(ByVal r1 As Integer, ByVal r2 As Integer, ByVal offer As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(r1).RegimeOffer(r2) = offer
    End Sub
    ''' <summary>
    ''' r3 is treated as a percentage and divided by 100 before storing. dat4 from 1 to 4 picks
    ''' which of people r1's four modifier arrays is written at index r2; any other dat4 writes
    ''' nothing.
    ''' </summary>
    Sub ExecChangeProdMod2(ByVal r1 As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        If dat4 = 1 Then game.Data.PeopleObj(r1).ProdMod(r2) = r3 / 100
        If dat4 = 2 Then game.Data.PeopleObj(r1).ProdMod2(r2) = r3 / 100
        If dat4 = 3 Then game.Data.PeopleObj(r1).ProdMod3(r2) = r3 / 100
        If dat4 = 4 Then game.Data.PeopleObj(r1).ProdMod4(r2) = r3 / 100

    End Sub

    ''' <summary>
    ''' Updates location type r1. Each of r2, r3 and r4 is applied only when above -1.
    ''' </summary>
    Sub ExecLocTypeStats(ByVal r1 As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)

        If r2 > -1 Then

            game.Data.LocTypeObj(r1).MaxProd = r2

        End If

        ' A new StructuralPts value is also copied onto every existing location of that type,
        ' overwriting their current points. MaxProd and AutoRecoverPts change only on the type.
        If r3 > -1 Then

            game.Data.LocTypeObj(r1).StructuralPts = r3

            Dim r As Integer
            For r = 0 To game.Data.LocCounter
                If game.Data.LocObj(r).Type = r1 Then
                    game.Data.LocObj(r).StructuralPts = r3
                End If
            Next r

        End If

        If r4 > -1 Then game.Data.LocTypeObj(r1).AutoRecoverPts = r4

    End Sub

    ''' <summary>
    ''' Changes supply or fuel stock, or supply base settings, of location r1. r2 picks the field (1
    ''' supply, 2 fuel, 3 base mode, 4 base fixed), and r3 picks scaling or setting.
    ''' </summary>
    Sub ExecLocStats(ByVal r1 As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal r4 As Integer, Optional ByVal datastring As String = "")

        If r1 < 0 Then
            Exit Sub
        End If

        Dim locTyp As Integer = game.Data.LocObj(r1).Type

        If r2 = 1 Then

            'supply
            If r3 <= 1 Then
                ' r3 of 0 or 1 scales by r4 percent. CInt rounds halves to even, so supply 5 at
                ' 50% gives 2.5, which becomes 2. r3 of 2 sets r4 directly, and any other r3
                ' leaves the value unchanged.
                game.Data.LocObj(r1).supply = CInt(game.Data.LocObj(r1).supply * r4 / 100)

            ElseIf r3 = 2 Then
                game.Data.LocObj(r1).supply = r4
            End If
        ElseIf r2 = 2 Then

            'fuel
            If r3 <= 1 Then
                game.Data.LocObj(r1).fuel = CInt(game.Data.LocObj(r1).fuel * r4 / 100)

            ElseIf r3 = 2 Then
                game.Data.LocObj(r1).fuel = r4
            End If

        ElseIf r2 = 3 Then
            'supply distribution mode
            game.Data.LocObj(r1).supplyBaseMode = r4

        ElseIf r2 = 4 Then
            'supply base fixed
            game.Data.LocObj(r1).supplyBaseFixed = r4
        End If


    End Sub

    ''' <summary>
    ''' Sets variable type r2 to value r3 on historical unit ID his, updating the first entry of
    ''' that type or appending a new one. HisVarCount is the highest index, so loops run 0 To
    ''' HisVarCount.
    ''' </summary>
    Sub ExecSetHisVar(ByVal his As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)

        Dim hisr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)

        Dim r As Integer
        Dim unr As Integer
        Dim x As Integer

        For r = 0 To game.Data.HistoricalUnitObj(hisr).HisVarCount

            If game.Data.HistoricalUnitObj(hisr).HisVarType(r) = r2 Then
                game.Data.HistoricalUnitObj(hisr).HisVarValue(r) = r3
                ' On update, r4 of 0 or less keeps the existing Nato value.
                If r4 > 0 Then game.Data.HistoricalUnitObj(hisr).HisVarNato(r) = r4

                unr = game.HandyFunctionsObj.GetUnitByHistorical(hisr)
                ' Live update applies only when a unit currently uses this historical unit and
                ' Product is 7. Only variable type 28 changes anything, and this block repeats the
                ' one on the append path, so the two must be changed together.
                If unr > -1 And game.Data.Product = 7 Then

                    'live update
                    If r2 = 28 Then
                        ' Type 28 sets the defend percentage to 100 minus r3, for example r3 30
                        ' gives 70. An r3 of 0 restores 50.
                        If r3 <> 0 Then
                            game.Data.UnitObj(unr).SODefendPercent = 100 - r3
                        Else
                            game.Data.UnitObj(unr).SODefendPercent = 50
                        End If
                    End If

                    If r2 = 28 Then
                        ' For an HQ, the same percentage is also pushed to its directly attached
                        ' non-HQ units that have a historical unit and belong to the current
                        ' turn's regime.
                        If game.Data.UnitObj(unr).IsHQ Then
                            For x = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(x).IsHQ = False And game.Data.UnitObj(x).HQ = unr And game.Data.UnitObj(x).Historical > -1 Then
                                    If game.Data.UnitObj(x).Regime = game.Data.Turn Then
                                        If r3 <> 0 Then
                                            game.Data.UnitObj(x).SODefendPercent = 100 - r3
                                        Else
                                            game.Data.UnitObj(x).SODefendPercent = 50
                                        End If
                                    End If
                                End If
                            Next x
                        End If
                    End If

                End If

                ' Only the first entry of this type is changed; the append below runs only when no
                ' entry matched.
                Exit Sub
            End If
        Next r

        ' Appending raises the highest index by one. Each parallel array is then grown with
        ' Preserve, so earlier entries keep their values before the new slot is written.
        game.Data.HistoricalUnitObj(hisr).HisVarCount = game.Data.HistoricalUnitObj(hisr).HisVarCount + 1

        ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarNato(game.Data.HistoricalUnitObj(hisr).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarSmall(game.Data.HistoricalUnitObj(hisr).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarType(game.Data.HistoricalUnitObj(hisr).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarValue(game.Data.HistoricalUnitObj(hisr).HisVarCount)

        If r4 > 0 Then

            game.Data.HistoricalUnitObj(hisr).HisVarNato(game.Data.HistoricalUnitObj(hisr).HisVarCount) = r4

        Else

            ' A non-positive r4 stores -1 as the Nato value of the new entry.
            game.Data.HistoricalUnitObj(hisr).HisVarNato(game.Data.HistoricalUnitObj(hisr).HisVarCount) = -1

        End If

        game.Data.HistoricalUnitObj(hisr).HisVarType(game.Data.HistoricalUnitObj(hisr).HisVarCount) = r2
        game.Data.HistoricalUnitObj(hisr).HisVarValue(game.Data.HistoricalUnitObj(hisr).HisVarCount) = r3

        unr = game.HandyFunctionsObj.GetUnitByHistorical(hisr)
        ' Same live update as the update path, applied after appending.
        If unr > -1 And game.Data.Product = 7 Then

            'live update
            If r2 = 28 Then
                If r3 <> 0 Then
                    game.Data.UnitObj(unr).SODefendPercent = 100 - r3
                Else
                    game.Data.UnitObj(unr).SODefendPercent = 50
                End If
            End If

            If r2 = 28 Then
                If game.Data.UnitObj(unr).IsHQ Then
                    For x = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(x).IsHQ = False And game.Data.UnitObj(x).HQ = unr And game.Data.UnitObj(x).Historical > -1 Then
                            If game.Data.UnitObj(x).Regime = game.Data.Turn Then
                                If r3 <> 0 Then
                                    game.Data.UnitObj(x).SODefendPercent = 100 - r3
                                Else
                                    game.Data.UnitObj(x).SODefendPercent = 50
                                End If
                            End If
                        End If
                    Next x
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same find-or-append as ExecSetHisVar, but r4 goes to HisVarSmall instead of Nato, and no
    ''' live unit update follows.
    ''' </summary>
    Sub ExecSetHisVar2(ByVal his As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)

        Dim hisr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)

        Dim r As Integer

        For r = 0 To game.Data.HistoricalUnitObj(hisr).HisVarCount

            If game.Data.HistoricalUnitObj(hisr).HisVarType(r) = r2 Then
                game.Data.HistoricalUnitObj(hisr).HisVarValue(r) = r3
                ' On update, r4 of 0 is stored, while the append path below turns 0 into -1
                ' because it tests r4 > 0.
                If r4 > -1 Then
                    game.Data.HistoricalUnitObj(hisr).HisVarSmall(r) = r4
                End If

                Exit Sub
            End If
        Next r

        game.Data.HistoricalUnitObj(hisr).HisVarCount = game.Data.HistoricalUnitObj(hisr).HisVarCount + 1

        ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarNato(game.Data.HistoricalUnitObj(hisr).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarSmall(game.Data.HistoricalUnitObj(hisr).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarType(game.Data.HistoricalUnitObj(hisr).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarValue(game.Data.HistoricalUnitObj(hisr).HisVarCount)

        If r4 > 0 Then

            game.Data.HistoricalUnitObj(hisr).HisVarSmall(game.Data.HistoricalUnitObj(hisr).HisVarCount) = r4

        Else

            game.Data.HistoricalUnitObj(hisr).HisVarSmall(game.Data.HistoricalUnitObj(hisr).HisVarCount) = -1

        End If

        game.Data.HistoricalUnitObj(hisr).HisVarType(game.Data.HistoricalUnitObj(hisr).HisVarCount) = r2
        game.Data.HistoricalUnitObj(hisr).HisVarValue(game.Data.HistoricalUnitObj(hisr).HisVarCount) = r3


    End Sub

    ''' <summary>
    ''' Deletes every entry of variable type r2 from historical unit ID his by shifting later
    ''' entries down one place in all four parallel arrays.
    ''' </summary>
    Sub ExecRemoveHisVar(ByVal his As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)

        Dim hisr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)

        Dim r As Integer
        Dim r5 As Integer

        ' Walking from the top down means the entries shifted down after a removal lie above r and
        ' have already been checked. Example: types [5,7,5] with r2 5 leave [7].
        For r = game.Data.HistoricalUnitObj(hisr).HisVarCount To 0 Step -1

            If game.Data.HistoricalUnitObj(hisr).HisVarType(r) = r2 Then
                'Found entry --> delete

                For r5 = r To game.Data.HistoricalUnitObj(hisr).HisVarCount - 1

                    game.Data.HistoricalUnitObj(hisr).HisVarType(r5) = game.Data.HistoricalUnitObj(hisr).HisVarType(r5 + 1)
                    game.Data.HistoricalUnitObj(hisr).HisVarValue(r5) = game.Data.HistoricalUnitObj(hisr).HisVarValue(r5 + 1)
                    game.Data.HistoricalUnitObj(hisr).HisVarNato(r5) = game.Data.HistoricalUnitObj(hisr).HisVarNato(r5 + 1)
                    game.Data.HistoricalUnitObj(hisr).HisVarSmall(r5) = game.Data.HistoricalUnitObj(hisr).HisVarSmall(r5 + 1)

                Next r5

                game.Data.HistoricalUnitObj(hisr).HisVarCount = game.Data.HistoricalUnitObj(hisr).HisVarCount - 1

                ' Arrays are shrunk only while the highest index stays above 0, so at index 0 the
                ' arrays keep their previous length.
                If game.Data.HistoricalUnitObj(hisr).HisVarCount > 0 Then

                    ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarType(game.Data.HistoricalUnitObj(hisr).HisVarCount)
                    ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarValue(game.Data.HistoricalUnitObj(hisr).HisVarCount)
                    ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarNato(game.Data.HistoricalUnitObj(hisr).HisVarCount)
                    ReDim Preserve game.Data.HistoricalUnitObj(hisr).HisVarSmall(game.Data.HistoricalUnitObj(hisr).HisVarCount)

                End If

            End If
        Next r

    End Sub

    Sub ExecSetRegimeFerryEff(ByVal reg As Integer, ByVal fer As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)

        game.Data.RegimeObj(reg).FerryEffectivity = fer

    End Sub
    ''' <summary>
    ''' Adds the three deltas to unit unr's land, navy and air capacity, clamping each at 0. For
    ''' example, LandCap 3 with r1 -5 gives 0.
    ''' </summary>
    Sub ExecSetUnitCap(ByVal unr As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal datastring As String)

        game.Data.UnitObj(unr).LandCap = game.Data.UnitObj(unr).LandCap + r1
        If game.Data.UnitObj(unr).LandCap < 0 Then
            game.Data.UnitObj(unr).LandCap = 0
        End If

        game.Data.UnitObj(unr).NavyCap = game.Data.UnitObj(unr).NavyCap + r2
        If game.Data.UnitObj(unr).NavyCap < 0 Then
            game.Data.UnitObj(unr).NavyCap = 0
        End If

        game.Data.UnitObj(unr).AirCap = game.Data.UnitObj(unr).AirCap + r3
        If game.Data.UnitObj(unr).AirCap < 0 Then
            game.Data.UnitObj(unr).AirCap = 0
        End If


    End Sub


    Sub ExecSwitchModel(ByVal unr As Integer, ByVal hisID As Integer, ByVal changename As Integer, ByVal r4 As Integer, ByVal datastring As String)

        Dim hisr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(hisID)

        Dim r As Integer

        For r = 0 To game.Data.UnitCounter
            ' Only units sharing unr's historical unit are matched, and a unit with no historical
            ' unit (-1) matches none. The new unit is based on historical ID hisID, placed at the
            ' edit order's X, Y and map for unr's regime, with unr passed along to the call.
            If game.Data.UnitObj(r).Historical > -1 And game.Data.UnitObj(r).Historical = game.Data.UnitObj(unr).Historical Then

                game.ProcessingObj.AddNewUnitBasedOnHistorical(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, game.Data.UnitObj(unr).Regime, hisr, -1, unr, True, False, False)

            End If

        Next r

    End Sub

    ''' <summary>
    ''' Sets people ppl's base morale for group ppgrp to newval. When reset is 1, the morale of
    ''' existing subformations is also recalculated.
    ''' </summary>
    Sub ExecSetPeopleMorale(ByVal ppl As Integer, ByVal ppgrp As Integer, ByVal newval As Integer, ByVal reset As Integer, ByVal datastring As String)

        game.Data.PeopleObj(ppl).BaseMorale(ppgrp) = newval

        If reset = 1 Then

            Dim ur As Integer
            Dim r As Integer
            Dim sf As Integer
            Dim mor As Integer

            For ur = 0 To game.Data.UnitCounter
                For r = 0 To game.Data.UnitObj(ur).SFCount
                    sf = game.Data.UnitObj(ur).SFList(r)
                    If game.Data.UnitObj(ur).PreDef = -1 AndAlso game.Data.SFObj(sf).People = ppl Then

                        ' Only subformations of people ppl in units whose PreDef is -1 are reset.
                        ' The people group used is the one of the owning regime's people, not
                        ' ppgrp. Morale is the regime's BaseMorale times that base morale over
                        ' 100, for example 80 x 50 / 100 = 40.
                        mor = game.Data.PeopleObj(ppl).BaseMorale(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.UnitObj(ur).Regime).People).PeopleGroup)
                        game.Data.SFObj(sf).Mor = CInt(game.Data.RegimeObj(game.Data.UnitObj(ur).Regime).BaseMorale * mor / 100)

                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores hex x,y as historical unit ID hisid's temporary target. When dir is given, it also
    ''' stores the neighbouring hex in that direction, on map 0, as the attack hex.
    ''' </summary>
    Sub ExecSetTacticalScript(ByVal hisid As Integer, ByVal x As Integer, ByVal y As Integer, ByVal dir As Integer, ByVal datastring As String)

        Dim attackC As Coordinate
        attackC = New Coordinate

        If dir > -1 Then
            attackC = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
        End If

        Dim hisIdx As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(hisid)
        If hisIdx > -1 Then

            game.Data.HistoricalUnitObj(hisIdx).TempTargetX = x
            game.Data.HistoricalUnitObj(hisIdx).TempTargetY = y
            ' Attack coordinates are reset to -1 first, so a missing direction or an off-map
            ' neighbour leaves no stale attack hex from an earlier call.
            game.Data.HistoricalUnitObj(hisIdx).TempTargetAttackX = -1
            game.Data.HistoricalUnitObj(hisIdx).TempTargetAttackY = -1

            If dir > -1 AndAlso attackC.onmap Then
                game.Data.HistoricalUnitObj(hisIdx).TempTargetAttackX = attackC.x
                game.Data.HistoricalUnitObj(hisIdx).TempTargetAttackY = attackC.y
            End If
        End If

    End Sub

    Sub ExecSetHistoricalUnitOwner(ByVal from As Integer, ByVal too As Integer, ByVal y As Integer, ByVal dir As Integer, ByVal datastring As String)

        Dim attackC As Coordinate
        attackC = New Coordinate


    End Sub

    ''' <summary>
    ''' Sets the intercept readiness stop to pct on every unit of regime reg, or on every unit when
    ''' reg is -1.
    ''' </summary>
    Sub ExecSetIntercept(ByVal reg As Integer, ByVal pct As Integer, ByVal y As Integer, ByVal dir As Integer, ByVal datastring As String)

        Dim attackC As Coordinate
        attackC = New Coordinate

        Dim r As Integer

        For r = 0 To game.Data.UnitCounter
            If (game.Data.UnitObj(r).Regime = reg Or reg = -1) Then

                game.Data.UnitObj(r).SOInterceptRdnStop = pct

            End If
        Next r

    End Sub



    ''' <summary>
    ''' Builds a title for character charId from caste and the abilities of the character's root
    ''' unit. An empty string is returned for designer values below 220, for a root unit ID below 1,
    ''' or for a caste outside 0 to 4.
    ''' </summary>
    Function Helper_GetRankString(charId As Integer) As String

        If CInt(Val(game.Data.Designer)) < 220 Then Return ""

        ' The character table and the unit table are looked up by fixed list IDs through
        ' CheckStringlistID; their columns are read by fixed index.
        Dim idx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))

        Dim rootUnitId As Integer = Val(game.Data.StringListObj(idx).GetData(0, charId, 5))
        If rootUnitId < 1 Then Return ""

        Dim unitStringList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 388, 0, 0))

        Dim singularX As Integer = 10

        Dim hasKnighthood As Boolean
        Dim hasSquiredom As Boolean
        Dim hasServitorship As Boolean

        ' A unit counts as having an ability when FindRow2 finds a matching row, that is, returns
        ' above -1.
        Dim hasKnighthoodLine As Integer = Val(game.Data.StringListObj(unitStringList).FindRow2(1, 11, 0, rootUnitId))
        Dim hasSquiredom_line As Integer = Val(game.Data.StringListObj(unitStringList).FindRow2(1, 28, 0, rootUnitId))
        Dim hasServitorship_line As Integer = Val(game.Data.StringListObj(unitStringList).FindRow2(1, 29, 0, rootUnitId))

        If hasKnighthoodLine > -1 Then hasKnighthood = True
        If hasSquiredom_line > -1 Then hasSquiredom = True
        If hasServitorship_line > -1 Then hasServitorship = True

        Dim charCaste As Integer = Val(game.Data.StringListObj(idx).GetData(0, charId, 83))
        Dim female As Integer = Val(game.Data.StringListObj(idx).GetData(0, charId, 15))

        Dim rankString As String = ""

        ' Squiredom takes precedence over servitorship; units with neither get the third title
        ' set.
        If hasSquiredom Then

            ' A female value of 1 gives the Lord titles for castes 2 to 4, and any other value
            ' gives the Lady titles; caste 1 is Knight either way.
            If female = 1 Then

                If charCaste = 1 Then
                    rankString = "Knight"
                End If

                If charCaste = 2 Then
                    rankString = "Lord"
                End If

                If charCaste = 3 Then
                    rankString = "High Lord"
                End If

                If charCaste = 4 Then
                    rankString = "Arch Lord"
                End If

            Else

                If charCaste = 1 Then
                    rankString = "Knight"
                End If

                If charCaste = 2 Then
                    rankString = "Lady"
                End If

                If charCaste = 3 Then
                    rankString = "High Lady"
                End If

                If charCaste = 4 Then
                    rankString = "Arch Lady"
                End If
            End If

            ' Caste 0 gives the base title of each set: Squire, Servitor or Citizen.
            If charCaste = 0 Then
                rankString = "Squire"
            End If

        ElseIf hasServitorship Then

            If charCaste = 1 Then
                rankString = "Enforcer"
            End If

            If charCaste = 2 Then
                rankString = "Quaestor"
            End If

            If charCaste = 3 Then
                rankString = "Praetor"
            End If

            If charCaste = 4 Then
                rankString = "Consul"
            End If

            If charCaste = 0 Then
                rankString = "Servitor"
            End If

        Else

            If charCaste = 1 Then
                rankString = "Steward"
            End If

            If charCaste = 2 Then
                rankString = "Chief"
            End If

            If charCaste = 3 Then
                rankString = "Guardian"
            End If

            If charCaste = 4 Then
                rankString = "High Guardian"
            End If

            If charCaste = 0 Then
                rankString = "Citizen"
            End If

        End If

        Return rankString

    End Function

    ''' <summary>
    ''' Returns percent of the gap between currentScore and maxScoreToBeUsed, rounded up, and 0 once
    ''' the score is above the maximum. Example: score 60, 25%, max 100 gives 40 x 25 / 100 = 10;
    ''' score 97 at 50% gives 1.5, rounded up to 2.
    ''' </summary>
    Function Helper_GetInversePercentage(currentScore As Integer, percent As Integer, Optional maxScoreToBeUsed As Integer = 100) As Integer

        If currentScore > maxScoreToBeUsed Then Return 0

        Dim diff As Integer = maxScoreToBeUsed - currentScore
        Dim result As Integer = Math.Ceiling(diff * percent / 100)

        Return result
    End Function

    ''' <summary>
    ''' Appends a log row for zone zoneId to a fixed list and files a matching detailed report.
    ''' Territory loss and gain use the report variant that also takes extra data.
    ''' </summary>
    Sub Helper_ZoneLog(zoneId As Integer, message As String, log As LogType, Optional alternateRegimeSlot As Integer = -1, Optional importance As Integer = 0)

        ' An out-of-range regime slot drops the entry silently.
        If alternateRegimeSlot > game.Data.RegimeCounter Then Exit Sub

        ' The current turn's regime ID is the default; a slot of 0 or higher replaces it with that
        ' regime's ID.
        Dim alternateRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        If alternateRegimeSlot > -1 Then
            alternateRegimeId = game.Data.RegimeObj(alternateRegimeSlot).id
        End If

        If zoneId = 69 Then
            alternateRegimeId = alternateRegimeId
        End If


        Dim stringListIdx As Integer
        stringListIdx = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))

        ' The new row is the one at index Length read after AddRow. Its columns are regime ID,
        ' zone, text, importance and log type as a number.
        game.Data.StringListObj(stringListIdx).AddRow(game.Data.StringListObj(stringListIdx).Length)
        game.Data.StringListObj(stringListIdx).Data(game.Data.StringListObj(stringListIdx).Length, 0) = alternateRegimeId.ToString
        game.Data.StringListObj(stringListIdx).Data(game.Data.StringListObj(stringListIdx).Length, 1) = zoneId.ToString

        Dim workString As String

        workString = message
        ' Each "#" in the logged text becomes a blank line; the detailed reports below receive the
        ' original message unchanged.
        workString = workString.Replace("#", vbCrLf & vbCrLf)

        game.Data.StringListObj(stringListIdx).Data(game.Data.StringListObj(stringListIdx).Length, 2) = workString
        game.Data.StringListObj(stringListIdx).Data(game.Data.StringListObj(stringListIdx).Length, 3) = importance.ToString
        game.Data.StringListObj(stringListIdx).Data(game.Data.StringListObj(stringListIdx).Length, 4) = CInt(Val(log)).ToString

        ' The zone ID is passed both as the report target and as its extra data for territory
        ' changes.
        If log = LogType.TerritoryLoss Then

            Helper_AddDetailedReportPlusData(DetailType.TerritoryLoss, zoneId, message, alternateRegimeId, zoneId)

        ElseIf log = LogType.TerritoryGain Then

            Helper_AddDetailedReportPlusData(DetailType.TerritoryGain, zoneId, message, alternateRegimeId, zoneId)

        Else

            Helper_AddDetailedReport(DetailType.RegularZoneEconomy, zoneId, message, alternateRegimeId)

        End If


    End Sub

End Class
