' Runs a randomized search that gives each unit slot of the current group (slots 1 to
' MoveMatrixCounter, units in MoveMatrixUnit) a marker index to move toward, then keeps the
' best-scoring assignment. Backup_FindBestMove loops for a number of rounds. In each round it
' builds a list of slot/marker/coordinate entries. It fills that list from doctrines, from random
' reachable markers, or by copying entries from earlier rounds stored in HistoryMove and ranked in
' HistoryScoreList. It scores the list with GetMoveScore. The helper functions choose a marker
' list by the unit's TempCategory and return indices into that list. MoveMatrix, the marker lists
' and AreaCenter must be filled before the search runs.
Option Strict Off
Option Explicit On


Partial Public Class NewAIClass




    ''' <summary>
    ''' Picks a random slot, other than unr's own, whose unit has the same TempCategory, and returns
    ''' the marker that slot holds in this round. A first pass counts the matches and a second pass
    ''' finds the chosen one. For example, with 3 matches, Int(Rnd()*3)+1 gives 1, 2 or 3. The
    ''' result can be -1 when the chosen slot has no marker yet. It is -1 when no other slot
    ''' matches.
    ''' </summary>
    Public Function GetSameTargetAsOtherUnit(ByVal unitslot As Integer, ByVal unr As Integer) As Integer
        Dim SelectNr As Integer
        Dim TargetsCounter As Integer
        Dim i As Integer

        i = 1
        TargetsCounter = 0
        For i = 1 To MoveMatrixCounter
            ' Equal categories resolve to the same marker list, so the returned index is valid for
            ' unr's list as well.
            If game.Data.UnitObj(MoveMatrixUnit(i)).TempCategory = game.Data.UnitObj(unr).TempCategory And MoveMatrixUnit(i) <> unr Then
                TargetsCounter = TargetsCounter + 1
            End If
        Next
        If TargetsCounter = 0 Then Return -1
        SelectNr = Int(Rnd() * TargetsCounter) + 1
        TargetsCounter = 0
        i = 1
        For i = 1 To MoveMatrixCounter

            If game.Data.UnitObj(MoveMatrixUnit(i)).TempCategory = game.Data.UnitObj(unr).TempCategory And MoveMatrixUnit(i) <> unr Then
                TargetsCounter = TargetsCounter + 1
                If SelectNr = TargetsCounter Then
                    Return MoveMatrixUnitMarker(i)
                End If

            End If
        Next


        Return -1
    End Function

    ''' <summary>
    ''' Returns the first MarkerList index that sits exactly on the centre of the unit's AIDefend
    ''' area and that the slot can reach. A hex counts as reachable when its MoveMatrix cost is
    ''' under 9999, the cutoff used throughout this file. It returns -1 when the unit has no defend
    ''' area or no such marker exists. It searches MarkerList whatever the unit's category.
    ''' </summary>
    Public Function GetNormalDefensiveCenterMarker(ByVal unr As Integer, ByVal unitslot As Integer) As Integer
        Dim i As Integer
        Dim s As SimpleList
        Dim t As Integer

        s = MarkerList
        t = game.Data.UnitObj(unr).AIDefend
        If t > -1 Then
            For i = 0 To s.Counter
                If s.Data1(i) = AreaCenter(t).x And s.Data2(i) = AreaCenter(t).y Then
                    If MoveMatrix(unitslot, s.Data1(i), s.Data2(i)) < 9999 Then
                        Return i
                    End If
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Does the same search as GetNormalDefensiveCenterMarker, but centred on the unit's AIFallback
    ''' area.
    ''' </summary>
    Public Function GetNormalFallbackCenterMarker(ByVal unr As Integer, ByVal unitslot As Integer) As Integer
        Dim i As Integer
        Dim s As SimpleList
        Dim t As Integer

        s = MarkerList
        t = game.Data.UnitObj(unr).AIFallback
        If t > -1 Then
            For i = 0 To s.Counter
                If s.Data1(i) = AreaCenter(t).x And s.Data2(i) = AreaCenter(t).y Then
                    If MoveMatrix(unitslot, s.Data1(i), s.Data2(i)) < 9999 Then
                        Return i
                    End If
                End If
            Next
        End If
        Return -1

    End Function

    ''' <summary>
    ''' Swaps a marker for a random sibling marker, meaning another entry in the same category list
    ''' with equal Data3/Data4. The sibling must be reachable from the slot, or be the unit's own
    ''' hex. Only markers with Weight 1 are swapped, so markers added by the search with weight 2
    ''' are returned unchanged. An unknown category, or a marker with no qualifying sibling, also
    ''' returns TempMarker.
    ''' </summary>
    Public Function GetRandomSameTarget(ByVal TempMove As SimpleList, ByVal TempMarker As Integer, ByVal UnitSlot As Integer, ByVal Unr As Integer) As Integer
        Dim i As Integer
        Dim s As SimpleList
        Dim candis As Integer
        Dim who As Integer

        If game.Data.UnitObj(Unr).TempCategory = 1 Then s = MarkerList
        If game.Data.UnitObj(Unr).TempCategory = 2 Then s = ArtMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 5 Then s = ArtMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 3 Then s = AirMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 4 Then
            ' Engineers fall back to the general MarkerList when their own list is empty, which
            ' matches the choice Backup_FindBestMove makes.
            If EngineerMarkerList.Counter = -1 Then
                s = MarkerList
            Else
                s = EngineerMarkerList
            End If
        End If
        If IsNothing(s) Then Return TempMarker
        If s.Weight(TempMarker) <> 1 Then Return TempMarker

        ' The first pass counts the qualifying siblings into candis as a zero-based last index.
        ' The second pass walks the same filter in the same order, so the two passes agree on
        ' numbering.
        candis = -1
        For i = 0 To s.Counter
            If TempMarker <> i Then
                If s.Data3(i) = s.Data3(TempMarker) And s.Data4(i) = s.Data4(TempMarker) Then
                    If MoveMatrix(UnitSlot, s.Data1(i), s.Data2(i)) < 9999 Or (game.Data.UnitObj(Unr).X = s.Data1(i) And game.Data.UnitObj(Unr).Y = s.Data2(i)) Then
                        candis = candis + 1
                    End If
                End If
            End If
        Next
        If candis > -1 Then
            ' Assigning a Single to an Integer rounds to nearest. With 3 siblings (candis 2),
            ' Rnd()*3 lies in [0,3) and rounds to 0, 1, 2 or 3. A 3 matches no sibling and ends at
            ' Return TempMarker, and the end values come up less often than the middle ones.
            candis = Rnd() * (candis + 1)
            who = -1
            For i = 0 To s.Counter
                If TempMarker <> i Then
                    If s.Data3(i) = s.Data3(TempMarker) And s.Data4(i) = s.Data4(TempMarker) Then
                        If MoveMatrix(UnitSlot, s.Data1(i), s.Data2(i)) < 9999 Or (game.Data.UnitObj(Unr).X = s.Data1(i) And game.Data.UnitObj(Unr).Y = s.Data2(i)) Then
                            who = who + 1
                            If candis = who Then
                                Return i
                            End If
                        End If
                    End If
                End If
            Next
        End If

        Return TempMarker
    End Function
    ''' <summary>
    ''' Searches for a good move by repeated random trials. Each round resets the slot markers,
    ''' builds a fresh entry list s, scores it, and records it in the history if its score differs
    ''' from the best so far. When the best score improves, the round's markers are snapshotted. At
    ''' the end, the best snapshot is restored into MoveMatrixUnitMarker and BestMove holds its
    ''' entry list. Each entry in s is Data1 = slot, Data2 = marker index, Data3/Data4 = target hex
    ''' and Data5 = 0.
    ''' </summary>
    Public Sub Backup_FindBestMove()

        Dim s As SimpleList
        Dim current, best As Integer
        Dim z As Boolean
        Dim i, j As Integer
        Dim CurrentCheckMarker As Integer
        Dim CurrentMarkerList As SimpleList
        Dim MovementTries As Integer
        Dim TriesLimit As Integer
        Dim k As Integer
        Dim chance1, chance2, chance4, chance3 As Single
        Dim CurrentMoveUnr As Integer
        Dim m1 As Integer
        Dim q As Integer
        Dim x, y As Integer
        Dim tscore As Integer
        Dim StrategicArea As Integer
        Dim slot As Integer
        Dim prozent As Single
        Dim sum As Integer
        Dim currentpercent As Single
        Dim samplechance As Single
        Dim samplenr As Integer
        Dim seedrnd As Random
        Dim rl As Integer
        Dim CurrentInNumberlist As Integer
        Dim RelaxTime As Boolean


        MovementTries = 0
        best = -9999
        Dim IsNormalIdeal As Boolean

        If GetLargestArmy() = GetGameDataTurn() Then IsNormalIdeal = True Else IsNormalIdeal = False
        ' The history is per call. An empty general MarkerList ends the search with BestMove left
        ' as Nothing.
        HistoryScoreList = New SimpleList
        HistoryMoveCounter = -0
        BestMove = Nothing
        If MarkerList.Counter = -1 Then Exit Sub

        CurrentInNumberlist = 0

        ' The number of rounds scales with group size. With a base of L rounds, 48 slots gives
        ' L*Sqrt(4) = 2L rounds, and 4 slots gives L*4/8 = L/2. The Integer assignment rounds the
        ' product.
        TriesLimit = DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE
        If MoveMatrixCounter > 12 Then TriesLimit = TriesLimit * Math.Sqrt(MoveMatrixCounter / 12)
        If MoveMatrixCounter < 8 Then TriesLimit = TriesLimit * (MoveMatrixCounter / 8)

        ' These act as one-shot doctrine gates. Each holds the round in which its doctrine last
        ' ran, so a doctrine applies to every eligible unit of one round and then stops. The
        ' don't-move doctrine takes the first round that reaches it, doctrine 2 the next, and
        ' doctrine 3 the one after.
        Dim normaldefensivenumber As Integer = 99999
        Dim numberdoctrineone As Integer = 9999
        Dim numberdoctrinetwo As Integer = 9999
        j = 1
        ' Clears both the working and the best-snapshot marker arrays for slots 1 through 90
        ' before any round runs.
        For i = 1 To 90
            MoveMatrixUnitMarker(j) = -1
            TempMoveMatrixUnitMarker(j) = -1
            j = j + 1
        Next

        While CurrentInNumberlist < TriesLimit

            CurrentMoveUnr = -1
            s = New SimpleList
            CurrentInNumberlist = CurrentInNumberlist + 1
            If CurrentInNumberlist = 1 Then
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & " is moving. Round = " & Str(MoveAndAttackRound)
            End If

            RelaxTime = False
            ' In about 5% of rounds, one of the doctrine gates reopens so that its doctrine runs
            ' again in this round. RelaxTime also forces every unit down the fresh-pick path
            ' instead of the history-copy path.
            If Rnd() < 0.05 Then
                numberdoctrineone = 9999
                RelaxTime = True
            ElseIf Rnd() < 0.05 Then
                numberdoctrinetwo = 9999
                RelaxTime = True
            End If


            j = 1
            For i = 1 To 90
                MoveMatrixUnitMarker(j) = -1
                j = j + 1
            Next

            Dim tempvarietyid As New SimpleList
            ' These draws are shared by all units in the round. As a result, the shock-and-awe
            ' choice tied to chance1 applies to the whole group at once.
            chance1 = Rnd()
            chance2 = Rnd()
            chance3 = Rnd()
            chance4 = Rnd()
            For j = 1 To MoveMatrixCounter
                CurrentMoveUnr = MoveMatrixUnit(j)
                If CurrentMoveUnr > -1 Then
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 1 Then CurrentMarkerList = MarkerList
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 2 Then CurrentMarkerList = ArtMarkerList
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 5 Then CurrentMarkerList = ArtMarkerList
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 3 Then CurrentMarkerList = AirMarkerList
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            CurrentMarkerList = EngineerMarkerList
                        Else
                            CurrentMarkerList = MarkerList
                        End If

                    End If

                    ' Strategic units skip the random search. They head for the centre of their
                    ' attack area when AIAttackStyle is 3, and for their defend area otherwise.
                    If game.Data.UnitObj(CurrentMoveUnr).TempStrategic = True Then
                        If game.Data.UnitObj(CurrentMoveUnr).AIAttackStyle = 3 Then
                            StrategicArea = game.Data.UnitObj(CurrentMoveUnr).AIAttack
                        Else
                            StrategicArea = game.Data.UnitObj(CurrentMoveUnr).AIDefend
                        End If
                        If StrategicArea > -1 Then

                            x = AreaCenter(StrategicArea).x
                            y = AreaCenter(StrategicArea).y
                            tscore = -1
                            ' If that centre is occupied by units of another regime, the target
                            ' becomes the marker in the unit's list with the highest GetTscore.
                            ' Because tscore starts at -1, any marker scoring 0 or more wins.
                            If game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 And GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then
                                For q = 0 To CurrentMarkerList.Counter
                                    If GetTscore(CurrentMarkerList.Data1(q), CurrentMarkerList.Data2(q), -1, False, False) > tscore Then
                                        x = CurrentMarkerList.Data1(q)
                                        y = CurrentMarkerList.Data2(q)
                                        tscore = GetTscore(x, y, -1, False, False)
                                    End If
                                Next
                            End If

                            ' The last marker on the target hex wins. If no marker lies there, a
                            ' new one with weight 2 is appended and used. It stays in the shared
                            ' list for later rounds, and GetRandomSameTarget never swaps it.
                            CurrentCheckMarker = -1
                            For q = 0 To CurrentMarkerList.Counter
                                If CurrentMarkerList.Data1(q) = x And CurrentMarkerList.Data2(q) = y Then
                                    CurrentCheckMarker = q
                                End If
                            Next
                            If CurrentCheckMarker = -1 Then
                                CurrentMarkerList.Add(50000 + MovementTries, 2, x, y, -1, -1, 0, True, False)
                                CurrentCheckMarker = CurrentMarkerList.Counter
                            End If
                            s.Add(MovementTries, 1, j, CurrentCheckMarker, x, y, 0, False, False)
                            z = False
                            MoveMatrixUnitMarker(j) = CurrentCheckMarker
                        End If

                    ElseIf Not IsNothing(CurrentMarkerList) Then

                        ' A unit picks afresh during the first 10 rounds, during relax rounds, or
                        ' with a chance of 1/Min(ROLEARMOUR, MoveMatrixCounter). For example, when
                        ' the smaller value is 5, the chance is 20%. Otherwise the unit's target
                        ' is sampled from earlier rounds in the Else branch.
                        If RelaxTime Or CurrentInNumberlist <= 10 Or Rnd() <= (1 / Math.Min(ROLEARMOUR, MoveMatrixCounter)) Then
                            MovementTries = MovementTries + 1
                            z = True
                            rl = 0
                            ' Shock and awe triggers when chance1 is under 0.1 for an attacker or
                            ' under 0.05 for a defender. It is tested before the don't-move
                            ' doctrine. In a triggered round, non-HQ units take this branch and
                            ' HQs take the next one, which leaves the doctrine gates unchanged for
                            ' that round.
                            If ((Attacker And chance1 < 0.1) Or (Not Attacker And chance1 < 0.05)) And Not game.Data.UnitObj(CurrentMoveUnr).IsHQ Then
                                AddLog("SHOCKAWE DOCTRINE")
                                CurrentCheckMarker = ReturnShockAndAweMarker(CurrentMarkerList, chance2, j, CurrentMoveUnr)
                                If CurrentCheckMarker > -1 Then
                                    x = CurrentMarkerList.Data1(CurrentCheckMarker)
                                    y = CurrentMarkerList.Data2(CurrentCheckMarker)
                                    s.Add(MovementTries, 1, j, CurrentCheckMarker, x, y, 0, False, False)
                                    z = False
                                    MoveMatrixUnitMarker(j) = CurrentCheckMarker
                                End If
                            ElseIf ((Attacker And chance1 < 0.1) Or (Not Attacker And chance1 < 0.05)) And game.Data.UnitObj(CurrentMoveUnr).IsHQ Then
                                CurrentCheckMarker = GetSameCoordinateMarker(CurrentMoveUnr, CurrentMarkerList)
                                If CurrentCheckMarker > -1 Then
                                    x = CurrentMarkerList.Data1(CurrentCheckMarker)
                                    y = CurrentMarkerList.Data2(CurrentCheckMarker)
                                    s.Add(MovementTries, 1, j, CurrentCheckMarker, x, y, 0, False, False)
                                    z = False
                                    MoveMatrixUnitMarker(j) = CurrentCheckMarker
                                End If
                            ElseIf normaldefensivenumber >= CurrentInNumberlist Then
                                AddLog("DONT MOVE DOCTRINE 1")
                                CurrentCheckMarker = GetSameCoordinateMarker(CurrentMoveUnr, CurrentMarkerList)
                                normaldefensivenumber = CurrentInNumberlist
                                If CurrentCheckMarker > -1 Then
                                    x = CurrentMarkerList.Data1(CurrentCheckMarker)
                                    y = CurrentMarkerList.Data2(CurrentCheckMarker)
                                    s.Add(MovementTries, 1, j, CurrentCheckMarker, x, y, 0, False, False)
                                    z = False
                                    MoveMatrixUnitMarker(j) = CurrentCheckMarker
                                End If

                            ElseIf numberdoctrineone >= CurrentInNumberlist And (game.Data.UnitObj(CurrentMoveUnr).AIAttack > -1 Or game.Data.UnitObj(CurrentMoveUnr).AIDefend > -1) And Not game.Data.UnitObj(CurrentMoveUnr).IsHQ Then
                                AddLog("DOCTRINE2")
                                If game.Data.UnitObj(CurrentMoveUnr).AIAttack > -1 Then
                                    CurrentCheckMarker = GetMarkerForCoordinate(CurrentMoveUnr, AreaCenter(game.Data.UnitObj(CurrentMoveUnr).AIAttack).x, AreaCenter(game.Data.UnitObj(CurrentMoveUnr).AIAttack).y)
                                ElseIf game.Data.UnitObj(CurrentMoveUnr).AIDefend > -1 Then
                                    CurrentCheckMarker = GetMarkerForCoordinate(CurrentMoveUnr, AreaCenter(game.Data.UnitObj(CurrentMoveUnr).AIDefend).x, AreaCenter(game.Data.UnitObj(CurrentMoveUnr).AIDefend).y)
                                End If
                                numberdoctrineone = CurrentInNumberlist
                                If CurrentCheckMarker > -1 Then


                                    If CurrentCheckMarker > -1 Then
                                        x = CurrentMarkerList.Data1(CurrentCheckMarker)
                                        y = CurrentMarkerList.Data2(CurrentCheckMarker)
                                        s.Add(MovementTries, 1, j, CurrentCheckMarker, x, y, 0, False, False)
                                        z = False
                                        MoveMatrixUnitMarker(j) = CurrentCheckMarker
                                    End If
                                End If


                            ElseIf numberdoctrineone >= CurrentInNumberlist And (game.Data.UnitObj(CurrentMoveUnr).AIAttack > -1 Or game.Data.UnitObj(CurrentMoveUnr).AIDefend > -1) And game.Data.UnitObj(CurrentMoveUnr).IsHQ Then
                                k = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                x = CurrentMarkerList.Data1(k)
                                y = CurrentMarkerList.Data2(k)
                                s.Add(MovementTries, 1, j, k, x, y, 0, False, False)
                                z = False
                                MoveMatrixUnitMarker(j) = k

                            ElseIf numberdoctrinetwo >= CurrentInNumberlist And (game.Data.UnitObj(CurrentMoveUnr).AIAttack > -1 Or game.Data.UnitObj(CurrentMoveUnr).AIDefend > -1) And Not game.Data.UnitObj(CurrentMoveUnr).IsHQ Then
                                AddLog("DOCTRINE3")
                                If game.Data.UnitObj(CurrentMoveUnr).AIAttack > -1 Then
                                    CurrentCheckMarker = GetClosestMarkerForCoordinateTarget(j, AreaCenter(game.Data.UnitObj(CurrentMoveUnr).AIAttack).x, AreaCenter(game.Data.UnitObj(CurrentMoveUnr).AIAttack).y)
                                Else
                                    CurrentCheckMarker = GetClosestMarkerForCoordinateTarget(j, AreaCenter(game.Data.UnitObj(CurrentMoveUnr).AIDefend).x, AreaCenter(game.Data.UnitObj(CurrentMoveUnr).AIDefend).y)
                                End If
                                numberdoctrinetwo = CurrentInNumberlist
                                If CurrentCheckMarker > -1 Then
                                    x = CurrentMarkerList.Data1(CurrentCheckMarker)
                                    y = CurrentMarkerList.Data2(CurrentCheckMarker)
                                    s.Add(MovementTries, 1, j, CurrentCheckMarker, x, y, 0, False, False)
                                    z = False
                                    MoveMatrixUnitMarker(j) = CurrentCheckMarker
                                End If

                            ElseIf numberdoctrinetwo >= CurrentInNumberlist And (game.Data.UnitObj(CurrentMoveUnr).AIAttack > -1 Or game.Data.UnitObj(CurrentMoveUnr).AIDefend > -1) And game.Data.UnitObj(CurrentMoveUnr).IsHQ Then
                                k = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                x = CurrentMarkerList.Data1(k)
                                y = CurrentMarkerList.Data2(k)
                                s.Add(MovementTries, 1, j, k, x, y, 0, False, False)
                                z = False
                                MoveMatrixUnitMarker(j) = k
                            End If
                            ' This is the fallback for every unit still unassigned, z being True.
                            ' It makes up to 100 random draws for a marker that is reachable or
                            ' that sits under the unit. After 100 misses, the slot adds no entry
                            ' and keeps marker -1.
                            While z = True And rl < 100
                                rl = rl + 1
                                k = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                If MoveMatrix(j, CurrentMarkerList.Data1(k), CurrentMarkerList.Data2(k)) < 9999 Or (game.Data.UnitObj(CurrentMoveUnr).X = CurrentMarkerList.Data1(k) And game.Data.UnitObj(CurrentMoveUnr).Y = CurrentMarkerList.Data2(k)) Then
                                    ' Each ElseIf draws its own Rnd(), so the later branches fire
                                    ' less often than 25% overall. The offset Int(Rnd()*4-2) is
                                    ' -2, -1, 0 or 1 on each axis. The entry keeps marker k but
                                    ' records the shifted hex, unless that hex is off the map or
                                    ' unreachable.
                                    If Rnd() < 0.25 And game.Data.UnitObj(CurrentMoveUnr).TempCategory = 1 Then
                                        x = CurrentMarkerList.Data1(k) + Int(Rnd() * 4 - 2)
                                        y = CurrentMarkerList.Data2(k) + Int(Rnd() * 4 - 2)
                                        If x < 0 Or y < 0 Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then
                                            x = CurrentMarkerList.Data1(k)
                                            y = CurrentMarkerList.Data2(k)
                                        End If
                                        If MoveMatrix(j, x, y) >= 9999 Then
                                            x = CurrentMarkerList.Data1(k)
                                            y = CurrentMarkerList.Data2(k)
                                        End If
                                    ElseIf Rnd() < 0.25 And game.Data.UnitObj(CurrentMoveUnr).TempCategory <> 3 And CorpsStance(OpGroup) = 1 Then
                                        CurrentCheckMarker = GetSameCoordinateMarker(CurrentMoveUnr, CurrentMarkerList)
                                        If CurrentCheckMarker > -1 Then k = CurrentCheckMarker
                                        x = CurrentMarkerList.Data1(k)
                                        y = CurrentMarkerList.Data2(k)

                                    ElseIf Rnd() < 0.25 And game.Data.UnitObj(CurrentMoveUnr).IsHQ Then
                                        CurrentCheckMarker = GetSameCoordinateMarker(CurrentMoveUnr, CurrentMarkerList)
                                        If CurrentCheckMarker > -1 Then k = CurrentCheckMarker
                                        x = CurrentMarkerList.Data1(k)
                                        y = CurrentMarkerList.Data2(k)

                                    Else
                                        x = CurrentMarkerList.Data1(k)
                                        y = CurrentMarkerList.Data2(k)


                                    End If




                                    MovementTries = MovementTries + 1
                                    s.Add(MovementTries, 1, j, k, x, y, 0, False, False)
                                    z = False
                                    MoveMatrixUnitMarker(j) = k
                                End If
                            End While

                        Else

                            '' SIMILAR MOVEMENTS
                            seedrnd = New Random(CurrentInNumberlist + game.Data.Round * 4002)
                            samplechance = seedrnd.Next(0, 100000) / 100000
                            samplechance = Math.Sqrt(Math.Sqrt(samplechance))
                            If Rnd() > 0.5 Then samplechance = 1


                            ' This sets the chance of copying the slot's own earlier entry. With 9
                            ' slots it is 1/10 = 0.1. Half the time it becomes (0.1+1)/2 = 0.55,
                            ' and otherwise, half of the remaining time, a uniform random value.
                            currentpercent = 1 / (1 + MoveMatrixCounter)
                            If Rnd() < 0.5 Then
                                currentpercent = (currentpercent + 1) / 2
                            ElseIf Rnd() < 0.5 Then
                                currentpercent = Rnd()
                            End If
                            ' The scan runs from the last sorted entry down. prozent places each
                            ' score between the scores at index 0 (0) and at index Counter (1),
                            ' and the first entry at or below samplechance is chosen. When all
                            ' stored scores are equal, sum is 0 and prozent is not a number. In
                            ' that case nothing is chosen, and the slot adds no entry.
                            For k = HistoryScoreList.Counter To 0 Step -1
                                sum = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
                                prozent = (HistoryScoreList.Weight(k) - HistoryScoreList.Weight(0)) / sum


                                If prozent <= samplechance Then

                                    samplenr = HistoryScoreList.Id(k)
                                    MovementTries = MovementTries + 1
                                    ' The copy comes in one of three forms. The slot can take its
                                    ' own entry from the sampled round, or borrow another slot's
                                    ' marker from that round (70% of the rest), or fall back to a
                                    ' random marker.
                                    If Rnd() < currentpercent Then
                                        m1 = HistoryMove(samplenr).FindNr(-1, j, -1, -1, -1, -1)
                                        AddLog("COPY SELF EXISTING")
                                    ElseIf Rnd() < 0.7 Then
                                        m1 = Int((HistoryMove(samplenr).Counter + 1) * Rnd())
                                        If game.Data.UnitObj(MoveMatrixUnit(HistoryMove(samplenr).Data1(m1))).TempCategory = game.Data.UnitObj(CurrentMoveUnr).TempCategory Then
                                            If Rnd() < 0.5 And game.Data.UnitObj(CurrentMoveUnr).TempCategory = 1 Then


                                                For slot = 1 To MoveMatrixCounter
                                                    If game.Data.UnitObj(MoveMatrixUnit(slot)).TempCategory = 1 AndAlso
                                                            game.Data.UnitObj(MoveMatrixUnit(j)).Historical = game.Data.UnitObj(MoveMatrixUnit(slot)).Historical And game.Data.UnitObj(MoveMatrixUnit(slot)).Historical > -1 Then
                                                        CurrentCheckMarker = GetRandomSameTarget(HistoryMove(samplenr), HistoryMove(samplenr).Data2(m1), slot, MoveMatrixUnit(slot))
                                                        If CurrentCheckMarker > -1 AndAlso (MoveMatrix(slot, CurrentMarkerList.Data1(CurrentCheckMarker), CurrentMarkerList.Data2(CurrentCheckMarker)) < 9999 Or (game.Data.UnitObj(MoveMatrixUnit(slot)).X = CurrentMarkerList.Data1(CurrentCheckMarker) And game.Data.UnitObj(MoveMatrixUnit(slot)).Y = CurrentMarkerList.Data2(CurrentCheckMarker))) Then
                                                            x = CurrentMarkerList.Data1(CurrentCheckMarker)
                                                            y = CurrentMarkerList.Data2(CurrentCheckMarker)
                                                            s.Add(MovementTries, 1, slot, CurrentCheckMarker, x, y, 0, False, False)
                                                            MoveMatrixUnitMarker(slot) = CurrentCheckMarker
                                                            AddLog("WHOLE HIS UNIT TAKE MARKER FROM OTHER")
                                                        End If
                                                    End If
                                                Next

                                            Else

                                                slot = j
                                                CurrentCheckMarker = GetRandomSameTarget(HistoryMove(samplenr), HistoryMove(samplenr).Data2(m1), slot, MoveMatrixUnit(slot))
                                                If CurrentCheckMarker > -1 Then
                                                    If MoveMatrix(slot, CurrentMarkerList.Data1(CurrentCheckMarker), CurrentMarkerList.Data2(CurrentCheckMarker)) < 9999 Or (game.Data.UnitObj(MoveMatrixUnit(slot)).X = CurrentMarkerList.Data1(CurrentCheckMarker) And game.Data.UnitObj(MoveMatrixUnit(slot)).Y = CurrentMarkerList.Data2(CurrentCheckMarker)) Then
                                                        x = CurrentMarkerList.Data1(CurrentCheckMarker)
                                                        y = CurrentMarkerList.Data2(CurrentCheckMarker)
                                                        s.Add(MovementTries, 1, slot, CurrentCheckMarker, x, y, 0, False, False)
                                                        MoveMatrixUnitMarker(slot) = CurrentCheckMarker
                                                        AddLog("SINGLE UNIT COPY MARKER")
                                                        Exit For
                                                    Else
                                                        m1 = HistoryMove(samplenr).FindNr(-1, j, -1, -1, -1, -1)
                                                    End If

                                                End If
                                            End If
                                        Else
                                            ' Categories differ, so the borrowed marker index may
                                            ' belong to another list. The slot's own entry from
                                            ' that round is used instead.
                                            m1 = HistoryMove(samplenr).FindNr(-1, j, -1, -1, -1, -1)
                                        End If

                                    Else
                                        k = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                        x = CurrentMarkerList.Data1(k)
                                        y = CurrentMarkerList.Data2(k)
                                        MovementTries = MovementTries + 1
                                        s.Add(MovementTries, 1, j, k, x, y, 0, False, False)
                                        z = False
                                        MoveMatrixUnitMarker(j) = k
                                        m1 = -1

                                    End If
                                    ' m1 is an index into the sampled round's list. A negative
                                    ' value adds nothing.
                                    If m1 > -1 Then
                                        s.Add(MovementTries, 1, j, HistoryMove(samplenr).Data2(m1), HistoryMove(samplenr).Data3(m1), HistoryMove(samplenr).Data4(m1), HistoryMove(samplenr).Data5(m1), False, False)
                                        MoveMatrixUnitMarker(j) = HistoryMove(samplenr).Data2(m1)
                                    End If

                                    Exit For
                                End If

                            Next
                        End If
                    End If
                End If
            Next

            For j = 1 To MoveMatrixCounter

                CurrentMoveUnr = MoveMatrixUnit(j)

                ' In about 10% of cases, a slot adopts another same-category slot's marker. This
                ' and the stance pass below change only MoveMatrixUnitMarker. The entry list s
                ' stays as built.
                If CurrentMoveUnr > -1 And Rnd() > 0.9 Then
                    CurrentCheckMarker = GetSameTargetAsOtherUnit(j, CurrentMoveUnr)
                    If CurrentCheckMarker > -1 Then
                        MoveMatrixUnitMarker(j) = CurrentCheckMarker

                    End If
                End If


                If CurrentMoveUnr > -1 Then

                    ' The list is cleared here, so a unit with a category outside 1 to 5 is
                    ' skipped.
                    CurrentMarkerList = Nothing
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 1 Then CurrentMarkerList = MarkerList
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 2 Then CurrentMarkerList = ArtMarkerList
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 5 Then CurrentMarkerList = ArtMarkerList
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 3 Then CurrentMarkerList = AirMarkerList
                    If game.Data.UnitObj(CurrentMoveUnr).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            CurrentMarkerList = EngineerMarkerList
                        Else
                            CurrentMarkerList = MarkerList
                        End If

                    End If


                    If IsNothing(CurrentMarkerList) = False Then
                        If Rnd() < 0.15 And game.Data.UnitObj(CurrentMoveUnr).TempCategory <> 3 And CorpsStance(OpGroup) = 1 Then
                            CurrentCheckMarker = GetSameCoordinateMarker(CurrentMoveUnr, CurrentMarkerList)
                            If CurrentCheckMarker > -1 Then

                                MoveMatrixUnitMarker(j) = CurrentCheckMarker

                            End If
                        End If
                    End If
                End If
            Next

            current = GetMoveScore(s, False, False)
            AddLog("CurrentScore = " & Str(current) & ", BestScore = " & Str(best))
            ' A round whose score equals the best is not stored. The first round is stored unless
            ' it scores exactly -9999.
            If current <> best Then
                HistoryMove(HistoryMoveCounter) = s
                HistoryScoreList.Add(HistoryMoveCounter, current, 0, 0, 0, 0, 0, False, False)
                HistoryScoreList.Sort()
                HistoryMoveCounter += 1

                ' Once the list exceeds STRATEGY_MINIMUMEPATURN, the code drops the entry whose id
                ' sits at a random index in the first half of the sorted list. The matching
                ' HistoryMove slot stays in place.
                If HistoryScoreList.Counter > STRATEGY_MINIMUMEPATURN Then
                    HistoryScoreList.Remove(HistoryScoreList.Id(Rnd() * HistoryScoreList.Counter * 0.5))
                End If
                If current > best Then
                    For j = 1 To MoveMatrixCounter
                        TempMoveMatrixUnitMarker(j) = MoveMatrixUnitMarker(j)
                    Next
                    BestMove = s
                    best = current
                End If
            End If
        End While

        ' If no round beat -9999, BestMove stays Nothing and the markers from the last round
        ' remain.
        If Not IsNothing(BestMove) Then
            For j = 1 To MoveMatrixCounter

                MoveMatrixUnitMarker(j) = TempMoveMatrixUnitMarker(j)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the first marker in the unit's category list that lies on the unit's own hex, or
    ''' TempMarker when none does. Engineers use EngineerMarkerList with no fallback, so an empty
    ''' engineer list returns TempMarker.
    ''' </summary>
    Public Function GetMarkerForSelfTarget(ByVal TempMove As SimpleList, ByVal TempMarker As Integer, ByVal UnitSlot As Integer, ByVal Unr As Integer) As Integer
        Dim s As SimpleList
        Dim i As Integer
        Dim cc As Integer

        If game.Data.UnitObj(Unr).TempCategory = 1 Then s = MarkerList
        If game.Data.UnitObj(Unr).TempCategory = 2 Then s = ArtMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 5 Then s = ArtMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 3 Then s = AirMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 4 Then s = EngineerMarkerList
        If IsNothing(s) Then Return TempMarker

        cc = -1
        For i = 0 To s.Counter
            If s.Data1(i) = game.Data.UnitObj(Unr).X And s.Data2(i) = game.Data.UnitObj(Unr).Y Then
                Return i
            End If
        Next
        Return TempMarker
    End Function
    ''' <summary>
    ''' Gathers every marker in the unit's category list that lies exactly on (X, y). Each gets a
    ''' random weight from 0 to 1000, the list is sorted by those weights, and the first Id is
    ''' returned, so one of several markers on the same hex is chosen at random. Reachability is not
    ''' checked. The result is -1 when no marker matches.
    ''' </summary>
    Public Function GetMarkerForCoordinate(ByVal Unr As Integer, ByVal X As Integer, ByVal y As Integer) As Integer
        Dim j As Integer
        Dim i As Integer
        Dim list As SimpleList
        Dim s As SimpleList

        If game.Data.UnitObj(Unr).TempCategory = 1 Then s = MarkerList
        If game.Data.UnitObj(Unr).TempCategory = 2 Then s = ArtMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 5 Then s = ArtMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 3 Then s = AirMarkerList
        If game.Data.UnitObj(Unr).TempCategory = 4 Then s = EngineerMarkerList
        If IsNothing(s) Then Return -1

        j = -1
        list = New SimpleList
        For i = 0 To s.Counter
            If s.Data1(i) = X And s.Data2(i) = y Then
                list.Add(i, Rnd() * 1000, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        list.Sort()
        If list.Counter > -1 Then Return list.Id(0)

        Return -1
    End Function
    ''' <summary>
    ''' Among markers whose Data3/Data4 equal (X, y), it keeps those whose move cost for the slot is
    ''' below 0.66 of the unit's lowest AP. For example, with 30 AP the limit is 19.8, so costs up
    ''' to 19 qualify. Each cost V is scaled by a random factor in [0.8, 1), so a cost of 20 lands
    ''' between 16 and 20. Nearly equal costs can therefore swap order, and the first entry after
    ''' sorting is returned.
    ''' </summary>
    Public Function GetClosestMarkerForCoordinateTarget(ByVal movematrixnr As Integer, ByVal X As Integer, ByVal y As Integer) As Integer
        Dim j As Integer
        Dim i As Integer
        Dim list As SimpleList
        Dim Value As Integer
        Dim s As SimpleList
        Dim cc As Integer
        cc = MoveMatrixUnit(movematrixnr)
        If game.Data.UnitObj(cc).TempCategory = 1 Then s = MarkerList
        If game.Data.UnitObj(cc).TempCategory = 2 Then s = ArtMarkerList
        If game.Data.UnitObj(cc).TempCategory = 5 Then s = ArtMarkerList
        If game.Data.UnitObj(cc).TempCategory = 3 Then s = AirMarkerList
        If game.Data.UnitObj(cc).TempCategory = 4 Then s = EngineerMarkerList
        ' Engineers read only EngineerMarkerList here, so an empty engineer list returns -1.
        If IsNothing(s) Then Return -1

        j = -1
        list = New SimpleList
        For i = 0 To s.Counter
            If s.Data3(i) = X And s.Data4(i) = y And MoveMatrix(movematrixnr, s.Data1(i), s.Data2(i)) < game.HandyFunctionsObj.GetLowestAp(cc, False) * 0.66 Then
                Value = MoveMatrix(movematrixnr, s.Data1(i), s.Data2(i))
                Value = Value * 0.8 + Value * Rnd() * 0.2
                list.Add(i, Value, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        list.Sort()
        If list.Counter > -1 Then Return list.Id(0)

        Return -1
    End Function

End Class
