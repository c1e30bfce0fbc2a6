' Changes the diplomatic relation between two regimes, and builds or repairs locations at the cost
' of a unit's subunits. DeclareWar, MakePeace and MakeAlliance follow one pattern: a call with
' Recurse False first applies the same change to the regimes whose UberRegime is either party,
' then sets RegimeRel in both directions (0 war, 1 peace, 2 alliance) and clears pending
' RegimeOffer entries on both sides. DeclareWar also sweeps every hex, starting battles or moving
' hex ownership where the war leaves hostile units together, then runs DoZOCConquest everywhere.
' Build and RepairLocation change location records, charge AP and EP, and end by calling
' LocationProductionPrognosis. SetInitialPeek fills a regime's remembered view of every hex.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass
	
    ''' <summary>
    ''' Returns OK False with "Already at war" if the pair is already at war. On success ErrorString
    ''' holds the number of battles fought as text, e.g. two battles give "2", or "" when none were
    ''' fought. Recursive calls pass Recurse True, so the cascade to subordinate regimes goes one
    ''' level deep.
    ''' </summary>
    Public Function DeclareWar(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal Recurse As Boolean = False, Optional ByVal conciousChoice As Boolean = False) As OrderResult
        Dim r As OrderResult = New OrderResult
        Dim defPos As Coordinate
        Dim k As Integer
        Dim x As Integer
        Dim y As Integer
        Dim u As Integer
        Dim j As Integer
        Dim aggr As Integer
        Dim defRegime As Integer
        Dim a As Integer
        Dim TempNumber As Integer
        Dim uf As Integer
        Dim c As Integer
        Dim u1 As Integer
        Dim wasAllied As Boolean

        ' Only the top-level call pays the rule variable 818 cost, which is taken from the
        ' declaring regime's ResPts and floored at 0. The cascade runs before the "Already at war"
        ' check, so subordinates can still be dragged into war when the top-level pair is already
        ' fighting.
        If Recurse = False Then
            If game.Data.RuleVar(818) > 0 Then
                game.Data.RegimeObj(regnr).ResPts -= game.Data.RuleVar(818)
                If game.Data.RegimeObj(regnr).ResPts < 0 Then
                    game.Data.RegimeObj(regnr).ResPts = 0
                End If
            End If
            ' Each regime under regnr that is not yet at war with onregnr declares war on onregnr
            ' and then on every regime under onregnr. The inner loop only runs for subordinates
            ' that were not already at war with onregnr.
            For c = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(c).UberRegime = regnr Then
                    If game.Data.RegimeObj(c).RegimeRel(onregnr) <> 0 Then
                        DeclareWar(c, onregnr, HideMessage, True, False)
                        For uf = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(uf).UberRegime = onregnr Then
                                If game.Data.RegimeObj(c).RegimeRel(uf) <> 0 Then
                                    DeclareWar(c, uf, HideMessage, True, False)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            ' regnr itself also declares war on every regime under onregnr that it is not already
            ' at war with.
            For c = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(c).UberRegime = onregnr Then
                    If game.Data.RegimeObj(regnr).RegimeRel(c) <> 0 Then
                        DeclareWar(regnr, c, HideMessage, True, False)
                    End If
                End If
            Next
        End If


        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0 Then
            r.ErrorString = "Already at war"
            r.OK = False
            DeclareWar = r
            Exit Function
        End If
        ' Read before the relation is overwritten, so the message can tell a broken alliance from
        ' a broken peace.
        wasAllied = (game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2)
        ' Relations and offers are written in both directions to keep the pair symmetric.
        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 0
        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0

        If HideMessage = False Then
            If wasAllied Then
                game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " backstabs its ally " & game.Data.RegimeObj(onregnr).Name & " and declares war.", -1, 1, "")
            Else
                game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " declares war on " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
            End If
        End If

        ' Sweeps every hex of every map and settles the hexes where the new war leaves hostile
        ' units together, either by a battle or by a change of owner.
        For k = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(k).MapWidth
                For y = 0 To game.Data.MapObj(k).MapHeight
                    ' Hexes regnr does not own are candidates for regnr's units to attack or take.
                    ' The Else branch handles regnr's own hexes, where units of regimes at war
                    ' with regnr act instead.
                    If game.Data.MapObj(k).HexObj(x, y).Regime <> regnr Then
                        aggr = 0
                        ' A hex is open to regnr when it has no owner (Regime -1 or lower) or its
                        ' owner is at war with regnr.
                        If game.Data.MapObj(k).HexObj(x, y).Regime <= -1 Then
                            aggr = 1
                        Else
                            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(k).HexObj(x, y).Regime) = 0 Then
                                aggr = 1
                            End If
                        End If
                        If aggr = 1 Then
                            ' Despite its name, defRegime ends up holding the index of the last
                            ' unit in the hex whose regime is at war with regnr, or -1 if there is
                            ' none. Its regime is used below to pick the attackers.
                            defRegime = -1
                            For u = 0 To game.Data.MapObj(k).HexObj(x, y).UnitCounter
                                j = game.Data.MapObj(k).HexObj(x, y).UnitList(u)
                                If regnr <> game.Data.UnitObj(j).Regime Then
                                    If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(j).Regime) = 0 Then
                                        defRegime = j
                                    End If
                                End If
                            Next u
                            ' Only the first unit of regnr found in the hex decides the outcome;
                            ' both branches leave the loop with Exit For.
                            For u = 0 To game.Data.MapObj(k).HexObj(x, y).UnitCounter
                                j = game.Data.MapObj(k).HexObj(x, y).UnitList(u)
                                If game.Data.UnitObj(j).Regime = regnr Then
                                    ' A battle is fought only if regnr sees enemy units here and a
                                    ' hostile unit was found above. Otherwise the hex simply
                                    ' changes hands.
                                    If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, k, regnr, True, False, False) And defRegime > -1 Then
                                        game.TempCombat = New CombatClass(game, False)
                                        defPos = New Coordinate
                                        defPos.x = x
                                        defPos.y = y
                                        defPos.map = k
                                        ' The attacker list holds every unit of regnr in the hex
                                        ' whose regime is at war with the defender unit's regime.
                                        game.EditObj.TempUnitList = New UnitList
                                        For a = 0 To game.Data.MapObj(k).HexObj(x, y).UnitCounter
                                            u1 = game.Data.MapObj(k).HexObj(x, y).UnitList(a)
                                            If regnr = game.Data.UnitObj(u1).Regime Then
                                                If game.Data.RegimeObj(game.Data.UnitObj(u1).Regime).RegimeRel(game.Data.UnitObj(defRegime).Regime) = 0 Then
                                                    game.EditObj.TempUnitList.add(u1, -1, -1, -1)
                                                End If
                                            End If
                                        Next a
                                        game.TempCombat.Init(defPos, 1, game.EditObj.TempUnitList, 31, False, False, False)
                                        game.TempCombat.DoBattle()
                                        game.TempCombat.EndBattle()
                                        ' TempNumber counts the battles fought so the caller gets
                                        ' the total in ErrorString.
                                        TempNumber += 1
                                        Exit For
                                    Else
                                        ' Sea hexes never change owner, but a history entry is
                                        ' still written for them.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(k).HexObj(x, y).LandscapeType).IsSea = False Then
                                            game.Data.MapObj(k).HexObj(x, y).Regime = regnr
                                        End If
                                        ' StepNr is increased and HisDefBattleReport cleared
                                        ' before each HistoryAddHex call.
                                        game.Data.StepNr += 1
                                        game.EditObj.HisDefBattleReport = Nothing
                                        game.HandyFunctionsObj.HistoryAddHex(x, y, k, -1, -1, -1, -1, Nothing, -1, "Hex occupied after declaration of war", -1, -1, False, "", "", -1)
                                    End If
                                    Exit For
                                End If
                            Next u
                        End If
                    Else
                        ' Inside regnr's own hex, the first unit of a regime at war with regnr
                        ' decides the outcome: a battle if that regime sees enemy units here,
                        ' otherwise the hex passes to that unit's regime.
                        For u = 0 To game.Data.MapObj(k).HexObj(x, y).UnitCounter
                            j = game.Data.MapObj(k).HexObj(x, y).UnitList(u)
                            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(j).Regime) = 0 Then
                                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, k, game.Data.UnitObj(j).Regime, True, False, False) Then
                                    game.TempCombat = New CombatClass(game, False)
                                    defPos = New Coordinate
                                    defPos.x = x
                                    defPos.y = y
                                    defPos.map = k
                                    ' Here the attackers are every unit not of regnr whose regime
                                    ' is at war with regnr, so units of several hostile regimes
                                    ' can attack together.
                                    game.EditObj.TempUnitList = New UnitList
                                    For a = 0 To game.Data.MapObj(k).HexObj(x, y).UnitCounter
                                        u1 = game.Data.MapObj(k).HexObj(x, y).UnitList(a)
                                        If regnr <> game.Data.UnitObj(u1).Regime Then
                                            If game.Data.RegimeObj(game.Data.UnitObj(u1).Regime).RegimeRel(regnr) = 0 Then
                                                game.EditObj.TempUnitList.add(u1, -1, -1, -1)
                                            End If
                                        End If
                                    Next a
                                    game.TempCombat.Init(defPos, 1, game.EditObj.TempUnitList, 31, False, False, False)
                                    game.TempCombat.DoBattle()
                                    game.TempCombat.EndBattle()
                                    TempNumber += 1
                                    Exit For
                                Else
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(k).HexObj(x, y).LandscapeType).IsSea = False Then
                                        game.Data.MapObj(k).HexObj(x, y).Regime = game.Data.UnitObj(j).Regime
                                    End If
                                    game.Data.StepNr += 1
                                    game.EditObj.HisDefBattleReport = Nothing
                                    game.HandyFunctionsObj.HistoryAddHex(x, y, k, -1, -1, -1, -1, Nothing, -1, "Hex occupied after declaration of war", -1, -1, False, "", "", -1)
                                End If
                                Exit For
                            End If
                        Next u
                    End If
                Next y
            Next x
        Next k


        ' After every hex has been settled, DoZOCConquest is run for every hex and every regime.
        For k = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(k).MapWidth
                For y = 0 To game.Data.MapObj(k).MapHeight
                    For regnr = 0 To game.Data.RegimeCounter
                        game.HandyFunctionsObj.DoZOCConquest(x, y, k, regnr, -1, -1, -1)
                    Next regnr
                Next y
            Next x
        Next k


        If TempNumber > 0 Then
            r.ErrorString = Trim(Str(TempNumber))
        Else
            r.ErrorString = ""
        End If
        r.OK = True
        DeclareWar = r
    End Function

	''' <summary>
	''' Returns OK False with "Already at peace" when the relation is already 1. It uses the same
	''' one-level cascade as DeclareWar: subordinates of regnr make peace with onregnr and with
	''' onregnr's subordinates, then regnr makes peace with onregnr's subordinates.
	''' </summary>
	Public Function MakePeace(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal Recurse As Boolean = False) As OrderResult
        Dim r As OrderResult = New OrderResult

        Dim PeaceCounter As Integer, c As Integer, uf As Integer

		' Subordinates are matched through UberRegime. Recursive calls pass True, so the cascade
		' does not go further down.
		If Recurse = False Then
            For PeaceCounter = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(PeaceCounter).UberRegime = regnr Then
                    If game.Data.RegimeObj(PeaceCounter).RegimeRel(onregnr) <> 1 Then
                        MakePeace(PeaceCounter, onregnr, HideMessage, True)
                        For uf = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(uf).UberRegime = onregnr Then
                                If game.Data.RegimeObj(PeaceCounter).RegimeRel(uf) <> 1 Then
                                    MakePeace(PeaceCounter, uf, HideMessage, True)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            For c = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(c).UberRegime = onregnr Then
                    If game.Data.RegimeObj(regnr).RegimeRel(c) <> 1 Then
                        MakePeace(regnr, c, HideMessage, True)
                    End If
                End If
            Next
		End If
		
		If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 1 Then
            r.ErrorString = "Already at peace"
            r.OK = False
            MakePeace = r
            Exit Function
        End If

        ' The message is posted before the relation changes; both happen only when the pair was
        ' not already at peace.
        If HideMessage = False Then
            game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " makes peace with " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
        End If

        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 1
        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 1
        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0


        r.OK = True
        MakePeace = r
    End Function
	
	''' <summary>
	''' Works like MakePeace with relation value 2 and the error "Already Allied". Subordinates of
	''' both sides are allied first, one level deep, then the two regimes themselves.
	''' </summary>
	Public Function MakeAlliance(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal recurse As Boolean = False) As OrderResult
        Dim uf As Integer, c As Integer, AlliCounter As Integer
        Dim r As OrderResult = New OrderResult

        ' The cascade runs before the "Already Allied" check, so subordinates may be allied even
        ' when the top-level call returns OK False.
        If recurse = False Then
            For AlliCounter = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(AlliCounter).UberRegime = regnr Then
                    If game.Data.RegimeObj(AlliCounter).RegimeRel(onregnr) <> 2 Then
                        MakeAlliance(AlliCounter, onregnr, HideMessage, True)
                        For uf = 0 To game.Data.RegimeCounter
                            If game.Data.RegimeObj(uf).UberRegime = onregnr Then
                                If game.Data.RegimeObj(AlliCounter).RegimeRel(uf) <> 2 Then
                                    MakeAlliance(AlliCounter, uf, HideMessage, True)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            For c = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(c).UberRegime = onregnr Then
                    If game.Data.RegimeObj(regnr).RegimeRel(c) <> 2 Then
                        MakeAlliance(regnr, c, HideMessage, True)
                    End If
                End If
            Next
        End If

        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2 Then
            r.ErrorString = "Already Allied"
            r.OK = False
            MakeAlliance = r
            Exit Function
        End If

        If HideMessage = False Then
            game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " makes alliance with " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
        End If

        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2
        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 2
        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0


        r.OK = True
        MakeAlliance = r

    End Function
	
	''' <summary>
	''' With unr -1 the cost falls on the regime whose turn it is, and regnr is replaced by
	''' Data.Turn even if the caller passed one. The new location always becomes the last entry,
	''' index LocCounter. Costs are charged only when the regime is not AI.
	''' </summary>
	Public Function Build(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal loctype As Integer, Optional ByVal regnr As Integer = -1) As OrderResult
		Dim HQcounter As Integer, u As Integer
		Dim r As OrderResult = New OrderResult
        Dim oldPeople As Integer
		Dim loc As Integer, v As Integer
		Dim newtempnumber As Integer
        Dim Totalap As Integer
        Dim EPFactor As Single
        Dim c As Integer
        Dim EPCost As Integer, cost As Integer
        Dim a As Integer
        Dim rv As Integer
        Dim Start As Integer
		
		
		r.OK = True

        If unr > -1 Then
            If regnr = -1 Then regnr = game.Data.UnitObj(unr).Regime
        Else
            regnr = game.Data.Turn
        End If
		
		' HQcounter is the starting point of the HQ chain that pays supply: the unit itself when
		' it is an HQ, otherwise its HQ.
		HQcounter = -1
		If unr > -1 Then
			If game.Data.UnitObj(unr).IsHQ = True Then
				HQcounter = unr
			Else
				HQcounter = game.Data.UnitObj(unr).HQ
			End If
		End If
		
		' Any existing location in the hex is removed first, and its People value is kept so it
		' can be put back after the defaults below are applied.
		loc = game.Data.MapObj(map).HexObj(x, y).Location
        oldPeople = -1
		If loc > -1 Then
            oldPeople = game.Data.LocObj(loc).People
            game.Data.RemoveLoc(loc)
		End If
		loc = 0
        ' AddLoc appends the new location, so its index is LocCounter and the hex is pointed at
        ' it.
        game.Data.AddLoc(x, y, map)
		v = game.Data.LocCounter
        game.Data.MapObj(map).HexObj(x, y).Location = v
        If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
            game.Data.MapObj(map).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
            game.Data.MapObj(map).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
        End If
		game.Data.LocObj(v).Type = loctype
        game.Data.LocObj(v).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
        ' When rule variable 819 is above 0, new locations start with 0 structural points instead
        ' of the type's full value.
        If game.Data.RuleVar(819) > 0 Then
            game.Data.LocObj(v).StructuralPts = 0
        End If
        If unr > -1 Then
            game.Data.LocObj(v).People = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People
        Else
            game.Data.LocObj(v).People = game.Data.RegimeObj(regnr).People
        End If

        game.Data.LocObj(v).HQ = HQcounter
        ' The location keeps no HQ link when its type has NoHQ set or when the building regime is
        ' AI.
        If game.Data.LocTypeObj(loctype).NoHQ = True Then
            game.Data.LocObj(v).HQ = -1
        End If
        If game.Data.RegimeObj(regnr).AI = True Then
            game.Data.LocObj(v).HQ = -1
        End If


        If game.Data.RegimeObj(regnr).AI = False Then

            If unr > -1 Then
                ' The supply cost is the type's SupplyCost divided by rule variable 77 and rounded
                ' to an Integer. The chain is walked upward until one HQ can pay it all. E.g. a
                ' cost of 10 with the first HQ holding 5 and its HQ holding 12 leaves the second
                ' HQ with 2. If no HQ in the chain has enough, nothing is taken.
                cost = game.Data.LocTypeObj(loctype).SupplyCost / game.Data.RuleVar(77)
                Do While HQcounter > -1 And cost > 0
                    If game.Data.UnitObj(HQcounter).Supply >= cost Then
                        game.Data.UnitObj(HQcounter).Supply -= cost
                        cost = 0
                    Else
                        HQcounter = game.Data.UnitObj(HQcounter).HQ
                    End If
                Loop
            End If

            ' Each of the type's five VarType slots that is set (above -1) subtracts its VarQty
            ' from the regime's matching RegimeSlot.
            For v = 0 To 4
                If game.Data.LocTypeObj(loctype).VarType(v) > -1 Then
                    game.Data.RegimeObj(regnr).RegimeSlot(game.Data.LocTypeObj(loctype).VarType(v)) -= game.Data.LocTypeObj(loctype).VarQty(v)
                End If
            Next v

            game.Data.RegimeObj(regnr).ResPts -= game.Data.LocTypeObj(loctype).PPCost

            ' EPCost is only set here, so AI regimes build with an EPCost of 0.
            EPCost = game.Data.LocTypeObj(loctype).EPCost

        End If

        game.Data.LocObj(game.Data.LocCounter).Name = game.Data.LocTypeObj(loctype).Name
        ' SetPeopleToSlotX names an AreaCode slot of the hex on map 0. The value there becomes
        ' People only if it is a valid index from 0 to PeopleCounter.
        If game.Data.LocTypeObj(loctype).SetPeopleToSlotX > -1 Then
            newtempnumber = game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.LocTypeObj(loctype).SetPeopleToSlotX)
            If newtempnumber > -1 And newtempnumber <= game.Data.PeopleCounter Then
                game.Data.LocObj(game.Data.LocCounter).People = newtempnumber
            End If
        End If
        'Put back old people from existing location
        If oldPeople > -1 Then
            ' A replaced location's People value wins over both the regime default and the
            ' AreaCode value.
            game.Data.LocObj(game.Data.LocCounter).People = oldPeople
        End If

        If unr > -1 Then
            'Take EP points from the available SFs
            For Start = 0 To game.Data.UnitObj(unr).SFCount
                a = game.Data.UnitObj(unr).SFList(Start)
                If game.Data.SFObj(a).EP > 0 Then
                    game.Data.SFObj(a).Ap -= EPCost
                    If game.Data.SFObj(a).Ap < 0 Then
                        game.Data.SFObj(a).Ap = 0
                    End If
                    Totalap += game.Data.SFObj(a).EP
                End If
            Next Start
            If Totalap = 0 Then
                EPFactor = 0
            Else
                ' EPFactor is the share of total EP the build costs, capped at 1. E.g. EPCost 30
                ' with subunit EPs 40 and 20 gives 30/60 = 0.5, leaving EPs of 20 and 10.
                EPFactor = EPCost / Totalap
            End If
            If EPFactor > 1 Then EPFactor = 1
            For Start = 0 To game.Data.UnitObj(unr).SFCount
                a = game.Data.UnitObj(unr).SFList(Start)
                game.Data.SFObj(a).EP = game.Data.SFObj(a).EP - (game.Data.SFObj(a).EP) * (EPFactor)
            Next Start
        End If


        'Entrench units in the hex
        For u = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            ' Every subunit of every unit in the hex is raised to at least GetMinimumEntrench for
            ' its unit group. initialEntrench is set to the same value, and subunits already above
            ' the minimum are left alone.
            rv = game.Data.MapObj(map).HexObj(x, y).UnitList(u)
            For a = 0 To game.Data.UnitObj(rv).SFCount
                c = game.Data.UnitObj(rv).SFList(a)
                If game.Data.SFObj(c).CurrentEntrench < game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(c).Type).UnitGroup) Then
                    game.Data.SFObj(c).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(c).Type).UnitGroup)
                    game.Data.SFObj(c).initialEntrench = game.Data.SFObj(c).CurrentEntrench
                End If
            Next a
        Next u


        ' A type with AutoProd has production slot 0 fixed to that item at 100%, slots 1 to 3
        ' cleared, and then UpgradeProduction applied to the new location.
        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.LocCounter).Type).AutoProd > -1 Then
            game.Data.LocObj(game.Data.LocCounter).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(game.Data.LocCounter).Type).AutoProd
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(0) = 100
            game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(1) = 0
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(2) = 0
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(3) = 0
            game.HandyFunctionsObj.UpgradeProduction(game.Data.LocCounter)
        End If
		
		
		LocationProductionPrognosis()
		Build = r
	End Function
	
	''' <summary>
	''' Restores structural points in proportion to the EP the unit can pay, then charges its
	''' subunits. It assumes the hex holds a location.
	''' </summary>
	Public Function RepairLocation(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim r As OrderResult = New OrderResult
        Dim loc As Integer, ap As Integer, v As Integer, loctype As Integer
        Dim EPCost As Integer, u As Integer, sp As Integer, TotalAP As Integer, EPFactor As Single
        Dim TotalEP As Integer

		r.OK = True
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        loctype = game.Data.LocObj(loc).Type
		
		'Calculate total ep cost for repair
        EPFactor = 1 - game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(loctype).StructuralPts
        EPCost = game.Data.LocTypeObj(loctype).EPCost * EPFactor
        If EPCost = 0 Then EPCost = 1
		
		' Payment is capped at the cost, and the paid fraction scales the repair. In the example,
		' a unit with 15 EP pays 15 of 30, so 150 missing points times 0.5 restores 75, bringing
		' the location to 125.
		ap = game.HandyFunctionsObj.GetUnitEP(unr)
        If ap > EPCost Then ap = EPCost
		
		'Factor of EP cost payed
        EPFactor = ap / EPCost
        sp = (game.Data.LocTypeObj(loctype).StructuralPts - game.Data.LocObj(loc).StructuralPts) * EPFactor
        game.EditObj.FeedBackString &= "We repaired " & Str(sp) & " structural points of dammage."
        game.Data.LocObj(loc).StructuralPts += sp
        ' The clamp keeps structural points at or below the type's maximum.
        If game.Data.LocObj(loc).StructuralPts > game.Data.LocTypeObj(loctype).StructuralPts Then
            game.Data.LocObj(loc).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
        End If
		
		
		'Take EP points from the available SFs
		
		TotalAP = ap
		' Unlike Build, every subunit loses the paid amount in AP, floored at 0, and the EP of all
		' subunits is summed.
		For v = 0 To game.Data.UnitObj(unr).SFCount
			u = game.Data.UnitObj(unr).SFList(v)
			game.Data.SFObj(u).Ap = game.Data.SFObj(u).Ap - TotalAP
			If game.Data.SFObj(u).Ap < 0 Then
                game.Data.SFObj(u).Ap = 0
            End If
            TotalEP += game.Data.SFObj(u).EP
		Next v
        If TotalEP = 0 Then
            EPFactor = 0
        Else
            ' EP is then scaled down by paid/total, capped at 1. E.g. 15 paid against subunit EPs
            ' of 10 and 20 gives 0.5, leaving 5 and 10.
            EPFactor = TotalAP / TotalEP
        End If
		If EPFactor > 1 Then EPFactor = 1
		For v = 0 To game.Data.UnitObj(unr).SFCount
			u = game.Data.UnitObj(unr).SFList(v)
			game.Data.SFObj(u).EP = game.Data.SFObj(u).EP - (game.Data.SFObj(u).EP) * (EPFactor)
		Next v
		
		LocationProductionPrognosis()
		RepairLocation = r
	End Function
	
	
	''' <summary>
	''' Sets the regime's remembered landscape type, sprite and owner of every hex to their current
	''' values, so its view starts out matching the map.
	''' </summary>
	Public Function SetInitialPeek(ByVal regnr As Integer)
        Dim c As Integer, k As Integer, y As Integer

        For c = 0 To game.Data.MapCounter
			For k = 0 To game.Data.MapObj(c).MapWidth
				For y = 0 To game.Data.MapObj(c).MapHeight
                    game.Data.MapObj(c).HexObj(k, y).LastLT(regnr) = game.Data.MapObj(c).HexObj(k, y).LandscapeType
                    ' When Product is 7 and ShrowdOn is set, the remembered owner is stored as -1
                    ' instead of the real owner.
                    If game.Data.Product <> 7 Or game.Data.ShrowdOn = False Then
                        game.Data.MapObj(c).HexObj(k, y).LastReg(regnr) = game.Data.MapObj(c).HexObj(k, y).Regime
                    Else
                        game.Data.MapObj(c).HexObj(k, y).LastReg(regnr) = -1
                    End If
                    game.Data.MapObj(c).HexObj(k, y).LastSpr(regnr) = game.Data.MapObj(c).HexObj(k, y).SpriteNr
                Next y
			Next k
		Next c
		
	End Function
	
End Class
