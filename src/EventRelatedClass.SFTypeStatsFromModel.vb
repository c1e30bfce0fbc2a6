' Turns one designed model, stored as numbered entries in a string list, into the movement,
' combat, hitpoint, ammunition, sound and AI-role values of an SFType, and returns a short
' description of the unit. The single method reads the model entries and pushes each stat through
' an ordered chain of multiplicative modifiers. After most steps it appends a row to a combat
' report list, which is skipped for AI regimes. Many rules switch on the numeric value of
' game.Data.Designer, and most results land in numbered SFTypeVar slots. The model list itself is
' also written back (AI loss reductions, entry 540 and entry 403), and Weight, CarryCap and
' HidePts are changed relative to their current values, so calling it twice on the same SFType or
' model compounds those changes.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' typ indexes SFTypeObj and modelId selects the model's entries in the SE_Data 363 list. The
    ''' AI flag of regimes regNr decides whether report rows are written and whether the AI loss
    ''' reductions run. The result is the description text, or an empty string when the model's unit
    ''' type is not positive; when the _forAir variant takes over, its result is returned instead.
    ''' </summary>
    Function Helper_SetSFTypeStatsFromModelStats(ByVal typ As Integer, ByVal modelId As Integer, ByVal regNr As Integer, Optional specialGRadjustmentCode As Integer = 0) As String

		'specialGRadjustmentCode: 0: no adjustment
		'1 - add 50 to SFTypeVar 72 and 20 Pts to HidePts
		'2 - raise the G-factor to at least 40
		'3 - cap the G-factor at 0, raise Low Air Attack and Soft Attack

		If game.EventRelatedObj.Helper_AirEnabled() Then
			' Only Theater value 2 is rerouted, and only when air is enabled. Every other type,
			' and Theater 2 types with air disabled, continue through the calculation below. The
			' rerouted call receives no specialGRadjustmentCode.
			If game.Data.SFTypeObj(typ).Theater = 2 Then
				Return Helper_SetSFTypeStatsFromModelStats_forAir(typ, modelId, regNr)
			End If
		End If

		Dim specs As String = ""

		Dim modelStringListId As Integer
		' Each list is located by CheckStringlistID and then resolved to an index in
		' StringListObj. The model list supplies nearly every input below and is also written back
		' further down.
		modelStringListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 363, 0, 0))

		Dim UnitNationalityListID As Integer
		UnitNationalityListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 232, 0, 0))

		Dim UnitDamageModelListID As Integer
		UnitDamageModelListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))

		Dim UnitCombatReportListID As Integer
		UnitCombatReportListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 514, 0, 0))

		Dim UnitTypeListID As Integer
		UnitTypeListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 225, 0, 0))

		' -1 is the value that every report write tests for, so AI regimes get their stats without
		' any report rows.
		If game.Data.RegimeObj(regNr).AI Then
			UnitCombatReportListID = -1
		End If

		Dim unittype As Integer
		' Val returns a Double that is rounded into the Integer on assignment; this read and the
		' ones that follow treat a missing or non-numeric entry as 0.
		unittype = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 1, 2))

		Dim powerIdeal As Integer
		Dim engine As Integer
		Dim power As Integer
		Dim weight As Integer
		Dim size As Integer
		Dim MoveTypeID As Integer
		Dim UnitGroupID As Integer
		Dim ratio As Integer
		Dim specialEngineRelationReportString As String
		Dim moveSpeedReportString As String
		Dim gFactor As Integer
		Dim moveSpeedS1 As Integer
		Dim powerIdealIncreased As Integer

		powerIdeal = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 5, 2))
		size = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 6, 2))
		power = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 3, 2))
		weight = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 39, 2))
		moveSpeedS1 = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 43, 2))
		engine = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 25, 2))

		' Under se1_DthAverage the engine percentage is fixed at 100, so power stays unscaled in
		' the ratio below; the report row records that override.
		If game.EditObj.se1_DthAverage Then
			If UnitCombatReportListID > -1 Then
				game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "51", "Engine Design in Blue Prints is always 100", "Engine Design", (100).ToString)
			End If
			engine = 100
		End If

		MoveTypeID = game.Data.SFTypeObj(typ).MoveType
		UnitGroupID = game.Data.SFTypeObj(typ).UnitGroup
		ratio = game.Data.SFTypeObj(typ).Ratio
		' Model entries 90, 91 and 94 override the SFType's move type, unit group and ratio only
		' when they are positive; zero keeps the SFType's own value.
		Dim tmpMoveTypeFromModel As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 90, 2))
		Dim tmpUnitGroupFromModel As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 91, 2))
		Dim tmpRatioFromModel As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 94, 2))

		gFactor = 0

		' The speed text is looked up only for a positive speed entry, and the same test gates the
		' engine block, so the engine sentence in the description never appears without its speed
		' text.
		If moveSpeedS1 > 0 Then
			moveSpeedReportString = game.Data.StringListObj(UnitNationalityListID).GetData(2, moveSpeedS1, 3)
		Else
			moveSpeedReportString = ""
		End If

		If moveSpeedS1 > 0 Then

			' The product is a Double that is rounded back into the Integer; for example, power
			' 300 with engine 90 gives 270.
			power = power * engine / 100

			' From Designer 186, unit types 11 and 12 are compared against a raised ideal.
			' Example: power 270 and powerIdeal 200 give 135 for most types (powerful engine, +5).
			' For type 11 the same numbers give 270 / 340 × 100 ≈ 79, which lands in the somewhat
			' underpowered band.
			If unittype = 11 And CInt(Val(game.Data.Designer)) >= 186 Then
				powerIdealIncreased = (power / (powerIdeal + 140)) * 100
			ElseIf unittype = 12 And CInt(Val(game.Data.Designer)) >= 186 Then
				powerIdealIncreased = (power / (powerIdeal + 70)) * 100
			Else
				powerIdealIncreased = power / powerIdeal * 100
			End If

			' Bands are tested from the top down, so each ratio takes the first threshold it
			' exceeds. A ratio of exactly 90 falls to sub-optimal (-10), and anything at 20 or
			' below is inoperative.
			specialEngineRelationReportString = ""
			If powerIdealIncreased > 270 Then
				specialEngineRelationReportString = "extremely overpowered engine"
				gFactor = 30
			ElseIf powerIdealIncreased > 210 Then
				specialEngineRelationReportString = "highly overpowered engine"
				gFactor = 20
			ElseIf powerIdealIncreased > 160 Then
				specialEngineRelationReportString = "overpowered engine"
				gFactor = 10
			ElseIf powerIdealIncreased > 120 Then
				specialEngineRelationReportString = "powerful engine"
				gFactor = 5
			ElseIf powerIdealIncreased > 90 Then
				specialEngineRelationReportString = "adequate engine"
				gFactor = 0
			ElseIf powerIdealIncreased > 80 Then
				specialEngineRelationReportString = "sub-optimal engine"
				gFactor = -10
			ElseIf powerIdealIncreased > 70 Then
				specialEngineRelationReportString = "somewhat underpowered engine"
				gFactor = -20
			ElseIf powerIdealIncreased > 60 Then
				specialEngineRelationReportString = "underpowered engine"
				gFactor = -30
			ElseIf powerIdealIncreased > 50 Then
				specialEngineRelationReportString = "very underpowered engine"
				gFactor = -40
			ElseIf powerIdealIncreased > 40 Then
				specialEngineRelationReportString = "insufficient engine"
				gFactor = -50
			ElseIf powerIdealIncreased > 30 Then
				specialEngineRelationReportString = "highly insufficient engine"
				gFactor = -60
			ElseIf powerIdealIncreased > 20 Then
				specialEngineRelationReportString = "extremely insufficient engine"
				gFactor = -70
			Else
				specialEngineRelationReportString = "inoperative engine"
				gFactor = -999
			End If

			' Penalties are doubled but bonuses are not: -20 becomes -40 and the inoperative -999
			' becomes -1998, while +30 stays +30.
			If 0 > gFactor Then
				gFactor *= 2
			End If

			If UnitCombatReportListID > -1 Then
				game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "51", "Engine Power modified for Engine Design and Weight", "Move Redux", gFactor.ToString)
			End If

			' Size penalties stack on the engine result. Size 6-7 subtracts 10, 8-9 subtracts 20,
			' and 10 or more subtracts 30, so the type-11 example above ends at -40 - 10 = -50.
			' Sizes up to 5 are not penalised.
			If size = 6 Or size = 7 Then
				gFactor -= 10
			End If
			If size = 8 Or size = 9 Then
				gFactor -= 20
			End If

			If size = 10 Or size > 10 Then
				gFactor -= 30
			End If

			'if unit specifically needs a higher G-factor
			If specialGRadjustmentCode = 2 Then
				gFactor = Math.Max(gFactor, 40)
			End If

			'if unit specifically needs a lower G-factor
			If specialGRadjustmentCode = 3 Then
				gFactor = Math.Min(gFactor, 0)
			End If

			' The adjustment codes above act only inside this speed block, so a model with no
			' positive speed entry never gets the code 2 floor or the code 3 cap. Only the stored
			' copy is clamped at -200. gFactor keeps the unclamped value, which the immobility
			' test further down relies on; an inoperative engine leaves it at -1998 or lower.
			Dim PrimaryG As Integer = gFactor

			If -200 > PrimaryG Then
				PrimaryG = -200
			End If
			If UnitCombatReportListID > -1 Then
				game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "51", "Modified by Size and limitators", "Move Redux", PrimaryG.ToString)
			End If

			' Var 71 is written here only for models with a positive speed. Otherwise it keeps its
			' previous value unless the engineless rule or the type-4 rule below overwrites it.
			game.Data.SFTypeObj(typ).SFTypeVar(71) = PrimaryG
			game.Data.SFTypeObj(typ).SFTypeVar(39) = weight
			game.Data.SFTypeObj(typ).SFTypeVar(43) = moveSpeedS1
		End If

		If tmpMoveTypeFromModel > 0 Then
			MoveTypeID = tmpMoveTypeFromModel
		End If

		' This snapshot is taken after the model override but before the immobility switch and the
		' weapon-model overrides. As a result, the weight floors, the AFV/walker modifiers and the
		' hitpoint rules all see the configured move type rather than the final one.
		Dim moveTypeModifiedByMoveCfgData As Integer = MoveTypeID

		If tmpUnitGroupFromModel > 0 Then
			UnitGroupID = tmpUnitGroupFromModel
		End If

		If tmpRatioFromModel > 0 Then
			ratio = tmpRatioFromModel
		End If

		' Types 21, 22 and 132 without a positive speed get a penalty from powerIdeal alone.
		' Example: powerIdeal 300 gives -(25 + 10) = -35, and 120 gives -15. From powerIdeal 1950
		' upward the value reaches -200, which makes the type immobile below. CInt rounds halves
		' to even, so 205 gives -25 and 215 gives -27.
		If moveSpeedS1 < 1 And (unittype = 21 Or unittype = 22 Or unittype = 132) Then
			If CInt(game.Data.Designer) >= 182 Then
				Dim PrimaryGWithoutEngine As Integer = 0

				If powerIdeal >= 200 Then
					PrimaryGWithoutEngine = 0 - (25 + CInt((powerIdeal - 200) / 10))
				ElseIf powerIdeal <= 50 Then
					PrimaryGWithoutEngine = 0
				ElseIf powerIdeal <= 100 Then
					PrimaryGWithoutEngine = -10
				ElseIf powerIdeal <= 150 Then
					PrimaryGWithoutEngine = -15
				Else
					PrimaryGWithoutEngine = -20
				End If

				game.Data.SFTypeObj(typ).SFTypeVar(71) = PrimaryGWithoutEngine
				gFactor = PrimaryGWithoutEngine
			End If
		End If

		If CInt(Val(game.Data.Designer)) >= 190 Then
			If unittype = 4 Then
				' From Designer 190, type 4 is held at -33 or lower. gFactor itself is written to
				' var 71, so a value below -200 from the engine bands is stored without the
				' earlier clamp.
				gFactor = Math.Min(-33, gFactor)
				game.Data.SFTypeObj(typ).SFTypeVar(71) = gFactor
			End If
		End If

		' The engine path reaches -200 only through the inoperative band; the worst other case is
		' -70 × 2 - 30 = -170. Immobility therefore comes from an inoperative engine or from the
		' engineless rule with a very large powerIdeal.
		If gFactor <= -200 Then
			MoveTypeID = 7 'Immobile
		End If

		game.Data.SFTypeObj(typ).SFTypeVar(90) = MoveTypeID
		game.Data.SFTypeObj(typ).SFTypeVar(91) = UnitGroupID
		game.Data.SFTypeObj(typ).SFTypeVar(94) = ratio

		' Weight floors by configured move type: types 2 and 6 get at least 2, and type 5 at least
		' 3. All three then get at least size plus powerIdeal / 200 (floored and capped at 20).
		' Example: size 4 with powerIdeal 1000 gives max(4 + 5, Weight) = 9 before the ×5 scaling
		' below.
		If CInt(Val(game.Data.Designer)) >= 190 Then

			If moveTypeModifiedByMoveCfgData = 2 Or moveTypeModifiedByMoveCfgData = 6 Then
				game.Data.SFTypeObj(typ).Weight = Math.Max(2, game.Data.SFTypeObj(typ).Weight)
			End If

			If moveTypeModifiedByMoveCfgData = 5 Then
				game.Data.SFTypeObj(typ).Weight = Math.Max(3, game.Data.SFTypeObj(typ).Weight)
			End If

			If moveTypeModifiedByMoveCfgData = 2 Or moveTypeModifiedByMoveCfgData = 6 Or moveTypeModifiedByMoveCfgData = 5 Then
				game.Data.SFTypeObj(typ).Weight = Math.Max(size + Math.Min(20, CInt(Math.Floor(powerIdeal / 200))), game.Data.SFTypeObj(typ).Weight)
			End If

		End If
		' This reads UnitGroup and MoveType from the SFType object itself, not the model overrides
		' held in UnitGroupID and MoveTypeID. ReadinessLoss is set only for group 1 with a move
		' type other than 13.
		If game.Data.SFTypeObj(typ).UnitGroup = 1 And CInt(Val(game.Data.Designer)) >= 222 Then
			If game.Data.SFTypeObj(typ).MoveType <> 13 Then
				game.Data.SFTypeObj(typ).ReadinessLoss = 10
			End If
		End If
		If CInt(Val(game.Data.Designer)) >= 197 Then
			' Entry 41 is the same value read later as weaponPrim. The two pairings here replace
			' var 90 with move type 1 after it was already written above. MoveTypeID carries the
			' change into the sound and attack rules that follow.
			Dim weaponUnitModel As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 41, 2))
			If unittype = 22 AndAlso weaponUnitModel = 81 Then
				MoveTypeID = 1
				game.Data.SFTypeObj(typ).SFTypeVar(90) = MoveTypeID
			End If
			If unittype = 21 AndAlso weaponUnitModel = 91 Then
				MoveTypeID = 1
				game.Data.SFTypeObj(typ).SFTypeVar(90) = MoveTypeID
			End If
		End If

		' Weight and CarryCap are multiplied in place, so each call on the same SFType scales them
		' again; in the example above, 9 becomes 45.
		game.Data.SFTypeObj(typ).Weight = game.Data.SFTypeObj(typ).Weight * 5
		game.Data.SFTypeObj(typ).CarryCap = game.Data.SFTypeObj(typ).CarryCap * 5

		' Var 99 starts at twice the size with a floor of 2, and each powerIdeal threshold passed
		' adds its own step cumulatively. Example: size 3 with powerIdeal 900 gives 6 + 1 + 2 + 3
		' = 12. The first report row records the value before the floor is applied.
		game.Data.SFTypeObj(typ).SFTypeVar(99) = 2 * size

		If UnitCombatReportListID > -1 Then
			game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "52", "Size multiplied by 2", "Max Attacked", game.Data.SFTypeObj(typ).SFTypeVar(99).ToString)
		End If

		If game.Data.SFTypeObj(typ).SFTypeVar(99) < 2 Then
			game.Data.SFTypeObj(typ).SFTypeVar(99) = 2
		End If

		If powerIdeal > 200 Then
			game.Data.SFTypeObj(typ).SFTypeVar(99) += 1
		End If
		If powerIdeal > 400 Then
			game.Data.SFTypeObj(typ).SFTypeVar(99) += 2
		End If
		If powerIdeal > 800 Then
			game.Data.SFTypeObj(typ).SFTypeVar(99) += 3
		End If
		If powerIdeal > 1600 Then
			game.Data.SFTypeObj(typ).SFTypeVar(99) += 4
		End If
		If powerIdeal > 3200 Then
			game.Data.SFTypeObj(typ).SFTypeVar(99) += 5
		End If

		If UnitCombatReportListID > -1 Then
			game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "52", "Modified for Weight", "Max Attacked", game.Data.SFTypeObj(typ).SFTypeVar(99).ToString)
		End If

		Dim moveWAV2 As String
		' Var 82 on the SFType takes precedence over move type. The remaining choices use the
		' final MoveTypeID, so a type made immobile or switched to move type 1 above takes the
		' sound of that move type. Move types without a branch here have no sound chosen.
		Dim MoveTypeHasHorseAirImpact As Integer = game.Data.SFTypeObj(typ).SFTypeVar(82)

		If MoveTypeHasHorseAirImpact > 0 Then
			moveWAV2 = "horse.wav"
		Else
			If MoveTypeID = 1 Then
				moveWAV2 = "foot.wav"
			End If
			If MoveTypeID = 2 Then
				moveWAV2 = "truck.wav"
				If unittype = 13 Then
					moveWAV2 = "motorbikes.wav"
				End If
			End If
			If MoveTypeID = 5 Then
				' Within move type 5, only unit group 3 takes the tank sound. Any other group,
				' including a group taken from the model override, gets halftrack.
				If UnitGroupID = 3 Then
					moveWAV2 = "tank.wav"
				Else
					moveWAV2 = "halftrack.wav"
				End If
			End If
			If MoveTypeID = 6 Then
				moveWAV2 = "walker.wav"
			End If
			If MoveTypeID = 13 Then
				moveWAV2 = "foot.wav"
			End If
		End If
		game.Data.SFTypeObj(typ).MoveWAV = moveWAV2

		' weapons
		Dim Soft_Attack_AP As Integer
		Dim Range As Integer
		Dim softAttackLargerWeapon As Integer
		Dim weaponPrim As Integer
		Dim weaponSec As Integer
		Dim AfvSecondaryHardAttack As Integer
		Dim AfvSecondaryHardAttackMultpiplier As Integer
		Dim AttacksBase As Integer
		Dim BattleWAVFile As String
		Dim unitSoftAttack As Integer
		Dim soft_defense_AP As Integer
		Dim hard_attack_AP As Integer
		Dim hard_defense_AP As Integer

		' Entry 540 passes through the calculation unchanged and is written back only near the
		' end, where code 3 adds 125 to it.
		Soft_Attack_AP = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 540, 2))
		' Entry 2, scaled by the firepower percentage, seeds all four ground combat values below.
		' It is also the base for structure damage later on.
		Dim Low_Air_Attack_AP As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 2, 2))
		softAttackLargerWeapon = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 525, 2))
		Range = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 44, 2))
		AfvSecondaryHardAttack = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 537, 2))
		weaponSec = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 37, 2))
		weaponPrim = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 41, 2))
		AfvSecondaryHardAttackMultpiplier = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 534, 2))
		AttacksBase = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 75, 2))

		' AttacksBase is held at 1 or more, so the fixed air values and the attack divider below
		' never divide by zero.
		If AttacksBase < 1 Then
			AttacksBase = 1
		End If

		Dim Soft_Attack_Anti_Inf As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 12, 2))
		Dim Soft_Attack_Anti_Tank As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 11, 2))
		Dim firepower As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 27, 2))

		If game.EditObj.se1_DthAverage Then
			firepower = 100
		End If

		' Example: entry 2 = 80 with firepower 120 gives 96, and code 3 then lifts it to 144.
		' Under se1_DthAverage, firepower is 100 and the value stays 80.
		Low_Air_Attack_AP = Low_Air_Attack_AP * firepower / 100
		If specialGRadjustmentCode = 3 Then
			Low_Air_Attack_AP = Low_Air_Attack_AP * 1.5
		End If

		Dim specialWeaponRelationReportString As String

		' The weapon name comes from the UnitNationalityListID list. A positive multiplier entry
		' replaces it below, and the description then names that weapon instead.
		If weaponPrim > 0 Then
			specialWeaponRelationReportString = game.Data.StringListObj(UnitNationalityListID).GetData(2, weaponPrim, 3)
		Else
			specialWeaponRelationReportString = ""
		End If

		' The four values start equal and diverge only through the modifiers that follow, each of
		' which multiplies or divides by a constant and rounds back into an Integer.
		unitSoftAttack = Low_Air_Attack_AP
		soft_defense_AP = Low_Air_Attack_AP
		hard_attack_AP = Low_Air_Attack_AP
		hard_defense_AP = Low_Air_Attack_AP

		' Both air attack values default to 0. With a positive multiplier, both take entry 525
		' scaled by firepower. Otherwise three weaponPrim bands give a fixed low-air value spread
		' over the attacks; for example, weaponPrim 52 with 3 attacks gives 20 / 3 ≈ 7. High air
		' stays 0 in those bands.
		Dim _AfvSecondaryAirAttack As Integer = 0
		Dim _AfvSecondaryLargeAirAttack As Integer = 0
		If AfvSecondaryHardAttackMultpiplier > 0 Then
			specialWeaponRelationReportString = game.Data.StringListObj(UnitNationalityListID).GetData(2, AfvSecondaryHardAttackMultpiplier, 3)

			softAttackLargerWeapon = softAttackLargerWeapon * firepower / 100

			_AfvSecondaryAirAttack = softAttackLargerWeapon
			_AfvSecondaryLargeAirAttack = softAttackLargerWeapon

		End If

		If AfvSecondaryHardAttackMultpiplier < 1 AndAlso weaponPrim > 0 Then

			If weaponPrim >= 41 And weaponPrim <= 49 Then
				_AfvSecondaryAirAttack = 4 / AttacksBase
				_AfvSecondaryLargeAirAttack = 0
			ElseIf weaponPrim >= 51 And weaponPrim <= 59 Then
				_AfvSecondaryAirAttack = 20 / AttacksBase
				_AfvSecondaryLargeAirAttack = 0
			ElseIf weaponPrim >= 141 And weaponPrim <= 147 Then
				_AfvSecondaryAirAttack = 30 / AttacksBase
				_AfvSecondaryLargeAirAttack = 0
			End If

		End If

		' Each report row carries the model id, a section code, a step label, a stat name and the
		' value after that step, so the report shows the modifier chain in order.
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Firepower", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Firepower", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Firepower", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Firepower", "Hard Defend", hard_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Air Firepower", "Air Attack", _AfvSecondaryAirAttack.ToString)

		' Type 35 trades soft for hard: the soft values are halved and the hard values raised by
		' half, so 96 becomes 48 soft and 144 hard.
		If unittype = 35 Then
			unitSoftAttack = unitSoftAttack / 2
			soft_defense_AP = soft_defense_AP / 2

			hard_attack_AP = hard_attack_AP * 1.5
			hard_defense_AP = hard_defense_AP * 1.5
		End If

		' weaponPrim below 69 or in 141-149 is adjusted by weaponSec: 1 or less, and 3-5, halve
		' the hard values, while 2 divides the soft values by three. Other positive weaponPrim
		' values use their own bands; 761-769 and 771-779 cut soft by four and hard by half. In
		' that second group, weaponSec 3-5 also halves the soft values.
		If weaponPrim > 0 Then
			If weaponPrim < 69 Or (weaponPrim >= 141 And weaponPrim <= 149) Then
				If weaponSec <= 1 Then
					hard_attack_AP = hard_attack_AP / 2
					hard_defense_AP = hard_defense_AP / 2
				End If
				If weaponSec = 2 Then
					unitSoftAttack = unitSoftAttack / 3
					soft_defense_AP = soft_defense_AP / 3
				End If
				If weaponSec = 3 Or weaponSec = 4 Or weaponSec = 5 Then
					hard_attack_AP = hard_attack_AP / 2
					hard_defense_AP = hard_defense_AP / 2
				End If
			Else
				If weaponPrim >= 81 And weaponPrim <= 89 Then
					hard_attack_AP = hard_attack_AP / 2
					hard_defense_AP = hard_defense_AP / 2
				End If
				If weaponPrim >= 91 And weaponPrim <= 99 Then
					unitSoftAttack = unitSoftAttack / 4
					soft_defense_AP = soft_defense_AP / 4
				End If
				If CInt(Val(game.Data.Designer)) >= 231 And weaponPrim >= 132 And weaponPrim <= 132 Then
					unitSoftAttack = unitSoftAttack / 4
					soft_defense_AP = soft_defense_AP / 4
				End If
				If weaponPrim >= 761 And weaponPrim <= 769 Then
					unitSoftAttack = unitSoftAttack / 4
					soft_defense_AP = soft_defense_AP / 4
				End If
				If weaponPrim >= 761 And weaponPrim <= 769 Then
					hard_attack_AP = hard_attack_AP / 2
					hard_defense_AP = hard_defense_AP / 2
				End If
				If weaponPrim >= 771 And weaponPrim <= 779 Then
					unitSoftAttack = unitSoftAttack / 4
					soft_defense_AP = soft_defense_AP / 4
				End If
				If weaponPrim >= 771 And weaponPrim <= 779 Then
					hard_attack_AP = hard_attack_AP / 2
					hard_defense_AP = hard_defense_AP / 2
				End If
				If weaponSec >= 3 And weaponSec <= 5 Then
					unitSoftAttack = unitSoftAttack / 2
					soft_defense_AP = soft_defense_AP / 2
				End If
			End If
		End If
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Weapon Type", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Weapon Type", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Weapon Type", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Weapon Type", "Hard Defend", hard_defense_AP.ToString)

		' The two bonus entries are percentages added on top. Soft 48 with an anti-infantry entry
		' of 25 becomes 48 + 12 = 60, and a negative entry would reduce the values.
		unitSoftAttack = unitSoftAttack + (unitSoftAttack * Soft_Attack_Anti_Inf) / 100
		soft_defense_AP = soft_defense_AP + (soft_defense_AP * Soft_Attack_Anti_Inf) / 100

		hard_attack_AP = hard_attack_AP + (hard_attack_AP * Soft_Attack_Anti_Tank) / 100
		hard_defense_AP = hard_defense_AP + (hard_defense_AP * Soft_Attack_Anti_Tank) / 100

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Anti-Inf & Anti-Tank Bonus", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Anti-Inf & Anti-Tank Bonus", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Anti-Inf & Anti-Tank Bonus", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Anti-Inf & Anti-Tank Bonus", "Hard Defend", hard_defense_AP.ToString)

		' Melee-only foot, immobile and type-21 units lose half their attack but keep their
		' defence. MoveTypeID here is the final one, so a type made immobile by its engine counts.
		If (MoveTypeID = 1 Or MoveTypeID = 7 Or unittype = 21) AndAlso Range < 1 Then
			unitSoftAttack = unitSoftAttack / 2
			hard_attack_AP = hard_attack_AP / 2
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Foot/Immobile", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Foot/Immobile", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Foot/Immobile", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Modified for Foot/Immobile", "Hard Defend", hard_defense_AP.ToString)

		' For band 50-59, Designer below 190 halves soft attack and both hard values. From 190,
		' soft is halved and both hard values quartered, and foot or immobile units halve soft
		' once more, ending at a quarter from this step. Band 40-49 is halved in all versions.
		If weaponPrim >= 50 And weaponPrim <= 59 Then
			If CInt(Val(game.Data.Designer)) < 190 Then
				unitSoftAttack = unitSoftAttack / 2
				hard_attack_AP = hard_attack_AP / 2
				hard_defense_AP = hard_defense_AP / 2
			Else
				unitSoftAttack = unitSoftAttack / 2
				hard_attack_AP = hard_attack_AP / 4
				hard_defense_AP = hard_defense_AP / 4
				If MoveTypeID = 1 Or MoveTypeID = 7 Then
					unitSoftAttack = unitSoftAttack / 2
				End If
			End If
		End If

		If weaponPrim >= 40 And weaponPrim <= 49 Then
			unitSoftAttack = unitSoftAttack / 2
			hard_attack_AP = hard_attack_AP / 2
			hard_defense_AP = hard_defense_AP / 2
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "MG Modifier", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "MG Modifier", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "MG Modifier", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "MG Modifier", "Hard Defend", hard_defense_AP.ToString)

		' Move type 2 or 5 with weaponPrim 81-139 loses half its soft defence and a third of its
		' hard defence. Move type 6 gains half again on hard attack and a quarter on hard defence.
		' Both rules use the configured move type.
		If moveTypeModifiedByMoveCfgData = 2 Or moveTypeModifiedByMoveCfgData = 5 Then
			If weaponPrim >= 81 And weaponPrim <= 139 Then
				soft_defense_AP = soft_defense_AP / 2
				hard_defense_AP = hard_defense_AP * 2 / 3
			End If
		End If

		If moveTypeModifiedByMoveCfgData = 6 Then
			hard_attack_AP = hard_attack_AP * 3 / 2
			hard_defense_AP = hard_defense_AP * 5 / 4
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "AFV/Walker Modifier", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "AFV/Walker Modifier", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "AFV/Walker Modifier", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "AFV/Walker Modifier", "Hard Defend", hard_defense_AP.ToString)

		' An entry 401 below 1 cuts attack to a third and defence to two thirds. The same entry is
		' stored in var 61 further down.
		If CInt(Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 401, 2))) < 1 Then
			unitSoftAttack = unitSoftAttack * 1 / 3
			hard_attack_AP = hard_attack_AP * 1 / 3
			soft_defense_AP = soft_defense_AP * 2 / 3
			hard_defense_AP = hard_defense_AP * 2 / 3
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Autonomous Modifier", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Autonomous Modifier", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Autonomous Modifier", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Autonomous Modifier", "Hard Defend", hard_defense_AP.ToString)

		' Entry 23 doubles soft attack and adds half to hard attack. Entry 24 then halves hard
		' attack, and the same entry later halves var 63 as well.
		If CInt(Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 23, 2))) > 0 Then
			unitSoftAttack *= 2
			hard_attack_AP = hard_attack_AP * 3 / 2
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Jetpack Modifier", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Jetpack Modifier", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Jetpack Modifier", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Jetpack Modifier", "Hard Defend", hard_defense_AP.ToString)

		If CInt(Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 24, 2))) > 0 Then
			hard_attack_AP = hard_attack_AP / 2
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Cupola Modifier", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Cupola Modifier", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Cupola Modifier", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Cupola Modifier", "Hard Defend", hard_defense_AP.ToString)

		' Ranged models, except those with weaponSec 6, take strong divisors: soft attack /4, hard
		' attack /6, soft defence /2 and hard defence /3. For example, soft attack 60 becomes 15.
		If Range > 0 And weaponSec <> 6 Then
			unitSoftAttack = unitSoftAttack / 4
			soft_defense_AP = soft_defense_AP / 2
			hard_attack_AP = hard_attack_AP / 6
			hard_defense_AP = hard_defense_AP / 3
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Ranged Indirect Modifier", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Ranged Indirect Modifier", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Ranged Indirect Modifier", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Ranged Indirect Modifier", "Hard Defend", hard_defense_AP.ToString)

		' Only high air attack is scaled here: 761 keeps half, 762 three quarters, 771 none, 772 a
		' quarter and 773 half. Bands 751-759 and the other numbers in these bands leave it
		' unchanged, and low air always keeps its value.
		If AfvSecondaryHardAttackMultpiplier > 0 Then

			If AfvSecondaryHardAttackMultpiplier >= 751 And AfvSecondaryHardAttackMultpiplier <= 759 Then

			ElseIf AfvSecondaryHardAttackMultpiplier >= 761 And AfvSecondaryHardAttackMultpiplier <= 769 Then

				If AfvSecondaryHardAttackMultpiplier = 761 Then
					_AfvSecondaryLargeAirAttack = _AfvSecondaryLargeAirAttack * 0.5
				End If
				If AfvSecondaryHardAttackMultpiplier = 762 Then
					_AfvSecondaryLargeAirAttack = _AfvSecondaryLargeAirAttack * 0.75
				End If

			ElseIf AfvSecondaryHardAttackMultpiplier >= 771 And AfvSecondaryHardAttackMultpiplier <= 779 Then

				If AfvSecondaryHardAttackMultpiplier = 771 Then
					_AfvSecondaryLargeAirAttack *= 0
				End If
				If AfvSecondaryHardAttackMultpiplier = 772 Then
					_AfvSecondaryLargeAirAttack = _AfvSecondaryLargeAirAttack * 0.25
				End If
				If AfvSecondaryHardAttackMultpiplier = 773 Then
					_AfvSecondaryLargeAirAttack = _AfvSecondaryLargeAirAttack * 0.5
				End If

			End If

		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Air Weapon Modifier", "Low Air Attack", _AfvSecondaryAirAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Air Weapon Modifier", "High Air Attack", _AfvSecondaryLargeAirAttack.ToString)

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Base Attacks", "Attacks", AttacksBase.ToString)
		' Multi-attack models spread their strength across their attacks, so soft attack 90 with 3
		' attacks becomes 30 per attack.
		If AttacksBase > 1 Then
			unitSoftAttack = unitSoftAttack / AttacksBase
			soft_defense_AP = soft_defense_AP / AttacksBase
			hard_attack_AP = hard_attack_AP / AttacksBase
			hard_defense_AP = hard_defense_AP / AttacksBase
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + AttacksBase.ToString + ") Divider", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + AttacksBase.ToString + ") Divider", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + AttacksBase.ToString + ") Divider", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Multiple Attack (" + AttacksBase.ToString + ") Divider", "Hard Defend", hard_defense_AP.ToString)

		' A ranged single-attack model with soft attack of 100 or more is split into extra
		' attacks. Soft 250 gives floor(2.5) = 2 extra, so 3 attacks at 250 / 3 ≈ 83, and the
		' other three values are divided the same way. powerIdealIncreased serves here only as a
		' scratch count.
		If AttacksBase <= 1 And unitSoftAttack >= 100 And Range >= 1 Then
			powerIdealIncreased = Math.Floor(unitSoftAttack / 100)
			AttacksBase = 1 + powerIdealIncreased
			unitSoftAttack = unitSoftAttack / AttacksBase
			soft_defense_AP = soft_defense_AP / AttacksBase

			hard_attack_AP = hard_attack_AP / AttacksBase
			hard_defense_AP = hard_defense_AP / AttacksBase
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Attacks Increase due to high Fire Power", "Attacks", AttacksBase.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Attacks Increase due to high Fire Power", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Attacks Increase due to high Fire Power", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Attacks Increase due to high Fire Power", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Attacks Increase due to high Fire Power", "Hard Defend", hard_defense_AP.ToString)


		' Both environment inputs come from rows 17 and 21 of the SE_Random 86 list. Entries
		' 201-203 tested here are the same entries read again below for the second engagement
		' group. These modifiers therefore apply when entry 201 or 203 is positive and entry 202
		' is not.
		If CintVal(game.Data.Designer) >= 188 Then
			Dim tmpIDScriptList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
			Dim tmpIntValueLO100 As Integer = Val(game.Data.StringListObj(tmpIDScriptList).GetData(0, 17, 2))
			Dim tmpIntValueMB As Integer = Val(game.Data.StringListObj(tmpIDScriptList).GetData(0, 21, 2))

			Dim tmpHidden As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 201, 2))
			Dim tmpPress As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 202, 2))
			Dim tmpProtectsFromPress As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 203, 2))

			If (tmpHidden > 0 Or tmpProtectsFromPress > 0) And tmpPress < 1 Then

				' Below 1000, melee values rise by the shortfall in thousandths: tmpIntValueMB 800
				' adds 20%, so 50 becomes 60. Values from 1000 to 1050 leave everything unchanged,
				' and ranged models skip both branches.
				If tmpIntValueMB < 1000 And Range < 1 Then
					unitSoftAttack = unitSoftAttack + ((unitSoftAttack * (1000 - tmpIntValueMB)) / 1000)
					soft_defense_AP = soft_defense_AP + ((soft_defense_AP * (1000 - tmpIntValueMB)) / 1000)
					hard_attack_AP = hard_attack_AP + ((hard_attack_AP * (1000 - tmpIntValueMB)) / 1000)
					hard_defense_AP = hard_defense_AP + ((hard_defense_AP * (1000 - tmpIntValueMB)) / 1000)
					_AfvSecondaryAirAttack = _AfvSecondaryAirAttack + ((_AfvSecondaryAirAttack * (1000 - tmpIntValueMB)) / 1000)
					_AfvSecondaryLargeAirAttack = _AfvSecondaryLargeAirAttack + ((_AfvSecondaryLargeAirAttack * (1000 - tmpIntValueMB)) / 1000)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Soft Attack", unitSoftAttack.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Soft Defend", soft_defense_AP.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Hard Attack", hard_attack_AP.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Hard Defend", hard_defense_AP.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Low Air", _AfvSecondaryAirAttack.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "High Air", _AfvSecondaryLargeAirAttack.ToString)
				End If
				If tmpIntValueMB > 1050 And Range < 1 Then
					' Above 1050, one factor from the table multiplies all six values. The bounds
					' are tested upward and the first that holds applies: 1250 gives 0.9, 1600
					' gives 0.8, and anything over 2050 gives 0.7. Each product is rounded by
					' CInt.
					Dim tmpAirPressureModifier As Single = 0.98

					If tmpIntValueMB < 1100 Then
						tmpAirPressureModifier = 0.98
					ElseIf tmpIntValueMB < 1200 Then
						tmpAirPressureModifier = 0.95
					ElseIf tmpIntValueMB <= 1300 Then
						tmpAirPressureModifier = 0.9
					ElseIf tmpIntValueMB <= 1500 Then
						tmpAirPressureModifier = 0.85
					ElseIf tmpIntValueMB <= 1750 Then
						tmpAirPressureModifier = 0.8
					ElseIf tmpIntValueMB <= 2050 Then
						tmpAirPressureModifier = 0.75
					Else
						tmpAirPressureModifier = 0.7
					End If

					unitSoftAttack = CInt(unitSoftAttack * tmpAirPressureModifier)
					soft_defense_AP = CInt(soft_defense_AP * tmpAirPressureModifier)
					hard_attack_AP = CInt(hard_attack_AP * tmpAirPressureModifier)
					hard_defense_AP = CInt(hard_defense_AP * tmpAirPressureModifier)
					_AfvSecondaryAirAttack = CInt(_AfvSecondaryAirAttack * tmpAirPressureModifier)
					_AfvSecondaryLargeAirAttack = CInt(_AfvSecondaryLargeAirAttack * tmpAirPressureModifier)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Soft Attack", unitSoftAttack.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Soft Defend", soft_defense_AP.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Hard Attack", hard_attack_AP.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Hard Defend", hard_defense_AP.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "Low Air", _AfvSecondaryAirAttack.ToString)
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Airpressure modifying projectile velocity", "High Air", _AfvSecondaryLargeAirAttack.ToString)

				End If
			End If

			If (tmpHidden > 0 Or tmpProtectsFromPress > 0) And tmpPress < 1 Then

				' The factor is 1 / sqrt(row 17 / 100), compressed in up to three stages and
				' capped at 3.0. Row 17 = 100 gives 1.0. Row 17 = 25 gives 2.0, which becomes 0.5
				' + sqrt(1.5) ≈ 1.72. Row 17 = 4 gives 5.0, then 2.62, then 1 + sqrt(1.62) ≈ 2.27.
				' Zero yields an infinite factor that ends at the cap, and 400 gives 0.5.
				Dim tmpVelocityKompPercentFuerGravity As Single = 1 / Math.Sqrt(tmpIntValueLO100 / 100)

				If tmpVelocityKompPercentFuerGravity > 1.5F Then
					tmpVelocityKompPercentFuerGravity = 0.5F + CSng(Math.Sqrt(tmpVelocityKompPercentFuerGravity - 0.5F))
				End If
				If tmpVelocityKompPercentFuerGravity > 2.0F Then
					tmpVelocityKompPercentFuerGravity = 1.0F + CSng(Math.Sqrt(tmpVelocityKompPercentFuerGravity - 1.0F))
				End If
				If tmpVelocityKompPercentFuerGravity > 2.5 Then
					tmpVelocityKompPercentFuerGravity = 1.5F + CSng(Math.Sqrt(tmpVelocityKompPercentFuerGravity - 1.5F))
				End If
				If tmpVelocityKompPercentFuerGravity > 3.0F Then
					tmpVelocityKompPercentFuerGravity = 3.0F
				End If

				If Range > 0 Then

					' Range is floored and then held at 1 or more: range 5 with factor 0.5 gives
					' 2, and with factor 1.72 it gives 8.
					Range = Math.Floor(Range * tmpVelocityKompPercentFuerGravity)
					If Range < 1 Then
						Range = 1
					End If
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Gravity modifying ranged weaponry", "Range", Range.ToString)
				End If

				If AfvSecondaryHardAttack > 0 Then
					' This product is rounded on assignment rather than floored, then held at 1 or
					' more; the report names this entry the AA range.
					AfvSecondaryHardAttack = AfvSecondaryHardAttack * tmpVelocityKompPercentFuerGravity

					If AfvSecondaryHardAttack < 1 Then
						AfvSecondaryHardAttack = 1
					End If
					If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Gravity modifying ranged weaponry", "AA Range", AfvSecondaryHardAttack.ToString)
				End If

			End If

		End If

		' Weapon bands 150-179 and 190-199 end with no defensive value. The same bands later get
		' no all-target strength in the second engagement group.
		If weaponPrim >= 190 And weaponPrim <= 199 Then
			soft_defense_AP = 0
			hard_defense_AP = 0
		End If

		If weaponPrim >= 150 And weaponPrim <= 179 Then
			soft_defense_AP = 0
			hard_defense_AP = 0
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Zero Defensive Power Modifier", "Soft Attack", unitSoftAttack.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Zero Defensive Power Modifier", "Soft Defend", soft_defense_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Zero Defensive Power Modifier", "Hard Attack", hard_attack_AP.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Zero Defensive Power Modifier", "Hard Defend", hard_defense_AP.ToString)

		' Slots 37, 41, 44 and 75 carry the same numbers as the model entries their values came
		' from.
		game.Data.SFTypeObj(typ).SFTypeVar(30) = unitSoftAttack
		game.Data.SFTypeObj(typ).SFTypeVar(31) = soft_defense_AP
		game.Data.SFTypeObj(typ).SFTypeVar(32) = hard_attack_AP
		game.Data.SFTypeObj(typ).SFTypeVar(33) = hard_defense_AP
		game.Data.SFTypeObj(typ).SFTypeVar(44) = Range

		If AttacksBase > 0 Then
			game.Data.SFTypeObj(typ).SFTypeVar(75) = AttacksBase
		End If

		game.Data.SFTypeObj(typ).SFTypeVar(37) = weaponSec
		game.Data.SFTypeObj(typ).SFTypeVar(41) = weaponPrim
		game.Data.SFTypeObj(typ).SFTypeVar(14) = _AfvSecondaryAirAttack
		game.Data.SFTypeObj(typ).SFTypeVar(21) = _AfvSecondaryLargeAirAttack
		game.Data.SFTypeObj(typ).SFTypeVar(24) = AfvSecondaryHardAttack
		game.Data.SFTypeObj(typ).SFTypeVar(20) = AfvSecondaryHardAttackMultpiplier

		BattleWAVFile = ""
		' These checks run in order and later ones overwrite earlier ones. A var 82 type gets
		' monster.wav unless its weaponPrim is in 61-69 or 151-179, or its multiplier is in one of
		' the three bands checked last. weaponSec is consulted only when weaponPrim is outside the
		' rifle, rocket and MG bands.
		If game.Data.SFTypeObj(typ).SFTypeVar(82) > 0 Then
			BattleWAVFile = "monster.wav"

		ElseIf weaponPrim >= 11 And weaponPrim <= 19 Then
			If weaponPrim = 11 Then BattleWAVFile = "rifle_slug.wav"
			If weaponPrim = 12 Then BattleWAVFile = "rifle_carbine.wav"
			If weaponPrim = 13 Then BattleWAVFile = "rifle_automatic.wav"
			If weaponPrim = 14 Then BattleWAVFile = "rifle_carbine.wav"
			If weaponPrim = 15 Then BattleWAVFile = "rifle_gauss.wav"
			If weaponPrim = 16 Then BattleWAVFile = "rifle_gauss.wav"
			If weaponPrim = 17 Then BattleWAVFile = "rifle_laser.wav"
			If weaponPrim = 18 Then BattleWAVFile = "rifle_plasma.wav"
		ElseIf weaponPrim >= 60 And weaponPrim <= 69 Then
			If weaponPrim = 60 Then BattleWAVFile = "rpg.wav"
			If weaponPrim = 61 Then BattleWAVFile = "rpg2.wav"
			If weaponPrim = 62 Then BattleWAVFile = "rpg3.wav"
			If weaponPrim = 63 Then BattleWAVFile = "rifle_slug.wav"
			If weaponPrim = 64 Then BattleWAVFile = "rifle_slug.wav"
		ElseIf (weaponPrim >= 40 And weaponPrim <= 49) Or (weaponPrim >= 50 And weaponPrim <= 59) Or (weaponPrim >= 140 And weaponPrim <= 149) Then
			If weaponPrim = 40 Or weaponPrim = 50 Or weaponPrim = 140 Then BattleWAVFile = "mg_slug.wav"
			If weaponPrim = 41 Or weaponPrim = 51 Or weaponPrim = 141 Then BattleWAVFile = "mg_slug2.wav"
			If weaponPrim = 42 Or weaponPrim = 52 Or weaponPrim = 142 Then BattleWAVFile = "mg_highspeed.wav"
			If weaponPrim = 43 Or weaponPrim = 53 Or weaponPrim = 143 Then BattleWAVFile = "mg_slug2.wav"
			If weaponPrim = 44 Or weaponPrim = 54 Or weaponPrim = 144 Then BattleWAVFile = "mg_gauss.wav"
			If weaponPrim = 45 Or weaponPrim = 55 Or weaponPrim = 145 Then BattleWAVFile = "mg_gauss.wav"
			If weaponPrim = 46 Or weaponPrim = 56 Or weaponPrim = 146 Then BattleWAVFile = "mg_laser.wav"
			If weaponPrim = 47 Or weaponPrim = 57 Or weaponPrim = 147 Then BattleWAVFile = "mg_plasma.wav"
		ElseIf weaponSec <= 2 Then
			If weaponPrim >= 41 And weaponPrim <= 59 Then
				BattleWAVFile = "mg_slug.wav"
			ElseIf (weaponPrim >= 141 And weaponPrim <= 149) Then
				BattleWAVFile = "mg_slug.wav"
			ElseIf weaponPrim >= 81 And weaponPrim <= 129 Then
				BattleWAVFile = "gun_slug.wav"
			ElseIf (weaponPrim = 132) Then
				BattleWAVFile = "gun_slug.wav"
			End If
		ElseIf weaponSec >= 3 And weaponSec <= 4 Then
			If weaponPrim >= 11 And weaponPrim <= 19 Then
				BattleWAVFile = "rifle_laser.wav"
			ElseIf weaponPrim >= 41 And weaponPrim <= 59 Then
				BattleWAVFile = "mg_laser.wav"
			ElseIf (weaponPrim >= 141 And weaponPrim <= 149) Then
				BattleWAVFile = "mg_laser.wav"
			ElseIf weaponPrim >= 81 And weaponPrim <= 129 Then
				BattleWAVFile = "gun_laser.wav"
			End If
		ElseIf weaponSec = 5 Then
			If weaponPrim >= 11 And weaponPrim <= 19 Then
				BattleWAVFile = "rifle_plasma.wav"
			ElseIf weaponPrim >= 41 And weaponPrim <= 59 Then
				BattleWAVFile = "mg_plasma.wav"
			ElseIf (weaponPrim >= 141 And weaponPrim <= 149) Then
				BattleWAVFile = "mg_plasma.wav"
			ElseIf weaponPrim >= 81 And weaponPrim <= 129 Then
				BattleWAVFile = "gun_plasma.wav"
			End If
		ElseIf weaponSec = 6 Then
			BattleWAVFile = "nuke.wav"
		End If

		If weaponPrim >= 61 And weaponPrim <= 69 Then
			BattleWAVFile = "rpg_slug.wav"
		End If

		If weaponPrim >= 151 And weaponPrim <= 179 Then
			BattleWAVFile = "blow.wav"

		End If

		If weaponPrim >= 151 And weaponPrim <= 179 Then
			BattleWAVFile = "blow.wav"

		End If

		If AfvSecondaryHardAttackMultpiplier >= 751 And AfvSecondaryHardAttackMultpiplier <= 759 Then
			BattleWAVFile = "blow.wav"

		ElseIf AfvSecondaryHardAttackMultpiplier >= 761 And AfvSecondaryHardAttackMultpiplier <= 769 Then
			BattleWAVFile = "gun_slug.wav"

		ElseIf AfvSecondaryHardAttackMultpiplier >= 771 And AfvSecondaryHardAttackMultpiplier <= 779 Then
			BattleWAVFile = "rpg_slug.wav"

		End If

		game.Data.SFTypeObj(typ).BattleWAV = BattleWAVFile

		' techs
		Dim attackMorale As Integer
		Dim defenseMorale As Integer
		Dim weaponAmmoTech As Integer
		Dim Armor_HPs_Tech As Integer
		Dim AT_Tech As Integer

		' Entry 4 is the hitpoint base and entry 26 its percentage. Entry 13 is added against
		' infantry, and entry 42 picks the size rule below.
		attackMorale = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 4, 2))
		defenseMorale = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 38, 2))
		weaponAmmoTech = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 42, 2))
		AT_Tech = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 13, 2))
		Armor_HPs_Tech = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 26, 2))

		If game.EditObj.se1_DthAverage Then
			Armor_HPs_Tech = 100
		End If

		' Light models without entry 38 ignore the armour percentage. At size 2 the limit is 70,
		' so entry 4 = 60 keeps its full 60. A heavier base is scaled, so 200 at 80% becomes 160.
		If attackMorale <= 30 + (20 * size) And defenseMorale = 0 Then
			Armor_HPs_Tech = 100
		End If

		attackMorale = attackMorale * Armor_HPs_Tech / 100

		Dim specialAmmoRelationReportString As String

		If weaponAmmoTech > 0 Then
			specialAmmoRelationReportString = game.Data.StringListObj(UnitNationalityListID).GetData(2, weaponAmmoTech, 3)
		Else
			specialAmmoRelationReportString = ""
		End If

		Dim unitHPHard As Integer
		Dim unitHPInf As Integer

		' Entry 42 at 30 or less uses the full base for both values, plus AT_Tech against
		' infantry. Above 30 with a configured move type below 8, the infantry value shrinks with
		' size: base 160 at size 5 gives 80 + AT_Tech. Above 30 with move type 8 or more, neither
		' branch runs and both values stay 0 until later steps.
		If weaponAmmoTech <= 30 Then
			unitHPHard = attackMorale
			unitHPInf = attackMorale + AT_Tech
		ElseIf moveTypeModifiedByMoveCfgData < 8 Then
			If size <= 3 Then
				unitHPHard = attackMorale
				unitHPInf = CInt(attackMorale * 0.7) + AT_Tech
			ElseIf size <= 4 Then
				unitHPHard = attackMorale
				unitHPInf = CInt(attackMorale * 0.6) + AT_Tech
			ElseIf size <= 6 Then
				unitHPHard = attackMorale
				unitHPInf = CInt(attackMorale * 0.5) + AT_Tech
			ElseIf size <= 8 Then
				unitHPHard = attackMorale
				unitHPInf = CInt(attackMorale * 0.4) + AT_Tech
			Else
				unitHPHard = attackMorale
				unitHPInf = CInt(attackMorale * 0.3) + AT_Tech
			End If
		End If

		' Configured move type 7 gains half again on both values. The immobility switch made from
		' gFactor does not count here.
		If moveTypeModifiedByMoveCfgData = 7 Then
			unitHPHard = unitHPHard * 3 / 2
			unitHPInf = unitHPInf * 3 / 2
		End If

		' Type 21 gets extra armour. From Designer 186 it is a fixed amount from the SE_Data 446
		' list, looked up by weaponPrim, with half of it added against infantry. Earlier versions
		' add a third of the final hard attack to both values and then double the hard value.
		If unittype = 21 Then
			If CInt(Val(game.Data.Designer)) >= 186 Then
				Dim special_500scriptLISTID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 446, 0, 0))
				Dim tmp_AP_500 As Integer = Val(game.Data.StringListObj(special_500scriptLISTID).GetData(0, weaponPrim, 1))
				unitHPHard = unitHPHard + tmp_AP_500
				unitHPInf = unitHPInf + CInt(tmp_AP_500 / 2)

			Else
				unitHPHard = unitHPHard + CInt(hard_attack_AP / 3)
				unitHPInf = unitHPInf + CInt(hard_attack_AP / 3)
				unitHPHard = unitHPHard * 2
			End If

		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Size, AT Gun rule, Armour Strength and Small Arms Protection Points", "Hitpoints", unitHPHard.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Size, AT Gun rule, Armour Strength and Small Arms Protection Points", "Hitpoints vs Inf", unitHPInf.ToString)

		' Large models get extra hard hitpoints only, from ×1.1 at size 6 up to ×1.5 at size 10
		' and above; for example, 160 at size 8 becomes 208.
		If CInt(Val(game.Data.Designer)) >= 186 Then
			If size >= 10 Then
				unitHPHard = unitHPHard * 1.5
			ElseIf size >= 9 Then
				unitHPHard = unitHPHard * 1.4
			ElseIf size >= 8 Then
				unitHPHard = unitHPHard * 1.3
			ElseIf size >= 7 Then
				unitHPHard = unitHPHard * 1.2
			ElseIf size >= 6 Then
				unitHPHard = unitHPHard * 1.1

			End If

			If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Sheer size modifier", "Hitpoints", unitHPHard.ToString)

		End If

		' This is the possibly overridden ratio, and only ratio 1 divides; 208 becomes 42 after
		' rounding 41.6.
		If ratio = 1 Then
			unitHPHard = unitHPHard / 5
			unitHPInf = unitHPInf / 5
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Low Ratio modifier", "Hitpoints", unitHPHard.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Low Ratio modifier", "Hitpoints vs Inf", unitHPInf.ToString)

		Dim HasEnergyShield As Integer = 0
		' An entry 38 equal to 4 replaces both values with the armour-scaled base. This discards
		' the ammo, size, type-21 and ratio steps and marks the type as shielded in var 76.
		If defenseMorale = 4 Then
			HasEnergyShield = 1
			unitHPHard = attackMorale
			unitHPInf = attackMorale
		End If

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Energy Shield", "Hitpoints", unitHPHard.ToString)
		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Energy Shield", "Hitpoints vs Inf", unitHPInf.ToString)

		game.Data.SFTypeObj(typ).SFTypeVar(34) = unitHPHard
		game.Data.SFTypeObj(typ).SFTypeVar(40) = unitHPInf
		game.Data.SFTypeObj(typ).SFTypeVar(38) = defenseMorale
		game.Data.SFTypeObj(typ).SFTypeVar(42) = weaponAmmoTech
		game.Data.SFTypeObj(typ).SFTypeVar(76) = HasEnergyShield

		' For AI regimes, model entries 402-407 are lowered by a percentage chosen from row 42 of
		' the damage model list and the unit's class, never below 1. The new values go back into
		' the shared model list, so each further call reduces them again, and vars 62-67 below
		' read the reduced numbers. Stand values other than 0, 10, 20 or 30 and above give no
		' loss.
		If game.Data.RegimeObj(regNr).AI Then
			Dim Stand As Integer = Val(game.Data.StringListObj(UnitDamageModelListID).GetData(0, 42, 2))
			Dim tmpProb As Integer
			Dim bougSrc As Integer
			Dim tmpLostPerc As Integer
			bougSrc = 402

			Do
				tmpProb = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, bougSrc, 2))

				If tmpProb > 0 Then

					tmpLostPerc = 0

					' Theater 2 is tested first, so it takes precedence over the unit type. At
					' every Stand level, types 131-133 lose the most and types 9 and below the
					' least.
					If game.Data.SFTypeObj(typ).Theater = 2 Then
						If Stand = 0 Then tmpLostPerc = 20
						If Stand = 10 Then tmpLostPerc = 50
						If Stand = 20 Then tmpLostPerc = 60
						If Stand >= 30 Then tmpLostPerc = 70
					ElseIf unittype >= 131 And unittype <= 133 Then
						If Stand = 0 Then tmpLostPerc = 40
						If Stand = 10 Then tmpLostPerc = 60
						If Stand = 20 Then tmpLostPerc = 70
						If Stand >= 30 Then tmpLostPerc = 80
					ElseIf unittype <= 9 Then
						If Stand = 0 Then tmpLostPerc = 0
						If Stand = 10 Then tmpLostPerc = 0
						If Stand = 20 Then tmpLostPerc = 20
						If Stand >= 30 Then tmpLostPerc = 50
					Else
						If Stand = 0 Then tmpLostPerc = 0
						If Stand = 10 Then tmpLostPerc = 30
						If Stand = 20 Then tmpLostPerc = 50
						If Stand >= 30 Then tmpLostPerc = 70
					End If

					If tmpLostPerc > 0 Then
						' Example: an entry of 50 with 30% loss becomes 35. An entry of 2 with 70%
						' gives 0.6, which rounds to 1, and the floor keeps every result at 1 or
						' more.
						tmpProb = tmpProb - (tmpProb * tmpLostPerc / 100)

						If tmpProb < 1 Then
							tmpProb = 1
						End If

						game.Data.StringListObj(modelStringListId).SetData2(0, modelId, 1, bougSrc, 2, tmpProb, False)

					End If

				End If

				bougSrc = bougSrc + 1

			Loop While bougSrc <= 407

		End If
		' Entries 92 and 73 are copied into the same-numbered slots. Var 92 is read back below to
		' shrink area strength.
		game.Data.SFTypeObj(typ).SFTypeVar(92) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 92, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(73) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 73, 2))

		If specialGRadjustmentCode = 3 Then
			Soft_Attack_AP = Soft_Attack_AP + 125
		End If

		' The value is written back whenever it is positive, so under code 3 the stored entry
		' grows by 125 on every call.
		If Soft_Attack_AP > 0 Then
			game.Data.StringListObj(modelStringListId).SetData2(0, modelId, 1, 540, 2, Soft_Attack_AP, True)
		End If

		game.Data.SFTypeObj(typ).SFTypeVar(74) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 74, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(77) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 77, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(78) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 78, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(95) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 95, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(72) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 72, 2))
		If specialGRadjustmentCode = 1 Then
			game.Data.SFTypeObj(typ).SFTypeVar(72) += 50
		End If
		game.Data.SFTypeObj(typ).SFTypeVar(61) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 401, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(62) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 402, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(63) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 403, 2))

		' This halving is also written back to entry 403, so repeated calls keep halving it.
		If CInt(Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 24, 2))) > 0 Then
			If game.Data.SFTypeObj(typ).SFTypeVar(63) > 0 Then
				game.Data.SFTypeObj(typ).SFTypeVar(63) = game.Data.SFTypeObj(typ).SFTypeVar(63) / 2
				game.Data.StringListObj(modelStringListId).SetData2(0, modelId, 1, 403, 2, game.Data.SFTypeObj(typ).SFTypeVar(63), False)
			End If
		End If

		' Entries 404-408 continue the pattern in which entries 401-403 fill slots 61-63, landing
		' in slots 64-68.
		game.Data.SFTypeObj(typ).SFTypeVar(64) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 404, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(65) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 405, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(66) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 406, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(67) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 407, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(68) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 408, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(95) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 95, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(96) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 96, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(97) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 97, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(98) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 98, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(83) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 83, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(84) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 84, 2))
		game.Data.SFTypeObj(typ).SFTypeVar(85) = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 85, 2))

		Dim StructureDam_Per_Tick As Integer = 0
		' Structure damage is a thirtieth of the firepower-scaled entry 2, including the code 3
		' boost, not of the modified attack values; 96 gives 3. Other weapon bands get 0.
		If weaponPrim >= 81 And weaponPrim <= 131 Then
			StructureDam_Per_Tick = Low_Air_Attack_AP / 30
		ElseIf weaponPrim >= 151 And weaponPrim <= 189 Then
			StructureDam_Per_Tick = Low_Air_Attack_AP / 30
		ElseIf weaponPrim >= 180 And weaponPrim <= 189 Then
			StructureDam_Per_Tick = Low_Air_Attack_AP / 30
		ElseIf weaponPrim >= 190 And weaponPrim <= 199 Then
			StructureDam_Per_Tick = Low_Air_Attack_AP / 30
		End If

		game.Data.SFTypeObj(typ).SFTypeVar(93) = StructureDam_Per_Tick

		If UnitCombatReportListID > -1 Then game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Weapon Type and Fire Power", "Structural Dam. Points", game.Data.SFTypeObj(typ).SFTypeVar(93).ToString)

		Dim EngagementFlag1 As Integer
		Dim EngagementFirestrength1 As Integer
		Dim EngagementAllFirestrength1 As Integer
		Dim EngagementFlag2 As Integer
		Dim EngagementFirestrength2 As Integer
		Dim EngagementAllFirestrength2 As Integer
		Dim EngagementAreaFirestrength2 As Integer
		Dim EngagementFlag3 As Integer
		Dim EngagementFirestrength3 As Integer
		Dim EngagementAllFirestrength3 As Integer

		' Entries 21 and 22 are percentage reductions for the first and second engagement groups.
		' Within each group, later entries overwrite earlier ones, so the last positive entry
		' decides the flag. Only entries 101 and 201 are reduced by supply.
		Dim LargeSupply As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 21, 2))
		Dim SmallSupply As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 22, 2))

		Dim AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 101, 2))
		If AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 > 0 Then
			' Example: entry 101 = 40 with LargeSupply 25 gives 40 - 10 = 30 fire strength and 45
			' all-target strength.
			AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 = AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 - CInt((AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 * LargeSupply) / 100)
			EngagementFlag1 = 1

			EngagementFirestrength1 = AfvSecondaryHardAttackInSuplyPointsTimes5_Range10
			EngagementAllFirestrength1 = (1.5) * AfvSecondaryHardAttackInSuplyPointsTimes5_Range10

		End If

		AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 102, 2))
		If AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 > 0 Then
			EngagementFlag1 = 15
			EngagementFirestrength1 = AfvSecondaryHardAttackInSuplyPointsTimes5_Range10
			EngagementAllFirestrength1 = (1.5) * AfvSecondaryHardAttackInSuplyPointsTimes5_Range10
		End If

		AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 103, 2))
		If AfvSecondaryHardAttackInSuplyPointsTimes5_Range10 > 0 Then
			EngagementFlag1 = 4
			EngagementFirestrength1 = AfvSecondaryHardAttackInSuplyPointsTimes5_Range10
			EngagementAllFirestrength1 = (1.5) * AfvSecondaryHardAttackInSuplyPointsTimes5_Range10
		End If
		Dim tempsoftattackAP_InSupplypointsTimes5_Range1 As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 201, 2))
		If tempsoftattackAP_InSupplypointsTimes5_Range1 > 0 Then
			' Example: entry 201 = 60 with SmallSupply 25 gives 60 - 15 = 45. Unit group 0 divides
			' by 3 for an all-target strength of 15, while other groups divide by 2 and get 22
			' after rounding 22.5 to even. Area strength is 54, and all-target strength is never
			' left below 1.
			tempsoftattackAP_InSupplypointsTimes5_Range1 = tempsoftattackAP_InSupplypointsTimes5_Range1 - Math.Floor((tempsoftattackAP_InSupplypointsTimes5_Range1 * SmallSupply) / 100)
			If tempsoftattackAP_InSupplypointsTimes5_Range1 < 1 Then
				tempsoftattackAP_InSupplypointsTimes5_Range1 = 1
			End If

			EngagementFlag2 = 10
			EngagementFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1

			If UnitGroupID = 0 Then
				EngagementAllFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 / 3
			Else
				EngagementAllFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 / 2

			End If

			EngagementAreaFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 * 1.2

			If EngagementFirestrength2 > 0 And EngagementAllFirestrength2 < 1 Then
				EngagementAllFirestrength2 = 1

			End If

		End If

		tempsoftattackAP_InSupplypointsTimes5_Range1 = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 202, 2))
		If tempsoftattackAP_InSupplypointsTimes5_Range1 > 0 Then

			EngagementFlag2 = 15
			EngagementFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1

			If UnitGroupID = 0 Then
				EngagementAllFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 / 3
			Else
				EngagementAllFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 / 2

			End If

			EngagementAreaFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 * 1.2

			If EngagementFirestrength2 > 0 And EngagementAllFirestrength2 < 1 Then
				EngagementAllFirestrength2 = 1

			End If

		End If

		tempsoftattackAP_InSupplypointsTimes5_Range1 = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 203, 2))
		If tempsoftattackAP_InSupplypointsTimes5_Range1 > 0 Then

			EngagementFlag2 = 4
			EngagementFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1

			If UnitGroupID = 0 Then
				EngagementAllFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 / 3
			Else
				EngagementAllFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 / 2

			End If

			EngagementAreaFirestrength2 = tempsoftattackAP_InSupplypointsTimes5_Range1 * 1.2

			If EngagementFirestrength2 > 0 And EngagementAllFirestrength2 < 1 Then
				EngagementAllFirestrength2 = 1

			End If

		End If

		' From Designer 186, types other than 1 and 71 whose attack trails their defence get their
		' all-target strength raised by the better attack-to-defence ratio, with the boost capped
		' at ×4. Example: soft 20 against 40 and hard 10 against 40 give max(0.5, 0.25) = 0.5, so
		' 15 becomes 30.
		If CInt(Val(game.Data.Designer)) >= 186 Then
			If unittype <> 1 And unittype <> 71 Then
				If unitSoftAttack < soft_defense_AP Or hard_attack_AP < hard_defense_AP Then
					If EngagementFirestrength2 > 0 Then
						Dim tmpA As Single = unitSoftAttack / soft_defense_AP
						Dim tmpB As Single = hard_attack_AP / hard_defense_AP

						tmpA = Math.Max(tmpA, tmpB)

						If tmpA < 1.0F Then
							EngagementAllFirestrength2 = EngagementAllFirestrength2 * (1.0F / Math.Max(0.25F, tmpA))

						End If

					End If

				End If

			End If

		End If
		If weaponPrim >= 190 And weaponPrim <= 199 Then
			EngagementAllFirestrength2 = 0

		End If
		If weaponPrim >= 150 And weaponPrim <= 179 Then
			EngagementAllFirestrength2 = 0

		End If

		' Without entry 203, ranged models lift area strength to at least 1.5 times fire strength:
		' fire 45 gives 67.5, which beats 54 and rounds to 68 on assignment. A var 92 above 0 then
		' divides area strength by 10.
		tempsoftattackAP_InSupplypointsTimes5_Range1 = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 203, 2))
		If tempsoftattackAP_InSupplypointsTimes5_Range1 < 1 Then
			If Range > 0 Then
				If CInt(EngagementFirestrength2 * 1.5) > EngagementAreaFirestrength2 Then
					EngagementAreaFirestrength2 = EngagementFirestrength2 * 1.5

				End If
			End If
		End If

		If game.Data.SFTypeObj(typ).SFTypeVar(92) > 0 Then
			EngagementAreaFirestrength2 = EngagementAreaFirestrength2 / 10

		End If

		' The third group has no supply reduction. Its all-target strength is double its fire
		' strength, and entry 302 overrides entry 301.
		tempsoftattackAP_InSupplypointsTimes5_Range1 = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 301, 2))
		If tempsoftattackAP_InSupplypointsTimes5_Range1 > 0 Then
			EngagementFlag3 = 7
			EngagementFirestrength3 = tempsoftattackAP_InSupplypointsTimes5_Range1
			EngagementAllFirestrength3 = tempsoftattackAP_InSupplypointsTimes5_Range1 * 2
		End If

		tempsoftattackAP_InSupplypointsTimes5_Range1 = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 302, 2))
		If tempsoftattackAP_InSupplypointsTimes5_Range1 > 0 Then
			EngagementFlag3 = 15
			EngagementFirestrength3 = tempsoftattackAP_InSupplypointsTimes5_Range1
			EngagementAllFirestrength3 = tempsoftattackAP_InSupplypointsTimes5_Range1 * 2

		End If

		' Flag 10 means entry 201 was the last positive second-group entry. The percentage in
		' entry 211 then raises area strength, so 54 with 20 becomes 64.8, rounded to 65.
		If EngagementFlag2 = 10 Then
			Dim tmpTechNr As Integer
			tmpTechNr = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 211, 2))

			If tmpTechNr > 0 Then
				If UnitCombatReportListID >= 0 Then

					game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Tech", "Base Ammunition Carry", EngagementAreaFirestrength2.ToString)
				End If
				EngagementAreaFirestrength2 = EngagementAreaFirestrength2 + ((EngagementAreaFirestrength2 * tmpTechNr) / 100)
				If UnitCombatReportListID >= 0 Then

					game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Tech", "Increased Ammunitions Carrying", EngagementAreaFirestrength2.ToString)
				End If
			End If
		End If

		' Slot 52 receives the first group's all-target strength and slot 53 the second group's
		' area strength, so the slots are not in group order. Slot 17 repeats the second group's
		' fire strength.
		game.Data.SFTypeObj(typ).SFTypeVar(45) = EngagementFlag1
		game.Data.SFTypeObj(typ).SFTypeVar(46) = EngagementFirestrength1
		game.Data.SFTypeObj(typ).SFTypeVar(47) = EngagementFlag2
		game.Data.SFTypeObj(typ).SFTypeVar(48) = EngagementFirestrength2
		game.Data.SFTypeObj(typ).SFTypeVar(49) = EngagementAllFirestrength2
		game.Data.SFTypeObj(typ).SFTypeVar(50) = EngagementFlag3
		game.Data.SFTypeObj(typ).SFTypeVar(51) = EngagementFirestrength3
		game.Data.SFTypeObj(typ).SFTypeVar(52) = EngagementAllFirestrength1
		game.Data.SFTypeObj(typ).SFTypeVar(53) = EngagementAreaFirestrength2
		game.Data.SFTypeObj(typ).SFTypeVar(54) = EngagementAllFirestrength3

		game.Data.SFTypeObj(typ).SFTypeVar(22) = size
		game.Data.SFTypeObj(typ).SFTypeVar(17) = EngagementFirestrength2

		' Ammunition weight is added to the Weight that was already multiplied by five. Flags 1, 5
		' and 15 add nothing, flag 10 adds a quarter rounded up, and any other flag adds its whole
		' amount. Example: flag 4 with 30 and flag 10 with 54 give 30 + 14 = 44. With no
		' ammunition weight, Weight2 keeps its old value; before Designer 190 it is set equal to
		' Weight.
		If CintVal(game.Data.Designer) >= 190 Then
			Dim tmpAmmoWeightInTons As Integer = 0
			Dim tmpFlag1 As Integer = game.Data.SFTypeObj(typ).SFTypeVar(45)
			Dim tmpMuni1 As Integer = game.Data.SFTypeObj(typ).SFTypeVar(52)
			Dim tmpFlag2 As Integer = game.Data.SFTypeObj(typ).SFTypeVar(47)
			Dim tmpMuni2 As Integer = game.Data.SFTypeObj(typ).SFTypeVar(53)
			Dim tmpFlag3 As Integer = game.Data.SFTypeObj(typ).SFTypeVar(50)
			Dim tmpMuni3 As Integer = game.Data.SFTypeObj(typ).SFTypeVar(54)

			If tmpFlag1 <> 1 And tmpFlag1 <> 5 And tmpFlag1 <> 15 And tmpFlag1 <> 10 Then
				If tmpMuni1 > 0 Then tmpAmmoWeightInTons = tmpAmmoWeightInTons + tmpMuni1
			End If
			If tmpFlag2 <> 1 And tmpFlag2 <> 5 And tmpFlag2 <> 15 And tmpFlag2 <> 10 Then
				If tmpMuni2 > 0 Then tmpAmmoWeightInTons = tmpAmmoWeightInTons + tmpMuni2
			End If
			If tmpFlag3 <> 1 And tmpFlag3 <> 5 And tmpFlag3 <> 15 And tmpFlag3 <> 10 Then
				If tmpMuni3 > 0 Then tmpAmmoWeightInTons = tmpAmmoWeightInTons + tmpMuni3
			End If

			If tmpFlag1 = 10 Then
				If tmpMuni1 > 0 Then tmpAmmoWeightInTons = tmpAmmoWeightInTons + Math.Ceiling(tmpMuni1 * 0.25)
			End If
			If tmpFlag2 = 10 Then
				If tmpMuni2 > 0 Then tmpAmmoWeightInTons = tmpAmmoWeightInTons + Math.Ceiling(tmpMuni2 * 0.25)
			End If
			If tmpFlag3 = 10 Then
				If tmpMuni3 > 0 Then tmpAmmoWeightInTons = tmpAmmoWeightInTons + Math.Ceiling(tmpMuni3 * 0.25)
			End If

			If tmpAmmoWeightInTons > 0 Then
				game.Data.SFTypeObj(typ).Weight2 = game.Data.SFTypeObj(typ).Weight + tmpAmmoWeightInTons
			End If
		Else
			game.Data.SFTypeObj(typ).Weight2 = game.Data.SFTypeObj(typ).Weight
		End If

		' The description is built only for a positive unit type. The engine sentence is left out
		' when there is no speed text.
		Dim UnittypeString As String
		If unittype > 0 Then
			UnittypeString = game.Data.StringListObj(UnitTypeListID).GetData(0, unittype, 1)
			specs = "This is an " + UnittypeString + ". "
			If specialWeaponRelationReportString.Length > 0 Then
				specs = specs + "Its main armament is a " + specialWeaponRelationReportString + ". "
			Else
				specs = specs + "It has no armament. "
			End If

			If specialAmmoRelationReportString.Length > 0 Then
				specs = specs + "It has been issued " + specialAmmoRelationReportString + ". "
			End If

			If moveSpeedReportString.Length > 0 Then
				specs = specs + "With a " + moveSpeedReportString + " it has a " + specialEngineRelationReportString + ". "
			End If
		Else
			UnittypeString = ""
			specs = ""
		End If

		' Ranged or shielded types get role slot 8 set to 100 and slots 6 and 10 set to 0. Types
		' 131-133 then override this with slot 12 at 100 and the other three at 0. All other types
		' keep their existing role scores.
		If Range > 0 Then
			game.Data.SFTypeObj(typ).AIRoleScore(6) = 0
			game.Data.SFTypeObj(typ).AIRoleScore(8) = 100
			game.Data.SFTypeObj(typ).AIRoleScore(10) = 0
		ElseIf HasEnergyShield > 0 Then

			game.Data.SFTypeObj(typ).AIRoleScore(6) = 0
			game.Data.SFTypeObj(typ).AIRoleScore(8) = 100
			game.Data.SFTypeObj(typ).AIRoleScore(10) = 0
		End If
		If unittype = 131 Or unittype = 132 Or unittype = 133 Then
			game.Data.SFTypeObj(typ).AIRoleScore(6) = 0
			game.Data.SFTypeObj(typ).AIRoleScore(8) = 0
			game.Data.SFTypeObj(typ).AIRoleScore(10) = 0
			game.Data.SFTypeObj(typ).AIRoleScore(12) = 100
		End If

		' Var 28 is reset first, so a model without entry 231 clears a value left by an earlier
		' call. HidePts itself is added to rather than set, so each call raises it again by the
		' entry, plus 20 under code 1.
		Dim hidepts As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 231, 2))

		game.Data.SFTypeObj(typ).SFTypeVar(28) = 0
		If hidepts > 0 Then
			game.Data.SFTypeObj(typ).SFTypeVar(28) = hidepts
		End If

		game.Data.SFTypeObj(typ).HidePts += Math.Max(0, game.Data.SFTypeObj(typ).SFTypeVar(28))

		If specialGRadjustmentCode = 1 Then
			game.Data.SFTypeObj(typ).HidePts += 20
		End If

		If UnitCombatReportListID > -1 And game.Data.SFTypeObj(typ).HidePts > 0 Then
			game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Tech", "Hide Pts", game.Data.SFTypeObj(typ).HidePts.ToString)
		End If

		' Vars 29 and 27 are likewise reset before taking entries 241 and 242, which are copied
		' only when positive; report rows also appear only for positive values.
		Dim ablat As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 241, 2))

		game.Data.SFTypeObj(typ).SFTypeVar(29) = 0
		If UnitCombatReportListID > -1 And ablat > 0 Then
			game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Tech", "Ablat%", ablat.ToString)
		End If

		If ablat > 0 Then
			game.Data.SFTypeObj(typ).SFTypeVar(29) = ablat
		End If

		Dim ReconByRanged As Integer = Val(game.Data.StringListObj(modelStringListId).GetData2(0, modelId, 1, 242, 2))

		game.Data.SFTypeObj(typ).SFTypeVar(27) = 0
		If UnitCombatReportListID > -1 And ReconByRanged > 0 Then
			game.Data.StringListObj(UnitCombatReportListID).AddRowWithData(modelId.ToString, "53", "Based on Tech", "ReconByRanged", ReconByRanged.ToString)
		End If

		If ReconByRanged > 0 Then
			game.Data.SFTypeObj(typ).SFTypeVar(27) = ReconByRanged
		End If

		Return specs

	End Function

End Class
