' Holds one AI front's working state as a set of grid matrices covering the rectangle Left, Top,
' Width and Height, plus per-unit movement cost tables and snapshot counters. The constructor
' fixes the front, the navy flag and a starting Score from the front's stance and unit count
' ratio. One of the Initialize methods then fills Owner, FrontArea, enemyDistance and the move
' costs for a given kind of force, and ends by saving origOwner and origEnemyDistance. Clone uses
' those orig snapshots, together with origAllTroops, to reset Owner, enemyDistance and allTroops
' in the copy. This lets each copy start again from the initialized position while keeping the
' move cost tables.
Partial Public Class AITheater
    'Properties
    Public ai As DC2AIClass
    Public map As MapClass
    Public front As AIFront
    Public frontList As AIFrontList
    ''' <summary>
    ''' Only set when the caller passes one to the constructor; Clone never passes it, so copies
    ''' hold Nothing here.
    ''' </summary>
    Public cacheNoMove As AITheater
    Public FrontArea As AIMatrix
    Public origFrontArea As AIMatrix
    Public enemySupplyOwnFront As AIMatrix
    Public Owner As AIMatrix
    Public origAllTroops As AIMatrix
    ''' <summary>
    ''' origOwner and origEnemyDistance are filled at the end of each Initialize method, after
    ''' SetMoveCost, and Clone rebuilds Owner and enemyDistance from them rather than from their
    ''' current values.
    ''' </summary>
    Public origOwner As AIMatrix
    Public troopsMove As AIMatrix
    Public origEnemyDistance As AIMatrix
    Public enemyDistance As AIMatrix
    Public FriendlySupply As AIMatrix
    Public friendlySupplyIdeal As AIMatrix
    Public enemyPressureFull As AIMatrix
    Public enemySupply As AIMatrix
    Public enemySupplyIdeal As AIMatrix
    Public FriendlyBottleneckIdeal As AIMatrix
    Public FriendlyBottleneck As AIMatrix
    Public ForceRatio As AIMatrix
    Public troopsstrength As AIMatrix
    Public Advance As AIMatrix
    Public EnemyPressure As AIMatrix
    Public TroopsReach As AIMatrix
    Public ShortenFront As AIMatrix
    Public FrontAreaForAttack As AIMatrix
    Public frontAreaForExtraDefend As AIMatrix
    Public vpMatrix As AIMatrix
    Public FriendlySupplyAfterEnemyMove As AIMatrix
    Public EnemyBottleneck As AIMatrix
    Public EnemyBottleneckOwnFrontOnly As AIMatrix
    Public FriendlyBottleneckIdealOwnFrontOnly As AIMatrix
    ''' <summary>
    ''' List containing all troops present in this theater. Has the same sizes as owner.
    ''' For every hex contains the force (sum of strenght of troops present).
    ''' </summary>
    Public allTroops As AIMatrix
    Public newOwner As AIMatrix
    Public origAdvance As AIMatrix
    Public schwerpunktMatrix As AIMatrix
    Public spreadMatrixFriendly As AIMatrix
    Public spreadMatrixFriendlyFull As AIMatrix
    Public spreadMatrixEnemy As AIMatrix
    Public spreadMatrixEnemyFull As AIMatrix
    ''' <summary>
    ''' Stores the enemy pressure for additional retreat step for enemies close till we retreat.
    ''' </summary>
    Public retreatBackup As AIMatrix
    ''' <summary>
    ''' Cost of moving into square for normal and then both entrenchmentstatusses for attack pupose by unit and movement type perspective.
    ''' </summary>
    Public MoveCostAttack(,) As AIMatrix
    ''' <summary>
    ''' As MoveCost but for artillery units (counter attack, can not move after this).
    ''' </summary>
    Public MoveCostArtAttack(,) As AIMatrix
    ''' <summary>
    ''' For every hex contains from which direction this hex is entered.
    ''' </summary>
    Public MoveFromAttack(,) As AICoordinateMatrix
    Public MoveFromArtAttack(,) As AICoordinateMatrix
    ''' <summary>
    ''' Read in Clone in step with MoveCostMoveId and MoveFromMove, indexed by the same counter and
    ''' sized from this array's upper bound.
    ''' </summary>
    Public MoveCostMove() As AIMatrix
    Public MoveCostMoveId() As Integer
    Public MoveCostArtMove() As AIMatrix
    Public MoveCostArtMoveId() As Integer
    Public MoveCostOrgMove() As AIMatrix
    Public MoveFromMove() As AICoordinateMatrix
    Public MoveFromArtMove() As AICoordinateMatrix
    Public MoveFromOrgMove() As AICoordinateMatrix
    Public directInterceptFire() As Integer
    ''' <summary>
    ''' Ther enemy move cost matrix for every enemy unit next to our front area.
    ''' </summary>
    Public EnemyMoveCost() As AIMatrix
    Public EnemyUnitId() As Integer
    ''' <summary>
    ''' -1 means no enemy move cost tables are held; Clone copies EnemyUnitId, EnemyMoveCost and
    ''' EnemyMoveCostId only when this is 0 or more, and loops 0 to this value inclusive.
    ''' </summary>
    Public EnemyUnitCounter As Integer = -1
    ''' <summary>
    ''' The enemy move id is stored for every matrix in [x,y].
    ''' </summary>
    Public EnemyMoveCostId() As Integer
    Public EnemyMoveLimit As AIMatrix

    Public BaseEnemyMoveLimit As AIMatrix
    ''' <summary>
    ''' Contains a line of ai allowed enemy retreatsquares. For every enemy unit record with post processing if needed.
    ''' </summary>
    Public riverLineSegment As AIMatrix
    Public riverLineSegmentForce As Integer
    ''' <summary>
    ''' Amount of enemy units present in the front area (important)(land only).
    ''' </summary>
    Public enemyUnitsInFrontArea As Integer
    ''' <summary>
    ''' Amount of friendly units present in the front area (land only).
    ''' </summary>
    Public friendlyUnitsInFrontArea As Integer
    Public MoveList As AIMoveList
    ''' <summary>
    ''' Starts at 125, is replaced by the stance and ratio table in the constructor, and is forced
    ''' to 0 in every clone.
    ''' </summary>
    Public Score As Integer
    Public initEncRatio3 As Single
    Public initEncRatio1 As Single
    Public initEncRatio2 As Single
    Public initEncRatio4 As Single
    Public initEncRatio5 As Single
    Public initEncRatio6 As Single
    Public initEncRatio7 As Single
    Public initEncRatio8 As Single
    Public InitTotalTroops As Integer
    Public initFrontTroops As Integer
    Public InitHexes As Integer
    Public initHexesTot As Integer
    Public initOrigEnemyUnits As Integer
    ''' <summary>
    ''' These final values are private and Clone does not copy them, unlike the public init
    ''' counterparts.
    ''' </summary>
    Dim finalHexes As Integer
    Dim finalHexesTot As Integer
    Dim finalEncRatio1 As Single
    Dim finalEncRatio3 As Single
    Dim finalEncRatio2 As Single
    Dim finalEncRatio4 As Single
    Dim finalEncRatio5 As Single
    Dim finalEncRatio6 As Single
    Dim finalOrigEnemyUnits As Integer
    Public currentVP As Integer
    Public triedX As Integer
    Public triedY As Integer
    'Area
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
    Public Width As Integer
    Public Height As Integer
    Public LowestRetreatModifierAllowed As Integer
    Public useNavy As Boolean
    Public airforcesPresent As Integer
    Public islandNr As Integer
    'Cache variables
    Public cacheEvacuateHexSet As Boolean
    ''' <summary>
    ''' Declared with upper bounds 1 and 1, so both indices run from 0 to 1; Clone assigns the array
    ''' to the copy directly instead of copying its elements.
    ''' </summary>
    Public cacheEvacuate(1, 1) As Integer

    Public Sub New(ByVal tai As DC2AIClass, ByVal tfront As AIFront, ByVal tfrontList As AIFrontList, Optional ByRef tcachenomove As AITheater = Nothing)
        'Specifies theater.
        ai = tai
        map = ai.game.Data.MapObj(0)
        MoveList = New AIMoveList
        front = tfront
        frontList = tfrontList
        Score = 125
        cacheNoMove = tcachenomove
        useNavy = False
        ' AndAlso stops the checks at the first false test, so se1ai is only read after the
        ' IsNothing test passes, and iMap is only read after iNotUsingNavy.
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() AndAlso Not IsNothing(ai.se1ai) AndAlso
            Not ai.se1ai.iNotUsingNavy AndAlso Not IsNothing(ai.se1ai.iMap) Then
            useNavy = True
        End If
        If front.FrontID = 5942 Then
            Score = Score
        End If
        ' A lower UnitCountRatio gives a higher Score. Stance 2 uses the first ladder and every
        ' other stance uses the second. For example, ratio 1.2 passes the "> 1" test and gives 100
        ' under stance 2 or 80 otherwise. Ratio 0.05 fails every test and gives 200 or 160.
        If front.Stance = 2 Then
            If front.UnitCountRatio > 3 Then
                ' Each test is a strict greater-than, so a ratio of exactly 3 falls through to the
                ' "> 2" band.
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 50
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 75
            ElseIf front.UnitCountRatio > 1 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 120
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 130
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 140
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 160
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 180
            Else
                Score = 200
            End If
        Else
            If front.UnitCountRatio > 3 Then
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 40
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 70
            ElseIf front.UnitCountRatio > 1 Then
                Score = 80
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 120
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 130
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 140
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 150
            Else
                Score = 160
            End If
        End If
    End Sub
    Public Function Clone() As AITheater
        ' The constructor runs again here, so front and navy checks are repeated and cacheNoMove
        ' is left unset; the constructor's Score is later overwritten.
        Dim temp As New AITheater(Me.ai, Me.front, Me.frontList)
        temp.MoveList = Me.MoveList.Clone
        ' These matrices are assigned directly from this theater, while EnemyPressure and the orig
        ' snapshots further down go through Clone.
        temp.Advance = Me.Advance
        temp.origAdvance = Me.origAdvance
        temp.useNavy = Me.useNavy
        temp.TroopsReach = Me.TroopsReach
        temp.schwerpunktMatrix = Me.schwerpunktMatrix
        temp.retreatBackup = Me.retreatBackup
        temp.riverLineSegmentForce = Me.riverLineSegmentForce
        temp.riverLineSegment = Me.riverLineSegment
        temp.FrontArea = FrontArea
        temp.FrontAreaForAttack = FrontAreaForAttack
        temp.frontAreaForExtraDefend = frontAreaForExtraDefend
        temp.troopsstrength = troopsstrength
        temp.troopsMove = troopsMove
        temp.ForceRatio = Me.ForceRatio
        temp.EnemyPressure = Me.EnemyPressure.Clone
        temp.enemyPressureFull = Me.enemyPressureFull
        temp.enemySupply = Me.enemySupply
        temp.enemySupplyIdeal = Me.enemySupplyIdeal
        temp.enemySupplyOwnFront = Me.enemySupplyOwnFront
        temp.FriendlySupply = FriendlySupply
        temp.friendlySupplyIdeal = friendlySupplyIdeal
        temp.FriendlySupplyAfterEnemyMove = FriendlySupplyAfterEnemyMove
        temp.FriendlyBottleneck = Me.FriendlyBottleneck
        temp.FriendlyBottleneckIdeal = Me.FriendlyBottleneckIdeal
        temp.EnemyBottleneck = EnemyBottleneck
        temp.LowestRetreatModifierAllowed = Me.LowestRetreatModifierAllowed
        temp.vpMatrix = vpMatrix
        temp.EnemyBottleneckOwnFrontOnly = EnemyBottleneckOwnFrontOnly
        temp.FriendlyBottleneckIdealOwnFrontOnly = FriendlyBottleneckIdealOwnFrontOnly
        temp.cacheEvacuate = Me.cacheEvacuate
        temp.cacheEvacuateHexSet = Me.cacheEvacuateHexSet
        Dim counter As Integer
        ' The unit move arrays are only copied when the front has units. Otherwise the copy's
        ' arrays stay unallocated, and this theater's arrays must exist whenever the counter is 0
        ' or more, since their upper bounds are read here.
        If front.units.counter > -1 Then
            ' New arrays are created for the copy, so resizing or replacing entries in one
            ' theater's arrays does not change the other's array layout.
            ReDim temp.MoveCostMoveId(Me.MoveCostMoveId.GetUpperBound(0))
            ReDim temp.MoveCostMove(Me.MoveCostMove.GetUpperBound(0))
            ReDim temp.directInterceptFire(Me.directInterceptFire.GetUpperBound(0))
            ReDim temp.MoveFromMove(Me.MoveCostMove.GetUpperBound(0))
            For counter = 0 To Me.MoveCostMove.GetUpperBound(0)
                temp.directInterceptFire(counter) = Me.directInterceptFire(counter)
                temp.MoveCostMove(counter) = Me.MoveCostMove(counter)
                temp.MoveCostMoveId(counter) = Me.MoveCostMoveId(counter)
                temp.MoveFromMove(counter) = Me.MoveFromMove(counter)
            Next
            ' The second dimension of the attack tables always runs 0 to 5, giving six entries per
            ' unit; the copy assumes this theater's tables have at least that range.
            ReDim temp.MoveCostAttack(Me.MoveCostAttack.GetUpperBound(0), 5)
            ReDim temp.MoveFromAttack(Me.MoveCostAttack.GetUpperBound(0), 5)
            Dim counter2 As Integer
            For counter = 0 To Me.MoveCostAttack.GetUpperBound(0)
                For counter2 = 0 To 5
                    temp.MoveCostAttack(counter, counter2) = Me.MoveCostAttack(counter, counter2)
                    temp.MoveFromAttack(counter, counter2) = Me.MoveFromAttack(counter, counter2)
                Next
            Next
        End If
        ' EnemyUnitCounter keeps its default of -1 in the copy when this theater holds no enemy
        ' tables.
        If Me.EnemyUnitCounter > -1 Then
            temp.EnemyUnitCounter = Me.EnemyUnitCounter
            ReDim temp.EnemyMoveCost(temp.EnemyUnitCounter)
            ReDim temp.EnemyMoveCostId(temp.EnemyUnitCounter)
            ReDim temp.EnemyUnitId(temp.EnemyUnitCounter)
            For counter = 0 To temp.EnemyUnitCounter
                temp.EnemyUnitId(counter) = Me.EnemyUnitId(counter)
                temp.EnemyMoveCost(counter) = Me.EnemyMoveCost(counter)
                temp.EnemyMoveCostId(counter) = Me.EnemyMoveCostId(counter)
            Next
            temp.BaseEnemyMoveLimit = Me.BaseEnemyMoveLimit
        End If
        temp.enemyUnitsInFrontArea = Me.enemyUnitsInFrontArea
        temp.friendlyUnitsInFrontArea = Me.friendlyUnitsInFrontArea
        'Art
        If front.artUnits.counter > -1 Then
            ReDim temp.MoveCostArtMoveId(Me.MoveCostArtMoveId.GetUpperBound(0))
            ReDim temp.MoveCostArtMove(Me.MoveCostArtMove.GetUpperBound(0))
            ReDim temp.MoveFromArtMove(Me.MoveCostArtMove.GetUpperBound(0))
            For counter = 0 To Me.MoveCostArtMove.GetUpperBound(0)
                temp.MoveCostArtMove(counter) = Me.MoveCostArtMove(counter)
                temp.MoveCostArtMoveId(counter) = Me.MoveCostArtMoveId(counter)
                temp.MoveFromArtMove(counter) = Me.MoveFromArtMove(counter)
            Next
            ReDim temp.MoveCostArtAttack(Me.MoveCostArtAttack.GetUpperBound(0), 5)
            ReDim temp.MoveFromArtAttack(Me.MoveCostArtAttack.GetUpperBound(0), 5)
            Dim counter2 As Integer
            For counter = 0 To Me.MoveCostArtAttack.GetUpperBound(0)
                For counter2 = 0 To 5
                    temp.MoveCostArtAttack(counter, counter2) = Me.MoveCostArtAttack(counter, counter2)
                    temp.MoveFromArtAttack(counter, counter2) = Me.MoveFromArtAttack(counter, counter2)
                Next
            Next
        End If
        'Org
        If front.orgUnits.counter > -1 Then
            ReDim temp.MoveCostOrgMove(Me.MoveCostOrgMove.GetUpperBound(0))
            ReDim temp.MoveFromOrgMove(Me.MoveCostOrgMove.GetUpperBound(0))
            For counter = 0 To Me.MoveCostOrgMove.GetUpperBound(0)
                temp.MoveCostOrgMove(counter) = Me.MoveCostOrgMove(counter)
                temp.MoveFromOrgMove(counter) = Me.MoveFromOrgMove(counter)
            Next
        End If
        ' Copies the base limit even when no enemy units were recorded, which the earlier block
        ' would skip.
        If Not IsNothing(Me.BaseEnemyMoveLimit) Then
            temp.BaseEnemyMoveLimit = Me.BaseEnemyMoveLimit
        End If
        temp.Score = Me.Score
        temp.InitTotalTroops = Me.InitTotalTroops
        temp.initFrontTroops = Me.initFrontTroops
        temp.Left = Me.Left
        temp.Right = Me.Right
        temp.Bottom = Me.Bottom
        temp.Top = Me.Top
        temp.Width = Me.Width
        temp.Height = Me.Height
        temp.initEncRatio3 = Me.initEncRatio3
        temp.initEncRatio4 = Me.initEncRatio4
        temp.initEncRatio1 = Me.initEncRatio1
        temp.initEncRatio2 = Me.initEncRatio2
        temp.initEncRatio5 = Me.initEncRatio5
        temp.initEncRatio6 = Me.initEncRatio6
        temp.initEncRatio7 = Me.initEncRatio7
        temp.initEncRatio8 = Me.initEncRatio8
        temp.initOrigEnemyUnits = Me.initOrigEnemyUnits
        temp.InitHexes = Me.InitHexes
        temp.initHexesTot = Me.initHexesTot
        temp.currentVP = Me.currentVP
        ' origOwner, origEnemyDistance and origAllTroops are cloned without checks, so all three
        ' must be set before Clone is called.
        temp.origOwner = Me.origOwner.Clone
        temp.origEnemyDistance = Me.origEnemyDistance.Clone
        temp.origAllTroops = Me.origAllTroops.Clone
        ' Owner, enemyDistance and allTroops restart from the orig snapshots, not from this
        ' theater's current values. As a result, moves applied to this theater after
        ' initialization do not carry into the copy.
        temp.Owner = Me.origOwner.Clone
        temp.enemyDistance = temp.origEnemyDistance.Clone
        temp.allTroops = temp.origAllTroops.Clone
        temp.airforcesPresent = Me.airforcesPresent
        ' The copy ends with Score 0 whatever value was copied above.
        temp.Score = 0
        Return temp
    End Function
    ''' <summary>
    ''' Same build order as the other ground initializers. Dimensions come first, then Owner,
    ''' because FrontArea and enemyDistance are derived from Owner, and the snapshots are taken
    ''' last.
    ''' </summary>
    Public Sub InitializeReserve()
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = Me.ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        FindIsland()
        enemyDistance = Owner.Clone
        ' enemyDistance starts as a copy of Owner and is then masked, expanded and lowered in the
        ' same three steps used by every initializer here except InitializeNavy.
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        ' The regime playing this turn picks the SetMoveCost argument by production bonus. Below
        ' 100 gives 100, 250 or more gives 500, and anything in between gives 300. For example, a
        ' bonus of 180 gives 300, and exactly 250 gives 500.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 100 Then
            SetMoveCost(100, False)
        ElseIf ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 Then
            SetMoveCost(500, False)
        Else
            SetMoveCost(300, False)
        End If
        ' Taken after SetMoveCost so Clone's reset starts from the same enemyDistance and Owner
        ' the move costs were built against.
        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' Uses the air dimension setup and passes 0 to SetMoveCost; otherwise it follows the reserve
    ''' sequence.
    ''' </summary>
    Public Sub InitializeStrategic()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = Me.ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        FindIsland()
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        SetMoveCost(0, False)
        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    Public Sub InitializeAir()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        FrontArea = Me.ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        ' FrontArea is cut down to the front's TargetFrontID and then reshaped with the limit 20,
        ' the same limit passed to ExpandAndRemoveValueForAnyRegime.
        FrontArea.RemoveValuesByNotMask(FrontArea, front.TargetFrontID)
        FrontArea.SetAllValuesHigherThenXTo(0, 20)
        FrontArea.ExpandAndRemoveValueForAnyRegime(20, False)
        ' Here the retreat backup is built after FrontArea; it only depends on the rectangle
        ' fields, so the order does not affect its values.
        InitializeRetreatBackup()
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        ' FriendlySupply is created at the theater's size before Setsupplymatrix fills it from
        ' Owner; FindIsland runs between the two.
        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        FindIsland()
        Setsupplymatrix(FriendlySupply, Owner, 1, False)
        SetMoveCost(0, False)
        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' No FrontArea or enemyDistance is built here, so the snapshot of enemyDistance is only taken
    ''' when it is already set.
    ''' </summary>
    Public Sub InitializeNavy()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        SetMoveCost(0, False)
        If Not IsNothing(enemyDistance) Then
            origEnemyDistance = enemyDistance.Clone
        End If
        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' Follows InitializeAir, with the retreat backup built earlier and a limit of 60 in place of
    ''' 20 for the target front area.
    ''' </summary>
    Public Sub InitializeAirTransport()
        SetMatrixDimensionsAir()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = Me.ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        FrontArea.RemoveValuesByNotMask(FrontArea, front.TargetFrontID)
        FrontArea.SetAllValuesHigherThenXTo(0, 60)
        FrontArea.ExpandAndRemoveValueForAnyRegime(60, False)
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        FindIsland()
        Setsupplymatrix(FriendlySupply, Owner, 1, False)
        SetMoveCost(0, False)
        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    Public Sub InitializeEngineer()
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = Me.ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        ' Engineers widen the front area with ExpandUniquesValuesForSameRegime and use a fixed
        ' SetMoveCost argument of 300.
        FrontArea.ExpandUniquesValuesForSameRegime(4, -1, -1)
        FindIsland()
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        SetMoveCost(300, False)
        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' Same as the engineer setup but without FindIsland and with 0 passed to SetMoveCost.
    ''' </summary>
    Public Sub InitializeOrg()
        SetMatrixDimensions()
        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)
        InitializeRetreatBackup()
        FrontArea = Me.ai.SetFrontAreaMatrix(Me, Owner, -1, False, False, False)
        FrontArea.ExpandUniquesValuesForSameRegime(4, -1, -1)
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        SetMoveCost(0, False)
        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone
    End Sub
    ''' <summary>
    ''' Intiatiate enemyPressure of enemy units we have to retreat before.
    ''' </summary>
    Public Sub InitializeRetreatBackup()
        ' Each call replaces retreatBackup and riverLineSegment with new matrices and sets
        ' riverLineSegmentForce to 0, discarding any river line recorded before.
        retreatBackup = New AIMatrix(ai, Width, Height, Top, Left)
        ' Both loops include their upper bound, so indices run from 0 to Width and from 0 to
        ' Height. Columns are mapped through GetRealX and rows are offset by Top to read the
        ' matching cell of the AI's retreat matrix.
        For i As Integer = 0 To Width
            For j As Integer = 0 To Height
                retreatBackup.Value(i, j) = ai.VAR_MATRIX_RETREAT.Value(GetRealX(i), j + Top)
            Next
        Next
        riverLineSegment = New AIMatrix(ai, Width, Height, Top, Left)
        riverLineSegmentForce = 0
    End Sub
End Class
