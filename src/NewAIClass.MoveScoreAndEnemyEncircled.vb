' Scores candidate AI moves and the enemy encirclements they would create, with helper counts and
' power averages for the group in `OpGroup`. `GetMoveScore` first projects each unit in the move
' matrix onto the hex it can actually reach this turn. It stores that hex in `TempX`/`TempY`, then
' sums a chain of weighted sub-scores on top of a base of 5000. `GetEnemyEncircledScore` is one of
' those sub-scores: it traces each hostile unit's supply path back through hexes its regime still
' holds, using the averaged enemy power from `GetAverageEnemyUnitPowerPointsAbsolute`.
' `GetMarkerForClosestEnemy` separately picks a target marker for one unit from the marker list
' that matches its category.
Partial Public Class NewAIClass






   ''' <summary>
   ''' Returns the index, within the unit's category marker list, of the preferred marker, or -1
   ''' when the category has no list or no marker qualifies.
   ''' </summary>
   Function GetMarkerForClosestEnemy(ByVal Unr As Integer, ByVal AverageSupplyPercentage As Integer) As Integer
      Dim MinWt As Integer
      Dim TempArchive As SimpleList
      Dim dist As Integer
      Dim X As Integer

      ' Categories 2 and 5 share the artillery list; a category outside 1 to 5 leaves
      ' `TempArchive` unset, and the next check then returns -1.
      If game.Data.UnitObj(Unr).TempCategory = 1 Then TempArchive = MarkerList
      If game.Data.UnitObj(Unr).TempCategory = 2 Then TempArchive = ArtMarkerList
      If game.Data.UnitObj(Unr).TempCategory = 5 Then TempArchive = ArtMarkerList
      If game.Data.UnitObj(Unr).TempCategory = 3 Then TempArchive = AirMarkerList
      If game.Data.UnitObj(Unr).TempCategory = 4 Then TempArchive = EngineerMarkerList
      If IsNothing(TempArchive) Then Return -1

      ' Each candidate gets a weight of distance times a multiplier, plus a random 0 to 10 that
      ' breaks ties between equally distant markers. Example: distance 4 with multiplier 20 gives
      ' a weight from 80 to 90.
      MinWt = -1
      Dim TempMarkerList As New SimpleList

      ' `Counter` is the last used index, so the loop is inclusive and an empty list (`Counter`
      ' -1) skips it.
      For i As Integer = 0 To TempArchive.Counter
         ' Only entries with `Weight` 1 are candidates; any other weight is ignored.
         If TempArchive.Weight(i) = 1 Then
            dist = game.HandyFunctionsObj.Distance(TempArchive.Data1(i), TempArchive.Data2(i), 0, game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, 0, 99)
            ' When average supply is under 40 and the marker has a `Data3`/`Data4` hex, the
            ' multiplier depends on how far that hex is from a supplied hex. Otherwise it depends
            ' on the `BottleNeckMatrix` value at the marker hex, tested from the highest band
            ' downward so that only the first band that matches applies.
            If AverageSupplyPercentage < 40 And TempArchive.Data3(i) > -1 Then
               If Me.DistanceFromSuppliedHex(TempArchive.Data3(i), TempArchive.Data4(i)) <= 1 Then
                  TempMarkerList.Add(i, dist * ROLEARMOUR + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
               ElseIf Me.DistanceFromSuppliedHex(TempArchive.Data3(i), TempArchive.Data4(i)) <= 2 Then
                  TempMarkerList.Add(i, dist * 20 + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
               Else
                  TempMarkerList.Add(i, dist * STRATEGY_MINIMUMEPATURN + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
               End If
            ElseIf Me.BottleNeckMatrix(TempArchive.Data1(i), TempArchive.Data2(i)) > 35 Then
               TempMarkerList.Add(i, dist * ROLEARMOUR + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
            ElseIf Me.BottleNeckMatrix(TempArchive.Data1(i), TempArchive.Data2(i)) > 20 Then
               TempMarkerList.Add(i, dist * ROLESTRATEGICBOMBER + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False) 'low
            ElseIf Me.BottleNeckMatrix(TempArchive.Data1(i), TempArchive.Data2(i)) > ROLEARMOUR Then
               TempMarkerList.Add(i, dist * 20 + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False) 'low
            ElseIf Me.BottleNeckMatrix(TempArchive.Data1(i), TempArchive.Data2(i)) > 5 Then
               TempMarkerList.Add(i, dist * 25 + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False) 'low
            Else
               TempMarkerList.Add(i, dist * STRATEGY_MINIMUMEPATURN + CInt(Rnd() * 10), 0, 0, 0, 0, 0, True, False)
            End If
         End If
      Next
      ' After sorting, the `Id` stored for the first entry is the original archive index `i`, so
      ' the ordering `SimpleList.Sort` gives to weights decides which marker wins.
      TempMarkerList.Sort()
      If TempMarkerList.Counter > -1 Then Return TempMarkerList.Id(0)
      Return -1
   End Function

   Function GetMoveScore(ByVal TempMove As SimpleList, ByVal MakeLog As Boolean, Optional ByVal quicktest As Boolean = False) As Integer
      Dim a As Integer
      Dim X As Integer
      Dim j As Integer
      Dim jj As Integer
      Dim jjj As Integer
      Dim Y As Integer
      Dim i As Integer
      Dim spos As Integer
      Dim TempGroup As Integer


      Dim TempScore As Integer
      Dim tempscoretotal As Integer
      Dim range As Single
      Dim sCounter As sCoordinate
      Dim sCounter2 As sCoordinate
      Dim ResultCounter As Coordinate
      Dim DestCounter As Coordinate
      Dim tempcounter As Coordinate

      Dim b As Integer
      Dim c As Integer
      Dim u As Integer
      Dim ii As Integer
      Dim iii As Integer
      Dim iiii As Integer
      Dim destx As Integer
      Dim desty As Integer

      Dim resultstart As Integer
      Dim resultampount As Integer
      Dim SuppliedF As Integer
      Dim NotSuppliedF As Integer
      Dim TotalF As Integer
      Dim MaxF As Integer
      Dim groupforce As Integer
      Dim Helper As Integer
      Dim resulthelper As Integer
      Dim amount As Integer
      Dim unitscounter As Integer

      ' Logging of the group's `CorpsTopRatio` is guarded, because the array may not yet reach
      ' `OpGroup`; it is only enlarged further down, in the counter-attack step.
      If Me.OpGroup <= Me.CorpsTopRatio.GetUpperBound(0) Then
         If quicktest = True Then
            If MakeLog = True Then
               Me.AddLog("***QUICK TEST SCORING MOVE***")
               Me.AddLog("CORPSRATIO = " & Str(CorpsTopRatio(OpGroup)))
            End If
         Else
            If MakeLog = True Then
               Me.AddLog("***SCORING MOVE***")
               Me.AddLog("CORPSRATIO = " & Str(CorpsTopRatio(OpGroup)))
            End If
         End If
      End If



      '*********************** PREPARE MOVEMATRIX *************************
      '********************************************************************


      For a = 0 To game.Data.UnitCounter
         ' Every unit's projected and final positions are reset to -1, so a unit not in this move
         ' matrix reads as not moving, and the `FinalX = -1` test below can detect a first
         ' assignment.
         game.Data.UnitObj(a).TempX = -1
         game.Data.UnitObj(a).TempY = -1
         game.Data.UnitObj(a).FinalX = -1
         game.Data.UnitObj(a).FinalY = -1
      Next

      ' `TempSlot` links each unit back to its move matrix slot; slots run from 1, not 0.
      For jj = 1 To Me.MoveMatrixCounter
         game.Data.UnitObj(Me.MoveMatrixUnit(jj)).TempSlot = jj
      Next

      'put all temp moving units in space on destination hex
      '******************************************************************
      For jj = 1 To Me.MoveMatrixCounter
         ' Finds the first `TempMove` entry with a positive weight whose `Data1` names this slot.
         ' When there is none, `a` ends as -1 and the unit is treated as staying in place.
         jjj = -1
         For a = 0 To TempMove.Counter
            If TempMove.Weight(a) >= 1 Then
               If jj = TempMove.Data1(a) Then
                  jjj = a
                  Exit For
               End If
            End If
         Next
         a = jjj

         TempGroup = Me.MoveMatrixUnit(jj)
         game.Data.UnitObj(TempGroup).TempSlot = jj
         ' `Y` is the unit's lowest action points, the budget used to cut its path short below.
         Y = game.HandyFunctionsObj.GetLowestAp(TempGroup, False)
         ResultCounter.x = game.Data.UnitObj(TempGroup).X
         ResultCounter.y = game.Data.UnitObj(TempGroup).Y

         'destination selected for the move under consideration
         If a = -1 Then
            ResultCounter.x = game.Data.UnitObj(TempGroup).X
            ResultCounter.y = game.Data.UnitObj(TempGroup).Y
         Else
            ResultCounter.x = TempMove.Data3(a)
            ResultCounter.y = TempMove.Data4(a)
         End If

         'find destination for the group. In the moveMatrix, when reached in that group, the distance is set to 9999. These are counted as stepping stones, including the final hex.
         'this becomes for the group
         'when the group arrives in these, they can use their ap to move deployment limits (5). we always prefer highest from hex.
         If game.Data.UnitObj(TempGroup).FinalX = -1 Then
            ' `FinalX`/`FinalY` keep the intended destination even when the reachable hex computed
            ' next falls short of it.
            game.Data.UnitObj(TempGroup).FinalX = ResultCounter.x
            game.Data.UnitObj(TempGroup).FinalY = ResultCounter.y
         End If


         ' Ground units walk back along their path; air units (category 3) either reach the
         ' destination or stay home.
         If game.Data.UnitObj(TempGroup).TempCategory <> 3 Then
            ' A cost of 9999 at the destination means the slot cannot reach that hex at all, so
            ' the unit is projected to stay where it is.
            If Me.MoveMatrix(jj, ResultCounter.x, ResultCounter.y) = 9999 Then
               'it could be that it cant enter the hex at all, because in enemyzoc or the like.
               ResultCounter.x = game.Data.UnitObj(TempGroup).X
               ResultCounter.y = game.Data.UnitObj(TempGroup).Y
            Else
               ' Steps back through `MoveMatrixCameFrom` until the path cost fits within `Y` or
               ' the unit's own hex is reached. Example: with `Y` = 10, a destination costing 25
               ' whose predecessors cost 18 and then 9, the unit is projected onto the hex costing
               ' 9.
               Do While Y < Me.MoveMatrix(jj, ResultCounter.x, ResultCounter.y) And Not (game.Data.UnitObj(TempGroup).X = ResultCounter.x And game.Data.UnitObj(TempGroup).Y = ResultCounter.y) ' they scan each time to the lowest, but if they fully arrive, they can use their ap to move on.

                  sCounter = Me.MoveMatrixCameFrom(jj, ResultCounter.x, ResultCounter.y)
                  DestCounter.x = sCounter.x
                  DestCounter.y = sCounter.y
                  DestCounter.onmap = sCounter.onmap
                  ' A predecessor that is off the map breaks the chain, so the unit falls back to
                  ' its current hex rather than a partial path.
                  If DestCounter.onmap = False Then
                     ResultCounter.x = game.Data.UnitObj(TempGroup).X
                     ResultCounter.y = game.Data.UnitObj(TempGroup).Y
                     Exit Do
                  Else
                     ResultCounter.x = DestCounter.x
                     ResultCounter.y = DestCounter.y
                  End If
               Loop
            End If
         Else
            ' Air units get no partial move: if the destination costs more than their lowest
            ' action points, they stay put.
            If Y < Me.MoveMatrix(jj, ResultCounter.x, ResultCounter.y) Then
               ResultCounter.x = game.Data.UnitObj(TempGroup).X
               ResultCounter.y = game.Data.UnitObj(TempGroup).Y
            End If
         End If


         ' A strategic, non-HQ unit that ends on a hex without a road and can be strategically
         ' transferred is moved to the slot's `MoveMatrixCloseRoad` hex instead, when one exists
         ' on the map.
         If game.HandyFunctionsObj.HasHexRoad(ResultCounter.x, ResultCounter.y, 0) = False Then
            If game.Data.UnitObj(TempGroup).TempStrategic = True Then
               If game.Data.UnitObj(TempGroup).IsHQ = False Then
                  If Me.CanBeStrategiclyTransferred(TempGroup) Then
                     DestCounter = Me.MoveMatrixCloseRoad(jj)
                     If DestCounter.onmap = True Then
                        ResultCounter.x = DestCounter.x
                        ResultCounter.y = DestCounter.y
                        If MakeLog = True Then Me.AddLog("OVERRULE TO " & Str(DestCounter.x) & "," & Str(DestCounter.y))
                     Else
                        If MakeLog = True Then Me.AddLog("CANT FIND OVERRULE")
                     End If
                  End If
               End If
            End If
         End If

         ' These projected hexes are read back later in this method by the `FullAdvanceMatrix`
         ' units section. A `TempX` of -1 there means the unit was not projected.
         game.Data.UnitObj(TempGroup).TempX = ResultCounter.x
         game.Data.UnitObj(TempGroup).TempY = ResultCounter.y
         If MakeLog = True Then Me.AddLog(game.Data.UnitObj(TempGroup).Name & " PROJECTED TO REACH " & Str(ResultCounter.x) & "," & Str(ResultCounter.y))
         If game.Data.UnitObj(TempGroup).TempX <> game.Data.UnitObj(TempGroup).X Or game.Data.UnitObj(TempGroup).TempY <> game.Data.UnitObj(TempGroup).Y Then
            b = TempMove.FindNr(-1, jj, -1, -1, -1, -1)
            If b = -1 Then
               b = b
            End If
         End If

      Next

      '*******************************************************************
      '******************* ASSIGN SCORES *********************************

      TempScore = 5000


      'SCORE FOR HEXES OCCUPIED
      tempscoretotal = GetScoreForHexOccupationAndHQ2(TempMove, MakeLog)
      ' Sub-scores are added to or subtracted from a starting total of 5000, so a poor move can
      ' fall below 5000 without going negative early.
      TempScore += tempscoretotal
      If MakeLog = True Then Me.AddLog("***Score after Hex Occupation scores added = " & Str(TempScore))



      'SCORE FOR ATTACKS
      tempscoretotal = GetScoreForAttacks(True, MakeLog)
      ' `X` is the group's HQ unit. Its `AIAttackStyle` (3 versus anything else) selects which
      ' pair of rule variables scales each sub-score below.
      X = GetGroupHQ(Me.OpGroup)
      ' The attack score is multiplied by 1.25, itself scaled by the rule variable as a percentage
      ' when that is positive. Example: an attack of 400 with the rule variable at 80 gives 1.25 ×
      ' 0.8 = 1.0, so it stays 400.
      If game.Data.UnitObj(X).AIAttackStyle = 3 Then
         range = 1.25
         If game.Data.RuleVar(367) > 0 Then range = range * (game.Data.RuleVar(367) / 100)
         tempscoretotal = CInt(tempscoretotal * range)
      Else
         range = 1.25
         If game.Data.RuleVar(368) > 0 Then range = range * (game.Data.RuleVar(368) / 100)
         tempscoretotal = CInt(tempscoretotal * range)
      End If
      If tempscoretotal > 0 Then
         If MakeLog = True Then Me.AddLog("Attack score = " & Str(tempscoretotal))
         If MoveAndAttackRound = 1 Then

            ' In round 1, half the attack score is fixed and half scales with free action points,
            ' capped at 100. Example: 400 with 50 free AP gives 200 + 100 = 300.
            tempscoretotal = CInt((tempscoretotal * 0.5) + (0.5 * tempscoretotal * (Math.Min(100, GetFreeAP(True)) / 100)))
            ' limit to 100 ap used.

         ElseIf MoveAndAttackRound = 2 Then

            ' In round 2, three quarters is fixed and a quarter scales with free AP. Example: 400
            ' with 50 free AP gives 300 + 50 = 350.
            tempscoretotal = CInt((tempscoretotal * 0.75) + (0.25 * tempscoretotal * (Math.Min(100, GetFreeAP(True)) / 100)))
            ' limit to 100 ap used.

         Else
            ' no lowering allowed in last round.
            tempscoretotal = tempscoretotal
         End If
         If MakeLog = True Then Me.AddLog("***AttackScore Modified for free Ap = " & Str(tempscoretotal))

      End If
      TempScore += tempscoretotal
      If MakeLog = True Then Me.AddLog("***Score after Attack scores added = " & Str(TempScore))


      'SCORE FOR MOVING IN
      tempscoretotal = GetScoreForMovingIn(TempMove, MakeLog)
      ' The moving-in score is reduced to a tenth (or a fifth for attack style 3), then optionally
      ' scaled by a rule-variable percentage.
      If game.Data.UnitObj(X).AIAttackStyle <> 3 Then
         range = 0.1
         If game.Data.RuleVar(369) > 0 Then range = range * game.Data.RuleVar(369) / 100
         tempscoretotal = CInt(tempscoretotal * range)
      Else
         range = 0.2
         If game.Data.RuleVar(370) > 0 Then range = range * game.Data.RuleVar(370) / 100
         tempscoretotal = CInt(tempscoretotal * range)
      End If
      TempScore += tempscoretotal
      If MakeLog = True Then Me.AddLog("***Score after for [moving in] scores added = " & Str(TempScore))

      'RISK SCORES
      ReDim Me.CounterAttackPossible(game.Data.MapObj(0).MapWidth, Me.game.Data.MapObj(0).MapHeight)  'Percentage chance the borderhex can be overrun this turn by 1 enemy hex only.

      ' `CounterAttackPossible` was just re-created by `ReDim` without `Preserve`, so it starts
      ' zeroed for every candidate move, including quick tests. The following risk sub-scores only
      ' run on full tests.
      If quicktest = False Then
         'risk score
         tempscoretotal = GetCounterAttackScore(TempMove, MakeLog)
         ' A zero rule variable means the built-in default applies: ×1.25 for style 3, or
         ' unchanged otherwise. A non-zero value replaces it as a percentage.
         If game.Data.UnitObj(X).AIAttackStyle = 3 Then
            If Me.game.Data.RuleVar(371) = 0 Then
               tempscoretotal = CInt(tempscoretotal * 1.25)
            Else
               tempscoretotal = CInt(tempscoretotal * Me.game.Data.RuleVar(371) / 100)
            End If
         Else
            If Me.game.Data.RuleVar(372) = 0 Then
               tempscoretotal = tempscoretotal
            Else
               tempscoretotal = CInt(tempscoretotal * Me.game.Data.RuleVar(372) / 100)
            End If
         End If
         ' `CorpsTopRatio` is grown, keeping its values, so that indexing by group numbers up to
         ' `GroupCounter` stays in range for this and the later lookups.
         If Me.GroupCounter > Me.CorpsTopRatio.GetUpperBound(0) Then
            ReDim Preserve Me.CorpsTopRatio(Me.GroupCounter)
         End If
         ' Stronger groups, with a ratio above 1, take less counter-attack penalty. Example: a
         ' ratio of 4 halves the penalty.
         If Me.CorpsTopRatio(OpGroup) > 1 Then
            tempscoretotal = CInt(tempscoretotal / Math.Sqrt(Me.CorpsTopRatio(OpGroup)))
         End If
         TempScore -= tempscoretotal
         If MakeLog = True Then Me.AddLog("***Score after [counter attack score] subtracted = " & Str(TempScore))
      End If

      If quicktest = False Then
         ' The counter-move penalty is divided by the square root of twice the ratio, but never by
         ' less than 1. Example: ratio 2 gives √4 = 2, which halves it; ratio 0.3 gives a divisor
         ' below 1, so 1 is used.
         tempscoretotal = CInt(GetCounterMoveScore(TempMove, MakeLog) / Math.Max(1, Math.Sqrt(2 * Me.CorpsTopRatio(OpGroup))))
         If game.Data.UnitObj(X).AIAttackStyle = 3 Then
            If Me.game.Data.RuleVar(373) = 0 Then
               tempscoretotal = CInt(tempscoretotal / 2)
            Else
               tempscoretotal = CInt(tempscoretotal * Me.game.Data.RuleVar(373) / 100)
            End If
         Else
            If Me.game.Data.RuleVar(374) = 0 Then
               tempscoretotal = tempscoretotal
            Else
               tempscoretotal = CInt(tempscoretotal * Me.game.Data.RuleVar(374) / 100)
            End If
         End If


         TempScore -= tempscoretotal
         If MakeLog = True Then Me.AddLog("***Score after [counter move score] subtracted = " & Str(TempScore))
      End If

      If quicktest = False Then
         ' The penalty for our own units being encircled is subtracted; only a non-zero rule
         ' variable rescales it.
         tempscoretotal = GetOurSelvesEncircledScore(TempMove, MakeLog, False)
         If tempscoretotal > 0 Then tempscoretotal = tempscoretotal
         If game.Data.UnitObj(X).AIAttackStyle = 3 Then
            If Me.game.Data.RuleVar(375) = 0 Then
               tempscoretotal = tempscoretotal
            Else
               tempscoretotal = CInt(tempscoretotal * Me.game.Data.RuleVar(375) / 100)
            End If
         Else
            If Me.game.Data.RuleVar(376) = 0 Then
               tempscoretotal = tempscoretotal
            Else
               tempscoretotal = CInt(tempscoretotal * Me.game.Data.RuleVar(376) / 100)
            End If

         End If

         TempScore -= tempscoretotal
         If MakeLog = True Then Me.AddLog("***Score after [GetOurselvesEncircled] subtracted = " & Str(TempScore))
      End If

      'SCORE FOR ENTRENCHMENT
      If Me.MovingIn = False Then
         ' Entrenchment is only scored when `MovingIn` is off.
         tempscoretotal = GetScoreForEntrench(TempMove, MakeLog)
         TempScore += tempscoretotal
         If MakeLog = True Then Me.AddLog("***Score after Entrench added = " & Str(TempScore))
      End If

      If quicktest = False Then
         'SCORE FOR ENCIRCLING ENEMY
         tempscoretotal = GetEnemyEncircledScore(TempMove, MakeLog)
         ' The enemy-encircled bonus defaults to a quarter for both attack styles, unless the
         ' matching rule variable gives a percentage.
         If game.Data.UnitObj(X).AIAttackStyle = 3 Then
            If Me.game.Data.RuleVar(380) = 0 Then
               tempscoretotal = CInt(tempscoretotal / 4)
            Else
               tempscoretotal = CInt(tempscoretotal * Me.game.Data.RuleVar(380) / 100)
            End If
         Else
            If Me.game.Data.RuleVar(381) = 0 Then
               tempscoretotal = CInt(tempscoretotal / 4)
            Else
               tempscoretotal = CInt(tempscoretotal * Me.game.Data.RuleVar(381) / 100)
            End If
         End If
         If MakeLog = True Then Me.AddLog(" encircle enemy /4 = " & Str(tempscoretotal))
         TempScore += tempscoretotal
         If MakeLog = True Then Me.AddLog("***Score after [GetEnemyEncircled] added = " & Str(TempScore))
      End If

      ' These accumulators are reset here because the `FullAdvanceMatrix` block below reuses them,
      ' first for hexes and then for units.
      resultstart = 0
      resultampount = 0
      SuppliedF = 0
      NotSuppliedF = 0
      groupforce = 0
      MaxF = 0
      TotalF = 0
      unitscounter = 0


      If quicktest = False Then
         ' The advance-matrix bonus applies only to full tests, attack style 3, and a regime whose
         ' `ProdBonus` is at least 100.
         If game.Data.UnitObj(X).AIAttackStyle = 3 And game.Data.RegimeObj(GetRegime(Me.game.Data.Turn)).ProdBonus >= 100 Then
            ' When both corners have `x` 0, the far corner is set to the map size, so the whole
            ' map is scanned; this changes `AAM2` for later calls too.
            If Me.AAM1.x = 0 And AAM2.x = 0 Then AAM2.x = Me.game.Data.MapObj(0).MapWidth : AAM2.y = Me.game.Data.MapObj(0).MapHeight
            For b = AAM1.x To AAM2.x
               For c = AAM1.y To AAM2.y
                  If GetRegime(Me.game.Data.MapObj(0).HexObj(b, c).Regime) = GetGameDataTurn() Then
                     ' `resultstart` sums hex values our regime owns now. `resultampount` sums
                     ' hexes that both `TempOwner` and `TempCounterOwner` give to us after the
                     ' move. `MaxF` keeps the largest single hex value for the units section.
                     resultstart += Me.FullAdvanceMatrix(b, c)
                  End If
                  If GetRegime(Me.TempOwner(b, c)) = GetGameDataTurn() And Me.TempCounterOwner(b, c) = GetGameDataTurn() Then
                     resultampount += Me.FullAdvanceMatrix(b, c)
                  End If
                  TotalF += Me.FullAdvanceMatrix(b, c)
                  If Me.FullAdvanceMatrix(b, c) > MaxF Then MaxF = Me.FullAdvanceMatrix(b, c)
               Next
            Next

            ' Group power times 13, capped at the current score, sets the scale of the bonus or
            ' penalty.
            groupforce = game.HandyFunctionsObj.GetGroupPowerPoints(X)
            groupforce = groupforce * 13

            If groupforce > TempScore Then groupforce = TempScore

            If MakeLog = True Then Me.AddLog("Full Matrix score. Hexes. Started with " & Str(resultstart) & ", Ended with " & Str(resultampount) & " of total " & Str(TotalF))
            ' The change in owned value, as a fraction of the area total, is applied at 15% of
            ' `groupforce`, or at the rule-variable percentage. Example: `groupforce` 2000, moving
            ' from 300 to 500 out of 4000 gives 2000 × 0.15 × 200 / 4000 = 15 added.
            If game.Data.RuleVar(383) = 0 And TotalF > 0 Then
               If resultstart > resultampount Then
                  TempScore -= CInt((groupforce * 0.15) * ((resultstart - resultampount) / (TotalF)))
               ElseIf resultampount > resultstart Then
                  TempScore += CInt((groupforce * 0.15) * ((resultampount - resultstart) / (TotalF)))
               End If
            ElseIf TotalF > 0 Then
               If resultstart > resultampount Then
                  TempScore -= CInt(groupforce * (Me.game.Data.RuleVar(383) / 100) * ((resultstart - resultampount) / (TotalF)))
               ElseIf resultampount > resultstart Then
                  TempScore += CInt(groupforce * (Me.game.Data.RuleVar(383) / 100) * ((resultampount - resultstart) / (TotalF)))
               End If
            End If
            If MakeLog = True Then Me.AddLog("***Score after [FullAdvanceMatrix Pts for Hexes] added = " & Str(TempScore))
            resultstart = 0
            resultampount = 0
            SuppliedF = 0
            NotSuppliedF = 0


            ' The per-unit part only runs when the group's top ratio exceeds 2.
            If Me.CorpsTopRatio(OpGroup) > 2 Then
               ' units units units///////////////
               For j = 1 To Me.MoveMatrixCounter
                  TempGroup = Me.MoveMatrixUnit(j)
                  ' Only category 1 units count. Each contributes the matrix value of its current
                  ' hex, and of its projected hex when that hex is held after the move.
                  If game.Data.UnitObj(TempGroup).TempCategory = 1 Then
                     b = game.Data.UnitObj(TempGroup).X
                     c = game.Data.UnitObj(TempGroup).Y
                     resultstart += Me.FullAdvanceMatrix(b, c)

                     b = game.Data.UnitObj(TempGroup).TempX
                     c = game.Data.UnitObj(TempGroup).TempY
                     ' A unit that was never projected is measured at its current hex.
                     If b = -1 Then
                        b = game.Data.UnitObj(TempGroup).X
                        c = game.Data.UnitObj(TempGroup).Y
                     End If

                     If GetRegime(Me.TempOwner(b, c)) = GetGameDataTurn() And Me.TempCounterOwner(b, c) = GetGameDataTurn() Then
                        resultampount += Me.FullAdvanceMatrix(b, c)
                     End If

                     unitscounter += 1
                  End If
               Next

               ' The ceiling is the highest hex value times the unit count, so the fraction stays
               ' between 0 and 1. The weight is 40%, or rule variable 382 as a percentage.
               TotalF = MaxF * unitscounter
               If MakeLog = True Then Me.AddLog("Full Matrix score. Units Hex Values. Started with " & Str(resultstart) & ", Ended with " & Str(resultampount) & " of a total " & Str(TotalF))
               If game.Data.RuleVar(382) = 0 And TotalF > 0 Then
                  If resultstart > resultampount Then
                     TempScore -= CInt(groupforce * 0.4 * ((resultstart - resultampount) / (TotalF)))
                  ElseIf resultampount > resultstart And TotalF > 0 Then
                     TempScore += CInt(groupforce * 0.4 * ((resultampount - resultstart) / (TotalF)))
                  End If
               ElseIf TotalF > 0 Then
                  If resultstart > resultampount Then
                     TempScore -= CInt(groupforce * (Me.game.Data.RuleVar(382) / 100) * ((resultstart - resultampount) / (TotalF)))
                  ElseIf resultampount > resultstart And TotalF > 0 Then
                     TempScore += CInt(groupforce * (Me.game.Data.RuleVar(382) / 100) * ((resultampount - resultstart) / (TotalF)))
                  End If
               End If
               If MakeLog = True Then Me.AddLog("***Score after [FullAdvanceMatrix Pts for Units] added = " & Str(TempScore))

            Else
               If MakeLog = True Then Me.AddLog("No Full Matrix score calculated because group not strong enough to warrant it.")
            End If

         End If
      End If

      'bonus points for reconquering of important hexes (f.e. supplybases that the enemy still occupies, and also hexes that you lost earlier in the game)
      tempscoretotal = GetScoreForReconquestOfImportance()
      ' A reconquest score of zero is skipped only to keep the log quiet; the total is unaffected.
      If tempscoretotal <> 0 Then
         TempScore += tempscoretotal
         If MakeLog = True Then Me.AddLog("GOT " & Str(tempscoretotal) & " FOR RECONQUESTS OR LOSSES OF IMPORTANCE! (such as supply bases)")
      End If

      Return TempScore
   End Function

   ''' <summary>
   ''' Returns the share, 0 to 100, of `OpGroup`'s own non-predefined units that have a `TempGroup`
   ''' set, or 0 when the group has none.
   ''' </summary>
   Function GetPercentTempUnits() As Integer
      Dim AbsTempUnits As Integer, AbsUnits As Integer, Percent As Integer
      For a As Integer = 0 To game.Data.UnitCounter
         If game.Data.UnitObj(a).PreDef = -1 AndAlso game.Data.UnitObj(a).AIGroup = OpGroup Then
            If GetRegime(game.Data.UnitObj(a).Regime) = GetGameDataTurn Then
               AbsUnits += 1
               If game.Data.UnitObj(a).TempGroup > -1 Then AbsTempUnits += 1
            End If
         End If
      Next
      If AbsUnits = 0 Then Return 0
      ' The ratio is a `Double` and is rounded when stored into the `Integer`. Example: 1 of 3
      ' units gives 33.
      Percent = 100 * (AbsTempUnits / AbsUnits)
      Return Percent
   End Function

   ''' <summary>
   ''' Counts units with a `TempGroup` set that belong to group `grp`, plus units from other groups
   ''' whose `TempGroup` is `grp`. The regime check applies only to the group's own members.
   ''' </summary>
   Function GetAbsoluteTempUnits(ByVal grp As Integer) As Integer
      Dim AbsTempUnits As Integer, AbsUnits As Integer
      For a As Integer = 0 To game.Data.UnitCounter
         If game.Data.UnitObj(a).PreDef = -1 Then
            If game.Data.UnitObj(a).AIGroup = grp Then
               If GetRegime(game.Data.UnitObj(a).Regime) = GetGameDataTurn Then
                  AbsUnits += 1
                  If game.Data.UnitObj(a).TempGroup > -1 Then AbsTempUnits += 1
               End If
            Else
               If game.Data.UnitObj(a).TempGroup = grp Then AbsTempUnits += 1
            End If
         End If
      Next
      Return AbsTempUnits
   End Function

   ''' <summary>
   ''' Average absolute power points of `OpGroup`'s own non-predefined units, truncated with `Int`.
   ''' </summary>
   Function GetAverageUnitPowerPointsAbsolute() As Integer
      Dim abstotal As Integer
      Dim absamount As Integer
      For a As Integer = 0 To game.Data.UnitCounter
         If game.Data.UnitObj(a).PreDef = -1 AndAlso game.Data.UnitObj(a).AIGroup = OpGroup Then
            If GetRegime(game.Data.UnitObj(a).Regime) = GetGameDataTurn Then
               abstotal += game.HandyFunctionsObj.GetPowerPtsAbsolute(a, False, True)
               absamount += 1
            End If
         End If
      Next
      ' Using a divisor of 1 when there are no units makes an empty group return 0 rather than
      ' dividing by zero.
      If absamount = 0 Then absamount = 1
      Return Int(abstotal / absamount)
   End Function

   ''' <summary>
   ''' Average absolute power of enemy units. It is used by `GetEnemyEncircledScore` to normalise
   ''' each unit's power.
   ''' </summary>
   Function GetAverageEnemyUnitPowerPointsAbsolute() As Integer
      Dim absamount As Integer
      Dim abstotal As Integer
      Dim a As Integer, c As Integer
      ' With at most one entry in the enemy matrix, every hostile unit from index 1 up is averaged
      ' instead.
      If Me.EnemyMatrixCounter <= 1 Then
         For a = 1 To game.Data.UnitCounter
            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.UnitObj(a).Regime) = True Then
               c = a
               If c > -1 And c <= game.Data.UnitCounter Then
                  abstotal += game.HandyFunctionsObj.GetPowerPtsAbsolute(c, False, True)
               End If
               absamount += 1
            End If
         Next
      Else
         ' Entries outside the unit range add no power but still count in the divisor.
         For a = 1 To EnemyMatrixCounter
            c = Me.EnemyMatrixUnit(a)
            If c > -1 And c <= game.Data.UnitCounter Then
               abstotal += game.HandyFunctionsObj.GetPowerPtsAbsolute(c, False, True)
            End If
            absamount += 1

         Next
      End If
      If absamount = 0 Then absamount = 1
      Return Int(abstotal / absamount)
   End Function

   ''' <summary>
   ''' Returns the bonus for enemy units whose supply path breaks after the move. It has two passes:
   ''' a lighter "soft" one at 15 per average unit and a "hard" one at 45, both scaled by the unit's
   ''' relative power and by `GetTscore` at its hex.
   ''' </summary>
   Function GetEnemyEncircledScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
      Dim tempscore As Integer
      Dim tempscoretotal As Integer
      Dim PowerPts As Integer
      Dim GroupStr As Integer
      Dim Regime As Integer
      Dim loopexit As Integer
      Dim loopcounter As Integer
      Dim Owner As Integer
      Dim ResultCounter As Coordinate
      Dim DestCounter As Coordinate
      Dim tempcounter As Coordinate
      Dim helper As Integer

      Dim darkr As Integer
      Dim darkc As Integer
      Dim tempdarkcounter As Integer
      Dim darkleak As Coordinate


      ' `ptemp` and `ptemp2` are zeroed across the whole map at the start of every call.
      For c As Integer = 0 To game.Data.MapObj(0).MapWidth
         For r As Integer = 0 To game.Data.MapObj(0).MapHeight
            Me.ptemp(c, r) = 0
            Me.ptemp2(c, r) = 0
         Next
      Next

      If makelog = True Then Me.AddLog("Get Enemy Encircled Score")
      ' Computed once and floored at 1 in the formulas, so a relative power of 1.0 means an
      ' average enemy unit.
      PowerPts = Me.GetAverageEnemyUnitPowerPointsAbsolute()

      ' do soft first
      For a As Integer = 1 To Me.EnemyMatrixCounter
         ' Entries in `EnemyMatrixUnit` run from 1. Virtual units and units not hostile to the
         ' current regime are skipped.
         helper = Me.EnemyMatrixUnit(a)
         If game.Data.UnitObj(helper).IsVirtual = False Then

            Regime = game.Data.UnitObj(helper).Regime
            If game.HandyFunctionsObj.IsHostileNotSelf(GetGameDataTurn(), GetRegime(Regime)) = True Then

               ' `loopexit` = 1 keeps the walk going. Each pass resets it to 0, and only a step
               ' onto a valid next hex, or reaching supply, sets it back.
               loopexit = 1
               ResultCounter.x = game.Data.UnitObj(helper).X
               ResultCounter.y = game.Data.UnitObj(helper).Y
               ResultCounter.onmap = False
               If ResultCounter.x > -1 And ResultCounter.y > -1 Then ResultCounter.onmap = True
               ' The walk also stops once the real enemy supply value at the current hex is 0.
               Do While ResultCounter.onmap = True AndAlso loopexit = 1 AndAlso Me.SupplyMatrixEnemyReal(ResultCounter.x, ResultCounter.y) <> 0
                  loopexit = 0

                  ' On a hex the regime still holds, or the unit's own hex, a real supply value
                  ' within `RuleVar(53)` means the unit is supplied, so it ends without a bonus.
                  If Regime = Me.TempOwner(ResultCounter.x, ResultCounter.y) Or (game.Data.UnitObj(helper).X = ResultCounter.x And game.Data.UnitObj(helper).Y = ResultCounter.y) Then
                     If Me.SupplyMatrixEnemyReal(ResultCounter.x, ResultCounter.y) <= game.Data.RuleVar(53) Then
                        loopexit = 1
                        Exit Do

                     Else
                        If Me.SupplyMatrixEnemyReal(ResultCounter.x, ResultCounter.y) <= game.Data.RuleVar(53) Then
                           DestCounter = Me.SupplyMatrixEnemyRealCameFrom(ResultCounter.x, ResultCounter.y)
                           If Regime = Me.TempOwner(DestCounter.x, DestCounter.y) Then
                              ResultCounter = DestCounter
                              loopexit = 1
                              Exit Do

                           End If
                        End If
                        ' Otherwise the prognosis path is followed, but only onto a hex the unit's
                        ' regime still holds by `TempOwner`.
                        If loopexit = 0 And Me.SupplyMatrixEnemyPrognosis(ResultCounter.x, ResultCounter.y) <= game.Data.RuleVar(53) Then
                           DestCounter = Me.SupplyMatrixEnemyPrognosisCameFrom(ResultCounter.x, ResultCounter.y)
                           If Regime = Me.TempOwner(DestCounter.x, DestCounter.y) Then
                              ResultCounter = DestCounter
                              loopexit = 1
                           End If
                        End If
                     End If
                  End If

                  ' If no step was possible, the unit counts as soft-encircled once; the loop
                  ' condition then ends its walk.
                  If loopexit = 0 Then
                     ' Example: a unit with 200 power against an average of 100, and a `GetTscore`
                     ' of 80, gives 100 × 2 × 0.15 × 0.8 = 24.
                     tempscore = CInt(100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(helper, False, True) / Math.Max(1, PowerPts)) * 0.15 * (GetTscore(game.Data.UnitObj(helper).X, game.Data.UnitObj(helper).Y, -1, False, False) / 100))
                     If makelog = True Then Me.AddLog("ENEMY SOFT encircled: " & game.Data.UnitObj(helper).Name & ". Bonus pts =" & Str(tempscore))
                     tempscoretotal += tempscore
                  End If
               Loop
            End If
         End If
      Next

      ' The hard pass checks ownership with `TempCounterOwner`, also lets paths cross sea hexes,
      ' and can search neighbouring hexes for a way out.
      For a As Integer = 1 To Me.EnemyMatrixCounter
         helper = Me.EnemyMatrixUnit(a)
         If game.Data.UnitObj(helper).IsVirtual = False Then

            Regime = game.Data.UnitObj(helper).Regime
            If game.HandyFunctionsObj.IsHostileNotSelf(GetGameDataTurn(), GetRegime(Regime)) = True Then

               loopexit = 1
               ResultCounter.x = game.Data.UnitObj(helper).X
               ResultCounter.y = game.Data.UnitObj(helper).Y
               ResultCounter.onmap = False

               ' `ptemp3` marks hexes entered by the neighbour search, so each unit's walk cannot
               ' revisit them and circle forever. It is cleared per unit.
               loopcounter = 0
               For r As Integer = 0 To game.Data.MapObj(0).MapWidth
                  For c As Integer = 0 To game.Data.MapObj(0).MapHeight
                     Me.ptemp3(r, c) = 0
                  Next
               Next

               If ResultCounter.x > -1 And ResultCounter.y > -1 Then ResultCounter.onmap = True
               ' The walk stops without a bonus when the prognosis supply at the current hex is 0.
               Do While ResultCounter.onmap = True AndAlso loopexit = 1 AndAlso Me.SupplyMatrixEnemyPrognosis(ResultCounter.x, ResultCounter.y) <> 0
                  loopexit = 0

                  ' Steps along the real supply path count toward `loopcounter`, and the walk
                  ' gives up after `ROLEARMOUR` such steps.
                  If Me.SupplyMatrixEnemyReal(ResultCounter.x, ResultCounter.y) <= game.Data.RuleVar(53) Then
                     DestCounter = Me.SupplyMatrixEnemyRealCameFrom(ResultCounter.x, ResultCounter.y)
                     If (Regime = Me.TempCounterOwner(DestCounter.x, DestCounter.y) Or game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(DestCounter.x, DestCounter.y).LandscapeType).IsSea = True) AndAlso Me.ptemp3(DestCounter.x, DestCounter.y) = 0 Then
                        ResultCounter = DestCounter
                        loopexit = 1

                        loopcounter += 1
                        If loopcounter = ROLEARMOUR Then Exit Do
                     End If
                  End If

                  ' The prognosis path is tried only if the real path gave no step.
                  If loopexit = 0 And Me.SupplyMatrixEnemyPrognosis(ResultCounter.x, ResultCounter.y) <= game.Data.RuleVar(53) Then
                     DestCounter = Me.SupplyMatrixEnemyPrognosisCameFrom(ResultCounter.x, ResultCounter.y)
                     If (Regime = Me.TempCounterOwner(DestCounter.x, DestCounter.y) Or game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(DestCounter.x, DestCounter.y).LandscapeType).IsSea = True) AndAlso Me.ptemp3(DestCounter.x, DestCounter.y) = 0 Then
                        ResultCounter = DestCounter
                        loopexit = 1
                     End If
                  End If

                  ' As a last resort, the walk moves to the unvisited neighbour that is held or
                  ' sea and has the lowest prognosis below `RuleVar(53)`. Of the six directions,
                  ' the first found wins ties.
                  If loopexit = 0 Then
                     darkleak.onmap = False
                     For tempdarkcounter = 1 To 6
                        tempcounter = game.HandyFunctionsObj.HexNeighbour(ResultCounter.x, ResultCounter.y, 0, tempdarkcounter)
                        If tempcounter.onmap = True Then
                           If (Regime = Me.TempCounterOwner(tempcounter.x, tempcounter.y) Or game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tempcounter.x, tempcounter.y).LandscapeType).IsSea = True) AndAlso Me.SupplyMatrixEnemyPrognosis(tempcounter.x, tempcounter.y) < game.Data.RuleVar(53) AndAlso Me.ptemp3(tempcounter.x, tempcounter.y) = 0 Then
                              If darkleak.onmap = False Then
                                 darkleak = tempcounter
                              ElseIf Me.SupplyMatrixEnemyPrognosis(tempcounter.x, tempcounter.y) < Me.SupplyMatrixEnemyPrognosis(darkleak.x, darkleak.y) Then
                                 darkleak = tempcounter
                              End If
                           End If
                        End If
                     Next

                     If darkleak.onmap Then
                        ResultCounter = darkleak
                        loopexit = 1
                        Me.ptemp3(ResultCounter.x, ResultCounter.y) = 1
                     End If
                  End If

                  ' With no step of any kind left, the unit is hard-encircled. Example: relative
                  ' power 2 and `GetTscore` 80 give 45 × 2 × 0.8 = 72.
                  If loopexit = 0 Then
                     tempscore = CInt(45 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(helper, False, True) / Math.Max(1, PowerPts)) * (GetTscore(game.Data.UnitObj(helper).X, game.Data.UnitObj(helper).Y, -1, False, False) / 100))
                     If makelog = True Then Me.AddLog("ENEMY HARD encircled: " & game.Data.UnitObj(helper).Name & ". Bonus pts =" & Str(tempscore))
                     tempscoretotal += tempscore
                  End If
               Loop
            End If
         End If
      Next

      Return tempscoretotal
   End Function

End Class
