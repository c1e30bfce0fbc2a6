' Carries out per-turn and order-level unit changes on the shared game.data model: chance-based
' card draws and automatic events for the current regime's historical units, editor relocation,
' boarding and disembarking, paradrops, and reassignment of a unit's or a location's HQ. The
' methods read and write game.data directly and rely on game.HandyFunctionsObj and
' game.EventRelatedObj for recon, zone-of-control, history and event work. A unit's position is
' held in two places, the hex unit list and the unit's X, Y and Map fields, so each move updates
' both. The load, unload and paradrop orders return an OrderResult and end by checking the event
' held in rule variable 843 when it is positive.
Partial Public Class ProcessingClass


    ''' <summary>
    ''' For every unit of the regime whose turn it is that has a historical record and a PreDef of
    ''' -1, each deck card is rolled against its own percentage chance and, on success, appended to
    ''' that historical unit's hand unless already there. Several units sharing one historical
    ''' record each roll, so a card can be drawn more than once in a call but is stored only once.
    ''' </summary>
    Public Function DoDeckCards()
        Dim hisnr As Int32
        Dim cardnr As Int32
        Dim unobinhand As Int32
        Dim chance As Int32
        ' Rule variable 817 equal to 1 switches off both card draws here and automatic events in
        ' DoAutoEvents.
        If game.data.RuleVar(817) = 1 Then Exit Function
        For i = 0 To game.data.UnitCounter
            If game.data.UnitObj(i).Historical > -1 Then
                If game.data.UnitObj(i).Regime = game.data.Turn Then
                    If game.data.UnitObj(i).PreDef = -1 Then
                        hisnr = game.data.UnitObj(i).Historical
                        If game.data.HistoricalUnitObj(hisnr).DeckCardCounter > -1 Then
                            For tempnr = 0 To game.data.HistoricalUnitObj(hisnr).DeckCardCounter
                                cardnr = game.data.HistoricalUnitObj(hisnr).DeckCard(tempnr)
                                chance = game.data.HistoricalUnitObj(hisnr).DeckChance(tempnr)
                                ' Int(Rnd() * 100) + 1 gives 1 to 100, so a chance of 30 succeeds
                                ' on rolls 1 to 30, a chance of 100 always succeeds and a chance
                                ' of 0 never does.
                                If Int(Rnd() * 100) + 1 <= chance Then
                                    unobinhand = 1
                                    ' HandCardCounter of -1 means an empty hand, so this loop is
                                    ' skipped and the card is always added.
                                    For tempnr2 = 0 To game.data.HistoricalUnitObj(hisnr).HandCardCounter
                                        If game.data.HistoricalUnitObj(hisnr).HandCard(tempnr2) = cardnr Then
                                            unobinhand = 0
                                        End If
                                    Next
                                    If unobinhand = 1 Then
                                        game.data.HistoricalUnitObj(hisnr).HandCardCounter += 1
                                        ' The hand array grows by one with ReDim Preserve so
                                        ' HandCardCounter stays the index of the last valid slot
                                        ' and earlier cards keep their positions.
                                        ReDim Preserve game.data.HistoricalUnitObj(hisnr).HandCard(game.data.HistoricalUnitObj(hisnr).HandCardCounter)
                                        game.data.HistoricalUnitObj(hisnr).HandCard(game.data.HistoricalUnitObj(hisnr).HandCardCounter) = cardnr
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Uses the same unit filter and percentage roll as DoDeckCards, but each successful roll fires
    ''' the listed event through DoCheckSpecificEvent, passing the unit index i. Rolls are
    ''' independent, so several events of one unit can fire in a single call.
    ''' </summary>
    Public Function DoAutoEvents()
        Dim hisnr As Int32
        Dim eventnr As Int32
        Dim chance As Int32
        If game.data.RuleVar(817) = 1 Then Exit Function
        For i = 0 To game.data.UnitCounter
            If game.data.UnitObj(i).Historical > -1 Then
                If game.data.UnitObj(i).Regime = game.data.Turn Then
                    If game.data.UnitObj(i).PreDef = -1 Then
                        hisnr = game.data.UnitObj(i).Historical
                        If game.data.HistoricalUnitObj(hisnr).AutoEventCounter > -1 Then
                            For tempnr = 0 To game.data.HistoricalUnitObj(hisnr).AutoEventCounter
                                eventnr = game.data.HistoricalUnitObj(hisnr).AutoEvent(tempnr)
                                chance = game.data.HistoricalUnitObj(hisnr).AutoChance(tempnr)
                                If Int(Rnd() * 100) + 1 <= chance Then
                                    game.EventRelatedObj.DoCheckSpecificEvent(eventnr, -1, -1, i, -1, 0, 0, 0, 0, False)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' Relocates a unit with no move cost, recon, ZOC or conquest work, touching only the two hex
    ''' unit lists and the unit's coordinates. No return value is assigned, so callers always
    ''' receive 0.
    ''' </summary>
    Public Function EditorMovement(ByVal unr As Int32, ByVal x1 As Int32, ByVal y1 As Int32, ByVal map1 As Int32, ByVal x2 As Int32, ByVal y2 As Int32, ByVal map2 As Int32) As Int32


        ' Matching X and Y is treated as no move; map1 and map2 are not compared here.
        If x1 = x2 And y1 = y2 Then Exit Function


        ' An X of -1 marks a unit that is off the map, as LoadUnit sets for passengers, so there
        ' is no hex list to update.
        If x1 = -1 Or x2 = -1 Then GoTo end2


        game.data.MapObj(map1).HexObj(x1, y1).RemoveUnitFromList(unr)
        game.data.MapObj(map2).HexObj(x2, y2).AddUnitToList(unr)
        game.data.UnitObj(unr).X = x2
        game.data.UnitObj(unr).Y = y2
        game.data.UnitObj(unr).Map = map2

end2:

    End Function

    ''' <summary>
    ''' Puts unit Unr aboard carrier OnUnr: removes it from its hex, marks it off-map with X and Y
    ''' of -1, and records it as a passenger both in the carrier's list and in the unit's OnBoard
    ''' field. Its subformations lose entrenchment and EP, and lose AP unless rule 880 is positive
    ''' and the carrier stands on a port. unLoadUnit reverses the placement.
    ''' </summary>
    Public Function LoadUnit(ByVal Unr As Int32, ByVal OnUnr As Int32) As OrderResult
        Dim res As New OrderResult
        Dim sfnr As Int32
        Dim onport As Boolean
        Dim locnr As Int32

        ' Called while the unit still has its X, Y and Map, which are overwritten with -1 just
        ' below; skipped when Turn is -1.
        If game.data.Turn > -1 Then game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.data.UnitObj(Unr).X, game.data.UnitObj(Unr).Y, game.data.UnitObj(Unr).Map, -1, -1, -1, game.data.Turn, Unr, True, False, True, 0)
        game.data.MapObj(game.data.UnitObj(Unr).Map).HexObj(game.data.UnitObj(Unr).X, game.data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)
        game.data.UnitObj(Unr).X = -1
        game.data.UnitObj(Unr).Y = -1
        game.data.UnitObj(OnUnr).AddPassenger(Unr)
        game.data.UnitObj(Unr).OnBoard = OnUnr
        'Check if on port
        If game.data.MapObj(game.data.UnitObj(OnUnr).Map).HexObj(game.data.UnitObj(OnUnr).X, game.data.UnitObj(OnUnr).Y).Location > -1 Then
            locnr = game.data.MapObj(game.data.UnitObj(OnUnr).Map).HexObj(game.data.UnitObj(OnUnr).X, game.data.UnitObj(OnUnr).Y).Location
            If game.data.LocTypeObj(game.data.LocObj(locnr).Type).IsPort = True Then
                onport = True
            End If
        End If

        res.OK = True
        If game.data.UnitObj(Unr).SFCount > -1 Then
            For tempnr = 0 To game.data.UnitObj(Unr).SFCount
                sfnr = game.data.UnitObj(Unr).SFList(tempnr)
                ' AP survives only when rule 880 is at least 1 and the carrier is in port; with
                ' rule 880 at 0 AP is zeroed even in port.
                If game.data.RuleVar(880) < 1 Or onport = False Then
                    game.data.SFObj(sfnr).Ap = 0
                End If
                game.data.SFObj(sfnr).CurrentEntrench = 0
                game.data.SFObj(sfnr).initialEntrench = 0
                game.data.SFObj(sfnr).EP = 0
            Next
        End If

        ' Away from port, with rule 882 positive, the carrier's own subformations also drop to 0
        ' AP, ending the carrier's movement.
        If onport = False And game.data.RuleVar(882) > 0 Then
            If game.data.UnitObj(OnUnr).SFCount > -1 Then
                For tempnr = 0 To game.data.UnitObj(OnUnr).SFCount
                    sfnr = game.data.UnitObj(OnUnr).SFList(tempnr)
                    game.data.SFObj(sfnr).Ap = 0
                Next
            End If
        End If
        ' Rule variable 843 holds an event number; when positive that event is checked after every
        ' load, unload and paradrop.
        If game.data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Places passenger Unr from carrier OnUnr onto hex x, y, map. An empty hex owned by a regime
    ''' that is neither the unit's nor allied is taken, and any location on it is stripped; a
    ''' non-allied hex with units present sets occup, so the unit is placed without taking it and
    ''' the entrenchment, history, card and conquest steps are skipped.
    ''' </summary>
    Public Function unLoadUnit(ByVal Unr As Int32, ByVal OnUnr As Int32, ByVal x As Int32, ByVal y As Int32, ByVal map As Int32) As OrderResult
        Dim tempnr As Int32
        Dim res As New OrderResult
        Dim occup As Int32
        Dim sfnr As Int32

        game.EditObj.SFSelected = -1

        occup = 0
        If game.data.MapObj(map).HexObj(x, y).Regime <> game.data.UnitObj(Unr).Regime Then
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.data.UnitObj(Unr).Regime, game.data.MapObj(map).HexObj(x, y).Regime, False) = False Then
                ' UnitCounter below 0 means no unit stands on the hex; any unit present on a
                ' non-allied hex counts as occupied.
                If game.data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then

                    ' With rule 840 at 1 and an allied original owner, the hex goes back to that
                    ' owner; otherwise it goes to the unit regime's UberRegime when one is set,
                    ' else to the unit's own regime.
                    If game.data.RuleVar(840) = 1 And game.data.MapObj(map).HexObj(x, y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.data.UnitObj(Unr).Regime, game.data.MapObj(map).HexObj(x, y).OrigOwner, False) = True Then
                        ' LastReg is indexed by the outgoing owner, so this write must come before
                        ' Regime is replaced on the next line.
                        game.data.MapObj(map).HexObj(x, y).LastReg(game.data.MapObj(map).HexObj(x, y).Regime) = game.data.MapObj(map).HexObj(x, y).OrigOwner
                        game.data.MapObj(map).HexObj(x, y).Regime = game.data.MapObj(map).HexObj(x, y).OrigOwner
                    Else
                        If game.data.RegimeObj(game.data.UnitObj(Unr).Regime).UberRegime > -1 Then
                            'Check for uberregime lib
                            game.data.MapObj(map).HexObj(x, y).Regime = game.data.RegimeObj(game.data.UnitObj(Unr).Regime).UberRegime
                        Else
                            game.data.MapObj(map).HexObj(x, y).Regime = game.data.UnitObj(Unr).Regime
                        End If
                    End If

                    'Remove all HQ in location
                    If game.data.MapObj(map).HexObj(x, y).Location > -1 Then
                        ' Conquest strips the location: no HQ, structural points zeroed when rule
                        ' 898 is positive, and all four production slots set to -1 with zero
                        ' percent and zero remainder.
                        game.data.LocObj(game.data.MapObj(map).HexObj(x, y).Location).HQ = -1
                        If game.data.RuleVar(898) > 0 Then game.data.LocObj(game.data.MapObj(map).HexObj(x, y).Location).StructuralPts = 0
                        For tempnr = 0 To 3
                            game.data.LocObj(game.data.MapObj(map).HexObj(x, y).Location).Production(tempnr) = -1
                            game.data.LocObj(game.data.MapObj(map).HexObj(x, y).Location).ProdPercent(tempnr) = 0
                            game.data.LocObj(game.data.MapObj(map).HexObj(x, y).Location).ProdPointRemainder(tempnr) = 0
                        Next
                    End If
                Else
                    occup = 1
                End If
            End If
        End If

        ' Placement happens whether or not the hex was taken; occup only gates the later steps.
        game.data.MapObj(map).HexObj(x, y).AddUnitToList(Unr)
        game.data.UnitObj(OnUnr).RemovePassenger(Unr)
        game.data.UnitObj(Unr).X = x
        game.data.UnitObj(Unr).Y = y
        game.data.UnitObj(Unr).Map = map
        game.data.UnitObj(Unr).OnBoard = -1

        Dim hextext As String
        ' While Round is 0 the unit keeps its AP and EP; once Round is above 0 both drop to 0.
        For tempnr = 0 To game.data.UnitObj(Unr).SFCount
            If game.data.Round > 0 Then
                game.data.SFObj(game.data.UnitObj(Unr).SFList(tempnr)).Ap = 0
                game.data.SFObj(game.data.UnitObj(Unr).SFList(tempnr)).EP = 0
            End If
        Next

        ' Mirrors LoadUnit: away from port and with rule 882 positive the carrier also loses its
        ' AP, but only once Round is above 0.
        If game.HandyFunctionsObj.IsHexPort(game.data.UnitObj(OnUnr).X, game.data.UnitObj(OnUnr).Y, 0) = False Then
            If game.data.RuleVar(882) > 0 Then
                If game.data.UnitObj(OnUnr).SFCount > -1 Then
                    For tempnr = 0 To game.data.UnitObj(OnUnr).SFCount
                        sfnr = game.data.UnitObj(OnUnr).SFList(tempnr)
                        If game.data.Round > 0 Then
                            game.data.SFObj(sfnr).Ap = 0
                        End If
                    Next
                End If
            End If
        End If

        ' Only an uncontested landing advances StepNr, logs history, sets entrenchment and handles
        ' a conquest card.
        If occup = 0 Then

            game.data.StepNr += 1
            game.EditObj.HisDefBattleReport = Nothing
            hextext = game.data.UnitObj(Unr).Name & " disembarks..."
            For tempnr = 0 To game.data.UnitObj(Unr).SFCount
                sfnr = game.data.UnitObj(Unr).SFList(tempnr)

                ' Entrenchment starts at the terrain minimum for the subformation's unit group,
                ' and initialEntrench is copied so both begin equal.
                game.data.SFObj(sfnr).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.data.SFTypeObj(game.data.SFObj(sfnr).Type).UnitGroup)
                game.data.SFObj(sfnr).initialEntrench = game.data.SFObj(sfnr).CurrentEntrench
                'entrench
                For tempnr3 = 0 To game.data.SFTypeObj(game.data.SFObj(sfnr).Type).EntrenchTypeCount
                    ' The loop runs to EntrenchTypeCount inclusive, but this test skips the final
                    ' index, so EntrenchType(0) to EntrenchType(count - 1) are checked. Matching
                    ' terrain raises entrenchment to 5 unless it is already 5 or more; a minimum
                    ' of 2 on matching terrain becomes 5, a minimum of 7 stays 7.
                    If tempnr3 < game.data.SFTypeObj(game.data.SFObj(sfnr).Type).EntrenchTypeCount Then
                        If 5 > game.data.SFObj(sfnr).CurrentEntrench Then
                            If game.HandyFunctionsObj.IsTerrainTypeOnLoc(x, y, map, game.data.SFTypeObj(game.data.SFObj(sfnr).Type).EntrenchType(tempnr3)) = True Then
                                game.data.SFObj(sfnr).CurrentEntrench = 5
                                game.data.SFObj(sfnr).initialEntrench = 5
                            End If


                        End If
                    End If
                Next
            Next

            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, hextext, -1, -1, False, "", "", -1)

            ' The hex is stored in AreaX, AreaY and AreaMap first; an AI regime then plays the
            ' card at once, while for a human the card number is left in DoCardSlot.
            If game.data.MapObj(map).HexObj(x, y).CardUponConquest > -1 Then
                game.EditObj.AreaX = x
                game.EditObj.AreaY = y
                game.EditObj.AreaMap = map
                If game.data.RegimeObj(game.data.Turn).AI = True Then
                    PlayCard(game.data.MapObj(map).HexObj(x, y).CardUponConquest)
                Else
                    game.EditObj.DoCardSlot = game.data.MapObj(map).HexObj(x, y).CardUponConquest

                End If
            End If

        End If

        'Reconner
        game.HandyFunctionsObj.SetOnlyReconAround(x, y, map, game.data.UnitObj(Unr).Regime, Unr)
        'Set ZOC
        game.HandyFunctionsObj.SetOnlyZOCAround(x, y, map, game.data.UnitObj(Unr).Regime, Unr)

        'Do Conquest
        If game.data.Turn > -1 And occup = 0 Then
            ' Every hex of every map, bounds inclusive, goes through DoZOCConquest for the moving
            ' regime; this runs after recon and ZOC were set around the landing hex.
            For i = 0 To game.data.MapCounter
                For i2 = 0 To game.data.MapObj(i).MapWidth
                    For i3 = 0 To game.data.MapObj(i).MapHeight
                        game.HandyFunctionsObj.DoZOCConquest(i2, i3, i, game.data.Turn, -1, -1, -1)
                    Next
                Next
            Next
        End If
        If game.data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If
        res.OK = True
        Return res
    End Function

    ''' <summary>
    ''' Drops Unr from carrier OnUnr onto x, y, map. A move prediction for the carrier fills
    ''' TempValue with costs; if the target hex holds 9999 the order fails with "Not enough AP"
    ''' before any state changes. Otherwise the carrier's subformations whose type Theater is 2 pay
    ''' the cost, and the dropped unit is moved, stripped of AP, EP and entrenchment, logged at both
    ''' hexes and given fresh recon and ZOC.
    ''' </summary>
    Public Function paradropUnit(ByVal Unr As Int32, ByVal OnUnr As Int32, ByVal x As Int32, ByVal y As Int32, ByVal map As Int32) As OrderResult
        Dim res As New OrderResult
        Dim ok As Boolean = False

        Dim loc As Int32
        Dim hextext As String
        ' The two predictions differ in one flag, set when the target hex belongs to the moving
        ' regime and holds a location that is an airfield by its type or by its own isAirfield
        ' field.
        If game.data.MapObj(map).HexObj(x, y).Regime = game.data.Turn And game.data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location > -1 Then
            loc = game.data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location
            If game.data.LocTypeObj(game.data.LocObj(loc).Type).IsAirfield = True Then ok = True
            If game.data.LocObj(loc).isAirfield = True Then ok = True
        End If
        If ok = True Then
            game.HandyFunctionsObj.MakeMovePrediction(OnUnr, game.data.UnitObj(OnUnr).X, game.data.UnitObj(OnUnr).Y, game.data.UnitObj(OnUnr).Map, False, False, True, True, False, 0, False, True, False, False, False, False, False, -1, False, False, Nothing)


        Else
            game.HandyFunctionsObj.MakeMovePrediction(OnUnr, game.data.UnitObj(OnUnr).X, game.data.UnitObj(OnUnr).Y, game.data.UnitObj(OnUnr).Map, False, False, True, True, False, 0, False, False, False, False, False, False, False, -1, False, False, Nothing)
        End If

        ' A value of 9999 is treated as insufficient AP and returns before the carrier pays or the
        ' unit moves.
        If game.EditObj.TempValue(map).Value(x, y) = 9999 Then
            res.OK = False
            res.ErrorString = "Not enough AP"
            Return res
        End If


        If game.data.UnitObj(OnUnr).SFCount > -1 Then
            For tempnr = 0 To game.data.UnitObj(OnUnr).SFCount
                ' loc is reused here as a subformation index.
                loc = game.data.UnitObj(OnUnr).SFList(tempnr)
                If game.data.SFTypeObj(game.data.SFObj(loc).Type).Theater = 2 Then
                    ' Only Theater 2 subformations pay; a cost of 40 takes an AP of 100 down to
                    ' 60.
                    game.data.SFObj(loc).Ap -= game.EditObj.TempValue(map).Value(x, y)
                End If
            Next
        End If

        game.data.StepNr += 1
        game.EditObj.HisDefBattleReport = Nothing
        game.data.MapObj(map).HexObj(x, y).AddUnitToList(Unr)
        ' The old hex is read from the unit's fields, so X, Y and Map must not change until this
        ' removal and the departure history entry are done.
        game.data.MapObj(game.data.UnitObj(Unr).Map).HexObj(game.data.UnitObj(Unr).X, game.data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)
        game.HandyFunctionsObj.HistoryAddHex(game.data.UnitObj(Unr).X, game.data.UnitObj(Unr).Y, game.data.UnitObj(Unr).Map, game.data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, "", -1, -1, False, "", "", -1)
        game.data.UnitObj(Unr).X = x
        game.data.UnitObj(Unr).Y = y
        game.data.UnitObj(Unr).Map = map

        For tempnr = 0 To game.data.UnitObj(Unr).SFCount
            game.data.SFObj(game.data.UnitObj(Unr).SFList(tempnr)).Ap = 0
            game.data.SFObj(game.data.UnitObj(Unr).SFList(tempnr)).EP = 0
            game.data.SFObj(game.data.UnitObj(Unr).SFList(tempnr)).CurrentEntrench = 0
            game.data.SFObj(game.data.UnitObj(Unr).SFList(tempnr)).initialEntrench = 0
        Next
        hextext = game.data.UnitObj(Unr).Name & " paradrops without opposition...."

        game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, hextext, -1, -1, False, "", "", -1)
        ' Recon and ZOC are set around the landing hex; unlike unLoadUnit, no conquest pass over
        ' the maps runs.
        game.HandyFunctionsObj.SetHexReconAndZOCAround(x, y, map, game.data.UnitObj(Unr).Regime)
        If game.data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If
        res.OK = True
        Return res
    End Function

    ''' <summary>
    ''' Makes Hqnr the HQ of Unr, or detaches it with -1, charging points, lowering a rule-907
    ''' variable on the new HQ, adjusting readiness and staff XP, and clearing hand cards up the new
    ''' HQ's chain. recurse marks calls made for sibling subunits of the same historical unit, and
    ''' recurse2 marks calls for units from the defensive-lines helper list; either one suppresses
    ''' the prompts, and recurse2 also stops the helper list from expanding again. Each recursive
    ''' call makes its own full set of changes on its unit.
    ''' </summary>
    Public Function SetUnitHq(ByVal Unr As Int32, ByVal Hqnr As Int32, Optional recurse As Boolean = False, Optional recurse2 As Boolean = False) As OrderResult
        Dim changeval As Int32
        Dim changeofallsubunits As Int32
        Dim totcounter As Int32
        Dim res As New OrderResult
        Dim hismovecost As Int32, hismovecost2 As Int32
        Dim sfnr2 As Int32
        Dim sfnr As Int32
        Dim percentage As Int32
        Dim percentage2 As Int32
        Dim hisnr As Int32
        Dim changecounter As Int32
        Dim staffpts As Int32
        Dim powerpts As Int32
        Dim powerptswithunit As Int32
        Dim difpts As Int32
        Dim hqfactor As Single
        Dim tempnr2 As Int32

        ' A unit cannot be its own HQ; the call returns before any change.
        If Unr = Hqnr Then Return res
        changeval = 1

        ' Costs apply only when Round is above 0 and rule 814 is not 1; otherwise both stay 0 and
        ' nothing is charged.
        If game.data.Round > 0 And game.data.RuleVar(814) <> 1 Then
            hismovecost = game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, True)
            hismovecost2 = game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, False)
        End If

        ' The percentages are computed here, before the recursive calls below reassign any
        ' subunit.
        If game.data.Round > 0 And game.data.RuleVar(907) > 0 Then
            'change score
            percentage = game.HandyFunctionsObj.AddUnitToHQIsHowMuchPercentage(Hqnr, Unr, True)
            percentage2 = game.HandyFunctionsObj.AddUnitToHQIsHowMuchPercentage(Hqnr, Unr, False)

        End If


        ' Only the outermost call may ask about sibling subunits; totcounter counts filled
        ' SubParts slots among the ten.
        If recurse = False And recurse2 = False Then
            totcounter = 0
            If game.data.Turn > -1 Then
                If game.data.RegimeObj(game.data.Turn).AI = False Then
                    If game.data.UnitObj(Unr).Historical > -1 Then
                        For i = 0 To 9
                            If game.data.HistoricalUnitObj(game.data.UnitObj(Unr).Historical).SubParts(i) > -1 Then totcounter += 1
                        Next
                        ' A human regime is asked only if its ResPts cover the all-subunits cost,
                        ' the historical unit has more than one subpart and tutorial mode is off.
                        If game.data.RegimeObj(game.data.Turn).ResPts >= game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, True) Then
                            If totcounter > 1 And game.EditObj.TutMode = False Then
                                If MsgBox("Set for all subunits of unit?", 4, "Shadow Empire : Planetary Conquest") = MsgBoxResult.Yes Then
                                    changeofallsubunits = 1
                                End If
                            End If
                        End If
                        If changeofallsubunits = 1 Then
                            ' Every unit sharing Unr's historical record, Unr included, is
                            ' reassigned with recurse True, so those calls pay nothing;
                            ' changecounter counts them for the score reduction below.
                            For tempnr = 0 To game.data.UnitCounter
                                If game.data.UnitObj(tempnr).Historical = game.data.UnitObj(Unr).Historical Then
                                    changecounter += 1
                                    SetUnitHq(tempnr, Hqnr, True, False)

                                End If
                            Next
                        End If
                    End If
                End If
            Else
                ' With Turn at -1 this branch runs only when Round is 0, and no ResPts check
                ' applies.
                If game.data.Round = 0 Then
                    If game.data.UnitObj(Unr).Historical > -1 Then
                        For i = 0 To 9
                            If game.data.HistoricalUnitObj(game.data.UnitObj(Unr).Historical).SubParts(i) > -1 Then totcounter += 1
                        Next
                        If totcounter > 1 And game.EditObj.TutMode = False Then
                            If MsgBox("Set for all subunits of unit?", 4, "Shadow Empire : Planetary Conquest") = MsgBoxResult.Yes Then
                                changeofallsubunits = 1
                            End If
                        Else
                            ' A unit with one subpart or fewer, or tutorial mode, skips the prompt
                            ' and is treated as a yes.
                            changeofallsubunits = 1
                        End If
                        If changeofallsubunits = 1 Then
                            For tempnr = 0 To game.data.UnitCounter
                                If game.data.UnitObj(tempnr).Historical = game.data.UnitObj(Unr).Historical Then
                                    changecounter += 1
                                    SetUnitHq(tempnr, Hqnr, True, False)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If

        'remove hqs
        '1. Move down the list
        Dim movedownunr As Int32 = Hqnr
        Dim hisobj As HistoricalUnitClass
        ' Unless rule 897 is set, every historical unit from the new HQ up through its HQ chain
        ' loses its hand; the walk stops at an HQ of -1 or at a unit without a historical record.
        If game.data.RuleVar(897) = 0 Then


            While movedownunr > -1
                If game.data.UnitObj(movedownunr).Historical > -1 Then
                    hisobj = game.data.HistoricalUnitObj(game.data.UnitObj(movedownunr).Historical)
                    hisobj.HandCardCounter = -1
                    ReDim hisobj.HandCard(0)
                    movedownunr = game.data.UnitObj(movedownunr).HQ
                Else
                    movedownunr = -1
                End If
            End While
        End If


        If game.data.Turn > -1 Then
            ' AI regimes pay nothing when rule 914 is 1. A group switch charges the all-subunits
            ' cost once in the outer call; a single switch charges the single cost unless the call
            ' has recurse set.
            If Not (game.data.RegimeObj(game.data.Turn).AI And game.data.RuleVar(914) = 1) Then
                If game.data.Round > 0 And game.data.RuleVar(814) <> 1 Then
                    If changeofallsubunits = 1 Then
                        game.data.RegimeObj(game.data.Turn).ResPts -= hismovecost
                    Else
                        If recurse = False Then
                            game.data.RegimeObj(game.data.Turn).ResPts -= hismovecost2
                        End If
                    End If
                End If
            End If
        End If
        If game.data.Round > 0 And game.data.RuleVar(907) > 0 Then
            If Hqnr > -1 Then
                hisnr = game.data.UnitObj(Hqnr).Historical
                If hisnr > -1 Then
                    For tempnr = 0 To game.data.HistoricalUnitObj(hisnr).HisVarCount
                        If game.data.HistoricalUnitObj(hisnr).HisVarType(tempnr) = game.data.RuleVar(907) Then
                            If changeofallsubunits = 1 Then
                                ' The value drops by the larger of the unit count and the
                                ' truncated percentage of the current value: value 50, percentage
                                ' 10 and 3 units gives Int(5) = 5, so 50 becomes 45. A single
                                ' switch removes at least 1, and results below 0 are clamped to 0.
                                game.data.HistoricalUnitObj(hisnr).HisVarValue(tempnr) -= Math.Max(changecounter, Int(percentage / 100 * game.data.HistoricalUnitObj(hisnr).HisVarValue(tempnr)))
                            Else
                                If recurse = False Then
                                    game.data.HistoricalUnitObj(hisnr).HisVarValue(tempnr) -= Math.Max(1, Int(percentage2 / 100 * game.data.HistoricalUnitObj(hisnr).HisVarValue(tempnr)))
                                End If
                            End If
                            If game.data.HistoricalUnitObj(hisnr).HisVarValue(tempnr) < 0 Then game.data.HistoricalUnitObj(hisnr).HisVarValue(tempnr) = 0
                        End If
                    Next
                End If
            End If
        End If

        'set supply factors
        'first uncut off factors


        If changeval = 1 And game.data.RuleVar(814) <> 1 Then
            ' A non-HQ unit moving from one HQ to a different one has each subformation's Rdn
            ' multiplied by rule 48, but only for types whose Theater is below 1; a unit with no
            ' current HQ is not affected.
            If game.data.UnitObj(Unr).IsHQ = False Then
                If Hqnr > -1 Then
                    If game.data.UnitObj(Unr).SFCount > -1 Then
                        If game.data.UnitObj(Unr).HQ <> -1 Then
                            If game.data.UnitObj(Unr).HQ <> Hqnr Then
                                For tempnr = 0 To game.data.UnitObj(Unr).SFCount
                                    sfnr = game.data.UnitObj(Unr).SFList(tempnr)
                                    If game.data.SFTypeObj(game.data.SFObj(sfnr).Type).Theater < 1 Then
                                        game.data.SFObj(sfnr).Rdn *= game.data.RuleVar(48)
                                    End If
                                Next
                            End If

                        End If
                    End If
                    'Add staff liason factors
                    If game.data.Turn > -1 Then
                        If game.data.RegimeObj(game.data.Turn).AI = False Then
                            If game.data.RegimeObj(game.data.Turn).AI = False Then
                                ' difpts is the unit's power points, cut by however far the group
                                ' total with the unit exceeds staff points. Staff 100, group 90,
                                ' unit 30: 120 - 90 = 30, minus 20 over capacity gives 10, so
                                ' hqfactor = 10 / 100 × rule 36, never above rule 36.
                                staffpts = game.HandyFunctionsObj.GetStaffPoints(Hqnr)
                                powerpts = game.HandyFunctionsObj.GetGroupPowerPoints(Hqnr)
                                powerptswithunit = powerpts + game.HandyFunctionsObj.GetPowerPtsAbsolute(Unr, True, False)
                                difpts = powerptswithunit - powerpts
                                If powerptswithunit > staffpts Then
                                    difpts -= (powerptswithunit - staffpts)
                                End If
                                If difpts > 0 And staffpts > 0 Then
                                    hqfactor = difpts / staffpts * game.data.RuleVar(36)
                                    If game.data.RuleVar(36) < hqfactor Then hqfactor = game.data.RuleVar(36)
                                Else
                                    hqfactor = 0
                                End If

                                Dim movefix2 As Single
                                Dim movefix As Int32
                                ' Only HQ subformations whose type has staff points lose XP.
                                For tempnr = 0 To game.data.UnitObj(Hqnr).SFCount
                                    sfnr2 = game.data.UnitObj(Hqnr).SFList(tempnr)
                                    If game.data.SFTypeObj(game.data.SFObj(sfnr2).Type).StaffPts > 0 Then
                                        movefix = game.data.SFObj(sfnr2).Xp
                                        movefix2 = movefix
                                        ' Each staff subformation keeps XP * (1 - hqfactor),
                                        ' rounded by chance. XP 47 with factor 0.1 gives 42.3, so
                                        ' the ceiling is 43, and it drops to 42 when the random
                                        ' draw between 0 and 1 exceeds the fraction 0.3. Whole
                                        ' results such as 45.0 are kept as they are.
                                        movefix = Math.Ceiling(movefix * (1 - hqfactor))
                                        movefix2 = (movefix2 * (1 - hqfactor)) Mod 1
                                        If movefix2 > 0 Then
                                            If DrawMod.RandyNumber.NextDouble() > movefix2 Then
                                                movefix -= 1
                                            End If
                                        End If

                                        ' A result below zero, possible when hqfactor exceeds 1,
                                        ' is clamped to 0.
                                        If movefix < 0 Then movefix = 0
                                        game.data.SFObj(sfnr2).Xp = movefix
                                    End If
                                Next
                            End If
                        End If
                    End If
                Else ' Hqnr = -1
                    ' Detaching a non-HQ unit that had an HQ applies the same readiness penalty,
                    ' with no staff XP change.
                    If game.data.UnitObj(Unr).SFCount > -1 Then
                        If game.data.UnitObj(Unr).HQ <> -1 Then
                            If game.data.UnitObj(Unr).HQ <> Hqnr Then
                                For tempnr = 0 To game.data.UnitObj(Unr).SFCount
                                    sfnr = game.data.UnitObj(Unr).SFList(tempnr)
                                    If game.data.SFTypeObj(game.data.SFObj(sfnr).Type).Theater < 1 Then
                                        game.data.SFObj(sfnr).Rdn *= game.data.RuleVar(48)
                                    End If
                                Next
                            End If

                        End If
                    End If
                End If
            End If


        End If
        ' The new HQ is written only after the penalty checks, which compare against the old HQ
        ' value.
        game.data.UnitObj(Unr).HQ = Hqnr
        game.data.UnitObj(Unr).DidHQ = True
        ' With rule 711 positive, each unit from the helper's list other than Unr is reassigned
        ' with recurse2 True, so those calls neither prompt nor expand the list again, while
        ' recurse is passed on unchanged.
        If game.data.RuleVar(711) > 0 And recurse2 = False Then

            Dim list As SimpleList = game.HandyFunctionsObj.DefensiveLinesHelperGetBaseInfo(Unr, totcounter, tempnr2)
            For tempnr = 0 To list.Counter
                If list.Id(tempnr) <> Unr Then
                    changecounter += 1
                    SetUnitHq(list.Id(tempnr), Hqnr, recurse, True)
                End If
            Next
        End If

        res.OK = True
        Return res

    End Function

    ''' <summary>
    ''' Only the location's HQ field changes and no cost is charged; unLoadUnit sets the same field
    ''' to -1 when a location is conquered.
    ''' </summary>
    Public Function SetProdHq(ByVal locnr As Int32, ByVal Hqnr As Int32) As OrderResult
        Dim res As New OrderResult

        game.data.LocObj(locnr).HQ = Hqnr


        res.OK = True
        Return res
    End Function

End Class
