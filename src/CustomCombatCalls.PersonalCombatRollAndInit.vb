' Decides after a combat whether leaders tied to a unit's command chain, or to a lost hex, are
' killed, and prepares extra defenders before an attack on a zone's main location.
' PersonalCombatRoll finds up to two leader levels from the unit and its HQs: HHS is the nearer HQ
' and WW is the higher one or a type 8 historical. Each found leader may face an exposure test and
' then a skill roll. A death zeroes the leader's assignment columns, and its text is collected
' into one Sentence that goes to the combat log and a detailed report. CustomInit runs only for
' CombatType 1. It sets the law 203/404 flags for both sides and, outside preview, turns part of
' the zone's population into new units.
Partial Public Class CustomCombatCalls

#Region "Law Misc Combat Calls"

	'Procedure to determine if any leaders were killed
	Public Sub PersonalCombatRoll(ByRef cc As CombatClass, game As GameClass, unr As Integer, inr As Integer, randomizedDiff As Integer, wasKilledByString As String, unitLossCheck As Boolean, hexLossCheck As Boolean)
		'exit quickly as many times as possible in preview mode
		If cc.previewMode = True Then Exit Sub

		' Both stay -1 when unr is -1, so the unit-based leader checks below are skipped and only
		' the hex-loss branch can produce deaths.
		Dim StackHisID As Integer = -1
		Dim unrRegimeID As Integer = -1

		'now search for HHS
		Dim iCh As Integer = -1
		If unr > -1 Then
			StackHisID = Game.Data.UnitObj(unr).Historical
			unrRegimeID = Game.Data.RegimeObj(Game.Data.UnitObj(unr).Regime).id

			' iCh is the historical's ID, not its index; the leader table is searched by this ID,
			' while StackHisID indexes HistoricalUnitObj.
			iCh = Game.Data.HistoricalUnitObj(StackHisID).ID
		End If

		' Each level keeps three values: the historical ID (HHS/WW), the unit index (HHSHQ/WWHQ)
		' and the historical index (HHSHis/WWHis). The Found flags mark that the stack itself is
		' that level rather than a superior of it.
		Dim HHS As Integer = -1
		Dim TempResult As String
		Dim ArmySize As Integer
		Dim WW As Integer = -1
		Dim WWHis As Integer = -1
		Dim HHSHis As Integer = -1
		Dim HHSHQ As Integer = -1
		Dim WWHQ As Integer = -1
		Dim HHSFound As Boolean = False
		Dim WWFound As Boolean = False
		Dim StackHQ As Integer = -1

		' Combat types 13 and 5, and CombatType2 16, never run the hex-loss part, whatever the
		' caller passed.
		If cc.CombatType2 = 16 Or cc.CombatType = 13 Or cc.CombatType = 5 Then hexLossCheck = False

		' A type 8 historical makes the stack its own WW level. Otherwise an HQ stack is its own
		' HHS level. A plain unit sets neither, and its levels are then taken from its HQ chain
		' below.
		If StackHisID > -1 Then
			If Game.Data.HistoricalUnitObj(StackHisID).Type = 8 Then
				WWFound = True
				WW = iCh
				WWHQ = unr
				WWHis = StackHisID
			ElseIf Game.Data.UnitObj(unr).IsHQ = True Then
				HHSFound = True
				HHS = iCh
				HHSHQ = unr
				HHSHis = StackHisID
			End If
		End If

		'look for the HQs above the stack
		If HHS > 0 Then
			' A stack that is itself an HHS HQ takes its own superior HQ as WW. A HHS ID of 0
			' counts as no leader here and in every later HHS > 0 or WW > 0 test.
			StackHQ = Game.Data.UnitObj(HHSHQ).HQ
			If StackHQ > -1 Then
				WWHQ = StackHQ
				WWHis = Game.Data.UnitObj(WWHQ).Historical
				WW = Game.Data.HistoricalUnitObj(WWHis).ID
			End If
		ElseIf WW <= 0 AndAlso unr > -1 AndAlso Game.Data.UnitObj(unr).HQ > -1 Then
			' For a non-HQ stack, the direct HQ starts as HHS. If that HQ is type 8, it moves to
			' WW and HHS is cleared; otherwise the HQ's own HQ becomes WW. For example, battalion
			' → regiment HQ → type 8 corps gives HHS = regiment and WW = corps.
			HHSHQ = Game.Data.UnitObj(unr).HQ
			HHSHis = Game.Data.UnitObj(HHSHQ).Historical
			HHS = Game.Data.HistoricalUnitObj(HHSHis).ID
			If HHSHQ > -1 Then
				HHSHis = Game.Data.UnitObj(HHSHQ).Historical
				If Game.Data.HistoricalUnitObj(HHSHis).Type = 8 Then
					WWHQ = HHSHQ
					WWHis = Game.Data.UnitObj(WWHQ).Historical
					WW = Game.Data.HistoricalUnitObj(WWHis).ID
					HHSHQ = -1
					HHS = -1
					HHSHis = -1
				End If
				If HHSHQ > -1 Then
					WWHQ = Game.Data.UnitObj(HHSHQ).HQ
					If WWHQ > -1 Then
						WWHis = Game.Data.UnitObj(WWHQ).Historical
						WW = Game.Data.HistoricalUnitObj(WWHis).ID
					End If
				End If
			End If
		End If

		Dim TempReg1 As Integer
		Dim TempLibVar2 As Integer
		Dim TempLibVar3 As Integer
		Dim Sentence As String = ""
		Dim OtherSFRows As Integer
		Dim Tempstr As String
		Dim Tempstr2 As String
		Dim Temps As String
		Dim JobTitle As String
		Dim TempInteger As Integer
		Dim TempInteger2 As Integer
		Dim TempInteger3 As Integer
		Dim TempInteger4 As Integer
		Dim HHSHisRow As Integer
		Dim WWHisRow As Integer
		Dim OtherSFs As Integer
		Dim CurrentRow As Integer
		Dim HQ As Integer
		Dim HQHisID As Integer
		Dim HQHisRow As Integer
		Dim HHSLeader As Integer
		Dim WWLeader As Integer

		If HHS > 0 Then
			' The arguments pair columns 5, 6 and 7 with the regime ID, 3 and the HHS ID. The kill
			' branch later zeroes exactly these columns, so a dead leader no longer matches.
			HHSLeader = Game.Data.StringListObj(slotLeaders).GetData3(5, unrRegimeID, 6, 3, 7, HHS, 0) 'find HHS by searching rID
			If HHSLeader > 0 Then
				OtherSFs = 0
				' Troop total for the exposure test: the quantities in every unit under HHSHQ, or
				' only HHSHQ's own SFs when the stack is the HQ itself. VB gives And priority over
				' Or, which pairs each HQ test with its HHSFound test.
				For CurrentRow = 0 To Game.Data.UnitCounter
					If Game.Data.UnitObj(CurrentRow).HQ = HHSHQ And HHSFound = False Or CurrentRow = HHSHQ And HHSFound = True Then
						For OtherSFRows = 0 To Game.Data.UnitObj(CurrentRow).SFCount
							ArmySize = Game.Data.UnitObj(CurrentRow).SFList(OtherSFRows)
							OtherSFs = OtherSFs + Game.Data.SFObj(ArmySize).Qty
						Next
					End If
				Next
				' Column 46 is parsed with CDbl and compared to a 1–100 draw, so the column must
				' hold a number.
				Tempstr = Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 46)
				HHSHisRow = Game.Data.StringListObj(slotLeaders).FindRow(0, HHSLeader)
				' By precedence this is (draw over OtherSFs*10 ≤ 10 And (stack is the HQ Or column
				' 46 beats the second draw)) Or (unit destroyed And stack is the HQ). The
				' destroyed-HQ case therefore always goes to the skill roll. The bigger the troop
				' total, the wider the range the first draw is compared in.
				If cc.CombatNext(0, OtherSFs * 10) <= 10 And (HHSFound = True Or CDbl(Tempstr) > cc.CombatNext(1, 100)) Or unitLossCheck = True And HHSFound = True Then
					TempInteger4 = Game.EventRelatedObj.CheckHardcoded_SkillRoll(HHSLeader, 10)
					SL.AddWeight(HHSLeader, 1, 10, 0)
					' The leader dies when the skill roll is below 70 plus a draw bounded by
					' randomizedDiff. Example: skill 80 with a draw of 15 gives 85, so the leader
					' is killed; with a draw of 5 it gives 75, so the leader survives.
					TempInteger3 = cc.CombatNext(0, randomizedDiff) + 70
					If TempInteger4 < TempInteger3 Then
						Tempstr = Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 3)
						Tempstr2 = Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 4)
						JobTitle = Game.EventRelatedObj.Helper_GetCharacterJobTitle(HHSLeader,,)
						' The text depends on the source: a given inr means front-line fighting,
						' and otherwise only unit destruction writes a line.
						If inr > -1 Then
							If Sentence.Length > 0 Then Sentence = Sentence & " "
							TempResult = JobTitle & " " & Tempstr & " " & Tempstr2 & " was killed in action during fighting in the front line."
							Sentence = Sentence & TempResult
							Game.EventRelatedObj.AddLeaderTempLog(HHSLeader, TempResult)
						ElseIf unitLossCheck = True Then
							If Sentence.Length > 0 Then Sentence = Sentence & " "
							TempResult = JobTitle & " " & Tempstr & " " & Tempstr2 & " was killed in action during the destruction of " & Game.Data.UnitObj(unr).Name & "."
							Sentence = Sentence & TempResult
							Game.EventRelatedObj.AddLeaderTempLog(HHSLeader, TempResult)
						End If
						Game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(unrRegimeID, "Leader KIA", TempResult, HHSLeader, DetailType.CharacterDeath)
						' The death steps are hisvar 61 reset, advisor reset, columns 5–7 cleared,
						' then the round in column 25 and the regime in column 26. After that the
						' leader's traces are removed, in the same order in all four kill
						' branches.
						Game.Data.HistoricalUnitObj(HHSHis).SetHisVarValue(61, 0)
						Game.EventRelatedObj.HelperResetAdvisorFor(HHSLeader,, unrRegimeID)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 5) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 6) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 7) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 25) = CStr(Game.Data.Round)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 26) = CStr(unrRegimeID)

						Game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(HHSLeader)

						ResetUtemp123(cc)
					Else
						' A survivor is reported only when its own HQ stack was destroyed. Column
						' 6 becomes 1 and column 7 is cleared, which detaches the leader from the
						' lost unit.
						If unitLossCheck = True And HHSFound = True Then
							TempResult = Game.EventRelatedObj.Helper_GetCharacterJobTitle(HHSLeader,,) & " " & Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 3) & " " & Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 4) & " survived the destruction of " & Game.Data.UnitObj(unr).Name & "."
							Game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(unrRegimeID, "Leader Survived Unit Destruction", TempResult, HHSLeader, DetailType.CharacterNews)
							Game.Data.HistoricalUnitObj(HHSHis).SetHisVarValue(61, 0)
							Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 6) = CStr(1)
							Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 7) = CStr(0)
						End If
					End If
				Else
					If unitLossCheck = True And HHSFound = True Then
						Game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(unrRegimeID, "Leader Survived Unit Destruction", TempResult, HHSLeader, DetailType.CharacterNews)
						Game.Data.HistoricalUnitObj(HHSHis).SetHisVarValue(61, 0)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 6) = CStr(1)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 7) = CStr(0)
					End If
				End If
			End If
		End If

		' The WW level repeats the HHS logic with column 6 value 4 and a stricter exposure
		' threshold of 5. Its troop count also covers units two levels down.
		If WW > 0 Then
			If unrRegimeID = 4 Then
				TempReg1 = TempReg1
			End If
			WWLeader = Game.Data.StringListObj(slotLeaders).GetData3(5, unrRegimeID, 6, 4, 7, WW, 0) 'find attacker WW by searching rID
			If WWLeader > 0 Then
				OtherSFs = 0
				For CurrentRow = 0 To Game.Data.UnitCounter
					' Units whose HQ's HQ is WWHQ are counted through the ElseIf even when WWFound
					' is True. Direct subordinates count only when the stack is not the WW unit
					' itself.
					If Game.Data.UnitObj(CurrentRow).HQ = WWHQ And WWFound = False Or CurrentRow = WWHQ And WWFound = True Then
						For OtherSFRows = 0 To Game.Data.UnitObj(CurrentRow).SFCount
							ArmySize = Game.Data.UnitObj(CurrentRow).SFList(OtherSFRows)
							OtherSFs = OtherSFs + Game.Data.SFObj(ArmySize).Qty
						Next
					ElseIf Game.Data.UnitObj(CurrentRow).HQ > -1 Then
						If Game.Data.UnitObj(Game.Data.UnitObj(CurrentRow).HQ).HQ = WWHQ Then
							TempReg1 = CurrentRow
							For OtherSFRows = 0 To Game.Data.UnitObj(TempReg1).SFCount
								ArmySize = Game.Data.UnitObj(TempReg1).SFList(OtherSFRows)
								OtherSFs = OtherSFs + Game.Data.SFObj(ArmySize).Qty
							Next
						End If
					End If
				Next
				Temps = Game.Data.StringListObj(slotLeaders).GetData(0, WWLeader, 46)
				WWHisRow = Game.Data.StringListObj(slotLeaders).FindRow(0, WWLeader)
				' The threshold is 5 instead of 10, so a WW leader is exposed half as often as an
				' HHS leader over the same troop range.
				If cc.CombatNext(0, OtherSFs * 10) <= 5 And (WWFound = True Or CDbl(Temps) > cc.CombatNext(1, 100)) Or unitLossCheck = True And WWFound = True Then
					TempInteger4 = Game.EventRelatedObj.CheckHardcoded_SkillRoll(WWLeader, 10)
					SL.AddWeight(WWLeader, 1, 10, 0)
					TempInteger3 = cc.CombatNext(0, randomizedDiff) + 70
					If TempInteger4 < TempInteger3 Then
						Tempstr = Game.Data.StringListObj(slotLeaders).GetData(0, WWLeader, 3)
						Tempstr2 = Game.Data.StringListObj(slotLeaders).GetData(0, WWLeader, 4)
						JobTitle = Game.EventRelatedObj.Helper_GetCharacterJobTitle(WWLeader,,)
						If inr > -1 Then
							If Sentence.Length > 0 Then Sentence = Sentence & " "
							TempResult = JobTitle & " " & Tempstr & " " & Tempstr2 & " was killed in action during fighting in the front line."
							Sentence = Sentence & TempResult
							Game.EventRelatedObj.AddLeaderTempLog(WWLeader, TempResult)
						ElseIf unitLossCheck = True Then
							If Sentence.Length > 0 Then Sentence = Sentence & " "
							TempResult = JobTitle & " " & Tempstr & " " & Tempstr2 & " was killed in action during the destruction of " & Game.Data.UnitObj(unr).Name & "."
							Sentence = Sentence & TempResult
							Game.EventRelatedObj.AddLeaderTempLog(WWLeader, TempResult)
						End If
						Game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(unrRegimeID, "Leader KIA", TempResult, WWLeader, DetailType.CharacterDeath)
						Game.Data.HistoricalUnitObj(WWHis).SetHisVarValue(61, 0)
						Game.EventRelatedObj.HelperResetAdvisorFor(WWLeader,, unrRegimeID)
						Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 5) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 6) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 7) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 25) = CStr(Game.Data.Round)
						Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 26) = CStr(unrRegimeID)

						Game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(WWLeader)

						ResetUtemp123(cc)
					Else
						If unitLossCheck = True And WWFound = True Then
							TempResult = Game.EventRelatedObj.Helper_GetCharacterJobTitle(WWLeader,,) & " " & Game.Data.StringListObj(slotLeaders).GetData(0, WWLeader, 3) & " " & Game.Data.StringListObj(slotLeaders).GetData(0, WWLeader, 4) & " survived the destruction of " & Game.Data.UnitObj(unr).Name & "."
							Game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(unrRegimeID, "Leader Survived Unit Destruction", TempResult, WWLeader, DetailType.CharacterNews)
							Game.Data.HistoricalUnitObj(WWHis).SetHisVarValue(61, 0)
							Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 6) = CStr(1)
							Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 7) = CStr(0)
						End If
					End If
				Else
					If unitLossCheck = True And WWFound = True Then
						Game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(unrRegimeID, "Leader Survived Unit Destruction", TempResult, WWLeader, DetailType.CharacterNews)
						Game.Data.HistoricalUnitObj(WWHis).SetHisVarValue(61, 0)
						Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 6) = CStr(1)
						Game.Data.StringListObj(slotLeaders).Data(WWHisRow, 7) = CStr(0)
					End If
				End If
			End If
		End If

		'do the capital city check for the defender when the hex is lost.
		If hexLossCheck = True Then
			' From here unrRegimeID holds the defender's regime ID, so lookups, messages and
			' column 26 refer to the losing side.
			CurrentRow = cc.DefenderRegime
			unrRegimeID = Game.Data.RegimeObj(CurrentRow).id
			' The hex location index; a hex without a location skips both hex-loss rolls.
			HQ = Game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).Location
			If HQ > -1 Then
				HQHisID = Game.Data.LocObj(HQ).ID
				HQHisRow = CInt(Val(Game.Data.StringListObj(slotRegimes).GetData(0, unrRegimeID, 12)))
				TempInteger2 = Game.HandyFunctionsObj.GetLocationByID(HQHisRow)
				' Finds the zone whose column 6 holds this location's ID. The leader search then
				' needs column 6 = 10 and column 7 = that zone.
				TempInteger3 = Game.Data.StringListObj(slotZones).GetData(6, HQHisID, 0)
				HHSLeader = Game.Data.StringListObj(slotLeaders).GetData3(5, unrRegimeID, 6, 10, 7, TempInteger3, 0)
				If HHSLeader > 0 Then
					HHSHisRow = Game.Data.StringListObj(slotLeaders).FindRow(0, HHSLeader)
					' This leader goes straight to the skill roll with no exposure test, using the
					' same 70 + draw target.
					TempInteger4 = Game.EventRelatedObj.CheckHardcoded_SkillRoll(HHSLeader, 10)
					SL.AddWeight(HHSLeader, 1, 10, 0)
					TempInteger = cc.CombatNext(0, randomizedDiff) + 70
					If TempInteger4 < TempInteger Then
						Tempstr = Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 3)
						Tempstr2 = Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 4)
						TempResult = Game.EventRelatedObj.Helper_GetCharacterJobTitle(HHSLeader,,)
						If Sentence.Length > 0 Then Sentence = Sentence & " "
						TempResult = TempResult & " " & Tempstr & " " & Tempstr2 & " was killed in action during the loss of " & Game.Data.LocObj(HQ).Name & "."
						Sentence = Sentence & TempResult
						Game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(unrRegimeID, "Leader KIA", TempResult, HHSLeader, DetailType.CharacterDeath)
						Game.EventRelatedObj.AddLeaderTempLog(HHSLeader, TempResult)
						Game.EventRelatedObj.HelperResetAdvisorFor(HHSLeader, True, unrRegimeID)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 5) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 6) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 7) = CStr(0)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 25) = CStr(Game.Data.Round)
						Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 26) = CStr(unrRegimeID)

						Game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(HHSLeader)

						ResetUtemp123(cc)
					End If
				End If

				' Losing the capital location puts every leader row of the defender regime with
				' column 6 equal to 5 or 6 through the skill roll. Each one can die on its own
				' roll.
				If TempInteger2 = HQ Then
					For CurrentRow = 0 To Game.Data.StringListObj(slotLeaders).Length
						TempInteger = Val(Game.Data.StringListObj(slotLeaders).Data(CurrentRow, 5))
						If TempInteger = unrRegimeID Then
							TempInteger3 = Val(Game.Data.StringListObj(slotLeaders).Data(CurrentRow, 6))
							If TempInteger3 = 5 Or TempInteger3 = 6 Then
								' Column 0 holds the leader ID. FindRow maps it back to a row
								' index for the writes below.
								HHSLeader = Val(Game.Data.StringListObj(slotLeaders).Data(CurrentRow, 0))
								HHSHisRow = Game.Data.StringListObj(slotLeaders).FindRow(0, HHSLeader)
								TempInteger4 = Game.EventRelatedObj.CheckHardcoded_SkillRoll(HHSLeader, 10)
								SL.AddWeight(HHSLeader, 1, 10, 0)
								TempInteger = cc.CombatNext(0, randomizedDiff) + 70
								If TempInteger4 < TempInteger Then
									Tempstr = Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 3)
									Tempstr2 = Game.Data.StringListObj(slotLeaders).GetData(0, HHSLeader, 4)
									TempResult = Game.EventRelatedObj.Helper_GetCharacterJobTitle(HHSLeader,,)
									If Sentence.Length > 0 Then Sentence = Sentence & " "
									TempResult = TempResult & " " & Tempstr & " " & Tempstr2 & " was killed in action during the loss of the capital city (" & Game.Data.LocObj(HQ).Name & ")."
									Sentence = Sentence & TempResult
									Game.EventRelatedObj.AddLeaderTempLog(HHSLeader, TempResult)
									Game.EventRelatedObj.Helper_AddMessageToUpcomingOrCurrentUDS(unrRegimeID, "Leader KIA", TempResult, HHSLeader, DetailType.CharacterDeath)
									Game.EventRelatedObj.HelperResetAdvisorFor(HHSLeader, True, unrRegimeID)
									Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 5) = CStr(0)
									Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 6) = CStr(0)
									Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 7) = CStr(0)
									Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 25) = CStr(Game.Data.Round)
									Game.Data.StringListObj(slotLeaders).Data(HHSHisRow, 26) = CStr(unrRegimeID)

									Game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(HHSLeader)

									ResetUtemp123(cc)
								End If
							End If
						End If
					Next
				End If
			End If
		End If

		' Sentence gathers every death text of this call. It is appended to
		' CombatOneSentenceCustom, with a space only when that already has text.
		If Sentence.Length > 0 Then
			If Game.EditObj.CombatOneSentenceCustom = "" Then
			Else
				Game.EditObj.CombatOneSentenceCustom = Game.EditObj.CombatOneSentenceCustom & " "
			End If
			Game.EditObj.CombatOneSentenceCustom = Game.EditObj.CombatOneSentenceCustom & Sentence
			cc.AddBiggy(Sentence)

			Dim TempLibVar As Integer

			' The zone for the report is the hex's "Zones" lib var from "SE_Data". Every report
			' goes to the defender regime, and only a hex-loss report is prefixed with the
			' conquest line.
			If hexLossCheck = True Then
				TempLibVar = -1
				TempLibVar2 = Game.Data.FindLibVar("Zones", "SE_Data")
				TempLibVar3 = Game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(TempLibVar2)
				Sentence = Game.EventRelatedObj.CheckHexName(cc.TargetX, cc.TargetY, 0, 0) & " was conquered by " & Game.Data.RegimeObj(cc.AttackerRegime).Name & ". " & Sentence
				TempLibVar = TempLibVar3
				DrawMod.TGame.EventRelatedObj.Helper_AddDetailedReport(DetailType.Combat, TempLibVar, Sentence, Game.Data.RegimeObj(cc.DefenderRegime).id)

			ElseIf unr > -1 Then
				' A unit on the attacking side gets an "Attackers ... lost a Leader" prefix. A
				' unit of neither regime gets no detailed report, although its text was still
				' logged above.
				If Game.Data.UnitObj(unr).Regime = cc.DefenderRegime Then
					TempLibVar = -1
					TempLibVar2 = Game.Data.FindLibVar("Zones", "SE_Data")
					TempLibVar3 = Game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(TempLibVar2)
					TempLibVar = TempLibVar3
					DrawMod.TGame.EventRelatedObj.Helper_AddDetailedReport(DetailType.Combat, TempLibVar, Sentence, Game.Data.RegimeObj(cc.DefenderRegime).id)
				ElseIf Game.Data.UnitObj(unr).Regime = cc.AttackerRegime Then
					TempLibVar = -1
					TempLibVar2 = Game.Data.FindLibVar("Zones", "SE_Data")
					TempLibVar3 = Game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(TempLibVar2)
					TempLibVar = TempLibVar3
					Sentence = "Attackers from " & Game.Data.RegimeObj(cc.AttackerRegime).Name & " lost a Leader: " & Sentence
					DrawMod.TGame.EventRelatedObj.Helper_AddDetailedReport(DetailType.Combat, TempLibVar, Sentence, Game.Data.RegimeObj(cc.DefenderRegime).id)
				End If
			End If

		End If

	End Sub

	Public Sub CustomInit(ByRef cc As CombatClass, game As GameClass)
		' CombatType 1 only; every other combat type leaves the law flags and population
		' untouched.
		If cc.CombatType <> 1 Then Exit Sub
		Dim HexLibVar As Integer, LibVar As Integer, CurrentLocation As Integer, CurrentLocationID As Integer, RegimeID As Integer
		' The feat test and the unit placement use the regime that owns the target hex, not
		' cc.DefenderRegime.
		RegimeID = Game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).Regime
		Dim ID As Integer
		ID = -1
		If RegimeID > -1 Then ID = Game.Data.RegimeObj(RegimeID).id
		If ID = -1 Then Exit Sub

		'first set up the laws. We'll just use the default source in the helper_hasLaw.
		If cc.DefenderRegime > -1 Then

			' These flags are only ever set to True here and never cleared in this method.
			If Game.EventRelatedObj.Helper_HasLaw(203, Game.Data.RegimeObj(cc.DefenderRegime).id) Then law203def = True
			If Game.EventRelatedObj.Helper_HasLaw(404, Game.Data.RegimeObj(cc.DefenderRegime).id) Then law404def = True

		End If
		If cc.AttackerRegime > -1 Then
			If Game.EventRelatedObj.Helper_HasLaw(203, Game.Data.RegimeObj(cc.AttackerRegime).id) Then law203att = True
			If Game.EventRelatedObj.Helper_HasLaw(404, Game.Data.RegimeObj(cc.AttackerRegime).id) Then law404att = True
		End If
		' Preview exits only after the law flags are set, so previews still see them, while
		' spawning and population changes stay out of previews.
		If cc.previewMode = True Then Exit Sub

		' Everything below needs regime feat 593 to be at least 1.
		If Game.EventRelatedObj.CheckHardHasRegimeFeat(ID, 593) < 1 Then Exit Sub

		'FIGHT FOR EVERY STREET

		Dim Capital As Integer = -1
		Dim CapitalLocationid2 As Integer
		Dim currentpop2 As Integer

		Dim Result As Integer

		'find the zone of the attacked hex
		HexLibVar = Game.Data.FindLibVar("Zones", "SE_Data")
		LibVar = Game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(HexLibVar)
		Capital = LibVar
		'now check if the location the unit is in is the location of the zone.
		CurrentLocation = Game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).Location
		' A hex without a location never spawns units.
		If CurrentLocation < 0 Then Exit Sub

		CurrentLocationID = Game.Data.LocObj(CurrentLocation).ID
		If Capital < 1 Then Exit Sub

		' Units spawn only when column 6 of the zone row matches this hex's location ID, that is,
		' at the zone's own main location.
		CapitalLocationid2 = Val(Game.Data.StringListObj(slotZones).GetData(0, Capital, 6))
		If CapitalLocationid2 <> CurrentLocationID Then Exit Sub

		' Reads the zone's "pop" key from slotZoneKeys.
		currentpop2 = Val(Game.Data.StringListObj(slotZoneKeys).GetData2(0, Capital, 1, "pop", 2))
		Result = 0
		' Tiers are checked from the top, so only the first match spawns. Example: pop 1000 fails
		' 1600 and 1280, matches 800, places one regiment and sets Result to 24. Pop below 80
		' places nothing.
		If currentpop2 >= 1600 Then
			Result = 72
			Game.EventRelatedObj.Helper_PlaceUnit(Capital, ID, 12, -1, 0, cc.TargetX, cc.TargetY, "Valkyrie Division")
		ElseIf currentpop2 >= 1280 Then
			Result = 48
			Game.EventRelatedObj.Helper_PlaceUnit(Capital, ID, 11, -1, 0, cc.TargetX, cc.TargetY, "Valkyrie Regiment")
			Game.EventRelatedObj.Helper_PlaceUnit(Capital, ID, 11, -1, 0, cc.TargetX, cc.TargetY, "Valkyrie Regiment")
		ElseIf currentpop2 >= 800 Then
			Result = 24
			Game.EventRelatedObj.Helper_PlaceUnit(Capital, ID, 11, -1, 0, cc.TargetX, cc.TargetY, "Valkyrie Regiment")
		ElseIf currentpop2 >= 480 Then
			Result = 16
			Game.EventRelatedObj.Helper_PlaceUnit(Capital, ID, 10, -1, 0, cc.TargetX, cc.TargetY, "Valkyrie Battalion")
			Game.EventRelatedObj.Helper_PlaceUnit(Capital, ID, 10, -1, 0, cc.TargetX, cc.TargetY, "Valkyrie Battalion")
		ElseIf currentpop2 >= 80 Then
			Result = 8
			Game.EventRelatedObj.Helper_PlaceUnit(Capital, ID, 10, -1, 0, cc.TargetX, cc.TargetY, "Valkyrie Battalion")
		End If
		If Result > 0 Then
			' The spawned units' cost is taken from the population and written back. For example,
			' 1000 − 24 = 976.
			currentpop2 = currentpop2 - Result
			Game.Data.StringListObj(slotZoneKeys).SetData2(0, Capital, 1, "pop", 2, currentpop2, False)
		End If

	End Sub

#End Region


End Class
