Imports System.IO

''' <summary>
''' The DC2 AI of a regime: the shared hex-neighbour table, the tuning variables (VAR_*, read from
''' the scenario's DC2 AI rule variables by SetVars), the per-unit AI values (SetTemp), the
''' whole-map matrices of the turn (fronts, supply, ownership) and the builders of the matrices an
''' AITheater plans a front with and an AIWorld simulates a plan on. Matrices hold map 0. Codes used
''' throughout: owner 1 own, 2 enemy (at war), 3 allied, 0 neutral or nobody; supply distances are
''' action points from the nearest supply source, 9999 for unreached; strengths are power points.
''' </summary>
Public Class DC2AIClass
    Public game As GameClass
    Public map As MapClass
    ''' <summary>
    ''' (x, y, i): the neighbour of hex x,y of map 0 in direction i + 1 (0 to 5), as
    ''' HandyFunctionsClass.HexNeighbour gives it. Rebuilt by SetTempHexNeighbours when the map
    ''' changes size.
    ''' </summary>
    Public TempHexNeighbour(,,) As Coordinate
    Public CustomCalls As CustomDC2AICalls
    Public se1ai As Shadow_Strategic_AI

    'plans
    Public masterPlan As AIFrontList
    Public frontList As AIFrontList

    'whole-map matrices of the turn
    Public frontMatrix As AIMatrix
    Public frontlinesMatrix As AIMatrix
    Public extendedMatrix As AIMatrix
    Public friendlySupplyMatrix As AIMatrix
    Public friendlySupplyMatrixCameFrom As AICoordinateMatrix
    Public enemySupplyMatrix As AIMatrix
    Public enemySupplyMatrixCameFrom As AICoordinateMatrix
    ''' <summary>
    ''' Per enemy hex: how many enemy hexes draw their supply through it.
    ''' </summary>
    Public enemyBoostMatrix As AIMatrix
    Public friendlyDistance As AIMatrix
    Public probableOwner As AIMatrix
    Public ProbablyOutOfSupply As AIMatrix

    'log
    Public LogCounter As Integer
    Public LogTxt() As String

    'tuning variables (SetVars)
    Public VAR_SUPPLY_MAXIMUM_RANGE As Integer
    Public VAR_SUPPLY_75PERCENT_RANGE As Integer
    Public VAR_SUPPLY_50PERCENT_RANGE As Integer
    Public VAR_SUPPLY_25PERCENT_RANGE As Integer
    Public VAR_SUPPLY_FRIENDLY_MOVETYPE As Integer
    Public VAR_SUPPLY_ENEMY_MOVETYPE As Integer
    ''' <summary>
    ''' (regime, 0 to 3): up to four supply sources per regime, at VAR_SUPPLY_X/Y.
    ''' </summary>
    Public VAR_SUPPLY_ACTIVE(,) As Boolean
    Public VAR_SUPPLY_X(,) As Integer
    Public VAR_SUPPLY_Y(,) As Integer
    Public VAR_FRONTLINE_DEPTH As Integer
    Public VAR_FRONTLINE_MAX_LENGTH As Integer
    Public VAR_MOVE_MAXIMUM_RANGE As Integer
    Public VAR_HEX_STACK_REGULAR As Integer
    Public VAR_HEX_STACK_AIR As Integer
    Public VAR_POWERPERENEMYHEX As Integer
    Public VAR_VP_AT_DEFEAT As Integer
    Public VAR_GARRISON_RULE1_MIN_VP As Integer
    Public VAR_GARRISON_RULE2_MIN_VP As Integer
    Public VAR_TOPUNIT_STIMULUS As Integer
    Public VAR_REINFORCEMENTS_FRIENDLY As Integer
    Public VAR_REINFORCEMENTS_ENEMY As Integer
    Public VAR_ENEMYMOVE_PROGNOSIS_MODE As Integer
    Public VAR_ZONES_TYPE As Integer
    Public VAR_ZONES_AREASLOT As Integer
    Public VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE As Integer
    Public VAR_SUPERFRONT_HQLEVEL As Integer
    Public VAR_USE_SUPERFRONTS As Boolean
    Public VAR_SIEGE_SIMULATION As Boolean
    Public VAR_SIEGE_SIMULATION_MAX_ENTR As Integer
    Public VAR_DC5_ALGO_ALLOWED As Integer
    Public VAR_DC4_ATTACKUNIT_IS_IMPORTANT As Boolean
    Public VAR_HAMMER_OUT_POCKETS As Boolean
    Public VAR_CONSISTENT_OPPORTUNITY As Boolean
    Public VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK As Boolean
    Public VAR_STRENGTH_MOD_IS_ALSO_COMBAT_ADV_MOD As Boolean
    Public VAR_EMPHASIS_FOR_CONCENTRIC As Boolean
    Public VAR_EMPHASIS_AGAINST_CONCENTRIC As Boolean
    Public VAR_DEBUG_ON As Boolean
    Public VAR_MODIFY_MINIMUM_ATTACK As Single
    Public VAR_MODIFY_OWN_STRENGTH_PERCEPTION As Single
    Public VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY As Single
    Public VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY As Single
    ''' <summary>
    ''' Zone numbers per hex (read from area slot VAR_ZONES_AREASLOT); a zone front has FrontID
    ''' 1000000 + zone.
    ''' </summary>
    Public VAR_MATRIX_ZONES As AIMatrix
    Public VAR_MATRIX_SUPERFRONT As AIMatrix
    ''' <summary>
    ''' Retreat modifier per hex in percent; 0 or 100 and up mean no restriction.
    ''' </summary>
    Public VAR_MATRIX_RETREAT As AIMatrix
    ''' <summary>
    ''' Strength modifier per hex in percent; 0 counts as 100.
    ''' </summary>
    Public VAR_MATRIX_STRENGTH As AIMatrix

    Public Sub New(ByRef tgame As GameClass)
        game = tgame
        map = game.Data.MapObj(0)
        LogCounter = -1
        ReDim LogTxt(1000)
        SetTempHexNeighbours()
        SetVars()
        CustomCalls = New CustomDC2AICalls(Me)
        masterPlan = New AIFrontList(Me)
        frontList = New AIFrontList(Me)
    End Sub

#Region "Hexes and regimes"

    Public Sub SetTempHexNeighbours()
        Dim x, y, i As Integer
        ReDim TempHexNeighbour(map.MapWidth, map.MapHeight, 5)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                For i = 0 To 5
                    TempHexNeighbour(x, y, i) = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i + 1)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' True when hex x2,y2 touches hex x1,y1.
    ''' </summary>
    Public Function IsTempHexNeighbour(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Boolean
        Dim i As Integer
        If x1 < 0 Or y1 < 0 Or x1 > TempHexNeighbour.GetUpperBound(0) Or y1 > TempHexNeighbour.GetUpperBound(1) Then Return False
        For i = 0 To 5
            If TempHexNeighbour(x1, y1, i).onmap AndAlso TempHexNeighbour(x1, y1, i).x = x2 And TempHexNeighbour(x1, y1, i).y = y2 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The map x of matrix column tx of a matrix starting at column tleft; on a looping map the
    ''' column wraps round (up to twice).
    ''' </summary>
    Public Function GetRealX(ByVal tx As Integer, ByVal tleft As Integer) As Integer
        tx += tleft
        If map.MapLoop Then
            If tx > map.MapWidth Then
                tx -= (map.MapWidth + 1)
                If tx > map.MapWidth Then tx -= (map.MapWidth + 1)
            End If
        End If
        Return tx
    End Function

    ''' <summary>
    ''' The matrix column of map x tx for a matrix starting at column tleft (inverse of GetRealX).
    ''' </summary>
    Public Function GetMatrixX(ByVal tx As Integer, ByVal tleft As Integer) As Integer
        If map.MapLoop Then
            If tx < tleft Then tx += (map.MapWidth + 1)
        End If
        Return tx - tleft
    End Function

    ''' <summary>
    ''' The regime the AI plays for: the overlord (UberRegime) of the regime whose turn it is, if it
    ''' has one.
    ''' </summary>
    Public Function GetGameDataTurn() As Integer
        Return GetRegime(game.Data.Turn)
    End Function

    ''' <summary>
    ''' The regime that stands for regime nr in every side comparison (its UberRegime), -1 for none.
    ''' </summary>
    Public Function GetRegime(ByVal nr As Integer) As Integer
        Return game.HandyFunctionsObj.GetRegime(nr)
    End Function

#End Region

#Region "Variables and unit values"

    ''' <summary>
    ''' Reads the tuning variables from the scenario's rule variables ("DC2 AI" rules, supply
    ''' ranges, stacking), builds the zone, superfront, retreat and strength matrices and finds up
    ''' to four supply sources per regime.
    ''' </summary>
    Public Sub SetVars()
        Dim x, y, reg, n, i, lt, score As Integer
        Dim sources As SimpleList

        VAR_SUPPLY_MAXIMUM_RANGE = CInt(game.Data.RuleVar(3))
        VAR_SUPPLY_75PERCENT_RANGE = CInt(game.Data.RuleVar(51))
        VAR_SUPPLY_50PERCENT_RANGE = CInt(game.Data.RuleVar(52))
        VAR_SUPPLY_25PERCENT_RANGE = CInt(game.Data.RuleVar(53))
        If VAR_SUPPLY_MAXIMUM_RANGE < 1 Then VAR_SUPPLY_MAXIMUM_RANGE = 250
        If VAR_SUPPLY_75PERCENT_RANGE < 1 Then VAR_SUPPLY_75PERCENT_RANGE = CInt(VAR_SUPPLY_MAXIMUM_RANGE * 0.4)
        If VAR_SUPPLY_50PERCENT_RANGE < 1 Then VAR_SUPPLY_50PERCENT_RANGE = CInt(VAR_SUPPLY_MAXIMUM_RANGE * 0.6)
        If VAR_SUPPLY_25PERCENT_RANGE < 1 Then VAR_SUPPLY_25PERCENT_RANGE = CInt(VAR_SUPPLY_MAXIMUM_RANGE * 0.8)
        VAR_SUPPLY_FRIENDLY_MOVETYPE = CInt(game.Data.RuleVar(99))
        VAR_SUPPLY_ENEMY_MOVETYPE = VAR_SUPPLY_FRIENDLY_MOVETYPE
        If game.Data.RuleVar(890) > 0 Then VAR_SUPPLY_ENEMY_MOVETYPE = CInt(game.Data.RuleVar(890))

        VAR_FRONTLINE_DEPTH = 3
        If game.Data.RuleVar(932) > 0 Then VAR_FRONTLINE_DEPTH = CInt(game.Data.RuleVar(932))
        VAR_FRONTLINE_MAX_LENGTH = 12
        If game.Data.RuleVar(933) > 0 Then VAR_FRONTLINE_MAX_LENGTH = CInt(game.Data.RuleVar(933))
        ' The theater window grows by this many hexes round its units; the front's own move range
        ' is capped at 14 hexes as well.
        VAR_MOVE_MAXIMUM_RANGE = 14
        VAR_HEX_STACK_REGULAR = CInt(game.Data.RuleVar(30))
        If VAR_HEX_STACK_REGULAR < 1 Then VAR_HEX_STACK_REGULAR = 100
        VAR_HEX_STACK_AIR = VAR_HEX_STACK_REGULAR

        VAR_VP_AT_DEFEAT = CInt(game.Data.RuleVar(265))
        VAR_GARRISON_RULE1_MIN_VP = CInt(game.Data.RuleVar(919))
        VAR_GARRISON_RULE2_MIN_VP = CInt(game.Data.RuleVar(923))
        VAR_TOPUNIT_STIMULUS = CInt(game.Data.RuleVar(982))
        VAR_REINFORCEMENTS_FRIENDLY = CInt(game.Data.RuleVar(929))
        VAR_REINFORCEMENTS_ENEMY = CInt(game.Data.RuleVar(930))
        VAR_ENEMYMOVE_PROGNOSIS_MODE = CInt(game.Data.RuleVar(962))
        VAR_ZONES_TYPE = CInt(game.Data.RuleVar(963))
        VAR_ZONES_AREASLOT = CInt(game.Data.RuleVar(964))
        VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = CInt(game.Data.RuleVar(986))
        VAR_SUPERFRONT_HQLEVEL = CInt(game.Data.RuleVar(958))
        VAR_USE_SUPERFRONTS = (game.Data.RuleVar(958) > 0)
        VAR_SIEGE_SIMULATION_MAX_ENTR = CInt(game.Data.RuleVar(991))
        VAR_SIEGE_SIMULATION = (VAR_SIEGE_SIMULATION_MAX_ENTR > 0)
        VAR_DC5_ALGO_ALLOWED = 0
        If game.Data.RuleVar(730) > 0 Then VAR_DC5_ALGO_ALLOWED = 1
        VAR_DC4_ATTACKUNIT_IS_IMPORTANT = True
        VAR_HAMMER_OUT_POCKETS = (game.Data.RuleVar(466) = 1)
        VAR_CONSISTENT_OPPORTUNITY = False
        VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK = True
        VAR_STRENGTH_MOD_IS_ALSO_COMBAT_ADV_MOD = (game.Data.RuleVar(985) = 1)
        VAR_EMPHASIS_FOR_CONCENTRIC = (game.Data.RuleVar(993) = 1)
        VAR_EMPHASIS_AGAINST_CONCENTRIC = (game.Data.RuleVar(994) = 1)
        VAR_DEBUG_ON = (game.Data.RuleVar(941) = 1)
        VAR_MODIFY_MINIMUM_ATTACK = CSng(game.Data.RuleVar(942))
        VAR_MODIFY_OWN_STRENGTH_PERCEPTION = CSng(game.Data.RuleVar(943))
        VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY = 1.0F
        VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY = 1.0F

        ' Zones and superfronts come from the area slots the rules name; retreat and strength
        ' modifiers stay at 100 (no event fills them).
        VAR_MATRIX_ZONES = New AIMatrix(Me)
        VAR_MATRIX_SUPERFRONT = New AIMatrix(Me)
        VAR_MATRIX_RETREAT = New AIMatrix(Me)
        VAR_MATRIX_STRENGTH = New AIMatrix(Me)
        VAR_MATRIX_RETREAT.SetAllValuesTo(100)
        VAR_MATRIX_STRENGTH.SetAllValuesTo(100)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If VAR_ZONES_TYPE > 0 And VAR_ZONES_AREASLOT >= 0 And VAR_ZONES_AREASLOT <= 9 Then
                    VAR_MATRIX_ZONES.Value(x, y) = map.HexObj(x, y).AreaCode(VAR_ZONES_AREASLOT)
                End If
                If VAR_USE_SUPERFRONTS And game.Data.RuleVar(960) >= 0 And game.Data.RuleVar(960) <= 9 Then
                    VAR_MATRIX_SUPERFRONT.Value(x, y) = map.HexObj(x, y).AreaCode(CInt(game.Data.RuleVar(960)))
                End If
            Next
        Next

        ' Supply sources: the regime's hexes with a supply source or supply base location, best
        ' first by hex VP and city level. A regime without any uses its best locations.
        ReDim VAR_SUPPLY_ACTIVE(game.Data.RegimeCounter, 3)
        ReDim VAR_SUPPLY_X(game.Data.RegimeCounter, 3)
        ReDim VAR_SUPPLY_Y(game.Data.RegimeCounter, 3)
        For reg = 0 To game.Data.RegimeCounter
            sources = New SimpleList
            For i = 0 To game.Data.LocCounter
                x = game.Data.LocObj(i).X
                y = game.Data.LocObj(i).Y
                If x > -1 And y > -1 And x <= map.MapWidth And y <= map.MapHeight Then
                    lt = game.Data.LocObj(i).Type
                    If GetRegime(map.HexObj(x, y).Regime) = reg And lt > -1 Then
                        score = map.HexObj(x, y).VP * 10 + Math.Max(0, game.Data.LocTypeObj(lt).cityLevel) + 1
                        If game.Data.LocTypeObj(lt).isSupplySource Or game.Data.LocTypeObj(lt).isSupplyBase Then score += 100000
                        sources.AddWeight(i, score, x, y, 0, 0, 0, True, False, False)
                    End If
                End If
            Next
            sources.ReverseSortHighSpeed(False)
            For n = 0 To Math.Min(3, sources.Counter)
                VAR_SUPPLY_ACTIVE(reg, n) = True
                VAR_SUPPLY_X(reg, n) = sources.Data1(n)
                VAR_SUPPLY_Y(reg, n) = sources.Data2(n)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets the AI values of every unit in play: TempUnitPowerWithoutMatrixAbs (power points),
    ''' TempUnitPowerAbs (the same under the hex's VAR_MATRIX_STRENGTH), TempUnitPower (at
    ''' readiness and HQ combat improvement), TempLisItemPercentage (the share of its supply
    ''' request it got in the last supply run, 100 without a request), TempType (the troop type of
    ''' its slowest subformation), TempCategory and TempCategory2, the soft/hard attack and
    ''' composition percentages, TempTopUnit and TempProtector. VAR_POWERPERENEMYHEX becomes the
    ''' average enemy power on a hex holding enemy units.
    ''' </summary>
    Public Sub SetTemp()
        Dim u, i, sf, sft, g, x, y, strengthMod, turnRegime, hexCount, powerSum As Integer
        Dim hardSum, softSum, hardPts, allPts As Integer
        Dim softAtt, hardAtt, avgAtt As Single
        Dim softN, hardN, protector, protectors As Integer
        Dim groupArmour(99) As Integer
        Dim groupCount(99) As Integer
        Dim isHardGroup(99) As Boolean
        Dim topList As New SimpleList
        Dim topShare As Integer
        Dim needsProtection, hasHard, hasSoft As Boolean
        Dim hexDone(,) As Boolean
        ReDim hexDone(map.MapWidth, map.MapHeight)
        turnRegime = GetGameDataTurn()

        ' A unit group is hard when its troop types are armour more than half of the time.
        For sft = 0 To game.Data.SFTypeCounter
            g = game.Data.SFTypeObj(sft).UnitGroup
            If g >= 0 And g <= 99 Then
                groupCount(g) += 1
                If game.Data.SFTypeObj(sft).AIRoleScore(NewAIClass.ROLEARMOUR) > 50 Then groupArmour(g) += 1
            End If
        Next
        For g = 0 To 99
            If groupCount(g) > 0 And groupArmour(g) * 2 > groupCount(g) Then isHardGroup(g) = True
            If groupCount(g) > 0 Then
                If isHardGroup(g) Then hasHard = True Else hasSoft = True
            End If
        Next

        For u = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                .TempTopUnit = False
                .TempProtector = False
                .TempJustArrivedFromReserve = False
                If .PreDef = -1 And .X > -1 And .Y > -1 And .X <= map.MapWidth And .Y <= map.MapHeight Then
                    strengthMod = VAR_MATRIX_STRENGTH.Value(.X, .Y)
                    If strengthMod < 1 Then strengthMod = 100
                    .TempUnitPowerWithoutMatrixAbs = game.HandyFunctionsObj.GetPowerPtsAbsolute(u)
                    .TempUnitPowerAbs = CInt(.TempUnitPowerWithoutMatrixAbs * strengthMod / 100)
                    .TempUnitPower = CInt(game.HandyFunctionsObj.GetPower(u, .Regime, True) * game.HandyFunctionsObj.GetCombatImprovePercent(u) / 100 * strengthMod / 100)
                    If .LastSupplyPercent > -1 Then .TempLisItemPercentage = .LastSupplyPercent Else .TempLisItemPercentage = 100
                    .TempType = Math.Max(0, game.HandyFunctionsObj.GetLowestSpeed(u, -1, False, -1))

                    ' Category by the largest role: artillery, flak, air (transport air apart),
                    ' engineer, naval, transport, else regular.
                    If GetAIRolePercent(u, NewAIClass.ROLEARTILLERY) > 50 Then
                        .TempCategory = 2
                    ElseIf GetAIRolePercent(u, NewAIClass.ROLEAA) > 50 Then
                        .TempCategory = 5
                    ElseIf GetAIRolePercent(u, NewAIClass.ROLEFIGHTER) + GetAIRolePercent(u, NewAIClass.ROLETACTICALBOMBER) + GetAIRolePercent(u, NewAIClass.ROLESTRATEGICBOMBER) > 50 Then
                        .TempCategory = 3
                    ElseIf game.HandyFunctionsObj.HasUnitAirSF(u) And GetAIRolePercent(u, NewAIClass.ROLETRANSPORTER) > 50 Then
                        .TempCategory = 13
                    ElseIf GetAIRolePercent(u, NewAIClass.ROLEENGINEER) > 50 Then
                        .TempCategory = 4
                    ElseIf game.HandyFunctionsObj.HasUnitNavySF(u) Then
                        If game.HandyFunctionsObj.GetUnitCarryCap(u, 1, False) > 0 Then .TempCategory = 6 Else .TempCategory = 7
                    ElseIf GetAIRolePercent(u, NewAIClass.ROLETRANSPORTER) > 50 Then
                        .TempCategory = 14
                    Else
                        .TempCategory = 1
                    End If
                    .TempCategory2 = 0
                    If .TempCategory <> 14 And .TempCategory <> 13 And GetAIRolePercent(u, NewAIClass.ROLETRANSPORTER) > 25 Then .TempCategory2 = 14

                    ' Soft and hard: attack against soft and hard unit groups as a percentage of
                    ' the unit's average attack, and the share of its power in hard groups.
                    softSum = 0 : hardSum = 0 : hardPts = 0 : allPts = 0
                    For i = 0 To .SFCount
                        sf = .SFList(i)
                        sft = game.Data.SFObj(sf).Type
                        softAtt = 0 : hardAtt = 0
                        softN = 0 : hardN = 0
                        For g = 0 To 99
                            If groupCount(g) > 0 Then
                                If isHardGroup(g) Then
                                    hardAtt += game.Data.SFTypeObj(sft).AttackPower(g) : hardN += 1
                                Else
                                    softAtt += game.Data.SFTypeObj(sft).AttackPower(g) : softN += 1
                                End If
                            End If
                        Next
                        If softN > 0 Then softSum += CInt(game.Data.SFObj(sf).Qty * softAtt / softN)
                        If hardN > 0 Then hardSum += CInt(game.Data.SFObj(sf).Qty * hardAtt / hardN)
                        allPts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sft).PowerPts
                        g = game.Data.SFTypeObj(sft).UnitGroup
                        If g >= 0 And g <= 99 AndAlso isHardGroup(g) Then hardPts += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(sft).PowerPts
                    Next
                    avgAtt = softSum + hardSum
                    If hasHard And hasSoft Then avgAtt = avgAtt / 2.0F
                    If avgAtt > 0 Then
                        .tempSoftAtt = CInt(100 * softSum / avgAtt)
                        .tempHardAtt = CInt(100 * hardSum / avgAtt)
                    Else
                        .tempSoftAtt = 0
                        .tempHardAtt = 0
                    End If
                    If allPts > 0 Then
                        .tempHardPerc = CInt(100 * hardPts / allPts)
                    Else
                        .tempHardPerc = 0
                    End If
                    .tempSoftPerc = 100 - .tempHardPerc
                End If
            End With
        Next

        ' Top units (rule 928 > 0): the strongest regular armour units with at least rule 937 sub
        ' parts; rule 928 = n makes 1 in n of them top units.
        If game.Data.RuleVar(928) > 0 Then
            For u = 0 To game.Data.UnitCounter
                With game.Data.UnitObj(u)
                    If .PreDef = -1 And .X > -1 And .Regime = game.Data.Turn And .TempCategory = 1 And .IsHQ = False Then
                        If GetAIRolePercent(u, NewAIClass.ROLEARMOUR) > 50 Then
                            i = 0
                            If .Historical > -1 Then
                                For g = 0 To 9
                                    If game.Data.HistoricalUnitObj(.Historical).SubParts(g) > -1 Then i += 1
                                Next
                            End If
                            If i >= game.Data.RuleVar(937) Then topList.Add(u, .TempUnitPowerAbs, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End With
            Next
            topList.ReverseSortHighSpeed(False)
            topShare = CInt(Math.Ceiling((topList.Counter + 1) / game.Data.RuleVar(928)))
            For i = 0 To Math.Min(topShare - 1, topList.Counter)
                game.Data.UnitObj(topList.Id(i)).TempTopUnit = True
            Next
        End If

        ' A regular unit sharing a hex with own artillery, flak or transport that has no other
        ' regular unit beside it stays as its protector.
        For u = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                If .PreDef = -1 And .X > -1 And .Y > -1 And .X <= map.MapWidth And .Y <= map.MapHeight And .Regime = game.Data.Turn Then
                    If Not hexDone(.X, .Y) Then
                        hexDone(.X, .Y) = True
                        needsProtection = False
                        protector = -1
                        protectors = 0
                        For i = 0 To map.HexObj(.X, .Y).UnitCounter
                            g = map.HexObj(.X, .Y).UnitList(i)
                            If game.Data.UnitObj(g).Regime = game.Data.Turn Then
                                If game.Data.UnitObj(g).TempCategory = 2 Or game.Data.UnitObj(g).TempCategory = 5 Or game.Data.UnitObj(g).TempCategory = 14 Or game.Data.UnitObj(g).TempCategory2 = 14 Then
                                    needsProtection = True
                                ElseIf game.Data.UnitObj(g).TempCategory = 1 And game.Data.UnitObj(g).IsHQ = False Then
                                    protectors += 1
                                    protector = g
                                End If
                            End If
                        Next
                        If needsProtection And protectors = 1 Then game.Data.UnitObj(protector).TempProtector = True
                    End If
                End If
            End With
        Next

        ' The average enemy power on a hex holding enemy units.
        hexCount = 0
        powerSum = 0
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If map.HexObj(x, y).UnitCounter > -1 And map.HexObj(x, y).Regime > -1 Then
                    If game.Data.RegimeObj(turnRegime).RegimeRel(map.HexObj(x, y).Regime) = 0 And GetRegime(map.HexObj(x, y).Regime) <> turnRegime Then
                        hexCount += 1
                        For i = 0 To map.HexObj(x, y).UnitCounter
                            powerSum += game.Data.UnitObj(map.HexObj(x, y).UnitList(i)).TempUnitPowerAbs
                        Next
                    End If
                End If
            Next
        Next
        If hexCount > 0 Then VAR_POWERPERENEMYHEX = CInt(powerSum / hexCount) Else VAR_POWERPERENEMYHEX = 0
    End Sub

    ''' <summary>
    ''' The percent of a unit's power points weighted by its subformations' AIRoleScore for rolenr.
    ''' For example, 10x5 points at score 100 plus 5x10 points at score 0 gives 50.
    ''' </summary>
    Public Function GetAIRolePercent(ByVal unr As Integer, ByVal rolenr As Integer) As Integer
        Dim x, typescore, ptsum, sfnr, sftypenr As Integer
        For x = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(x)
            sftypenr = game.Data.SFObj(sfnr).Type
            ptsum += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftypenr).PowerPts
            If game.Data.SFTypeObj(sftypenr).AIRoleScore(rolenr) > 0 Then
                typescore += CInt(game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftypenr).PowerPts * (game.Data.SFTypeObj(sftypenr).AIRoleScore(rolenr) / 100))
            End If
        Next
        If ptsum = 0 Then Return 0
        Return Int((100 * typescore) / ptsum)
    End Function

    ''' <summary>
    ''' How well unit unr's troops hit the troops on hex x,y compared with the enemy forces on the
    ''' whole map: its attack against the defenders' unit groups (weighted by their power points)
    ''' divided by its attack against all enemy troops. 1 means average; the result is kept
    ''' between 0.25 and 4. An empty hex gives 1.
    ''' </summary>
    Public Function GetCombatMatrixModifierVersusHex(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Single
        Dim i, j, k, sf, dsf, u, dunr, turnRegime As Integer
        Dim hexWeight(99) As Long
        Dim mapWeight(99) As Long
        Dim hexTotal, mapTotal As Long
        Dim vsHex, vsMap As Double
        Dim result As Single
        If x < 0 Or y < 0 Or x > map.MapWidth Or y > map.MapHeight Then Return 1.0F
        If map.HexObj(x, y).UnitCounter < 0 Then Return 1.0F
        turnRegime = GetGameDataTurn()
        For i = 0 To map.HexObj(x, y).UnitCounter
            dunr = map.HexObj(x, y).UnitList(i)
            For j = 0 To game.Data.UnitObj(dunr).SFCount
                dsf = game.Data.UnitObj(dunr).SFList(j)
                k = game.Data.SFTypeObj(game.Data.SFObj(dsf).Type).UnitGroup
                If k >= 0 And k <= 99 Then
                    hexWeight(k) += game.Data.SFObj(dsf).Qty * game.Data.SFTypeObj(game.Data.SFObj(dsf).Type).PowerPts
                    hexTotal += game.Data.SFObj(dsf).Qty * game.Data.SFTypeObj(game.Data.SFObj(dsf).Type).PowerPts
                End If
            Next
        Next
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).Regime > -1 Then
                If game.Data.RegimeObj(turnRegime).RegimeRel(game.Data.UnitObj(u).Regime) = 0 And GetRegime(game.Data.UnitObj(u).Regime) <> turnRegime Then
                    For j = 0 To game.Data.UnitObj(u).SFCount
                        dsf = game.Data.UnitObj(u).SFList(j)
                        k = game.Data.SFTypeObj(game.Data.SFObj(dsf).Type).UnitGroup
                        If k >= 0 And k <= 99 Then
                            mapWeight(k) += game.Data.SFObj(dsf).Qty * game.Data.SFTypeObj(game.Data.SFObj(dsf).Type).PowerPts
                            mapTotal += game.Data.SFObj(dsf).Qty * game.Data.SFTypeObj(game.Data.SFObj(dsf).Type).PowerPts
                        End If
                    Next
                End If
            End If
        Next
        If hexTotal = 0 Or mapTotal = 0 Then Return 1.0F
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            For k = 0 To 99
                If hexWeight(k) > 0 Then vsHex += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).AttackPower(k) * hexWeight(k) / hexTotal
                If mapWeight(k) > 0 Then vsMap += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).AttackPower(k) * mapWeight(k) / mapTotal
            Next
        Next
        If vsMap <= 0 Then Return 1.0F
        result = CSng(vsHex / vsMap)
        If result < 0.25F Then result = 0.25F
        If result > 4.0F Then result = 4.0F
        Return result
    End Function

#End Region

#Region "Log"

    Public Sub ClearLog()
        LogCounter = -1
        ReDim LogTxt(1000)
    End Sub

    Public Sub AddLog(ByVal s As String)
        LogCounter += 1
        If LogTxt.GetUpperBound(0) < LogCounter Then ReDim Preserve LogTxt(LogCounter + 1000)
        LogTxt(LogCounter) = s
    End Sub

    ''' <summary>
    ''' Writes the log to logs/DC2AIlog_round#_turn#_name.txt; only with the debug rule (941) on.
    ''' </summary>
    Public Sub WriteLog(ByVal name As String)
        Dim i, a As Integer
        Dim tfile As StreamWriter
        If Not VAR_DEBUG_ON Then Exit Sub
        a = game.HandyFunctionsObj.CheckDiskSpace(Microsoft.VisualBasic.Left(game.AppPath, InStr(game.AppPath, ":")))
        If a > 0 And a < 50 Then MsgBox("Not of space left to write to disk.") : Exit Sub
        tfile = File.CreateText(game.AppPath & "logs/DC2AIlog_round" & game.Data.Round.ToString & "_turn" & game.Data.Turn.ToString & "_" & name & ".txt")
        For i = 0 To LogCounter
            tfile.WriteLine(LogTxt(i))
        Next
        tfile.Close()
    End Sub

    ''' <summary>
    ''' Adds line s to the running log file logs/DC2AIlog_name.txt, when logs are written during
    ''' the game (rule 948).
    ''' </summary>
    Public Sub AppendLog(ByVal name As String, ByVal s As String)
        Dim tfile As StreamWriter
        If game.Data.RuleVar(EventRelatedClass.eInt.LogWriteDuringGame) < 1 Then Exit Sub
        tfile = File.AppendText(game.AppPath & "logs/DC2AIlog_" & name & ".txt")
        tfile.WriteLine(s)
        tfile.Close()
    End Sub

    ''' <summary>
    ''' Writes values (a matrix of map 0 positions from tleft,ttop) as logs/name.jpg: each value is
    ''' printed on its hex, over the drawn hexes when withHexes is set.
    ''' </summary>
    Public Sub Screenshot(ByVal name As String, ByRef values(,) As Integer, ByVal withHexes As Boolean, ByVal tleft As Integer, ByVal ttop As Integer)
        Dim x, y, w, h As Integer
        Dim fs As FileStream
        Dim bm As Bitmap
        Dim g As Graphics
        Dim tfont As New Font("Times New Roman", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        w = values.GetUpperBound(0)
        h = values.GetUpperBound(1)
        fs = New FileStream(game.AppPath & "logs/" & name & ".jpg", FileMode.Create)
        Try
            bm = New Bitmap(w * 40 + 80, h * 32 + 68, Imaging.PixelFormat.Format24bppRgb)
            bm.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(bm)
            DrawText(g, "Matrix : " & name, New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), 10, bm.Height - 15)
            If withHexes Then game.EventRelatedObj.Screenshotgrid(g, w, h, tleft, ttop)
            For x = 0 To w
                For y = 0 To h
                    If values(x, y) <> 0 Then
                        If x Mod 2 = 0 Then
                            DrawTextOutline(g, values(x, y).ToString, tfont, x * 40 + 2, y * 32 + 2)
                        Else
                            DrawTextOutline(g, values(x, y).ToString, tfont, x * 40 + 2, y * 32 + 18)
                        End If
                    End If
                Next
            Next
            g.Dispose()
            bm.Save(fs, Imaging.ImageFormat.Jpeg)
        Catch ex As Exception
        End Try
        fs.Close()
    End Sub

    ''' <summary>
    ''' Logs every front of frontList (id, type, stance, strength, target, units, coordinates) and
    ''' writes the log under name.
    ''' </summary>
    Public Sub LogFronts(ByVal name As String)
        Dim n, p, unr As Integer
        Dim tfront As AIFront
        ClearLog()
        AddLog("FRONTS round " & game.Data.Round.ToString & ", regime " & game.Data.RegimeObj(game.Data.Turn).Name)
        AddLog("")
        For n = 0 To frontList.Counter
            tfront = frontList.Front(n)
            AddLog("FRONT " & tfront.FrontID.ToString & ", type " & tfront.FrontType.ToString & ", stance " & tfront.Stance.ToString & ", avg.strength " & tfront.AverageStrength.ToString & ", unit ratio " & tfront.UnitCountRatio.ToString & ", enemy power " & tfront.enemyPower.ToString & ", front hexes " & tfront.FrontHexes.ToString)
            If tfront.TargetFrontID > -1 Then AddLog("target front " & tfront.TargetFrontID.ToString)
            If tfront.targetX > -1 Then AddLog("target hex " & tfront.targetX.ToString & "," & tfront.targetY.ToString)
            For p = 0 To tfront.coordCount
                AddLog("hex " & tfront.Coords(p).x.ToString & "," & tfront.Coords(p).y.ToString)
            Next
            For p = 0 To tfront.units.counter
                unr = game.HandyFunctionsObj.GetUnitByAIid(tfront.units.AIid(p))
                If unr > -1 Then AddLog("- " & game.Data.UnitObj(unr).Name)
            Next
            For p = 0 To tfront.artUnits.counter
                unr = game.HandyFunctionsObj.GetUnitByAIid(tfront.artUnits.AIid(p))
                If unr > -1 Then AddLog("- " & game.Data.UnitObj(unr).Name & " (artillery)")
            Next
            AddLog("")
        Next
        WriteLog(name)
    End Sub

#End Region

#Region "Supply"

    ''' <summary>
    ''' friendlySupplyMatrix: the supply distance of every hex from the AI regime's supply sources
    ''' and supply bases, over own hexes (and through ports); friendlySupplyMatrixCameFrom holds
    ''' the hex each route came from.
    ''' </summary>
    Public Sub MakeFriendlySupplyMatrix()
        Dim owner As AIMatrix
        Dim n, reg, i, x, y As Integer
        reg = GetGameDataTurn()
        owner = SetOwnerMatrix(0, 0, map.MapWidth, map.MapHeight)
        friendlySupplyMatrix = New AIMatrix(Me)
        friendlySupplyMatrix.SetAllValuesTo(9999)
        friendlySupplyMatrixCameFrom = New AICoordinateMatrix(Me)
        If reg <= VAR_SUPPLY_ACTIVE.GetUpperBound(0) Then
            For n = 0 To 3
                If VAR_SUPPLY_ACTIVE(reg, n) Then friendlySupplyMatrix.Value(VAR_SUPPLY_X(reg, n), VAR_SUPPLY_Y(reg, n)) = 0
            Next
        End If
        For i = 0 To game.Data.LocCounter
            x = game.Data.LocObj(i).X
            y = game.Data.LocObj(i).Y
            If x > -1 And y > -1 And x <= map.MapWidth And y <= map.MapHeight And game.Data.LocObj(i).Type > -1 Then
                If owner.Value(x, y) = 1 Then
                    If game.Data.LocTypeObj(game.Data.LocObj(i).Type).isSupplySource Or game.Data.LocTypeObj(game.Data.LocObj(i).Type).isSupplyBase Then friendlySupplyMatrix.Value(x, y) = 0
                End If
            End If
        Next
        friendlySupplyMatrix.ExpandAsSimplifiedSupplyMatrix(VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, friendlySupplyMatrixCameFrom, -1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' enemySupplyMatrix: the supply distance from the supply sources and bases of every regime
    ''' at war with the AI, over enemy hexes; enemySupplyMatrixCameFrom holds the route steps and
    ''' enemyBoostMatrix counts, per enemy hex, the enemy hexes whose supply route runs through it.
    ''' </summary>
    Public Sub MakeEnemySupplyMatrix()
        Dim owner As AIMatrix
        Dim n, reg, i, x, y, steps, turnRegime As Integer
        Dim coord As Coordinate
        turnRegime = GetGameDataTurn()
        owner = SetOwnerMatrix(0, 0, map.MapWidth, map.MapHeight)
        enemySupplyMatrix = New AIMatrix(Me)
        enemySupplyMatrix.SetAllValuesTo(9999)
        enemySupplyMatrixCameFrom = New AICoordinateMatrix(Me)
        For reg = 0 To Math.Min(game.Data.RegimeCounter, VAR_SUPPLY_ACTIVE.GetUpperBound(0))
            If GetRegime(reg) <> turnRegime AndAlso game.Data.RegimeObj(turnRegime).RegimeRel(reg) = 0 Then
                For n = 0 To 3
                    If VAR_SUPPLY_ACTIVE(reg, n) Then
                        If owner.Value(VAR_SUPPLY_X(reg, n), VAR_SUPPLY_Y(reg, n)) = 2 Then enemySupplyMatrix.Value(VAR_SUPPLY_X(reg, n), VAR_SUPPLY_Y(reg, n)) = 0
                    End If
                Next
            End If
        Next
        For i = 0 To game.Data.LocCounter
            x = game.Data.LocObj(i).X
            y = game.Data.LocObj(i).Y
            If x > -1 And y > -1 And x <= map.MapWidth And y <= map.MapHeight And game.Data.LocObj(i).Type > -1 Then
                If owner.Value(x, y) = 2 Then
                    If game.Data.LocTypeObj(game.Data.LocObj(i).Type).isSupplySource Or game.Data.LocTypeObj(game.Data.LocObj(i).Type).isSupplyBase Then enemySupplyMatrix.Value(x, y) = 0
                End If
            End If
        Next
        enemySupplyMatrix.ExpandAsSimplifiedSupplyMatrix(VAR_SUPPLY_ENEMY_MOVETYPE, owner, 2, enemySupplyMatrixCameFrom, -1, -1, -1, -1)

        enemyBoostMatrix = New AIMatrix(Me)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If owner.Value(x, y) = 2 And enemySupplyMatrix.Value(x, y) > 0 And enemySupplyMatrix.Value(x, y) < 9999 Then
                    coord = enemySupplyMatrixCameFrom.Value(x, y)
                    steps = 0
                    Do While coord.onmap And steps < 9999
                        enemyBoostMatrix.Value(coord.x, coord.y) += 1
                        If enemySupplyMatrix.Value(coord.x, coord.y) = 0 Then Exit Do
                        coord = enemySupplyMatrixCameFrom.Value(coord.x, coord.y)
                        steps += 1
                    Loop
                End If
            Next
        Next
    End Sub

#End Region

#Region "Matrices"

    ''' <summary>
    ''' Ownership of the window twidth x theight from tleft,ttop: 1 own (the AI regime or its
    ''' vassals), 3 allied, 2 at war, 0 at peace, nobody or off the map.
    ''' </summary>
    Public Function SetOwnerMatrix(ByVal tleft As Integer, ByVal ttop As Integer, ByVal twidth As Integer, ByVal theight As Integer) As AIMatrix
        Dim x, y, rx, ry, reg, turnRegime As Integer
        Dim owner As New AIMatrix(Me, twidth, theight, ttop, tleft)
        turnRegime = GetGameDataTurn()
        For x = 0 To twidth
            For y = 0 To theight
                rx = GetRealX(x, tleft)
                ry = y + ttop
                If rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight Then
                    reg = map.HexObj(rx, ry).Regime
                    If reg > -1 Then
                        If GetRegime(reg) = turnRegime Then
                            owner.Value(x, y) = 1
                        ElseIf game.HandyFunctionsObj.IsAlliedOrSelf(reg, turnRegime) Then
                            owner.Value(x, y) = 3
                        ElseIf game.Data.RegimeObj(turnRegime).RegimeRel(reg) = 0 Then
                            owner.Value(x, y) = 2
                        End If
                    End If
                End If
            Next
        Next
        Return owner
    End Function

    ''' <summary>
    ''' VP of every hex of map 0 as the AI regime values it: the hex VP plus its own AIVP layer.
    ''' </summary>
    Public Function SetVPMatrix() As AIMatrix
        Dim x, y, turnRegime As Integer
        Dim vp As New AIMatrix(Me)
        turnRegime = GetGameDataTurn()
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                vp.Value(x, y) = map.HexObj(x, y).VP
                If Not IsNothing(game.Data.RegimeObj(turnRegime).AIVP(0)) Then vp.Value(x, y) += game.Data.RegimeObj(turnRegime).AIVP(0).Value(x, y)
                If vp.Value(x, y) < 0 Then vp.Value(x, y) = 0
            Next
        Next
        Return vp
    End Function

    ''' <summary>
    ''' VP (times 10) averaged over VAR_FRONTLINE_DEPTH hexes, in the window of frontArea and kept
    ''' only on the hexes of front frontID (all hexes for -1), so hexes near valuable ground count
    ''' too.
    ''' </summary>
    Public Function SetAveragedVPMatrix(ByRef frontArea As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Dim x, y, rx, ry, turnRegime As Integer
        Dim vp As New AIMatrix(Me, frontArea.Width, frontArea.Height, frontArea.Top, frontArea.Left)
        turnRegime = GetGameDataTurn()
        For x = 0 To vp.Width
            For y = 0 To vp.Height
                rx = GetRealX(x, vp.Left)
                ry = y + vp.Top
                If rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight Then
                    vp.Value(x, y) = map.HexObj(rx, ry).VP
                    If Not IsNothing(game.Data.RegimeObj(turnRegime).AIVP(0)) Then vp.Value(x, y) += game.Data.RegimeObj(turnRegime).AIVP(0).Value(rx, ry)
                    vp.Value(x, y) = Math.Max(0, vp.Value(x, y)) * 10
                End If
            Next
        Next
        vp = vp.AverageValuesForAnyRegime(VAR_FRONTLINE_DEPTH, False, False)
        If frontID > -1 Then vp.RemoveValuesByNotMask(frontArea, frontID)
        Return vp
    End Function

    ''' <summary>
    ''' The fronts on the theater's window: each hex holds the FrontID that frontMatrix gives it.
    ''' useZones: a zone front (FrontID 1000000 + zone) also owns its own hexes of that zone.
    ''' extendOwn: own hexes in no front join the nearest front (front frontID only, or every
    ''' front with -1) up to VAR_FRONTLINE_DEPTH hexes away. extendEnemy: the same into enemy
    ''' hexes, so an attacking front reaches behind the enemy line.
    ''' </summary>
    Public Function SetFrontAreaMatrix(ByRef theater As AITheater, ByRef owner As AIMatrix, ByVal frontID As Integer, ByVal useZones As Boolean, ByVal extendOwn As Boolean, ByVal extendEnemy As Boolean) As AIMatrix
        Dim x, y, rx, ry, d, wave, side, mx, my, changed As Integer
        Dim coord As Coordinate
        Dim area As New AIMatrix(Me, theater.Width, theater.Height, theater.Top, theater.Left)
        Dim setInWave(,) As Integer
        For x = 0 To area.Width
            For y = 0 To area.Height
                rx = GetRealX(x, area.Left)
                ry = y + area.Top
                If rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight Then
                    area.Value(x, y) = frontMatrix.Value(rx, ry)
                    If useZones And frontID >= 1000000 Then
                        If VAR_MATRIX_ZONES.Value(rx, ry) + 1000000 = frontID And owner.Value(x, y) = 1 Then area.Value(x, y) = frontID
                    End If
                End If
            Next
        Next

        For side = 1 To 2
            If (side = 1 And extendOwn) Or (side = 2 And extendEnemy) Then
                ReDim setInWave(area.Width, area.Height)
                For wave = 1 To VAR_FRONTLINE_DEPTH
                    changed = 0
                    For x = 0 To area.Width
                        For y = 0 To area.Height
                            If area.Value(x, y) = 0 And owner.Value(x, y) = side Then
                                rx = GetRealX(x, area.Left)
                                ry = y + area.Top
                                If rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight Then
                                    For d = 0 To 5
                                        coord = TempHexNeighbour(rx, ry, d)
                                        If coord.onmap Then
                                            mx = GetMatrixX(coord.x, area.Left)
                                            my = coord.y - area.Top
                                            If mx >= 0 And my >= 0 And mx <= area.Width And my <= area.Height Then
                                                If area.Value(mx, my) > 0 And setInWave(mx, my) < wave And (frontID = -1 Or area.Value(mx, my) = frontID) Then
                                                    area.Value(x, y) = area.Value(mx, my)
                                                    setInWave(x, y) = wave
                                                    changed += 1
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    Next
                    If changed = 0 Then Exit For
                Next
            End If
        Next
        Return area
    End Function

    ''' <summary>
    ''' Numbers the connected land masses of map 0 1, 2, ... (sea and AI-blocked hexes are 0).
    ''' </summary>
    Public Function SetLandIDMatrix() As AIMatrix
        Dim x, y As Integer
        Dim land As New AIMatrix(Me)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If Not game.Data.LandscapeTypeObj(map.HexObj(x, y).LandscapeType).IsSea And game.Data.LandscapeTypeObj(map.HexObj(x, y).LandscapeType).AIBlock < 1 Then land.Value(x, y) = 1
            Next
        Next
        Return NumberConnectedAreas(land)
    End Function

    ''' <summary>
    ''' Numbers the connected areas of map 0 whose AreaCode(slot) is above 0 (land on a height
    ''' map) 1, 2, ...; all other hexes are 0.
    ''' </summary>
    Public Function SetLandIDMatrixAreaCode(ByVal slot As Integer) As AIMatrix
        Dim x, y As Integer
        Dim land As New AIMatrix(Me)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If map.HexObj(x, y).AreaCode(slot) > 0 Then land.Value(x, y) = 1
            Next
        Next
        Return NumberConnectedAreas(land)
    End Function

    ''' <summary>
    ''' Numbers the connected seas of map 0 1, 2, ...; land is 0. With onlyUnblocked, AI-blocked
    ''' sea hexes are left out too.
    ''' </summary>
    Public Function SetSeaIDMatrix(ByVal onlyUnblocked As Boolean) As AIMatrix
        Dim x, y As Integer
        Dim sea As New AIMatrix(Me)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If game.Data.LandscapeTypeObj(map.HexObj(x, y).LandscapeType).IsSea Then
                    If Not onlyUnblocked Or game.Data.LandscapeTypeObj(map.HexObj(x, y).LandscapeType).AIBlock < 1 Then sea.Value(x, y) = 1
                End If
            Next
        Next
        Return NumberConnectedAreas(sea)
    End Function

    ''' <summary>
    ''' Numbers the connected areas of the hexes where mask is 1 (1, 2, ... in scan order); the
    ''' other hexes are 0.
    ''' </summary>
    Private Function NumberConnectedAreas(ByRef mask As AIMatrix) As AIMatrix
        Dim x, y, newId As Integer
        Dim ids As New AIMatrix(Me)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If mask.Value(x, y) = 1 And ids.Value(x, y) = 0 Then
                    newId += 1
                    ids.Value(x, y) = newId
                    ids.ExpandValueWithoutRegimesWithMaskAndMax(newId, mask, 1, 999999)
                End If
            Next
        Next
        Return ids
    End Function

    ''' <summary>
    ''' The power (TempUnitPowerAbs) of enemy units, or of own units with friendly, summed per hex.
    ''' With onlyBorder only units on hexes touching the other side's ground count.
    ''' </summary>
    Public Function SetMatrixUnitPower(ByVal onlyBorder As Boolean, ByVal friendly As Boolean) As AIMatrix
        Dim x, y, i, d, unr, otherSide As Integer
        Dim touching As Boolean
        Dim coord As Coordinate
        Dim owner As AIMatrix = SetOwnerMatrix(0, 0, map.MapWidth, map.MapHeight)
        Dim power As New AIMatrix(Me)
        If friendly Then otherSide = 2 Else otherSide = 1
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If map.HexObj(x, y).UnitCounter > -1 And ((friendly And owner.Value(x, y) = 1) Or (Not friendly And owner.Value(x, y) = 2)) Then
                    touching = True
                    If onlyBorder Then
                        touching = False
                        For d = 0 To 5
                            coord = TempHexNeighbour(x, y, d)
                            If coord.onmap AndAlso owner.Value(coord.x, coord.y) = otherSide Then touching = True
                        Next
                    End If
                    If touching Then
                        For i = 0 To map.HexObj(x, y).UnitCounter
                            unr = map.HexObj(x, y).UnitList(i)
                            power.Value(x, y) += game.Data.UnitObj(unr).TempUnitPowerAbs
                        Next
                    End If
                End If
            Next
        Next
        Return power
    End Function

    ''' <summary>
    ''' 1 on enemy hexes that hold units or carry a road, 0 elsewhere: the seeds of the enemy's
    ''' held ground.
    ''' </summary>
    Public Function SetMatrixEnemyUnitsAndRoadHexes() As AIMatrix
        Dim x, y As Integer
        Dim owner As AIMatrix = SetOwnerMatrix(0, 0, map.MapWidth, map.MapHeight)
        Dim tmat As New AIMatrix(Me)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If owner.Value(x, y) = 2 Then
                    If map.HexObj(x, y).UnitCounter > -1 Or game.HandyFunctionsObj.HasHexRoad(x, y, 0) Then tmat.Value(x, y) = 1
                End If
            Next
        Next
        Return tmat
    End Function

    ''' <summary>
    ''' Own strength against the threat on the line hexes, on the 1 (very weak) to 5 (overwhelming)
    ''' scale of AIFront.AverageStrength: 3 at equal power, one step per doubling. Own power is
    ''' the power of own units standing on own ground (fuzzyOwn 2), averaged over
    ''' VAR_FRONTLINE_DEPTH; the threat weighs the border threat twice against the total threat.
    ''' Hexes of nobody (friendlyHexMap 0) get nothing; with onlyLine only borderLine hexes get a
    ''' value.
    ''' </summary>
    Public Function InitFrontlinesStrength(ByRef borderLine As AIMatrix, ByRef borderThreat As AIMatrix, ByRef totalThreat As AIMatrix, ByRef friendlyHexMap As AIMatrix, ByRef fuzzyOwn As AIMatrix, ByVal onlyLine As Boolean) As AIMatrix
        Dim x, y, threat As Integer
        Dim strength As Double
        Dim ownPower As AIMatrix = SetMatrixUnitPower(False, True)
        Dim result As New AIMatrix(Me)
        ownPower.RemoveValuesByNotMask(fuzzyOwn, 2)
        ownPower = ownPower.AverageValuesForAnyRegime(VAR_FRONTLINE_DEPTH, False, False)
        For x = 0 To map.MapWidth
            For y = 0 To map.MapHeight
                If friendlyHexMap.Value(x, y) > 0 And (borderLine.Value(x, y) > 0 Or Not onlyLine) Then
                    threat = CInt((borderThreat.Value(x, y) * 2 + totalThreat.Value(x, y)) / 3)
                    If threat < 1 Then
                        result.Value(x, y) = 5
                    ElseIf ownPower.Value(x, y) < 1 Then
                        result.Value(x, y) = 1
                    Else
                        strength = 3 + Math.Log(ownPower.Value(x, y) / threat, 2)
                        If strength < 1 Then strength = 1
                        If strength > 5 Then strength = 5
                        result.Value(x, y) = CInt(strength)
                    End If
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills troops and ap for the window twidth x theight from tleft,ttop. troops sums the power of
    ''' the units on each hex (TempUnitPowerAbs with absolutePower, else TempUnitPower); with
    ''' onlyFrontID above -1 own units count only when they belong (AIGroup) to that front, and with
    ''' a plan and excludeReserves own units of reserve fronts (FrontType 2) are left out, as the
    ''' world simulation delivers them later. ap holds, per hex, the most action points an own unit
    ''' there has (its lowest subformation AP with currentAP, else a full turn of 100), counted only
    ''' for units of front frontID or standing in its hexes of frontArea (all own units when frontID
    ''' is -1).
    ''' </summary>
    Public Sub SetTroopsAndAPMatrix(ByRef troops As AIMatrix, ByRef ap As AIMatrix, ByVal twidth As Integer, ByVal theight As Integer, ByVal tleft As Integer, ByVal ttop As Integer, ByVal plan As AIFrontList, ByVal onlyFrontID As Integer, ByVal absolutePower As Boolean, ByVal currentAP As Boolean, ByRef frontArea As AIMatrix, ByVal frontID As Integer, ByVal excludeReserves As Boolean)
        Dim unr, mx, my, unitAP, turnRegime As Integer
        Dim isOwn, counts As Boolean
        Dim tfront As AIFront
        troops = New AIMatrix(Me, twidth, theight, ttop, tleft)
        ap = New AIMatrix(Me, twidth, theight, ttop, tleft)
        turnRegime = GetGameDataTurn()
        For unr = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(unr)
                If .PreDef = -1 And .X > -1 And .Y > -1 And .Regime > -1 Then
                    mx = GetMatrixX(.X, tleft)
                    my = .Y - ttop
                    If mx >= 0 And my >= 0 And mx <= twidth And my <= theight Then
                        isOwn = (GetRegime(.Regime) = turnRegime)
                        counts = True
                        If isOwn And onlyFrontID > -1 And .AIGroup <> onlyFrontID Then counts = False
                        If isOwn And excludeReserves And Not IsNothing(plan) Then
                            tfront = plan.FindFront(.AIGroup)
                            If Not IsNothing(tfront) Then
                                If tfront.FrontType = 2 Then counts = False
                            End If
                        End If
                        If counts Then
                            If absolutePower Then troops.Value(mx, my) += .TempUnitPowerAbs Else troops.Value(mx, my) += .TempUnitPower
                            If isOwn Then
                                If frontID = -1 Or .AIGroup = frontID Or (Not IsNothing(frontArea) AndAlso frontArea.Value(mx, my) = frontID) Then
                                    If currentAP Then unitAP = game.HandyFunctionsObj.GetLowestAp(unr) Else unitAP = 100
                                    If unitAP > ap.Value(mx, my) Then ap.Value(mx, my) = unitAP
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Sets every hex of troops (window twidth x theight from tleft,ttop) that holds own units to
    ''' the summed TempUnitPower of all own units there; air units count only with includeAir.
    ''' </summary>
    Public Sub SetTroopsWithOwnTempPower(ByRef troops As AIMatrix, ByVal twidth As Integer, ByVal theight As Integer, ByVal tleft As Integer, ByVal ttop As Integer, ByVal includeAir As Boolean)
        Dim x, y, rx, ry, i, unr, turnRegime, total As Integer
        Dim found As Boolean
        turnRegime = GetGameDataTurn()
        For x = 0 To twidth
            For y = 0 To theight
                rx = GetRealX(x, tleft)
                ry = y + ttop
                If rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight Then
                    total = 0
                    found = False
                    For i = 0 To map.HexObj(rx, ry).UnitCounter
                        unr = map.HexObj(rx, ry).UnitList(i)
                        If GetRegime(game.Data.UnitObj(unr).Regime) = turnRegime Then
                            If includeAir Or game.Data.UnitObj(unr).TempCategory <> 3 Then
                                total += game.Data.UnitObj(unr).TempUnitPower
                                found = True
                            End If
                        End If
                    Next
                    If found Then troops.Value(x, y) = total
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Per hex of the theater: the TempUnitPower of the front's units (regular and artillery) that
    ''' can reach it this turn by their move cost matrices, moving in or attacking it from a
    ''' neighbour hex.
    ''' </summary>
    Public Function SetTroopReach(ByRef theater As AITheater) As AIMatrix
        Dim reach As New AIMatrix(Me, theater.Width, theater.Height, theater.Top, theater.Left)
        If Not IsNothing(theater.MoveCostMove) Then AddTroopReach(reach, theater.front.units, theater.MoveCostMove, theater.MoveCostAttack)
        If Not IsNothing(theater.MoveCostArtMove) Then AddTroopReach(reach, theater.front.artUnits, theater.MoveCostArtMove, theater.MoveCostArtAttack)
        Return reach
    End Function

    ''' <summary>
    ''' Adds to reach the TempUnitPower of every unit of the list on the hexes its move cost matrix
    ''' (moveCost, and attackCost per side) lets it reach with its lowest AP, for SetTroopReach.
    ''' </summary>
    Private Sub AddTroopReach(ByRef reach As AIMatrix, ByVal units As AIUnitList, ByVal moveCost() As AIMatrix, ByVal attackCost(,) As AIMatrix)
        Dim i, x, y, d, unr, unitAP As Integer
        Dim reaches As Boolean
        For i = 0 To Math.Min(units.counter, moveCost.GetUpperBound(0))
            unr = game.HandyFunctionsObj.GetUnitByAIid(units.AIid(i))
            If unr > -1 And Not IsNothing(moveCost(i)) Then
                unitAP = game.HandyFunctionsObj.GetLowestAp(unr)
                For x = 0 To reach.Width
                    For y = 0 To reach.Height
                        reaches = (moveCost(i).Value(x, y) <= unitAP)
                        For d = 0 To 5
                            If Not reaches AndAlso Not IsNothing(attackCost(i, d)) Then reaches = (attackCost(i, d).Value(x, y) <= unitAP)
                        Next
                        If reaches Then reach.Value(x, y) += game.Data.UnitObj(unr).TempUnitPower
                    Next
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' How worthwhile it is to advance into each hex of the theater that the AI does not hold
    ''' (tempOwner not 1) and no other front claims: 10 plus 50 per VP (own AIVP layer included),
    ''' 10 per road and 20 for a location, averaged over 2 hexes so the ground leading to it scores
    ''' too. Own hexes are 0.
    ''' </summary>
    Public Function SetAdvanceMatrix(ByRef theater As AITheater, ByRef frontArea As AIMatrix, ByRef tempOwner As AIMatrix) As AIMatrix
        Dim x, y, rx, ry, turnRegime As Integer
        Dim adv As New AIMatrix(Me, theater.Width, theater.Height, theater.Top, theater.Left)
        turnRegime = GetGameDataTurn()
        For x = 0 To adv.Width
            For y = 0 To adv.Height
                rx = GetRealX(x, adv.Left)
                ry = y + adv.Top
                If rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight Then
                    If tempOwner.Value(x, y) <> 1 And map.HexObj(rx, ry).Regime > -1 And (frontArea.Value(x, y) = 0 Or frontArea.Value(x, y) = theater.front.FrontID) Then
                        adv.Value(x, y) = 10 + map.HexObj(rx, ry).VP * 50
                        If Not IsNothing(game.Data.RegimeObj(turnRegime).AIVP(0)) Then adv.Value(x, y) += Math.Max(0, game.Data.RegimeObj(turnRegime).AIVP(0).Value(rx, ry)) * 50
                        adv.Value(x, y) += game.HandyFunctionsObj.HexRoadCount(rx, ry, 0) * 10
                        If map.HexObj(rx, ry).Location > -1 Then adv.Value(x, y) += 20
                    End If
                End If
            Next
        Next
        adv = adv.AverageValuesForAnyRegime(2, False, False)
        adv.RemoveValuesByMask(tempOwner, 1, -1)
        Return adv
    End Function

    ''' <summary>
    ''' Enemy pressure on own hexes: every enemy hex (owner 2) divides its troops (enemyTroops)
    ''' over the own hexes it touches, and each of those gets its share. Only own hexes of front
    ''' frontID in frontline get a value (every own hex with frontID -1 or no frontline); with
    ''' x1 above -1 only enemy hexes inside x1,y1-x2,y2 press.
    ''' </summary>
    Public Function SetEnemyPressureMatrix(ByRef owner As AIMatrix, ByRef enemyTroops As AIMatrix, ByRef frontline As AIMatrix, ByVal frontID As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As AIMatrix
        Return SpreadPressure(owner, enemyTroops, 2, 1, frontline, frontID, x1, y1, x2, y2)
    End Function

    ''' <summary>
    ''' As SetEnemyPressureMatrix, but every touched own hex gets the enemy hex's full troops: the
    ''' most that can fall on it.
    ''' </summary>
    Public Function SetEnemyPressureFullMatrix(ByRef owner As AIMatrix, ByRef enemyTroops As AIMatrix, ByRef frontline As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Dim x, y, d, rx, ry, mx, my As Integer
        Dim coord As Coordinate
        Dim pressure As New AIMatrix(Me, owner.Width, owner.Height, owner.Top, owner.Left)
        For x = 0 To owner.Width
            For y = 0 To owner.Height
                If owner.Value(x, y) = 2 And enemyTroops.Value(x, y) > 0 Then
                    rx = GetRealX(x, owner.Left)
                    ry = y + owner.Top
                    If rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight Then
                        For d = 0 To 5
                            coord = TempHexNeighbour(rx, ry, d)
                            If coord.onmap Then
                                mx = GetMatrixX(coord.x, owner.Left)
                                my = coord.y - owner.Top
                                If mx >= 0 And my >= 0 And mx <= owner.Width And my <= owner.Height AndAlso owner.Value(mx, my) = 1 Then
                                    If frontID < 0 Or IsNothing(frontline) OrElse frontline.Value(mx, my) = frontID Then
                                        pressure.Value(mx, my) += enemyTroops.Value(x, y)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Next
        Return pressure
    End Function

    ''' <summary>
    ''' Own pressure on enemy hexes: every own hex divides its troops over the enemy hexes it
    ''' touches. With x1 above -1 only own hexes inside x1,y1-x2,y2 press.
    ''' </summary>
    Public Function SetFriendlyPressureMatrix(ByRef owner As AIMatrix, ByRef troops As AIMatrix, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As AIMatrix
        Return SpreadPressure(owner, troops, 1, 2, Nothing, -1, x1, y1, x2, y2)
    End Function

    ''' <summary>
    ''' The pressure of SetEnemyPressureMatrix (fromSide 2 on toSide 1) and
    ''' SetFriendlyPressureMatrix (1 on 2): every hex of owner fromSide with troops (inside
    ''' x1,y1-x2,y2 when x1 is above -1) divides them over the toSide hexes it touches, which get
    ''' their share when they are of front frontID in frontline (all of them with frontID -1 or no
    ''' frontline).
    ''' </summary>
    Private Function SpreadPressure(ByRef owner As AIMatrix, ByRef troops As AIMatrix, ByVal fromSide As Integer, ByVal toSide As Integer, ByRef frontline As AIMatrix, ByVal frontID As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As AIMatrix
        Dim x, y, d, rx, ry, mx, my, touched As Integer
        Dim coord As Coordinate
        Dim nx(5), ny(5) As Integer
        Dim pressure As New AIMatrix(Me, owner.Width, owner.Height, owner.Top, owner.Left)
        For x = 0 To owner.Width
            For y = 0 To owner.Height
                If owner.Value(x, y) = fromSide And troops.Value(x, y) > 0 And (x1 = -1 Or (x >= x1 And x <= x2 And y >= y1 And y <= y2)) Then
                    rx = GetRealX(x, owner.Left)
                    ry = y + owner.Top
                    If rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight Then
                        touched = 0
                        For d = 0 To 5
                            coord = TempHexNeighbour(rx, ry, d)
                            If coord.onmap Then
                                mx = GetMatrixX(coord.x, owner.Left)
                                my = coord.y - owner.Top
                                If mx >= 0 And my >= 0 And mx <= owner.Width And my <= owner.Height AndAlso owner.Value(mx, my) = toSide Then
                                    nx(touched) = mx
                                    ny(touched) = my
                                    touched += 1
                                End If
                            End If
                        Next
                        For d = 0 To touched - 1
                            If frontID < 0 Or IsNothing(frontline) OrElse frontline.Value(nx(d), ny(d)) = frontID Then
                                pressure.Value(nx(d), ny(d)) += CInt(troops.Value(x, y) / touched)
                            End If
                        Next
                    End If
                End If
            Next
        Next
        Return pressure
    End Function

    ''' <summary>
    ''' Troops against pressure in percent (100 = even), at most 998, on the hexes of front
    ''' frontID in frontline (every hex with frontID -1); a hex without pressure gets 999 and hexes
    ''' of other fronts 0.
    ''' </summary>
    Public Function SetRatioInPercentage(ByRef troops As AIMatrix, ByRef pressure As AIMatrix, ByRef frontline As AIMatrix, ByVal frontID As Integer) As AIMatrix
        Dim x, y As Integer
        Dim ratio As New AIMatrix(Me, troops.Width, troops.Height, troops.Top, troops.Left)
        For x = 0 To troops.Width
            For y = 0 To troops.Height
                If frontID < 0 Or IsNothing(frontline) OrElse frontline.Value(x, y) = frontID Then
                    If pressure.Value(x, y) > 0 Then
                        ratio.Value(x, y) = CInt(Math.Min(998, 100.0 * troops.Value(x, y) / pressure.Value(x, y)))
                    Else
                        ratio.Value(x, y) = 999
                    End If
                End If
            Next
        Next
        Return ratio
    End Function

    ''' <summary>
    ''' The enemy's troops against own pressure in percent on enemy hexes (at most 998, 999 without
    ''' pressure); other hexes are 0.
    ''' </summary>
    Public Function SetRatioForEnemyInPercentage(ByRef troops As AIMatrix, ByRef pressure As AIMatrix, ByRef owner As AIMatrix) As AIMatrix
        Dim x, y As Integer
        Dim ratio As New AIMatrix(Me, troops.Width, troops.Height, troops.Top, troops.Left)
        For x = 0 To troops.Width
            For y = 0 To troops.Height
                If owner.Value(x, y) = 2 Then
                    If pressure.Value(x, y) > 0 Then
                        ratio.Value(x, y) = CInt(Math.Min(998, 100.0 * troops.Value(x, y) / pressure.Value(x, y)))
                    Else
                        ratio.Value(x, y) = 999
                    End If
                End If
            Next
        Next
        Return ratio
    End Function

    ''' <summary>
    ''' Own supply bottlenecks: from every own hex reached by supply, the route is followed down to
    ''' the source (each step to the neighbour with the lowest supply), and every hex on it counts.
    ''' The count becomes the percentage of the routes that pass the hex (0-100). With
    ''' ownFrontOnly only routes from front's hexes count (its hexes in frontArea, or in frontMatrix
    ''' without a frontArea). spread above 0 lets each value reach that many hexes further at half
    ''' strength per hex.
    ''' </summary>
    Public Function SetFriendlyBottleNeckMatrix(ByRef front As AIFront, ByRef supply As AIMatrix, ByRef owner As AIMatrix, ByVal ownFrontOnly As Boolean, ByVal spread As Integer, ByRef frontArea As AIMatrix) As AIMatrix
        Dim x, y, rx, ry As Integer
        Dim isStart As Boolean
        Dim starts As New AIMatrix(Me, supply.Width, supply.Height, supply.Top, supply.Left)
        For x = 0 To supply.Width
            For y = 0 To supply.Height
                If owner.Value(x, y) = 1 And supply.Value(x, y) > 0 And supply.Value(x, y) < 9999 Then
                    isStart = True
                    If ownFrontOnly And Not IsNothing(front) Then
                        If Not IsNothing(frontArea) Then
                            isStart = (frontArea.Value(x, y) = front.FrontID)
                        Else
                            rx = GetRealX(x, supply.Left)
                            ry = y + supply.Top
                            isStart = (rx >= 0 And ry >= 0 And rx <= map.MapWidth And ry <= map.MapHeight AndAlso frontMatrix.Value(rx, ry) = front.FrontID)
                        End If
                    End If
                    If isStart Then starts.Value(x, y) = 1
                End If
            Next
        Next
        Return BottleNeckCounts(supply, starts, spread)
    End Function

    ''' <summary>
    ''' Enemy supply bottlenecks, as SetFriendlyBottleNeckMatrix on enemy hexes (owner 2) along
    ''' enemySupply. Routes start only from enemy hexes that could be supplied at all
    ''' (enemySupplyIdeal below 9999); with ownFrontOnly only from enemy hexes in front's area.
    ''' </summary>
    Public Function SetEnemyBottleNeckMatrix_DC4version(ByRef front As AIFront, ByRef frontArea As AIMatrix, ByRef enemySupply As AIMatrix, ByRef owner As AIMatrix, ByVal ownFrontOnly As Boolean, ByVal spread As Integer, ByRef enemySupplyIdeal As AIMatrix) As AIMatrix
        Dim x, y As Integer
        Dim isStart As Boolean
        Dim starts As New AIMatrix(Me, enemySupply.Width, enemySupply.Height, enemySupply.Top, enemySupply.Left)
        For x = 0 To enemySupply.Width
            For y = 0 To enemySupply.Height
                If owner.Value(x, y) = 2 And enemySupply.Value(x, y) > 0 And enemySupply.Value(x, y) < 9999 Then
                    isStart = True
                    If Not IsNothing(enemySupplyIdeal) Then isStart = (enemySupplyIdeal.Value(x, y) < 9999)
                    If isStart And ownFrontOnly And Not IsNothing(front) And Not IsNothing(frontArea) Then isStart = (frontArea.Value(x, y) = front.FrontID)
                    If isStart Then starts.Value(x, y) = 1
                End If
            Next
        Next
        Return BottleNeckCounts(enemySupply, starts, spread)
    End Function

    ''' <summary>
    ''' The bottleneck counts of both bottleneck matrices: from every hex marked 1 in starts the
    ''' supply route is followed down to its source, always to the neighbour with the lowest lower
    ''' supply value, and every hex passed counts. The counts become percentages of the routes
    ''' (0-100), then spread at half strength per hex over spread hexes.
    ''' </summary>
    Private Function BottleNeckCounts(ByRef supply As AIMatrix, ByRef starts As AIMatrix, ByVal spread As Integer) As AIMatrix
        Dim x, y, rx, ry, routes, cx, cy, d, mx, my, bestX, bestY, bestValue, steps As Integer
        Dim coord As Coordinate
        Dim counts As New AIMatrix(Me, supply.Width, supply.Height, supply.Top, supply.Left)
        For x = 0 To supply.Width
            For y = 0 To supply.Height
                If starts.Value(x, y) = 1 Then
                    routes += 1
                    cx = x
                    cy = y
                    steps = 0
                    Do
                        rx = GetRealX(cx, supply.Left)
                        ry = cy + supply.Top
                        If rx < 0 Or ry < 0 Or rx > map.MapWidth Or ry > map.MapHeight Then Exit Do
                        bestValue = supply.Value(cx, cy)
                        bestX = -1
                        For d = 0 To 5
                            coord = TempHexNeighbour(rx, ry, d)
                            If coord.onmap Then
                                mx = GetMatrixX(coord.x, supply.Left)
                                my = coord.y - supply.Top
                                If mx >= 0 And my >= 0 And mx <= supply.Width And my <= supply.Height Then
                                    If supply.Value(mx, my) < bestValue Then
                                        bestValue = supply.Value(mx, my)
                                        bestX = mx
                                        bestY = my
                                    End If
                                End If
                            End If
                        Next
                        If bestX = -1 Then Exit Do
                        counts.Value(bestX, bestY) += 1
                        cx = bestX
                        cy = bestY
                        steps += 1
                    Loop While bestValue > 0 And steps < 9999
                End If
            Next
        Next
        If routes > 0 Then
            For x = 0 To counts.Width
                For y = 0 To counts.Height
                    counts.Value(x, y) = CInt(Math.Min(100, 100.0 * counts.Value(x, y) / routes))
                Next
            Next
        End If
        If spread > 0 Then counts.ExpandValueWithoutConditionsHighest(spread, 50, 0)
        Return counts
    End Function

#End Region

#Region "Turn"

    ''' <summary>
    ''' The military turn of the AI regime in Turn. Its sand table (RegimeClass.sandAI, saved with
    ''' the game) is set up from its corps HQs (historical type 5) the first time and brought up to
    ''' date on later turns; PrepareExecuteDelegate makes the fronts of masterPlan and frontList
    ''' from it and sets the turn's values and matrices (SetVars, SetTemp, supply, fronts). The sand
    ''' table and the fronts are planned on the fuzzy owners AutoSetup and ReSetup switch on; the
    ''' real owners are put back before the fronts move. The plan is played out on an AIWorld,
    ''' which gives every front its statistics, and then every front's theater plans its moves and
    ''' carries them out.
    ''' </summary>
    Public Sub ExecuteTurn()
        Dim sand As SandAIClass
        Dim world As AIWorld
        Dim n As Integer
        sand = game.Data.RegimeObj(game.Data.Turn).sandAI
        If IsNothing(sand) Then
            sand = New SandAIClass(Me)
            game.Data.RegimeObj(game.Data.Turn).sandAI = sand
            sand.AutoSetup(5)
        Else
            sand.ReSetup()
        End If
        sand.PrepareExecuteDelegate(True)
        game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn, False)
        world = New AIWorld(Me, frontList)
        world.CellularAutomatonStartXIterations(2)
        world.GetScore("world", VAR_DEBUG_ON, frontList, False)
        For n = 0 To frontList.Counter
            ExecuteFront(frontList.Front(n))
        Next
    End Sub

    ''' <summary>
    ''' Plans the moves of one front with its theater and carries them out. Reserve (2), engineer
    ''' (6), strategic (10) and escape (12) fronts plan once. A line front (1) is scored as it
    ''' stands (SetScore without moves); then, on the attack (stance 3), it attacks hex after hex
    ''' (SetAttackMove, each hex tried once, also one it finds no moves for) and afterwards defends
    ''' with the units that have not moved (SetDefendMove, one unit a step), until no step is left.
    ''' A step that scores at least as well as standing still goes into the theater's picture
    ''' (ImplementMoveList) and is carried out; after an attack the theater takes its units and the
    ''' enemy's again (SetMoveCost, SetEnemyMoveCost), as the battles may have killed some.
    ''' </summary>
    Private Sub ExecuteFront(ByVal front As AIFront)
        Dim th As AITheater
        Dim passList, tempPassList, tryPassList As PassHexList
        Dim moved As New SimpleList
        Dim noMoveScore As Integer
        th = New AITheater(Me, front, frontList)
        If front.FrontType = 2 Then
            th.InitializeReserve()
            th.SetReserveMove()
        ElseIf front.FrontType = 6 Then
            th.InitializeEngineer()
            th.SetEngineerMove()
        ElseIf front.FrontType = 10 Then
            th.InitializeStrategic()
            th.SetStrategicMove()
        ElseIf front.FrontType = 12 Then
            th.Initialize(1)
            th.SetEscapeMove()
        Else
            th.Initialize(1)
            th.SetScore(False, False, -2)
            noMoveScore = th.Score
            passList = New PassHexList
            tempPassList = New PassHexList
            tryPassList = New PassHexList
            If front.Stance = 3 Then
                Do
                    th.MoveList = th.SetAttackMove(passList, tempPassList, tryPassList, 0)
                    If th.triedX = -1 Then Exit Do
                    passList.AddCoord(th.triedX, th.triedY, 1)
                    If th.MoveList.Counter = -1 Then Continue Do
                    th.SetScore(False, True, th.triedX, th.triedY)
                    If th.Score >= noMoveScore Then
                        th.ImplementMoveList()
                        ExecuteMoveList(th.MoveList, moved)
                        th.SetMoveCost(0, False)
                        th.SetEnemyMoveCost(30, 100)
                    End If
                Loop
            End If
            Do
                th.SetDefendMove(passList, tempPassList, tryPassList, 0, False, moved)
                If th.MoveList.Counter = -1 Or th.triedX = -1 Then Exit Do
                th.SetScore(False)
                If th.Score >= noMoveScore Then
                    th.ImplementMoveList()
                    ExecuteMoveList(th.MoveList, moved)
                Else
                    tryPassList.AddCoord(th.triedX, th.triedY, 2)
                End If
            Loop
            Exit Sub
        End If
        ExecuteMoveList(th.MoveList, moved)
    End Sub

    ''' <summary>
    ''' Carries out a theater's moves on the map: every unit moves to MoveTo (and on to finalTo)
    ''' when its action points reach it; then the units attacking one hex fight one battle,
    ''' artillery fire (order 11) and air strikes (14) before the assault (2). Every unit of the
    ''' list goes into moved (by AIid).
    ''' </summary>
    Private Sub ExecuteMoveList(ByVal moves As AIMoveList, ByRef moved As SimpleList)
        Dim i, j, unr, pass, order As Integer
        Dim tmove As AIMove
        Dim target As Coordinate
        Dim done() As Boolean
        ReDim done(moves.Counter + 1)
        For i = 0 To moves.Counter
            tmove = moves.Move(i)
            moved.Add(tmove.UnitAIid)
            unr = game.HandyFunctionsObj.GetUnitByAIid(tmove.UnitAIid)
            If unr > -1 And tmove.MoveTo.onmap Then
                MoveUnitTo(unr, tmove.MoveTo.x, tmove.MoveTo.y)
                If tmove.finalTo.onmap Then MoveUnitTo(unr, tmove.finalTo.x, tmove.finalTo.y)
            End If
        Next
        For pass = 0 To 2
            For i = 0 To moves.Counter
                tmove = moves.Move(i)
                order = 2
                If tmove.IsArt Then order = 11
                If tmove.IsAir Then order = 14
                If Not done(i) And tmove.AttackOn.onmap And order = Choose(pass + 1, 11, 14, 2) Then
                    target = tmove.AttackOn
                    target.map = 0
                    game.EditObj.OrderType = order
                    game.EditObj.TempUnitList = New UnitList
                    For j = i To moves.Counter
                        If Not done(j) And moves.Move(j).AttackOn.onmap AndAlso moves.Move(j).AttackOn.x = target.x And moves.Move(j).AttackOn.y = target.y And moves.Move(j).IsArt = tmove.IsArt And moves.Move(j).IsAir = tmove.IsAir Then
                            done(j) = True
                            unr = game.HandyFunctionsObj.GetUnitByAIid(moves.Move(j).UnitAIid)
                            If unr > -1 Then game.EditObj.TempUnitList.add(unr, -1, -1, -1)
                        End If
                    Next
                    If game.EditObj.TempUnitList.counter > -1 Then
                        game.TempCombat = New CombatClass(game, False)
                        If game.TempCombat.Init(target, 1, game.EditObj.TempUnitList, order, False, False, False).OK Then
                            game.TempCombat.DoBattle()
                            game.TempCombat.EndBattle()
                        End If
                        game.TempCombat = Nothing
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Moves unit unr to x,y (ProcessingClass.ExecuteMovement) when its move prediction reaches
    ''' that hex.
    ''' </summary>
    Private Sub MoveUnitTo(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim ux, uy As Integer
        ux = game.Data.UnitObj(unr).X
        uy = game.Data.UnitObj(unr).Y
        If ux = x And uy = y Then Exit Sub
        game.HandyFunctionsObj.MakeMovePrediction(unr, ux, uy, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, False, False, Nothing)
        If game.EditObj.TempValue(0).Value(x, y) < 9999 Then game.ProcessingObj.ExecuteMovement(unr, ux, uy, 0, x, y, 0, False, False)
    End Sub

#End Region

End Class
