' Runs one side's automated turn and the setup routines it relies on. ExecuteAI works in a fixed
' order: it plays unit hand cards, prepares temporary categories and fighter coverage, moves and
' attacks with each corps in weighted order, then runs strategic transfers, restores temporary
' groups, rebuilds the supply matrix and finally clears game.AIRunning. Scripted events return
' their answers through game.EditObj.AreaX/AreaY, so every caller resets those to -1 before firing
' an event and reads them straight afterwards. Move predictions leave costs and came-from links in
' game.EditObj.TempValue(0) and TempCameFrom(0), which the road and location code then reads.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class NewAIClass

    'on end turn the  code will call the procedure executeAI

    Public ptemp(160, 150), ptemp2(160, 150), ptemp3(160, 150) As Integer
    ''' <summary>
    ''' Scratch arrays with 9000 slots (0..8999). The 160x150 matrices in this group are sized at
    ''' declaration, while the (1,1) matrices further down start as 2x2.
    ''' </summary>
    Public atemp(8999), atemp2(8999) As Integer
    Public ptempb(8999) As Boolean
    Public stemp(8999) As Integer
    ''' <summary>
    ''' Boolean per-hex matrix sized to the same 160x150 bounds as the Integer scratch matrices
    ''' above.
    ''' </summary>
    Public pmatrix As New MapMatrix2Boolean(160, 150)
    Public TscoreMatrix(160, 150) As Integer
    Public TscoreCounterMatrix(160, 150) As Integer

    Public AreaClosestEnemy(0) As Integer

    Public SupplyMatrix(1, 1) As Integer
    Public SupplyCounterMatrix(1, 1) As Integer
    Public SupplyTempOwnerMatrix(1, 1) As Integer
    Public SupplyMatrixReal(1, 1) As Integer
    Public SupplyMatrixPrognosis(1, 1) As Integer
    Public SupplyMatrixPrognosisEasyRoads(1, 1) As Integer

    Public DistanceFromSuppliedHex(1, 1) As Integer
    Public BottleNeckMatrix(1, 1) As Integer

    Public SupplyMatrixRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixPrognosisCameFrom(1, 1) As Coordinate

    Public SupplyMatrixOpHQReal(1, 1) As Integer
    Public SupplyMatrixOpHQPrognosis(1, 1) As Integer
    Public SupplyMatrixOpHQRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixOpHQPrognosisCameFrom(1, 1) As Coordinate

    Public DistFromFrontline(1, 1) As Integer
    Public FullAdvanceMatrix(160, 150) As Integer

    Public SupplyMatrixEnemyReal(1, 1) As Integer
    Public SupplyMatrixEnemyPrognosis(1, 1) As Integer

    Public SupplyMatrixEnemyRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixEnemyPrognosisCameFrom(1, 1) As Coordinate

    Public SupplyMatrixDistance(1, 1) As Integer
    Public AdvanceAxisMatrix(160, 150) As Integer
    Public HexOccupyMatrix(1, 1) As Integer
    Public FighterMatrix(1, 1) As Integer
    ''' <summary>
    ''' MoveMatrix, MoveMatrixCameFrom, MoveMatrixUnit and MoveMatrixCloseRoad all share a first
    ''' index of 0..90, so one slot number addresses the same entry in each.
    ''' </summary>
    Public MoveMatrix(90, 160, 150) As Integer
    Public MoveMatrixCameFrom(90, 160, 150) As sCoordinate
    Public MoveMatrixUnit(90) As Integer
    Public MoveMatrixCloseRoad(90) As Coordinate
    Public AreaSupplyBorderCount(0) As Integer
    Public AreaSupplyBorder(0, 0) As Integer
    Public AreaSupplyBorderEither(0, 0) As Integer
    Public AreasupplyborderSea(0, 0) As Integer
    Public RandomAreaNeighbourCount(0) As Integer
    Public RandomAreaNeighbour(0, 0) As Integer

    ''' <summary>
    ''' EnemyMatrix, its two CameFrom arrays, EnemyMatrix2 and EnemyMatrixUnit use the same 0..90
    ''' slot range as the Move arrays above.
    ''' </summary>
    Public EnemyMatrix(90, 160, 150) As Integer
    Public EnemyMatrixCameFrom(90, 160, 150) As sCoordinate
    Public EnemyMatrixUnit(90) As Integer

    Public EnemyMatrix2CameFrom(90, 160, 150) As sCoordinate
    Public EnemyMatrix2(90, 160, 150) As Integer

    Public FriendlyPowerDispersed(1, 1) As Integer
    Public EnemyPowerDispersed(1, 1) As Integer

    Public MoveMatrixUnitMarker(90) As Integer
    Public TempMoveMatrixUnitMarker(90) As Integer

    ''' <summary>
    ''' One SimpleList per slot, with 9000 slots matching the atemp/stemp scratch bounds.
    ''' </summary>
    Public HistoryMove(8999) As SimpleList

    Public CombatMatrix(1, 1) As Single

    Public tArea(1, 1) As Integer
    Public DistToTArea(1, 1) As Integer
    Public DistFromTArea(1, 1) As Integer
    Public FrontlineArea(1, 1) As Integer
    Public EnemyFrontlineArea(1, 1) As Integer

    Public TempOwner(1, 1) As Integer
    Public TempCounterOwner(1, 1) As Integer

    ''' <summary>
    ''' LastRegime starts at -1, which no regime index can equal.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        LastRegime = -1
    End Sub

    ''' <summary>
    ''' For each of the current side's live units (PreDef = -1) that has a historical record, tries
    ''' to play every hand card the unit can afford. The target comes from the card's AI event when
    ''' there is one, otherwise from a random pick.
    ''' </summary>
    Public Sub PlayCards(ByVal eventgroup As Integer, ByVal alllog As Boolean)

        If alllog = True Then AddLog("PLAY HAND CARDS OF UNITS?")
        If alllog = True Then AddLog("")

        Dim u As Integer
        Dim i As Integer
        Dim hv As Integer
        Dim j As Integer
        Dim k As Integer

        Dim mylist As SimpleList

        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Historical > -1 And game.Data.UnitObj(u).Regime = game.Data.Turn Then
                hv = game.Data.UnitObj(u).Historical
                ' Walks the hand from the last index down to 0. If playing card i removes it from
                ' the hand, the lower entries still to be visited keep their positions.
                For i = game.Data.HistoricalUnitObj(hv).HandCardCounter To 0 Step -1
                    j = game.Data.HistoricalUnitObj(hv).HandCard(i)
                    ' k is the affordability flag: 1 means playable. It is cleared by any failed
                    ' cost check below.
                    k = 1
                    ' Every historical variable of the cost type must hold at least HisVarCostQty.
                    ' If the unit has no variable of that type, the check passes.
                    If game.Data.ActionCardObj(j).HisVarCostType > -1 Then
                        For h = 0 To game.Data.HistoricalUnitObj(hv).HisVarCount
                            If game.Data.HistoricalUnitObj(hv).HisVarType(h) = game.Data.ActionCardObj(j).HisVarCostType Then
                                If game.Data.HistoricalUnitObj(hv).HisVarValue(h) < game.Data.ActionCardObj(j).HisVarCostQty Then
                                    k = 0
                                End If
                            End If
                        Next h
                    End If
                    ' Political points equal to the cost are enough; only a cost strictly above
                    ' ResPts blocks the card.
                    If game.Data.ActionCardObj(j).PPCost > game.Data.RegimeObj(game.Data.Turn).ResPts Then k = 0
                    If k = 1 Then
                        ' The pre-execute event runs with the owning unit selected, before any
                        ' target is chosen.
                        If game.Data.ActionCardObj(j).PreExecuteEvent > -1 Then
                            If alllog = True Then AddLog("")
                            If alllog = True Then AddLog(game.Data.UnitObj(u).Name & " has card with pre-execute event: " & game.Data.ActionCardObj(j).Title)
                            game.EditObj.UnitSelected = u
                            game.ProcessingObj.PlayCardPreEvent(j)
                        Else
                            If alllog = True Then AddLog(game.Data.UnitObj(u).Name & " has card: " & game.Data.ActionCardObj(j).Title)
                        End If
                        ' Only AILabel values above 0 count as an advice event, so event 0 can
                        ' never be used here.
                        If game.Data.ActionCardObj(j).AILabel > 0 Then
                            If alllog = True Then AddLog("Calling event for advice on what to play: " & game.Data.EventObj(game.Data.ActionCardObj(j).AILabel).Name & ". event either sets areax=unit# to play on or areax,areay=hex to play on.")
                            ' Both coordinates are reset so that an event which sets nothing is
                            ' read as "hold the card".
                            game.EditObj.AreaX = -1
                            game.EditObj.AreaY = -1
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(j).AILabel, game.Data.ActionCardObj(j).TempVar0, game.Data.ActionCardObj(j).TempVar1, u, 0, 0, 0, 0, 0, False)
                            ' A hex answer needs both AreaX and AreaY set and a card that targets
                            ' an area slot/value. If only AreaX is set, it is read as a unit
                            ' number instead.
                            If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 And game.Data.ActionCardObj(j).AreaSlot > -1 And game.Data.ActionCardObj(j).AreaValue > -1 Then
                                If alllog = True Then AddLog("PLAYED!!! target hex selected = " & game.EditObj.AreaX.ToString & "," & game.EditObj.AreaY.ToString)
                                game.ProcessingObj.PlayCardByUnit(u, j)
                            ElseIf game.EditObj.AreaX > -1 And game.Data.ActionCardObj(j).UnitSelect = True Then
                                ' AreaX holds the target unit index here. It is copied to
                                ' UnitSelected and both coordinates are cleared before the card is
                                ' played.
                                game.EditObj.UnitSelected = game.EditObj.AreaX
                                If alllog = True Then AddLog("PLAYED!!! unit target selected = " & game.Data.UnitObj(game.EditObj.UnitSelected).Name)
                                game.EditObj.AreaX = -1
                                game.EditObj.AreaY = -1
                                game.ProcessingObj.PlayCardByUnit(u, j)
                            Else
                                If alllog = True Then AddLog("event has returned AreaX=-1 indicating we should hold playing the card.")
                            End If
                        Else
                            If alllog = True Then AddLog("card has no AIlabel set for instructions event.")
                            ' Without advice, unit-targeting cards go to a weighted-random
                            ' selectable unit. Hex-targeting cards go to a random hex carrying the
                            ' card's area code.
                            If game.Data.ActionCardObj(j).UnitSelect = True Then
                                ' Each selectable unit gets the weight Rnd × divisional power. A
                                ' unit of power 400 draws from 0..400 and one of power 100 from
                                ' 0..100, so stronger units win more often but not always.
                                mylist = New SimpleList
                                For k = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(k).TempUnitSelectable = True Then
                                        mylist.Add(k, CInt(Rnd() * GetDivisionalPower(k, -1)), 0, 0, 0, 0, 0, True, False)
                                    End If
                                Next k
                                ' If no unit is flagged TempUnitSelectable the list stays empty
                                ' and the card is kept.
                                If mylist.Counter > -1 Then
                                    mylist.Sort()
                                    ' After Sort the last entry has the highest weight.
                                    game.EditObj.UnitSelected = mylist.Id(mylist.Counter)
                                    If alllog = True Then AddLog("PLAYED!!! unit target selected = " & game.Data.UnitObj(game.EditObj.UnitSelected).Name)
                                    game.ProcessingObj.PlayCardByUnit(u, j)
                                End If
                            ElseIf game.Data.ActionCardObj(j).AreaSlot > -1 And game.Data.ActionCardObj(j).AreaValue > -1 Then
                                mylist = New SimpleList
                                For h = 0 To game.Data.MapObj(0).MapWidth
                                    For v = 0 To game.Data.MapObj(0).MapHeight
                                        If game.Data.MapObj(0).HexObj(h, v).AreaCode(game.Data.ActionCardObj(j).AreaSlot) = game.Data.ActionCardObj(j).AreaValue Then
                                            ' The Id packs the hex as h*1000+v (hex 12,7 gives
                                            ' 12007), while Data1/Data2 carry the coordinates
                                            ' actually used. Every weight is random in 0..5000, so
                                            ' taking index 0 after sorting picks a random matching
                                            ' hex.
                                            mylist.Add(h * 1000 + v, CInt(Rnd() * 5000), h, v, 0, 0, 0, True, False)
                                        End If
                                    Next v
                                Next h
                                If mylist.Counter > -1 Then
                                    mylist.Sort()
                                    game.EditObj.AreaX = mylist.Data1(0)
                                    game.EditObj.AreaY = mylist.Data2(0)
                                    If alllog = True Then AddLog("PLAYED!!!  target hex selected = " & game.EditObj.AreaX.ToString & "," & game.EditObj.AreaY.ToString)
                                    game.ProcessingObj.PlayCardByUnit(u, j)
                                End If
                            Else
                                ' Cards that neither select a unit nor target an area are played
                                ' directly.
                                If alllog = True Then AddLog("PLAYED!!! card played without any settings <not good>")
                                game.ProcessingObj.PlayCardByUnit(u, j)
                            End If
                        End If
                    End If
                Next i
            End If
        Next u

    End Sub

    ''' <summary>
    ''' Entry point for the AI turn. The order of phases matters because later phases use the
    ''' categories, fighter coverage and group HQ cache built earlier.
    ''' </summary>
    Public Sub ExecuteAI()

        Dim i As Integer
        Dim u As Integer
        Dim k As Integer
        Dim og As Integer

        Dim a As Integer
        Dim w As Integer

        Dim ar As Integer
        Dim mylist As SimpleList

        ' AIBottleneck is cleared for the side's units even when there are no groups and the
        ' method returns early below.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                game.Data.UnitObj(i).AIBottleneck = 0
            End If
        Next i

        ' With no AI groups there is nothing to execute, but AIRunning must still be cleared.
        If GroupCounter < 0 Then
            game.AIRunning = False
            Exit Sub
        End If

        game.EditObj.TempAIString = "Setting up Execution"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100

        ' LogCounter is reset before each phase so that each WriteLog file holds only that phase's
        ' lines.
        LogCounter = -1
        PlayCards(0, FullLog)
        If FullLog = True Then WriteLog("20_PlayCards")

        LogCounter = -1
        MakeTempCategories(FullLog)
        If FullLog = True Then WriteLog("21_MakeTempCategories")

        LogCounter = -1
        MakeFighterCoverage(FullLog)
        If FullLog = True Then WriteLog("22_MakeFighterCoverage")

        LogCounter = -1

        ' Caches each group's HQ before any corps moves.
        ReDim Preserve TempGroupHQ(GroupCounter)
        For i = 0 To GroupCounter
            TempGroupHQ(i) = GetGroupHQ(i)
        Next i

        ' Scores every group to decide the order in which corps act.
        mylist = New SimpleList
        ReDim Preserve CorpsLoc(GroupCounter)
        For i = 0 To GroupCounter
            a = 0
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).AIGroup = i Then
                    ' Ground power counts once and air-only power is multiplied by
                    ' STRATEGY_MOVEDIVIDER. The bonuses below are added once per unit.
                    a = a + game.HandyFunctionsObj.GetPowerPtsAbsolute(u, True, True)
                    a = a + game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(u) * STRATEGY_MOVEDIVIDER
                    ' Each unit whose AIDefend differs from its group's CorpsLoc adds 26000. A
                    ' group of three 1000-power units with one such unit scores 29000 and acts
                    ' before an in-place group worth 20000.
                    If CorpsLoc(i) <> game.Data.UnitObj(u).AIDefend Then
                        a = a + 26000
                    ElseIf game.Data.UnitObj(u).AIAttackStyle = 3 AndAlso (game.Data.UnitObj(u).AIAttack = game.Data.UnitObj(u).AIFollowup Or game.Data.UnitObj(u).AIFollowup = -1) Then
                        a = a + 9000
                    End If
                End If
            Next u
            mylist.Add(i, a, 0, 0, 0, 0, 0, True, False)
        Next i

        ' Descending order: the highest-scoring groups act first.
        mylist.ReverseSort()

        For k = 0 To mylist.Counter
            i = mylist.Id(k)
            a = 0
            ' A corps is processed only if at least one of its live, on-map units still has AP
            ' left. The scan stops at the first such unit.
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).AIGroup = i And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                    If game.HandyFunctionsObj.GetLowestAp(u, False) > 0 Then
                        a = a + 1
                        Exit For
                    End If
                End If
            Next u

            If a > 0 Then
                ' OpGroup is the state MoveAndAttackCorps works from, so it must be set before
                ' that call.
                OpGroup = i
                AddLog("")
                AddLog("Move And Attack for Corps = " & GroupName(OpGroup))
                ar = GetGroupHQ(OpGroup)

                ' When any of RuleVar 891..893 is set, only corps whose HQ, or that HQ's own
                ' parent HQ, has a historical ID equal to one of those values are processed.
                If game.Data.RuleVar(891) > 0 Or game.Data.RuleVar(892) > 0 Or game.Data.RuleVar(893) > 0 Then
                    If ar > -1 Then
                        w = 0
                        og = game.Data.UnitObj(ar).HQ
                        If game.Data.UnitObj(ar).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(ar).Historical).ID = game.Data.RuleVar(891) Then w = 1
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(ar).Historical).ID = game.Data.RuleVar(892) Then w = 1
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(ar).Historical).ID = game.Data.RuleVar(893) Then w = 1
                        End If
                        If og > -1 Then
                            If game.Data.UnitObj(og).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(og).Historical).ID = game.Data.RuleVar(891) Then w = 1
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(og).Historical).ID = game.Data.RuleVar(892) Then w = 1
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(og).Historical).ID = game.Data.RuleVar(893) Then w = 1
                            End If
                        End If
                        ' Clearing ar marks the corps as disabled, so it is logged and skipped
                        ' below.
                        If w = 0 Then ar = -1
                    End If
                End If

                ' RuleVar(894) also excludes HQs whose historical Type is above 7.
                If ar > -1 And game.Data.RuleVar(894) > 0 Then
                    If game.Data.UnitObj(ar).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(ar).Historical).Type > 7 Then ar = -1
                    End If
                End If
                If ar > -1 Then
                    AddLog("Fallback = " & GetAreaName(game.Data.UnitObj(ar).AIFallback, True))
                    AddLog("Defend = " & GetAreaName(game.Data.UnitObj(ar).AIDefend, True))
                    AddLog("Attack = " & GetAreaName(game.Data.UnitObj(ar).AIAttack, True))
                    AddLog("Followup = " & GetAreaName(game.Data.UnitObj(ar).AIFollowup, True))
                    AddLog("AttackStyle = " & Str(game.Data.UnitObj(ar).AIAttackStyle))
                    AddLog("--*||*--")
                    MoveAndAttackCorps()
                Else
                    AddLog("EMPTY CORPS / disabled processing this corps")
                End If
            End If

        Next k

        LogCounter = -1
        ' Strategic transfers run only for a regime whose UberRegime is -1.
        If game.Data.RegimeObj(game.Data.Turn).UberRegime = -1 Then ExecuteStrategicTransfers(FullLog)
        If FullLog = True Then WriteLog("51_ExecuteStrategicTransfers")

        LogCounter = -1
        SetBackTempGroups(FullLog)
        If FullLog = True Then WriteLog("52_SetBackTempGroups")

        LogCounter = -1
        ' The supply matrix is rebuilt after all moves, so it reflects the final positions.
        MakeSupplyMatrix(False, False)

        game.AIRunning = False

    End Sub

    ''' <summary>
    ''' Sets SOInterceptRdnStop for the current side's air units, based on one random roll weighted
    ''' by the friendly-to-enemy air power ratio.
    ''' </summary>
    Public Sub InitSetAirIntercept(ByVal alllog As Boolean)

        ' RuleVar(842) both enables the routine and scales friendly air power; 0 disables it.
        If game.Data.RuleVar(842) = 0 Then Exit Sub

        Dim pwr As Integer
        Dim u As Integer
        Dim pwrenemy As Integer
        Dim pwrfriend As Integer
        Dim intercept As Boolean

        Dim perc As Integer

        pwrenemy = 0
        pwrfriend = 0

        ' Air power of every live unit is summed: allied-or-self regimes count as friendly and
        ' every other regime as enemy.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 Then
                pwr = game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(u)
                If pwr > 0 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(u).Regime, False) = True Then
                        pwrfriend = pwrfriend + pwr
                    Else
                        pwrenemy = pwrenemy + pwr
                    End If
                End If
            End If
        Next u

        ' Example: 300 friendly × 1.5 = 450 against 900 enemy gives perc = 50.
        pwrfriend = CInt(pwrfriend * game.Data.RuleVar(842))

        ' With both sums at 0 this branch gives 100, so the division below never sees a zero
        ' enemy.
        If pwrfriend >= pwrenemy Then
            perc = 100
        Else
            perc = CInt((100 * pwrfriend) / pwrenemy)
        End If

        ' Rnd()*100 is always below 100, so perc = 100 always intercepts. With perc = 50,
        ' intercept is chosen about half the time.
        If perc > Rnd() * 100 Then
            intercept = True
        Else
            intercept = False
        End If

        If alllog = True Then AddLog("friendly airpower = " & pwrfriend.ToString & ", enemy airpower = " & pwrenemy.ToString & " intercept = " & intercept.ToString)

        ' The intercept decision is shared by the whole side. Only the choice between 75 and
        ' STRATEGY_MINIMUMEPATURN is rolled per unit.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 Then
                pwr = game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(u)
                If pwr > 0 Then
                    If game.Data.Turn = game.Data.UnitObj(u).Regime Then
                        If intercept = True Then
                            If Rnd() > 0.5 Then
                                game.Data.UnitObj(u).SOInterceptRdnStop = 75
                            Else
                                game.Data.UnitObj(u).SOInterceptRdnStop = STRATEGY_MINIMUMEPATURN
                            End If
                        Else
                            ' The log reads this value as the readiness at or below which
                            ' interception stops, so 100 is the setting used when the roll fails.
                            game.Data.UnitObj(u).SOInterceptRdnStop = 100
                        End If
                        If alllog = True Then AddLog(game.Data.UnitObj(u).Name & " => intercept stop at rdn <= " & game.Data.UnitObj(u).SOInterceptRdnStop.ToString)
                    End If
                End If
            End If
        Next u

    End Sub

    ''' <summary>
    ''' Sums AreaStartEnemy over areas bordering the given area, counting only positive entries.
    ''' </summary>
    Public Function GetEnemyOnArea(ByVal area As Integer) As Integer

        Dim enemy As Integer
        Dim i As Integer

        For i = 0 To AreaCount
            ' AreaBorder values from 1 to 98 count as a border; 0 and values of 99 or more are
            ' skipped.
            If AreaBorder(i, area) > 0 And AreaBorder(i, area) < 99 Then
                If AreaStartEnemy(i) > 0 Then
                    enemy = enemy + AreaStartEnemy(i)
                End If
            End If
        Next i

        Return enemy

    End Function

    ''' <summary>
    ''' Ratio of friendly corps strength near an area to the area's own strength. Returns 999 when
    ''' friendly strength faces no enemy, and the Single default 0 when there is no friendly
    ''' strength.
    ''' </summary>
    Public Function GetRatioOnArea(ByVal area As Integer) As Single

        Dim friendly As Integer
        Dim enemy As Integer
        Dim i As Integer
        Dim og As Integer
        Dim l As Integer

        If game.Data.UnitObj(og).AIDefend > AreaCount Then Return 1

        ' Each corps HQ is checked once per call through GetGroupHQ rather than through the
        ' TempGroupHQ cache.
        For i = 0 To GroupCounter
            og = GetGroupHQ(i)
            If og > -1 Then
                ' l makes sure a corps adds its strength only once: the Defend area is tried
                ' first, then Attack, then Fallback.
                l = 0
                If game.Data.UnitObj(og).AIDefend > -1 Then
                    If AreaNarrowBorder(game.Data.UnitObj(og).AIDefend, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(og).AIDefend, area) < 99 Then
                        friendly = friendly + CorpsStrength(i)
                        l = 1
                    End If
                End If
                If game.Data.UnitObj(og).AIAttack > -1 And l = 0 Then
                    If AreaNarrowBorder(game.Data.UnitObj(og).AIAttack, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(og).AIAttack, area) < 99 Then
                        friendly = friendly + CorpsStrength(i)
                        l = 1
                    End If
                End If
                If game.Data.UnitObj(og).AIFallback > -1 And l = 0 Then
                    If AreaNarrowBorder(game.Data.UnitObj(og).AIFallback, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(og).AIFallback, area) < 99 Then
                        friendly = friendly + CorpsStrength(i)
                        l = 1
                    End If
                End If
            End If
        Next i


        ' Example: friendly 600 against AreaStrength 400 returns 1.5.
        enemy = AreaStrength(area)

        ' When friendly is 0 no Return runs and the function yields 0.
        If friendly > 0 Then
            If enemy = 0 Then
                Return 999
            Else
                AddLog("Area = " & GetAreaName(area, True) & ", Ratio = " & Str(CSng(friendly / enemy)))
                Return CSng(friendly / enemy)
            End If
        End If

    End Function

    ''' <summary>
    ''' True when the unit's group is of type 5 under RuleVar(888) = 1, or when its historical
    ''' record is flagged NoSplit. Missing units and units without a historical record give False.
    ''' </summary>
    Public Function HasThisHQNoSplit(ByVal unr As Integer) As Boolean
        If unr = -1 Then Return False
        If game.Data.UnitObj(unr).Historical = -1 Then Return False

        ' AndAlso keeps GroupType from being indexed with -1 for units with no group.
        If game.Data.UnitObj(unr).AIGroup > -1 AndAlso GroupType(game.Data.UnitObj(unr).AIGroup) = 5 And game.Data.RuleVar(888) = 1 Then Return True

        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).NoSplit = True Then Return True

        Return False

    End Function

    ''' <summary>
    ''' For each location held by the current side, runs a move prediction from its narrow area's
    ''' centre. If reaching the location costs more than RuleVar(51), it lays road type RuleVar(32)
    ''' along the predicted path.
    ''' </summary>
    Public Sub InitFreeRoads()
        Dim a As Integer
        Dim cx, cy As Integer

        ' RuleVar(32) = -1 disables the feature; otherwise it is the road type written.
        If game.Data.RuleVar(32) = -1 Then Exit Sub

        For a = 0 To game.Data.LocCounter
            cx = game.Data.LocObj(a).X
            cy = game.Data.LocObj(a).Y
            Dim rg = game.Data.MapObj(0).HexObj(cx, cy).Regime
            If rg = game.Data.Turn Then
                Dim x = CInt(game.Data.RuleVar(99))
                Dim upgraderoad As Boolean = False
                ' Locations outside any narrow area are skipped, since there is no centre to route
                ' from.
                Dim area = AreaMatrixNarrow(cx, cy)
                If area > -1 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, x, 99, CInt(game.Data.RuleVar(3)), AreaCenter(area).x, AreaCenter(area).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                    ' Only costs above RuleVar(51) and below 999 trigger road building.
                    If game.EditObj.TempValue(0).Value(cx, cy) > game.Data.RuleVar(51) AndAlso game.EditObj.TempValue(0).Value(cx, cy) < 999 Then
                        upgraderoad = True
                        ' Follows the came-from links from the location back toward the area
                        ' centre, one hex per pass. The walk stops when a hex has no on-map
                        ' predecessor.
                        While upgraderoad = True
                            upgraderoad = False
                            Dim pos As Coordinate = game.EditObj.TempCameFrom(0).Value(cx, cy)
                            If pos.onmap Then
                                ' HexFacing is reduced by 1 to give a 0..5 road side index.
                                Dim z = game.HandyFunctionsObj.HexFacing(cx, cy, 0, pos.x, pos.y, 0) - 1
                                game.Data.MapObj(0).HexObj(cx, cy).RoadType(z) = CInt(game.Data.RuleVar(32))

                                ' The neighbour's matching side is the opposite one, three steps
                                ' round: side 4 gives 7, which wraps to 1.
                                z = z + 3
                                If z > 5 Then z = z - 6
                                game.Data.MapObj(0).HexObj(pos.x, pos.y).RoadType(z) = CInt(game.Data.RuleVar(32))
                                upgraderoad = True

                                ' cx/cy are overwritten by the walk; the next location reloads
                                ' them from LocObj.
                                cx = pos.x
                                cy = pos.y
                            End If
                        End While
                    End If
                End If
            End If
        Next a

    End Sub

    ''' <summary>
    ''' Repeatedly builds the best-weighted affordable location type at its chosen hex, one per
    ''' round. It stops after the first round in which no candidate qualifies.
    ''' </summary>
    Public Sub InitDecisions()

        Dim w As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim ok As Integer
        Dim loopwhile As Integer
        Dim lt As Integer
        Dim x As Integer
        Dim y As Integer
        Dim p As Integer

        Dim xy As Coordinate

        Dim mylist As SimpleList

        Dim round As Integer

        Do
            round = round + 1

            AddLog("INIT DECISION ROUND " & Str(round))

            ' loopwhile becomes 1 only if this round adds a candidate; a round with none ends the
            ' Do loop.
            loopwhile = 0
            mylist = New SimpleList
            For i = 0 To game.Data.LocTypeCounter
                If game.Data.LocTypeObj(i).AICanBuild = True Then
                    ok = 1
                    ' Requirements: enough political points, plus five slots (0..4) of regime
                    ' variable minimums and required research fields. Any failure clears ok.
                    If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.LocTypeObj(i).PPCost Then ok = 0
                    j = 0
                    Do
                        If game.Data.LocTypeObj(i).VarType(j) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.LocTypeObj(i).VarType(j)) < game.Data.LocTypeObj(i).VarQty(j) Then ok = 0
                        End If
                        If game.Data.LocTypeObj(i).Research(j) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.LocTypeObj(i).Research(j)) = False Then ok = 0
                        End If
                        j = j + 1
                    Loop Until j > 4
                    If ok = 1 Then
                        'find location
                        game.EditObj.AreaX = -1
                        game.EditObj.AreaY = -1
                        ' A location event reports its hex through AreaX/AreaY, which were just
                        ' reset to -1. Without an event the automatic finder is used.
                        If game.Data.LocTypeObj(i).AILocEvent > -1 Then
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.LocTypeObj(i).AILocEvent, i, 0, 0, 0, 0, 0, 0, 0, False)
                            xy.x = game.EditObj.AreaX
                            xy.y = game.EditObj.AreaY
                        Else
                            xy = AutoFindLocationForLocType(i)
                        End If
                        ' A hex is accepted only if it was found and TempValue(0) holds 1 there.
                        If xy.x > -1 Then
                            If game.EditObj.TempValue(0).Value(xy.x, xy.y) = 1 Then
                                p = game.Data.LocTypeObj(i).AIPriority
                                ' A bonus event adds whatever it leaves in AreaX to AIPriority.
                                If game.Data.LocTypeObj(i).AIEvent > -1 Then
                                    'get the bonus weight:
                                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.LocTypeObj(i).AIEvent, i, 0, 0, 0, 0, 0, 0, 0, False)
                                    p = p + game.EditObj.AreaX
                                End If
                                ' Only positive total priority becomes a candidate.
                                If p > 0 Then
                                    w = w + 1
                                    ' w is never reset, so ids stay unique across rounds. Data1 =
                                    ' 1 marks a build action, Data2 is the location type and
                                    ' Data3/Data4 are the hex.
                                    mylist.Add(w, p, 1, i, xy.x, xy.y, 0, True, False)
                                    loopwhile = 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next i

            ' After Sort the candidate with the highest priority is at index Counter.
            mylist.Sort()
            For i = 0 To mylist.Counter
                AddLog(Str(mylist.Id(i)) & ", weight=" & Str(mylist.Weight(i)) & " data= " & Str(mylist.Data1(i)) & "," & Str(mylist.Data2(i)) & "," & Str(mylist.Data3(i)) & ",")
            Next i
            If mylist.Counter > -1 Then
                ' Only action kind 1 (build) is acted on, and at most one location is built per
                ' round.
                k = mylist.Data1(mylist.Counter)
                lt = mylist.Data2(mylist.Counter)
                x = mylist.Data3(mylist.Counter)
                y = mylist.Data4(mylist.Counter)
                If k = 1 Then game.ProcessingObj.Build(-1, x, y, 0, lt, game.Data.Turn)
            End If
        Loop Until loopwhile = 0

    End Sub


End Class
