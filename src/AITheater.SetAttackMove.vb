' Picks one hex for the current front to attack and builds the ground, artillery and air orders
' for it, returning them as an AIMoveList. First it scores every hex whose Owner value is 2 inside
' the front's attack area and keeps the best hex that is not in any of the three pass lists. Next
' it derives the odds the attack must reach (requiredRatio) and a ceiling on how much force to
' stack (maxAttackStack). It then adds the cheapest suitable units one at a time, adds bombarding
' and adjacent artillery, emits orders when the odds are met, tries to attach air support, and
' finally sets the Score field. Matrix coordinates are turned into map coordinates with GetRealX
' for x and +Top for y. The method writes shared state: triedX/triedY, unit TempX/TempY, the
' scratch fields of ai.game.EditObj, and, in the siege case, entrenchment on game data.
Option Strict Off
Option Explicit On

Imports WindowsApplication1.DrawMod

Partial Public Class AITheater
	''' <summary>
	''' A hex is skipped as a target if it appears in passList, tempPassList or tryPassList (checked
	''' with mode 1). stimulateAttack is added to the defend score of each unit's own hex, so a
	''' higher value frees more units to attack, and it lowers the final Score by twice its value.
	''' forEncircled switches to bottleneck-based target scoring, drops the TroopsReach requirement
	''' and cuts the odds needed.
	''' </summary>
	Public Function SetAttackMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, stimulateAttack As Integer, Optional forEncircled As Boolean = False) As AIMoveList
		Dim strengthExcessRatio As Single
		Dim airAssigned As Boolean
		Dim lastArtCounter As Integer
		Dim foundX As Integer
		Dim foundY As Integer
		Dim lastAttackRatio As Single
		Dim lastParaCounter As Integer
		Dim loopNr As Integer
		Dim lastUnitCounter As Integer
		Dim tempA As Integer
		Dim tempB As Integer
		Dim tempC As Integer
		Dim unr As Integer
		Dim allocatedAir As Integer
		Dim airStackPts As Integer
		Dim artMoveX As Integer
		Dim artMoveY As Integer
		Dim fromCoord As Coordinate
		Dim bestUnitIndex As Integer
		Dim bestDirection As Integer
		Dim bestUnit As Integer
		Dim bombardPower As Integer
		Dim readinessSum As Integer
		Dim powerSum As Integer
		Dim moveUnit As Integer
		Dim paraRatio As Integer
		Dim bestScore As Integer
		Dim checkX As Integer
		Dim checkY As Integer
		Dim dirNr As Integer
		Dim dirNr2 As Integer
		Dim concBonus As Single
		Dim maxConcBonus As Single
		Dim softPerc As Integer
		Dim weightSum As Integer
		Dim hardPerc As Integer
		Dim requiredRatio As Single
		' This starting value is replaced with 12 at the top of each attempt before it is used.
		Dim maxAttackStack As Single = 3.0F
		Dim neighbourCoord As Coordinate
		Dim neighbourCoord2 As Coordinate
		Dim ownCount As Integer
		Dim occupiedCount As Integer
		Dim ownSides As Neighbours
		Dim ownSides2 As Neighbours
		Dim reachCount As Integer
		Dim attempt As Integer
		Dim airPowerTotal As Integer
		Dim airRange As Integer
		Dim targetX As Integer
		Dim targetY As Integer
		Dim tryAir As Boolean
		Dim artList As SimpleList
		Dim attackImportance As Integer
		Dim chosenUnit As Integer
		Dim bestCost As Integer
		Dim adjArtX As Integer
		Dim adjArtY As Integer
		Dim concentricNow As Single
		Dim concentricWith As Single
		Dim attackRatio As Single
		Dim totalRatio As Single
		Dim attackPower As Integer
		Dim totalAttackPower As Integer
		Dim directAttackPower As Integer
		Dim attackStackPts As Integer
		Dim paraList As SimpleList
		Dim enemyAttacks As Integer
		Dim enemyMaxAttacked As Integer
		Dim enemyQty As Integer
		Dim defenderPower As Integer
		Dim defenderDirectPower As Integer
		Dim defenderStackPts As Integer
		Dim adjArtPower As Integer
		Dim ownAttacks As Integer
		Dim ownQty As Integer
		Dim facing As Integer
		Dim frontNr As Integer
		Dim neighbourHex As Coordinate
		Dim isolated As Boolean
		Dim removeNr As Integer
		Dim side As Integer
		Dim siegeUnitNr As Integer
		Dim maxStackPrognosis As Integer
		Dim addedUnit As Boolean
		Dim valid As Boolean
		Dim useAir As Boolean
		Dim airOk As Boolean
		Dim defendScore As Integer
		Dim riverType As Integer
		Dim stackAfter As Integer
		Dim adjArtList As SimpleList
		Dim allocatedPower As Integer(,)
		Dim newMove As AIMove
		Dim unitPower As Integer
		Dim cost As Integer
		Dim allocatedStack As Integer(,)
		Dim ratioMod As Single
		Dim chosenUnitList As UnitList
		Dim airUnit As Integer
		Dim unitX As Integer
		Dim unitY As Integer
		Dim siegeSf As Integer
		Dim siegeSfNr As Integer
		Dim siegeUnit As Integer
		Dim nextHex As Coordinate
		Dim combatMod As Single
		Dim sfNr As Integer
		Dim powerPts As Integer
		Dim moveType As Integer
		Dim landscape As Integer
		Dim seededRandom As Random
		Dim seed As Integer
		Dim fromHex As Coordinate
		Dim extraAp As Integer
		Dim topMoveType As Integer
		Dim topLandscape As Integer
		Dim artRange As Integer
		Dim artMinDistance As Integer
		Dim adjArtRange As Integer
		Dim excess As Single
		Dim excess2 As Single
		Dim directRatio As Single
		Dim requiredDirect As Single
		Dim moveNr As Integer
		Dim avgReadiness As Single
		Dim airMod As Single
		Dim airX As Integer
		Dim airY As Integer

		' MoveList is a class field, so the returned list is the same object the field still holds
		' afterwards. Score is written only when at least one move was produced.
		MoveList = New AIMoveList
		requiredRatio = 1.5F
		paraRatio = 0

		' Cleared here and set to the chosen target once planning starts, so -1 shows that no hex
		' passed the scan.
		triedX = -1
		triedY = -1

		' Rejected hexes are given -9999999, which is below this start value, so they can never
		' become the best hex.
		bestScore = -999999
		For checkX = 0 To Width
			For checkY = 0 To Height
				If Owner.Value(checkX, checkY) = 2 Then
					' A hex counts only if it is in this front's attack area and either encircled
					' mode is on or own troops can reach it.
					If FrontAreaForAttack.Value(checkX, checkY) = front.FrontID And (forEncircled Or TroopsReach.Value(checkX, checkY) > 0) Then
						If Not forEncircled Then
							' Normal scoring adds attack opportunity and attack importance, then
							' divides by one plus the terrain's temporary defense bonus as a
							' fraction. Example: 300 on terrain with bonus 50 becomes 300 / 1.5 =
							' 200.
							tempA = HexAttackOpportunity(checkX, checkY)
							tempB = HexAttackImportance(checkX, checkY)
							tempA += tempB
							If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(checkX), checkY + Top).LandscapeType).TempDefenseBonus > 0 Then
								tempA = CInt(tempA / (1.0 + ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(checkX), checkY + Top).LandscapeType).TempDefenseBonus / 100))
							End If

							' Weighs how far the target is already flanked. Each of the six map
							' neighbours counts as occupied when it has any regime and as own when
							' it belongs to the regime whose turn it is.
							If ai.VAR_EMPHASIS_FOR_CONCENTRIC And troopsstrength.Value(checkX, checkY) > 0 Then
								ownSides = New Neighbours
								ownCount = 0
								occupiedCount = 0
								For dirNr = 0 To 5
									neighbourCoord = ai.TempHexNeighbour(GetRealX(checkX), checkY + Top, dirNr)
									If neighbourCoord.onmap Then
										If ai.game.Data.MapObj(0).HexObj(neighbourCoord.x, neighbourCoord.y).Regime <> -1 Then
											occupiedCount += 1
										End If
										If ai.game.Data.MapObj(0).HexObj(neighbourCoord.x, neighbourCoord.y).Regime = ai.game.Data.Turn Then
											ownSides.data(dirNr) = 1
											ownCount += 1
										End If
									End If
								Next
								concBonus = ai.game.HandyFunctionsObj.GetConcentricBonus(ownSides, False, True)
								' Only a positive score is multiplied, so a negative score is not
								' pushed further down by the bonus.
								If tempA > 0 And concBonus > 1 Then
									tempA = CInt(tempA * concBonus)
								End If
								If occupiedCount > 0 Then
									' Share of occupied neighbours that are own. Example: 1 own
									' out of 4 occupied gives 0.25, which falls in the 0.3 band
									' and cuts the score to 52%. With no own neighbours the score
									' keeps only 15%.
									concBonus = ownCount / occupiedCount
									If concBonus <= 0 Then
										tempA = CInt(tempA * 0.15)
									ElseIf concBonus <= 0.2F Then
										tempA = CInt(tempA * 0.3)
									ElseIf concBonus <= 0.3F Then
										tempA = CInt(tempA * 0.52)
									ElseIf concBonus <= 0.4F Then
										tempA = CInt(tempA * 0.75)
									End If
								End If
							End If

							' For each neighbour held by another regime, measures how surrounded
							' that neighbour is by own hexes and keeps the largest concentric
							' bonus. This favours targets next to enemy hexes that are already
							' pocketed.
							If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC And troopsstrength.Value(checkX, checkY) > 0 Then
								maxConcBonus = 1.0F
								For dirNr = 0 To 5
									neighbourCoord = ai.TempHexNeighbour(GetRealX(checkX), checkY + Top, dirNr)
									If neighbourCoord.onmap AndAlso ai.game.Data.MapObj(0).HexObj(neighbourCoord.x, neighbourCoord.y).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(neighbourCoord.x, neighbourCoord.y).Regime <> -1 Then
										ownSides2 = New Neighbours
										For dirNr2 = 0 To 5
											neighbourCoord2 = ai.TempHexNeighbour(neighbourCoord.x, neighbourCoord.y, dirNr2)
											If neighbourCoord2.onmap AndAlso ai.game.Data.MapObj(0).HexObj(neighbourCoord2.x, neighbourCoord2.y).Regime = ai.game.Data.Turn Then
												ownSides2.data(dirNr2) = 1
											End If
										Next
										concBonus = ai.game.HandyFunctionsObj.GetConcentricBonus(ownSides2, False, True)
										If concBonus > maxConcBonus Then
											maxConcBonus = concBonus
										End If
									End If
								Next
								If tempA > 0 And maxConcBonus > 1 Then
									' Example: score 200 with a best bonus of 1.5 gives 300 + 50 =
									' 350.
									tempA = CInt(tempA * maxConcBonus) + CInt((maxConcBonus - 1) * 100)
								End If
							End If
							' These supply penalties stack. A hex past all three thresholds loses
							' 250 + 110 + 40 = 400.
							If friendlySupplyIdeal.Value(checkX, checkY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
								tempA -= 250
							End If
							If friendlySupplyIdeal.Value(checkX, checkY) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
								tempA -= 110
							End If
							If friendlySupplyIdeal.Value(checkX, checkY) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
								tempA -= 40
							End If
						Else
							' Encircled scoring adds 200 for each point of own-front bottleneck
							' value, then divides by the square root of own battle stack already
							' in the hex. Example: a stack of 4 halves the score.
							tempA = HexAttackOpportunity(checkX, checkY)
							tempA += FriendlyBottleneckIdealOwnFrontOnly.Value(checkX, checkY) * 200
							If map.HexObj(GetRealX(checkX), checkY + Top).BattleStack(ai.game.Data.Turn) > 0 Then
								tempA = CInt(tempA / Math.Sqrt(map.HexObj(GetRealX(checkX), checkY + Top).BattleStack(ai.game.Data.Turn)))
							End If

							'check if at least somebody can come up here
							reachCount = 0
							' Counts the front units that could reach the hex, either by attacking
							' from some direction or by moving in. Exit For makes sure each unit
							' is counted once.
							For loopNr = 0 To front.units.counter
								unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopNr))
								If unr > -1 Then
									For dirNr = 0 To 5 'direction
										If ai.game.HandyFunctionsObj.GetLowestAp(unr, False) >= MoveCostAttack(loopNr, dirNr).Value(checkX, checkY) Then
											reachCount += 1
											Exit For
										ElseIf ai.game.HandyFunctionsObj.GetLowestAp(unr, False) >= MoveCostMove(loopNr).Value(checkX, checkY) Then
											reachCount += 1
											Exit For
										End If
									Next
								End If
							Next
							If reachCount > 0 Then
								' Example: 3 units able to reach multiply the score by 1.5. With
								' no unit able to reach, the hex is rejected.
								tempA = CInt(tempA * reachCount / 2)
							Else
								tempA = -9999999
							End If
						End If
					ElseIf airforcesPresent > 0 Then
						If FrontAreaForAttack.Value(checkX, checkY) = front.FrontID And Not forEncircled And TroopsReach.Value(checkX, checkY) <= 0 Then
							If troopsstrength.Value(checkX, checkY) > 0 Then
								If Not ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(checkX), checkY + Top).LandscapeType).IsSea Then
									tempA = airforcesPresent
									tempB = HexAttackImportance(checkX, checkY)
									tempA += tempB
									tempA += CInt(Math.Sqrt(troopsstrength.Value(checkX, checkY)) * 2)
									tempA += 20
								Else
									tempA = -9999999
								End If
							Else
								tempA = -9999999
							End If
						Else
							tempA = -9999999
						End If
					Else
						tempA = -9999999
					End If
					'not at war
					If ai.map.HexObj(GetRealX(checkX), checkY + Top).Location > -1 Or ai.map.HexObj(GetRealX(checkX), checkY + Top).UnitCounter > -1 Then
						If ai.CustomCalls.TargetRegimeRelationIsActuallyNotWar(ai.game.Data.Turn, ai.map.HexObj(GetRealX(checkX), checkY + Top).Regime, False) Then
							tempA = -9999999
						End If
					End If

					' The comparison is strict, so on a tie the first hex in the x-then-y scan
					' order wins.
					If tempA > bestScore Then
						If Not passList.Exists(checkX, checkY, 1) Then
							If Not tempPassList.Exists(checkX, checkY, 1) Then
								If Not tryPassList.Exists(checkX, checkY, 1) Then
									bestScore = tempA
									foundX = checkX
									foundY = checkY
								End If
							End If
						End If
					End If
				End If
			Next
		Next

		airAssigned = False
		' Planning starts only when the best score is zero or above. Otherwise MoveList stays
		' empty and is returned as it is.
		If bestScore > -1 Then
			' attempt is decremented at the end of each pass, and a pass that commits an attack
			' sets it to -1 first. The loop repeats only while attempt stays at 1 or above.
			attempt = 1
			Do
				isolated = False
				tempA = 0
				' Counts the neighbours inside the matrix that share the target's Owner value. If
				' there are none and enemy supply there is below the 25% range, the target is
				' treated as isolated.
				For side = 1 To 6
					neighbourHex = ai.game.HandyFunctionsObj.HexNeighbour(foundX, foundY, 0, side)
					If neighbourHex.onmap And neighbourHex.x <= Width And neighbourHex.y <= Height Then
						If Owner.Value(foundX, foundY) = Owner.Value(neighbourHex.x, neighbourHex.y) Then
							tempA += 1
						End If
					End If
				Next
				If tempA = 0 Then
					If ai.enemySupplyMatrix.Value(GetRealX(foundX), foundY + Top) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
						isolated = True
						' Siege simulation caps the entrenchment of every subformation in an
						' isolated coastal location. This writes straight into game data, so the
						' cap remains after the method returns.
						If ai.VAR_SIEGE_SIMULATION AndAlso ai.game.Data.MapObj(0).HexObj(GetRealX(foundX), foundY + Top).Location > -1 AndAlso ai.game.HandyFunctionsObj.IsHexNextToSea(GetRealX(foundX), foundY + Top, 0) Then
							For siegeUnitNr = 0 To ai.game.Data.MapObj(0).HexObj(GetRealX(foundX), foundY + Top).UnitCounter
								siegeUnit = ai.game.Data.MapObj(0).HexObj(GetRealX(foundX), foundY + Top).UnitList(siegeUnitNr)
								For siegeSfNr = 0 To ai.game.Data.UnitObj(siegeUnit).SFCount
									siegeSf = ai.game.Data.UnitObj(siegeUnit).SFList(siegeSfNr)
									If ai.game.Data.SFObj(siegeSf).CurrentEntrench > ai.VAR_SIEGE_SIMULATION_MAX_ENTR Then
										ai.game.Data.SFObj(siegeSf).CurrentEntrench = ai.VAR_SIEGE_SIMULATION_MAX_ENTR
									End If
								Next
							Next
						End If
					End If
				End If

				' This bonus raises bestScore, which feeds into the final Score.
				If enemySupply.Value(foundX, foundY) < 999 Then
					bestScore += 100
				End If
				triedX = foundX
				triedY = foundY
				' These are the base limits before stance, front strength, terrain, bottleneck,
				' supply and mode adjustments.
				maxAttackStack = 12.0F
				requiredRatio = 2.75F

				' In stance 2 the base is 4.0 and then moves with AverageStrength. Example:
				' strength 3.6 lowers it by 0.4 to 3.6. Strength 2.0 raises it by 1.5 to 5.5.
				If front.Stance = 2 Then
					requiredRatio = 4.0F
					If front.AverageStrength > 4.1 Then
						requiredRatio -= 1
					ElseIf front.AverageStrength > 3.8 Then
						requiredRatio -= 0.75F
					ElseIf front.AverageStrength > 3.5 Then
						requiredRatio -= 0.4F
					ElseIf front.AverageStrength > 3.1 Then
						requiredRatio -= 0.2F
					ElseIf front.AverageStrength > 2.8 Then
						requiredRatio += 0
					ElseIf front.AverageStrength > 2.5 Then
						requiredRatio += 0.5F
					ElseIf front.AverageStrength > 2.3 Then
						requiredRatio += 0.75F
					ElseIf front.AverageStrength > 2.1 Then
						requiredRatio += 1
					ElseIf front.AverageStrength > 1.8 Then
						requiredRatio += 1.5F
					Else
						requiredRatio += 2.0F
					End If
				End If
				' In stance 3 the base is 3.1, plus up to 0.6 for weaker fronts. The block that
				' follows adds 0.25 or 0.5 unless the all-out mode is 2.
				If front.Stance = 3 Then
					requiredRatio = 3.1F
					If front.AverageStrength > 3.25 Then
						requiredRatio -= 0
					ElseIf front.AverageStrength > 3.1 Then
						requiredRatio += 0.15F
					ElseIf front.AverageStrength > 2.9 Then
						requiredRatio += 0.3F
					ElseIf front.AverageStrength > 2.75 Then
						requiredRatio += 0.45F
					Else
						requiredRatio += 0.6F
					End If
				End If
				If front.Stance = 3 Then
					If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE <> 2 Then
						If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 Then
							requiredRatio += 0.25F
						Else
							requiredRatio += 0.5F
						End If
					End If
				End If
				' Later attempts allow a larger stack but demand better odds.
				If attempt = 3 Then
					maxAttackStack = maxAttackStack * 3.0F
					requiredRatio = requiredRatio * 2.0F
				ElseIf attempt = 2 Then
					maxAttackStack = maxAttackStack * 2.0F
					requiredRatio = requiredRatio * 1.66
				End If

				' Below 0.33 and between 0.33 and 1.33 nothing changes. Higher unit-count ratios
				' scale the stack up and the needed odds down, but only in stance 3. Example: 2.5
				' gives stack ×1.4 and ratio ×0.85.
				If front.UnitCountRatio >= 0.33 Then
					If front.UnitCountRatio < 0.66 Then
					ElseIf front.UnitCountRatio < 1.33 Then
					ElseIf front.UnitCountRatio < 1.6 And front.Stance = 3 Then
						maxAttackStack = maxAttackStack * 1.2
						requiredRatio = requiredRatio * 0.95
					ElseIf front.UnitCountRatio < 2.1 And front.Stance = 3 Then
						maxAttackStack = maxAttackStack * 1.3
						requiredRatio = requiredRatio * 0.9
					ElseIf front.UnitCountRatio < 3.2 And front.Stance = 3 Then
						maxAttackStack = maxAttackStack * 1.4
						requiredRatio = requiredRatio * 0.85
					ElseIf front.UnitCountRatio < 5.0F And front.Stance = 3 Then
						maxAttackStack = maxAttackStack * 1.5
						requiredRatio = requiredRatio * 0.8
					ElseIf front.Stance = 3 Then
						maxAttackStack = maxAttackStack * 1.75
						requiredRatio = requiredRatio * 0.7
					End If
				End If
				If front.Stance = 3 Then
					If front.AverageStrength >= 4.66 Then
						requiredRatio = requiredRatio * 0.66
					ElseIf front.AverageStrength >= 4.3 Then
						requiredRatio = requiredRatio * 0.75
					ElseIf front.AverageStrength >= 4.1 Then
						requiredRatio = requiredRatio * 0.85
					End If
				End If
				' Outside stance 3, any terrain defense bonus above 50 raises the needed odds.
				' Example: bonus 100 adds (100-50)/200 = 25% to requiredRatio.
				If front.Stance <> 3 Then
					If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(foundX), foundY + Top).LandscapeType).TempDefenseBonus > 0 Then
						requiredRatio += requiredRatio * (Math.Max(ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(foundX), foundY + Top).LandscapeType).TempDefenseBonus - 50, 0) / 200)
					End If
				End If

				'adjust if bottleneck
				If front.Stance = 3 Then
					' Bottleneck values enlarge the stack limit and lower the needed odds. The
					' strong-front branch uses larger ratio factors. Example in the other branch:
					' an own-front bottleneck of 50 cuts requiredRatio by 0.2×0.5 = 10% and grows
					' maxAttackStack by 0.05×50/30, about 8%.
					If ai.VAR_ZONES_TYPE = 1 And front.AverageStrength >= 4.2 Then
						maxAttackStack += maxAttackStack * 0.05 * (FriendlyBottleneckIdealOwnFrontOnly.Value(foundX, foundY) / 30)
						requiredRatio -= requiredRatio * 0.4 * (FriendlyBottleneckIdealOwnFrontOnly.Value(foundX, foundY) / 100)
						maxAttackStack += maxAttackStack * 0.05 * (FriendlyBottleneckIdeal.Value(foundX, foundY) / 30)
						requiredRatio -= requiredRatio * 0.3 * (FriendlyBottleneckIdeal.Value(foundX, foundY) / 50)
					Else
						maxAttackStack += maxAttackStack * 0.05 * (FriendlyBottleneckIdealOwnFrontOnly.Value(foundX, foundY) / 30)
						requiredRatio -= requiredRatio * 0.2 * (FriendlyBottleneckIdealOwnFrontOnly.Value(foundX, foundY) / 100)
						maxAttackStack += maxAttackStack * 0.05 * (FriendlyBottleneckIdeal.Value(foundX, foundY) / 30)
						requiredRatio -= requiredRatio * 0.15 * (FriendlyBottleneckIdeal.Value(foundX, foundY) / 50)
					End If
				Else
					' Outside stance 3 the same bottleneck terms apply with half the stack factor
					' and smaller ratio factors.
					maxAttackStack += maxAttackStack * 0.025 * (FriendlyBottleneckIdealOwnFrontOnly.Value(foundX, foundY) / 30)
					requiredRatio -= requiredRatio * 0.1 * (FriendlyBottleneckIdealOwnFrontOnly.Value(foundX, foundY) / 100)
					maxAttackStack += maxAttackStack * 0.025 * (FriendlyBottleneckIdeal.Value(foundX, foundY) / 30)
					requiredRatio -= requiredRatio * 0.075 * (FriendlyBottleneckIdeal.Value(foundX, foundY) / 50)
				End If
				' Targets with enemySupply of 999 or more need fewer odds: half in stance 3, 70%
				' otherwise.
				If front.Stance = 3 Then
					If enemySupply.Value(foundX, foundY) >= 999 Then
						requiredRatio = requiredRatio * 0.5
					End If
				Else
					If enemySupply.Value(foundX, foundY) >= 999 Then
						requiredRatio = requiredRatio * 0.7
					End If
				End If

				If forEncircled Then
					requiredRatio /= 4.0F
				End If

				' This floor is applied before the isolated, global, custom, strength-matrix and
				' offensive-zone factors, so those can still take the value below 0.5.
				If requiredRatio < 0.5 Then
					requiredRatio = 0.5F
				End If

				' An isolated target replaces every adjustment above with fixed values.
				If isolated Then
					requiredRatio = 1.5F
					maxAttackStack = 16.0F
				End If

				If ai.VAR_MODIFY_MINIMUM_ATTACK > 0 Then
					requiredRatio = requiredRatio * ai.VAR_MODIFY_MINIMUM_ATTACK
				End If

				If ai.CustomCalls.HasCustumCalls() Then
					' The custom rule receives the real map coordinates and the current ratio, and
					' returns a factor to multiply by.
					requiredRatio = requiredRatio * ai.CustomCalls.CustomRuleTheater_MinimalAttackModifier(GetRealX(foundX), foundY + Top, requiredRatio)
				End If

				If ai.VAR_STRENGTH_MOD_IS_ALSO_COMBAT_ADV_MOD Then
					If ai.VAR_MATRIX_STRENGTH.Value(GetRealX(foundX), foundY + Top) <> 100 Then
						' Example: a strength-matrix value of 80 lowers the needed odds to 80%.
						requiredRatio = requiredRatio * ai.VAR_MATRIX_STRENGTH.Value(GetRealX(foundX), foundY + Top) / 100.0F
					End If
				End If
				If front.OffensiveZone > 0 Then
					If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 Then
						requiredRatio *= 0.85F
						maxAttackStack *= 0.7F
					ElseIf ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 Then
						requiredRatio *= 0.6F
						maxAttackStack *= 0.5F
					End If
				End If
				' Keeps the stack ceiling at least 2 above the needed odds, so the unit loop has
				' room to pass requiredRatio before it stops.
				If maxAttackStack <= requiredRatio + 2.0F Then
					maxAttackStack = requiredRatio + 2.0F
				End If

				' Compresses both limits toward small values. Example: requiredRatio 2.75 becomes
				' 0.75 + 2.0×0.33 = 1.41, and maxAttackStack 12 becomes 1.5 + 10.5×0.4 = 5.7.
				If requiredRatio > 0.75F Then
					requiredRatio = 0.75F + (requiredRatio - 0.75F) * 0.33F
				End If
				If maxAttackStack > 1.5F Then
					maxAttackStack = 1.5F + (maxAttackStack - 1.5F) * 0.4F
				End If

				chosenUnitList = New UnitList
				artList = New SimpleList
				paraList = New SimpleList
				adjArtList = New SimpleList
				defenderPower = troopsstrength.Value(foundX, foundY)
				' allocatedPower is indexed by the hex a unit leaves and allocatedStack by the hex
				' it moves to. Both are fresh for each attempt and let later candidates see the
				' units already committed.
				allocatedPower = New Integer(Width, Height) {}
				allocatedStack = New Integer(Width, Height) {}
				totalAttackPower = 0
				totalRatio = 0
				defenderPower = 0
				defenderDirectPower = 0
				defenderStackPts = 0
				enemyAttacks = 0
				enemyMaxAttacked = 0
				enemyQty = 0
				ownQty = 0
				ownAttacks = 0
				attackPower = 0
				directAttackPower = 0
				attackRatio = 0

				'defense of the attacked hex
				For loopNr = 0 To ai.map.HexObj(GetRealX(foundX), foundY + Top).UnitCounter
					' Builds each defender's effective power. The base is scaled by supply use,
					' experience, entrenchment, readiness and defensive modifier, plus extra
					' stance-3 terms. Example: base 100 with SupplyConsume 100, XP 30 and
					' entrenchment 60 outside stance 3 goes 100, 200, 400, and stays 400 at
					' readiness 100 with modifier 0.
					unr = ai.map.HexObj(GetRealX(foundX), foundY + Top).UnitList(loopNr)
					tempA = ai.game.Data.UnitObj(unr).TempUnitPowerWithoutMatrixAbs
					tempA = CInt(tempA * 0.1) + CInt(tempA * 0.9 * ai.game.Data.UnitObj(unr).SupplyConsume / 100)
					tempA = CInt(tempA * 1.0) + CInt(tempA * 1 * ai.game.HandyFunctionsObj.GetAverageXp(unr) / 30)
					If front.FrontType = 12 Then
					ElseIf front.Stance = 3 Then
						' Front type 12 ignores entrenchment. Stance 3 weighs it less than the
						' other stances.
						tempA += CInt(tempA * ai.game.HandyFunctionsObj.GetAverageEntrench(unr) / 85)
					Else
						tempA += CInt(tempA * ai.game.HandyFunctionsObj.GetAverageEntrench(unr) / 60)
					End If
					tempA = CInt(tempA * 0.35 + tempA * 0.65 * ai.game.HandyFunctionsObj.GetAverageRdn(unr) / 100)
					tempA = CInt(tempA * 0.1 + tempA * 0.9 * (GetAverageDefensiveMod2(unr) + 100) / 100)
					If front.Stance = 3 Then
						tempA = CInt(tempA * 0.22 + tempA * 0.75 * (GetAverageDefensiveMod2(unr) + 100) / 100)
						tempA = CInt(tempA * 0.5 + tempA * 0.5 * ai.game.HandyFunctionsObj.GetAverageRdn(unr) / 100)
						tempB = ai.game.HandyFunctionsObj.GetAverageMor(unr)
						If tempB < 40 Then
							' Morale below 40 scales power toward a third of its value. Example:
							' morale 20 keeps 0.33 + 0.33 = 66%.
							tempA = CInt(tempA * 0.33 + tempB * tempA * 0.66 / 40)
						End If
					End If

					If Not ai.game.Data.UnitObj(unr).IsHQ And ai.game.Data.UnitObj(unr).HQ > -1 Then
						tempA += CInt(tempA * ai.game.HandyFunctionsObj.GetRealHqCombatImprovementPercentage(ai.game.Data.UnitObj(unr).HQ) / 100 * (ai.game.HandyFunctionsObj.Gethqpow(unr, False) / 100))
					End If

					' Units with no land subformation add no defensive power, but their stack
					' points and subformation counts are still summed below.
					If Not ai.game.HandyFunctionsObj.HasUnitlandSF(unr) Then
						tempA = 0
					End If

					defenderPower += tempA
					defenderDirectPower += CInt(tempA * GetUnitDirectRangeModifier(unr, 1))
					defenderStackPts += ai.game.HandyFunctionsObj.GetUnitStackPts(unr)
					For tempB = 0 To ai.game.Data.UnitObj(unr).SFCount
						tempC = ai.game.Data.UnitObj(unr).SFList(tempB)
						' These totals are compared later with the attacker's own quantity and
						' attacks, to scale the odds and to stop piling on units.
						enemyQty += ai.game.Data.SFObj(tempC).Qty
						enemyAttacks += ai.game.Data.SFObj(tempC).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(tempC).Type).Attacks
						enemyMaxAttacked += ai.game.Data.SFObj(tempC).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(tempC).Type).MaxAttacked
					Next
				Next
				' An overstacked hex counts only its share within the regular stack limit.
				' Example: limit 10 and stack 20 halve defenderPower and multiply requiredRatio by
				' 0.75.
				If defenderStackPts > ai.VAR_HEX_STACK_REGULAR Then
					defenderPower = CInt(defenderPower * ai.VAR_HEX_STACK_REGULAR / defenderStackPts)
					requiredRatio = requiredRatio * 0.5 + requiredRatio * 0.5 * ai.VAR_HEX_STACK_REGULAR / defenderStackPts
				End If

				If enemySupply.Value(foundX, foundY) >= 999 And front.Stance = 3 Then
					If front.AverageStrength >= 4.5 Then
						requiredRatio = requiredRatio * 0.5
					ElseIf front.AverageStrength >= 4.2 Then
						requiredRatio = requiredRatio * 0.66
					Else
						requiredRatio = requiredRatio * 0.78
					End If
				End If

				' A strength modifier between 1 and 99 scales the part of requiredRatio above 0.5
				' and shrinks the stack ceiling, but never below half. Example: modifier 60 turns
				' ratio 1.5 into 1.1 and stack 5 into 4.
				If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
					If requiredRatio > 0.5F Then
						requiredRatio = 0.5F + (requiredRatio - 0.5F) * front.strengthModifier / 100.0F
					End If
					maxAttackStack = Math.Max(maxAttackStack / 2.0F, CSng(maxAttackStack * ((front.strengthModifier + 100) / 2 / 100)))
				End If

				' Counting starts from own battle stack already in the target hex.
				attackStackPts = ai.map.HexObj(GetRealX(foundX), foundY + Top).BattleStack(ai.game.Data.Turn)

				' Greedy selection. Each pass scores every unchosen front unit in all six attack
				' directions, adds the cheapest valid one, and repeats until nothing is added or a
				' limit below clears addedUnit.
				Do
					addedUnit = False
					bestCost = 99999
					For loopNr = 0 To front.units.counter
						unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopNr))
						If unr > -1 Then
							unitX = GetMatrixX(ai.game.Data.UnitObj(unr).X)
							unitY = ai.game.Data.UnitObj(unr).Y - Top
							If Not chosenUnitList.CheckIfPresent(unr) And unitX >= 0 And unitY >= 0 And unitX <= Width And unitY <= Height Then
								For dirNr = 0 To 5 'direction
									' Units of TempCategory 5 or 2 are never picked. A unit
									' qualifies only if its lowest AP covers the attack cost from
									' that direction.
									If Not (ai.game.Data.UnitObj(unr).TempCategory = 5 Or ai.game.Data.UnitObj(unr).TempCategory = 2) And ai.game.HandyFunctionsObj.GetLowestAp(unr, False) >= MoveCostAttack(loopNr, dirNr).Value(foundX, foundY) Then
										If Not (ai.game.Data.UnitObj(unr).TempProtector And defenderPower <= 1 And retreatBackup.Value(foundX, foundY) <> 25) Then
											' Lower cost is better. Each already chosen unit with
											' the same Historical value takes 16 off, which
											' favours attacking together with related units.
											cost = 20 + MoveCostAttack(loopNr, dirNr).Value(foundX, foundY)
											cost -= 16 * CountUnitsWithSameHistoricalPresent(ai.game.Data.UnitObj(unr).Historical, chosenUnitList)

											If enemyDistance.Value(unitX, unitY) > 1 Then
												' Example: a unit 3 hexes from the enemy pays 0.5 +
												' 0.5/3, about 67% of the cost.
												cost = CInt(cost * 0.5 + cost * 0.5 / enemyDistance.Value(unitX, unitY))
											End If

											' Readiness divides twice, so its effect is squared.
											' Example: readiness 50 multiplies cost by 4, and
											' SupplyConsume 50 doubles it again.
											cost = CInt(cost / (ai.game.HandyFunctionsObj.GetAverageRdn(unr) / 100))
											cost = CInt(cost / (ai.game.HandyFunctionsObj.GetAverageRdn(unr) / 100))
											cost = CInt(cost / (ai.game.Data.UnitObj(unr).SupplyConsume / 100))
											cost = CInt(cost * 0.1 + cost * 0.9 / ((100 + GetAverageOffensiveMod2(unr)) / 100))

											nextHex = ai.game.HandyFunctionsObj.HexNeighbour(foundX, foundY, 0, dirNr + 1)
											If nextHex.onmap And nextHex.x <= Width And nextHex.y <= Height Then
												' AP left after moving into the neighbouring hex,
												' clamped to 20..50, divides the cost as a fraction
												' of 50. Example: 20 AP left multiplies cost by 2.5.
												cost = CInt(cost / (Math.Max(20, Math.Min(50, ai.game.HandyFunctionsObj.GetLowestAp(unr, False) - MoveCostMove(loopNr).Value(nextHex.x, nextHex.y))) / 50))
											End If

											' Protector units cost 20 times more and are ruled out
											' entirely unless they stand next to the target.
											If ai.game.Data.UnitObj(unr).TempProtector Then
												cost *= 20
												If ai.game.HandyFunctionsObj.Distance(foundX, foundY, 0, unitX, unitY, 0, 9999) > 1 Then
													cost = 99999999
												End If
											End If

											' combatMod becomes the PowerPts-weighted average
											' attack modifier against the target's landscape,
											' inverted and squared. Example: an average of 0.8
											' gives 1.25², about 1.56, as a cost multiplier.
											combatMod = 0
											powerPts = 0
											For sfNr = 0 To ai.game.Data.UnitObj(unr).SFCount
												combatMod += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(unr).SFList(sfNr)).Type).CombatModAtt(ai.game.Data.MapObj(0).HexObj(GetRealX(foundX), foundY + Top).LandscapeType) * ai.game.Data.SFObj(ai.game.Data.UnitObj(unr).SFList(sfNr)).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(unr).SFList(sfNr)).Type).PowerPts
												powerPts += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(unr).SFList(sfNr)).Type).PowerPts * ai.game.Data.SFObj(ai.game.Data.UnitObj(unr).SFList(sfNr)).Qty
											Next
											combatMod /= powerPts
											combatMod = 1.0F / combatMod
											combatMod = combatMod ^ 2
											cost = CInt(cost * combatMod)

											If combatMod <= 1.0F Then
												cost -= CInt(100.0F * UnitOffensiveModifier(unr))
											End If

											' EditObj.TempUnitList serves as scratch input for the
											' concentric prognosis, taken with and without this
											' unit attacking from dirNr. It is emptied afterwards,
											' but the Target and Order coordinates stay set.
											ai.game.EditObj.TempUnitList = New UnitList
											For tempC = 0 To chosenUnitList.counter
												ai.game.EditObj.TempUnitList.add(chosenUnitList.unr(tempC), -1, chosenUnitList.data2(tempC), -1)
											Next
											ai.game.EditObj.TargetX = GetRealX(foundX)
											ai.game.EditObj.TargetY = foundY + Top
											ai.game.EditObj.OrderX = GetRealX(foundX)
											ai.game.EditObj.OrderY = foundY + Top
											concentricNow = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(True, True)
											ai.game.EditObj.TempUnitList.add(unr, -1, dirNr, -1)
											concentricWith = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(True, True)
											ai.game.EditObj.TempUnitList = New UnitList

											If concentricWith > concentricNow Then
												' Example: a concentric gain of 0.2 cuts cost by
												' 40%. Gains above 0.5 remove more than the whole
												' cost, so the result can be negative.
												cost -= CInt(cost * (Math.Min(90.0F, (concentricWith - concentricNow) * 100.0F) / 50.0F))
											End If

											' Top units on easy terrain (move cost 33 or less) are
											' halved in cost and then divided again by the
											' stimulus band. Example: stimulus 150 divides by 2
											' and then by 2.5, so by 5 in all.
											If ai.VAR_TOPUNIT_STIMULUS > 0 Then
												moveType = ai.game.Data.UnitObj(unr).TempType
												If moveType > -1 And ai.game.Data.UnitObj(unr).TempTopUnit Then
													moveType = ai.game.Data.SFTypeObj(moveType).MoveType
													landscape = ai.game.Data.MapObj(0).HexObj(GetRealX(foundX), foundY + Top).LandscapeType
													If ai.game.Data.LandscapeTypeObj(landscape).MoveCost(moveType) <= 33 Then
														cost = CInt(cost / 2)
														If ai.VAR_TOPUNIT_STIMULUS >= 200 Then
															cost = CInt(cost / 3.0F)
														ElseIf ai.VAR_TOPUNIT_STIMULUS >= 150 Then
															cost = CInt(cost / 2.5F)
														ElseIf ai.VAR_TOPUNIT_STIMULUS >= 100 Then
															cost = CInt(cost / 2.0F)
														ElseIf ai.VAR_TOPUNIT_STIMULUS >= 50 Then
															cost = CInt(cost / 1.5F)
														End If
													End If
												End If
											End If

											If Not forEncircled And Not front.FrontType = 12 Then
												If defenderPower > CInt(ai.game.Data.UnitObj(unr).TempUnitPower / 3) Then
													seed = ai.game.Data.GameID + front.FrontID + ai.game.Data.Round
													' The seed depends only on game, front and round,
													' and a new Random is made each time. So every unit
													' of this front in this round gets the same draw and
													' the same readiness threshold, 60 or 80.
													seededRandom = New Random(seed)
													If seededRandom.Next(0, 100) < 50 Then
														If ai.game.HandyFunctionsObj.GetAverageRdn(unr) < 60 And front.Stance = 3 Then
															cost = 99999999
														End If
													ElseIf ai.game.HandyFunctionsObj.GetAverageRdn(unr) < 80 And front.Stance = 3 Then
														cost = 99999999
													End If
												ElseIf ai.game.HandyFunctionsObj.GetAverageRdn(unr) < 40 And front.Stance = 3 Then
													If defenderPower > CInt(ai.game.Data.UnitObj(unr).TempUnitPower / 15) Then
														cost = 99999999
													End If
												End If

												' When rule variable 434 is positive, units with
												' poor offensive modifiers are excluded, more
												' readily the stronger the defender is compared with
												' their own power.
												If ai.game.Data.RuleVar(434) > 0 Then
													If GetAverageOffensiveMod2(unr) < -50 Then
														cost = 99999999
													ElseIf GetAverageOffensiveMod2(unr) < -25 Then
														If defenderPower > CInt(ai.game.Data.UnitObj(unr).TempUnitPower / 12) Then
															cost = 99999999
														End If
													ElseIf GetAverageOffensiveMod2(unr) < -5 Then
														If defenderPower > CInt(ai.game.Data.UnitObj(unr).TempUnitPower / 6) Then
															cost = 99999999
														End If
													End If
												End If

												If ai.game.HandyFunctionsObj.GetAverageRdn(unr) < 75 And front.Stance = 2 Then
													If defenderPower > CInt(ai.game.Data.UnitObj(unr).TempUnitPower / 6) Then
														cost = 99999999
													End If
												End If

												If ai.game.HandyFunctionsObj.GetAverageRdn(unr) < 80 And isolated Then
													If defenderPower > CInt(ai.game.Data.UnitObj(unr).TempUnitPower / 6) Then
														cost = 99999999
													End If
												End If
											End If

											' The validity checks run only for a candidate that
											' already beats the best cost, since the checks are
											' expensive.
											If cost < bestCost Then
												valid = False
												unitX = GetMatrixX(ai.game.Data.UnitObj(unr).X)
												unitY = ai.game.Data.UnitObj(unr).Y - Top
												chosenUnit = unr
												fromCoord = MoveFromAttack(loopNr, dirNr).Value(foundX, foundY)
												If fromCoord.y + Top <= ai.game.Data.MapObj(0).MapHeight And fromCoord.x <= Width Then
													' A unit that is not adjacent, or any unit when the
													' target is empty, must leave its own hex. Such a
													' move is allowed only if that hex stays defended
													' well enough, with power already pulled from it
													' taken into account.
													If ai.game.HandyFunctionsObj.HexFacing(foundX, foundY, 0, unitX, unitY, 0) = -1 Or map.HexObj(GetRealX(foundX), foundY + Top).UnitCounter = -1 Then
														defendScore = HexDefendedScore(unitX, unitY, -1, unr, allocatedPower(unitX, unitY), 0, True)
														defendScore -= HexDefendImportance(unitX, unitY)
														defendScore += stimulateAttack
														If defendScore > 300 Then
															' High defend scores grow only by the square root.
															' Example: 400 becomes 300 + 10×3 = 330.
															defendScore = 300 + CInt(Math.Sqrt(defendScore - 300) * 3)
														End If
														attackImportance = HexAttackImportance(foundX, foundY)
														' In stance 2, with a production bonus of 100 or
														' more, the larger of attack and defend importance
														' is used.
														If front.Stance = 2 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
															tempA = HexDefendImportance(foundX, foundY)
															If tempA > attackImportance Then
																attackImportance = tempA
															End If
														End If
														' Projected stack at the attack-from hex: what is
														' there now, plus what this plan already sends
														' there, plus this unit.
														stackAfter = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(fromCoord.x), fromCoord.y + Top, 0) + allocatedStack(fromCoord.x, fromCoord.y) + ai.game.HandyFunctionsObj.GetUnitStackPts(chosenUnit)
														' Pulling the last unit from a contested own-front
														' hex lowers its defend score by a third of the
														' attack importance for front type 1 and by half
														' otherwise.
														If IsLastUnit(unr, front) And ForceRatio.Value(unitX, unitY) > 0 And ForceRatio.Value(unitX, unitY) < 600 Then
															If FrontArea.Value(unitX, unitY) = front.FrontID Then
																If front.FrontType = 1 Then
																	defendScore -= Math.Abs(CInt(attackImportance / 3))
																Else
																	defendScore -= Math.Abs(CInt(attackImportance / 2))
																End If
															End If
														End If

														If stackAfter > ai.VAR_HEX_STACK_REGULAR * 0.66 Then
															' A crowded from-hex scales the defend score by the
															' share of 66% of the regular stack limit it would
															' use.
															defendScore = CInt(defendScore * (ai.VAR_HEX_STACK_REGULAR * 0.66 / stackAfter))
														End If
														' A unit next to the enemy needs a defend score of
														' at least 150 minus attack importance. Other units
														' need 100 minus attack importance. A retreatBackup
														' value of 25 at the target overrides the check.
														If enemyDistance.Value(unitX, unitY) = 1 Then
															If defendScore >= 150 - attackImportance Then
																valid = True
															End If
														Else
															If defendScore >= 100 - attackImportance Then
																valid = True
															End If
														End If
														If Not valid Then
															If retreatBackup.Value(foundX, foundY) = 25 Then
																valid = True
															End If
														End If
													Else
														valid = True
													End If

													If forEncircled Then
														valid = True
													End If

													If Not forEncircled Then
														' Outside encircled mode, a unit below 60% of its
														' supply requirement may not attack from a hex
														' beyond the 75% supply range when the target has
														' friendly supply.
														If friendlySupplyIdeal.Value(foundX, foundY) < 999 Then
															If friendlySupplyIdeal.Value(fromCoord.x, fromCoord.y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
																If ai.game.Data.UnitObj(unr).SupplyIn < ai.game.Data.UnitObj(unr).SupplyInReq * 0.6 Then
																	valid = False
																End If
															End If
														End If
													End If

													If valid Then
														If ai.game.Data.UnitObj(unr).TempTopUnit Then
															' Top units pay the terrain defense bonus as a
															' percentage, plus the river bonus on the crossing
															' side. Units with a positive offensive modifier pay
															' it scaled by that modifier. Example: bonus 50 adds
															' 50% for a top unit.
															cost += CInt(cost * (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(foundX), foundY + Top).LandscapeType).TempDefenseBonus / 100))
															If MoveFromAttack(loopNr, dirNr).Value(foundX, foundY).onmap Then
																facing = ai.game.HandyFunctionsObj.HexFacing(GetRealX(foundX), foundY + Top, 0, GetRealX(MoveFromAttack(loopNr, dirNr).Value(foundX, foundY).x), MoveFromAttack(loopNr, dirNr).Value(foundX, foundY).y + Top, 0)
																If facing > 0 Then
																	riverType = ai.game.Data.MapObj(0).HexObj(GetRealX(foundX), foundY + Top).RiverType(facing - 1)
																	If riverType > -1 Then
																		cost += CInt(cost * (ai.game.Data.RiverTypeObj(riverType).TempDefenseBonus / 100))
																	End If
																End If
															End If
														ElseIf UnitOffensiveModifier(unr) > 0 Then
															cost += CInt(cost * UnitOffensiveModifier(unr) * (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(foundX), foundY + Top).LandscapeType).TempDefenseBonus / 100))
															If MoveFromAttack(loopNr, dirNr).Value(foundX, foundY).onmap Then
																facing = ai.game.HandyFunctionsObj.HexFacing(foundX, foundY, 0, MoveFromAttack(loopNr, dirNr).Value(foundX, foundY).x, MoveFromAttack(loopNr, dirNr).Value(foundX, foundY).y, 0)
																If facing > 0 Then
																	riverType = ai.game.Data.MapObj(0).HexObj(GetRealX(foundX), foundY + Top).RiverType(facing - 1)
																	If riverType > -1 Then
																		cost += CInt(cost * UnitOffensiveModifier(unr) * (ai.game.Data.RiverTypeObj(riverType).TempDefenseBonus / 100))
																	End If
																End If
															End If
														End If
														If ai.game.Data.RegimeObj(ai.game.Data.Turn).AIHelpCombat > 0 Then
															' The regime's AIHelpCombat percentage raises every
															' valid cost.
															cost += CInt(cost * (ai.game.Data.RegimeObj(ai.game.Data.Turn).AIHelpCombat / 100))
														End If

														' Compared again because the terrain and help costs
														' above may have lifted the cost past the best one.
														If cost < bestCost Then
															bestCost = cost
															bestUnit = unr
															fromCoord = MoveFromAttack(loopNr, dirNr).Value(foundX, foundY)
															bestUnitIndex = loopNr
															bestDirection = dirNr
														End If
													End If
												End If
											End If
										End If
									End If
								Next
							End If
						End If
					Next
					' Only costs under 9999 count, so excluded units at 99999999 and very
					' expensive ones are never added.
					If bestCost < 9999 Then
						chosenUnit = bestUnit
						fromCoord = MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY)
						' data keeps the unit's index in front.units and data2 its direction. Both
						' are reused to look up the from-hex when orders are written.
						chosenUnitList.add(chosenUnit, bestUnitIndex, bestDirection, -1)
						For tempB = 0 To ai.game.Data.UnitObj(chosenUnit).SFCount
							tempC = ai.game.Data.UnitObj(chosenUnit).SFList(tempB)
							ownQty += ai.game.Data.SFObj(tempC).Qty
							ownAttacks += ai.game.Data.SFObj(tempC).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(tempC).Type).Attacks
						Next
						unitX = GetMatrixX(ai.game.Data.UnitObj(chosenUnit).X)
						unitY = ai.game.Data.UnitObj(chosenUnit).Y - Top
						' When the unit has to move, its power is charged to its origin hex and
						' its stack to the from-hex, and its TempX/TempY are set to the from-hex
						' in map coordinates. These values remain on the unit after the method
						' returns.
						If Not (fromCoord.x = unitX And fromCoord.y = unitY) Then
							allocatedPower(unitX, unitY) = allocatedPower(unitX, unitY) + ai.game.Data.UnitObj(chosenUnit).TempUnitPower
							allocatedStack(fromCoord.x, fromCoord.y) = allocatedStack(fromCoord.x, fromCoord.y) + ai.game.HandyFunctionsObj.GetUnitStackPts(chosenUnit)
							ai.game.Data.UnitObj(chosenUnit).TempX = GetRealX(MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).x)
							ai.game.Data.UnitObj(chosenUnit).TempY = MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).y + Top
						Else
							ai.game.Data.UnitObj(chosenUnit).TempX = ai.game.Data.UnitObj(chosenUnit).X
							ai.game.Data.UnitObj(chosenUnit).TempY = ai.game.Data.UnitObj(chosenUnit).Y
						End If
						' Attack power is the base power plus any top-unit stimulus on easy
						' terrain, times the combat matrix factor, plus the HQ bonus. It then
						' grows by XP/40, is scaled twice by readiness, and is scaled by the
						' offensive modifier.
						unitPower = ai.game.Data.UnitObj(chosenUnit).TempUnitPowerWithoutMatrixAbs
						If ai.VAR_TOPUNIT_STIMULUS > 0 Then
							topMoveType = ai.game.Data.UnitObj(chosenUnit).TempType
							If topMoveType > -1 And ai.game.Data.UnitObj(chosenUnit).TempTopUnit Then
								topMoveType = ai.game.Data.SFTypeObj(topMoveType).MoveType
								topLandscape = ai.game.Data.MapObj(0).HexObj(GetRealX(foundX), foundY + Top).LandscapeType
								If ai.game.Data.LandscapeTypeObj(topLandscape).MoveCost(topMoveType) <= 33 Then
									unitPower += CInt(unitPower * ai.VAR_TOPUNIT_STIMULUS / 100)
								End If
							End If
						End If
						unitPower = CInt(unitPower * ai.GetCombatMatrixModifierVersusHex(chosenUnit, GetRealX(foundX), foundY + Top))

						If Not ai.game.Data.UnitObj(chosenUnit).IsHQ And ai.game.Data.UnitObj(chosenUnit).HQ > -1 Then
							unitPower += CInt(unitPower * ai.game.HandyFunctionsObj.GetRealHqCombatImprovementPercentage(ai.game.Data.UnitObj(chosenUnit).HQ) / 100 * (ai.game.HandyFunctionsObj.Gethqpow(chosenUnit, False) / 100))
						End If

						unitPower = 1 * unitPower + CInt(unitPower * (ai.game.HandyFunctionsObj.GetAverageXp(chosenUnit) / 40))
						unitPower = CInt(unitPower * 0.1 + unitPower * 0.9 * (ai.game.HandyFunctionsObj.GetAverageRdn(chosenUnit) / 100))
						unitPower = CInt(unitPower * 0.3 + unitPower * 0.7 * (ai.game.HandyFunctionsObj.GetAverageRdn(chosenUnit) / 100))
						unitPower = CInt(unitPower * 0.1 + unitPower * 0.9 * ((100 + GetAverageOffensiveMod2(chosenUnit)) / 100))
						totalAttackPower += unitPower
						' AP left after the attack, plus the previewed cost of stepping from the
						' from-hex into the target (at most 80), sets the fraction of power that
						' counts. Example: 100 AP with attack cost 60 leaves 40, plus 30 makes 70,
						' so 70% counts.
						tempA = ai.game.HandyFunctionsObj.GetLowestAp(chosenUnit, False) - MoveCostAttack(bestUnitIndex, bestDirection).Value(foundX, foundY)
						fromHex = MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY)
						extraAp = ai.game.HandyFunctionsObj.MoveApCostPreview(chosenUnit, GetRealX(fromHex.x), fromHex.y + Top, GetRealX(fromHex.x), fromHex.y + Top, 0, GetRealX(foundX), foundY + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x
						If extraAp > 80 Then
							extraAp = 80
						End If
						tempA += extraAp
						'power is reduced by the action points left after the attack
						If tempA < 30 Then
							unitPower = CInt(unitPower * 0.05)
						ElseIf tempA < 40 Then
							unitPower = CInt(unitPower * 0.1)
						ElseIf tempA < 50 Then
							unitPower = CInt(unitPower * 0.2)
						ElseIf tempA < 60 Then
							unitPower = CInt(unitPower * 0.35)
						ElseIf tempA < 70 Then
							unitPower = CInt(unitPower * 0.5)
						ElseIf tempA < 80 Then
							unitPower = CInt(unitPower * 0.7)
						ElseIf tempA < 90 Then
							unitPower = CInt(unitPower * 0.85)
						End If

						' attackPower uses the reduced power while totalAttackPower does not. Both
						' receive the offensive-modifier bonus, and each ratio divides by at least
						' 0.25.
						attackPower += unitPower
						directAttackPower += CInt(unitPower * GetUnitDirectRangeModifier(chosenUnit, 1))
						attackPower += CInt(unitPower * 0.75 * UnitOffensiveModifier(chosenUnit))
						totalAttackPower += CInt(unitPower * 0.75 * UnitOffensiveModifier(chosenUnit))
						attackRatio = attackPower / Math.Max(0.25, defenderPower)
						totalRatio = totalAttackPower / Math.Max(0.25, defenderPower)
						attackStackPts += ai.game.HandyFunctionsObj.GetUnitStackPts(chosenUnit)
						addedUnit = True
					End If

					ai.game.EditObj.TempUnitList = New UnitList
					For tempC = 0 To chosenUnitList.counter
						ai.game.EditObj.TempUnitList.add(chosenUnitList.unr(tempC), -1, chosenUnitList.data2(tempC), -1)
					Next
					ai.game.EditObj.TargetX = GetRealX(foundX)
					ai.game.EditObj.TargetY = foundY + Top
					ai.game.EditObj.OrderX = GetRealX(foundX)
					ai.game.EditObj.OrderY = foundY + Top
					concentricNow = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(False, True)
					' Takes the concentric factor and stack-limit prognosis for the whole chosen
					' set. An isolated target doubles the limit, and a strength modifier of 50
					' also doubles it.
					maxStackPrognosis = ai.game.HandyFunctionsObj.maxAttackStackPrognosis(True)
					If isolated Then
						maxStackPrognosis *= 2
					End If
					If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
						maxStackPrognosis = CInt(maxStackPrognosis * 100 / front.strengthModifier)
					End If
					ai.game.EditObj.TempUnitList = New UnitList
					' Stops adding once the concentric-adjusted odds reach the stack ceiling. The
					' unit just added stays in the plan.
					If concentricNow * attackRatio >= maxAttackStack Then
						addedUnit = False
					End If

					' Stack-point cap. In all-out modes it is 1.4 or 1.15 times the prognosis,
					' growing by √(1/UnitCountRatio) when that ratio is below 1. Otherwise it
					' grows by √UnitCountRatio. Example: ratio 4 allows twice the prognosis.
					If Not forEncircled And front.UnitCountRatio > 0 Then
						If front.OffensiveZone > 0 And ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE > 0 Then
							If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 And attackStackPts > maxStackPrognosis * 1.4 * Math.Max(1.0, Math.Sqrt(1.0F / front.UnitCountRatio)) Then
								addedUnit = False
							End If
							If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 And attackStackPts > maxStackPrognosis * 1.15 * Math.Max(1.0, Math.Sqrt(1.0F / front.UnitCountRatio)) Then
								addedUnit = False
							End If
						Else
							If attackStackPts > maxStackPrognosis * 1 * Math.Max(1.0, Math.Sqrt(front.UnitCountRatio / 1.0F)) Then
								addedUnit = False
							End If
						End If
					End If
					' When both sides field many attacks, stops once own attacks exceed a multiple
					' of the defenders' MaxAttacked. The multiple runs from 1.5 at odds 8 above
					' need up to 4 near or below need. The random draws make the lower bands vary
					' between calls.
					If Not forEncircled And front.UnitCountRatio > 0 And enemyMaxAttacked > 8 And ownAttacks > 16 Then
						If attackRatio > requiredRatio + 8.0F Then
							If ownAttacks > enemyMaxAttacked * 1.5 * Math.Max(1.0, Math.Sqrt(front.UnitCountRatio / 1.0F)) Then
								addedUnit = False
							End If
						ElseIf attackRatio > requiredRatio + 4.0F Then
							If ownAttacks > enemyMaxAttacked * 2 * Math.Max(1.0, Math.Sqrt(front.UnitCountRatio / 1.0F)) Then
								addedUnit = False
							End If
						ElseIf attackRatio > requiredRatio + 2.0F And (attackRatio > requiredRatio Or RandyNumber.Next(0, 100) < 40) Then
							If ownAttacks > enemyMaxAttacked * 2.5 * Math.Max(1.0, Math.Sqrt(front.UnitCountRatio / 1.0F)) Then
								addedUnit = False
							End If
						ElseIf attackRatio > requiredRatio + 1.0F And (attackRatio > requiredRatio Or RandyNumber.Next(0, 100) < 30) Then
							If ownAttacks > enemyMaxAttacked * 3 * Math.Max(1.0, Math.Sqrt(front.UnitCountRatio / 1.0F)) Then
								addedUnit = False
							End If
						ElseIf attackRatio > requiredRatio Or RandyNumber.Next(0, 100) < 20 Then
							If ownAttacks > enemyMaxAttacked * 3.5 * Math.Max(1.0, Math.Sqrt(front.UnitCountRatio / 1.0F)) Then
								addedUnit = False
							End If
						ElseIf RandyNumber.Next(0, 100) < 10 Then
							If ownAttacks > enemyMaxAttacked * 4 * Math.Max(1.0, Math.Sqrt(front.UnitCountRatio / 1.0F)) Then
								addedUnit = False
							End If
						End If
					End If
				Loop While addedUnit

				'artillery bombardment
				If defenderPower > 0 Then
					' Bombarding artillery is considered only against a defended hex. Range
					' defaults to 2, product 6 or later asks the unit for its range, and units
					' below 75% TempLisItemPercentage get range 0. Only ranges from 1 to 14 are
					' used.
					For loopNr = 0 To front.artUnits.counter
						unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(loopNr))
						artRange = 2
						If ai.game.Data.Product >= 6 And unr > -1 Then
							artRange = ai.game.HandyFunctionsObj.GetMaxArtRange(unr, 0)
						End If
						If unr > -1 Then
							If ai.game.Data.UnitObj(unr).TempLisItemPercentage < 75 Then
								artRange = 0
							End If
						End If

						If unr > -1 And artRange > 0 And artRange < 15 Then
							If artList.FindNr(unr, -1, -1, -1, -1, -1) = -1 Then
								' A firing position must be within range of the target, reachable
								' with at least 10 AP to spare, and at least artMinDistance from
								' the enemy. artMinDistance equals the range but is capped at 4.
								' The cheapest such position is kept.
								artMinDistance = artRange
								If artRange > 4 Then
									artMinDistance = 4
								End If

								bestCost = 9999
								' The search box reaches one hex beyond the range, and the
								' Distance check trims it to the real hex range.
								For checkX = foundX - (artRange + 1) To foundX + (artRange + 1)
									For checkY = foundY - (artRange + 1) To foundY + (artRange + 1)
										If checkX >= 0 And checkY >= 0 And checkX <= Width And checkY <= Height Then
											If MoveCostArtMove(loopNr).Value(checkX, checkY) < ai.game.HandyFunctionsObj.GetLowestAp(unr, False) - 10 Then
												If MoveCostArtMove(loopNr).Value(checkX, checkY) < bestCost Then
													If ai.game.HandyFunctionsObj.Distance(foundX, foundY, 0, checkX, checkY, 0, 9999) <= artRange Then
														valid = False
														If enemyDistance.Value(checkX, checkY) > artMinDistance - 1 Then
															valid = True
														End If
														If valid Then
															bestCost = MoveCostArtMove(loopNr).Value(checkX, checkY)
															artMoveX = checkX
															artMoveY = checkY
															chosenUnit = unr
															fromCoord = MoveFromArtMove(loopNr).Value(foundX, foundY)
															bestUnitIndex = loopNr
														End If
													End If
												End If
											End If
										End If
									Next
								Next
								If bestCost < 9999 Then
									' Stores the unit, its move cost and its firing position.
									' Sorting happens before the cut below, so the order
									' SimpleList.Sort gives decides which batteries stay.
									artList.Add(unr, bestCost, artMoveX, artMoveY, 0, 0, 0, True, False)
								End If
							End If
						End If
					Next
					artList.Sort()
					valid = False

					' Adds batteries until the bombardment is enough, then drops the rest. It is
					' enough when it beats (defender+10)×√n/3 or attackPower×√n/2, or when the
					' index passes chosen units ×√n. Example: n=4 with defender 50 stops above 40.
					For loopNr = 0 To artList.Counter
						unr = artList.Id(loopNr)
						unitPower = ai.game.Data.UnitObj(unr).TempUnitPowerWithoutMatrixAbs
						unitPower = CInt(unitPower * 0.1 + unitPower * 0.9 * (ai.game.HandyFunctionsObj.GetAverageRdn(unr) / 100))
						unitPower = CInt(unitPower * 0.3 + unitPower * 0.7 * (ai.game.HandyFunctionsObj.GetAverageRdn(unr) / 100))
						unitPower = CInt(unitPower * ai.GetCombatMatrixModifierVersusHex(unr, GetRealX(foundX), foundY + Top))

						bombardPower += unitPower
						If bombardPower > (defenderPower + 10) * Math.Sqrt(artList.Counter + 1) / 3 Then
							valid = True
						End If
						If bombardPower > attackPower * Math.Sqrt(artList.Counter + 1) / 2 Then
							valid = True
						End If
						If loopNr > chosenUnitList.counter * Math.Sqrt(artList.Counter + 1) Then
							valid = True
						End If
						If valid Then
							For removeNr = artList.Counter To loopNr + 1 Step -1
								artList.RemoveNr(removeNr)
							Next
							Exit For
						End If
					Next
					If bombardPower > 0 Then
						' Bombardment counts double. Example: attack 100 and bombard 40 against
						' defender 50 give (100 + 80) / 50 = 3.6.
						attackRatio = (attackPower + bombardPower * 2) / Math.Max(0.1, defenderPower)
						totalRatio = (totalAttackPower + bombardPower * 2) / Math.Max(0.1, defenderPower)
					End If
				End If

				adjArtPower = 0

				'adjacent artillery joining the attack
				If attackRatio > 0 And defenderPower > 0 And chosenUnitList.counter > -1 Then
					For loopNr = 0 To front.artUnits.counter
						unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(loopNr))

						adjArtRange = 2
						adjArtRange = ai.game.HandyFunctionsObj.GetMaxArtRange(unr, 0)
						If unr > -1 And adjArtRange < 1 Then
							If adjArtList.FindNr(unr, -1, -1, -1, -1, -1) = -1 Then
								bestCost = 9999
								For checkX = foundX - 1 To foundX + 1
									For checkY = foundY - 1 To foundY + 1
										If checkX >= 0 And checkY >= 0 And checkX <= Width And checkY <= Height Then
											If ai.game.HandyFunctionsObj.Distance(foundX, foundY, 0, checkX, checkY, 0, 9999) = 1 Then
												' HexFacing returns 1 to 6 for an adjacent hex, so
												' subtracting 1 gives the direction index used by
												' MoveCostArtAttack.
												dirNr = ai.game.HandyFunctionsObj.HexFacing(foundX, foundY, 0, checkX, checkY, 0) - 1

												If MoveCostArtAttack(loopNr, dirNr).Value(foundX, foundY) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
													If MoveCostArtAttack(loopNr, dirNr).Value(foundX, foundY) < bestCost Then
														valid = False
														If enemyDistance.Value(checkX, checkY) > adjArtRange - 1 Then
															valid = True
														End If
														If valid Then
															bestCost = MoveCostArtAttack(loopNr, dirNr).Value(foundX, foundY)
															adjArtX = checkX
															adjArtY = checkY
															chosenUnit = unr
															fromCoord = MoveFromArtMove(loopNr).Value(foundX, foundY)
															bestUnitIndex = loopNr
															bestDirection = dirNr
														End If
													End If
												End If
											End If
										End If
									Next
								Next
								If bestCost < 9999 Then
									adjArtList.Add(unr, bestCost, bestUnitIndex, bestDirection, 0, 0, 0, True, False)
									adjArtPower += ai.game.Data.UnitObj(unr).TempUnitPower
								End If
							End If
						End If
					Next
					adjArtList.Sort()
					valid = False

					For loopNr = 0 To adjArtList.Counter
						unr = adjArtList.Id(loopNr)
						If loopNr > adjArtList.Counter * Math.Sqrt(adjArtList.Counter + 1) Then
							valid = True
						End If
						If valid Then
							For removeNr = adjArtList.Counter To loopNr + 1 Step -1
								adjArtList.RemoveNr(removeNr)
							Next
							Exit For
						End If
					Next
					If adjArtList.Counter > -1 Then
						' Any adjacent artillery doubles both ratios, however many units there
						' are.
						attackRatio *= 2.0F
						totalRatio *= 2.0F
					End If
				End If

				useAir = False
				' The concentric factor from the last prognosis scales both ratios.
				attackRatio *= concentricNow
				totalRatio *= concentricNow

				ratioMod = 0
				If ownQty > 0 And enemyAttacks > 0 Then
					If ownQty > enemyAttacks * 3 Then
						' A big quantity edge over the defenders' attacks raises the odds, damped
						' above 1.5. Example: 60 own against 5 enemy attacks gives √4 = 2, damped
						' to 1.5 + √0.5, about 2.21.
						ratioMod = Math.Sqrt(ownQty / (enemyAttacks * 3))
						If ratioMod > 1.5F Then
							ratioMod = 1.5F + Math.Sqrt(ratioMod - 1.5F)
						End If
						attackRatio *= ratioMod
						totalRatio *= ratioMod
					End If
				End If

				If ownAttacks * 1.5 > enemyMaxAttacked And enemyMaxAttacked > 0 Then
					' Attacks beyond what the defenders can absorb lower the odds. Example: 40 own
					' attacks against MaxAttacked 10 give √6, about 2.45, so both ratios are
					' divided by 2.45. Values above 3 are damped.
					ratioMod = Math.Sqrt(ownAttacks * 1.5 / enemyMaxAttacked)
					If ratioMod > 3.0F Then
						ratioMod = 2.0F + Math.Sqrt(ratioMod - 2.0F)
					End If
					attackRatio /= ratioMod
					totalRatio /= ratioMod
				End If
				If forEncircled And stimulateAttack > 0 Then
					requiredRatio /= 5.0F
				End If
				' If ground units cannot reach the needed odds but bombardment is planned, the
				' ground units and adjacent artillery are dropped, leaving a strike by artillery
				' alone.
				If attackRatio < requiredRatio And (chosenUnitList.counter > -1 And artList.Counter > -1) Then
					chosenUnitList.counter = -1
					adjArtList.Counter = -1
				End If

				' Commits the attack. Against an occupied hex, units not yet at their from-hex
				' first get a move order there. Each unit then moves into an empty target or
				' attacks an occupied one. Setting attempt to -1 ends the loop.
				If attackRatio > requiredRatio Or (chosenUnitList.counter = -1 And artList.Counter > -1) Then
					strengthExcessRatio = attackRatio / requiredRatio
					attempt = -1

					If map.HexObj(GetRealX(foundX), foundY + Top).UnitCounter > -1 Then
						For loopNr = 0 To chosenUnitList.counter
							unr = chosenUnitList.unr(loopNr)
							bestUnitIndex = chosenUnitList.data(loopNr)
							bestDirection = chosenUnitList.data2(loopNr)
							If Not (ai.game.Data.UnitObj(unr).X = GetRealX(MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).x) And ai.game.Data.UnitObj(unr).Y = MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).y + Top) Then
								newMove = New AIMove
								newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
								newMove.MoveTo.x = GetRealX(MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).x)
								newMove.MoveTo.y = MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).y + Top
								newMove.MoveTo.onmap = True
								MoveList.AddMove(newMove)
							End If
						Next
						For loopNr = 0 To adjArtList.Counter
							unr = adjArtList.Id(loopNr)
							bestUnitIndex = adjArtList.Data1(loopNr)
							bestDirection = adjArtList.Data2(loopNr)
							If Not (ai.game.Data.UnitObj(unr).X = GetRealX(MoveFromArtAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).x) And ai.game.Data.UnitObj(unr).Y = MoveFromArtAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).y + Top) Then
								newMove = New AIMove
								newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
								newMove.MoveTo.x = GetRealX(MoveFromArtAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).x)
								newMove.MoveTo.y = MoveFromArtAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).y + Top
								newMove.MoveTo.onmap = True
								MoveList.AddMove(newMove)
							End If
						Next
					End If
					For loopNr = 0 To chosenUnitList.counter
						If map.HexObj(GetRealX(foundX), foundY + Top).UnitCounter = -1 Then
							unr = chosenUnitList.unr(loopNr)
							newMove = New AIMove
							newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
							newMove.MoveTo.x = GetRealX(foundX)
							newMove.MoveTo.y = foundY + Top
							newMove.MoveTo.onmap = True
							MoveList.AddMove(newMove)
						Else
							unr = chosenUnitList.unr(loopNr)
							useAir = True
							newMove = New AIMove
							newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
							newMove.AttackOn.x = GetRealX(foundX)
							newMove.AttackOn.y = foundY + Top
							newMove.AttackOn.onmap = True
							' isMode 4 is set in stance 3 when the odds margin times
							' AverageStrength exceeds 5. Example: margin 1.5 at strength 4 gives
							' 6.
							excess = (attackRatio - requiredRatio) * front.AverageStrength
							If excess > 5.0F And front.Stance = 3 Then
								newMove.isMode = 4
							End If
							MoveList.AddMove(newMove)
						End If
					Next
					For loopNr = 0 To adjArtList.Counter
						If map.HexObj(GetRealX(foundX), foundY + Top).UnitCounter = -1 Then
							unr = adjArtList.Id(loopNr)
							newMove = New AIMove
							newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
							newMove.MoveTo.x = GetRealX(foundX)
							newMove.MoveTo.y = foundY + Top
							newMove.MoveTo.onmap = True
							MoveList.AddMove(newMove)
						Else
							unr = adjArtList.Id(loopNr)
							useAir = True
							newMove = New AIMove
							newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
							newMove.AttackOn.x = GetRealX(foundX)
							newMove.AttackOn.y = foundY + Top
							newMove.AttackOn.onmap = True
							excess2 = (attackRatio - requiredRatio) * front.AverageStrength
							If excess2 > 5.0F And front.Stance = 3 Then
								newMove.isMode = 4
							End If
							MoveList.AddMove(newMove)
						End If
					Next
				ElseIf totalRatio > requiredRatio And chosenUnitList.counter > -1 Then
					strengthExcessRatio = totalRatio / requiredRatio
					attempt = -1
					If map.HexObj(GetRealX(foundX), foundY + Top).UnitCounter > -1 Then
						For loopNr = 0 To chosenUnitList.counter
							unr = chosenUnitList.unr(loopNr)
							bestUnitIndex = chosenUnitList.data(loopNr)
							bestDirection = chosenUnitList.data2(loopNr)
							If Not (ai.game.Data.UnitObj(unr).X = GetRealX(MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).x) And ai.game.Data.UnitObj(unr).Y = MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).y + Top) Then
								newMove = New AIMove
								newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
								newMove.MoveTo.x = GetRealX(MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).x)
								newMove.MoveTo.y = MoveFromAttack(bestUnitIndex, bestDirection).Value(foundX, foundY).y + Top
								newMove.MoveTo.onmap = True
								MoveList.AddMove(newMove)
							End If
						Next
					End If
				End If
				' With tryAir set, the odds test does not hold back the fighter search below.
				tryAir = True
				airOk = False

				'air support
				useAir = False
				If defenderPower > 0 Then
					useAir = True
				End If
				targetX = GetRealX(foundX)
				targetY = foundY + Top
				airPowerTotal = 0
				If useAir And Not IsNothing(ai.se1ai.airEnemyAirStrength) Then
					If attackRatio > requiredRatio Or tryAir Then
						' Against an enemy air presence above 10, one ready unit from a front of
						' type 5 aimed at this front is sent first and makes air support allowed.
						' Without enemy air, support is allowed with no fighter.
						If ai.se1ai.airEnemyAirStrength.Value(targetX, targetY) > 10 Then
							For frontNr = 0 To frontList.Counter
								If frontList.Front(frontNr).FrontType = 5 AndAlso frontList.Front(frontNr).TargetFrontID = front.FrontID Then
									airUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(frontList.Front(frontNr).units.AIid(0))
									If airUnit > -1 AndAlso ai.game.Data.UnitObj(airUnit).SFCount > -1 Then
										airRange = ai.game.HandyFunctionsObj.GetUnitAirRangeInHex(airUnit)
										' An air unit qualifies when it has a range, the target is
										' within that range, its air readiness is at least 66 and
										' its lowest air AP is at least 20.
										If airRange <> -1 AndAlso airRange > 0 AndAlso ai.game.HandyFunctionsObj.Distance(GetRealX(foundX), foundY + Top, 0, ai.game.Data.UnitObj(airUnit).X, ai.game.Data.UnitObj(airUnit).Y, 0, 9999) <= airRange AndAlso (ai.game.HandyFunctionsObj.GetAverageAirRdn(airUnit, False) >= 66 And ai.game.HandyFunctionsObj.GetLowestAirAp(airUnit) >= 20) Then
											newMove = New AIMove
											airOk = True
											airPowerTotal += ai.game.Data.UnitObj(airUnit).TempUnitPower
											airStackPts += ai.game.HandyFunctionsObj.GetUnitStackPtsAir(airUnit)
											newMove.UnitAIid = ai.game.Data.UnitObj(airUnit).AIid
											newMove.AttackOn.x = GetRealX(foundX)
											newMove.AttackOn.y = foundY + Top
											newMove.IsAir = True
											newMove.AttackOn.onmap = True
											MoveList.AddMove(newMove)
											MoveList.AirPresent = True
											airAssigned = True
											Exit For
										End If
									End If
								End If
							Next
						Else
							airOk = True
						End If
					End If

					If useAir Then
						If airOk Then
							For frontNr = 0 To frontList.Counter
								If frontList.Front(frontNr).FrontType = 4 AndAlso frontList.Front(frontNr).TargetFrontID = front.FrontID Then
									airUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(frontList.Front(frontNr).units.AIid(0))
									If airUnit > -1 AndAlso ai.game.Data.UnitObj(airUnit).SFCount > -1 Then
										airRange = ai.game.HandyFunctionsObj.GetUnitAirRangeInHex(airUnit)
										If airRange <> -1 AndAlso airRange > 0 AndAlso ai.game.HandyFunctionsObj.Distance(GetRealX(foundX), foundY + Top, 0, ai.game.Data.UnitObj(airUnit).X, ai.game.Data.UnitObj(airUnit).Y, 0, 9999) <= airRange AndAlso (ai.game.HandyFunctionsObj.GetAverageAirRdn(airUnit, False) >= 66 And ai.game.HandyFunctionsObj.GetLowestAirAp(airUnit) >= 20) Then
											newMove = New AIMove
											useAir = True
											airStackPts += ai.game.HandyFunctionsObj.GetUnitStackPtsAir(airUnit)
											allocatedAir += ai.game.Data.UnitObj(airUnit).TempUnitPower
											airPowerTotal += ai.game.Data.UnitObj(airUnit).TempUnitPower
											newMove.UnitAIid = ai.game.Data.UnitObj(airUnit).AIid
											newMove.AttackOn.x = GetRealX(foundX)
											newMove.AttackOn.y = foundY + Top
											newMove.IsAir = True
											newMove.AttackOn.onmap = True
											MoveList.AddMove(newMove)
											MoveList.AirPresent = True
											airAssigned = True
											' Adding air stops once the air stack limit is passed
											' or the allocated air power is more than half the
											' defender's power.
											If airStackPts > ai.VAR_HEX_STACK_AIR OrElse allocatedAir * 2 > defenderPower Then
												Exit For
											End If
										End If
									End If
								End If
							Next
							' If front type 4 units brought less than 10 power, units from type 5
							' fronts are added under the same rules.
							If airPowerTotal < 10 Then
								For frontNr = 0 To frontList.Counter
									If frontList.Front(frontNr).FrontType = 5 AndAlso frontList.Front(frontNr).TargetFrontID = front.FrontID Then
										airUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(frontList.Front(frontNr).units.AIid(0))
										If airUnit > -1 AndAlso ai.game.Data.UnitObj(airUnit).SFCount > -1 Then
											airRange = ai.game.HandyFunctionsObj.GetUnitAirRangeInHex(airUnit)
											If airRange <> -1 AndAlso airRange > 0 AndAlso ai.game.HandyFunctionsObj.Distance(GetRealX(foundX), foundY + Top, 0, ai.game.Data.UnitObj(airUnit).X, ai.game.Data.UnitObj(airUnit).Y, 0, 9999) <= airRange AndAlso (ai.game.HandyFunctionsObj.GetAverageAirRdn(airUnit, False) >= 66 And ai.game.HandyFunctionsObj.GetLowestAirAp(airUnit) >= 20) Then
												newMove = New AIMove
												useAir = True
												airStackPts += ai.game.HandyFunctionsObj.GetUnitStackPtsAir(airUnit)
												allocatedAir += ai.game.Data.UnitObj(airUnit).TempUnitPower
												airPowerTotal += ai.game.Data.UnitObj(airUnit).TempUnitPower
												newMove.UnitAIid = ai.game.Data.UnitObj(airUnit).AIid
												newMove.AttackOn.x = GetRealX(foundX)
												newMove.AttackOn.y = foundY + Top
												newMove.IsAir = True
												newMove.AttackOn.onmap = True
												MoveList.AddMove(newMove)
												MoveList.AirPresent = True
												airAssigned = True
												If airStackPts > ai.VAR_HEX_STACK_AIR OrElse allocatedAir * 2 > defenderPower Then
													Exit For
												End If
											End If
										End If
									End If
								Next
							End If
						End If
					End If
				End If

				'check if the air support is strong enough against enemy flak and fighters
				If airAssigned And targetX > 0 And targetY > 0 And Not IsNothing(ai.se1ai.airEnemyAirStrength) Then
					tempA = ai.se1ai.airEnemyFlakStrength.Value(targetX, targetY)
					tempB = ai.se1ai.airEnemyAirStrength.Value(targetX, targetY)
					' Compares the air power sent with the enemy's flak plus air strength at the
					' target, reduced when the own-strength perception factor is above 1.
					If tempA > 0 Or tempB > 0 Then
						tempC = tempA + tempB
						If ai.VAR_MODIFY_OWN_STRENGTH_PERCEPTION > 1.0F Then
							tempC = CInt(tempC / ai.VAR_MODIFY_OWN_STRENGTH_PERCEPTION)
						End If
						If airPowerTotal < tempC Then
							'remove all air moves on this target
							For frontNr = MoveList.Counter To 0 Step -1
								If MoveList.Move(frontNr).IsAir Then
									MoveList.RemoveMove(frontNr)
								End If
							Next
							airAssigned = False
							airPowerTotal = 0
						End If
					End If
				End If
				' If air was kept but the odds were not met, the ground, adjacent and bombard
				' lists are cleared. That skips the artillery orders below and changes the
				' counters the Score uses.
				If airAssigned And Not (attackRatio > requiredRatio) Then
					chosenUnitList.counter = -1
					adjArtList.Counter = -1
					artList.Counter = -1
				End If

				If attackRatio > requiredRatio Or (chosenUnitList.counter = -1 And artList.Counter > -1) Then
					For loopNr = 0 To artList.Counter
						unr = artList.Id(loopNr)
						checkX = artList.Data1(loopNr)
						checkY = artList.Data2(loopNr)
						' A battery not yet at its firing position gets a move order first. Every
						' battery then gets an attack order on the target.
						If Not (ai.game.Data.UnitObj(unr).X = GetRealX(checkX) And ai.game.Data.UnitObj(unr).Y = checkY + Top) Then
							newMove = New AIMove
							newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
							newMove.IsArt = True
							newMove.MoveTo.x = GetRealX(checkX)
							newMove.MoveTo.y = checkY + Top
							newMove.MoveTo.onmap = True
							MoveList.ArtPresent = True
							MoveList.AddMove(newMove)
						End If

						newMove = New AIMove
						newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
						newMove.IsArt = True
						newMove.AttackOn.x = GetRealX(foundX)
						newMove.AttackOn.y = foundY + Top
						newMove.AttackOn.onmap = True
						MoveList.ArtPresent = True
						MoveList.AddMove(newMove)
					Next
				End If

				If attackRatio < requiredRatio Or (chosenUnitList.counter = -1 And artList.Counter = -1 And paraList.Counter > -1) Then
					paraRatio = 0
					tempA = 0
					tempB = 0
					If paraList.Counter > -1 Then
						' Airborne strikes need a direct-fire ratio that falls as front strength
						' rises, plus 0.33 outside stance 3. Example: strength 3.2 needs 0.8, or
						' 1.13 outside stance 3.
						requiredDirect = 1.0F
						If front.AverageStrength <= 2.0F Then
							requiredDirect = 2.0F
						ElseIf front.AverageStrength <= 2.3 Then
							requiredDirect = 1.5F
						ElseIf front.AverageStrength <= 2.6 Then
							requiredDirect = 1.25F
						ElseIf front.AverageStrength <= 3.0F Then
							requiredDirect = 1.0F
						ElseIf front.AverageStrength <= 3.5 Then
							requiredDirect = 0.8F
						ElseIf front.AverageStrength <= 4.0F Then
							requiredDirect = 0.6F
						Else
							requiredDirect = 0.4F
						End If
						If front.Stance <> 3 Then
							requiredDirect += 0.33F
						End If
						' Compares only the direct-range part of attack and defence power. The
						' divisor is at least 1.
						directRatio = directAttackPower / Math.Max(1, defenderDirectPower)
						If directRatio >= requiredDirect Then
							For loopNr = 0 To paraList.Counter
								unr = paraList.Id(loopNr)
								checkX = paraList.Data1(loopNr)
								checkY = paraList.Data2(loopNr)
								newMove = New AIMove
								newMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
								newMove.IsArt = True
								newMove.IsTransportAir = True
								newMove.AttackOn.x = GetRealX(foundX)
								newMove.AttackOn.y = foundY + Top
								newMove.AttackOn.onmap = True
								MoveList.ArtPresent = True
								MoveList.AddMove(newMove)

								tempC = -1
								For removeNr = 0 To front.units.counter
									If front.units.unr(removeNr) = unr Then
										tempC = removeNr
										Exit For
									End If
								Next

								tempB += 1
							Next
						End If
					End If
					If tempB > 0 Then
						paraRatio = CInt(tempA / tempB)
					End If
				End If
				' These counts and the odds from the last pass decide the final Score adjustments.
				lastArtCounter = artList.Counter
				lastUnitCounter = chosenUnitList.counter
				lastParaCounter = paraList.Counter
				lastAttackRatio = attackRatio
				attempt -= 1
			Loop While attempt >= 1
		End If

		If MoveList.Counter > -1 Then
			' Score starts from the target's scan score, minus twice the stimulus. An empty target
			' and stance 2 each divide it by 1.5, and the unit-count bands then scale it between
			' ×1.66 and ×0.7.
			Score = CInt(bestScore / 1.5) - stimulateAttack * 2

			If ai.map.HexObj(GetRealX(foundX), foundY + Top).UnitCounter = -1 Then
				Score = CInt(Score / 1.5)
			End If

			If front.Stance = 2 Then
				Score = CInt(Score / 1.5)
			End If
			If front.UnitCountRatio < 0.33 Then
				Score = CInt(Score * 1.66)
			ElseIf front.UnitCountRatio < 0.66 Then
				Score = CInt(Score * 1.44)
			ElseIf front.UnitCountRatio < 0.85 Then
				Score = CInt(Score * 1.25)
			ElseIf front.UnitCountRatio < 1.5 Then
				Score = CInt(Score * 1.15)
			ElseIf front.UnitCountRatio < 2.1 Then
				Score *= 1
			ElseIf front.UnitCountRatio < 3.5 Then
				Score = CInt(Score * 0.9)
			ElseIf front.UnitCountRatio < 4.5 Then
				Score = CInt(Score * 0.8)
			Else
				Score = CInt(Score * 0.7)
			End If
			' strengthExcessRatio is 0 unless an attack or move-up was committed. Example: odds
			' 1.05 times what is needed keep 40% of the score, while 4 times gives ×1.3.
			If strengthExcessRatio > 0 Then
				If strengthExcessRatio < 1.1 Then
					Score = CInt(Score * 0.4)
				ElseIf strengthExcessRatio < 1.2 Then
					Score = CInt(Score * 0.5)
				ElseIf strengthExcessRatio < 1.3 Then
					Score = CInt(Score * 0.6)
				ElseIf strengthExcessRatio < 1.4 Then
					Score = CInt(Score * 0.7)
				ElseIf strengthExcessRatio < 1.6 Then
					Score = CInt(Score * 0.8)
				ElseIf strengthExcessRatio < 2.0F Then
					Score = CInt(Score * 0.9)
				ElseIf strengthExcessRatio < 2.5 Then
					Score *= 1
				ElseIf strengthExcessRatio < 3.0F Then
					Score = CInt(Score * 1.1)
				ElseIf strengthExcessRatio < 3.5 Then
					Score = CInt(Score * 1.2)
				Else
					Score = CInt(Score * 1.3)
				End If
			End If
			' Readiness of every unit given an order, air and artillery included, weighted by
			' TempUnitPowerAbs.
			For moveNr = 0 To MoveList.Counter
				moveUnit = MoveList.Move(moveNr).UnitAIid
				If moveUnit > -1 Then
					moveUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(moveUnit)
					If moveUnit > -1 Then
						readinessSum += ai.game.HandyFunctionsObj.GetAverageRdn(moveUnit) * ai.game.Data.UnitObj(moveUnit).TempUnitPowerAbs
						powerSum += ai.game.Data.UnitObj(moveUnit).TempUnitPowerAbs
					End If
				End If
			Next
			If powerSum > 0 Then
				' Readiness is applied twice. Example: an average of 0.8 scales by 0.8 and then by
				' 0.33 + 0.528, so about 69% remains.
				avgReadiness = readinessSum / powerSum / 100
				Score = CInt(Score * avgReadiness)
				Score = CInt(Score * 0.33) + CInt(Score * 0.66 * avgReadiness)
			End If
			If front.Stance = 3 Then
				Score = Score * 2 + 50
			End If

			If front.Stance = 3 Then
				' Plans with no ground units cut the score: artillery alone, airborne alone (also
				' scaled by paraRatio), or air alone.
				If lastUnitCounter < 0 And lastArtCounter > -1 And lastParaCounter < 0 Then
					Score = CInt(Score * 0.66)
				ElseIf lastUnitCounter < 0 And lastParaCounter > -1 Then
					Score = CInt(Score * 0.66 * paraRatio / 100)
				ElseIf airAssigned And lastUnitCounter < 0 Then
					Score = CInt(Score * 0.5)
				End If
			ElseIf front.Stance = 2 Then
				If lastUnitCounter < 0 And lastArtCounter > -1 And lastParaCounter < 0 Then
					Score = CInt(Score * 0.85)
				ElseIf lastUnitCounter < 0 And lastParaCounter > -1 Then
					Score = CInt(Score * 1.22 * paraRatio / 100)
				ElseIf airAssigned And lastUnitCounter < 0 Then
					Score = CInt(Score * 0.75)
				End If
			End If

			'air
			If airAssigned And Not IsNothing(ai.se1ai.airEnemyAirStrength) Then
				airX = GetRealX(foundX)
				airY = foundY + Top
				If powerSum > 0 And airX > 0 And airY > 0 Then
					If ai.se1ai.airTarget.Value(airX, airY) > 0 Then
						tempA = ai.se1ai.airTarget.Value(airX, airY)
						If tempA > 0 Then
							airMod = CSng(tempA / Math.Min(400, powerSum))
							If airMod < 0.1 Then
								Score = CInt(Score * 1.3)
							ElseIf airMod < 0.33 Then
								Score = CInt(Score * 1.6)
							ElseIf airMod < 0.75 Then
								Score *= 2
							ElseIf airMod < 1.5 Then
								Score = CInt(Score * 2.5)
							ElseIf airMod < 2.5 Then
								Score *= 3
							ElseIf airMod < 4.0F Then
								Score = CInt(Score * 3.5)
							Else
								Score *= 4
							End If
						End If
					End If

					' The sums start at 1, which keeps the divisions below defined when nothing is
					' summed.
					tempA = 1
					tempB = 1
					tempC = 1
					softPerc = 1
					For loopNr = 0 To MoveList.Counter
						If MoveList.Move(loopNr).IsAir Then
							moveUnit = MoveList.Move(loopNr).UnitAIid
							If moveUnit > -1 Then
								moveUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(moveUnit)
								If moveUnit > -1 Then
									tempA += ai.game.Data.UnitObj(moveUnit).tempSoftAtt * ai.game.Data.UnitObj(moveUnit).TempUnitPowerAbs
									tempB += ai.game.Data.UnitObj(moveUnit).TempUnitPowerAbs
									tempC += ai.game.Data.UnitObj(moveUnit).tempHardAtt * ai.game.Data.UnitObj(moveUnit).TempUnitPowerAbs
								End If
							End If
						End If
					Next
					If tempB > 0 Then
						' Power-weighted soft and hard attack of the air units, paired with the
						' defenders' soft and hard share. Example: soft 100 against 80% soft plus
						' hard 50 against 20% hard gives 0.9, clamped to 0.15..2.
						tempA = CInt(tempA / tempB)
						tempC = CInt(tempC / tempB)
						softPerc = 1
						weightSum = 1
						hardPerc = 1
						If ai.game.Data.MapObj(0).HexObj(airX, airY).UnitCounter > -1 Then
							For loopNr = 0 To ai.game.Data.MapObj(0).HexObj(airX, airY).UnitCounter
								unr = ai.game.Data.MapObj(0).HexObj(airX, airY).UnitList(loopNr)
								softPerc += ai.game.Data.UnitObj(unr).tempSoftPerc * ai.game.Data.UnitObj(unr).TempUnitPowerAbs
								weightSum += ai.game.Data.UnitObj(unr).TempUnitPowerAbs
								hardPerc += ai.game.Data.UnitObj(unr).tempHardPerc * ai.game.Data.UnitObj(unr).TempUnitPowerAbs
							Next
						End If

						If weightSum > 0 Then
							softPerc = CInt(softPerc / weightSum)
							hardPerc = CInt(hardPerc / weightSum)
							'modify score according to soft/hard attack and target composition
							airMod = CSng(tempA / 100 * (softPerc / 100)) + CSng(tempC / 100 * (hardPerc / 100))
							If airMod < 0.15 Then
								airMod = 0.15F
							End If
							If airMod > 2.0F Then
								airMod = 2.0F
							End If
							Score = CInt(Score * airMod)
						End If
					End If
					tempA = ai.se1ai.airEnemyFlakStrength.Value(airX, airY)
					If tempA > 0 And powerSum > 0 Then
						' Flak removes up to 75% of the score. Example: Score 1000, flak 100 and
						' power 400 remove 187.
						tempB = CInt(Score * 0.75 * tempA / powerSum)
						If tempB > CInt(Score * 0.75) Then
							tempB = CInt(Score * 0.75)
						End If
						Score -= tempB
					End If
				End If
			End If
			If front.Stance = 3 Then
				If FrontAreaForAttack.Value(foundX, foundY) = front.FrontID And enemyUnitsInFrontArea > 0 Then
					' avgReadiness is reused here to hold front units per enemy unit in the area.
					' At 5 or more the score grows by its square root. Example: 9 triples it.
					avgReadiness = (front.units.counter + 1) / enemyUnitsInFrontArea

					If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
						avgReadiness = avgReadiness * 100.0F / front.strengthModifier
					End If
					If avgReadiness >= 5.0F Then
						Score = CInt(Score * Math.Sqrt(avgReadiness))
					End If
				End If

				If front.AverageStrength >= 4.66 Then
					Score = CInt(Score * 1.6)
				ElseIf front.AverageStrength >= 4.3 Then
					Score = CInt(Score * 1.4)
				ElseIf front.AverageStrength >= 4.1 Then
					Score = CInt(Score * 1.2)
				End If
			ElseIf front.Stance = 2 Then
				Score += 50
			End If

			Score += 50
			Score *= 2

			' All-out mode 2 or higher doubles the score, and mode 1 raises it by half.
			If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE >= 2 Then
				Score *= 2
			ElseIf ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE >= 1 Then
				Score = CInt(Score * 1.5)
			End If

			' A margin over the needed odds of more than 49 gets no bonus. Smaller margins are
			' boosted. Example: odds 3.0 against 1.2 leave a margin of 1.8, which doubles the
			' score.
			If lastAttackRatio > requiredRatio + 49.0F Then
			ElseIf lastAttackRatio > requiredRatio + 4.66F Then
				Score *= 3
			ElseIf lastAttackRatio > requiredRatio + 2.66F Then
				Score = CInt(Score * 2.5)
			ElseIf lastAttackRatio > requiredRatio + 1.66F Then
				Score *= 2
			ElseIf lastAttackRatio > requiredRatio + 0.66F Then
				Score = CInt(Score * 1.5)
			End If
		End If

		' Returns the field itself. The same object stays in MoveList until the next call replaces
		' it.
		Return MoveList
	End Function
End Class
