' Event helpers on RepublicaClass that read and edit game string-list tables, each finding its
' tables through SE_Data entry numbers. One routine spends a regime's shady points per province.
' It then ranks regions whose listed heroes sit in those provinces and stamps the current round as
' their revolution-hero mark. The other two routines tidy up a regime's headquarters and its
' advisor-to-HQ links. They share no state and need no call order, since each resolves its own
' list ids on entry.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Math
Imports Newtonsoft.Json

Partial Public Class RepublicaClass



	''' <summary>
	''' Reads the province list, the Reg list (used both as region and rebel-region list), the rebel
	''' hero list and the unit list. It resets shadyPoints on regId's provinces, collects candidate
	''' regions in a SimpleList, and writes revolutionHero into the EditHero list for at most
	''' counter_pro of them.
	''' </summary>
	Public Sub ShadyRevolutionReward(ByVal regId As Integer)
		Dim scriptFile, scriptString, scriptStringList, scriptIntegerA As String
		Dim scriptShadyEventUnitId, scriptShadyEventProvId As Integer
		Dim scriptRebelStringListId, scriptRebelCounter, scriptRebelOldId, scriptRebelCurrentId As Integer
		Dim scriptRebelRegId, scriptRebelRegStringListId, scriptRebelRegCounter, scriptRebelRegListStringListId As Integer
		Dim scriptProvListStringListId, scriptProvStringListId, scriptProvCurrentId, scriptProvOldId, scriptProvOwnerId As Integer
		Dim scriptProvRegStringListId, scriptProvRegCurrentId, scriptProvRegCounter As Integer
		Dim scriptProvId, scriptRebelProvCurrentId, scriptRebelProvOldId As Integer
		Dim scriptStringListArray As Integer
		Dim scriptRebelHeroCount As Integer
		Dim scriptEditHeroId As Integer
		
		Dim scriptRebelHeroStringListId, scriptIntegerB, scriptIntegerC, scriptIntegerD, scriptIntegerE, scriptIntegerF, scriptIntegerG As Integer
		
		Dim scriptProUnitStringListId, scriptUnitStringListId, scriptUnitRegimeId, scriptUnitRegimeCounter As Integer
		Dim scriptUnitRegStringListId, scriptUnitRegId, scriptUnitObjectsStringListId, scriptUnitObjectsCounter, scriptUnitTypeCounter, scriptUnitProvId As Integer
		Dim primoSimple_pro As SimpleList
		Dim counter_pro As Integer
		
		Dim scriptSeqValue, scriptSeqValue_x, scriptSeqValue_y, scriptSeqValue_z As Integer
		
		
		scriptFile = "SE_Data" 'Variable-Check: SE_Data.txt
		scriptRebelHeroCount = 0
		scriptEditHeroId = 0
		
		
		'Rebel HeroList StringList ID
		scriptRebelHeroStringListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 376, 0, 0)) 'Variable-Check: SE_Data.txt -> 376 = Rebel HeroList
		'Rebel ProvList StringList ID
		scriptProvListStringListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 377, 0, 0)) 'Variable-Check: SE_Data.txt -> 377 = Rebel ProvList
		'EditHero StringList ID
		scriptEditHeroId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0)) 'Variable-Check: SE_Data.txt -> 340 = EditHero StringList ID
		'Reg StringList ID
		scriptRebelRegStringListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 196, 0, 0)) 'Variable-Check: SE_Data.txt -> 196 = Reg StringList ID
		'Region StringList ID
		scriptProvRegStringListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 197, 0, 0)) 'Variable-Check: SE_Data.txt -> 197 = Region StringList ID
		'Rebel RegList StringList ID
		scriptRebelRegListStringListId = scriptRebelRegStringListId
		'ProvList StringList ID
		scriptProvStringListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 123, 0, 0)) 'Variable-Check: SE_Data.txt -> 123 = ProvList StringList ID
		'Province StringList ID
		scriptProUnitStringListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 160, 0, 0)) 'Variable-Check: SE_Data.txt -> 160 = Province StringList ID
		'Unit StringList ID
		scriptUnitStringListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 148, 0, 0)) 'Variable-Check: SE_Data.txt -> 148 = Unit StringList ID
		'Creating Simple List
		primoSimple_pro = New SimpleList()
		
		' Counts provinces whose positive shadyPoints were spent; it later caps how many regions
		' get stamped.
		counter_pro = 0
		' The loop runs to Length inclusive, treating Length as the last row index, the same as
		' every list loop below.
		For scriptProvCurrentId = 0 To game.Data.StringListObj(scriptProvStringListId).Length 'Loop through ProvList
			scriptShadyEventProvId = Val(game.Data.StringListObj(scriptProvStringListId).Data(scriptProvCurrentId, 0))
			' Column 8 of a province row is compared with regId, so only that regime's provinces
			' go on.
			scriptShadyEventUnitId = Val(game.Data.StringListObj(scriptProvStringListId).Data(scriptProvCurrentId, 8))
			If scriptShadyEventUnitId = regId Then
				' shadyPoints is a keyed value on the province's row; only a positive value
				' counts. It is then set to 0, so a second call in the same state counts nothing
				' for that province.
				If CInt(Val(game.Data.StringListObj(scriptProUnitStringListId).GetData2(0, scriptShadyEventProvId, 1, "shadyPoints", 2))) > 0 Then
					counter_pro = counter_pro + 1
					game.Data.StringListObj(scriptProUnitStringListId).SetData2(0, scriptShadyEventProvId, 1, "shadyPoints", 2, 0, False)
				
					'chance on lead adv starts rebellion
					For scriptRebelCurrentId = 0 To game.Data.StringListObj(scriptRebelRegListStringListId).Length 'Loop through RebelRegList
						' scriptRebelOldId is reused here for column 5 of the region row and is
						' overwritten below with the hero's unit id.
						scriptRebelOldId = Val(game.Data.StringListObj(scriptRebelRegListStringListId).Data(scriptRebelCurrentId, 5))
						If scriptRebelOldId = regId Then
							scriptRebelRegId = Val(game.Data.StringListObj(scriptRebelRegListStringListId).Data(scriptRebelCurrentId, 6))
							If scriptRebelRegId >= 1 And scriptRebelRegId <= 10 Then 'global regions only
								scriptProvId = Val(game.Data.StringListObj(scriptRebelRegListStringListId).Data(scriptRebelCurrentId, 0))
								
								
								' For one region, finds the hero rows whose column 0 equals the
								' region's column 0.
								For scriptRebelProvCurrentId = 0 To game.Data.StringListObj(scriptRebelHeroStringListId).Length 'Loop through RebelHeroList
									scriptRebelProvOldId = Val(game.Data.StringListObj(scriptRebelHeroStringListId).Data(scriptRebelProvCurrentId, 0))
									If scriptProvId = scriptRebelProvOldId Then
										' Column 2 of a hero row is a unit id; zero or negative
										' means no unit and the row is skipped.
										scriptRebelOldId = Val(game.Data.StringListObj(scriptRebelHeroStringListId).Data(scriptRebelProvCurrentId, 2))
										If scriptRebelOldId > 0 Then
											scriptUnitProvId = Val(game.Data.StringListObj(scriptUnitStringListId).GetData(9, scriptRebelOldId, 0))
											' The hero counts only if its unit's column 9 province
											' is the province whose points were just spent.
											If scriptUnitProvId = scriptShadyEventProvId Then
												scriptIntegerB = Val(game.Data.StringListObj(scriptRebelHeroStringListId).Data(scriptRebelProvCurrentId, 1))
												' Column 1 of the hero row keys a row in the rebel
												' province list, whose column 11 must be exactly 3.
												scriptRebelHeroCount = Val(game.Data.StringListObj(scriptProvListStringListId).GetData(0, scriptIntegerB, 11))
												If scriptRebelHeroCount = 3 Then
													' Each matching hero adds weight 1 under the
													' region's column-0 id. The same region can be hit
													' again from another hero or another province.
													primoSimple_pro.AddWeight(scriptProvId, 1, 0, 0, 0, 0, 0, True, False, False)
												Else
													'nothing
												End If
												
											End If
										Else
											'nothing
										End If
									End If
								Next scriptRebelProvCurrentId
							End If
						End If
					Next scriptRebelCurrentId
				End If
				
			End If
		Next scriptProvCurrentId
		
		' Counter holds the highest index, so -1 means no region qualified and nothing is stamped.
		If primoSimple_pro.Counter > -1 Then
			
			'SortListByWeight
			primoSimple_pro.ReverseSortHighSpeed(False)
			
			' Stamps at most counter_pro regions. For example, Counter 4 (five regions) with
			' counter_pro 2 gives a cap of 1, so indexes 0 and 1 are stamped. Counter 0 with
			' counter_pro 3 stamps only index 0.
			scriptRebelProvCurrentId = primoSimple_pro.Counter
			If scriptRebelProvCurrentId > counter_pro - 1 Then
				scriptRebelProvCurrentId = counter_pro - 1
			Else
			End If
			If scriptRebelProvCurrentId < 0 Then
				scriptRebelProvCurrentId = 0
			Else
			End If
			For scriptProvCurrentId = 0 To scriptRebelProvCurrentId
				scriptRebelProvOldId = Val(game.Data.StringListObj(scriptEditHeroId).GetData2(0, primoSimple_pro.Id(scriptProvCurrentId), 1, "revolutionHero", 2))
				' A region that already holds a revolutionHero value of 1 or more keeps it, so the
				' first round recorded stays.
				If scriptRebelProvOldId < 1 Then
					game.Data.StringListObj(scriptEditHeroId).SetData2(0, primoSimple_pro.Id(scriptProvCurrentId), 1, "revolutionHero", 2, game.Data.Round.ToString, True)
				Else
				End If
			Next scriptProvCurrentId
			
		End If
		
	End Sub

	''' <summary>
	''' Works on the regime index that GetRegimeByID returns for rebelRegId. Only units with PreDef
	''' -1 are touched.
	''' </summary>
	Public Sub Helper_RemoveRebelHQs(ByVal rebelRegId As Integer)
		
		Dim scriptFile, scriptString, scriptStringList, scriptIntegerA As String
		Dim scriptCounter, scriptCounterB As Integer
		Dim scriptRegime As Integer
		Dim scriptRegStringListID As Integer
		
		
		scriptFile = "SE_Data" 'Variable-Check: SE_Data.txt
		
		
		
		'Reg StringList ID
		scriptRegStringListID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 196, 0, 0)) 'Variable-Check: SE_Data.txt -> 196 = Reg StringList ID
		
		
		
		
		'rebel region ID
		
		scriptRegime = game.HandyFunctionsObj.GetRegimeByID(rebelRegId)
		
		' A negative regime index skips both passes.
		If scriptRegime >= 0 Then
			' First pass clears the HQ link on every matching unit. This finishes before any unit
			' is removed, so all indexes are still the ones being read.
			For scriptCounter = 0 To game.Data.UnitCounter
				If game.Data.UnitObj(scriptCounter).Regime = scriptRegime And game.Data.UnitObj(scriptCounter).PreDef = -1 Then
					If game.Data.UnitObj(scriptCounter).HQ > -1 Then
						game.Data.UnitObj(scriptCounter).HQ = -1
						
					Else
					End If
				End If
			Next scriptCounter
			
			
			
			' Second pass removes the matching units flagged IsHQ, walking from UnitCounter down
			' to 0. That way, if RemoveUnit shifts later entries, the indexes not yet visited
			' still point at the same units.
			For scriptCounter = game.Data.UnitCounter To 0 Step -1
				If game.Data.UnitObj(scriptCounter).Regime = scriptRegime And game.Data.UnitObj(scriptCounter).PreDef = -1 Then
					If game.Data.UnitObj(scriptCounter).IsHQ = True Then
						game.Data.RemoveUnit(scriptCounter, Nothing, False)
					End If
				End If
			Next scriptCounter
		Else
		End If
		
		
		
		
	End Sub

	''' <summary>
	''' Scans the Reg list for rows whose column 6 is 6 and checks their HQ reference in column 7.
	''' </summary>
	Public Sub Helper_SeperateWrongAdvisors(ByVal regId As Integer)
		
		Dim scriptFile, scriptString, scriptStringList, scriptIntegerA As String
		Dim scriptRegCurrentId, scriptRegStringListId, scriptRegCount As Integer
		Dim scriptAdvRegId As Integer
		Dim scriptHqProvId As Integer
		Dim scriptHqUnitId As Integer
		Dim scriptHqNewId As Integer
		
		
		scriptFile = "SE_Data" 'Variable-Check: SE_Data.txt
		
		
		
		'Reg StringList ID
		scriptRegStringListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptFile, 196, 0, 0)) 'Variable-Check: SE_Data.txt -> 196 = Reg StringList ID
		
		
		
		
		
		
		For scriptRegCurrentId = 0 To game.Data.StringListObj(scriptRegStringListId).Length
			
			scriptRegCount = Val(game.Data.StringListObj(scriptRegStringListId).Data(scriptRegCurrentId, 6))
			If scriptRegCount = 6 Then
				scriptAdvRegId = Val(game.Data.StringListObj(scriptRegStringListId).Data(scriptRegCurrentId, 5))
				scriptHqUnitId = Val(game.Data.StringListObj(scriptRegStringListId).Data(scriptRegCurrentId, 7))
				' An HQ id of 0 or less means no link, and the row is left as is.
				If scriptHqUnitId > 0 Then
					' Column 0 of the same Reg list is searched for the HQ id and that row's
					' column 5 is read. A lookup that finds nothing is compared as whatever
					' GetData returns, through Val.
					scriptHqProvId = Val(game.Data.StringListObj(scriptRegStringListId).GetData(0, scriptHqUnitId, 5))
					' When the advisor row's column 5 differs from the HQ row's column 5, the link
					' is cut by writing "0" into column 7. Rows that match stay untouched.
					If scriptAdvRegId <> scriptHqProvId Then
						scriptHqNewId = 0
						game.Data.StringListObj(scriptRegStringListId).Data(scriptRegCurrentId, 7) = scriptHqNewId.ToString
					End If
				End If
			End If
			
		Next scriptRegCurrentId
		
		
	End Sub
End Class
