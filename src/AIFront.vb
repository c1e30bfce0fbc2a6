''' <summary>
''' One front of the DC2 AI plan: a group of units (units, artUnits for artillery, orgUnits) with
''' a FrontType, a Stance and a strength estimate. Regular fronts (FrontType 1) own the hexes of
''' DC2AIClass.frontMatrix that carry their FrontID. FrontType 2 is a reserve front moving to
''' TargetFrontID, 6 an engineer front working on the hexes in Coords, 10 a front heading for
''' targetX/targetY, 12 an escape front; AIFrontType holds the special types 14-16. The Stat*
''' fields are the statistics AIWorld writes while it simulates the plan.
''' </summary>
Public Class AIFront
    Public ai As DC2AIClass
    Public FrontID As Integer
    Public FrontType As Integer
    ''' <summary>
    ''' 1 retreat, 2 hold, 3 attack, 4 retreat without delay, 5 ambush.
    ''' </summary>
    Public Stance As Integer
    ''' <summary>
    ''' The stance the front had when it was added to a plan (AIFrontList.AddFront).
    ''' </summary>
    Public StartStance As Integer
    Public TargetFrontID As Integer
    Public targetX As Integer
    Public targetY As Integer
    Public units As AIUnitList
    Public artUnits As AIUnitList
    Public orgUnits As AIUnitList
    ''' <summary>
    ''' The hexes the front works on or defends (objectives, bridges), 0 to coordCount.
    ''' </summary>
    Public Coords() As Coordinate
    Public coordCount As Integer
    ''' <summary>
    ''' Own strength against the enemy on a 1 (very weak) to 5 (overwhelming) scale.
    ''' </summary>
    Public AverageStrength As Single
    Public OrigAverageStrength As Single
    Public Strength As Single
    ''' <summary>
    ''' Own units per enemy unit on the front.
    ''' </summary>
    Public UnitCountRatio As Single
    ''' <summary>
    ''' Percentage the front's strength is counted at; 100 is normal.
    ''' </summary>
    Public strengthModifier As Integer
    ''' <summary>
    ''' Percentage added to the front's attacking power in the world simulation.
    ''' </summary>
    Public OffensiveModifier As Integer
    Public enemyPower As Integer
    Public addedFictivePower As Integer
    Public FrontHexes As Integer
    Public OffensiveZone As Integer
    Public DefensiveZone As Integer
    Public receivedJoin As Integer
    Public sandUsage As Boolean
    Public PocketCleaning As Boolean
    Public RealRetreat As Boolean
    Public hasSupplySource As Boolean
    Public vpScoreAveragePercent As Integer
    Public retreatAverageScore As Integer
    ''' <summary>
    ''' For a reserve front: the distance in hexes to its target front.
    ''' </summary>
    Public Distance As Integer
    Public tempDelivered As Boolean
    Public tempOrigAutomatonPower As Integer
    Public StatIterationCount As Integer
    Public StatAvgPercentageOutOfSupply As Integer
    Public StatLastPercentageOutOfSupply As Integer
    Public statLastPowerPercentageRun1 As Integer
    Public StatLastPowerPercentageFullRun As Integer
    Public statsHexLeftPercentage As Integer

    Public Sub New(ByRef tai As DC2AIClass, ByVal tFrontType As Integer)
        ai = tai
        FrontType = tFrontType
        FrontID = 0
        Stance = 2
        StartStance = 2
        TargetFrontID = -1
        targetX = -1
        targetY = -1
        units = New AIUnitList
        artUnits = New AIUnitList
        orgUnits = New AIUnitList
        coordCount = -1
        ReDim Coords(5)
        AverageStrength = 3.0F
        OrigAverageStrength = 3.0F
        Strength = 3.0F
        UnitCountRatio = 1.0F
        strengthModifier = 100
        Distance = 0
    End Sub

    Public Sub AddUnit(ByVal unr As Integer)
        units.AddUnit(unr, ai.game.Data.UnitObj(unr).AIid)
    End Sub

    Public Sub AddArtUnit(ByVal unr As Integer)
        artUnits.AddUnit(unr, ai.game.Data.UnitObj(unr).AIid)
    End Sub

    ''' <summary>
    ''' Adds hex x,y with data (for an engineer front 0 = blow the bridge, 1 = repair it). A hex
    ''' already listed is not added twice.
    ''' </summary>
    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal data As Integer)
        If HasCoord(x, y) Then Exit Sub
        coordCount += 1
        If coordCount > UBound(Coords) Then ReDim Preserve Coords(coordCount + 5)
        Coords(coordCount).x = x
        Coords(coordCount).y = y
        Coords(coordCount).map = 0
        Coords(coordCount).onmap = True
        Coords(coordCount).data1 = data
    End Sub

    ''' <summary>
    ''' An objective becomes one of the front's hexes, with its data1.
    ''' </summary>
    Public Sub AddObjective(ByVal tcoord As Coordinate)
        AddCoord(tcoord.x, tcoord.y, tcoord.data1)
    End Sub

    Public Function HasCoord(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim i As Integer
        For i = 0 To coordCount
            If Coords(i).x = x And Coords(i).y = y Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The ids of the fronts whose hexes in ai.frontMatrix touch this front's hexes; Weight counts
    ''' the touching hex pairs.
    ''' </summary>
    Public Function GetNeighbourFrontList() As SimpleList
        Dim x, y, d, tval As Integer
        Dim coord As Coordinate
        Dim tlist As New SimpleList
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If ai.frontMatrix.Value(x, y) = FrontID Then
                    For d = 0 To 5
                        coord = ai.TempHexNeighbour(x, y, d)
                        If coord.onmap Then
                            tval = ai.frontMatrix.Value(coord.x, coord.y)
                            If tval > 0 And tval <> FrontID Then
                                tlist.AddWeight(tval, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    Next
                End If
            Next
        Next
        Return tlist
    End Function

    ''' <summary>
    ''' True when a hex of this front touches an own hex that belongs to no front, i.e. the front
    ''' has open own ground behind or beside it to fall back on.
    ''' </summary>
    Public Function HasFriendlyZeroBorder() As Boolean
        Dim x, y, d As Integer
        Dim coord As Coordinate
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If ai.frontMatrix.Value(x, y) = FrontID Then
                    For d = 0 To 5
                        coord = ai.TempHexNeighbour(x, y, d)
                        If coord.onmap Then
                            If ai.frontMatrix.Value(coord.x, coord.y) = 0 Then
                                If ai.GetRegime(ai.map.HexObj(coord.x, coord.y).Regime) = ai.GetGameDataTurn() Then Return True
                            End If
                        End If
                    Next
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' The average position of the front's hexes in ai.frontMatrix, or with zone above -1 of the
    ''' hexes of that zone in ai.VAR_MATRIX_ZONES. onmap is False when there are none.
    ''' </summary>
    Public Function GetAverageFrontCoordinate(ByVal zone As Integer) As Coordinate
        Dim x, y, count As Integer
        Dim sumX, sumY As Long
        Dim tcoord As Coordinate
        tcoord.onmap = False
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If zone > -1 Then
                    If ai.VAR_MATRIX_ZONES.Value(x, y) = zone Then
                        sumX += x : sumY += y : count += 1
                    End If
                Else
                    If ai.frontMatrix.Value(x, y) = FrontID Then
                        sumX += x : sumY += y : count += 1
                    End If
                End If
            Next
        Next
        If count > 0 Then
            tcoord.x = CInt(sumX / count)
            tcoord.y = CInt(sumY / count)
            tcoord.map = 0
            tcoord.onmap = True
        End If
        Return tcoord
    End Function

    ''' <summary>
    ''' The summed power of the front's regular and artillery units: TempUnitPowerAbs with
    ''' absolute True, else TempUnitPower.
    ''' </summary>
    Public Function GetPowerUnderFront(ByVal absolute As Boolean) As Integer
        Dim i, unr, total As Integer
        For i = 0 To units.counter
            unr = ai.game.HandyFunctionsObj.GetUnitByAIid(units.AIid(i))
            If unr > -1 Then
                If absolute Then total += ai.game.Data.UnitObj(unr).TempUnitPowerAbs Else total += ai.game.Data.UnitObj(unr).TempUnitPower
            End If
        Next
        For i = 0 To artUnits.counter
            unr = ai.game.HandyFunctionsObj.GetUnitByAIid(artUnits.AIid(i))
            If unr > -1 Then
                If absolute Then total += ai.game.Data.UnitObj(unr).TempUnitPowerAbs Else total += ai.game.Data.UnitObj(unr).TempUnitPower
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' A copy with its own unit and coordinate lists, so a working plan can change it without
    ''' touching the master plan.
    ''' </summary>
    Public Function Clone() As AIFront
        Dim tfront As New AIFront(ai, FrontType)
        tfront.FrontID = FrontID
        tfront.Stance = Stance
        tfront.StartStance = StartStance
        tfront.TargetFrontID = TargetFrontID
        tfront.targetX = targetX
        tfront.targetY = targetY
        tfront.units = units.Clone
        tfront.artUnits = artUnits.Clone
        tfront.orgUnits = orgUnits.Clone
        tfront.coordCount = coordCount
        tfront.Coords = CType(Coords.Clone, Coordinate())
        tfront.AverageStrength = AverageStrength
        tfront.OrigAverageStrength = OrigAverageStrength
        tfront.Strength = Strength
        tfront.UnitCountRatio = UnitCountRatio
        tfront.strengthModifier = strengthModifier
        tfront.OffensiveModifier = OffensiveModifier
        tfront.enemyPower = enemyPower
        tfront.addedFictivePower = addedFictivePower
        tfront.FrontHexes = FrontHexes
        tfront.OffensiveZone = OffensiveZone
        tfront.DefensiveZone = DefensiveZone
        tfront.receivedJoin = receivedJoin
        tfront.sandUsage = sandUsage
        tfront.PocketCleaning = PocketCleaning
        tfront.RealRetreat = RealRetreat
        tfront.hasSupplySource = hasSupplySource
        tfront.vpScoreAveragePercent = vpScoreAveragePercent
        tfront.retreatAverageScore = retreatAverageScore
        tfront.Distance = Distance
        tfront.tempDelivered = tempDelivered
        tfront.tempOrigAutomatonPower = tempOrigAutomatonPower
        tfront.StatIterationCount = StatIterationCount
        tfront.StatAvgPercentageOutOfSupply = StatAvgPercentageOutOfSupply
        tfront.StatLastPercentageOutOfSupply = StatLastPercentageOutOfSupply
        tfront.statLastPowerPercentageRun1 = statLastPowerPercentageRun1
        tfront.StatLastPowerPercentageFullRun = StatLastPowerPercentageFullRun
        tfront.statsHexLeftPercentage = statsHexLeftPercentage
        Return tfront
    End Function
End Class
