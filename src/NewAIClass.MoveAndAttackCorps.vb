' Runs the AI's repeated move-and-attack rounds for the operational group `OpGroup` under its
' current headquarters unit. Before the loop it builds the HQ and enemy supply matrices once. Each
' round then rebuilds the axis, target-area, score and move matrices and may add virtual units to
' a defended area. It then builds the enemy move matrix, the markers and a best move, executes
' that move and any attack markers, and removes the virtual units again. All of these steps
' communicate through class fields rather than parameters, so their call order matters, and
' progress text is written to `game.EditObj` for the interface.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass
	
	
	
	Public Sub MoveAndAttackCorps()
		
		' The round counter starts at 0 and is incremented at the top of each pass, so the first
		' round is 1 in every later test.
		MoveAndAttackRound = 0
		' `ReDim Preserve` grows the array just enough to index `OpGroup` while keeping the HQs
		' already stored for other groups.
		If OpGroup > TempGroupHQ.GetUpperBound(0) Then ReDim Preserve TempGroupHQ(OpGroup)
		TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)
		
		' `LogCounter` is set to -1 before each logged phase, so each log file written afterwards
		' holds only that phase's entries.
		LogCounter = -1
		MakeOpHQSupplyMatrix(FullLog)
		If FullLog = True Then WriteLog("30_" & GroupName(OpGroup) & "_01_MakeOPHQSupplyMatrix")
		LogCounter = -1
		MakeEnemySupplyMatrix(FullLog)
		If FullLog = True Then WriteLog("30_" & GroupName(OpGroup) & "_02_MakeOPHQSupplyMatrix")
		
		Dim HOTLoop As Integer
		Dim i As Integer
		Dim tempstring As String
		Dim x, y As Integer
		Dim tempareascore As Integer
		Dim tempinteger As Integer
		Dim attacked As Boolean
		Dim tempdoagain As Integer
		LogCounter = -1
		
		Do 
			
			LogCounter = -1
			' The HQ is looked up again every round, because units may have moved or been lost in
			' the previous round; with no HQ (-1) the loop ends.
			TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)
			If TempGroupHQ(OpGroup) = -1 Then Exit Do
			
			MoveAndAttackRound = MoveAndAttackRound + 1
			
			game.EditObj.AIProgressMax = 4
			game.EditObj.AIProgressNow = 0
			' With `AIProgressNow` at 0 of 4 the text reads "0% completed"; later stages show 1/4
			' = 25%, 2/4 = 50%, and so on.
			game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt((game.EditObj.AIProgressNow / game.EditObj.AIProgressMax) * 100))) & "% completed."
			
			' Both flags start false each round and feed the repeat decision at the end of the
			' pass.
			attacked = False
			MadeMove = False
			If FullLog = True Then AddLog("")
			If FullLog = True Then AddLog("Move And Attack Round #" & Str(MoveAndAttackRound))
			
			' The full supply matrix is rebuilt only when its first dimension is smaller than the
			' map width, for example when it has never been sized for this map.
			If SupplyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then MakeSupplyMatrix(False, False)
			
			' The axis matrix, then `SetTArea`, then the target-score matrix are built in this
			' order each round, before any move matrix.
			MakeAdvanceAxisMatrix()
			
			SetTArea()
			
			MakeTScoreMatrix()
			
			game.EditObj.AIProgressMax = 4
			game.EditObj.AIProgressNow = 1
			game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Pre-processing round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt((game.EditObj.AIProgressNow / game.EditObj.AIProgressMax) * 100))) & "% completed."
			
			
			'if meeting engagement then this is a move all out / move divider 0
			'do not put any virtual units in the core defensive area.
			'FOR PRESENT ONLY DO THIS ON THE FIRST ROOUND
			MovingIn = False
			' The HQ must have a defend area in the range 0..`AreaCount` and an attack area no
			' higher than `AreaCount`; otherwise the round loop stops here.
			If game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend > -1 And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend <= AreaCount And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttack <= AreaCount Then
				
				' This applies only in the first round, with attack style 1, and only when the hex
				' at the centre of the defended area belongs to the regime whose turn it is.
				If MoveAndAttackRound = 1 And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttackStyle = 1 And GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).x, AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).y).Regime) = GetGameDataTurn() Then
					
					If FullLog = True Then AddLog("ONLY MOVE UNITS OUTSIDE THE CORE DEFENSIVE AREA. DO NOT PUT VIRTUAL UNITS IN.")
					MakeMoveMatrix(True, False)
					' Setting `MadeMove` here counts this round as active, so the repeat rules at
					' the end can allow another round.
					MadeMove = True
					MovingIn = True
					
				ElseIf game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttackStyle = 1 Then 
					
					If FullLog = True Then AddLog("PUT VIRTUAL UNITS IN.")
					' Attack style 1 in later rounds, or when the defended centre is not held,
					' builds the move matrix with virtual units allowed.
					MakeMoveMatrix(False, True)
					
				Else 
					
					If FullLog = True Then AddLog("NO VIRTUAL UNITS / NO LIMITATIONS")
					MakeMoveMatrix(False, False)
					
				End If
			Else 
				
				Exit Do
				
			End If
			
			
			game.EditObj.AIProgressMax = 4
			game.EditObj.AIProgressNow = 2
			game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt((game.EditObj.AIProgressNow / game.EditObj.AIProgressMax) * 100))) & "% completed."
			' `DoEvents` lets the window process pending messages so the progress text can be
			' shown during the long calculation.
			System.Windows.Forms.Application.DoEvents()
			
			
			' Fresh lists each round discard any markers from the previous round before they are
			' added again.
			MarkerList = New SimpleList
			AirMarkerList = New SimpleList
			ArtMarkerList = New SimpleList
			EngineerMarkerList = New SimpleList
			
			
			'Check if there is spare coverage. If there is put some extra virtual units in place to decrease likelihood of fight
			
			If (Meeting = True Or Attacker = False) AndAlso (MoveAndAttackRound = 1 And (Meeting = True Or Attacker = False)) = False Then
				
				' This is reached only from round 2 onward, when `Meeting` is set or `Attacker` is
				' false, because the enclosing test reduces to that.
				If GetGroupHQ(OpGroup) > -1 Then
					
					i = game.Data.UnitObj(GetGroupHQ(OpGroup)).AIDefend
					
					' Virtual units are considered only for a group that has a defend area and no
					' attack area.
					If i > -1 And game.Data.UnitObj(GetGroupHQ(OpGroup)).AIAttack = -1 Then
						' The area qualifies with an `AreaCounterStep` of 3 or more, or of at
						' least 1 when direction 1 holds 0.
						If (AreaCounterStep(i) >= 3 Or (AreaCounterStep(i) >= 1 And AreaCounterDirections(i, 1) = 0)) Then
							
							' The flag starts at 1 and drops to 0 if any of directions 1 to 9 with
							' a known regime has its area centre held by another regime.
							tempinteger = 1
							If FullLog = True Then AddLog("AreaCounterPower: " & Str(AreaCounterPower(i)) & ", AreaCounterStep: " & Str(AreaCounterStep(i)))
							For HOTLoop = 1 To 9
								If AreaCounterDirections(i, HOTLoop) > 0 And AreaCounterRegime(i, HOTLoop) > -1 Then
									If FullLog = True Then AddLog("Direction " & Str(HOTLoop) & " = " & GetAreaName(AreaCounterDirections(i, HOTLoop), True) & ", " & game.Data.RegimeObj(AreaCounterRegime(i, HOTLoop)).Name)
									If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AreaCounterDirections(i, HOTLoop)).x, AreaCenter(AreaCounterDirections(i, HOTLoop)).y).Regime) = GetGameDataTurn() Then
									Else
										tempinteger = 0
									End If
								End If
							Next HOTLoop
							tempareascore = AreaCounterPower(i)
							' For example, with a power of 40 and every listed direction held, 40
							' is passed as the score; a power of 0 or any foreign-held direction
							' adds nothing.
							If tempareascore > 0 And tempinteger = 1 Then
								AddVirtualUnits(i, tempareascore, FullLog)
							End If
						End If
					End If
				End If
			End If
			'Make the enemy movematrix
			MakeEnemyMoveMatrix()
			
			
			game.EditObj.AIProgressMax = 4
			game.EditObj.AIProgressNow = 4
			game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt((game.EditObj.AIProgressNow / game.EditObj.AIProgressMax) * 100))) & "% completed."
			
			
			
			If FullLog = True Then AddLog("Enemy Move Matrix")
			tempstring = "Units: "
			' The loop is 1-based, so an `EnemyMatrixCounter` of 0 skips it; the names collected
			' here are used only for the log.
			For HOTLoop = 1 To EnemyMatrixCounter
				
				tempstring = tempstring & game.Data.UnitObj(EnemyMatrixUnit(HOTLoop)).Name & ", "
				tempareascore = tempareascore + game.HandyFunctionsObj.GetPowerPtsAbsolute(EnemyMatrixUnit(HOTLoop), False, True)
				
			Next HOTLoop
			If FullLog = True Then AddLog(tempstring)
			
			' `SetTArea` is called again here so that the scores read below use the AI map.
			SetTArea() 'Set the AI map to use for all evaluations
			' VB array bounds are inclusive, so this covers every hex from 0 to `MapWidth` and
			' from 0 to `MapHeight`.
			Dim tempscorearray(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
			
			For x = 0 To game.Data.MapObj(0).MapWidth
				For y = 0 To game.Data.MapObj(0).MapHeight
					tempscorearray(x, y) = GetTscore(x, y, -1, False, False)
				Next y
			Next x
			
			' The bottleneck matrix is built before `AddMarkers` runs.
			MakeBottleNeckMatrix()
			
			AddMarkers()
			
			game.EditObj.AIProgressMax = 4
			game.EditObj.AIProgressNow = 3
			game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt((game.EditObj.AIProgressNow / game.EditObj.AIProgressMax) * 100))) & "% completed."
			System.Windows.Forms.Application.DoEvents()
			
			
			If FullLog = True Then
				AddLog("Normal Markers")
				' Each loop runs from 0 to `Counter`, so a `Counter` of -1 logs nothing; each
				' normal marker's endpoints are re-scored with the final flag set, and the second
				' endpoint only when `Data3` is not -1.
				For i = 0 To MarkerList.Counter
					AddLog("Marker [[" & Str(i) & ") Type=" & Str(MarkerList.Weight(i)) & "," & Str(MarkerList.Data1(i)) & "," & Str(MarkerList.Data2(i)) & "," & Str(MarkerList.Data3(i)) & "," & Str(MarkerList.Data4(i)) & ", score= " & Str(MarkerList.Data5(i)) & " ]] ...  ")
					GetTscore(MarkerList.Data1(i), MarkerList.Data2(i), -1, False, True)
					If MarkerList.Data3(i) > -1 Then
						GetTscore(MarkerList.Data3(i), MarkerList.Data4(i), -1, False, True)
					End If
				Next i
				
				AddLog("Artillery Markers")
				For i = 0 To ArtMarkerList.Counter
					AddLog("Marker [[" & Str(i) & ") Type=" & Str(ArtMarkerList.Weight(i)) & "," & Str(ArtMarkerList.Data1(i)) & "," & Str(ArtMarkerList.Data2(i)) & "," & Str(ArtMarkerList.Data3(i)) & "," & Str(ArtMarkerList.Data4(i)) & ", score= " & Str(ArtMarkerList.Data5(i)) & " ]]")
				Next i
				
				AddLog("Air Markers")
				For i = 0 To AirMarkerList.Counter
					AddLog("Marker [[" & Str(i) & ") Type=" & Str(AirMarkerList.Weight(i)) & "," & Str(AirMarkerList.Data1(i)) & "," & Str(AirMarkerList.Data2(i)) & "," & Str(AirMarkerList.Data3(i)) & "," & Str(AirMarkerList.Data4(i)) & ", score= " & Str(AirMarkerList.Data5(i)) & " ]]")
				Next i
				
				AddLog("Engineer Markers")
				For i = 0 To EngineerMarkerList.Counter
					AddLog("Eng Marker [[" & Str(i) & ") Type=" & Str(EngineerMarkerList.Weight(i)) & "," & Str(EngineerMarkerList.Data1(i)) & "," & Str(EngineerMarkerList.Data2(i)) & "," & Str(EngineerMarkerList.Data3(i)) & "," & Str(EngineerMarkerList.Data4(i)) & ", score= " & Str(EngineerMarkerList.Data5(i)) & " ]]")
				Next i
			End If
			
			
			If FullLog = True Then WriteLog("30_" & GroupName(OpGroup) & "_10_Round_" & MoveAndAttackRound.ToString)
			
			LogCounter = -1
			MakeEnemyPowerDispersed()
			FindBestMove()
			' This entry is added whether or not full logging is on.
			AddLog("BestMove")
			
			
			' When `FindBestMove` produced no move, nothing is executed this round, but the
			' virtual units are still removed below.
			If IsNothing(BestMove) = False Then
				If FullLog = True Then
					For HOTLoop = 0 To BestMove.Counter
						' `Data2` indexes a marker in the list that matches the unit's
						' `TempCategory`: 1 uses the normal list, 2 or 5 the artillery list, 3 the
						' air list, and 4 the engineer list, falling back to the normal list when
						' the engineer list is empty.
						tempinteger = BestMove.Data2(HOTLoop)
						If game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).TempCategory = 1 Then
							AddLog(Str(HOTLoop) & ") Type=" & Str(BestMove.Weight(HOTLoop)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).Name & ", Marker [[" & Str(tempinteger) & ") Type=" & Str(MarkerList.Weight(tempinteger)) & "," & Str(MarkerList.Data1(tempinteger)) & "," & Str(MarkerList.Data2(tempinteger)) & "," & Str(MarkerList.Data3(tempinteger)) & "," & Str(MarkerList.Data4(tempinteger)) & ", score= " & Str(MarkerList.Data5(tempinteger)) & " ]] , " & Str(BestMove.Data3(HOTLoop)) & "," & Str(BestMove.Data4(HOTLoop)))
						ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).TempCategory = 2 Or game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).TempCategory = 5 Then
							AddLog(Str(HOTLoop) & ") Type=" & Str(BestMove.Weight(HOTLoop)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).Name & ", Marker [[ART" & Str(tempinteger) & ") Type=" & Str(ArtMarkerList.Weight(tempinteger)) & "," & Str(ArtMarkerList.Data1(tempinteger)) & "," & Str(ArtMarkerList.Data2(tempinteger)) & "," & Str(ArtMarkerList.Data3(tempinteger)) & "," & Str(ArtMarkerList.Data4(tempinteger)) & ", score= " & Str(ArtMarkerList.Data5(tempinteger)) & " ]] , " & Str(BestMove.Data3(HOTLoop)) & "," & Str(BestMove.Data4(HOTLoop)))
						ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).TempCategory = 3 Then
							AddLog(Str(HOTLoop) & ") Type=" & Str(BestMove.Weight(HOTLoop)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).Name & ", Marker [[AIR" & Str(tempinteger) & ") Type=" & Str(AirMarkerList.Weight(tempinteger)) & "," & Str(AirMarkerList.Data1(tempinteger)) & "," & Str(AirMarkerList.Data2(tempinteger)) & "," & Str(AirMarkerList.Data3(tempinteger)) & "," & Str(AirMarkerList.Data4(tempinteger)) & ", score= " & Str(AirMarkerList.Data5(tempinteger)) & " ]] , " & Str(BestMove.Data3(HOTLoop)) & "," & Str(BestMove.Data4(HOTLoop)))
						ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).TempCategory = 4 Then
							If EngineerMarkerList.Counter > -1 Then
								AddLog(Str(HOTLoop) & ") Type=" & Str(BestMove.Weight(HOTLoop)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).Name & ", Marker [[ENG" & Str(tempinteger) & ") Type=" & Str(EngineerMarkerList.Weight(tempinteger)) & "," & Str(EngineerMarkerList.Data1(tempinteger)) & "," & Str(EngineerMarkerList.Data2(tempinteger)) & "," & Str(EngineerMarkerList.Data3(tempinteger)) & "," & Str(EngineerMarkerList.Data4(tempinteger)) & ", score= " & Str(EngineerMarkerList.Data5(tempinteger)) & " ]] , " & Str(BestMove.Data3(HOTLoop)) & "," & Str(BestMove.Data4(HOTLoop)))
							Else
								AddLog(Str(HOTLoop) & ") Type=" & Str(BestMove.Weight(HOTLoop)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(HOTLoop))).Name & ", Marker [[" & Str(tempinteger) & ") Type=" & Str(MarkerList.Weight(tempinteger)) & "," & Str(MarkerList.Data1(tempinteger)) & "," & Str(MarkerList.Data2(tempinteger)) & "," & Str(MarkerList.Data3(tempinteger)) & "," & Str(MarkerList.Data4(tempinteger)) & ", score= " & Str(MarkerList.Data5(tempinteger)) & " ]] , " & Str(BestMove.Data3(HOTLoop)) & "," & Str(BestMove.Data4(HOTLoop)))
							End If
						End If
					Next HOTLoop
				End If
				
				
				' The move is scored before execution, with the flag arguments set differently
				' from those passed to `ExecuteBestMove`.
				GetMoveScore(BestMove, True, False)
				
				ExecuteBestMove(BestMove, False)
				
				' The result records whether any attack markers were carried out, which the repeat
				' rules below use.
				attacked = MaybeeExecuteAttackMarkers()
				
				If FullLog = True Then WriteLog("30_" & GroupName(OpGroup) & "_20_Round_" & MoveAndAttackRound.ToString)
				
				LogCounter = -1
				
			End If
			
			' Virtual units are removed at the end of every round, so none remain when the next
			' round or the caller continues.
			removevirtualUnits()
			
			tempdoagain = 0
			' With `ProdBonus` at 100 or more, any move or attack in rounds 1 to 4 repeats the
			' loop, for a maximum of 5 rounds.
			If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 And MoveAndAttackRound <= 4 Then
				If attacked = True Or MadeMove = True Then
					tempdoagain = 1
				End If
			ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 0 And MoveAndAttackRound <= 1 Then
				If attacked = True Or MadeMove = True Then
					tempdoagain = 1
				End If
			Else
				' Otherwise another round runs only after an attack in round 1 or 2 by a group
				' whose `CorpsStance` is 3.
				If MoveAndAttackRound <= 2 And attacked = True And CorpsStance(OpGroup) = 3 Then
					tempdoagain = 1
				End If
			End If
			
			' A group of type 5 or more whose move matrix holds at most one entry stops here,
			' unless this round was the first-round move-in.
			If GroupType(OpGroup) >= 5 And MoveMatrixCounter <= 1 And MovingIn = False Then tempdoagain = 0
			' The flag is cleared so the next round starts with no move-in recorded.
			MovingIn = False
			
		Loop While tempdoagain = 1
		
	End Sub
	
End Class
