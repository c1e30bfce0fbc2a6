''' <summary>
''' Plans the current regime's AI front areas on the hex map and turns them into fronts for the
''' shared DC2AIClass object. AutoSetup builds a fresh layout from the positions of one HQ level,
''' and higherHQassignments and ReSetup rebalance units and reshape area tiles around objectives and
''' HQ spots. autoAddObjectviesToArea supplies objectives to areas that lack them, while JoinArea
''' and SplitArea edit single areas. PrepareExecuteDelegate reads sandState, may split areas into
''' sub-fronts stored in subFrontState, and writes fronts and matrices into the AI. The shared state
''' is sandState (an area list plus a tile matrix of area ids) together with unit fields such as
''' sandAIGroup, sandAISubfront and the sandAItarget pair, and Init has to bind game, data, map and
''' ai before any work because serialization restores only active and the two states.
''' </summary>
<System.Serializable()> Public Class SandAIClass_BACKUP : Implements System.Runtime.Serialization.ISerializable
    ''' <summary>
    ''' Both public constructors set this to True. When it is False, GetObjectData writes nothing
    ''' else and the deserializing constructor leaves both state fields as Nothing.
    ''' </summary>
    Public active As Boolean = False
    ''' <summary>
    ''' Working layout: a list of areas (units stored by historical ID and subpart, objectives,
    ''' level, stance, priority) plus sandAreaMatrix, which holds an area id per tile. AutoSetup
    ''' replaces it, SplitArea swaps it temporarily, and ReSetup and PrepareExecuteDelegate read and
    ''' reshape it.
    ''' </summary>
    Public sandState As SandStateClass
    ''' <summary>
    ''' Layout after sub-front splitting, written at the end of the planning block of
    ''' PrepareExecuteDelegate. When preparation runs on a large map it is a plain clone of
    ''' sandState instead.
    ''' </summary>
    Public subFrontState As SandStateClass
    Public ai As DC2AIClass
    Public data As DataClass
    Public map As MapClass

    ''' <summary>
    ''' Takes effect only when PrepareExecuteDelegate runs with setReadyForExecute: it then makes
    ''' the AI write matrix screenshots and a front log. Planning results do not depend on it.
    ''' </summary>
    Public debug As Boolean = False

    ''' <summary>
    ''' Bound by Init from the global TGame and not serialized, so a deserialized object holds
    ''' Nothing here until Init runs. higherHQassignments uses it without calling Init itself and
    ''' relies on its caller having done so.
    ''' </summary>
    Public game As GameClass

    ''' <summary>
    ''' Writes the active flag, and for active objects both states, under fixed keys that the
    ''' protected constructor reads back in the same order. game, data, map and ai are not written
    ''' and must be rebound through Init after loading.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("active", active)
        If active = True Then
            info.AddValue("sandState", sandState)
            ' A missing sub-front state is replaced by an empty SandStateClass so the key exists
            ' in every active stream. This also assigns the field on the live object, so the
            ' object being saved changes.
            If IsNothing(subFrontState) Then subFrontState = New SandStateClass
            info.AddValue("subFrontState", subFrontState)
        End If
    End Sub

    ''' <summary>
    ''' Deserialization entry point. The objects returned by GetValue replace the freshly created
    ''' instances, which serve only to supply the type argument.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        active = info.GetBoolean("active")
        If active = True Then
            sandState = New SandStateClass
            sandState = info.GetValue("sandState", sandState.GetType)

            ' A stream whose subFrontState entry cannot be read throws inside this block, and the
            ' exception is swallowed. subFrontState then stays as the empty instance created just
            ' before the read, so later code never sees Nothing here for an active object.
            Try
                subFrontState = New SandStateClass
                subFrontState = info.GetValue("subFrontState", subFrontState.GetType)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marks the object active and binds it to the running game through Init, which also creates
    ''' the shared DC2AIClass instance if TGame has none yet.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass)
        active = True
        Init()
    End Sub

    ''' <summary>
    ''' With placeholderOnly True the object is active but unbound: game, data, map and ai stay
    ''' Nothing until some later call runs Init.
    ''' </summary>
    Public Sub New(ByVal placeholderOnly As Boolean)
        active = True
        If placeholderOnly = False Then Init()
    End Sub

    ''' <summary>
    ''' Rebinds the object to the global TGame, its data and map 0, and makes sure TGame.DC2AIObj
    ''' exists so that this object and the game share one AI instance. Each call rereads the
    ''' globals, so repeated calls pick up a replaced game.
    ''' </summary>
    Public Sub Init()
        game = TGame
        data = game.Data
        map = game.Data.MapObj(0)


        If IsNothing(TGame.DC2AIObj) Then TGame.DC2AIObj = New DC2AIClass(TGame)

        ai = TGame.DC2AIObj
    End Sub


    ''' <summary>
    ''' For HQs whose areas are at levels 9 down to 6, moves at most one direct subordinate per HQ
    ''' per pass toward the area that falls furthest short of its target power. Targets come from
    ''' the priorities of lower HQ areas (level 5 or less) in the HQ's chain plus the HQ's own area,
    ''' spread over the total power of its candidate units. It changes area unit lists, area
    ''' priorities and unit sandAIGroup values.
    ''' </summary>
    Public Sub higherHQassignments()
        ' assigns units of a HQ chain to the areas of their higher HQs, starting from the lowest HQ levels

        Dim pass, hisId, historical, subPart, unitNr, level, nr, y2, u As Integer
        Dim hqList As SimpleList
        Dim area, hqArea As SandAreaClass
        Dim hqUnit As Integer
        Dim allowedAreaPriority, hqGroupList, targetPower As SimpleList
        Dim surplusArea, bestSurplus, bestUnit, bestScore As Integer
        Dim areaShare As SimpleList
        Dim totalPower As Integer
        Dim commandableUnitList As SimpleList
        Dim shortArea, bestShortage As Integer
        Dim inHqArea, inHqUp, nothingFound As Boolean
        Dim unitArea As SandAreaClass
        Dim higherHq As Integer
        Dim higherArea, oldArea, newArea As SandAreaClass
        Dim areaId, shareTarget, sharePresent, diff, unitPower, score As Integer

        ' hqList collects HQ units found in area unit lists: Id is the unit number, Weight the
        ' historical type and Data1 the id of the area listing the unit. Entries whose unit no
        ' longer resolves (unit number -1) are skipped.
        hqList = New SimpleList

        For nr = 0 To sandState.sandAreaCounter
            area = sandState.sandArea(nr)
            For y2 = 0 To area.unitCounter
                hisId = area.unitListHisID(y2)
                subPart = area.unitListHisSubPart(y2)
                historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                If unitNr > -1 AndAlso game.Data.UnitObj(unitNr).IsHQ Then
                    hqList.Add(unitNr, game.Data.HistoricalUnitObj(historical).Type, area.id, 0, 0, 0, 0, True, False)
                End If
            Next
        Next

        ' The list is reverse-sorted by type. The level loop filters on the level of the area
        ' listing the HQ, not on this weight, so the sort mainly decides which HQ of one level
        ' acts first.
        hqList.ReverseSortHighSpeed(False)

        ' going through process from lowest HQ level going up
        For level = 9 To 6 Step -1
            ' Two passes per level let an HQ move a second unit after the first move has changed
            ' the present power per area.
            For pass = 1 To 2
                For nr = 0 To hqList.Counter
                    hqUnit = hqList.Id(nr)
                    hqArea = sandState.FindArea(hqList.Data1(nr))

                    ' An HQ acts only when the area listing it has the level being processed. Area
                    ' ids no longer in sandState come back as Nothing and are skipped.
                    If Not IsNothing(hqArea) AndAlso hqArea.level = level Then
                        commandableUnitList = New SimpleList
                        hqGroupList = New SimpleList
                        totalPower = 0

                        'create list of commandable units which can be assigned to lower HQ level group
                        For u = 0 To game.Data.UnitCounter
                            ' Candidates are own, non-predefined, non-HQ units that already sit in
                            ' an area (sandAIGroup > -1) and whose direct HQ is this HQ. Units
                            ' further down the chain are not considered.
                            If (game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).sandAIGroup > -1) AndAlso (game.Data.UnitObj(u).HQ = hqUnit And Not game.Data.UnitObj(u).IsHQ) Then
                                unitArea = sandState.FindArea(game.Data.UnitObj(u).sandAIGroup)
                                inHqArea = False
                                inHqUp = False
                                nothingFound = False

                                If IsNothing(unitArea) Then
                                    nothingFound = True
                                Else
                                    ' Scans hqList for entries in the unit's area. An entry for
                                    ' this HQ gives category 1; an entry for another HQ for which
                                    ' IsUnitInHQChain(thatHq, hqUnit) holds gives category 2. Each
                                    ' matching entry adds the unit's power to hqGroupList under
                                    ' that area id, which becomes the present power per area.
                                    For y2 = 0 To hqList.Counter
                                        If hqList.Data1(y2) = unitArea.id Then
                                            If hqList.Id(y2) = hqUnit Then
                                                inHqArea = True
                                                hqGroupList.AddWeight(hqList.Data1(y2), game.Data.UnitObj(u).TempUnitPowerAbs, 0, 0, 0, 0, 0, True, False, False)
                                            ElseIf game.HandyFunctionsObj.IsUnitInHQChain(hqList.Id(y2), hqUnit) Then
                                                inHqUp = True
                                                hqGroupList.AddWeight(hqList.Data1(y2), game.Data.UnitObj(u).TempUnitPowerAbs, 0, 0, 0, 0, 0, True, False, False)
                                            End If
                                        End If
                                    Next y2

                                    ' A unit in an area that belongs to neither kind of HQ, or
                                    ' whose area id no longer exists, is category 3
                                    ' (nothingFound).
                                    If Not inHqArea And Not inHqUp Then
                                        nothingFound = True
                                    End If
                                End If

                                ' Data1 stores the category, and category 3 units are later
                                ' favoured when picking who moves. One of the three branches
                                ' applies to every candidate, so all of them count toward
                                ' totalPower, which sets the size of the targets.
                                If inHqArea Then
                                    commandableUnitList.Add(u, game.Data.UnitObj(u).TempUnitPowerAbs, 1, 0, 0, 0, 0, True, False)
                                    totalPower += game.Data.UnitObj(u).TempUnitPowerAbs
                                ElseIf inHqUp Then
                                    commandableUnitList.Add(u, game.Data.UnitObj(u).TempUnitPowerAbs, 2, 0, 0, 0, 0, True, False)
                                    totalPower += game.Data.UnitObj(u).TempUnitPowerAbs
                                ElseIf nothingFound Then
                                    commandableUnitList.Add(u, game.Data.UnitObj(u).TempUnitPowerAbs, 3, 0, 0, 0, 0, True, False)
                                    totalPower += game.Data.UnitObj(u).TempUnitPowerAbs
                                End If
                            End If
                        Next

                        ' allowedAreaPriority lists the areas that may receive units: the areas of
                        ' HQs whose type is 5 or less and whose chain includes this HQ, weighted
                        ' by area priority.
                        allowedAreaPriority = New SimpleList
                        For u = 0 To hqList.Counter
                            If hqList.Weight(u) <= 5 Then
                                higherHq = hqList.Id(u)
                                If game.HandyFunctionsObj.IsUnitInHQChain(higherHq, hqUnit) Then
                                    higherArea = sandState.FindArea(game.Data.UnitObj(higherHq).sandAIGroup)
                                    If Not IsNothing(higherArea) Then
                                        ' A priority of 0 is written back to the area as 100, so
                                        ' the default persists in sandState after this call.
                                        If higherArea.priority = 0 Then higherArea.priority = 100
                                        allowedAreaPriority.AddWeight(higherArea.id, higherArea.priority, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            End If
                        Next

                        ' The HQ's own area is weighted by candidate count. Counter is the last
                        ' index, so 4 or more candidates give 100, 3 give 50, 2 give 25, and 1 or
                        ' none give 0.
                        If commandableUnitList.Counter > 2 Then
                            allowedAreaPriority.AddWeight(hqArea.id, 100, 0, 0, 0, 0, 0, True, False, False)
                        ElseIf commandableUnitList.Counter > 1 Then
                            allowedAreaPriority.AddWeight(hqArea.id, 50, 0, 0, 0, 0, 0, True, False, False)
                        ElseIf commandableUnitList.Counter > 0 Then
                            allowedAreaPriority.AddWeight(hqArea.id, 25, 0, 0, 0, 0, 0, True, False, False)
                        Else
                            allowedAreaPriority.AddWeight(hqArea.id, 0, 0, 0, 0, 0, 0, True, False, False)
                        End If

                        ' Priorities become shares, and each share is turned into a power target
                        ' by multiplying by totalPower and dividing by 1000. For example, a share
                        ' of 500 with totalPower 800 gives a target of 400.
                        areaShare = allowedAreaPriority.Clone()
                        areaShare.PercentifyReal1000s()
                        targetPower = areaShare.Clone()
                        targetPower.MultiplyWeight(totalPower)
                        targetPower.DivideWeight(1000)

                        ' Finds the area with the largest positive gap between target and present
                        ' power (shortArea) and the one with the largest excess (surplusArea).
                        ' Both stay -1 when no gap exceeds zero, and an area without candidates
                        ' counts as present power 0.
                        bestShortage = 0
                        shortArea = -1
                        bestSurplus = 0
                        surplusArea = -1
                        For u = 0 To areaShare.Counter
                            areaId = areaShare.Id(u)
                            shareTarget = targetPower.FindWeight(areaId, -1, -1, -1, -1, -1)
                            sharePresent = hqGroupList.FindWeight(areaId, -1, -1, -1, -1, -1)
                            ' Example: a target of 400 against a present 100 gives a shortage of
                            ' 300. The reverse difference, -300, cannot become the surplus.
                            diff = shareTarget - sharePresent
                            If diff > bestShortage Then
                                bestShortage = diff
                                shortArea = areaId
                            End If
                            diff = sharePresent - shareTarget
                            If diff > bestSurplus Then
                                bestSurplus = diff
                                surplusArea = areaId
                            End If
                        Next

                        bestUnit = -1
                        bestScore = 999999
                        ' No move happens unless some area is short. If nothing is in surplus, the
                        ' HQ's own area stands in as the surplus area.
                        If shortArea > 0 Then
                            If surplusArea = -1 Then surplusArea = hqArea.id
                            For u = 0 To commandableUnitList.Counter
                                unitNr = commandableUnitList.Id(u)
                                unitPower = commandableUnitList.Weight(u)
                                score = 9999999
                                ' Category 3 units score the gap between the shortage and their
                                ' power divided by 10, so they beat other units of similar fit.
                                ' For shortage 300 and power 250 the score is 50, or 5 for
                                ' category 3.
                                If commandableUnitList.Data1(u) = 3 Then
                                    score = Math.Abs(bestShortage - game.Data.UnitObj(unitNr).TempUnitPowerAbs)
                                    score = CInt(score / 10)
                                ElseIf (shortArea > 0 And surplusArea > 0 And Not shortArea = surplusArea) AndAlso (unitPower < bestSurplus * 0.8 Or areaShare.FindWeight(surplusArea, -1, -1, -1, -1, -1) <= 0) Then
                                    score = Math.Abs(bestShortage - game.Data.UnitObj(unitNr).TempUnitPowerAbs)
                                End If
                                If score < bestScore Then
                                    bestScore = score
                                    bestUnit = unitNr
                                End If
                            Next
                        End If

                        ' The lowest-scoring unit leaves its current area list, if that area still
                        ' exists, and joins the short area. sandAIGroup is updated so that later
                        ' candidate scans see the new area.
                        If bestUnit > -1 Then
                            newArea = sandState.FindArea(shortArea)
                            oldArea = sandState.FindArea(game.Data.UnitObj(bestUnit).sandAIGroup)
                            If Not IsNothing(oldArea) Then
                                oldArea.removeUnr(game.Data.HistoricalUnitObj(game.Data.UnitObj(bestUnit).Historical).ID, game.Data.UnitObj(bestUnit).HistoricalSubPart)
                            End If
                            newArea.AddUnit(game.Data.HistoricalUnitObj(game.Data.UnitObj(bestUnit).Historical).ID, game.Data.UnitObj(bestUnit).HistoricalSubPart)
                            game.Data.UnitObj(bestUnit).sandAIGroup = newArea.id
                        End If
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds the DC2 AI's master plan of fronts from sandState. When preparing (setReadyForExecute
    ''' False) on a map above 6400 tiles, it only stores a clone in subFrontState. Otherwise it
    ''' rebalances HQ areas (execution only) and derives ownership, front border, enemy power and
    ''' supply matrices. It then traces objective paths and entry points, splits level-5-or-lower
    ''' areas into sub-fronts on small maps, and creates one AIFront per area plus escape and
    ''' reserve fronts for units standing outside their area.
    ''' </summary>
    Public Sub PrepareExecuteDelegate(setReadyForExecute As Boolean)
        Dim newstatesetup As Boolean = True
        Dim targets() As Coordinate
        Dim targetScore() As Integer
        Dim ownNoFront, enemyPower, enemyArea, enemyDistance, ownDistance, ownArea, frontBorder, frontLine As AIMatrix
        Dim o As Integer
        Dim t, x, y, z, ap As Integer
        Dim mapWidth As Integer = map.MapWidth
        Dim mapHeight As Integer = map.MapHeight
        Dim basePower, owner As AIMatrix
        Dim tmp, tmp2, distance As Integer
        Dim hisId, subPart, historical, unitNr, otherUnit, curUnit As Integer
        Dim enemySupplyOrig As AIMatrix
        Dim tile, neighbour As Coordinate
        Dim objX, objY As Integer
        Dim state As SandStateClass
        Dim smallMap As Boolean = True

        Dim area As SandAreaClass
        Dim objectiveNr, pass As Integer
        Dim entryList As SimpleList
        Dim pathArea, pathObjective, pathTargetX, pathTargetY, mask, distMatrix As AIMatrix
        Dim bestTile As Coordinate
        Dim bestDist As Integer
        Dim ownObjective As Boolean
        Dim ownerWanted, steps As Integer
        Dim nextTile As Coordinate
        Dim supplyToCheck As AIMatrix = Nothing
        Dim objOwner, dir As Integer
        Dim roadFound As Boolean
        Dim mainArea As SandAreaClass
        Dim areaMask, areaOwnMask, subMatrix, subMatrixBase, doneMatrix As AIMatrix
        Dim subList, subInfo, targetList, sizeList As SimpleList
        Dim x2, y2, foundCount, extraCounter, stage, subCount As Integer
        Dim added, allowed, removedSome, tooSmall As Boolean
        Dim lowestEnemySupply, largest, totalSize As Integer
        Dim totalSubPower, subPower, weightCount, objCount, tilePower, k As Integer
        Dim assignList, infantryList As SimpleList
        Dim areaPower, assignedPower, round As Integer
        Dim groupWhole As Boolean
        Dim curHisId, curSubPart, curHistorical As Integer
        Dim alreadyAssigned, isInfantry, isSupport, doAssign As Boolean
        Dim groupCount, groupPower As Integer
        Dim distanceScore, objectiveDistance, ratioScore, hqShare, supplyScore As SimpleList
        Dim fits, inSubSupplyOut, objSupplyOut As Boolean
        Dim ratio, ratio2, combined As Single
        Dim baseline, sameHqPower, assignedTotal As Integer
        Dim objTotal, shareWanted, listNr, objHere, powerShare, assignedFlag As Integer
        Dim bestValue, subNr As Integer
        Dim subArea As SandAreaClass
        Dim enemyFar, enemyNear, ownFar, ownNear As Integer
        Dim front, escapeFront, reserveFront, planFront As AIFront
        Dim areaZone As AIMatrix
        Dim enemyPowerSum, enemyCount, avgPower As Integer

        ' A map counts as small when MapWidth * MapHeight is at most 6400, so 80 by 80 is still
        ' small. Sub-front splitting happens only on small maps.
        If mapWidth * mapHeight > 6400 Then smallMap = False

        ' Preparation on a large map stops here after cloning sandState; no fronts or AI matrices
        ' are built.
        If Not setReadyForExecute And Not smallMap Then
            subFrontState = sandState.Clone()
            Exit Sub
        End If

        ' Screenshot of the area matrix before anything below changes it.
        If debug And setReadyForExecute Then
            ai.Screenshot("Sand_Setup_State_AreaMatrix2", sandState.sandAreaMatrix.Value, True, 0, 0)
        End If

        ' Rebinds game, data, map and ai, which a deserialized object lacks.
        Init()

        ' Units are rebalanced between HQ areas before the path and sub-front work, so that work
        ' sees the final area unit lists.
        If setReadyForExecute Then higherHQassignments()

        ' state refers to sandState itself at this point, so the dead-unit removal below edits
        ' sandState. It is reassigned to a clone before sub-fronts are built.
        state = sandState
        ' owner codes each tile as 1 for the regime whose turn it is, 2 for a regime whose
        ' RegimeRel value toward it is 0, and 0 for other regimes and unowned tiles. Later code
        ' treats 2 as the enemy.
        owner = New AIMatrix(ai)

        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If map.HexObj(x, y).Regime = data.Turn Then
                    owner.Value(x, y) = 1
                ElseIf map.HexObj(x, y).Regime > -1 Then
                    If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                        owner.Value(x, y) = 2
                    Else
                        owner.Value(x, y) = 0
                    End If
                Else
                    owner.Value(x, y) = 0
                End If
            Next
        Next

        ' find the provinces from which to start
        frontBorder = New AIMatrix(ai)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                ' A tile is on the front border when it is own, lies in some area, and has at
                ' least one on-map neighbour that is enemy-owned or lies outside every area (area
                ' value under 1).
                If owner.Value(x, y) = 1 And state.sandAreaMatrix.Value(x, y) > 0 Then
                    tmp = 0
                    For z = 1 To 6
                        tile = game.HandyFunctionsObj.HexNeighbour(x, y, 0, z)
                        If tile.onmap Then
                            If owner.Value(tile.x, tile.y) = 2 Then
                                tmp = 1
                            ElseIf state.sandAreaMatrix.Value(tile.x, tile.y) < 1 Then
                                tmp = 1
                            End If
                        End If
                    Next
                    If tmp = 1 Then
                        frontBorder.Value(x, y) = 1
                    End If
                End If
            Next y
        Next x

        ' Sums per tile 80% of TempUnitPower plus 20% of TempUnitPowerAbs of each placed,
        ' non-predefined historical unit of another regime; values of 100 and 200 add 80 + 40 =
        ' 120. The test is Regime <> Turn, so units of non-hostile regimes count as well.
        enemyPower = New AIMatrix(ai)
        For t = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(t).Regime <> game.Data.Turn AndAlso (game.Data.UnitObj(t).PreDef = -1 And game.Data.UnitObj(t).Historical > -1 And game.Data.UnitObj(t).X > -1) Then
                enemyPower.Value(game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y) += CInt(game.Data.UnitObj(t).TempUnitPower * 0.8)
                enemyPower.Value(game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y) += CInt(game.Data.UnitObj(t).TempUnitPowerAbs * 0.2)
            End If
        Next

        ' Unsmoothed copy. Each main area rebuilds enemyPower from it, because the smoothing below
        ' overwrites the variable.
        basePower = enemyPower.Clone()

        ' Distance field from own territory: enemy tiles are masked out, remaining positive values
        ' are set to 1 as seeds, and the seeds are expanded up to 199 steps. It is used at the end
        ' to count enemy power within 4 of own tiles.
        ownDistance = owner.Clone()
        ownDistance.RemoveValuesByMask(owner, 2, -1)
        ownDistance.SetAllValuesHigherThenXTo(0, 1)
        ownDistance.ExpandAndAddValueForAnyRegime(199, False, 9999, False)

        ' Same construction seeded from enemy tiles. Small values mark own tiles close to the
        ' enemy and drive both sub-front sizing and unit scoring.
        enemyDistance = owner.Clone()
        enemyDistance.RemoveValuesByMask(owner, 1, -1)
        enemyDistance.SetAllValuesHigherThenXTo(0, 1)
        enemyDistance.ExpandAndAddValueForAnyRegime(199, False, 9999, False)

        ' Resets the shared AI: new custom calls, variables, temporary data, an empty master plan,
        ' and fresh friendly and enemy supply matrices that the rest of this method reads.
        game.DC2AIObj.CustomCalls = New CustomDC2AICalls(game.DC2AIObj)
        game.DC2AIObj.SetVars()
        game.DC2AIObj.SetTemp()
        game.DC2AIObj.masterPlan = New AIFrontList(game.DC2AIObj)
        game.DC2AIObj.MakeFriendlySupplyMatrix()
        game.DC2AIObj.MakeEnemySupplyMatrix()

        ' enemySupplyOrig keeps the raw enemy supply for the near/far counts made when sub-fronts
        ' are created. On the working matrix, own tiles the enemy cannot reach (9999 or more) are
        ' set to 0 before the expansion.
        enemySupplyOrig = game.DC2AIObj.enemySupplyMatrix.Clone()
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If owner.Value(x, y) = 1 AndAlso game.DC2AIObj.enemySupplyMatrix.Value(x, y) >= 9999 Then
                    game.DC2AIObj.enemySupplyMatrix.Value(x, y) = 0
                End If
            Next
        Next
        ' The zeros are spread 4 steps, zeros then become 9999, and the next loop sets tiles that
        ' were 0 in the raw matrix back to 0.
        game.DC2AIObj.enemySupplyMatrix.ExpandValueForAnyRegime(4, -1, False)
        game.DC2AIObj.enemySupplyMatrix.SetValueXToValueY(0, 9999)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If enemySupplyOrig.Value(x, y) = 0 Then
                    game.DC2AIObj.enemySupplyMatrix.Value(x, y) = 0
                End If
            Next
        Next

        ' remove units which do not exist anymore
        For t = 0 To state.sandAreaCounter
            area = state.sandArea(t)
            ' Walks each unit list from the end so that a removal cannot shift an entry that has
            ' not been visited yet.
            For ap = area.unitCounter To 0 Step -1
                hisId = area.unitListHisID(ap)
                subPart = area.unitListHisSubPart(ap)
                historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                If unitNr = -1 Then
                    area.removeUnr(hisId, subPart)
                End If
            Next
        Next

        ' newstatesetup is set True when declared, so this planning block runs on every call that
        ' reaches it. Own units lose their sub-front marks first; the marks are set again for
        ' units placed into new sub-fronts.
        If newstatesetup Or setReadyForExecute Then
            For t = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(t).Regime = game.Data.Turn Then
                    game.Data.UnitObj(t).sandAISubfront = -1
                End If
            Next

            ' From here the planning works on the value returned by sandState.Clone(), and the
            ' result is stored as subFrontState at the end of the block.
            state = sandState.Clone()
            objectiveNr = 0
            ' The path matrices store per tile the area id of the path (pathArea), a running
            ' objective number (pathObjective) and the objective's coordinates (pathTargetX,
            ' pathTargetY).
            pathArea = New AIMatrix(ai)
            pathObjective = New AIMatrix(ai)
            pathTargetX = New AIMatrix(ai)
            pathTargetY = New AIMatrix(ai)

            ' paths from each objective to the nearest reachable entry point
            For pass = 1 To 2
                ' Two passes over all areas and objectives. Tiles already on a path are masked
                ' out, so the second pass traces paths that avoid the first pass's paths, under
                ' new objective numbers.
                For t = 0 To state.sandAreaCounter
                    area = state.sandArea(t)
                    ' Mask codes per tile, passed to the route expansion: 0 outside the area or on
                    ' an existing path. Own tiles under the 50% supply range get 1 on the border
                    ' and 2 inland, other own tiles 2 on the border and 3 inland. Non-own tiles in
                    ' the area get 2.
                    mask = New AIMatrix(ai)
                    For x = 0 To mapWidth
                        For y = 0 To mapHeight
                            If state.sandAreaMatrix.Value(x, y) <> area.id Then
                                mask.Value(x, y) = 0
                            ElseIf owner.Value(x, y) = 1 Then
                                If game.DC2AIObj.friendlySupplyMatrix.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                    If frontBorder.Value(x, y) = 1 Then
                                        mask.Value(x, y) = 1
                                    Else
                                        mask.Value(x, y) = 2
                                    End If
                                ElseIf frontBorder.Value(x, y) = 1 Then
                                    mask.Value(x, y) = 2
                                Else
                                    mask.Value(x, y) = 3
                                End If
                            Else
                                mask.Value(x, y) = 2
                            End If
                            If pathArea.Value(x, y) > 0 Then
                                mask.Value(x, y) = 0
                            End If
                        Next
                    Next

                    For ap = 0 To state.sandArea(t).objectiveCounter
                        objectiveNr += 1
                        objX = state.sandArea(t).objective(ap).x
                        objY = state.sandArea(t).objective(ap).y
                        ownObjective = False
                        If owner.Value(objX, objY) = 1 Then ownObjective = True

                        ' Distance field seeded with 0 at the objective and 9999 elsewhere. The
                        ' objective tile is forced into the mask and given its own path data, so
                        ' an objective without a path still carries its number.
                        distMatrix = New AIMatrix(ai)
                        distMatrix.SetAllValuesTo(9999)
                        distMatrix.Value(objX, objY) = 0
                        mask.Value(objX, objY) = 1
                        pathObjective.Value(objX, objY) = objectiveNr
                        pathTargetX.Value(objX, objY) = objX
                        pathTargetY.Value(objX, objY) = objY
                        ' The route expansion grows distances from the objective through the
                        ' masked tiles using the friendly move type; 9999 remains where nothing
                        ' was reached.
                        distMatrix.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed_WithMask(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, mask, True, True, True, 9999, 4, 5, 999, True)

                        ' The start tile is the nearest reached tile of the other side: own tiles
                        ' for an objective not held, enemy tiles for an objective already held.
                        ' The matching side's supply matrix limits the search.
                        bestDist = 9999
                        ownerWanted = 1
                        If ownObjective Then ownerWanted = 2
                        If Not ownObjective Then supplyToCheck = game.DC2AIObj.friendlySupplyMatrix
                        If ownObjective Then supplyToCheck = game.DC2AIObj.enemySupplyMatrix

                        For x = 0 To mapWidth
                            For y = 0 To mapHeight
                                ' A tile qualifies with supply under the 75% range; the doubled
                                ' and tripled checks compare tiles under the 50% and 25% ranges
                                ' against the same best. If bestDist is still 9999 afterwards,
                                ' there is no start tile and no path is traced.
                                If distMatrix.Value(x, y) < bestDist AndAlso owner.Value(x, y) = ownerWanted AndAlso supplyToCheck.Value(x, y) < ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                    bestDist = distMatrix.Value(x, y)
                                    bestTile.x = x
                                    bestTile.y = y
                                End If
                                If 2 * distMatrix.Value(x, y) < bestDist AndAlso owner.Value(x, y) = ownerWanted AndAlso supplyToCheck.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                    bestDist = 2 * distMatrix.Value(x, y)
                                    bestTile.x = x
                                    bestTile.y = y
                                End If
                                If 3 * distMatrix.Value(x, y) < bestDist AndAlso owner.Value(x, y) = ownerWanted AndAlso supplyToCheck.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    bestDist = 3 * distMatrix.Value(x, y)
                                    bestTile.x = x
                                    bestTile.y = y
                                End If
                            Next
                        Next

                        ' Walks downhill from the start tile to the neighbour with the smallest
                        ' distance, marking path data on each tile. The walk ends when no
                        ' neighbour is lower, which happens at the objective (distance 0).
                        steps = 0
                        If bestDist < 9999 Then
                            tile.onmap = True
                            tile.x = bestTile.x
                            tile.y = bestTile.y
                            Do While tile.onmap
                                pathArea.Value(tile.x, tile.y) = area.id
                                pathTargetX.Value(tile.x, tile.y) = objX
                                pathTargetY.Value(tile.x, tile.y) = objY
                                pathObjective.Value(tile.x, tile.y) = objectiveNr
                                tmp = distMatrix.Value(tile.x, tile.y)
                                nextTile.onmap = False
                                For z = 1 To 6
                                    neighbour = game.HandyFunctionsObj.HexNeighbour(tile.x, tile.y, 0, z)
                                    If neighbour.onmap AndAlso distMatrix.Value(neighbour.x, neighbour.y) < tmp Then
                                        tmp = distMatrix.Value(neighbour.x, neighbour.y)
                                        nextTile = neighbour
                                    End If
                                Next
                                tile = nextTile
                                steps += 1
                                ' After 300 steps the walk stops with a message box, which bounds
                                ' the loop if the distance field has no strict descent.
                                If steps > 299 Then
                                    MsgBox("Error in Re-Setup")
                                    Exit Do
                                End If
                            Loop
                        End If
                    Next
                Next
            Next

            ' entry points of the paths
            entryList = New SimpleList
            For x = 0 To mapWidth
                For y = 0 To mapHeight
                    ' Each path tile can become an entry. entryList Id is the area id at that tile
                    ' and Data1/Data2 are its coordinates, so one path yields several candidates
                    ' that the pruning step thins out.
                    If pathArea.Value(x, y) > 0 Then
                        objOwner = owner.Value(pathTargetX.Value(x, y), pathTargetY.Value(x, y))
                        ' For an objective held by the enemy, own path tiles within the 25%
                        ' friendly supply range are entries.
                        If objOwner = 2 Then
                            If owner.Value(x, y) = 1 Then
                                If game.DC2AIObj.friendlySupplyMatrix.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    tmp = state.sandAreaMatrix.Value(x, y)
                                    If tmp > 0 Then
                                        entryList.Add(tmp, 1, x, y, 0, 0, 0, False, False)
                                    End If
                                End If
                            End If
                        ElseIf owner.Value(x, y) = 2 AndAlso game.DC2AIObj.enemySupplyMatrix.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            tmp = state.sandAreaMatrix.Value(x, y)
                            If tmp > 0 Then
                                ' For an objective not held by the enemy, enemy path tiles within
                                ' the 25% enemy supply range are candidates. An own neighbour in
                                ' the same area, joined by a road whose MoveCostOverrule(5) is
                                ' under 24, is preferred and inherits the tile's path data.
                                roadFound = False
                                For dir = 1 To 6
                                    tile = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                                    If (tile.onmap And Not roadFound) AndAlso state.sandAreaMatrix.Value(x, y) = state.sandAreaMatrix.Value(tile.x, tile.y) AndAlso owner.Value(tile.x, tile.y) = 1 AndAlso game.HandyFunctionsObj.HasHexRoad(tile.x, tile.y, 0) AndAlso game.Data.MapObj(0).HexObj(x, y).RoadType(dir - 1) > -1 Then
                                        If game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(x, y).RoadType(dir - 1)).MoveCostOverrule(5) < 24 Then
                                            roadFound = True
                                            pathTargetX.Value(tile.x, tile.y) = pathTargetX.Value(x, y)
                                            pathTargetY.Value(tile.x, tile.y) = pathTargetY.Value(x, y)
                                            pathArea.Value(tile.x, tile.y) = pathArea.Value(x, y)
                                            pathObjective.Value(tile.x, tile.y) = pathObjective.Value(x, y)
                                            entryList.Add(tmp, 1, tile.x, tile.y, 0, 0, 0, False, False)
                                        End If
                                    End If
                                Next
                                ' Without such a road neighbour, the enemy tile itself becomes the
                                ' entry.
                                If Not roadFound Then
                                    entryList.Add(tmp, 1, x, y, 0, 0, 0, False, False)
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            ' remove entry points close to another one for the same objective
            For t = entryList.Counter To 0 Step -1
                ' Compares pairs of entries of the same area that are within 4 hexes and lead to
                ' the same objective coordinates. Of each such pair, the one with the lower
                ' adjusted friendly supply value stays.
                For ap = entryList.Counter To 0 Step -1
                    If t <> ap AndAlso entryList.Id(t) = entryList.Id(ap) Then
                        distance = game.HandyFunctionsObj.Distance(entryList.Data1(t), entryList.Data2(t), 0, entryList.Data1(ap), entryList.Data2(ap), 0, 9999)
                        If distance <= 4 AndAlso pathTargetX.Value(entryList.Data1(t), entryList.Data2(t)) = pathTargetX.Value(entryList.Data1(ap), entryList.Data2(ap)) AndAlso pathTargetY.Value(entryList.Data1(t), entryList.Data2(t)) = pathTargetY.Value(entryList.Data1(ap), entryList.Data2(ap)) Then
                            tmp = game.DC2AIObj.friendlySupplyMatrix.Value(entryList.Data1(t), entryList.Data2(t))
                            ' A road quarters the supply value: 40 on a road becomes 10 and beats
                            ' 20 off-road.
                            If game.HandyFunctionsObj.HasHexRoad(entryList.Data1(t), entryList.Data2(t), 0) Then
                                tmp = CInt(tmp / 4)
                            End If
                            tmp2 = game.DC2AIObj.friendlySupplyMatrix.Value(entryList.Data1(ap), entryList.Data2(ap))
                            If game.HandyFunctionsObj.HasHexRoad(entryList.Data1(ap), entryList.Data2(ap), 0) Then
                                tmp2 = CInt(tmp2 / 4)
                            End If
                            ' Removing ap keeps t, and t moves down one when ap lay below it, so t
                            ' still points at the same entry. On a tie t is removed instead, and
                            ' the inner loop ends because t no longer exists.
                            If tmp < tmp2 Then
                                entryList.RemoveNr(ap)
                                If ap < t Then t -= 1
                            Else
                                entryList.RemoveNr(t)
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next

            ' Only small maps are split into sub-fronts; on larger maps state is stored unsplit.
            If smallMap Then
                For t = 0 To state.sandAreaCounter
                    mainArea = state.sandArea(t)
                    ' Only areas of level 5 or less that are neither sub-fronts themselves nor
                    ' already split are divided.
                    If mainArea.level <= 5 And mainArea.subFrontNr < 1 And mainArea.subFrontForId < 1 Then
                        ' areaMask marks the area's tiles; areaOwnMask marks them minus
                        ' enemy-owned tiles, so the first growth step stays on own ground.
                        areaMask = New AIMatrix(ai)
                        areaOwnMask = New AIMatrix(ai)
                        subMatrix = New AIMatrix(ai)
                        For x = 0 To mapWidth
                            For y = 0 To mapHeight
                                If state.sandAreaMatrix.Value(x, y) <> mainArea.id Then
                                    areaMask.Value(x, y) = 0
                                    areaOwnMask.Value(x, y) = 0
                                Else
                                    areaMask.Value(x, y) = 1
                                    areaOwnMask.Value(x, y) = 1
                                    If owner.Value(x, y) = 2 Then
                                        areaOwnMask.Value(x, y) = 0
                                    End If
                                End If
                            Next
                        Next

                        ' subList holds one entry per sub-front: Weight 1 for path-based, 2 for
                        ' extras, 3 for the reserve, with Data1/Data2 as its target. subInfo
                        ' shares the ids and holds the entry tile, plus the stage for extras.
                        subList = New SimpleList
                        subInfo = New SimpleList
                        For ap = 0 To entryList.Counter
                            If entryList.Id(ap) = mainArea.id Then
                                ' Sub-front id = (entry index + 1) * 1000 * target x + target y.
                                ' Entry 0 aimed at (12, 7) gives 12007, and entry 2 aimed there
                                ' gives 36007.
                                subMatrix.Value(entryList.Data1(ap), entryList.Data2(ap)) = (ap + 1) * 1000 * pathTargetX.Value(entryList.Data1(ap), entryList.Data2(ap)) + pathTargetY.Value(entryList.Data1(ap), entryList.Data2(ap))
                                subList.Add((ap + 1) * 1000 * pathTargetX.Value(entryList.Data1(ap), entryList.Data2(ap)) + pathTargetY.Value(entryList.Data1(ap), entryList.Data2(ap)), 1, pathTargetX.Value(entryList.Data1(ap), entryList.Data2(ap)), pathTargetY.Value(entryList.Data1(ap), entryList.Data2(ap)), 0, 0, 0, False, False)
                                subInfo.Add((ap + 1) * 1000 * pathTargetX.Value(entryList.Data1(ap), entryList.Data2(ap)) + pathTargetY.Value(entryList.Data1(ap), entryList.Data2(ap)), 1, entryList.Data1(ap), entryList.Data2(ap), 0, 0, 0, False, False)
                            End If
                        Next

                        ' Spreads each entry's id along tiles of the same path objective, up to
                        ' 199 steps. doneMatrix marks tiles already carrying a spread id, so the
                        ' same path is not expanded again from another of its tiles.
                        doneMatrix = New AIMatrix(ai)
                        For x = 0 To mapWidth
                            For y = 0 To mapHeight
                                If pathArea.Value(x, y) > 0 And pathObjective.Value(x, y) > 0 And doneMatrix.Value(x, y) = 0 And subMatrix.Value(x, y) > 0 Then
                                    subMatrix.ExpandSpecificValueForAnyRegimeWithSpecificMask(pathObjective, pathObjective.Value(x, y), subMatrix.Value(x, y), 199, False)
                                    For x2 = 0 To mapWidth
                                        For y2 = 0 To mapHeight
                                            If subMatrix.Value(x2, y2) = subMatrix.Value(x, y) Then
                                                doneMatrix.Value(x2, y2) = 1
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        Next

                        ' subMatrixBase keeps the seeded paths, while subMatrix grows them 3 steps
                        ' over own area tiles and then 2 steps over all area tiles.
                        subMatrixBase = subMatrix.Clone()
                        subMatrix.ExpandValueForAnyRegimeSpecificMask(areaOwnMask, 1, 3, -1, False)
                        subMatrix.ExpandValueForAnyRegimeSpecificMask(areaMask, 1, 2, -1, False)

                        ' add extra sub-fronts for front tiles not covered yet
                        foundCount = 0
                        added = True
                        extraCounter = 0
                        ' Extra sub-fronts cover own border tiles that no path-based sub reaches.
                        ' Stage 1 takes tiles whose lowest neighbouring enemy supply is at or
                        ' beyond the 25% range, stage 2 the rest.
                        For stage = 1 To 2
                            added = True
                            Do While added
                                added = False
                                foundCount = 0
                                For x = 0 To mapWidth
                                    For y = 0 To mapHeight
                                        ' A tile qualifies when it is an own border tile of this
                                        ' main area that is covered in neither the base nor the
                                        ' grown matrix.
                                        If state.sandAreaMatrix.Value(x, y) = mainArea.id AndAlso (frontBorder.Value(x, y) = 1 And owner.Value(x, y) = 1) AndAlso (subMatrixBase.Value(x, y) < 1 And subMatrix.Value(x, y) < 1) Then
                                            allowed = True
                                            lowestEnemySupply = 9999
                                            For o = 1 To 6
                                                tile = game.HandyFunctionsObj.HexNeighbour(x, y, 0, o)
                                                If tile.onmap AndAlso ai.enemySupplyMatrix.Value(tile.x, tile.y) < lowestEnemySupply Then
                                                    lowestEnemySupply = ai.enemySupplyMatrix.Value(tile.x, tile.y)
                                                End If
                                            Next
                                            If stage = 1 Then
                                                If lowestEnemySupply < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    allowed = False
                                                End If
                                            ElseIf stage = 2 AndAlso lowestEnemySupply >= ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                allowed = False
                                            End If
                                            If allowed Then
                                                foundCount += 1
                                                extraCounter += 1
                                                ' Extras get ids from 901 upward, weight 2 in
                                                ' subList and the stage number in subInfo Data3. A
                                                ' Data3 of 1 later names the area GUARD.
                                                subList.Add(900 + extraCounter, 2, x, y, 0, 0, 0, False, False)
                                                subInfo.Add(900 + extraCounter, 1, x, y, stage, 0, 0, False, False)
                                                subMatrixBase.Value(x, y) = 900 + extraCounter
                                                subMatrixBase.ExpandSpecificValueForAnyRegime(900 + extraCounter, 1, True)
                                                added = True
                                            End If
                                        End If
                                        ' At most one extra is added per scan, and the grown
                                        ' matrix is rebuilt before the next scan so that tiles
                                        ' covered by the new extra are skipped.
                                        If foundCount > 0 Then Exit For
                                    Next
                                    If foundCount > 0 Then Exit For
                                Next
                                ' The cap is checked after each addition: once more than 9 extras
                                ' exist, the current stage stops. Stage 2 can still add one more
                                ' before reaching the same check.
                                If extraCounter > 9 Then Exit Do
                                If Not added Then Exit Do
                                subMatrix = subMatrixBase.Clone()
                                subMatrix.ExpandValueForAnyRegimeSpecificMask(areaOwnMask, 1, 3, -1, False)
                                subMatrix.ExpandValueForAnyRegimeSpecificMask(areaMask, 1, 2, -1, False)
                            Loop
                        Next

                        ' Counts the target coordinates (packed as 1000 * x + y) that the area's
                        ' units already hold. Having more subs than existing targets makes the
                        ' size test stricter.
                        targetList = New SimpleList
                        For o = 0 To mainArea.unitCounter
                            hisId = mainArea.unitListHisID(o)
                            subPart = mainArea.unitListHisSubPart(o)
                            historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                            If unitNr > -1 AndAlso (game.Data.UnitObj(unitNr).sandAItargetX > 0 And game.Data.UnitObj(unitNr).sandAItargetY > 0) Then
                                targetList.AddWeight(1000 * game.Data.UnitObj(unitNr).sandAItargetX + game.Data.UnitObj(unitNr).sandAItargetY, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        Next

                        ' Tiles outside the main area are cleared from subMatrix. sizeList counts
                        ' per sub id the own tiles that are close to the enemy (enemyDistance 2 or
                        ' less) or on the border.
                        sizeList = New SimpleList
                        For x = 0 To mapWidth
                            For y = 0 To mapHeight
                                If state.sandAreaMatrix.Value(x, y) <> mainArea.id Then
                                    subMatrix.Value(x, y) = 0
                                ElseIf subMatrix.Value(x, y) > 0 AndAlso owner.Value(x, y) = 1 AndAlso (enemyDistance.Value(x, y) <= 2 Or frontBorder.Value(x, y) = 1) Then
                                    sizeList.AddWeight(subMatrix.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Next
                        Next

                        ' drop sub-fronts that are too small
                        sizeList.ReverseSortHighSpeed(False)
                        removedSome = False
                        subCount = sizeList.Counter
                        ' sizeList is sorted largest first, and each smaller sub is compared with
                        ' the largest and with the average size. With no existing targets (Counter
                        ' -1) the lenient 20% and 33% limits apply; for sizes 30, 12 and 5, the 5
                        ' is dropped and the 12 stays.
                        If sizeList.Counter >= 1 Then
                            largest = sizeList.Weight(0)
                            totalSize = sizeList.totalWeight()
                            For ap = sizeList.Counter To 1 Step -1
                                tooSmall = False
                                ' Subs outnumbering targets plus one use 33% of the largest and
                                ' 65% of the average; subs merely outnumbering targets use 25% and
                                ' 45%. subCount falls as subs are dropped, which eases the test
                                ' for the ones checked later.
                                If targetList.Counter + 1 < subCount And targetList.Counter > -1 Then
                                    If largest * 0.33 > sizeList.Weight(ap) Then tooSmall = True
                                    If totalSize / (sizeList.Counter + 1) * 0.65 > sizeList.Weight(ap) Then tooSmall = True
                                ElseIf targetList.Counter < subCount And targetList.Counter > -1 Then
                                    If largest * 0.25 > sizeList.Weight(ap) Then tooSmall = True
                                    If totalSize / (sizeList.Counter + 1) * 0.45 > sizeList.Weight(ap) Then tooSmall = True
                                Else
                                    If largest * 0.2 > sizeList.Weight(ap) Then tooSmall = True
                                    If totalSize / (sizeList.Counter + 1) * 0.33 > sizeList.Weight(ap) Then tooSmall = True
                                End If
                                ' A dropped sub leaves subList and its tiles are zeroed, while its
                                ' subInfo entry remains.
                                If tooSmall Then
                                    subCount -= 1
                                    removedSome = True
                                    subList.Remove(sizeList.Id(ap))
                                    subMatrix.SetValueXToValueY(sizeList.Id(ap), 0)
                                End If
                            Next
                        End If
                        ' After drops, the surviving subs regrow over the freed area tiles. All
                        ' subs then spread up to 10 steps along the front border and up to 19
                        ' steps into enemy tiles.
                        If removedSome Then
                            subMatrix.ExpandValueForAnyRegimeSpecificMask(areaMask, 1, 3, -1, False)
                            subMatrix.ExpandValueForAnyRegimeSpecificMask(areaMask, 1, 2, -1, False)
                        End If
                        subMatrix.ExpandValueForAnyRegimeSpecificMask(frontBorder, 1, 10, 0, False)
                        subMatrix.ExpandValueForAnyRegimeSpecificMask(owner, 2, 19, -1, False)

                        ' enemyPower is rebuilt per main area from basePower: a 7-tile average
                        ' plus the raw values plus a 3-tile average, then spread along roads.
                        enemyPower = basePower.Clone()
                        enemyPower = enemyPower.AverageValuesForAnyRegime(7, False, False)
                        enemyPower.AddValue(basePower, 1)
                        enemyPower.AddValue(basePower.AverageValuesForAnyRegime(3, False, False), 1)
                        enemyPower.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.7F, Nothing, 0.4F, False)
                        For x = 0 To mapWidth
                            For y = 0 To mapHeight
                                ' Values above 1 become 0.2 * v + 30 * sqrt(v): 400 turns into 80
                                ' + 600 = 680 and 10000 into 2000 + 3000 = 5000, so small
                                ' concentrations gain relative weight.
                                If enemyPower.Value(x, y) > 1 Then
                                    enemyPower.Value(x, y) = CInt(enemyPower.Value(x, y) * 0.2) + CInt(Math.Sqrt(enemyPower.Value(x, y))) * 30
                                End If
                            Next
                        Next

                        ' enemy power and objectives per sub-front
                        totalSubPower = 0
                        For ap = 0 To subList.Counter
                            tmp = subList.Id(ap)
                            subPower = 0
                            weightCount = 0
                            objCount = 0
                            For x = 0 To mapWidth
                                For y = 0 To mapHeight
                                    If state.sandAreaMatrix.Value(x, y) = mainArea.id AndAlso subMatrix.Value(x, y) = tmp Then
                                        tilePower = enemyPower.Value(x, y)
                                        For o = 0 To mainArea.objectiveCounter
                                            If mainArea.objective(o).x = x And mainArea.objective(o).y = y Then
                                                objCount += 1
                                            End If
                                        Next
                                        ' Tile weights: a border tile with a road counts 12 times
                                        ' (5 in the divisor), other border tiles 5 times (3),
                                        ' inner tiles once (1). A single road border tile of power
                                        ' 100 gives 1200 / 5 = 240.
                                        If frontBorder.Value(x, y) = 1 Then
                                            If game.HandyFunctionsObj.HasHexRoad(x, y, 0) Then
                                                subPower += tilePower * 12
                                                weightCount += 5
                                            Else
                                                subPower += tilePower * 5
                                                weightCount += 3
                                            End If
                                        Else
                                            subPower += tilePower
                                            weightCount += 1
                                        End If
                                        ' On enemy tiles, the raw TempUnitPowerAbs of foreign
                                        ' units is added on top, outside the weighting.
                                        If owner.Value(x, y) = 2 Then
                                            For k = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                                otherUnit = game.Data.MapObj(0).HexObj(x, y).UnitList(k)
                                                If game.Data.UnitObj(otherUnit).Regime <> game.Data.Turn Then
                                                    subPower += game.Data.UnitObj(otherUnit).TempUnitPowerAbs
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            Next
                            If weightCount > 0 Then
                                subPower = CInt(subPower / weightCount)
                            End If
                            ' Data3 stores the sub's enemy power and Data5 its objective count.
                            ' totalSubPower feeds the baseline used in unit scoring.
                            totalSubPower += subPower
                            subList.Data5(ap) = objCount
                            subList.Data3(ap) = subPower
                        Next

                        ' A reserve entry with id 0 and weight 3 is appended last. It takes HQs
                        ' and round-4 units and does not become an area.
                        subList.Add(0, 3, 0, 0, 0, 0, 0, True, False)

                        ' Splitting happens only with at least two real subs besides the reserve.
                        If subList.Counter > 1 Then
                            ' areaPower is the total TempUnitPowerAbs of the area's resolvable
                            ' units. The Data4 of each sub starts at 0 and accumulates assigned
                            ' power.
                            assignList = New SimpleList
                            areaPower = 0
                            assignedPower = 0
                            For o = 0 To mainArea.unitCounter
                                hisId = mainArea.unitListHisID(o)
                                subPart = mainArea.unitListHisSubPart(o)
                                historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                                If unitNr > -1 Then
                                    areaPower += game.Data.UnitObj(unitNr).TempUnitPowerAbs
                                End If
                            Next

                            ' groupWhole is set when infantryList (category 1 historical units)
                            ' has at least as many entries as there are real subs. Then all
                            ' subparts of a historical unit are assigned together.
                            groupWhole = False
                            infantryList = New SimpleList
                            For o = 0 To mainArea.unitCounter
                                hisId = mainArea.unitListHisID(o)
                                subPart = mainArea.unitListHisSubPart(o)
                                historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                                If unitNr > -1 AndAlso game.Data.UnitObj(unitNr).TempCategory = 1 Then
                                    infantryList.AddWeight(historical, 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Next
                            If infantryList.Counter >= subList.Counter - 1 Then
                                groupWhole = True
                            End If

                            ' assign the units of the area to the sub-fronts
                            For round = 0 To 4
                                ' Round 0 places only HQs, round 1 infantry with sibling subparts,
                                ' round 2 single infantry, round 3 categories 2, 4 and 5, and
                                ' round 4 the rest. Units already in assignList are skipped.
                                For ap = 0 To mainArea.unitCounter
                                    curHisId = mainArea.unitListHisID(ap)
                                    curSubPart = mainArea.unitListHisSubPart(ap)
                                    curHistorical = game.HandyFunctionsObj.GetHistoricalUnitByID(curHisId)
                                    curUnit = game.HandyFunctionsObj.GetUnitByHistorical(curHistorical, curSubPart)
                                    If curUnit > -1 Then
                                        alreadyAssigned = False
                                        For o = 0 To assignList.Counter
                                            If assignList.Data1(o) = curUnit Then
                                                alreadyAssigned = True
                                            End If
                                        Next
                                        If Not alreadyAssigned Then
                                            ' HQs go to the reserve (id 0) in whichever round
                                            ' first reaches them, which is round 0 for resolvable
                                            ' units.
                                            If game.Data.UnitObj(curUnit).IsHQ Then
                                                assignList.Add(0, 0, curUnit, 0, 0, 0, 0, False, False)
                                            Else
                                                ' groupPower adds the power of the other subparts of
                                                ' the same historical unit, whether or not
                                                ' groupWhole is set.
                                                groupCount = 1
                                                isInfantry = False
                                                isSupport = False
                                                groupPower = game.Data.UnitObj(curUnit).TempUnitPowerAbs
                                                If game.Data.UnitObj(curUnit).TempCategory = 1 Then isInfantry = True
                                                If game.Data.UnitObj(curUnit).TempCategory = 4 Then isSupport = True
                                                If game.Data.UnitObj(curUnit).TempCategory = 2 Then isSupport = True
                                                If game.Data.UnitObj(curUnit).TempCategory = 5 Then isSupport = True
                                                For o = 0 To mainArea.unitCounter
                                                    hisId = mainArea.unitListHisID(o)
                                                    subPart = mainArea.unitListHisSubPart(o)
                                                    historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                                                    unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                                                    If Not curUnit = unitNr And curHistorical = historical And unitNr > -1 Then
                                                        groupCount += 1
                                                        groupPower += game.Data.UnitObj(unitNr).TempUnitPowerAbs
                                                    End If
                                                Next
                                                ' A unit that matches no rule in this round stays
                                                ' unassigned until a later round.
                                                doAssign = False
                                                If groupCount >= 2 And round = 1 And isInfantry Then doAssign = True
                                                If groupCount = 1 And round = 2 And isInfantry Then doAssign = True
                                                If round = 3 And isSupport Then doAssign = True
                                                If round = 4 Then doAssign = True

                                                If doAssign Then
                                                    distanceScore = New SimpleList
                                                    objectiveDistance = New SimpleList
                                                    ratioScore = New SimpleList
                                                    hqShare = New SimpleList
                                                    supplyScore = New SimpleList
                                                    For o = 0 To subList.Counter
                                                        fits = False
                                                        ' Rounds 1 to 3 score only real subs, and round 4
                                                        ' scores only the reserve, so units left until round
                                                        ' 4 end up in it.
                                                        If subList.Weight(o) = 3 And round = 4 Then fits = True
                                                        If subList.Weight(o) < 3 And round < 4 Then fits = True
                                                        If fits Then
                                                            ' Distance to the unit's current target (the call's
                                                            ' limit argument is 19), or 20 without a target.
                                                            ' Standing in this sub divides it by 1.4; otherwise
                                                            ' nearness to the enemy multiplies it, so 10 becomes
                                                            ' 20 at enemy distance 1.
                                                            If game.Data.UnitObj(curUnit).sandAItargetX > -1 Then
                                                                tmp = game.HandyFunctionsObj.Distance(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y, 0, game.Data.UnitObj(curUnit).sandAItargetX, game.Data.UnitObj(curUnit).sandAItargetY, 0, 19)
                                                            Else
                                                                tmp = 20
                                                            End If
                                                            inSubSupplyOut = False
                                                            objSupplyOut = False
                                                            If subMatrix.Value(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y) = subList.Id(o) Then
                                                                tmp = CInt(tmp / 1.4)
                                                                ' inSubSupplyOut marks a unit that already stands in
                                                                ' this sub but beyond the 25% friendly supply range.
                                                                If ai.friendlySupplyMatrix.Value(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                    inSubSupplyOut = True
                                                                End If
                                                            ElseIf enemyDistance.Value(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y) <= 1 Then
                                                                tmp *= 2
                                                            ElseIf enemyDistance.Value(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y) <= 2 Then
                                                                tmp = CInt(tmp * 1.66)
                                                            ElseIf enemyDistance.Value(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y) <= 3 Then
                                                                tmp = CInt(tmp * 1.33)
                                                            End If
                                                            distanceScore.Add(subList.Id(o), tmp, 0, 0, 0, 0, 0, True, False)

                                                            ' The second distance runs from the unit to the
                                                            ' sub's entry tile (subInfo Data1/Data2) and is
                                                            ' reduced to its square root, so 36 becomes 6.
                                                            objX = subInfo.FindData(subList.Id(o), 1)
                                                            objY = subInfo.FindData(subList.Id(o), 2)
                                                            tmp = game.HandyFunctionsObj.Distance(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y, 0, objX, objY, 0, 39)
                                                            If ai.friendlySupplyMatrix.Value(objX, objY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                objSupplyOut = True
                                                            End If
                                                            ' The supply score is 1 when the entry tile or the
                                                            ' unit is beyond the 25% range, but 0 when the unit
                                                            ' already stands in this sub, even out of supply.
                                                            If inSubSupplyOut Then
                                                                supplyScore.Add(subList.Id(o), 0, 0, 0, 0, 0, 0, True, False)
                                                            ElseIf objSupplyOut Then
                                                                supplyScore.Add(subList.Id(o), 1, 0, 0, 0, 0, 0, True, False)
                                                            ElseIf ai.friendlySupplyMatrix.Value(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                supplyScore.Add(subList.Id(o), 1, 0, 0, 0, 0, 0, True, False)
                                                            Else
                                                                supplyScore.Add(subList.Id(o), 0, 0, 0, 0, 0, 0, True, False)
                                                            End If
                                                            tmp = CInt(Math.Sqrt(tmp))
                                                            objectiveDistance.Add(subList.Id(o), tmp, 0, 0, 0, 0, 0, True, False)

                                                            ' baseline = totalSubPower / (real subs * 3) + 200
                                                            ' keeps the ratio finite for subs with no enemy
                                                            ' power.
                                                            baseline = CInt(totalSubPower / (Math.Max(1, subList.Counter) * 3)) + 200
                                                            ' ratio compares the power already assigned plus
                                                            ' this group's power with the sub's enemy power, as
                                                            ' a percentage.
                                                            ratio = CSng((subList.Data4(o) + groupPower) * 100 / (baseline + subList.Data3(o)))
                                                            ' Cumulative compression: 500 becomes 400 after the
                                                            ' first step and 300 after the second, and nothing
                                                            ' exceeds 1000.
                                                            If ratio > 100 Then ratio = CSng(100 + (ratio - 100) * 0.75)
                                                            If ratio > 200 Then ratio = CSng(200 + (ratio - 200) * 0.5)
                                                            If ratio > 400 Then ratio = CSng(400 + (ratio - 400) * 0.25)
                                                            If ratio > 800 Then ratio = CSng(800 + (ratio - 800) * 0.1)
                                                            If ratio > 1000 Then ratio = 1000
                                                            ' ratio2 relates the same power to the whole area's
                                                            ' power, and the square root of the product of both
                                                            ' gives the score.
                                                            ratio2 = CSng((subList.Data4(o) + groupPower) * 100 / (baseline + areaPower))
                                                            combined = ratio2 * ratio
                                                            combined = CSng(Math.Sqrt(combined))
                                                            tmp = CInt(combined)
                                                            ' Path subs (weight 1) are scaled by 0.75 and subs
                                                            ' with nothing assigned by 0.2. In round 3, subs
                                                            ' that have no assignment yet are tripled.
                                                            If subList.Weight(o) = 1 Then tmp = CInt(tmp * 0.75)
                                                            If subList.Data4(o) < 1 Then tmp = CInt(tmp * 0.2)
                                                            If round = 3 And assignList.FindNr(subList.Id(o), -1, -1, -1, -1, -1) = -1 Then tmp *= 3
                                                            If tmp > -1 Then
                                                                ratioScore.Add(subList.Id(o), tmp, 0, 0, 0, 0, 0, True, False)
                                                            End If

                                                            ' hqShare is the percentage of power already
                                                            ' assigned to this sub that comes from units under
                                                            ' the unit's HQ. 600 assigned with 150 from the same
                                                            ' HQ gives 25, and an empty sub gives 100.
                                                            sameHqPower = 0
                                                            assignedTotal = 0
                                                            For k = 0 To assignList.Counter
                                                                If assignList.Id(k) = subList.Id(o) Then
                                                                    assignedTotal += game.Data.UnitObj(assignList.Data1(k)).TempUnitPowerAbs
                                                                    If game.Data.UnitObj(assignList.Data1(k)).HQ = game.Data.UnitObj(curUnit).HQ Then
                                                                        sameHqPower += game.Data.UnitObj(assignList.Data1(k)).TempUnitPowerAbs
                                                                    End If
                                                                End If
                                                            Next
                                                            tmp = 100
                                                            If assignedTotal > 0 Then
                                                                tmp = CInt(100 * sameHqPower / assignedTotal)
                                                            End If
                                                            hqShare.Add(subList.Id(o), tmp, 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                    Next

                                                    ' Each score list is percentified before combining,
                                                    ' which puts the terms on a common scale.
                                                    distanceScore.Percentify()
                                                    objectiveDistance.Percentify()
                                                    ratioScore.Percentify()
                                                    hqShare.Percentify()
                                                    supplyScore.Percentify()

                                                    ' Combined score: the distance term tripled and
                                                    ' scaled by the HQ share, plus the objective
                                                    ' distance, six times the ratio score and nine times
                                                    ' the supply score.
                                                    For o = 0 To distanceScore.Counter
                                                        distanceScore.Weight(o) += 2 * distanceScore.Weight(o)
                                                        distanceScore.Weight(o) = CInt(distanceScore.Weight(o) * hqShare.Weight(hqShare.FindNr(distanceScore.Id(o), -1, -1, -1, -1, -1)) / 100)
                                                        distanceScore.Weight(o) += objectiveDistance.Weight(objectiveDistance.FindNr(distanceScore.Id(o), -1, -1, -1, -1, -1))
                                                        distanceScore.Weight(o) += 6 * ratioScore.Weight(ratioScore.FindNr(distanceScore.Id(o), -1, -1, -1, -1, -1))
                                                        distanceScore.Weight(o) += 9 * supplyScore.Weight(o)
                                                    Next
                                                    distanceScore.Percentify()

                                                    ' A sub short of its objective-weighted share of
                                                    ' assigned power gets a deduction. With 2 real subs
                                                    ' the base share is 50; with 3 objectives in all and
                                                    ' 1 here it becomes 150, and a power share of 40
                                                    ' subtracts 100 * 110 / 150 = 73.
                                                    objTotal = 0
                                                    If subList.Counter > 1 Then
                                                        For o = 0 To subList.Counter - 1
                                                            objTotal += subList.Data5(o)
                                                        Next
                                                        For o = 0 To subList.Counter - 1
                                                            shareWanted = CInt(100 / subList.Counter)
                                                            listNr = distanceScore.FindNr(subList.Id(o), -1, -1, -1, -1, -1)
                                                            If listNr > -1 Then
                                                                objHere = subList.Data5(o)
                                                                ' Nothing is deducted until some power is assigned
                                                                ' or for subs without objectives, which avoids
                                                                ' dividing by zero.
                                                                If objHere > 0 And assignedPower > 0 Then
                                                                    powerShare = CInt(100 * subList.Data4(o) / assignedPower)
                                                                    shareWanted = CInt(shareWanted * objTotal / objHere)
                                                                    If powerShare < shareWanted And shareWanted > 0 Then
                                                                        distanceScore.Weight(listNr) -= CInt(100 * (shareWanted - powerShare) / shareWanted)
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If

                                                    ' After SortHighSpeed the sub at position 0 receives
                                                    ' the unit. Data4 and assignedPower grow by
                                                    ' groupPower once per group, guarded by
                                                    ' assignedFlag.
                                                    distanceScore.SortHighSpeed()
                                                    If distanceScore.Counter > -1 Then
                                                        assignedFlag = 0
                                                        For o = 0 To mainArea.unitCounter
                                                            hisId = mainArea.unitListHisID(o)
                                                            subPart = mainArea.unitListHisSubPart(o)
                                                            historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                                                            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                                                            ' With groupWhole, each resolvable subpart of the
                                                            ' same historical unit is listed under the chosen
                                                            ' sub; without it, just the current unit.
                                                            If (curHistorical = historical And unitNr > -1 And groupWhole) Or (Not groupWhole And curUnit = unitNr) Then
                                                                assignList.Add(distanceScore.Id(0), 1, unitNr, 0, 0, 0, 0, False, False)
                                                                objHere = subList.FindNr(distanceScore.Id(0), -1, -1, -1, -1, -1)
                                                                If assignedFlag = 0 Then
                                                                    subList.Data4(objHere) += groupPower
                                                                    assignedPower += groupPower
                                                                End If
                                                                assignedFlag = 1
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next

                            ' Picks the area tile with the lowest 100 + enemy power, multiplied by
                            ' 20, 10 or 5 by friendly supply band and halved on roads. Clearing
                            ' its sub mark keeps that tile with the main area.
                            bestValue = 9999999
                            objX = -1
                            objY = -1
                            For x = 0 To mapWidth
                                For y = 0 To mapHeight
                                    If state.sandAreaMatrix.Value(x, y) = mainArea.id Then
                                        tmp = 100 + enemyPower.Value(x, y)
                                        If ai.friendlySupplyMatrix.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            tmp *= 20
                                        ElseIf ai.friendlySupplyMatrix.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                            tmp *= 10
                                        ElseIf ai.friendlySupplyMatrix.Value(x, y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                            tmp *= 5
                                        End If
                                        If game.HandyFunctionsObj.HasHexRoad(x, y, 0) Then
                                            tmp = CInt(tmp / 2)
                                        End If
                                        If tmp < bestValue Then
                                            bestValue = tmp
                                            objX = x
                                            objY = y
                                        End If
                                    End If
                                Next
                            Next
                            If objX > -1 Then
                                subMatrix.Value(objX, objY) = 0
                            End If

                            ' create the sub-front areas
                            subNr = 0
                            For ap = 0 To subList.Counter
                                If subList.Weight(ap) < 3 Then
                                    subArea = New SandAreaClass
                                    ' The new sub area's id is one above the highest id in state
                                    ' at the moment of creation.
                                    subArea.id = state.GetHighestAreaId() + 1
                                    ' Units assigned to this sub move from the main area to the
                                    ' sub area and receive sandAISubfront and the sub's target:
                                    ' the path objective, or the border tile for extras.
                                    For o = 0 To assignList.Counter
                                        If assignList.Id(o) = subList.Id(ap) Then
                                            subArea.AddUnit(assignList.Data1(o))
                                            mainArea.removeUnr(assignList.Data1(o))
                                            game.Data.UnitObj(assignList.Data1(o)).sandAISubfront = subArea.id
                                            game.Data.UnitObj(assignList.Data1(o)).sandAItargetX = subList.Data1(ap)
                                            game.Data.UnitObj(assignList.Data1(o)).sandAItargetY = subList.Data2(ap)
                                        End If
                                    Next
                                    ' Objectives whose tile lies in this sub move across with
                                    ' their data1 value. Walking downward keeps the removals from
                                    ' disturbing indices still to be visited.
                                    For o = mainArea.objectiveCounter To 0 Step -1
                                        If subMatrix.Value(mainArea.objective(o).x, mainArea.objective(o).y) = subList.Id(ap) Then
                                            subArea.AddObjective(mainArea.objective(o).x, mainArea.objective(o).y)
                                            subArea.objective(subArea.objectiveCounter).data1 = mainArea.objective(o).data1
                                            mainArea.removeObjective(mainArea.objective(o).x, mainArea.objective(o).y)
                                        End If
                                    Next
                                    subArea.stance = mainArea.stance
                                    subArea.level = mainArea.level
                                    ' Names: weight 1 subs are LOA, weight 2 extras FLANK, and
                                    ' stage-1 extras GUARD. The short name appends the sub's list
                                    ' position plus one.
                                    subArea.name = mainArea.name & " Subfront #" & subList.Id(ap).ToString()
                                    If subList.Weight(ap) = 1 Then
                                        subArea.name = mainArea.name & " LOA #" & subList.Id(ap).ToString()
                                    End If
                                    If subList.Weight(ap) = 2 Then
                                        subArea.name = mainArea.name & " FLANK #" & subList.Id(ap).ToString()
                                    End If
                                    tmp = subInfo.FindData(subList.Id(ap), 3)
                                    If tmp = 1 Then
                                        subArea.name = mainArea.name & " GUARD #" & subList.Id(ap).ToString()
                                    End If
                                    subArea.shortname = mainArea.shortname & "." & (ap + 1).ToString()
                                    subArea.stance = mainArea.stance
                                    subArea.priority = mainArea.priority
                                    subArea.subFrontForId = mainArea.id
                                    subNr += 1
                                    subArea.subFrontNr = subNr
                                    state.AddArea(subArea)

                                    ' Counts tiles with units in the sub. Enemy tiles count 1 plus
                                    ' UnitCounter, split by raw enemy supply beyond or within the
                                    ' 25% range; own units of this sub are split by friendly
                                    ' supply.
                                    enemyNear = 0
                                    enemyFar = 0
                                    ownNear = 0
                                    ownFar = 0
                                    For x = 0 To mapWidth
                                        For y = 0 To mapHeight
                                            If state.sandAreaMatrix.Value(x, y) = mainArea.id AndAlso subMatrix.Value(x, y) = subList.Id(ap) Then
                                                state.sandAreaMatrix.Value(x, y) = subArea.id
                                                If game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                                                    If owner.Value(x, y) = 2 Then
                                                        If enemySupplyOrig.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                            enemyFar += 1 + game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                                        Else
                                                            enemyNear += 1 + game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                                        End If
                                                    Else
                                                        For o = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                                            otherUnit = game.Data.MapObj(0).HexObj(x, y).UnitList(o)
                                                            If game.Data.UnitObj(otherUnit).sandAISubfront = subArea.id Then
                                                                If ai.friendlySupplyMatrix.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                                    ownFar += 1
                                                                Else
                                                                    ownNear += 1
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Next
                                    ' If the far enemy count exceeds twice the near count, stances
                                    ' 4 to 6 drop by 3. Otherwise, own far units at least twice
                                    ' the near ones set stance 9; with no own units counted, 0 >=
                                    ' 0 holds and stance 9 is set.
                                    If enemyFar > enemyNear * 2 Then
                                        If subArea.stance >= 4 And subArea.stance <= 6 Then
                                            subArea.stance = subArea.stance - 3
                                        End If
                                    ElseIf ownFar >= ownNear * 2 Then
                                        subArea.stance = 9
                                    End If
                                Else
                                    ' The reserve does not become an area: its units stay in the
                                    ' main area and receive the reserve's target of (0, 0).
                                    For o = 0 To assignList.Counter
                                        If assignList.Id(o) = subList.Id(ap) Then
                                            game.Data.UnitObj(assignList.Data1(o)).sandAItargetX = subList.Data1(ap)
                                            game.Data.UnitObj(assignList.Data1(o)).sandAItargetY = subList.Data2(ap)
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            ' Stores the split layout; sandState itself is not replaced by it.
            subFrontState = state.Clone()
        End If

        'execute movement / prepare movement execution
        game.EventRelatedObj.ExecClearMatrix(game.DC2AIObj.VAR_ZONES_AREASLOT, 0, 0, 0, "")
        ' The AI's zone slot is cleared, and its strength, retreat, superfront and zone matrices
        ' are recreated at full map size before fronts are added.
        game.DC2AIObj.VAR_MATRIX_STRENGTH = New AIMatrix(game.DC2AIObj, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)
        game.DC2AIObj.VAR_MATRIX_RETREAT = New AIMatrix(game.DC2AIObj, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)
        game.DC2AIObj.VAR_MATRIX_SUPERFRONT = New AIMatrix(game.DC2AIObj, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)
        game.DC2AIObj.VAR_MATRIX_ZONES = New AIMatrix(game.DC2AIObj, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)

        ' targets keeps per area id the tile with the highest score of 10 + 10 per road + 100 per
        ' VP; two roads and 1 VP give 130. The arrays reach 100 past the highest area id.
        ReDim targetScore(state.GetHighestAreaId() + 100)
        ReDim targets(state.GetHighestAreaId() + 100)

        ' owner is rebuilt with the same coding as before.
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If map.HexObj(x, y).Regime = data.Turn Then
                    owner.Value(x, y) = 1
                ElseIf map.HexObj(x, y).Regime > -1 Then
                    If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                        owner.Value(x, y) = 2
                    Else
                        owner.Value(x, y) = 0
                    End If
                Else
                    owner.Value(x, y) = 0
                End If
                If state.sandAreaMatrix.Value(x, y) > 0 Then
                    tmp = state.sandAreaMatrix.Value(x, y)
                    tmp2 = 10
                    tmp2 += game.HandyFunctionsObj.HexRoadCount(x, y, 0) * 10
                    tmp2 += 100 * game.Data.MapObj(0).HexObj(x, y).VP
                    If tmp2 > targetScore(tmp) Then
                        targetScore(tmp) = tmp2
                        targets(tmp).x = x
                        targets(tmp).y = y
                        targets(tmp).onmap = True
                    End If
                End If
            Next
        Next

        ' frontMatrix starts as the area ids, with negative values clamped to 0. enemyArea marks
        ' enemy tiles and, through the next loop, every objective tile; ownNoFront marks own tiles
        ' outside areas.
        game.DC2AIObj.frontMatrix = New AIMatrix(game.DC2AIObj)
        enemyArea = New AIMatrix(game.DC2AIObj)
        ownArea = New AIMatrix(game.DC2AIObj)
        ownNoFront = New AIMatrix(game.DC2AIObj)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If state.sandAreaMatrix.Value(x, y) < 0 Then
                    state.sandAreaMatrix.Value(x, y) = 0
                End If
                game.DC2AIObj.frontMatrix.Value(x, y) = state.sandAreaMatrix.Value(x, y)
                If owner.Value(x, y) = 2 Then
                    enemyArea.Value(x, y) = 1
                End If
                If owner.Value(x, y) = 1 Then
                    ownArea.Value(x, y) = 1
                End If
                If owner.Value(x, y) = 1 AndAlso game.DC2AIObj.frontMatrix.Value(x, y) = 0 Then
                    ownNoFront.Value(x, y) = 1
                End If
            Next
        Next
        For t = 0 To state.sandAreaCounter
            For ap = 0 To state.sandArea(t).objectiveCounter
                enemyArea.Value(state.sandArea(t).objective(ap).x, state.sandArea(t).objective(ap).y) = 1
            Next
        Next
        ' enemyArea spreads up to 99 steps through own tiles outside areas and then 3 more;
        ' ownArea spreads 3. Front tiles that both did not reach are removed from frontMatrix.
        enemyArea.ExpandAndAddValueForAnyRegimeMask(99, ownNoFront, True, 9999, False)
        enemyArea.ExpandAndAddValueForAnyRegime(3, False, 9999, False)
        ownArea.ExpandAndAddValueForAnyRegime(3, False, 9999, False)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If enemyArea.Value(x, y) < 1 Or ownArea.Value(x, y) < 1 Then
                    game.DC2AIObj.frontMatrix.Value(x, y) = 0
                End If
            Next
        Next

        ' The log collects the front and unit listing and is written once after the fronts exist.
        ai.ClearLog()
        ai.AddLog("SAND_ExecuteDelegate")
        ai.AddLog("")

        ' One AIFront per area, starting from neutral defaults that the stance table overrides.
        For t = 0 To state.sandAreaCounter
            area = state.sandArea(t)
            front = New AIFront(game.DC2AIObj, 1)
            front.FrontID = area.id
            front.strengthModifier = 100
            front.UnitCountRatio = 1
            front.enemyPower = 100
            front.Stance = 3
            front.AverageStrength = 3
            front.OrigAverageStrength = 3
            front.sandUsage = True

            ' areaZone marks the area's tiles expanded 2 steps. When executing, units standing
            ' outside it get fronts of their own.
            areaZone = New AIMatrix(ai)
            areaZone.MapMatrix2import(state.sandAreaMatrix)
            areaZone.SetAllValuesNotValueXTo(0, front.FrontID)
            areaZone.SetValueXToValueY(front.FrontID, 1)
            areaZone.ExpandAndAddValueForAnyRegime(2, True, 9999, False)

            ' Stance table: 1 to 3 keep front stance 3 with strength 5, 4.6 and 4; 4 and 0 give
            ' stance 2 at 3.5; 5 and 6 give stance 2 at 3 and 2, and 6 also lowers the unit ratio
            ' to 0.75. 7 gives stance 1; 8 and 9 give stance 4 at 1.5, 9 with front type 12. 21
            ' and 31 give type 10 aimed at the area's best target tile.
            If area.stance = 1 Then
                front.Stance = 3
                front.AverageStrength = 5
            ElseIf area.stance = 2 Then
                front.Stance = 3
                front.AverageStrength = 4.6F
            ElseIf area.stance = 3 Then
                front.Stance = 3
                front.AverageStrength = 4
            ElseIf area.stance = 4 Or area.stance = 0 Then
                front.Stance = 2
                front.AverageStrength = 3.5F
            ElseIf area.stance = 5 Then
                front.Stance = 2
                front.AverageStrength = 3
            ElseIf area.stance = 6 Then
                front.Stance = 2
                front.AverageStrength = 2
                front.UnitCountRatio = 0.75F
            ElseIf area.stance = 7 Then
                front.Stance = 1
                front.AverageStrength = 2
            ElseIf area.stance = 8 Then
                front.Stance = 4
                front.AverageStrength = 1.5F
            ElseIf area.stance = 9 Then
                front.FrontType = 12
                front.Stance = 4
                front.AverageStrength = 1.5F
            ElseIf area.stance = 21 Or area.stance = 31 Then
                front.FrontType = 10
                front.Stance = 2
                front.targetX = targets(front.FrontID).x
                front.targetY = targets(front.FrontID).y
            End If
            ' The chosen strength is also kept as the original value.
            front.OrigAverageStrength = front.AverageStrength

            ai.AddLog("")
            ai.AddLog("Front ID#" & area.id.ToString() & ", Stance: " & area.stance.ToString())

            ' Units that no longer resolve are dropped from the area before front assignment,
            ' walking from the end of the list.
            For ap = area.unitCounter To 0 Step -1
                hisId = area.unitListHisID(ap)
                subPart = area.unitListHisSubPart(ap)
                historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                curUnit = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                If curUnit = -1 Then
                    area.removeUnr(hisId, subPart)
                End If
            Next

            For ap = 0 To area.unitCounter
                hisId = area.unitListHisID(ap)
                subPart = area.unitListHisSubPart(ap)
                historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                curUnit = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                ' Only when executing, a non-HQ unit outside the zone gets a one-unit front.
                ' Beyond the 25% supply range it is an escape front (type 12, stance 4); otherwise
                ' it is a reserve front (type 2) aimed at this area.
                If curUnit > -1 AndAlso Not game.Data.UnitObj(curUnit).IsHQ Then
                    tmp = areaZone.Value(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y)
                    If tmp < 1 And setReadyForExecute Then
                        If ai.friendlySupplyMatrix.Value(game.Data.UnitObj(curUnit).X, game.Data.UnitObj(curUnit).Y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            escapeFront = New AIFront(ai, 12)
                            escapeFront.Stance = 4
                            escapeFront.AddUnit(curUnit)
                            ' Front id = highest area id + historical * 10 + subpart; highest 500,
                            ' historical 37 and subpart 2 give 872. Setting curUnit to -1 keeps
                            ' the unit out of the area front.
                            escapeFront.FrontID = state.GetHighestAreaId() + (game.Data.UnitObj(curUnit).Historical * 10 + subPart)
                            game.DC2AIObj.masterPlan.AddFront(escapeFront, True)
                            game.Data.UnitObj(curUnit).AIGroup = escapeFront.FrontID
                            ai.AddLog("-" & game.Data.UnitObj(curUnit).Name & " [[ ESCAPE FRONT added ]]")
                            curUnit = -1
                        Else
                            reserveFront = New AIFront(ai, 2)
                            reserveFront.AddUnit(curUnit)
                            reserveFront.FrontID = state.GetHighestAreaId() + (game.Data.UnitObj(curUnit).Historical * 10 + subPart)
                            reserveFront.TargetFrontID = area.id
                            game.DC2AIObj.masterPlan.AddFront(reserveFront, True)
                            game.Data.UnitObj(curUnit).AIGroup = reserveFront.FrontID
                            ai.AddLog("-" & game.Data.UnitObj(curUnit).Name & " [[ RESERVE FRONT moving in ]]")
                            curUnit = -1
                        End If
                    End If
                End If
                If curUnit > -1 Then
                    If Not game.Data.UnitObj(curUnit).IsHQ Then
                        ' Category 2 units join as artillery except on type 12 fronts. HQs are
                        ' logged but not added, yet each resolved unit, HQ or not, gets AIGroup
                        ' set to the front id.
                        If game.Data.UnitObj(curUnit).TempCategory = 2 And Not front.FrontType = 12 Then
                            front.AddArtUnit(curUnit)
                            ai.AddLog("-" & game.Data.UnitObj(curUnit).Name & " (artillery)")
                        Else
                            front.AddUnit(curUnit)
                            ai.AddLog("-" & game.Data.UnitObj(curUnit).Name & " (reg)")
                        End If
                    Else
                        ai.AddLog("-" & game.Data.UnitObj(curUnit).Name & " (is HQ, but not included in actual unitList)")
                    End If
                    game.Data.UnitObj(curUnit).AIGroup = front.FrontID
                End If
            Next

            For ap = 0 To area.objectiveCounter
                front.AddObjective(area.objective(ap))
            Next
            game.DC2AIObj.masterPlan.AddFront(front, False)
        Next

        ' Recomputed for each master plan front: FrontHexes counts its border tiles, and
        ' enemyPower sums units on its non-own tiles within ownDistance 4. Units on such tiles at
        ' any distance feed the average.
        For t = 0 To game.DC2AIObj.masterPlan.Counter
            planFront = game.DC2AIObj.masterPlan.Front(t)
            planFront.enemyPower = 0
            planFront.FrontHexes = 0
            planFront.addedFictivePower = 0
            enemyPowerSum = 0
            enemyCount = 0
            For x = 0 To mapWidth
                For y = 0 To mapHeight
                    If state.sandAreaMatrix.Value(x, y) = planFront.FrontID Then
                        If frontBorder.Value(x, y) = 1 Then
                            planFront.FrontHexes += 1
                        End If
                        If owner.Value(x, y) <> 1 AndAlso game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                            For ap = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                tmp = game.Data.MapObj(0).HexObj(x, y).UnitList(ap)
                                If ownDistance.Value(x, y) < 4 Then
                                    planFront.enemyPower += game.Data.UnitObj(tmp).TempUnitPowerAbs
                                End If
                                enemyPowerSum += game.Data.UnitObj(tmp).TempUnitPowerAbs
                                enemyCount += 1
                            Next
                        End If
                    End If
                Next
            Next
            ' addedFictivePower = average enemy unit power * sqrt(units.counter + 2): 900 over 3
            ' units averages 300, and units.counter 2 gives 600. UnitCountRatio = max(1,
            ' units.counter) / enemy unit count.
            If enemyCount > 0 Then
                avgPower = CInt(enemyPowerSum / enemyCount)
                avgPower = CInt(avgPower * Math.Sqrt(planFront.units.counter + 2))
                planFront.addedFictivePower = avgPower
                planFront.UnitCountRatio = CSng(Math.Max(1, planFront.units.counter) / enemyCount)
            End If
        Next

        ' The log is written under a name that tells execution from preparation and is then
        ' cleared.
        If setReadyForExecute Then
            ai.WriteLog("SAND_ExecuteDelegateEXEC")
        End If
        If Not setReadyForExecute Then
            ai.WriteLog("SAND_ExecuteDelegatePrep")
        End If
        ai.ClearLog()

        ' extendedMatrix receives the final area ids, sub areas included.
        game.DC2AIObj.extendedMatrix = New AIMatrix(game.DC2AIObj)
        game.DC2AIObj.extendedMatrix.MapMatrix2import(state.sandAreaMatrix)

        ' frontLine marks own front tiles that touch enemy tiles or non-front tiles. It is widened
        ' by VAR_FRONTLINE_DEPTH inside frontMatrix, front tiles outside it are removed, and the
        ' result is copied to frontlinesMatrix.
        frontLine = New AIMatrix(game.DC2AIObj)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If owner.Value(x, y) = 1 And game.DC2AIObj.frontMatrix.Value(x, y) > 0 Then
                    tmp = 0
                    For z = 1 To 6
                        tile = game.HandyFunctionsObj.HexNeighbour(x, y, 0, z)
                        If tile.onmap Then
                            If owner.Value(tile.x, tile.y) = 2 Then
                                tmp = 1
                            ElseIf game.DC2AIObj.frontMatrix.Value(tile.x, tile.y) < 1 Then
                                tmp = 1
                            End If
                        End If
                    Next
                    If tmp = 1 Then
                        frontLine.Value(x, y) = 1
                    End If
                End If
            Next
        Next
        frontLine.ExpandValueForAnyRegimeWithinMask(game.DC2AIObj.frontMatrix, game.DC2AIObj.VAR_FRONTLINE_DEPTH)
        game.DC2AIObj.frontMatrix.RemoveValuesByMask(frontLine, 0, -1)
        game.DC2AIObj.frontlinesMatrix = game.DC2AIObj.frontMatrix.Clone()
        ' Both supply matrices are rebuilt, replacing the modified enemy supply matrix used during
        ' planning. friendlyDistance is seeded with enemy tiles masked, grown up to 39 steps, and
        ' then masked on own tiles.
        game.DC2AIObj.MakeEnemySupplyMatrix()
        game.DC2AIObj.MakeFriendlySupplyMatrix()
        game.DC2AIObj.ProbablyOutOfSupply = New AIMatrix(game.DC2AIObj)
        game.DC2AIObj.probableOwner = owner.Clone()
        game.DC2AIObj.friendlyDistance = owner.Clone()
        game.DC2AIObj.friendlyDistance.RemoveValuesByMask(owner, 2, -1)
        game.DC2AIObj.friendlyDistance.ExpandAndAddValueForAnyRegime(39, False, 9999, False)
        game.DC2AIObj.friendlyDistance.RemoveValuesByMask(owner, 1, -1)

        If debug And setReadyForExecute Then
            ai.Screenshot("Sand_DC2Ai_frontMatrix", game.DC2AIObj.frontMatrix.Value, True, 0, 0)
        End If
        ' frontList receives a clone of the finished master plan.
        ai.frontList = ai.masterPlan.Clone()
        If debug And setReadyForExecute Then
            game.DC2AIObj.LogFronts("Sand_DC2Ai_FrontsLog")
        End If
    End Sub

    ''' <summary>
    ''' Redraws area tiles around objectives and HQ spots while keeping the area list and units. It
    ''' ranks objectives, picks an HQ spot per area, routes paths from objectives to those spots
    ''' inside each area's bounding box, and merges them with previous tiles. It then drops detached
    ''' pieces, grows areas over the map, adds objectives, trims areas holding guard objectives, and
    ''' finally rewrites sandAIGroup for own units.
    ''' </summary>
    Public Sub ReSetup(Optional ByVal directlyAfterAuto As Boolean = False)
        Init()
        ai.SetTempHexNeighbours()
        game.DC2AIObj.CustomCalls = New CustomDC2AICalls(game.DC2AIObj)
        game.DC2AIObj.SetVars()
        game.DC2AIObj.SetTemp()

        Dim areaPowerList, doneList, objectiveList, powerList, distanceList, regionList, removeList As SimpleList
        Dim areaMatrix, objectiveMatrix, supplyDistance, enemyDistance, owner, origAreas, hqSpot, highHqSpot As AIMatrix
        Dim minX(), maxX(), minY(), maxY(), sizeX(), sizeY() As Integer
        Dim x, y, x2, y2, nr, u, s, areaId, hisId, subPart, historical, unitNr As Integer
        Dim counter, value, highestId, pass, dir As Integer
        Dim mapWidth As Integer = map.MapWidth
        Dim mapHeight As Integer = map.MapHeight
        Dim oldAreas, conflict, spotMatrix, pathMatrix, pathMask, regionId As AIMatrix
        Dim state As SandStateClass
        Dim bestX, bestY, score, distance, maxEnemyDist, a2, o2, objX, objY, tmpDist As Integer
        Dim centerX, centerY, centerCount As Integer
        Dim areaDone() As Boolean
        Dim tile, neighbour, objective, nextTile, bestTile As Coordinate
        Dim area As SandAreaClass
        Dim bestDist, steps, regionCount As Integer
        Dim hasGuard, startFound As Boolean
        Dim bestSupply, hqX, ring As Integer
        Dim hqY As Integer
        Dim guardZone, guardDist, ownObjectives, pathMask2, reach As AIMatrix

        ' Refreshes fuzzy ownership before owner is built.
        game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn, False)

        owner = New AIMatrix(ai)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If map.HexObj(x, y).Regime = data.Turn Then
                    owner.Value(x, y) = 1
                ElseIf map.HexObj(x, y).Regime > -1 Then
                    If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                        owner.Value(x, y) = 2
                    Else
                        owner.Value(x, y) = 0
                    End If
                Else
                    owner.Value(x, y) = 0
                End If
            Next
        Next

        ' supplyDistance is 0 on own tiles and 999 elsewhere, then expanded as a friendly supply
        ' route; it ranks objectives by distance.
        supplyDistance = New AIMatrix(ai)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                supplyDistance.Value(x, y) = 999
                If owner.Value(x, y) = 1 Then
                    supplyDistance.Value(x, y) = 0
                End If
            Next
        Next
        supplyDistance.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, True, True, True, 9999, 4)

        ' state is the layout held by the current regime's sandAI. Objective placement and unit
        ' regrouping at the end use this object's sandState.
        state = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState

        ' areaPowerList sums TempUnitPower per area id.
        areaPowerList = New SimpleList
        For nr = 0 To state.sandAreaCounter
            area = state.sandArea(nr)
            If area.unitCounter > -1 Then
                For u = 0 To area.unitCounter
                    hisId = area.unitListHisID(u)
                    subPart = area.unitListHisSubPart(u)
                    historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                    unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                    If unitNr > -1 Then
                        areaPowerList.AddWeight(area.id, game.Data.UnitObj(unitNr).TempUnitPower, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            End If
            If area.objectiveCounter > -1 Then
                For u = area.objectiveCounter To 0 Step -1
                    objective = area.objective(u)
                    ' Guard objectives (data1 = 1) on hexes no longer held by the current regime
                    ' are dropped, walking from the end of the list.
                    If objective.data1 = 1 AndAlso game.Data.MapObj(0).HexObj(objective.x, objective.y).Regime <> game.Data.Turn Then
                        area.removeObjective(objective.x, objective.y)
                    End If
                Next
            End If
        Next

        ' rank the objectives by value, power of the area and distance
        objectiveList = New SimpleList
        powerList = New SimpleList
        distanceList = New SimpleList
        counter = 0
        For nr = 0 To state.sandAreaCounter
            area = state.sandArea(nr)
            If area.objectiveCounter > -1 Then
                For u = 0 To area.objectiveCounter
                    counter += 1
                    value = 1 + map.HexObj(area.objective(u).x, area.objective(u).y).VP
                    ' List ids are area id * 10000 + a running counter, so area 42 with counter 3
                    ' gives 420003. Data1 holds the area id and Data2/Data3 the objective tile.
                    objectiveList.Add(area.id * 10000 + counter, value, area.id, area.objective(u).x, area.objective(u).y, 0, 0, False, False)
                    value = 1 + areaPowerList.FindWeight(area.id, -1, -1, -1, -1, -1)
                    powerList.Add(area.id * 10000 + counter, value, area.id, area.objective(u).x, area.objective(u).y, 0, 0, False, False)
                    value = supplyDistance.Value(area.objective(u).x, area.objective(u).y)
                    distanceList.Add(area.id * 10000 + counter, value, area.id, area.objective(u).x, area.objective(u).y, 0, 0, False, False)
                Next
            End If
        Next
        ' VP and area power become percentages.
        objectiveList.Percentify()
        powerList.Percentify()
        ' Distances are replaced by rank: after the reverse sort, position nr gets Counter - nr,
        ' so 4 entries get 3, 2, 1 and 0 before percentifying.
        distanceList.ReverseSortHighSpeed(False)
        For nr = 0 To distanceList.Counter
            distanceList.Weight(nr) = distanceList.Counter - nr
        Next
        distanceList.Percentify()
        ' Final weight = (VP% + power%) * 100 / max(1, distance rank%); 20 and 30 with a rank of
        ' 10 give 500.
        For nr = 0 To objectiveList.Counter
            value = powerList.FindWeight(objectiveList.Id(nr), -1, -1, -1, -1, -1)
            objectiveList.Weight(nr) += value
            objectiveList.Weight(nr) *= 100
            value = distanceList.FindWeight(objectiveList.Id(nr), -1, -1, -1, -1, -1)
            objectiveList.Weight(nr) = CInt(objectiveList.Weight(nr) / Math.Max(1, value))
        Next
        objectiveList.ReverseSort()

        ' The first entry met for each area has its weight multiplied by 100 before the list is
        ' sorted again. areaDone is indexed by area id with a margin of 100000.
        ReDim areaDone(sandState.GetHighestAreaId() + 100000)
        For nr = 0 To objectiveList.Counter
            If Not areaDone(objectiveList.Data1(nr)) Then
                areaDone(objectiveList.Data1(nr)) = True
                objectiveList.Weight(nr) = objectiveList.Weight(nr) * 100
            End If
        Next
        objectiveList.ReverseSort()

        ' origAreas holds the stored original layout, created from the current matrix on first
        ' use. Non-own tiles and ids of areas that no longer exist are cleared.
        origAreas = New AIMatrix(ai)
        If IsNothing(state.sandAreaMatrixOrig) Then
            state.sandAreaMatrixOrig = state.sandAreaMatrix.Clone()
        End If
        origAreas.MapMatrix2import(state.sandAreaMatrixOrig)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If owner.Value(x, y) <> 1 Then
                    origAreas.Value(x, y) = 0
                End If
                If origAreas.Value(x, y) > 0 AndAlso IsNothing(state.FindArea(origAreas.Value(x, y))) Then
                    origAreas.SetValueXToValueY(origAreas.Value(x, y), 0)
                End If
            Next
        Next

        ' areaMatrix starts with only the objective tiles, marked by area id; objectiveMatrix
        ' keeps this seed for the path goal test.
        areaMatrix = New AIMatrix(ai)
        For nr = 0 To objectiveList.Counter
            area = state.FindArea(objectiveList.Data1(nr))
            x2 = objectiveList.Data2(nr)
            y2 = objectiveList.Data3(nr)
            areaMatrix.Value(x2, y2) = area.id
        Next
        objectiveMatrix = areaMatrix.Clone()

        ai.MakeFriendlySupplyMatrix()

        ' enemyDistance is built as in PrepareExecuteDelegate: distance from enemy tiles, used for
        ' HQ spots, boxes and guard zones.
        enemyDistance = owner.Clone()
        enemyDistance.RemoveValuesByMask(owner, 1, -1)
        enemyDistance.SetAllValuesHigherThenXTo(0, 1)
        enemyDistance.ExpandAndAddValueForAnyRegime(199, False, 9999, False)

        ' find a spot for the HQ of each area
        hqSpot = New AIMatrix(ai)
        highHqSpot = New AIMatrix(ai)
        doneList = New SimpleList
        ' doneList allows one spot per area id. The spot is the lowest-scoring tile among the
        ' area's original own tiles that is close enough to the enemy and not already taken by a
        ' spot of the same group (level 5 or less, or 6 and above).
        For nr = 0 To state.sandAreaCounter
            area = state.sandArea(nr)
            If doneList.FindNr(area.id, -1, -1, -1, -1, -1) = -1 Then
                centerX = 0
                centerY = 0
                centerCount = 0
                For u = 0 To area.unitCounter
                    hisId = area.unitListHisID(u)
                    subPart = area.unitListHisSubPart(u)
                    historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                    unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                    If unitNr > -1 Then
                        centerX += game.Data.UnitObj(unitNr).X
                        centerY += game.Data.UnitObj(unitNr).Y
                        centerCount += 1
                        If area.level >= 7 Then
                            For s = 1 To 10
                                centerX += game.Data.UnitObj(unitNr).X
                                centerY += game.Data.UnitObj(unitNr).Y
                                centerCount += 1
                            Next
                        End If
                    End If
                Next
                ' Centre of the area's resolvable units, divided with integer rounding.
                If centerCount > 0 Then
                    centerX = CInt(centerX / centerCount)
                    centerY = CInt(centerY / centerCount)
                End If

                value = 999999
                bestX = 0
                bestY = 0
                ' Areas of level 5 or less need enemyDistance under 14; higher levels have no
                ' practical limit.
                maxEnemyDist = 14
                If area.level > 5 Then maxEnemyDist = 999

                For x = 0 To mapWidth
                    For y = 0 To mapHeight
                        If origAreas.Value(x, y) = area.id And enemyDistance.Value(x, y) < maxEnemyDist And ((hqSpot.Value(x, y) < 1 And area.level <= 5) Or (highHqSpot.Value(x, y) < 1 And area.level >= 6)) Then
                            ' Lower is better: 200 + supply / 5, minus 2, 6 or 10 times sqrt(VP)
                            ' by level, minus roads, minus 3 per enemy distance up to 6, plus
                            ' 100/40/10/3 at enemy distance 1 to 4, plus max(50, 10 * distance to
                            ' centre). Supply 50, no VP, 2 roads, enemy distance 5 and centre
                            ' distance 3 give 243.
                            score = 200
                            score = CInt(score + ai.friendlySupplyMatrix.Value(x, y) / 5)
                            If area.level <= 5 And game.Data.MapObj(0).HexObj(x, y).VP > 0 Then
                                score -= 2 * CInt(Math.Sqrt(game.Data.MapObj(0).HexObj(x, y).VP))
                            End If
                            If area.level = 6 And game.Data.MapObj(0).HexObj(x, y).VP > 0 Then
                                score -= 6 * CInt(Math.Sqrt(game.Data.MapObj(0).HexObj(x, y).VP))
                            End If
                            If area.level >= 7 And game.Data.MapObj(0).HexObj(x, y).VP > 0 Then
                                score -= 10 * CInt(Math.Sqrt(game.Data.MapObj(0).HexObj(x, y).VP))
                            End If
                            score -= game.HandyFunctionsObj.HexRoadCount(x, y, 0)
                            score -= 3 * Math.Min(6, enemyDistance.Value(x, y))
                            If enemyDistance.Value(x, y) = 1 Then score += 100
                            If enemyDistance.Value(x, y) = 2 Then score += 40
                            If enemyDistance.Value(x, y) = 3 Then score += 10
                            If enemyDistance.Value(x, y) = 4 Then score += 3
                            If centerCount > 0 Then
                                distance = game.HandyFunctionsObj.Distance(centerX, centerY, 0, x, y, 0, 24)
                                score += Math.Max(50, distance * 10)
                            End If
                            ' Only tiles that could beat the current best are checked against
                            ' other areas' objectives, which adds 1000, 600, 250, 100 or 60 at
                            ' distances 0 to 4.
                            If score < value Then
                                distance = 999
                                For a2 = 0 To state.sandAreaCounter
                                    If state.sandArea(a2).id <> area.id Then
                                        For o2 = 0 To state.sandArea(a2).objectiveCounter
                                            objX = state.sandArea(a2).objective(o2).x
                                            objY = state.sandArea(a2).objective(o2).y
                                            tmpDist = game.HandyFunctionsObj.Distance(objX, objY, 0, x, y, 0, 9999)
                                            If tmpDist < distance Then
                                                distance = tmpDist
                                            End If
                                        Next
                                    End If
                                Next
                                If distance < 5 Then
                                    If distance = 0 Then score += 1000
                                    If distance = 1 Then score += 600
                                    If distance = 2 Then score += 250
                                    If distance = 3 Then score += 100
                                    If distance = 4 Then score += 60
                                    If distance = 5 Then score += 20
                                End If
                                If score < value Then
                                    value = score
                                    bestX = x
                                    bestY = y
                                End If
                            End If
                        End If
                    Next
                Next
                ' An area with no tile scoring under 9999 gets no spot and is not marked done.
                If value < 9999 Then
                    doneList.AddWeight(area.id, 1, 0, 0, 0, 0, 0, True, False, False)
                    If area.level <= 5 Then
                        hqSpot.Value(bestX, bestY) = area.id
                    Else
                        highHqSpot.Value(bestX, bestY) = area.id
                    End If
                End If
            End If
        Next

        ' Low-level spots grow one step, one step along roads and one more step, then are clipped
        ' to their own original area. High-level spots grow one step without clipping.
        hqSpot.ExpandValueForAnyRegime(1, -1, False)
        hqSpot.ExpandValueForAnyRegimeOverRoadOnly(1, 1, -1)
        hqSpot.ExpandValueForAnyRegime(1, -1, False)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If hqSpot.Value(x, y) > 0 And Not hqSpot.Value(x, y) = origAreas.Value(x, y) Then
                    hqSpot.Value(x, y) = 0
                End If
            Next
        Next
        highHqSpot.ExpandValueForAnyRegime(1, -1, False)

        ' bounding boxes of the areas
        highestId = state.GetHighestAreaId()
        ReDim minX(highestId + 1)
        ReDim maxX(highestId + 1)
        ReDim minY(highestId + 1)
        ReDim maxY(highestId + 1)
        ReDim sizeX(highestId + 1)
        ReDim sizeY(highestId + 1)
        ' Boxes start inverted (min at the map edge, max 0) so that the first tile sets both
        ' bounds. They cover own tiles within enemyDistance under 10 plus the area's objectives,
        ' then grow by 10 and are clipped to the map.
        For nr = 0 To highestId
            minX(nr) = mapWidth
            maxX(nr) = 0
            minY(nr) = mapHeight
            maxY(nr) = 0
            sizeX(nr) = 0
            sizeY(nr) = 0
        Next
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If state.sandAreaMatrix.Value(x, y) > 0 Then
                    areaId = state.sandAreaMatrix.Value(x, y)
                    If (areaId > 0 And areaId <= highestId) AndAlso owner.Value(x, y) = 1 AndAlso enemyDistance.Value(x, y) < 10 Then
                        If x < minX(areaId) Then minX(areaId) = x
                        If y < minY(areaId) Then minY(areaId) = y
                        If x > maxX(areaId) Then maxX(areaId) = x
                        If y > maxY(areaId) Then maxY(areaId) = y
                    End If
                End If
            Next
        Next
        ' Each objective widens its area's box, so a pathed area's box contains at least its
        ' objective tile.
        For nr = 0 To objectiveList.Counter
            area = state.FindArea(objectiveList.Data1(nr))
            x2 = objectiveList.Data2(nr)
            y2 = objectiveList.Data3(nr)
            areaId = area.id
            If x2 < minX(areaId) Then minX(areaId) = x2
            If y2 < minY(areaId) Then minY(areaId) = y2
            If x2 > maxX(areaId) Then maxX(areaId) = x2
            If y2 > maxY(areaId) Then maxY(areaId) = y2
        Next
        For nr = 1 To highestId
            minX(nr) = minX(nr) - 10
            maxX(nr) = maxX(nr) + 10
            If minX(nr) < 0 Then minX(nr) = 0
            If maxX(nr) > mapWidth Then maxX(nr) = mapWidth
            minY(nr) = minY(nr) - 10
            maxY(nr) = maxY(nr) + 10
            If minY(nr) < 0 Then minY(nr) = 0
            If maxY(nr) > mapHeight Then maxY(nr) = mapHeight
            sizeX(nr) = maxX(nr) - minX(nr)
            sizeY(nr) = maxY(nr) - minY(nr)
        Next

        ' connect the objectives with the HQ spots of their areas
        For pass = 1 To 2
            For nr = 0 To objectiveList.Counter
                area = state.FindArea(objectiveList.Data1(nr))
                objX = objectiveList.Data2(nr)
                objY = objectiveList.Data3(nr)
                ' Pass 2 handles stance 21 and above: if the objective is own, the area gives up
                ' its HQ spots and original tiles and takes the objective plus one ring.
                If area.stance >= 21 And pass = 2 Then
                    If owner.Value(objX, objY) = 1 Then
                        spotMatrix = New AIMatrix(ai)
                        spotMatrix.Value(objX, objY) = 1
                        spotMatrix.ExpandValueForAnyRegime(1, -1, False)
                        For x = 0 To mapWidth
                            For y = 0 To mapHeight
                                If highHqSpot.Value(x, y) = area.id AndAlso area.level <= 5 Then
                                    highHqSpot.Value(x, y) = 0
                                End If
                                If hqSpot.Value(x, y) = area.id Then
                                    hqSpot.Value(x, y) = 0
                                End If
                                If origAreas.Value(x, y) = area.id Then
                                    origAreas.Value(x, y) = 0
                                End If
                                If spotMatrix.Value(x, y) > 0 Then
                                    areaMatrix.Value(x, y) = area.id
                                End If
                            Next
                        Next
                    End If
                ElseIf area.stance < 21 And pass = 1 Then
                    ' Pass 1 builds a local distance field over the area's box, offset by minX and
                    ' minY and seeded at the objective. The mask blocks tiles claimed by other
                    ' areas' paths or objectives and by other areas' HQ spots.
                    pathMatrix = New AIMatrix(ai, sizeX(area.id), sizeY(area.id), minY(area.id), minX(area.id))
                    pathMatrix.SetAllValuesTo(9999)
                    pathMatrix.Value(objX - minX(area.id), objY - minY(area.id)) = 0
                    pathMask = New AIMatrix(ai, sizeX(area.id), sizeY(area.id), minY(area.id), minX(area.id))
                    For x = 0 To sizeX(area.id)
                        For y = 0 To sizeY(area.id)
                            x2 = minX(area.id) + x
                            y2 = minY(area.id) + y
                            pathMask.Value(x, y) = 1
                            If owner.Value(x2, y2) = 1 And origAreas.Value(x2, y2) > 0 And Not origAreas.Value(x2, y2) = area.id Then
                                pathMask.Value(x, y) = 1
                            End If
                            If areaMatrix.Value(x2, y2) > 0 And Not areaMatrix.Value(x2, y2) = area.id Then
                                pathMask.Value(x, y) = 0
                            End If
                            If hqSpot.Value(x2, y2) > 0 And Not hqSpot.Value(x2, y2) = area.id Then
                                pathMask.Value(x, y) = 0
                            End If
                        Next
                    Next
                    pathMatrix.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed_WithMask(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, pathMask, True, True, True, 9999, 4, 5, -1, False)

                    ' The goal is the nearest tile already in this area (its HQ spot or earlier
                    ' path tiles), excluding its own objective tiles unless they are also its HQ
                    ' spot.
                    bestDist = 9999
                    For x = 0 To sizeX(area.id)
                        For y = 0 To sizeY(area.id)
                            x2 = minX(area.id) + x
                            y2 = minY(area.id) + y
                            value = 0
                            If hqSpot.Value(x2, y2) = area.id Then value = 1
                            If areaMatrix.Value(x2, y2) = area.id Then value = 1
                            If objectiveMatrix.Value(x2, y2) = area.id AndAlso hqSpot.Value(x2, y2) <> area.id Then value = 0
                            If value = 1 AndAlso pathMatrix.Value(x, y) < bestDist Then
                                bestDist = pathMatrix.Value(x, y)
                                bestTile.x = x2
                                bestTile.y = y2
                            End If
                        Next
                    Next

                    ' Walks downhill to the objective, painting the area id; neighbours are tested
                    ' against the box in local coordinates, with the same 300-step guard.
                    steps = 0
                    If bestDist < 9999 Then
                        tile.onmap = True
                        tile.x = bestTile.x
                        tile.y = bestTile.y
                        Do While tile.onmap
                            areaMatrix.Value(tile.x, tile.y) = area.id
                            value = pathMatrix.Value(tile.x - minX(area.id), tile.y - minY(area.id))
                            nextTile.onmap = False
                            For dir = 1 To 6
                                neighbour = game.HandyFunctionsObj.HexNeighbour(tile.x, tile.y, 0, dir)
                                If neighbour.onmap AndAlso (neighbour.x - minX(area.id) >= 0 And neighbour.x - minX(area.id) <= sizeX(area.id)) AndAlso (neighbour.y - minY(area.id) >= 0 And neighbour.y - minY(area.id) <= sizeY(area.id)) AndAlso pathMatrix.Value(neighbour.x - minX(area.id), neighbour.y - minY(area.id)) < value Then
                                    value = pathMatrix.Value(neighbour.x - minX(area.id), neighbour.y - minY(area.id))
                                    nextTile = neighbour
                                End If
                            Next
                            tile = nextTile
                            steps += 1
                            If steps > 299 Then
                                MsgBox("Error in Re-Setup")
                                Exit Do
                            End If
                        Loop
                    End If
                End If
            Next
        Next

        ' Conflicts are own tiles whose original area differs from a newly painted area. They are
        ' widened one step and old ids are dropped there; old ids then fill unpainted tiles, and
        ' HQ spots override, high-level spots last.
        oldAreas = origAreas.Clone()
        conflict = New AIMatrix(ai)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                conflict.Value(x, y) = 0
                If origAreas.Value(x, y) > 0 AndAlso (Not origAreas.Value(x, y) = areaMatrix.Value(x, y) And areaMatrix.Value(x, y) > 0) AndAlso owner.Value(x, y) = 1 Then
                    oldAreas.Value(x, y) = origAreas.Value(x, y)
                    conflict.Value(x, y) = 1
                End If
            Next
        Next
        conflict.ExpandAndAddValueForAnyRegime(1, False, 9999, False)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If conflict.Value(x, y) >= 1 Then
                    oldAreas.Value(x, y) = 0
                End If
                If oldAreas.Value(x, y) > 0 And areaMatrix.Value(x, y) = 0 Then
                    areaMatrix.Value(x, y) = oldAreas.Value(x, y)
                End If
                If hqSpot.Value(x, y) > 0 Then
                    areaMatrix.Value(x, y) = hqSpot.Value(x, y)
                End If
            Next
        Next
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If highHqSpot.Value(x, y) > 0 Then
                    areaMatrix.Value(x, y) = highHqSpot.Value(x, y)
                End If
            Next
        Next

        ' remove the smaller separated parts of each area
        regionId = New AIMatrix(ai)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If areaMatrix.Value(x, y) > 0 Then
                    ' Labels tile (x, y) as x * 1000 + y, so (12, 7) becomes 12007. The highest
                    ' label then spreads over connected tiles of the same area, leaving one label
                    ' per connected piece.
                    regionId.Value(x, y) = x * 1000 + y
                End If
            Next
        Next
        regionId.ExpandHighestValueForMatchingMask(areaMatrix, False, 9999)
        regionList = New SimpleList
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If regionId.Value(x, y) > 0 Then
                    ' regionList counts tiles per piece, with the area id in Data1. After the
                    ' reverse sort, an area with several pieces keeps its first listed piece and
                    ' the rest are cleared.
                    regionList.AddWeight(regionId.Value(x, y), 1, areaMatrix.Value(x, y), 0, 0, 0, 0, True, False, False)
                End If
            Next
        Next
        regionList.ReverseSortHighSpeed(False)
        removeList = New SimpleList
        For nr = 0 To state.sandAreaCounter
            area = state.sandArea(nr)
            value = 0
            regionCount = 0
            For u = 0 To regionList.Counter
                If regionList.Data1(u) = area.id Then
                    regionCount += 1
                    If regionCount >= 2 And value = 0 Then
                        value = u
                    End If
                End If
            Next
            If regionCount > 1 Then
                For u = 0 To regionList.Counter
                    If regionList.Data1(u) = area.id AndAlso u >= value Then
                        removeList.Add(regionList.Id(u), 1, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
            End If
        Next
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                For u = 0 To removeList.Counter
                    If regionId.Value(x, y) = removeList.Id(u) Then
                        areaMatrix.Value(x, y) = 0
                    End If
                Next
            Next
        Next

        ' Fills the map in stages: 7 steps over own tiles, 1 step anywhere, 1 along roads, then
        ' alternating growth into enemy tiles and along enemy roads, and finally up to 999 steps
        ' anywhere. The result becomes the new original layout.
        areaMatrix.ExpandValueForAnyRegimeSpecificMask(owner, 1, 7, -1, False)
        areaMatrix.ExpandValueForAnyRegime(1, -1, False)
        areaMatrix.ExpandValueForAnyRegimeOverRoadOnly(1, 1, -1)
        areaMatrix.ExpandValueForAnyRegimeSpecificMask(owner, 2, 5, -1, False)
        areaMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(owner, 2, 1, 2, -1)
        areaMatrix.ExpandValueForAnyRegimeSpecificMask(owner, 2, 1, -1, False)
        areaMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(owner, 2, 1, 2, -1)
        areaMatrix.ExpandValueForAnyRegimeSpecificMask(owner, 2, 1, -1, False)
        areaMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(owner, 2, 1, 3, -1)
        areaMatrix.ExpandValueForAnyRegimeSpecificMask(owner, 2, 2, -1, False)
        areaMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(owner, 2, 1, 6, -1)
        areaMatrix.ExpandValueForAnyRegimeSpecificMask(owner, 2, 999, -1, False)
        areaMatrix.ExpandValueForAnyRegime(999, -1, False)
        areaMatrix.MapMatrix2export(state.sandAreaMatrixOrig)

        ' Objectives are added to areas lacking them, using this object's sandState and the filled
        ' matrix.
        autoAddObjectviesToArea(sandState, areaMatrix, owner)

        ' cut back areas with guard objectives to what can be reached from the HQ spot
        For nr = 0 To state.sandAreaCounter
            ' Only areas with a guard objective and a stance above 3 are trimmed.
            area = state.sandArea(nr)
            hasGuard = False
            For u = 0 To area.objectiveCounter
                If area.objective(u).data1 = 1 Then
                    hasGuard = True
                End If
            Next
            If area.stance <= 3 Then hasGuard = False
            If hasGuard Then
                ' The anchor is the own area tile under the 50% supply range with the lowest
                ' supply value, halved on a non-guard objective, so 30 there counts as 15.
                bestSupply = 999999
                hqX = -1
                For x = 0 To mapWidth
                    For y = 0 To mapHeight
                        If (areaMatrix.Value(x, y) = area.id And owner.Value(x, y) = 1) AndAlso ai.friendlySupplyMatrix.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                            value = ai.friendlySupplyMatrix.Value(x, y)
                            For u = 0 To area.objectiveCounter
                                If area.objective(u).data1 <= 0 AndAlso (area.objective(u).x = x And area.objective(u).y = y) Then
                                    value = CInt(value / 2)
                                End If
                            Next
                            If value < bestSupply Then
                                bestSupply = value
                                hqX = x
                                hqY = y
                            End If
                        End If
                    Next
                Next

                If hqX > -1 Then
                    guardZone = New AIMatrix(ai)
                    guardDist = New AIMatrix(ai)
                    ownObjectives = New AIMatrix(ai)
                    ' guardZone starts at 1 on guard objectives, with their enemy distance in
                    ' guardDist; own objectives are marked separately.
                    For u = 0 To area.objectiveCounter
                        If area.objective(u).data1 = 1 Then
                            guardZone.Value(area.objective(u).x, area.objective(u).y) = 1
                            guardDist.Value(area.objective(u).x, area.objective(u).y) = enemyDistance.Value(area.objective(u).x, area.objective(u).y)
                        Else
                            ownObjectives.Value(area.objective(u).x, area.objective(u).y) = 1
                        End If
                    Next
                    ' Three rings grow the zone across river-free edges onto own tiles of the same
                    ' area where the neighbour is no closer to the enemy than the guard, the guard
                    ' sits at distance 0, or the neighbour holds an own objective. Ring numbers
                    ' reach 4.
                    For ring = 1 To 3
                        For x = 0 To mapWidth
                            For y = 0 To mapHeight
                                If guardZone.Value(x, y) = ring Then
                                    For dir = 1 To 6
                                        tile = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                                        If tile.onmap AndAlso (game.Data.MapObj(0).HexObj(x, y).RiverType(dir - 1) = -1 And guardZone.Value(tile.x, tile.y) < 1) AndAlso areaMatrix.Value(x, y) = areaMatrix.Value(tile.x, tile.y) AndAlso owner.Value(tile.x, tile.y) = 1 AndAlso (guardDist.Value(x, y) <= enemyDistance.Value(tile.x, tile.y) Or guardDist.Value(x, y) = 0 Or ownObjectives.Value(tile.x, tile.y) = 1) Then
                                            guardZone.Value(tile.x, tile.y) = guardZone.Value(x, y) + 1
                                            guardDist.Value(tile.x, tile.y) = guardDist.Value(x, y)
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Next

                    ' Reach is measured over the area outside the guard zone, with the anchor tile
                    ' passable.
                    pathMask2 = New AIMatrix(ai)
                    For x = 0 To mapWidth
                        For y = 0 To mapHeight
                            If areaMatrix.Value(x, y) = area.id Then
                                pathMask2.Value(x, y) = 1
                            End If
                            If guardZone.Value(x, y) > 0 Then
                                pathMask2.Value(x, y) = 0
                            End If
                            If hqX = x And hqY = y Then
                                pathMask2.Value(x, y) = 1
                            End If
                        Next
                    Next

                    reach = New AIMatrix(ai)
                    reach.SetAllValuesTo(9999)
                    ' Start points are own non-guard objectives outside the zone, or the anchor if
                    ' there is none.
                    startFound = False
                    For u = 0 To area.objectiveCounter
                        If area.objective(u).data1 <= 0 AndAlso owner.Value(area.objective(u).x, area.objective(u).y) = 1 AndAlso guardZone.Value(area.objective(u).x, area.objective(u).y) < 1 Then
                            startFound = True
                            reach.Value(area.objective(u).x, area.objective(u).y) = 0
                        End If
                    Next
                    If Not startFound Then
                        reach.Value(hqX, hqY) = 0
                    End If
                    reach.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed_WithMask(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, pathMask2, True, True, True, 9999, 4, 5, -1, False)
                    For x = 0 To mapWidth
                        For y = 0 To mapHeight
                            If areaMatrix.Value(x, y) = area.id Then
                                ' Area tiles that are neither in the guard zone nor reached under
                                ' 1000 + the 25% supply range are removed from the area.
                                If Not (reach.Value(x, y) < 1000 + ai.VAR_SUPPLY_25PERCENT_RANGE Or guardZone.Value(x, y) > 0) Then
                                    areaMatrix.Value(x, y) = 0
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next

        ' Writes the result into state's live matrix.
        areaMatrix.MapMatrix2export(state.sandAreaMatrix)

        ' Clears group and sub-front fields of own units, then rebuilds sandAIGroup from this
        ' object's sandState unit lists.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = game.Data.Turn Then
                game.Data.UnitObj(u).sandAIGroup = -1
                game.Data.UnitObj(u).sandAISubfront = -1
            End If
        Next
        For nr = 0 To sandState.sandAreaCounter
            area = sandState.sandArea(nr)
            If Not IsNothing(area) Then
                For u = 0 To area.unitCounter
                    hisId = area.unitListHisID(u)
                    subPart = area.unitListHisSubPart(u)
                    historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                    unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                    If unitNr > -1 Then
                        game.Data.UnitObj(unitNr).sandAIGroup = area.id
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges area2 into areaStay: relabels tiles in both the current and original matrices, copies
    ''' units and objectives, and removes area2 from sandState. sandAreaMatrixOrig has to exist.
    ''' </summary>
    Public Sub JoinArea(ByRef areaStay As SandAreaClass, ByRef area2 As SandAreaClass)
        Dim a, x, y As Integer

        Init()
        For x = 0 To sandState.sandAreaMatrix.Width
            For y = 0 To sandState.sandAreaMatrix.Height
                If sandState.sandAreaMatrix.Value(x, y) = area2.id Then
                    sandState.sandAreaMatrix.Value(x, y) = areaStay.id
                End If
                If sandState.sandAreaMatrixOrig.Value(x, y) = area2.id Then
                    sandState.sandAreaMatrixOrig.Value(x, y) = areaStay.id
                End If
            Next
        Next

        ' Units and objectives are copied from the last entry downward, and area2 is dropped
        ' afterwards.
        For a = area2.unitCounter To 0 Step -1
            areaStay.AddUnit(area2.unitListHisID(a), area2.unitListHisSubPart(a))
        Next
        For a = area2.objectiveCounter To 0 Step -1
            areaStay.AddObjective(area2.objective(a))
        Next
        sandState.RemoveArea(area2.id)
    End Sub

    ''' <summary>
    ''' Replaces an area with level-5-or-lower areas from a fresh AutoSetup that contain one of its
    ''' HQs. The current layout is saved, AutoSetup(5, True) builds a new one without joining, the
    ''' saved layout is put back minus the area, and the area's tiles are redistributed.
    ''' </summary>
    Public Sub SplitArea(ByRef area As SandAreaClass, ByVal hqNr As Integer)
        Init()
        Dim x, y, x2, y2, u, i As Integer
        Dim hisId, subPart, historical, unitNr As Integer
        Dim hqs As New SimpleList
        Dim mem As SandStateClass
        Dim state2 As SandStateClass
        Dim newArea As SandAreaClass

        For i = 0 To area.unitCounter
            hisId = area.unitListHisID(i)
            subPart = area.unitListHisSubPart(i)
            historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
            If unitNr > -1 AndAlso game.Data.UnitObj(unitNr).IsHQ Then
                hqs.Add(unitNr, 1, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        ' AutoSetup replaces sandState and resets the AI fields of the regime's units; mem
        ' restores the previous layout, but the unit field reset stays.
        mem = sandState.Clone()
        AutoSetup(5, True)
        state2 = sandState.Clone()
        sandState = mem
        sandState.RemoveArea(area.id)

        For x = 0 To sandState.sandAreaMatrix.Width
            For y = 0 To sandState.sandAreaMatrix.Height
                If sandState.sandAreaMatrix.Value(x, y) = area.id Then
                    u = state2.sandAreaMatrix.Value(x, y)
                    If u > 0 Then
                        newArea = state2.FindArea(u)
                        ' Candidates need level 5 or less and at least two unit entries
                        ' (unitCounter > 0), and must list one of the recorded HQs.
                        If Not IsNothing(newArea) AndAlso (newArea.level <= 5 And newArea.unitCounter > 0) Then
                            For i = 0 To hqs.Counter
                                If newArea.HasUnit(hqs.Id(i)) Then
                                    If IsNothing(sandState.FindArea(newArea.id)) Then
                                        sandState.AddArea(newArea)
                                    End If
                                    For x2 = 0 To sandState.sandAreaMatrix.Width
                                        For y2 = 0 To sandState.sandAreaMatrix.Height
                                            ' Only tiles of the old area that state2 gives to this
                                            ' new area move; they are zeroed in state2 so later
                                            ' tiles skip them. Tiles left unclaimed keep the
                                            ' removed area's id.
                                            If sandState.sandAreaMatrix.Value(x2, y2) = area.id AndAlso state2.sandAreaMatrix.Value(x2, y2) = newArea.id Then
                                                sandState.sandAreaMatrix.Value(x2, y2) = newArea.id
                                                sandState.sandAreaMatrixOrig.Value(x2, y2) = newArea.id
                                                state2.sandAreaMatrix.Value(x2, y2) = 0
                                            End If
                                        Next
                                    Next
                                    Exit For
                                End If
                            Next
                            ' The candidate is removed from state2 whether or not it matched, so
                            ' later tiles with its id find nothing.
                            state2.RemoveArea(newArea.id)
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh layout from HQs of type autoSetupLevel. Each own tile with units goes to the
    ''' HQ with the largest power there; claims grow and small neighbours merge, areas grow into
    ''' enemy ground over 40 rounds, higher HQs may get seed tiles, and shallow areas merge. One
    ''' SandAreaClass is made per surviving HQ, with its chain's units and a stance from front
    ''' strength; blockJoiningAreas skips both merge steps.
    ''' </summary>
    Public Sub AutoSetup(ByVal autoSetupLevel As Integer, Optional ByVal blockJoiningAreas As Boolean = False)
        Init()
        Dim pass As Integer
        Dim hqMatrixFull, hqMatrix, areaBase As AIMatrix
        Dim f As Integer
        Dim maxDepthBase(), maxDepth(), maxVP() As Integer
        Dim depthMatrix, powerMatrix As AIMatrix
        Dim round As Integer
        Dim enemyPower, borderMatrix, ownMarker, edge As AIMatrix
        Dim v, historical, hisId As Integer
        Dim hqPower() As Integer
        Dim u As Integer
        Dim mapWidth As Integer = map.MapWidth
        Dim mapHeight As Integer = map.MapHeight
        Dim x, y, dir, u2, u3, joinLimit, minDepth As Integer
        Dim neighbourList, areaList, extraList, hqList, frontList, spotList, hqGroupList As SimpleList
        Dim owner, areaIdMatrix, frontStrength, tempPower, edgeMask, edgeDistance As AIMatrix
        Dim power, unitNr, hqNr, hqType As Integer
        Dim tile As Coordinate
        Dim tmp, tmp2, tmp3, roadCount, listNr As Integer
        Dim keepId, dropId As Integer
        Dim areaId, areaNr, extra, range, frontSize As Integer
        Dim neighbourCount, neighbourFront As Integer
        Dim overRoad As Boolean
        Dim x2, y2, spotHq, spotType As Integer
        Dim area As SandAreaClass = Nothing
        Dim strengthSum, strengthCount As Integer
        Dim avgStrength As Single
        Dim tileX, tileY As Integer
        Dim include As Boolean

        game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn, False)

        ' Clears the AI group, sub-front, follow-up, fallback and target fields of own units
        ' before rebuilding.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = game.Data.Turn Then
                game.Data.UnitObj(u).AIGroup = -1
                game.Data.UnitObj(u).sandAIGroup = -1
                game.Data.UnitObj(u).sandAISubfront = -1
                game.Data.UnitObj(u).AIFollowup = -1
                game.Data.UnitObj(u).AIFallback = -1
                game.Data.UnitObj(u).sandAItargetX = -1
                game.Data.UnitObj(u).sandAItargetY = -1
            End If
        Next

        hqMatrix = New AIMatrix(ai)
        owner = New AIMatrix(ai)
        ownMarker = New AIMatrix(ai)
        ReDim hqPower(game.Data.UnitCounter)

        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If map.HexObj(x, y).Regime = data.Turn Then
                    owner.Value(x, y) = 1
                    ownMarker.Value(x, y) = 2
                ElseIf map.HexObj(x, y).Regime > -1 Then
                    If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                        owner.Value(x, y) = 2
                    Else
                        owner.Value(x, y) = 0
                    End If
                Else
                    owner.Value(x, y) = 0
                End If

                ' Each unit counts for its HQ, or for itself when it is an HQ or has none; only
                ' HQs of type autoSetupLevel count. hqPower accumulates per HQ across tiles and
                ' later decides who keeps a merged area.
                If map.HexObj(x, y).UnitCounter > -1 AndAlso map.HexObj(x, y).Regime = data.Turn Then
                    hqList = New SimpleList
                    For u = 0 To map.HexObj(x, y).UnitCounter
                        unitNr = map.HexObj(x, y).UnitList(u)
                        hqNr = unitNr
                        If Not data.UnitObj(hqNr).IsHQ AndAlso data.UnitObj(hqNr).HQ > -1 Then
                            hqNr = data.UnitObj(hqNr).HQ
                        End If
                        historical = data.UnitObj(hqNr).Historical
                        If historical > -1 Then
                            hqType = data.HistoricalUnitObj(historical).Type
                            If hqType = autoSetupLevel Then
                                power = data.UnitObj(unitNr).TempUnitPowerAbs
                                hqList.AddWeight(hqNr, power, 0, 0, 0, 0, 0, True, False, False)
                                hqPower(hqNr) += power
                            End If
                        End If
                    Next
                    If hqList.Counter > 0 Then
                        hqList.ReverseSortHighSpeed(False)
                    End If
                    ' The HQ with the largest power on the tile claims it after the reverse sort.
                    If hqList.Counter > -1 Then
                        hqMatrix.Value(x, y) = hqList.Id(0)
                    End If
                End If
            Next
        Next

        game.DC2AIObj.CustomCalls = New CustomDC2AICalls(game.DC2AIObj)
        game.DC2AIObj.SetVars()
        game.DC2AIObj.SetTemp()

        ' powerMatrix, enemyPower and frontStrength feed the stance computation when areas are
        ' created.
        powerMatrix = ai.SetMatrixUnitPower(False, False)

        ' edge marks borders between HQ claims; edge values on owner 0 and 3 tiles and on
        ' AI-blocked landscape are removed, and the result is expanded one step.
        edge = hqMatrix.DetectAndMakeEdgeMatrix(False)
        edge.RemoveValuesByMask(owner, 0, -1)
        edge.RemoveValuesByMask(owner, 3, -1)
        edge.RemoveValuesByLandscapeAIBlock(0)
        edge.ExpandAndAddValueForAnyRegime(1, False, 9999, False)

        enemyPower = ai.SetMatrixUnitPower(True, False)
        enemyPower = enemyPower.AverageValuesForAnyRegime(ai.VAR_FRONTLINE_DEPTH, False, False)
        powerMatrix = ai.SetMatrixUnitPower(False, False)
        powerMatrix = powerMatrix.AverageValuesForAnyRegime(ai.VAR_FRONTLINE_DEPTH, False, False)

        ' Own power away from the edge is averaged within own territory over 4 and over any regime
        ' over 6, and both are added to the averaged power.
        tempPower = ai.SetMatrixUnitPower(False, False)
        edgeMask = edge.Clone()
        edgeMask.ExpandSpecificValueForAnyRegime(1, 2, False)
        tempPower.RemoveValuesByMask(edgeMask, 1, -1)
        tempPower = tempPower.AverageValuesForSameRegime(4, owner, False, -1)
        powerMatrix.AddValue(tempPower, 1)
        tempPower = ai.SetMatrixUnitPower(False, False)
        tempPower.RemoveValuesByMask(edgeMask, 1, -1)
        tempPower = tempPower.AverageValuesForAnyRegime(6, False, False)
        powerMatrix.AddValue(tempPower, 1)

        ' frontStrength comes from the AI's front strength routine on these matrices, is smoothed
        ' twice and then filtered through the edge mask.
        frontStrength = ai.InitFrontlinesStrength(edge, enemyPower, powerMatrix, owner, ownMarker, True)
        frontStrength = frontStrength.AverageValuesForSameRegime(ai.VAR_FRONTLINE_DEPTH, owner, True, -1)
        frontStrength = frontStrength.AverageValuesForSameRegime(1, owner, True, -1)
        frontStrength.RemoveValuesByMask(edge, 0, 1000000)

        ' borderMatrix marks own tiles touching enemy tiles; depthMatrix grows from own tiles to
        ' give the depth values used for maxDepth.
        borderMatrix = New AIMatrix(ai)
        depthMatrix = New AIMatrix(ai)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If owner.Value(x, y) = 1 Then
                    depthMatrix.Value(x, y) = 1
                    For dir = 1 To 6
                        tile = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                        If tile.onmap AndAlso owner.Value(tile.x, tile.y) = 2 Then
                            borderMatrix.Value(x, y) = 1
                        End If
                    Next
                End If
            Next
        Next
        depthMatrix.ExpandAndAddValueForAnyRegime(999, True, 9999, False)

        ' HQ claims grow 3, 2 and 10 steps. hqMatrixFull keeps this, while hqMatrix drops border
        ' tiles so areas start behind the front.
        hqMatrix.ExpandValueForAnyRegime(3, -1, False)
        hqMatrix.ExpandValueForAnyRegime(2, -1, False)
        hqMatrix.ExpandValueForAnyRegime(10, -1, False)
        hqMatrixFull = hqMatrix.Clone()
        hqMatrix.SetAllValuesToWithMask(0, borderMatrix, 0)

        ' areaList counts tiles per HQ; neighbourList records pairs of touching HQ claims in Id
        ' and Data1.
        areaList = New SimpleList
        extraList = New SimpleList
        neighbourList = New SimpleList
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If hqMatrix.Value(x, y) > 0 Then
                    areaList.AddWeight(hqMatrix.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                    For dir = 1 To 6
                        tile = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                        If tile.onmap AndAlso (hqMatrix.Value(tile.x, tile.y) > 0 And Not hqMatrix.Value(tile.x, tile.y) = hqMatrix.Value(x, y)) Then
                            neighbourList.AddWeight(hqMatrix.Value(x, y), 1, hqMatrix.Value(tile.x, tile.y), 0, 0, 0, 0, True, True, False)
                        End If
                    Next
                End If
            Next
        Next

        ' joinLimit is a third of the average claim size, at least 1: 120 tiles over 4 HQs average
        ' 30 and give a limit of 10.
        tmp = CInt(Math.Ceiling(areaList.totalWeight() / Math.Max(1, areaList.Counter + 1)))
        joinLimit = CInt(Math.Ceiling(tmp / 3))
        If joinLimit < 1 Then joinLimit = 1

        ' HQs that appear only in the full matrix, because all their tiles were border tiles, go
        ' into extraList and get their tiles back later.
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If (hqMatrix.Value(x, y) < 1 And hqMatrixFull.Value(x, y) > 0) AndAlso areaList.FindNr(hqMatrixFull.Value(x, y), -1, -1, -1, -1, -1) = -1 Then
                    extraList.AddWeight(hqMatrixFull.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next
        Next

        ' join small neighbouring areas
        If Not blockJoiningAreas Then
            For u = 0 To areaList.Counter
                If areaList.Weight(u) <= joinLimit And areaList.Weight(u) > -1 Then
                    For u2 = 0 To areaList.Counter
                        If (areaList.Weight(u2) <= joinLimit And areaList.Weight(u2) > -1) AndAlso u <> u2 AndAlso (neighbourList.FindNr(areaList.Id(u), areaList.Id(u2), -1, -1, -1, -1) > -1 Or neighbourList.FindNr(areaList.Id(u2), areaList.Id(u), -1, -1, -1, -1) > -1) Then
                            keepId = 0
                            dropId = 0
                            ' The HQ with more accumulated power keeps the merged area. The
                            ' dropped entry gets weight -2 and Data5 = keeper, and entries that
                            ' pointed to the dropped HQ are redirected, so chains resolve to one
                            ' keeper.
                            If hqPower(areaList.Id(u)) >= hqPower(areaList.Id(u2)) Then
                                keepId = areaList.Id(u)
                                dropId = areaList.Id(u2)
                                areaList.Weight(u) += areaList.Weight(u2)
                                areaList.Weight(u2) = -2
                                areaList.Data5(u2) = keepId
                                For v = 0 To areaList.Counter
                                    If areaList.Data5(v) = dropId Then
                                        areaList.Data5(v) = keepId
                                    End If
                                Next
                            Else
                                keepId = areaList.Id(u2)
                                dropId = areaList.Id(u)
                                areaList.Weight(u2) += areaList.Weight(u)
                                areaList.Weight(u) = -2
                                areaList.Data5(u) = keepId
                                For v = 0 To areaList.Counter
                                    If areaList.Data5(v) = dropId Then
                                        areaList.Data5(v) = keepId
                                    End If
                                Next
                            End If
                            ' The dropped HQ's tiles are relabelled to the keeper.
                            hqMatrix.SetValueXToValueY(dropId, keepId)
                        End If
                    Next
                End If
            Next
        End If

        ' areaBase keeps the post-merge claims for depth measurement.
        areaBase = hqMatrix.Clone()
        areaList.SortHighSpeed()

        ' grow the areas into enemy territory
        For round = 1 To 40
            frontList = New SimpleList
            For x = 0 To mapWidth
                ' frontList counts per area the tiles touching unclaimed enemy tiles, counting 4
                ' when a road crosses the shared edge.
                For y = 0 To mapHeight
                    If hqMatrix.Value(x, y) > 0 Then
                        tmp = 0
                        roadCount = 0
                        For dir = 1 To 6
                            tile = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                            If tile.onmap AndAlso (owner.Value(tile.x, tile.y) = 2 And hqMatrix.Value(tile.x, tile.y) < 1) Then
                                tmp = 1
                                If data.MapObj(0).HexObj(x, y).RoadType(dir - 1) > -1 Then
                                    roadCount += 1
                                End If
                            End If
                        Next
                        If tmp > 0 Then
                            If roadCount > 0 Then
                                frontList.AddWeight(hqMatrix.Value(x, y), 4, 0, 0, 0, 0, 0, True, False, False)
                            Else
                                frontList.AddWeight(hqMatrix.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    End If
                Next
            Next
            frontList.SortHighSpeed()

            For f = 0 To frontList.Counter
                areaId = frontList.Id(f)
                areaNr = areaList.FindNr(areaId, -1, -1, -1, -1, -1)
                ' Merged-away areas (weight -2) do not grow.
                If areaList.Weight(areaNr) > 0 Then
                    extra = 0
                    ' range is 1 for rounds 1 to 9, 2 from round 10, and 5 at round 40. Even
                    ' rounds grow along roads, odd rounds over enemy tiles in general.
                    range = 1 + CInt(Math.Floor(round / 10))
                    overRoad = True
                    If (round + 2) Mod 2 > 0 Then overRoad = False
                    neighbourCount = 0
                    neighbourFront = 0
                    For u2 = 0 To neighbourList.Counter
                        If neighbourList.Id(u2) = areaId AndAlso frontList.FindWeight(neighbourList.Data1(u2), -1, -1, -1, -1, -1) > 0 Then
                            neighbourCount += 1
                            neighbourFront += frontList.FindWeight(neighbourList.Data1(u2), -1, -1, -1, -1, -1)
                        End If
                    Next
                    ' An area whose front is small next to the average of its growing neighbours
                    ' gets up to 4 extra steps. A front of 5 against an average of 20 is under a
                    ' third and gets 4; at round 12 that is 2 + 4 - 1 = 5 road steps.
                    neighbourFront = CInt(Math.Ceiling(neighbourFront / Math.Max(1, neighbourCount)))
                    frontSize = frontList.Weight(f)
                    If frontSize < neighbourFront / 3 Then
                        If Not overRoad Then extra = 4
                        If overRoad Then extra = 4
                    ElseIf frontSize < neighbourFront / 2.5 Then
                        If Not overRoad Then extra = 3
                        If overRoad Then extra = 3
                    ElseIf frontSize < neighbourFront / 2 Then
                        If Not overRoad Then extra = 3
                        If overRoad Then extra = 2
                    ElseIf frontSize < neighbourFront / 1.6 Then
                        If Not overRoad Then extra = 2
                        If overRoad Then extra = 1
                    ElseIf frontSize < neighbourFront / 1.35 Then
                        If Not overRoad Then extra = 1
                        If overRoad Then extra = 1
                    ElseIf frontSize < neighbourFront / 1.2 Then
                        If Not overRoad Then extra = 1
                        If overRoad Then extra = 1
                    ElseIf frontSize < neighbourFront / 1.1 Then
                        If Not overRoad Then extra = 1
                    Else
                        extra = 0
                    End If
                    If overRoad Then
                        hqMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(owner, 2, 1, range + extra - 1, areaId)
                    Else
                        hqMatrix.ExpandSpecificValueForAnyRegimeWithSpecificMask(owner, 2, areaId, range + extra - 1, True)
                    End If
                End If
            Next
        Next

        areaBase.ExpandValueForAnyRegimeOverRoadOnly(1, 999, -1)
        areaBase.ExpandValueForAnyRegime(999, -1, False)

        ' higher HQs get an area of their own
        If game.delegateHigherHQ > 0 Then
            ' With delegateHigherHQ set, each own HQ above autoSetupLevel claims the cheapest own
            ' tile in a 19 by 19 square around it whose current claimant is of the setup level or
            ' lower, or missing.
            For x = 0 To mapWidth
                For y = 0 To mapHeight
                    If owner.Value(x, y) = 1 AndAlso map.HexObj(x, y).UnitCounter > -1 Then
                        For u = 0 To map.HexObj(x, y).UnitCounter
                            unitNr = map.HexObj(x, y).UnitList(u)
                            historical = data.UnitObj(unitNr).Historical
                            If historical > -1 Then
                                hqType = data.HistoricalUnitObj(historical).Type
                                If hqType > autoSetupLevel Then
                                    spotList = New SimpleList
                                    For x2 = x - 9 To x + 9
                                        For y2 = y - 9 To y + 9
                                            If (x2 >= 0 And y2 >= 0 And x2 <= mapWidth And y2 <= mapHeight) AndAlso owner.Value(x2, y2) = 1 Then
                                                spotHq = hqMatrix.Value(x2, y2)
                                                spotType = -1
                                                If spotHq > 0 Then
                                                    tmp = game.Data.UnitObj(spotHq).Historical
                                                    If tmp > -1 Then
                                                        spotType = game.Data.HistoricalUnitObj(tmp).Type
                                                    End If
                                                End If
                                                If spotType <= autoSetupLevel Then
                                                    ' Cost is (distance + 1) * 100, divided by 10 on the
                                                    ' HQ's own tile: 10 there and 200 next door.
                                                    tmp = (game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999) + 1) * 100
                                                    If x = x2 And y = y2 Then
                                                        tmp = CInt(tmp / 10)
                                                    End If
                                                    spotList.Add(x2 * 1000 + y2, tmp, x2, y2, 0, 0, 0, True, False)
                                                End If
                                            End If
                                        Next
                                    Next
                                    If spotList.Counter > -1 Then
                                        spotList.SortHighSpeed()
                                        tmp = spotList.Data1(0)
                                        tmp2 = spotList.Data2(0)
                                        ' The single tile is set to the HQ's unit number, and the
                                        ' entry is added with Data1 = 1, which keeps it out of the
                                        ' depth merge.
                                        hqMatrix.Value(tmp, tmp2) = unitNr
                                        areaList.Add(unitNr, 1, 1, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End If

        ' Claims grow one step.
        hqMatrix.ExpandValueForAnyRegime(1, -1, False)

        ' Extra HQs get their full-matrix tiles back except tiles held by an HQ of type above 5.
        ' They are listed with Data2 = 1, which later sets stance 21.
        If extraList.Counter > -1 Then
            For u = 0 To extraList.Counter
                areaList.AddWeight(extraList.Id(u), 1, 0, 1, 0, 0, 0, True, False, False)
                For x = 0 To mapWidth
                    For y = 0 To mapHeight
                        If hqMatrixFull.Value(x, y) = extraList.Id(u) Then
                            tmp2 = 1
                            If hqMatrix.Value(x, y) > 0 Then
                                tmp3 = game.Data.UnitObj(hqMatrix.Value(x, y)).Historical
                                If tmp3 > -1 AndAlso game.Data.HistoricalUnitObj(tmp3).Type > 5 Then
                                    tmp2 = 0
                                End If
                            End If
                            If tmp2 = 1 Then
                                tmp = hqMatrixFull.Value(x, y)
                                hqMatrix.Value(x, y) = tmp
                            End If
                        End If
                    Next
                Next
            Next
        End If

        ' Remaining tiles are filled along roads and then everywhere.
        hqMatrix.ExpandValueForAnyRegimeOverRoadOnly(1, 999, -1)
        hqMatrix.ExpandValueForAnyRegime(999, -1, False)

        ' Arrays indexed by unit number: maxDepthBase from the post-merge claims, maxDepth from
        ' the final claims, and maxVP as the highest VP on enemy tiles of the claim.
        ReDim maxDepthBase(game.Data.UnitCounter)
        ReDim maxDepth(game.Data.UnitCounter)
        ReDim maxVP(game.Data.UnitCounter)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If areaBase.Value(x, y) > 0 Then
                    If depthMatrix.Value(x, y) > maxDepthBase(areaBase.Value(x, y)) Then
                        maxDepthBase(areaBase.Value(x, y)) = depthMatrix.Value(x, y)
                    End If
                End If
            Next
        Next
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If hqMatrix.Value(x, y) > 0 Then
                    If depthMatrix.Value(x, y) > maxDepth(hqMatrix.Value(x, y)) Then
                        maxDepth(hqMatrix.Value(x, y)) = depthMatrix.Value(x, y)
                    End If
                    If owner.Value(x, y) = 2 AndAlso game.Data.MapObj(0).HexObj(x, y).VP > maxVP(hqMatrix.Value(x, y)) Then
                        maxVP(hqMatrix.Value(x, y)) = game.Data.MapObj(0).HexObj(x, y).VP
                    End If
                End If
            Next
        Next

        ' minDepth = 0.75 * max(1, shorter map side / 20, 20% of the average depth of regular
        ' areas). A 200 by 100 map with average depth 30 gives max(5, 6) = 6, then CInt(4.5) = 4
        ' by banker's rounding.
        minDepth = 1
        tmp = 0
        tmp2 = 0
        For u = 0 To areaList.Counter
            If areaList.Weight(u) > 0 And areaList.Data1(u) < 1 Then
                tmp += maxDepth(areaList.Id(u))
                tmp2 += 1
            End If
        Next
        If tmp2 > 0 Then
            minDepth = Math.Max(Math.Max(1, CInt(Math.Min(map.MapWidth, map.MapHeight) / 20)), CInt(Math.Ceiling(tmp / tmp2) * 0.2))
        End If
        minDepth = CInt(minDepth * 0.75)
        ' Areas with no enemy VP count half their depth, which makes them more likely to merge.
        For u = 0 To game.Data.UnitCounter
            If maxDepth(u) > 0 AndAlso maxVP(u) < 1 Then
                maxDepth(u) = CInt(maxDepth(u) / 2)
            End If
        Next

        ' join areas which do not reach deep enough
        If Not blockJoiningAreas Then
            For u = 0 To areaList.Counter
                If areaList.Data1(u) < 1 And areaList.Weight(u) > 0 And maxDepth(areaList.Id(u)) < minDepth Then
                    tmp = -1
                    tmp2 = 999999
                    For u2 = 0 To neighbourList.Counter
                        ' The partner is the neighbouring regular area with the smallest weight *
                        ' 1000, divided by its base depth when it has depth. The stronger HQ
                        ' keeps, as in the first merge.
                        If neighbourList.Id(u2) = areaList.Id(u) AndAlso areaList.FindData(neighbourList.Data1(u2), 1) < 1 Then
                            tmp3 = areaList.FindWeight(neighbourList.Data1(u2), -1, -1, -1, -1, -1) * 1000
                            If maxDepth(neighbourList.Data1(u2)) > 0 Then
                                tmp3 = CInt(tmp3 / maxDepthBase(neighbourList.Data1(u2)))
                            End If
                            If tmp3 < tmp2 Then
                                tmp2 = tmp3
                                tmp = neighbourList.Data1(u2)
                            End If
                        End If
                    Next
                    If tmp > 0 Then
                        keepId = 0
                        dropId = 0
                        ' When the current area keeps, the partner's entry is marked and
                        ' redirected; otherwise the current entry is.
                        If hqPower(areaList.Id(u)) >= hqPower(tmp) Then
                            keepId = areaList.Id(u)
                            dropId = tmp
                            listNr = areaList.FindNr(tmp, -1, -1, -1, -1, -1)
                            If listNr > -1 Then
                                areaList.Weight(listNr) = -2
                                areaList.Data5(listNr) = keepId
                                For v = 0 To areaList.Counter
                                    If areaList.Data5(v) = dropId Then
                                        areaList.Data5(v) = keepId
                                    End If
                                Next
                            End If
                        Else
                            keepId = tmp
                            dropId = areaList.Id(u)
                            areaList.Weight(u) = -2
                            areaList.Data5(u) = keepId
                            For v = 0 To areaList.Counter
                                If areaList.Data5(v) = dropId Then
                                    areaList.Data5(v) = keepId
                                End If
                            Next
                        End If
                        hqMatrix.SetValueXToValueY(dropId, keepId)
                    End If
                End If
            Next
        End If

        ' A new SandStateClass replaces the old layout, with an area matrix at map size.
        sandState = New SandStateClass
        sandState.sandAreaMatrix = New MapMatrix2(map.MapWidth, map.MapHeight)
        sandState.delegateHigherHQ = game.delegateHigherHQ

        ' Tiles carry the HQ's historical ID, which is also the area id.
        areaIdMatrix = New AIMatrix(ai)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                If hqMatrix.Value(x, y) > 0 Then
                    unitNr = hqMatrix.Value(x, y)
                    historical = game.Data.UnitObj(unitNr).Historical
                    hisId = game.Data.HistoricalUnitObj(historical).ID
                    sandState.sandAreaMatrix.Value(x, y) = hisId
                    areaIdMatrix.Value(x, y) = hisId
                End If
            Next
        Next

        ' edgeDistance measures distance from claim edges; the stance uses front strength on enemy
        ' tiles of the claim away from value 0.
        edgeDistance = edge.Clone()
        edgeDistance.SetAllValuesHigherThenXTo(0, 1)
        edgeDistance.ExpandAndAddValueForAnyRegime(1, True, 9999, False)

        ' create the areas and add their units
        For pass = 1 To 2
            For u = 0 To areaList.Counter
                ' Pass 1 creates areas for live entries. Pass 2 resolves merged entries to the
                ' keeper's area through Data5, which pass 1 set to the area id.
                If (areaList.Weight(u) > 0 And pass = 1) Or (areaList.Weight(u) = -2 And pass = 2) Then
                    unitNr = areaList.Id(u)
                    If areaList.Weight(u) > 0 Then
                        area = New SandAreaClass
                        strengthSum = 0
                        strengthCount = 0
                        For x = 0 To mapWidth
                            For y = 0 To mapHeight
                                If hqMatrix.Value(x, y) = unitNr AndAlso (edgeDistance.Value(x, y) > 0 And owner.Value(x, y) = 2) Then
                                    If frontStrength.Value(x, y) > 0 Then
                                        strengthSum += frontStrength.Value(x, y)
                                        strengthCount += 1
                                    End If
                                End If
                            Next
                        Next
                        ' Stance from average strength: 4.8 and above gives 1, 4.3 gives 2, 3.8
                        ' gives 3, and lower gives 5, so 4.5 gives 2. No samples give 1; extra HQs
                        ' and levels above 5 get 21.
                        avgStrength = 3
                        If strengthCount > 0 Then
                            avgStrength = CSng(strengthSum / strengthCount)
                            If avgStrength >= 4.8 Then
                                area.stance = 1
                            ElseIf avgStrength >= 4.3F Then
                                area.stance = 2
                            ElseIf avgStrength >= 3.8F Then
                                area.stance = 3
                            Else
                                area.stance = 5
                            End If
                        Else
                            area.stance = 1
                        End If
                        If areaList.Data2(u) = 1 Then
                            area.stance = 21
                        End If
                        area.id = game.Data.HistoricalUnitObj(game.Data.UnitObj(unitNr).Historical).ID
                        area.level = game.Data.HistoricalUnitObj(game.Data.UnitObj(unitNr).Historical).Type
                        area.name = game.Data.UnitObj(unitNr).Name
                        area.shortname = game.Data.HistoricalUnitObj(game.Data.UnitObj(unitNr).Historical).CounterString
                        area.red = game.Data.UnitObj(unitNr).Red
                        area.green = game.Data.UnitObj(unitNr).Green
                        area.blue = game.Data.UnitObj(unitNr).Blue
                        If area.level > 5 Then
                            area.stance = 21
                        End If
                    End If
                    ' A merged entry adds its units to the keeper's area; if the keeper cannot be
                    ' found, area is Nothing and nothing is added.
                    If areaList.Weight(u) = -2 Then
                        tmp = areaList.FindNr(areaList.Data5(u), -1, -1, -1, -1, -1)
                        If tmp > -1 Then
                            area = sandState.FindArea(areaList.Data5(tmp))
                        Else
                            area = Nothing
                        End If
                    End If
                    If Not IsNothing(area) Then
                        ' Only the list's own HQ adds units: each placed, non-predefined
                        ' historical unit in its HQ chain, or for levels above 5 just itself and
                        ' its direct non-HQ subordinates.
                        For u2 = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(u2).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(u2).Historical > -1 And game.Data.UnitObj(u2).PreDef = -1) Then
                                historical = game.Data.UnitObj(u2).Historical
                                If game.Data.HistoricalUnitObj(historical).Type = area.level Then
                                    hqGroupList = New SimpleList
                                    For u3 = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(u3).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(u3).Historical > -1 And game.Data.UnitObj(u3).PreDef = -1 And game.Data.UnitObj(u3).X > -1) AndAlso (game.Data.UnitObj(u3).HQ = u2 Or u3 = u2) Then
                                            tileX = game.Data.UnitObj(u3).X
                                            tileY = game.Data.UnitObj(u3).Y
                                            tmp = hqMatrix.Value(tileX, tileY)
                                            hqGroupList.AddWeight(tmp, game.Data.UnitObj(u3).TempUnitPowerAbs, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                    Next
                                    hqGroupList.ReverseSortHighSpeed(False)
                                    If u2 = unitNr Then
                                        For v = 0 To game.Data.UnitCounter
                                            If (game.Data.UnitObj(v).Historical > -1 And game.Data.UnitObj(v).PreDef = -1 And game.Data.UnitObj(v).X > -1) AndAlso (game.HandyFunctionsObj.IsUnitInHQChain(v, u2) Or v = u2) Then
                                                include = True
                                                If area.level > 5 Then
                                                    If Not (game.Data.UnitObj(v).HQ = u2 Or v = u2) Then
                                                        include = False
                                                    End If
                                                    If Not (Not game.Data.UnitObj(v).IsHQ Or v = u2) Then
                                                        include = False
                                                    End If
                                                End If
                                                If include Then
                                                    tmp2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(v).Historical).ID
                                                    tmp3 = game.Data.UnitObj(v).HistoricalSubPart
                                                    area.AddUnit(tmp2, tmp3)
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                        ' Live entries store the area id in Data5 for pass 2 and are added to the
                        ' state.
                        If areaList.Weight(u) > 0 Then
                            areaList.Data5(u) = area.id
                            sandState.AddArea(area)
                        End If
                    End If
                End If
            Next
        Next

        ' remove areas without units
        For u = sandState.sandAreaCounter To 0 Step -1
            ' Areas that ended with no units are removed, and their tiles are cleared in hqMatrix
            ' and areaIdMatrix so that objective placement skips them; sandAreaMatrix keeps their
            ' ids.
            If sandState.sandArea(u).unitCounter = -1 Then
                For x = 0 To mapWidth
                    For y = 0 To mapHeight
                        If areaIdMatrix.Value(x, y) = sandState.sandArea(u).id Then
                            hqMatrix.Value(x, y) = 0
                            areaIdMatrix.Value(x, y) = 0
                        End If
                    Next
                Next
                sandState.RemoveArea(sandState.sandArea(u).id)
            End If
        Next

        autoAddObjectviesToArea(sandState, areaIdMatrix, owner)
    End Sub

    ''' <summary>
    ''' Adds up to two objectives to each area with no non-guard objective. Offensive areas (stance
    ''' 3 or less) pick enemy tiles by distance from own territory; defensive areas pick own tiles
    ''' by distance from enemy territory, weighted toward the area's unit centre. Ring 1 covers
    ''' distances 1 to 14, ring 2 covers 15 to 29.
    ''' </summary>
    Public Sub autoAddObjectviesToArea(ByRef state As SandStateClass, ByRef areaMatrix As AIMatrix, ByRef ownerMatrix As AIMatrix)
        Dim frontArea, controlArea As AIMatrix
        Dim g, o, x, y, ring As Integer
        Dim hisId, subPart, historical, unitNr, s, factor, distance As Integer
        Dim value As Integer
        Dim area As SandAreaClass
        Dim objCount, centerX, centerY, centerCount, firstObj As Integer
        Dim defensive, search, inRing As Boolean
        Dim bestValue, minDist, maxDist As Integer
        Dim bestX, bestY As Integer
        Dim newObjective As Coordinate

        Dim mapWidth As Integer = map.MapWidth
        Dim mapHeight As Integer = map.MapHeight

        ' controlArea grows from own tiles and frontArea from enemy tiles, up to 40 steps each,
        ' and they serve as distances from each side.
        controlArea = ownerMatrix.Clone
        controlArea.SetAllValuesNotValueXTo(0, 1)
        controlArea.ExpandAndAddValueForAnyRegime(40, True, 9999, False)

        frontArea = ownerMatrix.Clone
        frontArea.SetAllValuesNotValueXTo(0, 2)
        frontArea.ExpandAndAddValueForAnyRegime(40, True, 9999, False)

        For g = 0 To state.sandAreaCounter
            area = state.sandArea(g)
            objCount = 0
            For o = 0 To area.objectiveCounter
                If area.objective(o).data1 < 1 Then
                    objCount += 1
                End If
            Next
            ' Areas that already hold a non-guard objective are left unchanged.
            If objCount = 0 Then
                centerX = 0
                centerY = 0
                centerCount = 0
                For o = 0 To area.unitCounter
                    hisId = area.unitListHisID(o)
                    subPart = area.unitListHisSubPart(o)
                    historical = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
                    unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historical, subPart)
                    If unitNr > -1 Then
                        centerX += game.Data.UnitObj(unitNr).X
                        centerY += game.Data.UnitObj(unitNr).Y
                        centerCount += 1
                        If area.level >= 7 Then
                            For s = 1 To 10
                                centerX += game.Data.UnitObj(unitNr).X
                                centerY += game.Data.UnitObj(unitNr).Y
                                centerCount += 1
                            Next
                        End If
                    End If
                Next
                If centerCount > 0 Then
                    centerX = CInt(centerX / centerCount)
                    centerY = CInt(centerY / centerCount)
                End If

                ' A stance above 3 counts as defensive.
                defensive = False
                If area.stance > 3 Then defensive = True

                objCount = 0
                firstObj = -1
                For o = 0 To area.objectiveCounter
                    If area.objective(o).data1 < 1 Then
                        objCount += 1
                        If firstObj = -1 Then firstObj = o
                    End If
                Next

                ' Two rings, each adding its best tile when a positive value was found. bestValue
                ' is reset per ring, and objCount < 2 lets ring 2 run after ring 1 added one.
                For ring = 1 To 2
                    If objCount < 2 Then
                        bestValue = 0
                        minDist = 0
                        maxDist = 15
                        If ring = 2 Then
                            minDist = 14
                            maxDist = 30
                        End If
                        search = True
                        If firstObj > -1 Then
                            If Not defensive Then
                                value = controlArea.Value(area.objective(firstObj).x, area.objective(firstObj).y)
                            End If
                            If defensive Then
                                value = frontArea.Value(area.objective(firstObj).x, area.objective(firstObj).y)
                            End If
                            If value > minDist And value < maxDist Then
                                search = False
                            End If
                        End If
                        If search Then
                            For x = 0 To mapWidth
                                For y = 0 To mapHeight
                                    If areaMatrix.Value(x, y) = area.id Then
                                        inRing = False
                                        If Not defensive And controlArea.Value(x, y) > minDist And controlArea.Value(x, y) < maxDist Then
                                            inRing = True
                                        End If
                                        If defensive And frontArea.Value(x, y) > minDist And frontArea.Value(x, y) < maxDist Then
                                            inRing = True
                                        End If
                                        If inRing Then
                                            ' Offensive value = ((1 + city level) * 2 + 5 * VP) *
                                            ' (maxDist - distance) + roads, then cut for tiles
                                            ' near own territory by cumulative divisions. VP 2 at
                                            ' distance 5 in ring 1 gives 12 * 10 + 1 = 121; at
                                            ' distance 3 it is 145 / 1.5 / 1.33 = 73.
                                            If Not defensive And ownerMatrix.Value(x, y) = 2 Then
                                                value = 1
                                                If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                                    value += game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).cityLevel
                                                End If
                                                value *= 2
                                                value += game.Data.MapObj(0).HexObj(x, y).VP * 5
                                                factor = maxDist - controlArea.Value(x, y)
                                                value *= factor
                                                value += game.HandyFunctionsObj.HexRoadCount(x, y, 0)
                                                If controlArea.Value(x, y) <= 1 Then value = CInt(value / 2)
                                                If controlArea.Value(x, y) <= 2 Then value = CInt(value / 1.75)
                                                If controlArea.Value(x, y) <= 3 Then value = CInt(value / 1.5)
                                                If controlArea.Value(x, y) <= 4 Then value = CInt(value / 1.33)
                                                If value > bestValue Then
                                                    bestX = x
                                                    bestY = y
                                                    bestValue = value
                                                End If
                                            End If
                                            ' Defensive value uses the same formula on own tiles
                                            ' with frontArea and is then divided by the distance
                                            ' to the unit centre, with 29 as the limit argument.
                                            If defensive And ownerMatrix.Value(x, y) = 1 Then
                                                value = 1
                                                If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                                    value += game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Type).cityLevel
                                                End If
                                                value *= 2
                                                value += game.Data.MapObj(0).HexObj(x, y).VP * 5
                                                factor = maxDist - frontArea.Value(x, y)
                                                value *= factor
                                                value += game.HandyFunctionsObj.HexRoadCount(x, y, 0)
                                                If frontArea.Value(x, y) <= 1 Then value = CInt(value / 2)
                                                If frontArea.Value(x, y) <= 2 Then value = CInt(value / 1.75)
                                                If frontArea.Value(x, y) <= 3 Then value = CInt(value / 1.5)
                                                If frontArea.Value(x, y) <= 4 Then value = CInt(value / 1.33)
                                                If centerCount > 0 Then
                                                    distance = game.HandyFunctionsObj.Distance(x, y, 0, centerX, centerY, 0, 29)
                                                    value = CInt(value / Math.Max(1, distance))
                                                End If
                                                If value > bestValue Then
                                                    bestX = x
                                                    bestY = y
                                                    bestValue = value
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        End If
                        ' bestX and bestY are used only when some tile scored above 0 in this
                        ' ring.
                        If bestValue > 0 Then
                            newObjective.onmap = True
                            newObjective.x = bestX
                            newObjective.y = bestY
                            area.AddObjective(newObjective)
                            objCount += 1
                        End If
                    End If
                Next
            End If
        Next
    End Sub

End Class
