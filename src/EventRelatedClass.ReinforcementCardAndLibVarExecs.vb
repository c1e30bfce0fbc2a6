' Event-script actions that change game state: reinforcements sent to a reachable headquarters
' near the selected hex, readiness and morale losses, action card grants, plays and history, base
' morale, item cost and victory points, and library variable writes at general, historical unit
' and hex scope. Each Exec method takes its numeric or text arguments plus a data string, reads
' the shared game object, and writes directly into game.Data or game.EditObj. The loss methods
' report how many units were hit by writing that count into TempVar(999). ExecPlayActionCard,
' ExecExecuteEvent and ExecCallFunction run another event through DoCheckSpecificEvent, saving
' scratch state before the call and restoring it after. The library variable setters look up an
' existing variable by library name and variable name, and otherwise create a new one in the last
' LibVarObj slot.
Option Strict Off
Option Explicit On

Imports ICSharpCode.SharpZipLib.Zip
Imports SharpDX.Direct2D1
Imports System.Net.Http
Imports Newtonsoft.Json
Imports SharpDX.Mathematics.Interop
Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Adds multiplier copies of subformation type sftyp, with people ppl and experience xp, to a
    ''' headquarters of the regime that owns the selected hex (EditObj.AreaX/AreaY on EventMap). A
    ''' move prediction from that hex fills EditObj.TempValue with costs. Reachable HQs are sorted
    ''' and the first one is taken. The code then climbs that HQ's chain of superiors while each is
    ''' still reachable. Nothing happens when no hex is selected, the hex has no owner, or no HQ of
    ''' that regime is reachable.
    ''' </summary>
    Public Sub ExecGiveReinforcements2(sftyp As Int32, ppl As Int32, xp As Int32, multiplier As Int32, datastring As String)
        Dim e, z, a, regime, sortcounter, moveobj, temp2 As Int32
        Dim playerunits As New SimpleList

        ' pl caps the power points per copy that are written to the unit log: 999 normally, 1 when
        ' Product is 6.
        Dim pl As Int32 = 999
        If game.Data.Product = 6 Then pl = 1
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            Dim unitx As Int32 = game.EditObj.AreaX
            Dim unity As Int32 = game.EditObj.AreaY
            ' A multiplier below 1 is raised to 1 so at least one copy is added; for example, 0 or
            ' -3 becomes 1.
            If multiplier < 1 Then multiplier = 1
            ' An unowned hex (Regime -1) gives no regime to search for HQs, so the sub leaves
            ' here.
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(unitx, unity).Regime = -1 Then Exit Sub
            Dim newprediction As Boolean = True
            ' The earlier prediction is reused only when the hex, the game id and the cache marker
            ' all match what was stored after the last prediction.
            If cache_reinf2_x = unitx And cache_reinf2_y = unity And cache_reinf2_gameId = game.Data.GameID AndAlso cache_reinf_MakeMoveMatrix2number = 1 Then
                newprediction = False
            End If
            If newprediction = True Then
                ' Fills EditObj.TempValue with a per-hex cost from this hex for the owning regime,
                ' using RuleVar(99) and RuleVar(3). The HQ search below reads only these values
                ' and treats 9999 or more as unreachable.
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(unitx, unity).Regime, game.Data.RuleVar(99),
                                                           99, game.Data.RuleVar(3), unitx, unity, game.EditObj.EventMap,
                                                           False, True, False, False, True, True, True,
                                                           False, False, False, False, 0, False, False,
                                                           False, False, -1, -1, -1, -1, 0, 9999, -1, 0,
                                                           False, False, False, False, False, 0, 1.0, 0, 0,
                                                           False, 0, -1)
                ' Records the inputs so the next call for the same hex and game can skip the
                ' prediction.
                cache_reinf_MakeMoveMatrix2number = 1
                cache_reinf2_gameId = game.Data.GameID
                cache_reinf2_x = unitx
                cache_reinf2_y = unity
            End If
            ' Collects every placed (X > -1) HQ of the hex owner whose hex cost is below 9999,
            ' stored with that cost as its sort value.
            For z = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(z).X > -1 Then
                    If game.Data.UnitObj(z).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(unitx, unity).Regime Then
                        If game.Data.UnitObj(z).IsHQ = True Then
                            temp2 = game.EditObj.TempValue(game.Data.UnitObj(z).Map).Value(game.Data.UnitObj(z).X, game.Data.UnitObj(z).Y)
                            If temp2 < 9999 Then
                                sortcounter = 1
                                If sortcounter = 1 Then
                                    playerunits.Add(z, game.EditObj.TempValue(game.Data.UnitObj(z).Map).Value(game.Data.UnitObj(z).X, game.Data.UnitObj(z).Y), 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            moveobj = 0
            ' With no reachable HQ the list stays empty (Counter -1) and no troops are added.
            If playerunits.Counter > -1 Then
                playerunits.Sort()
                z = playerunits.Id(0)
                e = 1
                moveobj = 0
                ' Climbs from the chosen HQ to its superior (UnitObj.HQ) as long as the superior
                ' is on the map and costs less than 9999. For example, corps A under army B under
                ' front C, with C unreachable, stops at B. The moveobj counter ends the climb
                ' after 100 steps, so a cyclic chain cannot loop forever.
                While e = 1
                    e = 0
                    moveobj += 1
                    If game.Data.UnitObj(z).HQ > -1 Then
                        regime = game.Data.UnitObj(z).HQ
                        If game.Data.UnitObj(regime).X > -1 Then
                            temp2 = game.EditObj.TempValue(game.Data.UnitObj(regime).Map).Value(game.Data.UnitObj(regime).X, game.Data.UnitObj(regime).Y)
                            If temp2 < 9999 Then
                                z = regime
                                e = 1
                            End If
                        End If
                    End If
                    If moveobj > 99 Then Exit While
                End While
                ' Morale is read from people ppl's BaseMorale table at the index of the receiving
                ' regime's people.
                Call game.HandyFunctionsObj.AddTroops3(z, sftyp, ppl, multiplier, xp, 100, 0, game.Data.PeopleObj(ppl).BaseMorale(game.Data.RegimeObj(game.Data.UnitObj(z).Regime).People), -1, 0, 0, 0, -1, 0, 100)
                ' For Product 6 with SubProduct 1, the added manpower is also credited to the
                ' receiving unit's historical variable 4501. It is scaled by the ratio of the turn
                ' regime's summed variable 4501 to the summed result of
                ' ExecHardcodedDC_VRWeather_WinterStockNeed.
                If game.Data.Product = 6 And game.Data.SubProduct = 1 Then
                    Dim z3 As Int32 = 0
                    Dim stockvalue As Int32 = 0
                    Dim stockneed As Int32 = 0
                    Dim stocktotalpp As Int32 = 0
                    For i2 = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(i2).PreDef = -1 And game.Data.UnitObj(i2).Regime = game.Data.Turn Then
                            If game.Data.UnitObj(i2).Historical > -1 Then
                                stockvalue += game.Data.HistoricalUnitObj(game.Data.UnitObj(i2).Historical).GiveHisVarValue(4501)
                                stockneed += ExecHardcodedDC_VRWeather_WinterStockNeed(i2)
                            End If
                        End If
                    Next
                    ' z3 is that ratio as a percent, capped at 100, and Max(1, ...) prevents
                    ' division by zero. For example, 300 against a need of 400 gives 75, and 500
                    ' against 400 gives 125, which is capped to 100.
                    z3 = CInt((100 * stockvalue) / Max(1, stockneed))
                    If z3 > 100 Then z3 = 100
                    ' Example: manpower 10, multiplier 3 and z3 75 give Ceiling(22.5) = 23 added.
                    Dim addpp As Int32 = CInt(Math.Ceiling(game.Data.SFTypeObj(sftyp).manpower * multiplier * z3 / 100))
                    If game.Data.UnitObj(z).Historical > -1 Then
                        Dim hisvalue As Int32 = game.Data.HistoricalUnitObj(game.Data.UnitObj(z).Historical).GiveHisVarValue(4501)
                        hisvalue = hisvalue + addpp
                        Call game.Data.HistoricalUnitObj(game.Data.UnitObj(z).Historical).SetHisVarValue(4501, hisvalue)
                        Call ExecHardcodedDC_VRWeather_WinterPrepUpdateUnit(z, 0)
                    End If
                End If
                If game.Data.RuleVar(337) = 1 Then
                    ' When RuleVar(337) is 1 the addition is logged with multiplier times
                    ' PowerPts, each copy capped by pl. For example, PowerPts 4 and multiplier 3
                    ' log 12, or 3 when pl is 1.
                    game.Data.UnitObj(z).AddLog(2, game.Data.SFTypeObj(sftyp).ReinforcementType, ppl, multiplier * Min(pl, game.Data.SFTypeObj(sftyp).PowerPts))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Appends card cardnr to the hand of regime regimenr.
    ''' </summary>
    Public Sub ExecGiveActionCard(cardnr As Int32, regimenr As Int32, val3 As Int32, val4 As Int32, datastring As String)

        game.Data.RegimeObj(regimenr).AddActionCard(cardnr)

    End Sub

    ''' <summary>
    ''' For each non-predefined unit of regime regnr (or of any regime when regnr is -1), including
    ''' units off the map, rolls against chance percent. On success, each subformation of people
    ''' pplnr (or of any people when pplnr is -1) loses rdnloss percent of its current readiness.
    ''' TempVar(999) receives the number of units in which at least one subformation was reduced.
    ''' </summary>
    Public Sub ExecReadinessLoss(regnr As Int32, pplnr As Int32, rdnloss As Int32, chance As Int32, datastring As String)
        Dim a, b, i, applied As Int32
        Dim counter As Int32 = 0
        For a = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(a).PreDef = -1 AndAlso (game.Data.UnitObj(a).Regime = regnr Or regnr = -1) Then
                ' Rnd() returns values in [0,1), so a chance of 100 or more always passes.
                If Rnd() * 100 <= chance Then
                    applied = 0
                    For i = 0 To game.Data.UnitObj(a).SFCount
                        b = game.Data.UnitObj(a).SFList(i)
                        If game.Data.SFObj(b).People = pplnr Or pplnr = -1 Then
                            ' The loss is proportional and rounded by CInt, which rounds halves to
                            ' even. Rdn 55 with rdnloss 10 loses CInt(5.5) = 6 and keeps 49;
                            ' rdnloss 100 sets Rdn to 0.
                            game.Data.SFObj(b).Rdn = game.Data.SFObj(b).Rdn - CInt(game.Data.SFObj(b).Rdn * (rdnloss / 100))
                            applied += 1
                        End If
                    Next
                    If applied > 0 Then counter += 1
                End If
            End If
        Next
        game.Data.TempVar(999) = counter

    End Sub

    ''' <summary>
    ''' Records card cardnr in the action card history at the current round, for one regime or, when
    ''' regimenr is -1, for every regime.
    ''' </summary>
    Public Sub ExecAddHisActionCard(cardnr As Int32, regimenr As Int32, val3 As Int32, val4 As Int32, datastring As String)

        If regimenr = -1 Then
            For i = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i).AddActionCardHistory(cardnr, game.Data.Round)
            Next
        Else
            game.Data.RegimeObj(regimenr).AddActionCardHistory(cardnr, game.Data.Round)
        End If

    End Sub

    ''' <summary>
    ''' Removes history entries through RemoveHistoryActionCard for card cardnr, or for every card
    ''' type when cardnr is -1. This applies to regime regimenr, or to all regimes when regimenr is
    ''' -1.
    ''' </summary>
    Public Sub ExecRemoveHisActionCard(cardnr As Int32, regimenr As Int32, val3 As Int32, val4 As Int32, datastring As String)
        Dim r, c As Int32
        If regimenr = -1 Then
            For r = 0 To game.Data.RegimeCounter
                For c = 0 To game.Data.ActionCardCounter
                    If cardnr = -1 Or c = cardnr Then
                        Call game.HandyFunctionsObj.RemoveHistoryActionCard(r, c)
                    End If
                Next
            Next
        Else
            For c = 0 To game.Data.ActionCardCounter
                If cardnr = -1 Or c = cardnr Then
                    Call game.HandyFunctionsObj.RemoveHistoryActionCard(regimenr, c)
                End If
            Next
        End If

    End Sub

    Public Sub ExecHQPeopleConflict(regnr As Int32, pplnr As Int32, morloss As Int32, chance As Int32, datastring As String)
        Dim a As Int32 = 0

    End Sub

    ''' <summary>
    ''' Works like ExecReadinessLoss without the random roll. It affects only units placed on the
    ''' map (X &gt; -1) whose hex on EditObj.EventMap has landscape type ltnr. TempVar(999) again
    ''' counts the affected units.
    ''' </summary>
    Public Sub ExecLTReadinessLoss(regnr As Int32, pplnr As Int32, rdnloss As Int32, ltnr As Int32, datastring As String)
        Dim a, b, i, applied As Int32
        Dim counter As Int32 = 0
        For a = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).X > -1 Then
                If game.Data.UnitObj(a).Regime = regnr Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y).LandscapeType = ltnr Then
                        applied = 0
                        For i = 0 To game.Data.UnitObj(a).SFCount
                            b = game.Data.UnitObj(a).SFList(i)
                            If game.Data.SFObj(b).People = pplnr Or pplnr = -1 Then
                                game.Data.SFObj(b).Rdn = game.Data.SFObj(b).Rdn - CInt(game.Data.SFObj(b).Rdn * (rdnloss / 100))
                                applied += 1
                            End If
                        Next
                        If applied > 0 Then counter += 1
                    End If
                End If
            End If
        Next
        game.Data.TempVar(999) = counter

    End Sub

    ''' <summary>
    ''' Morale counterpart of ExecLTReadinessLoss, with the same unit, landscape and people filters.
    ''' Mor drops by morloss percent with the same CInt rounding; for example, Mor 80 with morloss
    ''' 25 leaves 60.
    ''' </summary>
    Public Sub ExecLTMoraleLoss(regnr As Int32, pplnr As Int32, morloss As Int32, ltnr As Int32, datastring As String)
        Dim a, b, i, applied As Int32
        Dim counter As Int32 = 0


        For a = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).X > -1 Then
                If game.Data.UnitObj(a).Regime = regnr Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y).LandscapeType = ltnr Then
                        applied = 0
                        For i = 0 To game.Data.UnitObj(a).SFCount
                            b = game.Data.UnitObj(a).SFList(i)
                            If game.Data.SFObj(b).People = pplnr Or pplnr = -1 Then
                                game.Data.SFObj(b).Mor = game.Data.SFObj(b).Mor - CInt(game.Data.SFObj(b).Mor * (morloss / 100))
                                applied += 1
                            End If
                        Next
                        If applied > 0 Then counter += 1
                    End If
                End If
            End If
        Next
        game.Data.TempVar(999) = counter

    End Sub

    Public Sub ExecSetItemCost(itemnr As Int32, cost As Int32, val3 As Int32, val4 As Int32, datastring As String)

        Dim a As Int32 = 0

        ' The given cost is stored as the ProdWeight of item type itemnr.
        game.Data.ItemTypeObj(itemnr).ProdWeight = cost

    End Sub

    ''' <summary>
    ''' Sets a regime's base morale and scales existing subformation morale by the same ratio.
    ''' Regimes whose UberRegime is regnr get the same base morale, and their units are scaled as
    ''' well.
    ''' </summary>
    Public Sub ExecSetBaseMorale(regnr As Int32, morale As Int32, val3 As Int32, val4 As Int32, datastring As String)
        Dim z, i, x As Int32
        Dim factor As Single
        Dim applied As Int32 = 0
        ' The factor is taken from the old value before it is overwritten. For example, old 50 and
        ' new 60 give 1.2, so Mor 40 becomes 48.
        factor = morale / game.Data.RegimeObj(regnr).BaseMorale
        ' An unchanged base morale leaves nothing to rescale, so the sub exits before touching any
        ' data.
        If factor = 1 Then Exit Sub
        game.Data.RegimeObj(regnr).BaseMorale = morale
        For z = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(z).UberRegime = regnr Then
                game.Data.RegimeObj(z).BaseMorale = morale
            End If
        Next
        For z = 0 To game.Data.UnitCounter
            ' UnitObj.Regime is used as an index into RegimeObj here, so only units with a valid
            ' regime index can pass through this test.
            If game.Data.UnitObj(z).PreDef = -1 AndAlso (game.Data.UnitObj(z).Regime = regnr Or game.Data.RegimeObj(game.Data.UnitObj(z).Regime).UberRegime = regnr) Then
                For x = 0 To game.Data.UnitObj(z).SFCount
                    i = game.Data.UnitObj(z).SFList(x)
                    game.Data.SFObj(i).Mor = game.Data.SFObj(i).Mor * factor
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets the victory points of hex (x, y) on EditObj.EventMap.
    ''' </summary>
    Public Sub ExecSetVP(x As Int32, y As Int32, vp As Int32, val4 As Int32, datastring As String)
        Dim a As Int32 = 0

        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).VP = vp

    End Sub

    ''' <summary>
    ''' Removes from hands all cards of type cardnr, or of every type when cardnr is -1, via
    ''' RemoveAllActionCardofType. This applies to regime regimenr, or to every regime when regimenr
    ''' is -1. Here c runs over regimes and r over cards, the reverse of ExecRemoveHisActionCard.
    ''' </summary>
    Public Sub ExecRemoveActionCard(cardnr As Int32, regimenr As Int32, val3 As Int32, val4 As Int32, datastring As String)
        Dim c, r As Int32

        If regimenr = -1 Then
            For c = 0 To game.Data.RegimeCounter
                For r = 0 To game.Data.ActionCardCounter
                    If r = cardnr Or cardnr = -1 Then
                        game.HandyFunctionsObj.RemoveAllActionCardofType(c, r)
                    End If
                Next
            Next
        Else
            For r = 0 To game.Data.ActionCardCounter
                If r = cardnr Or cardnr = -1 Then
                    game.HandyFunctionsObj.RemoveAllActionCardofType(regimenr, r)
                End If
            Next
        End If

    End Sub

    Public Sub ExecAIConservative(regnr As Int32, percent As Int32, val3 As Int32, val4 As Int32, datastring As String)

        ' Stored as a fraction, so percent 25 becomes 0.25.
        game.Data.RegimeObj(regnr).AIConservative = percent / 100

    End Sub

    ''' <summary>
    ''' Plays card cardnr for regime regnr by running its ExecuteEvent. If the regime holds the
    ''' card, the event gets the card's TempVar0 and TempVar1, and the first matching copy is
    ''' removed. Otherwise the event still runs, with zero arguments, and the hand is unchanged. The
    ''' PP cost is paid in both cases. A card whose ExecuteEvent is -1 does nothing.
    ''' </summary>
    Public Sub ExecPlayActionCard(regnr As Int32, cardnr As Int32, val3 As Int32, val4 As Int32, datastring As String)
        Dim i, k As Int32
        ' The card's event runs on a new EventRelatedClass instance for the same game rather than
        ' on this instance.
        Dim EventRelatedObj As New EventRelatedClass(game)
        Dim temps(999), tempsafe As Int32

        For i = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(i) = cardnr AndAlso game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then

                ' Saves TempVar and zeroes it so the card event starts from a cleared scratch
                ' area; all 1000 entries are restored after the event.
                For k = 0 To 999
                    temps(k) = game.Data.TempVar(k)
                    game.Data.TempVar(k) = 0
                Next
                EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, 0, 0, 0, 0, 0, 0, False)
                game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.ActionCardObj(cardnr).PPCost
                ' Resource points are floored at 0, so ResPts 3 with PPCost 5 ends at 0 rather
                ' than -2.
                If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0

                For k = 0 To 999
                    game.Data.TempVar(k) = temps(k)
                Next
                ' Only the matched slot i is removed before exiting, so a second copy of the same
                ' card stays in the hand.
                game.Data.RegimeObj(regnr).RemoveActionCard(i)
                Exit Sub
            End If
        Next
        ' On this path TempVar is saved and restored but not cleared, so the event sees the
        ' caller's scratch values.
        If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then
            For k = 0 To 999
                temps(k) = game.Data.TempVar(k)
            Next
            EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, 0, 0, 0, 0, 0, 0, 0, 0, False)
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.ActionCardObj(cardnr).PPCost
            If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0
            For k = 0 To 999
                game.Data.TempVar(k) = temps(k)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs event eventnr as a nested call. TempVar 0, 1, 4 and 5 become the event's four
    ''' arguments, with negative values replaced by -1. All 1000 TempVar and RealTempString entries,
    ''' the EditObj message fields, TempHisUnit and EventMap are saved before the call and restored
    ''' after it, so the caller sees none of the nested event's scratch changes.
    ''' </summary>
    Public Sub ExecExecuteEvent(eventnr As Int32, val2 As Int32, val3 As Int32, val4 As Int32, datastring As String)
        Dim tempsafe(999), k, tempsafe2 As Int32
        Dim tempsafestring(999) As String
        Dim tempsmallsafe1, tempsmallsafe2, tempsmallsafe3, tempsmallsafe4, tempsmallsafe5, tempsmallsafe6 As Int32
        Dim tempsmallsafe7, tempsmallsafe8, tempsmallsafe9 As String
        Dim tempsmallsafe10, tempsmallsafe11 As Boolean
        Dim temp0 As Int32 = -1
        Dim temp1 As Int32 = -1
        Dim temp2 As Int32 = -1
        Dim temp3 As Int32 = -1

        ' For Product 7 a Blocked event is skipped before anything is saved.
        If game.Data.Product = 7 Then
            If game.Data.EventObj(eventnr).Blocked = True Then Exit Sub
        End If
        For k = 0 To 999
            tempsafe(k) = game.Data.TempVar(k)
            tempsafestring(k) = game.Data.RealTempString(k)
        Next

        ' For example, TempVar(4) = 12 is passed as 12, while TempVar(4) = -5 is passed as -1.
        If game.Data.TempVar(0) > -1 Then temp0 = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then temp1 = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then temp2 = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then temp3 = game.Data.TempVar(5)

        tempsmallsafe1 = game.EditObj.MessageStyle
        tempsmallsafe2 = game.EditObj.TempHisUnit
        tempsmallsafe3 = game.EditObj.EventMap
        tempsmallsafe7 = game.EditObj.MessageNote
        tempsmallsafe8 = game.EditObj.MessageNote2
        tempsmallsafe9 = game.EditObj.MessageName
        tempsmallsafe6 = game.EditObj.MessageGroup
        tempsmallsafe10 = game.EditObj.MessageHideFromStart
        tempsmallsafe11 = game.EditObj.MessageHideFromTab

        Call DoCheckSpecificEvent(eventnr, temp0, temp1, temp2, temp3, 0, 0, 0, 0, False)

        game.EditObj.MessageStyle = tempsmallsafe1
        game.EditObj.TempHisUnit = tempsmallsafe2
        game.EditObj.EventMap = tempsmallsafe3
        game.EditObj.MessageNote = tempsmallsafe7
        game.EditObj.MessageNote2 = tempsmallsafe8
        game.EditObj.MessageName = tempsmallsafe9
        game.EditObj.MessageGroup = tempsmallsafe6
        game.EditObj.MessageHideFromStart = tempsmallsafe10
        game.EditObj.MessageHideFromTab = tempsmallsafe11

        For k = 0 To 999
            game.Data.TempVar(k) = tempsafe(k)
            game.Data.RealTempString(k) = tempsafestring(k)
        Next

    End Sub

    ''' <summary>
    ''' Runs the event whose Name matches eventname, ignoring case, as a function call. Only TempVar
    ''' and RealTempString entries 0 to 899 are restored afterwards, so values the function writes
    ''' to 900–999 stay visible to the caller. MessageName and MessageGroup are not saved here,
    ''' unlike in ExecExecuteEvent.
    ''' </summary>
    Public Sub ExecCallFunction(eventname As String, val2 As Int32, val3 As Int32, val4 As Int32, datastring As String)
        Dim tempsafe(999), k, tempsafe2 As Int32
        Dim tempsafestring(999) As String
        Dim eventiterator As Int32
        Dim tempsmallsafe1, tempsmallsafe2, tempsmallsafe3, tempsmallsafe4, tempsmallsafe5, tempsmallsafe6 As Int32
        Dim tempsmallsafe7, tempsmallsafe8, tempsmallsafe9 As String
        Dim tempsmallsafe10, tempsmallsafe11 As Boolean

        For k = 0 To 999
            tempsafe(k) = game.Data.TempVar(k)
            tempsafestring(k) = game.Data.RealTempString(k)
            ' The caller's entries 900–999 are copied into functiontemp and functiontemps before
            ' the call.
            If k >= 900 Then
                functiontemp(k) = tempsafe(k)
                functiontemps(k) = tempsafestring(k)
            End If
        Next

        Dim temp0 As Int32 = -1
        Dim temp1 As Int32 = -1
        Dim temp2 As Int32 = -1
        Dim temp3 As Int32 = -1

        If game.Data.TempVar(0) > -1 Then temp0 = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then temp1 = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then temp2 = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then temp3 = game.Data.TempVar(5)

        tempsmallsafe1 = game.EditObj.MessageStyle
        tempsmallsafe2 = game.EditObj.TempHisUnit
        tempsmallsafe3 = game.EditObj.EventMap
        tempsmallsafe7 = game.EditObj.MessageNote
        tempsmallsafe8 = game.EditObj.MessageNote2
        tempsmallsafe10 = game.EditObj.MessageHideFromStart
        tempsmallsafe11 = game.EditObj.MessageHideFromTab

        ' The first event with a case-insensitive name match is used. If none matches, a message
        ' box names the function and nothing runs.
        eventiterator = -1
        For k = 0 To game.Data.EventCounter
            If LCase(game.Data.EventObj(k).Name) = LCase(eventname) Then
                eventiterator = k
                Exit For
            End If
        Next
        If eventiterator = -1 Then
            MsgBox("Could not find function '" & eventname & "'")
            Exit Sub
        End If
        ' functioncall is set only while RuleVar(966) is positive, whereas profileFunctionCall is
        ' set for every call; both are cleared once the event returns.
        If game.Data.RuleVar(966) > 0 Then functioncall = True
        profileFunctionCall = True
        Call DoCheckSpecificEvent(eventiterator, temp0, temp1, temp2, temp3, 0, 0, 0, 0, False)
        profileFunctionCall = False
        If game.Data.RuleVar(966) > 0 Then functioncall = False
        game.EditObj.MessageStyle = tempsmallsafe1
        game.EditObj.TempHisUnit = tempsmallsafe2
        game.EditObj.EventMap = tempsmallsafe3
        game.EditObj.MessageNote = tempsmallsafe7
        game.EditObj.MessageNote2 = tempsmallsafe8
        game.EditObj.MessageHideFromStart = tempsmallsafe10
        game.EditObj.MessageHideFromTab = tempsmallsafe11

        For k = 0 To 899
            game.Data.TempVar(k) = tempsafe(k)
            game.Data.RealTempString(k) = tempsafestring(k)
        Next

    End Sub

    ''' <summary>
    ''' Sets a general library variable found by library name (trimmed and case-insensitive) and
    ''' variable name. When Product is 5 or more the variable name is compared case-insensitively,
    ''' otherwise exactly. Text variables receive libValue as text; others receive it through
    ''' implicit conversion, which Option Strict Off allows.
    ''' </summary>
    Public Sub ExecSetLibvar(libname As String, libvarname As String, libValue As String, val4 As Int32, datastring As String)
        Dim tempsmallsafe2, tempsmallsafe3 As Int32

        For tempsmallsafe2 = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(tempsmallsafe2).libId.libSlot > -1 And game.Data.LibVarObj(tempsmallsafe2).type = NewEnums.LibVarType.General Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(tempsmallsafe2).libId.libSlot).name)) = Trim(LCase(libname)) Then
                    If game.Data.Product >= 5 Then
                        If LCase(game.Data.LibVarObj(tempsmallsafe2).name) = LCase(libvarname) Then
                            If game.Data.LibVarObj(tempsmallsafe2).valueType = NewEnums.LibVarValueType.Text Then
                                game.Data.LibVarObj(tempsmallsafe2).valueText = libValue
                            Else
                                game.Data.LibVarObj(tempsmallsafe2).value = libValue
                            End If
                            Exit Sub
                        End If
                    Else
                        If game.Data.LibVarObj(tempsmallsafe2).name = libvarname Then
                            If game.Data.LibVarObj(tempsmallsafe2).valueType = NewEnums.LibVarValueType.Text Then
                                game.Data.LibVarObj(tempsmallsafe2).valueText = libValue
                            Else
                                game.Data.LibVarObj(tempsmallsafe2).value = libValue
                            End If
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Next
        ' No match was found, so a new Text variable is created in the library returned by
        ' FindLibrary and filled with libValue.
        tempsmallsafe3 = game.Data.FindLibrary(libname)
        Call game.Data.AddLibVar(tempsmallsafe3)
        ' The new variable is taken from the last slot, LibVarCounter.
        tempsmallsafe2 = game.Data.LibVarCounter
        game.Data.LibVarObj(tempsmallsafe2).valueType = NewEnums.LibVarValueType.Text
        game.Data.LibVarObj(tempsmallsafe2).valueText = libValue
        game.Data.LibVarObj(tempsmallsafe2).name = libvarname
        game.Data.LibVarObj(tempsmallsafe2).type = NewEnums.LibVarType.General
        ' A general variable is not tied to an instance, so both parts of instanceId are -1.
        game.Data.LibVarObj(tempsmallsafe2).instanceId.libSlot = -1
        game.Data.LibVarObj(tempsmallsafe2).instanceId.id = -1
        game.Data.LibVarObj(tempsmallsafe2).libId.libSlot = tempsmallsafe3
        game.Data.LibVarObj(tempsmallsafe2).libId.id = -1

    End Sub

    ''' <summary>
    ''' Sets a variable bound to historical unit hisSlot, of type HistoricalUnit or
    ''' HistoricalUnitModel, with variable names compared exactly. A variable matches when its
    ''' instance id equals the unit's library id, or equals hisSlot itself for a unit whose library
    ''' id is -1, and its instance library slot also equals the unit's.
    ''' </summary>
    Public Sub ExecSetHisLibVar(libname As String, hisSlot As Int32, libvarname As String, libValue As String, datastring As String)
        Dim tempsmallsafe1, tempsmallsafe2, tempsmallsafe3, tempsmallsafe4 As Int32
        tempsmallsafe1 = hisSlot
        For tempsmallsafe2 = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(tempsmallsafe2).libId.libSlot > -1 Then
                If game.Data.LibVarObj(tempsmallsafe2).name = libvarname Then
                    If game.Data.LibVarObj(tempsmallsafe2).type = NewEnums.LibVarType.HistoricalUnit Or game.Data.LibVarObj(tempsmallsafe2).type = NewEnums.LibVarType.HistoricalUnitModel Then
                        If (game.Data.LibVarObj(tempsmallsafe2).instanceId.id = game.Data.HistoricalUnitObj(tempsmallsafe1).LibId.id Or (game.Data.HistoricalUnitObj(tempsmallsafe1).LibId.id = -1 And game.Data.LibVarObj(tempsmallsafe2).instanceId.id = tempsmallsafe1)) AndAlso game.Data.LibVarObj(tempsmallsafe2).instanceId.libSlot = game.Data.HistoricalUnitObj(tempsmallsafe1).LibId.libSlot Then
                            If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(tempsmallsafe2).libId.libSlot).name)) = Trim(LCase(libname)) Then
                                If game.Data.LibVarObj(tempsmallsafe2).valueType = NewEnums.LibVarValueType.Text Then
                                    game.Data.LibVarObj(tempsmallsafe2).valueText = libValue
                                Else
                                    game.Data.LibVarObj(tempsmallsafe2).value = libValue
                                End If
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If
        Next
        tempsmallsafe4 = game.Data.FindLibrary(libname)
        Call game.Data.AddLibVar(tempsmallsafe4)
        tempsmallsafe2 = game.Data.LibVarCounter
        game.Data.LibVarObj(tempsmallsafe2).valueType = NewEnums.LibVarValueType.Text
        game.Data.LibVarObj(tempsmallsafe2).valueText = libValue
        game.Data.LibVarObj(tempsmallsafe2).name = libvarname
        game.Data.LibVarObj(tempsmallsafe2).type = NewEnums.LibVarType.HistoricalUnit
        game.Data.LibVarObj(tempsmallsafe2).instanceId.libSlot = game.Data.HistoricalUnitObj(tempsmallsafe1).LibId.libSlot
        ' A unit with no library slot (libSlot -1) is identified by its slot number hisSlot,
        ' otherwise by its library id, mirroring the lookup rule above.
        If game.Data.HistoricalUnitObj(tempsmallsafe1).LibId.libSlot = -1 Then
            game.Data.LibVarObj(tempsmallsafe2).instanceId.id = tempsmallsafe1
        Else
            game.Data.LibVarObj(tempsmallsafe2).instanceId.id = game.Data.HistoricalUnitObj(tempsmallsafe1).LibId.id
        End If

        game.Data.LibVarObj(tempsmallsafe2).libId.libSlot = tempsmallsafe4
        game.Data.LibVarObj(tempsmallsafe2).libId.id = -1

    End Sub

    ''' <summary>
    ''' Sets an integer hex variable on the hex at EditObj.AreaX/AreaY. The definition is looked up
    ''' as in ExecSetLibvar but with type Hex and an exact name. The value is stored on the hex
    ''' itself: every entry that refers to the definition's slot is overwritten, or a new entry is
    ''' added when none does.
    ''' </summary>
    Public Sub ExecSetHexLibvar(libname As String, libvarname As String, libValue As Int32, val4 As Int32, datastring As String)
        Dim tempsmallsafe2, tempsmallsafe3, tempsmallsafe4, tempsmallsafe5 As Int32
        Dim match As Boolean

        For tempsmallsafe2 = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(tempsmallsafe2).libId.libSlot > -1 And game.Data.LibVarObj(tempsmallsafe2).type = NewEnums.LibVarType.Hex Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(tempsmallsafe2).libId.libSlot).name)) = Trim(LCase(libname)) Then
                    If game.Data.LibVarObj(tempsmallsafe2).name = libvarname Then
                        match = False
                        ' The hex is always read from map 0, not from EditObj.EventMap.
                        For tempsmallsafe3 = 0 To game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarCounter
                            If game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarSlotNr(tempsmallsafe3) = tempsmallsafe2 Then
                                game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarValue(tempsmallsafe3) = libValue
                                match = True
                            End If
                        Next
                        If match = False Then
                            Call game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).AddHexLibVar(tempsmallsafe2, libValue)
                        End If
                        Exit Sub
                    End If
                End If
            End If
        Next
        ' When the definition is missing it is created with value -1, and the actual number is
        ' then stored per hex below.
        tempsmallsafe5 = game.Data.FindLibrary(libname)
        Call game.Data.AddLibVar(tempsmallsafe5)
        tempsmallsafe2 = game.Data.LibVarCounter
        game.Data.LibVarObj(tempsmallsafe2).valueType = NewEnums.LibVarValueType.Text
        game.Data.LibVarObj(tempsmallsafe2).value = -1
        game.Data.LibVarObj(tempsmallsafe2).name = libvarname
        game.Data.LibVarObj(tempsmallsafe2).type = NewEnums.LibVarType.Hex
        game.Data.LibVarObj(tempsmallsafe2).instanceId.libSlot = -1
        game.Data.LibVarObj(tempsmallsafe2).instanceId.id = -1
        game.Data.LibVarObj(tempsmallsafe2).libId.libSlot = tempsmallsafe5
        game.Data.LibVarObj(tempsmallsafe2).libId.id = -1
        match = False
        ' The new definition's slot is searched for on the hex as well, and AddHexLibVar appends
        ' slot and value when no entry matches.
        For tempsmallsafe3 = 0 To game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarCounter
            If game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarSlotNr(tempsmallsafe3) = tempsmallsafe2 Then
                game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarValue(tempsmallsafe3) = libValue
                match = True
            End If
        Next
        If match = False Then
            Call game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).AddHexLibVar(tempsmallsafe2, libValue)
        End If
    End Sub

End Class
