' Moves a unit, and every unit it transports, from (x1,y1,map1) to (x2,y2,map2) along a path that
' an earlier pathfinding pass stored in game.EditObj.TempCameFrom, one hex at a time. Each step
' can capture the hex, write history, update recon and ZOC, and end the walk early on
' interception, a card-on-conquest hex or a visible enemy, which also sets up a battle in the
' returned OrderResult. After the walk it charges AP, fuel, readiness, ammo items and
' unreliability losses from the total cost in game.EditObj.TempValue at the hex where the unit
' stopped, and it sets entrenchment there. On a human turn it then fills CList with the hexes
' around the walked path, and on an AI turn or with immediateBattleExecute it fights the pending
' battle at once. TempCameFrom and TempValue must already hold this unit's pathfinding results for
' the same target.
Imports System.Xml.Serialization
Partial Public Class ProcessingClass

	''' <summary>
	''' Returns OK = False, with nothing changed, when the start and target share x and y (the maps
	''' are not compared) or when the path cannot be traced within 249 links. With
	''' immediateBattleExecute, combat runs even on a human turn, but the move's own result is
	''' returned rather than the combat's. allowHistoryForOwnRegime is passed on to both history and
	''' combat.
	''' </summary>
	Public Function ExecuteMovement(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal immediateBattleExecute As Boolean = False, Optional ByVal allowHistoryForOwnRegime As Boolean = False) As OrderResult

		' Holds the path in reverse: index 0 is the target, and each higher index is one hex
		' nearer the start, so the array caps the path length.
		Dim CameFromTemp(250) As Coordinate
		Dim MovePathfindTemp As New OrderResult
		' Holds one matrix per map, used for the ring fill at the end. The value 9999 marks a hex
		' not yet reached, walked hexes are set to 0, and their neighbours then get distances 1 to
		' 4.
		Dim TempArea(game.Data.MapCounter) As MapMatrix2
		Dim tempSF As Integer
		Dim tempUnit As Integer
		Dim tempType As Integer
		Dim x3, y3, map3 As Integer
		Dim a, b, c, d, e As Integer
		Dim cont1, cont2, id As Integer
		Dim ownerChange As Integer
		Dim hexCoord As Coordinate

		MovePathfindTemp.OK = False
		If x1 = x2 And y1 = y2 Then
			Return MovePathfindTemp
		End If
		MovePathfindTemp.OK = True

		Dim tempLIS As New SimpleList
		' This is read from the unit's current hex on map 0 before any step is taken. It is used
		' later to keep passengers' AP when the carrier began its move on a sea hex.
		Dim LandMoveBan As Boolean = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).IsSea
		Dim UnitIsAirSfOnly As Boolean
		' Set only for units that have air subformations and neither land nor navy ones. Such
		' units skip hex capture, and they write history only when leaving the start and when
		' entering the target.
		If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True AndAlso game.HandyFunctionsObj.HasUnitlandSF(unr) = False AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) = False Then
			UnitIsAirSfOnly = True
		End If
		For cont2 = 0 To game.Data.MapCounter
			TempArea(cont2) = New MapMatrix2(game.Data.MapObj(cont2).MapWidth, game.Data.MapObj(cont2).MapHeight)
			For cont1 = 0 To game.Data.MapObj(cont2).MapWidth
				For c = 0 To game.Data.MapObj(cont2).MapHeight
					TempArea(cont2).Value(cont1, c) = 9999
				Next
			Next
		Next
		a = x2
		b = y2
		c = map2
		CameFromTemp(0).x = x2
		CameFromTemp(0).y = y2
		CameFromTemp(0).map = map2
		cont1 = 0

		Dim regime As Integer = game.Data.UnitObj(unr).Regime


		' Follows TempCameFrom back from the target until it reaches the start. Example: for the
		' path S, A, B, T, slots 0 to 3 become T, B, A and S. At S, cont1 is stepped back from 3
		' to 2, so it indexes A, the first hex to enter.
		Do
			If a = x1 And b = y1 And c = map1 Then
				cont1 -= 1
				Exit Do
			End If
			cont1 += 1
			' A broken or looping chain makes the function return here, before any game state has
			' changed.
			If cont1 > 249 Then
				MovePathfindTemp.OK = False
				Return MovePathfindTemp
			End If
			CameFromTemp(cont1) = game.EditObj.TempCameFrom(c).Value(a, b)
			a = CameFromTemp(cont1).x
			b = CameFromTemp(cont1).y
			c = CameFromTemp(cont1).map
		Loop
		x3 = x1
		y3 = y1
		map3 = map1

		' With this rule set to 1, only slot 0 (the target) is processed, so the unit jumps
		' straight to the target without passing through the hexes in between.
		If game.Data.RuleVar(814) = 1 Then cont1 = 0
		' d and e hold the hex the unit is leaving, which UnitCausesHexOwnershipChange uses as its
		' origin. Because d is also reused as a loop counter within each step, both are set again
		' at the end of every step.
		d = x3
		e = y3
		If (game.Data.Product = 6 Or game.Data.Product = 7) And (game.Data.RegimeObj(game.Data.Turn).AI = True Or game.delegateRunning = True) Then
			If IsNothing(game.Data.UnitObj(unr).tempCoords) Then
				game.Data.UnitObj(unr).tempCoords = New CoordList
			End If
			game.Data.UnitObj(unr).tempCoords.AddCoord(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0)
		End If
		' pathStart lets the blocked branch tell whether the blocked hex was the very first step,
		' in which case the unit stays at its start hex.
		Dim pathStart As Integer = cont1
		' Steps from the first hex after the start down to slot 0, the target. Every exit from
		' this loop with Exit For makes the hex it names (x2,y2,map2) the stop hex used by the
		' cost phase.
		For cont1 = cont1 To 0 Step -1
			' This check runs before every step, because breakContactFireDone is cleared after
			' each hex entered. If the unit is intercepted where it stands, the battle is set at
			' its current hex, the target becomes that hex, and no further steps are taken.
			If game.Data.RuleVar(710) > 0 And game.Data.UnitObj(unr).breakContactFireDone = False Then
				If game.Data.RuleVar(428) > 0 AndAlso game.HandyFunctionsObj.CheckIfIntercepted(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 1) = True Then
					MovePathfindTemp.BattleUnit = unr
					MovePathfindTemp.BattleX = game.Data.UnitObj(unr).X
					MovePathfindTemp.BattleY = game.Data.UnitObj(unr).Y
					x2 = game.Data.UnitObj(unr).X
					y2 = game.Data.UnitObj(unr).Y
					MovePathfindTemp.BattleMap = CameFromTemp(cont1).map
					MovePathfindTemp.BattleIntercept = True
					MovePathfindTemp.BattleBreakContact = True
					game.Data.UnitObj(unr).breakContactFireDone = True
					Exit For
				End If
			End If
			ownerChange = 0
			' Adds the unit's weight to the LIS points of both sides of the hex edge being
			' crossed. The weight is divided by rule 33, rounded up, and doubled in moveMode 1.
			' Example: HexFacing 5 gives b = 4 on the hex being left, and the opposite side on the
			' entered hex is c = 7 - 6 = 1. Units whose move type equals the value of rule 723 are
			' exempt.
			If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then
				If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = False AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) = False Then
					Dim valid As Boolean = False
					If game.Data.RuleVar(723) > 0 Then
						b = game.HandyFunctionsObj.GetMoveType(unr)

						If b = CInt(game.Data.RuleVar(723)) Then
							valid = True
						End If
					End If
					If valid = False Then
						b = game.HandyFunctionsObj.HexFacing(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, CameFromTemp(cont1).x, CameFromTemp(cont1).y, 0) - 1
						c = b + 3
						If c > 5 Then
							c -= 6
						End If
						Dim UnitWeight As Integer = CInt(Math.Ceiling(game.HandyFunctionsObj.GetUnitWeight(unr, True, False) * 1 / game.Data.RuleVar(33)))
						If game.Data.UnitObj(unr).moveMode = 1 Then
							UnitWeight *= 2
						End If
						game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LISpoints(b) += UnitWeight
						game.Data.MapObj(0).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).LISpoints(c) += UnitWeight
					End If
				End If
			End If
			' The hex is entered when no visible enemy units are in it, or at any time for units
			' that have air and no navy subformations. Otherwise the else branch stops the move
			' before this hex.
			If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(CameFromTemp(cont1).x, CameFromTemp(cont1).y, CameFromTemp(cont1).map, regime, True, True, False) = False Or (game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = True And game.HandyFunctionsObj.HasUnitNavySF(unr) = False) Then
				' id keeps the owner before any capture. It decides later whether a conquest card
				' goes to DoCardSlot (human previous owner) or to PlayCard (AI previous owner).
				id = game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Regime
				If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) = False AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) = False AndAlso game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Regime <> game.Data.Turn Then
					cont2 = 0

					' A hex is captured only when it is unowned (-1) or when the mover's regime
					' has relation value 0 toward its owner.
					If game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Regime = -1 Then
						cont2 = 1
					ElseIf game.Data.RegimeObj(regime).RegimeRel(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Regime) = 0 Then
						cont2 = 1
					End If
					If cont2 = 1 Then
						' With rule 840, a hex whose original owner is the mover's regime or an
						' ally goes back to that original owner, and LastReg under the current
						' owner records this. Otherwise the hex goes to the turn regime's
						' UberRegime when it has one, else to the turn regime itself.
						If game.Data.RuleVar(840) = 1 And game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).OrigOwner, False) = True Then
							If unr > -1 Then
								game.HandyFunctionsObj.UnitCausesHexOwnershipChange(game.Data.UnitObj(unr).Regime, CameFromTemp(cont1).x, CameFromTemp(cont1).y, d, e, False, False)
							End If
							game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).LastReg(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Regime) = game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).OrigOwner
							game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Regime = game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).OrigOwner
						Else
							If unr > -1 Then
								game.HandyFunctionsObj.UnitCausesHexOwnershipChange(game.Data.UnitObj(unr).Regime, CameFromTemp(cont1).x, CameFromTemp(cont1).y, d, e, False, False)
							End If
							If game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 Then
								game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Regime = game.Data.RegimeObj(game.Data.Turn).UberRegime
							Else
								game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Regime = game.Data.Turn
							End If
							If game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).FuzzyBlock = 1 Then
								game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).FuzzyBlock = 2
							End If
						End If
						' A captured location loses its HQ and all four production slots. Under
						' rule 898 its structural points are also zeroed. If the location type has
						' AutoProd, that production is restored at 100 percent before the
						' prognosis is recalculated.
						If game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location > -1 Then
							game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).HQ = -1
							For d = 0 To 3
								game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).Production(d) = -1
								game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).ProdPercent(d) = 0
								game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).ProdPointRemainder(d) = 0
							Next
							If game.Data.RuleVar(898) > 0 Then
								game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).StructuralPts = 0
							End If
							If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).Type).AutoProd > -1 Then
								game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).Type).AutoProd
								game.Data.LocObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location).ProdPercent(0) = 100
								game.HandyFunctionsObj.UpgradeProduction(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).Location)
							End If
							LocationProductionPrognosis()
						End If
					End If
					' Set for every hex not owned by the turn regime that a non-air, non-navy unit
					' enters, even when the relation check left it uncaptured. It is passed to the
					' arrival history entry.
					ownerChange = 1
				End If

				' Prices this single step for each subformation with MoveApCostPreview2, then
				' stores the result in tempLIS under the subformation number. The fuel phase reads
				' it back with FindWeight. Theater 2 costs are halved with CInt, which rounds to
				' even: 7 gives 4 and 5 gives 2. Any cost above 4000 is recorded as 0.
				For d = 0 To game.Data.UnitObj(unr).SFCount
					tempType = game.Data.SFObj(game.Data.UnitObj(unr).SFList(d)).Type
					tempUnit = game.HandyFunctionsObj.MoveApCostPreview2(x1, y1, game.Data.Turn, game.Data.SFTypeObj(tempType).MoveType, game.Data.SFTypeObj(tempType).Theater, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, CameFromTemp(cont1).x, CameFromTemp(cont1).y, CameFromTemp(cont1).map, False, False, False, False, False, False, False, False, False, game.Data.SFTypeObj(tempType).MoveRedux, False, False, False, False, -1, 0, -1, 0, 0, -1, False, False, False, False, 0, 1.0F, 0, 0, -1).x
					If game.Data.SFTypeObj(tempType).Theater = 2 Then
						tempUnit = CInt(tempUnit / 2)
					End If
					If tempUnit > 4000 Then tempUnit = 0
					tempLIS.AddWeight(game.Data.UnitObj(unr).SFList(d), tempUnit, 0, 0, 0, 0, 0, True, False, False)
				Next
				' Does the same for the subformations of each transported unit, measured from that
				' unit's own position.
				For d = 0 To game.Data.UnitObj(unr).TransportCounter
					a = game.Data.UnitObj(unr).TransportList(d)
					For c = 0 To game.Data.UnitObj(a).SFCount
						tempType = game.Data.SFObj(game.Data.UnitObj(a).SFList(c)).Type

						tempUnit = game.HandyFunctionsObj.MoveApCostPreview2(x1, y1, game.Data.Turn, game.Data.SFTypeObj(tempType).MoveType, game.Data.SFTypeObj(tempType).Theater, game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y, game.Data.UnitObj(a).Map, CameFromTemp(cont1).x, CameFromTemp(cont1).y, CameFromTemp(cont1).map, False, False, False, False, False, False, False, False, False, game.Data.SFTypeObj(tempType).MoveRedux, False, False, False, False, -1, 0, -1, 0, 0, -1, False, False, False, False, 0, 1.0F, 0, 0, -1).x
						If game.Data.SFTypeObj(tempType).Theater = 2 Then
							tempUnit = CInt(tempUnit / 2)
						End If
						If tempUnit > 4000 Then tempUnit = 0
						tempLIS.AddWeight(game.Data.UnitObj(a).SFList(c), tempUnit, 0, 0, 0, 0, 0, True, False, False)
					Next
				Next
				game.Data.MapObj(map3).HexObj(x3, y3).RemoveUnitFromList(unr)
				For d = 0 To game.Data.UnitObj(unr).TransportCounter
					game.Data.MapObj(map3).HexObj(x3, y3).RemoveUnitFromList(game.Data.UnitObj(unr).TransportList(d))
				Next

				game.Data.StepNr += 1


				game.EditObj.HisDefBattleReport = Nothing

				Dim tempStr As String
				tempStr = game.Data.UnitObj(unr).Name & " moves..."

				' Writes the departure entry for the hex being left. Air-only units write it only
				' while leaving the start hex.
				If (UnitIsAirSfOnly = False) OrElse ((x3 = x1) AndAlso (y3 = y1) AndAlso map3 = map1) Then
					game.HandyFunctionsObj.HistoryAddHex(x3, y3, map3, regime, 2, 0, unr, Nothing, -1, tempStr, -1, -1, allowHistoryForOwnRegime, "Unknown unit moves...", "Unseen unit moves...", -1)
				End If

				' When the carrier leaves a port hex on map 0 with passengers, under rule 881, and
				' did not begin on sea, every passenger subformation's AP is set to 0.
				If game.Data.UnitObj(unr).PassengerCounter > -1 AndAlso game.Data.RuleVar(881) > 0 AndAlso game.HandyFunctionsObj.IsHexPort(x3, y3, 0) = True AndAlso LandMoveBan = False Then
					'ha at van rakva egy land unit kir√°anycs√°bol√°sra y port hexen, √°ll√≠tsuk 0-ra az ap√°s t√°bv√≠zi shipeket ut√°na
					For d = 0 To game.Data.UnitObj(unr).PassengerCounter
						tempUnit = game.Data.UnitObj(unr).PassengerList(d)
						For c = 0 To game.Data.UnitObj(tempUnit).SFCount
							b = game.Data.UnitObj(tempUnit).SFList(c)
							game.Data.SFObj(b).Ap = 0

						Next
					Next

				End If

				For d = 0 To game.Data.UnitObj(unr).TransportCounter
					game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).AddUnitToList(game.Data.UnitObj(unr).TransportList(d))
				Next
				game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).AddUnitToList(unr)
				If (game.Data.Product = 6 Or game.Data.Product = 7) And (game.Data.RegimeObj(game.Data.Turn).AI = True Or game.delegateRunning = True) Then
					game.Data.UnitObj(unr).tempCoords.AddCoord(CameFromTemp(cont1).x, CameFromTemp(cont1).y, 0)
				End If

				' Keeps the old position for the recon and ZOC update, and for the facing used in
				' the arrival history entry.
				a = game.Data.UnitObj(unr).X
				b = game.Data.UnitObj(unr).Y

				game.Data.UnitObj(unr).breakContactFireDone = False

				game.Data.UnitObj(unr).X = CameFromTemp(cont1).x
				game.Data.UnitObj(unr).Y = CameFromTemp(cont1).y
				game.Data.UnitObj(unr).Map = CameFromTemp(cont1).map
				game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(a, b, map3, CameFromTemp(cont1).x, CameFromTemp(cont1).y, CameFromTemp(cont1).map, game.Data.UnitObj(unr).Regime, unr, True, True, True, 0)

				' When Helper_AirEnabled is true, the historical unit's variables 55 to 59 are
				' reset to 0 after each step.
				If game.EventRelatedObj.Helper_AirEnabled() Then
					c = game.Data.UnitObj(unr).Historical
					If c > -1 Then
						game.Data.HistoricalUnitObj(c).SetHisVarValue(55, 0)
						game.Data.HistoricalUnitObj(c).SetHisVarValue(56, 0)
						game.Data.HistoricalUnitObj(c).SetHisVarValue(57, 0)
						game.Data.HistoricalUnitObj(c).SetHisVarValue(58, 0)
						game.Data.HistoricalUnitObj(c).SetHisVarValue(59, 0)
					End If
				End If


				' Moves each transported unit to the same hex and updates recon and ZOC from its
				' own previous coordinates.
				For d = 0 To game.Data.UnitObj(unr).TransportCounter
					c = game.Data.UnitObj(unr).TransportList(d)
					a = game.Data.UnitObj(c).X
					b = game.Data.UnitObj(c).Y
					game.Data.UnitObj(c).X = CameFromTemp(cont1).x
					game.Data.UnitObj(c).Y = CameFromTemp(cont1).y
					game.Data.UnitObj(c).Map = CameFromTemp(cont1).map
					game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(a, b, map3, CameFromTemp(cont1).x, CameFromTemp(cont1).y, CameFromTemp(cont1).map, game.Data.UnitObj(c).Regime, c, True, True, True, 0)
				Next

				' Writes the arrival entry. Air-only units write it only at the target. c is the
				' 0-based direction from the new hex back toward the old position.
				If UnitIsAirSfOnly = False OrElse ((CameFromTemp(cont1).x = x2) AndAlso (CameFromTemp(cont1).y = y2) AndAlso CameFromTemp(cont1).map = map2) Then
					tempStr = game.Data.UnitObj(unr).Name & " moves..."
					c = game.HandyFunctionsObj.HexFacing(CameFromTemp(cont1).x, CameFromTemp(cont1).y, 0, a, b, 0) - 1
					game.HandyFunctionsObj.HistoryAddHex(CameFromTemp(cont1).x, CameFromTemp(cont1).y, CameFromTemp(cont1).map, regime, 2, ownerChange, unr, Nothing, -1, tempStr, -1, -1, allowHistoryForOwnRegime, "Unknown unit moves...", "Unseen unit moves...", c)
				End If

				x3 = CameFromTemp(cont1).x
				y3 = CameFromTemp(cont1).y
				map3 = CameFromTemp(cont1).map
				' Seeds the ring fill: each walked hex gets distance 0 and is added to CList.
				TempArea(map3).Value(x3, y3) = 0
				MovePathfindTemp.CList.AddCoord(x3, y3, map3)
				'block
				If game.Data.RuleVar(428) > 0 AndAlso game.HandyFunctionsObj.CheckIfIntercepted(unr, CameFromTemp(cont1).x, CameFromTemp(cont1).y, 9999) = True Then
					' After entering the hex, an interception check with range 9999 ends the walk
					' here and flags the battle as an interception, so combat later uses the
					' intercepting fire units.
					MovePathfindTemp.BattleUnit = unr
					MovePathfindTemp.BattleX = CameFromTemp(cont1).x
					MovePathfindTemp.BattleY = CameFromTemp(cont1).y
					MovePathfindTemp.BattleMap = CameFromTemp(cont1).map
					MovePathfindTemp.BattleIntercept = True
					x2 = x3
					y2 = y3
					map2 = map3
					Exit For
				ElseIf game.Data.MapObj(map3).HexObj(x3, y3).CardUponConquest > -1 And (game.HandyFunctionsObj.HasUnitlandSF(unr) = True Or game.HandyFunctionsObj.HasUnitNavySF(unr) = True) Then
					game.EditObj.AreaX = x3
					game.EditObj.AreaY = y3
					game.EditObj.AreaMap = map3
					If id > -1 Then
						If game.Data.RegimeObj(id).AI = False Then
							game.EditObj.DoCardSlot = game.Data.MapObj(map3).HexObj(x3, y3).CardUponConquest
						End If
					End If
					x2 = x3
					y2 = y3
					map2 = map3
					Exit For
				End If
			Else
				' The stop hex becomes the hex before the blocked one. Example: with pathStart = 2
				' and the block at cont1 = 1, the stop hex is slot 2, the first hex entered. A
				' block at pathStart leaves the unit at its start.
				If cont1 = pathStart Then
					x2 = x1
					y2 = y1
					map2 = map1
				Else
					x2 = CameFromTemp(cont1 + 1).x
					y2 = CameFromTemp(cont1 + 1).y
					map2 = CameFromTemp(cont1 + 1).map
				End If
				' If enemies are still seen when the second argument is False, the move simply
				' ends, with no battle and no recon change.
				If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(CameFromTemp(cont1).x, CameFromTemp(cont1).y, CameFromTemp(cont1).map, regime, False, True, False) = True Then
					Exit For
				End If
				' A blocked sea hex with rule 326 at 0 starts no battle. Instead, 25 is added to
				' the stop hex's TempValue, and that amount is then charged as AP and readiness.
				' Any other blocked hex becomes the battle hex.
				If game.Data.LandscapeTypeObj(game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).LandscapeType).IsSea = True And game.Data.RuleVar(326) = 0 Then
					game.EditObj.TempValue(map2).Value(x2, y2) += 25
				Else
					MovePathfindTemp.BattleUnit = unr
					MovePathfindTemp.BattleX = CameFromTemp(cont1).x
					MovePathfindTemp.BattleY = CameFromTemp(cont1).y
					MovePathfindTemp.BattleMap = CameFromTemp(cont1).map
				End If
				' When rule 431 is below 1, MaxRecon of the blocked hex is set to 999. Every
				' allied regime other than the turn regime then has its ReconPts raised to
				' MaxRecon.
				If game.Data.RuleVar(431) < 1 Then
					game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).MaxRecon = 999
				End If
				For cont2 = 0 To game.Data.RegimeCounter
					If cont2 <> game.Data.Turn AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(cont2, game.Data.Turn, True) = True Then
						If game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).MaxRecon > game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).ReconPts(cont2) Then
							game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).ReconPts(cont2) = game.Data.MapObj(CameFromTemp(cont1).map).HexObj(CameFromTemp(cont1).x, CameFromTemp(cont1).y).MaxRecon
						End If
					End If
				Next
				Exit For
			End If
			d = CameFromTemp(cont1).x
			e = CameFromTemp(cont1).y
		Next

		a = unr
		Dim multipleStacks As Boolean = False
		Dim unitNr As Integer
		For unitNr = -1 To game.Data.UnitObj(a).TransportCounter
			If unitNr = -1 Then
				unr = a
			End If
			If unitNr > -1 Then
				unr = game.Data.UnitObj(a).TransportList(unitNr)
			End If
			' DidMove stays unset only when break-contact fire took place, the battle is an
			' interception, and the unit is a defensive-line unit.
			If game.Data.UnitObj(unr).breakContactFireDone = True And MovePathfindTemp.BattleIntercept = True And game.HandyFunctionsObj.IsDefensiveLineUnit(unr) = True = True Then  'ha a defensiveline neks van allitva ilyenkor vissza lett forditva
			Else
				game.Data.UnitObj(unr).DidMove = True
			End If
			game.Data.UnitObj(unr).DidJustDLMsplit = False
			game.Data.UnitObj(unr).apReserve = 0
			game.Data.UnitObj(unr).Spotted = False
			game.Data.UnitObj(unr).Identified = False
			If game.Data.UnitObj(unr).SFCount > -1 Then

				' Charges the pathfinder's total cost to the stop hex once per unit, not once per
				' step. Example: a stop hex with TempValue 35 adds 35 to MoveAPSpent and takes 35
				' AP from each subformation.
				game.Data.UnitObj(unr).MoveAPSpent += game.EditObj.TempValue(map2).Value(x2, y2)

				' Lists the unit's carrier subformations, those with CarryCap above 0. Each
				' entry's weight is CarryCap times Qty, Data1 and Data5 hold its readiness loss
				' (doubled in moveMode 1, capped at 30), and Data3 holds the subformation type.
				' Empty entries are dropped before sorting on Data5.
				Dim transport1 As New SimpleList
				If game.Data.Product >= 5 Then
					Dim SFindex As Integer
					Dim SFType As Integer
					For d = 0 To game.Data.UnitObj(unr).SFCount
						SFindex = game.Data.UnitObj(unr).SFList(d)

						If SFindex <> tempSF Then
							SFType = game.Data.SFObj(SFindex).Type

							If unr = a AndAlso game.Data.transportMovementType2(game.Data.SFTypeObj(SFType).MoveType) = 1 Then
								multipleStacks = True
							End If

							If game.Data.SFTypeObj(SFType).CarryCap > 0 Then
								Dim RL As Integer = game.Data.SFTypeObj(SFType).ReadinessLoss
								If game.Data.UnitObj(unr).moveMode = 1 Then
									RL *= 2
									If RL > 30 Then
										RL = 30
									End If
								End If
								transport1.Add(SFindex, game.Data.SFTypeObj(SFType).CarryCap * game.Data.SFObj(SFindex).Qty, RL, game.Data.SFTypeObj(SFType).CarryCap, SFType, 0, RL, False, False)
							End If
						End If
					Next
					transport1.removeWeight0orLower()
					transport1.SortOnData5()
				End If

				For d = 0 To game.Data.UnitObj(unr).SFCount
					tempSF = game.Data.UnitObj(unr).SFList(d)
					tempUnit = game.Data.SFObj(tempSF).Type
					' Theater 2 subformations in a unit that has navy subformations pay nothing
					' here: no AP, fuel, readiness or unreliability losses.
					cont1 = 1
					If game.Data.SFTypeObj(tempUnit).Theater = 2 AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) = True Then
						cont1 = 0
					End If
					If cont1 = 1 Then
						' Under rule 321, subformations of human regimes also lose all their EP.
						If game.Data.RuleVar(321) = 1 And game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI = False Then
							game.Data.SFObj(tempSF).EP = 0
						End If
						game.Data.SFObj(tempSF).Ap = game.Data.SFObj(tempSF).Ap - game.EditObj.TempValue(map2).Value(x2, y2)

						' Ammo items are consumed according to path length. e counts links from
						' the stop hex back through map 0's TempCameFrom until a coordinate is off
						' the map, capped just above 99. The item number and rate come from
						' SFTypeVar at the rule value and the slot after it.
						If game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup) > 0 Then
							'+ make ammo items for the unit stack
							'ha starting from a hex the came from array gives a bigger value then the unit loses ammo items
							e = 0
							hexCoord.x = x2
							hexCoord.y = y2
							Dim CameFromTemp2 As Coordinate
							CameFromTemp2 = game.EditObj.TempCameFrom(0).Value(hexCoord.x, hexCoord.y)
							Do While CameFromTemp2.onmap = True
								e += 1
								CameFromTemp2 = game.EditObj.TempCameFrom(0).Value(CameFromTemp2.x, CameFromTemp2.y)
								If e > 99 Then Exit Do
							Loop

							If IsNothing(game.Data.UnitObj(unr).items) Then
								game.Data.UnitObj(unr).items = New ItemList
							End If
							If e > 0 Then
								Dim item As Integer = game.Data.SFTypeObj(tempUnit).SFTypeVar(CInt(CSng(game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup) + 0)))
								cont2 = game.Data.SFTypeObj(tempUnit).SFTypeVar(CInt(CSng(game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup) + 1)))
								If item > 0 And cont2 > 0 Then
									Dim ItemNr As Integer
									Dim ItemNrExact As Single
									If game.Data.SFTypeObj(tempUnit).Theater = 2 Then
										' The amount used is Qty times rate times e divided by 10,
										' or by 20 for theater 2. Example: 1.2 gives ItemNr 2 and
										' Item2 0.8, so Rnd() > 0.8 removes 2 items about a fifth
										' of the time and otherwise 1, which averages 1.2.
										ItemNr = CInt(Math.Ceiling(game.Data.SFObj(tempSF).Qty * cont2 * e / 20))
										ItemNrExact = CSng(game.Data.SFObj(tempSF).Qty * cont2 * e / 20)
									Else
										ItemNr = CInt(Math.Ceiling(game.Data.SFObj(tempSF).Qty * cont2 * e / 10))
										ItemNrExact = CSng(game.Data.SFObj(tempSF).Qty * cont2 * e / 10)
									End If

									Dim Item2 As Single
									Item2 = ItemNr - ItemNrExact
									If Rnd() > Item2 Then
										If ItemNr > 0 Then
											game.Data.UnitObj(unr).items.list.RemoveWeight(item, ItemNr, 0, 0, 0, 0, 0, True, False, True)
										End If
									Else
										ItemNr = CInt(Math.Floor(ItemNrExact))
										If ItemNr > 0 Then
											game.Data.UnitObj(unr).items.list.RemoveWeight(item, ItemNr, 0, 0, 0, 0, 0, True, False, True)
										End If

									End If
								End If
							End If
							game.Data.UnitObj(unr).items.list.removeWeight0orLower()

						End If


						' cont2 is this subformation's summed step cost from tempLIS. It is zeroed
						' when the unit ends on its FreeCombat hex, which makes the move free of
						' fuel.
						cont2 = tempLIS.FindWeight(tempSF, -1, -1, -1, -1, -1)
						If game.Data.UnitObj(unr).FreeCombatX = x2 And game.Data.UnitObj(unr).FreeCombatY = y2 Then cont2 = 0
						If game.Data.SFTypeObj(tempUnit).FuelForMove > 0 AndAlso game.Data.SFTypeObj(tempUnit).FuelRegimeVar > -1 Then
							' Under rule 435, fuel comes from the unit: ceiling of FuelForMove
							' times cost over 10, at least FuelForMove, times Qty, then halved
							' upward in moveMode 1. Example: FuelForMove 2, cost 12 and Qty 4 give
							' 3 times 4 = 12, or 6 in moveMode 1. The unit's Fuel never drops
							' below 0.
							If game.Data.RuleVar(435) > 0 Then
								b = CInt(Math.Ceiling(game.Data.SFTypeObj(tempUnit).FuelForMove * cont2 / 10))
								c = game.Data.SFTypeObj(tempUnit).FuelRegimeVar
								If game.Data.SFTypeObj(tempUnit).FuelForMove > b And cont2 > 0 Then
									b = game.Data.SFTypeObj(tempUnit).FuelForMove
								End If
								b *= game.Data.SFObj(tempSF).Qty
								If game.Data.UnitObj(unr).moveMode = 1 Then
									b = CInt(Math.Ceiling(b / 2))
								End If
								game.Data.UnitObj(unr).Fuel -= b
								If 0 > game.Data.UnitObj(unr).Fuel Then
									game.Data.UnitObj(unr).Fuel = 0
								End If
								game.Data.UnitObj(unr).FuelUsedMove += b
							ElseIf cont2 > 0 Then
								b = CInt(game.Data.SFTypeObj(tempUnit).FuelForMove * (cont2 / 10))
								cont1 = game.Data.SFTypeObj(tempUnit).FuelRegimeVar
								If game.Data.RuleVar(949) > 0 Then
									cont1 = game.HandyFunctionsObj.GetFuelSlot949(cont1, x1, y1)
								End If
								If game.Data.SFTypeObj(tempUnit).FuelForMove > b Then
									b = game.Data.SFTypeObj(tempUnit).FuelForMove
								End If
								b *= game.Data.SFObj(tempSF).Qty
								If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(cont1) >= b Then
									game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(cont1) -= b
									game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(cont1) -= b
									game.Data.UnitObj(unr).FuelUsedMove += b
								Else
									b = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(cont1)
									game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(cont1) -= b
									game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(cont1) -= b
									game.Data.UnitObj(unr).FuelUsedMove += b
								End If
							End If
						End If
						Dim RL2 As Single = game.Data.SFTypeObj(game.Data.SFObj(tempSF).Type).ReadinessLoss
						If game.Data.UnitObj(unr).moveMode = 1 Then
							RL2 *= 2
							If RL2 > 30 Then RL2 = 30
						End If
						Dim addedReadiness As Single = CSng((RL2 * (game.EditObj.TempValue(map2).Value(x2, y2) / 100)))
						cont2 = CInt(Int(addedReadiness))
						If game.Data.Product >= 5 Then
							Dim transport3 As Integer = 0
							Dim transport4 As Integer = 0

							Dim transportcap As Integer = game.Data.SFTypeObj(game.Data.SFObj(tempSF).Type).Weight * game.Data.SFObj(tempSF).Qty
							Dim transportLeft As Integer = game.Data.SFTypeObj(game.Data.SFObj(tempSF).Type).Weight * game.Data.SFObj(tempSF).Qty
							' For subformations that carry nothing: in an attached unit, the
							' readiness loss of that unit's carriers, averaged by Qty, replaces
							' the subformation's own loss.
							If game.Data.UnitObj(unr).attachedTo > -1 And game.Data.SFTypeObj(game.Data.SFObj(tempSF).Type).CarryCap < 1 Then
								c = game.Data.UnitObj(unr).attachedTo
								Dim transportreadinessloss As Integer = 0
								Dim count As Integer = 0
								Dim tempItemType As Integer
								Dim tempCount As Integer
								For e = 0 To game.Data.UnitObj(c).SFCount
									tempItemType = game.Data.SFObj(game.Data.UnitObj(c).SFList(e)).Type
									tempCount = game.Data.SFObj(game.Data.UnitObj(c).SFList(e)).Qty
									If game.Data.SFTypeObj(tempItemType).CarryCap > 0 Then
										If game.Data.UnitObj(c).moveMode = 1 Then
											transportreadinessloss += game.Data.SFTypeObj(tempItemType).ReadinessLoss * tempCount
										Else
											transportreadinessloss += game.Data.SFTypeObj(tempItemType).ReadinessLoss * tempCount
										End If
										count += tempCount
									End If
								Next
								If count > 0 Then
									transportreadinessloss = CInt(transportreadinessloss / count)
									addedReadiness = CSng(transportreadinessloss * (game.EditObj.TempValue(map2).Value(x2, y2) / 100))
									cont2 = CInt(Int(addedReadiness))
								End If
							ElseIf game.Data.SFTypeObj(game.Data.SFObj(tempSF).Type).CarryCap < 1 Then
								For o As Integer = 0 To transport1.Counter
									If transportLeft > 0 And transport1.Weight(o) > 0 And game.Data.SFTypeObj(transport1.Data3(o)).CarryCap >= game.Data.SFTypeObj(game.Data.SFObj(tempSF).Type).Weight Then
										Dim RL As Integer = game.Data.SFTypeObj(game.Data.SFObj(tempSF).Type).ReadinessLoss
										If game.Data.UnitObj(unr).moveMode = 1 Then
											RL *= 2
											If RL > 30 Then
												RL = 30
											End If
										End If
										If RL > transport1.Data1(o) Then
											If transport1.Weight(o) < transportLeft Then
												transport3 += transport1.Weight(o) * transport1.Data1(o)
												transport4 += transport1.Weight(o)
												transportLeft -= transport1.Weight(o)
												transport1.Weight(o) = 0
											Else
												transport3 += transportLeft * transport1.Data1(o)
												transport4 += transportLeft
												transport1.Weight(o) -= transportLeft
												transportLeft = 0
											End If

										End If

									End If
								Next
								If transport3 > 0 Then
									Dim transportreadinessloss As Integer = CInt(transport3 / transport4)
									Dim RL As Integer = game.Data.SFTypeObj(game.Data.SFObj(tempSF).Type).ReadinessLoss
									If game.Data.UnitObj(unr).moveMode = 1 Then
										RL *= 2
										If RL > 30 Then
											RL = 30
										End If
									End If
									If transportreadinessloss < RL Then
										addedReadiness = CSng(transportreadinessloss * (game.EditObj.TempValue(map2).Value(x2, y2) / 100))
										cont2 = CInt(Int(addedReadiness))
									End If

								End If

							End If
						End If
						' Keeps only the fractional part, so that it acts as the chance of losing
						' one more readiness point.
						addedReadiness -= cont2
						If addedReadiness > 0 AndAlso Rnd() < addedReadiness Then
							cont2 += 1
						End If
						' Human regimes, or any regime when rule 995 is 0, take the full loss. All
						' others take half, rounded by CInt. Readiness is then raised to the floor
						' set by rule 60.
						If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI = False Or game.Data.RuleVar(995) = 0 Then
							game.Data.SFObj(tempSF).Rdn = game.Data.SFObj(tempSF).Rdn - cont2
						ElseIf game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI = True Or game.Data.RuleVar(995) = 2 Then
							game.Data.SFObj(tempSF).Rdn = CInt(game.Data.SFObj(tempSF).Rdn - cont2 / 2)
						End If
						If game.Data.SFObj(tempSF).Rdn < game.Data.RuleVar(60) Then
							game.Data.SFObj(tempSF).Rdn = CInt(game.Data.RuleVar(60))
						End If
						If 0 > game.Data.SFObj(tempSF).Ap Then game.Data.SFObj(tempSF).Ap = 0
						If game.Data.SFTypeObj(tempUnit).unreliability > 0 And game.Data.Product = 6 Then
							cont2 = 0
							For cont1 = game.Data.SFObj(tempSF).Qty To 0 Step -1
								b = CInt(Math.Ceiling(game.Data.SFTypeObj(tempUnit).unreliability * game.EditObj.TempValue(map2).Value(x2, y2) / 10))
								If DrawMod.RandyNumber.Next(0, 1000) < b Then
									cont2 += 1
								End If
							Next
							If cont2 > 0 Then
								game.Data.SFObj(tempSF).Qty -= cont2
								If 0 > game.Data.SFObj(tempSF).Qty Then game.Data.SFObj(tempSF).Qty = 0
							End If
						End If
					End If
					' When the unit ended away from its start, entrenchment resets to the defence
					' bonus of the stop hex's landscape for this unit group. Any picture landscape
					' bonuses from Location and Location3 are added, and the initial entrenchment
					' is set to the same value.
					If game.EditObj.TempValue(map2).Value(x2, y2) >= 0 And (x2 <> x1 Or y2 <> y1 Or map2 <> map1) Then
						b = game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType
						cont2 = CInt(game.Data.LandscapeTypeObj(b).DefBonus(game.Data.SFTypeObj(tempUnit).UnitGroup))
						If game.Data.MapObj(map2).HexObj(x2, y2).Location > -1 Then
							If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location).Type).PictureLT > -1 Then
								cont2 += game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location).Type).PictureLT).DefBonus(game.Data.SFTypeObj(tempUnit).UnitGroup)
							End If
						End If
						If game.Data.MapObj(map2).HexObj(x2, y2).Location3 > -1 Then
							If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location3).Type).PictureLT > -1 Then
								cont2 += game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location3).Type).PictureLT).DefBonus(game.Data.SFTypeObj(tempUnit).UnitGroup)
							End If
						End If
						game.Data.SFObj(tempSF).CurrentEntrench = cont2
						game.Data.SFObj(tempSF).initialEntrench = game.Data.SFObj(tempSF).CurrentEntrench
					End If
				Next
			End If
			' The FreeCombat hex is cleared after every move, so it exempts fuel only for the move
			' that ends on it.
			game.Data.UnitObj(unr).FreeCombatX = -1
			game.Data.UnitObj(unr).FreeCombatY = -1
			game.Data.UnitObj(unr).FreeCombatMap = -1
			If game.Data.Product = 6 Then
				' Walks the list backwards so that removing an empty subformation does not skip
				' the next one.
				For d = game.Data.UnitObj(unr).SFCount To 0 Step -1
					tempSF = game.Data.UnitObj(unr).SFList(d)
					If game.Data.SFObj(tempSF).Qty < 1 Then
						game.Data.UnitObj(unr).RemoveSF(tempSF)
					End If
				Next
			End If
		Next


		unr = a

		' On a human turn without an immediate battle, CList is extended around the walked path. c
		' is 3, or rule 422 when rules 419 and 422 are both positive. The path's bounding box is
		' widened by c + 1 and clamped to map 0.
		If game.Data.RegimeObj(game.Data.Turn).AI = False And immediateBattleExecute = False Then
			c = 3

			If game.Data.RuleVar(419) > 0 Then
				If game.Data.RuleVar(422) > 0 Then
					c = CInt(Val(game.Data.RuleVar(422)))
				End If
			End If

			Dim minX As Integer = 9999
			Dim maxX As Integer = 0
			Dim minY As Integer = 9999
			Dim maxY As Integer = 0

			For d = 0 To MovePathfindTemp.CList.counter
				If MovePathfindTemp.CList.coord(d).x < minX Then
					minX = MovePathfindTemp.CList.coord(d).x
				End If
				If MovePathfindTemp.CList.coord(d).x > maxX Then
					maxX = MovePathfindTemp.CList.coord(d).x
				End If
				If MovePathfindTemp.CList.coord(d).y < minY Then
					minY = MovePathfindTemp.CList.coord(d).y
				End If
				If MovePathfindTemp.CList.coord(d).y > maxY Then
					maxY = MovePathfindTemp.CList.coord(d).y
				End If
			Next

			minX -= (c + 1)
			maxX += (c + 1)
			minY -= (c + 1)
			maxY += (c + 1)

			If minX < 0 Then
				minX = 0
			End If
			If maxX > game.Data.MapObj(0).MapWidth Then
				maxX = game.Data.MapObj(0).MapWidth
			End If
			If minY < 0 Then
				minY = 0
			End If
			If maxY > game.Data.MapObj(0).MapHeight Then
				maxY = game.Data.MapObj(0).MapHeight
			End If
			' Passes 0 to 3 fill rings outward from distance 0 and add each newly reached
			' neighbour to CList. A single scan per pass is enough because every hex at distance
			' cont1 was set in the previous pass. Pass 4 adds hexes that were never reached but
			' have a TempValue below 9999 or any TempAttack flag.
			For cont1 = 0 To 4
				For cont2 = 0 To game.Data.MapCounter
					For a = minX To maxX
						For b = minY To maxY
							' Runs only in pass 0: it adds box hexes on map 0 that lie within
							' distance c of any walked hex. tempSF and tempUnit serve as scratch
							' for the smallest distance.
							If cont1 = 0 And c > 0 Then
								tempSF = 999
								For d = 0 To MovePathfindTemp.CList.counter
									tempUnit = game.HandyFunctionsObj.Distance(a, b, 0, MovePathfindTemp.CList.coord(d).x, MovePathfindTemp.CList.coord(d).y, 0, c + 1)
									If tempUnit < tempSF Then
										tempSF = tempUnit
									End If
								Next

								If tempSF <= c Then
									MovePathfindTemp.CList.AddCoord(a, b, 0)
								End If
							End If
							If cont1 < 4 Then
								If cont1 = TempArea(cont2).Value(a, b) Then
									For d = 1 To 6
										Dim tempCoord As Coordinate
										tempCoord = game.HandyFunctionsObj.HexNeighbour(a, b, cont2, d)
										If tempCoord.onmap = True Then
											If cont1 + 1 < TempArea(tempCoord.map).Value(tempCoord.x, tempCoord.y) Then
												TempArea(tempCoord.map).Value(tempCoord.x, tempCoord.y) = cont1 + 1
												MovePathfindTemp.CList.AddCoord(tempCoord.x, tempCoord.y, tempCoord.map)
											End If
										End If
									Next
								End If
							Else
								If TempArea(cont2).Value(a, b) = 9999 Then
									e = 0
									If game.EditObj.TempValue(cont2).Value(a, b) < 9999 Then
										e = 1
									End If

									For d = 0 To 5
										If game.EditObj.TempAttack(cont2).Value(a, b, d) = True Then e = 1
									Next
									If e = 1 Then
										MovePathfindTemp.CList.AddCoord(a, b, cont2)
									End If
								End If
							End If
						Next
					Next

				Next
			Next
		End If

		' Fights the pending battle at once on AI turns or when immediateBattleExecute is set. An
		' interception brings in every unit from GetInterceptFireUnits, while a blocked move sends
		' the mover alone. The result from CombatClass.Init replaces the move result unless the
		' saved moveOrder is restored.
		If MovePathfindTemp.BattleUnit > -1 And (game.Data.RegimeObj(game.Data.Turn).AI = True Or immediateBattleExecute = True) Then
			game.TempCombat = New CombatClass(game, False)
			If MovePathfindTemp.BattleBreakContact = True Then
				game.TempCombat.breakContactFire = True
			End If
			Dim breakContactCoord As Coordinate
			breakContactCoord.x = MovePathfindTemp.BattleX
			breakContactCoord.y = MovePathfindTemp.BattleY
			breakContactCoord.map = MovePathfindTemp.BattleMap
			Dim moveOrder As OrderResult
			If immediateBattleExecute = True Then
				moveOrder = MovePathfindTemp
			End If
			If MovePathfindTemp.BattleIntercept = True Then
				game.EditObj.TempUnitList = game.HandyFunctionsObj.GetInterceptFireUnits(MovePathfindTemp.BattleUnit, MovePathfindTemp.BattleX, MovePathfindTemp.BattleY, 9999)
				MovePathfindTemp = game.TempCombat.Init(breakContactCoord, 1, game.EditObj.TempUnitList, 99, False, allowHistoryForOwnRegime, False)
			Else
				game.EditObj.TempUnitList = New UnitList
				game.EditObj.TempUnitList.add(MovePathfindTemp.BattleUnit, -1, -1, -1)
				MovePathfindTemp = game.TempCombat.Init(breakContactCoord, 1, game.EditObj.TempUnitList, 1, False, allowHistoryForOwnRegime, False)
			End If
			game.TempCombat.DoBattle()
			game.TempCombat.EndBattle()
			game.TempCombat = Nothing
			If immediateBattleExecute = True Then
				MovePathfindTemp = moveOrder
			End If

		End If

		' unr is checked against UnitCounter before the readiness rule and the card step run.
		If unr > game.Data.UnitCounter Then
			unr = -1
		End If
		If unr > -1 Then

			game.ProcessingObj.MaxReadinessRule(unr)
			' A conquest card on the last hex entered is played here when the previous owner is
			' AI; human owners got it through DoCardSlot during the walk.
			If game.Data.MapObj(map3).HexObj(x3, y3).CardUponConquest > -1 And (game.HandyFunctionsObj.HasUnitlandSF(unr) = True Or game.HandyFunctionsObj.HasUnitNavySF(unr) = True) Then
				If id > -1 Then
					If game.Data.RegimeObj(id).AI = True Then
						PlayCard(game.Data.MapObj(map3).HexObj(x3, y3).CardUponConquest)
					End If
				End If
			End If
		End If
		' Rule 843, when positive, names an event that is checked after every move.
		If game.Data.RuleVar(843) > 0 Then
			game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
		End If
		Return MovePathfindTemp
	End Function

End Class
