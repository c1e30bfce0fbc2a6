' Holds the shared state of an AI planner class: coordinates, logging switches, marker lists,
' arrays indexed per area, per corps and per group, tuning values, and integer codes for attack
' styles, unit categories and AI roles. MakeFighterCoverage rebuilds FighterMatrix as a map-sized
' grid that sums, for each square, the weighted fighter power of hostile air-capable units able to
' reach it. For each qualifying unit it derives a range from air readiness and has
' MakeMovePrediction fill game.EditObj.TempValue(0). It then scans that grid and adds the unit's
' power to every covered square. Hostility is judged against game.Data.Turn, so the grid is built
' from the viewpoint of the regime whose turn it is.
Option Strict On

Partial Public Class NewAIClass
    Public AAM1 As Coordinate
    Public AAM2 As Coordinate
    Public CMS1 As Coordinate
    Public CMS2 As Coordinate
    ''' <summary>
    ''' Of these three logging switches, only ScreenyLog is read by the method below: it decides
    ''' whether the finished fighter grid is handed to Screenshot.
    ''' </summary>
    Public FullLog As Boolean
    Public DetailLog As Boolean
    Public ScreenyLog As Boolean
    Public MovingIn As Boolean
    Public MarkerList As SimpleList
    Public ArtMarkerList As SimpleList
    Public AirMarkerList As SimpleList
    Public EngineerMarkerList As SimpleList
    Public OpGroup As Integer
    Public AverageVP As Integer
    Public AverageSupplyPercentage As Integer
    Public Attacker As Boolean
    Public Meeting As Boolean
    Public MoveMatrixCounter As Integer
    Public EnemyMatrixCounter As Integer
    Public MadeMove As Boolean
    Public MoveAndAttackRound As Integer
    Public BestMove As SimpleList
    Public HistoryMoveCounter As Integer
    Public HistoryScoreList As SimpleList

    Public FrontlineCount As Integer
    Public AreaCount As Integer
    Public RealAreaCount As Integer
    Public AreaGroup() As Integer
    Public AreaExtraVP() As Integer
    Public OldExtraVP() As Integer
    Public AreaGroupRound As Integer
    Public AreaGroupCount As Integer
    Public CurrentAreaGroup As Integer
    Public AreaMatrixNarrow(,) As Integer
    Public AreaMatrixWide(,) As Integer
    Public AreaBorderNoBridge(,) As Integer
    Public AreaIsExtra() As Boolean
    Public AreaBroadBorder(,) As Integer
    Public AreaNarrowBorder(,) As Integer
    Public AreaBorder(,) As Integer
    Public AreaWideBorder(,) As Integer
    Public HisAreaDistance(,) As Integer
    Public HisAreaDistanceFriendly(,) As Integer
    Public AreaCenter() As Coordinate
    Public AreaBridges() As SimpleList
    Public AreaFuzzyVP() As Integer
    Public AreaDefensive() As Integer
    Public CorpsStrength() As Integer
    Public AreaStrength() As Integer
    Public BestStrategy As SimpleList
    Public tempextraaivp As Boolean
    Public LastRegime As Integer
    Public CounterAttackPossible(,) As Integer
    Public CorpsStrategic() As Boolean
    Public CorpsLoc() As Integer
    Public CorpsTarget() As Integer
    Public CorpsSource() As Integer
    Public CorpsMove() As Integer
    Public CorpsTopGroup() As Integer
    Public CorpsEngineer() As Boolean
    Public AreaOwner() As Integer
    Public AreaEnemy() As Integer
    Public AreaStartEnemy() As Integer
    Public AreaIsHistoricalArea() As Integer
    Public AreaCounterPower() As Integer
    Public AreaCounterDirections(,) As Integer
    Public AreaCounterRegime(,) As Integer
    Public AreaCounterStep() As Integer
    Public AverageAreaEntrench() As Integer
    Public CorpsMoveProgress() As Integer
    Public CorpsStance() As Integer
    Public CorpsStartLoc() As Integer
    Public CorpsFirstAreaBattle() As Integer
    Public CorpsTopRatio() As Single
    Public CorpsBottleneck() As Integer
    Public CorpsOldDefend() As Integer
    Public TempGroupHQ() As Integer
    Public CorpsTempStrength() As Integer
    Public FriendlySupply() As Integer
    Public StartFriendlySupply() As Integer
    Public EnemySupply() As Integer
    Public AreaSteps(,) As Integer
    Public CorpsEntrench() As Integer
    Public EnemySupplyGone() As Integer
    Public StartEnemySupplyGone() As Integer
    Public CorpsAirStrength() As Integer
    Public CorpsTempAirStrength() As Integer
    Public CorpsAirEffect() As Integer
    Public corpsstartStrength() As Integer
    Public CorpsLandStrength() As Integer
    Public CorpsPowerLeft() As Integer
    Public CorpsAttack() As Integer
    Public CorpsDefend() As Integer
    Public TempTroops As SimpleList
    Public TempTotVP As Integer
    Public TempCurVP As Integer
    Private TempPowerAbove As SimpleList
    Public GlobalVar As Integer
    Public GroupCounter As Integer
    Public GroupType() As Integer
    Public GroupHis() As Integer
    Public GroupName() As String
    Public GroupAttack() As Integer
    Public GroupDefend() As Integer
    Public GroupFallBack() As Integer
    Public GroupFollowUp() As Integer
    Public TempGroupTarget() As Integer
    Public GroupHQNeed() As Integer
    Public ErsatzGroupCounter As Integer
    Public TempAverageHQPower As Integer
    Public SeaCount As Integer
    Public SeaBorder(,) As Integer
    Public SeaMatrix(,) As Integer


    Public ATTACK_MINIMUM_ACTUAL_ATTACK As Integer
    Public ATTACKERRATIO As Single
    Public DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE As Integer
    Public DIFFICULTY_LEVEL_STRATEGY_MOVES As Integer

    ''' <summary>
    ''' Attack style codes run from 1 to 3, ordered from defensive to offensive.
    ''' </summary>
    Const ATTACK_STYLE_DEFENSIVE As Integer = 1
    Const ATTACK_STYLE_NORMAL As Integer = 2
    Const ATTACK_STYLE_OFFENSIVE As Integer = 3

    Const STRATEGY_MOVETYPE As Integer = 3
    Const STRATEGY_AIRMOVECOST As Integer = 4
    Const STRATEGY_AVAILABLEFORSTRATEGIC As Single = 2
    Const STRATEGY_MOUNTAINLT As Integer = 6

    ''' <summary>
    ''' Unit category codes (1 to 8) and the role codes below (1 to 19) are plain integers;
    ''' ROLEFIGHTER, 13, is the role MakeFighterCoverage weights by.
    ''' </summary>
    Public Const CATEGORY_NORMAL As Integer = 1
    Public Const CATEGORY_ARTILLERY As Integer = 2
    Public Const CATEGORY_AIR As Integer = 3
    Public Const CATEGORY_ENGINEER As Integer = 4
    Public Const CATEGORY_FLAK As Integer = 5
    Public Const CATEGORY_CARGO As Integer = 6
    Public Const CATEGORY_NAVAL As Integer = 7
    Public Const CATEGORY_AIRTRANSPORT As Integer = 8

    Public CONST_ARTMULTI As Single
    Public CONST_AIRMULTI As Single
    Public CONST_LANDDEFMULTI As Single

    Public Const ROLESTAFF As Integer = 1
    Public Const ROLELANDCAP As Integer = 2
    Public Const ROLESEACAP As Integer = 3
    Public Const ROLEAIRCAP As Integer = 4
    Public Const ROLEENGINEER As Integer = 5
    Public Const ROLEINFANTRY As Integer = 6
    Public Const ROLEINFANTRYSUPPORT As Integer = 7
    Public Const ROLEARTILLERY As Integer = 8
    Public Const ROLEMOBILIZER As Integer = 9
    Public Const ROLEARMOUR As Integer = 10
    Public Const ROLEPARATROOP As Integer = 11
    Public Const ROLEAA As Integer = 12
    Public Const ROLEFIGHTER As Integer = 13
    Public Const ROLETACTICALBOMBER As Integer = 14
    Public Const ROLESTRATEGICBOMBER As Integer = 15
    Public Const ROLETRANSPORTER As Integer = 16
    Public Const ROLECARGOSHIP As Integer = 17
    Public Const ROLESEASUPRIORITY As Integer = 18
    Public Const ROLERAIDER As Integer = 19

    Public StrTempCorps() As Integer
    Public StrTempCorpsMod() As Single
    Public StrTempCorpsCounter As Integer
    Public StrCurSides() As Integer
    Public StrConsistSame As Integer
    Public StrConsistDifferent As Integer
    Public StrCounterAttack(,) As Integer
    Public StrLandEnemySupply() As Integer
    Public StartStrLandEnemySupply() As Integer
    Public StrOrigAreaOwner() As Integer
    Public StrAreaEntrench() As Integer
    Public StrAreaNegPow() As Integer
    Public game As GameClass
    Public LogTxt() As String
    Public LogCounter As Integer
    Public LogTxt2() As String
    Public LogCounter2 As Integer

    ''' <summary>
    ''' Rebuilds FighterMatrix on every call, discarding earlier coverage. The regime whose turn it
    ''' is gets no entries, so the grid measures enemy air threat only. When alllog is set, AddLog
    ''' also names each contributing enemy unit.
    ''' </summary>
    Public Sub MakeFighterCoverage(ByVal alllog As Boolean)
        Dim apointer As Integer
        Dim movetemp As Integer
        Dim squarex, squarey As Integer
        Dim groupticker As Integer
        Dim temppower As Integer
        Dim tempval As Integer
        ' New Integer(W, H) sets upper bounds, so indices run from 0 to MapWidth and 0 to
        ' MapHeight inclusive, matching the loops below. Only map 0's dimensions are used.
        FighterMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        If alllog Then AddLog("MAKE FIGHTER COVERAGE (of enemy fighters! not our own)")

        If alllog Then AddLog("")
        For apointer = 0 To game.Data.UnitCounter
            ' Units of the current turn's regime are skipped, and only units whose PreDef is -1
            ' are considered. The hostility test below then drops regimes that are not hostile.
            If game.Data.UnitObj(apointer).Regime <> game.Data.Turn And game.Data.UnitObj(apointer).PreDef = -1 Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.UnitObj(apointer).Regime, game.Data.Turn) = True Then
                    If game.HandyFunctionsObj.HasUnitAirSF(apointer, False, False, False) = True Then

                        ' The fighter share comes back as a percent. A unit with no fighter share
                        ' adds nothing.
                        groupticker = GetAIRolePercent(apointer, ROLEFIGHTER)
                        If groupticker > 0 Then
                            ' Range is the unit's lowest air readiness scaled by RuleVar(147),
                            ' then rounded by CInt, which rounds halves to even. For example,
                            ' readiness 30 with a factor of 0.5 gives 15. A range of 0 skips the
                            ' unit.
                            movetemp = CInt(game.HandyFunctionsObj.GetLowestAirRdn(apointer, True) * game.Data.RuleVar(147))
                            If movetemp > 0 Then
                                If alllog = True Then AddLog("Enemy unit is adding to enemy fighter coverage: " & game.Data.UnitObj(apointer).Name)
                                ' MakeMovePrediction writes its results into
                                ' game.EditObj.TempValue(0), which the scan below reads. This call
                                ' must therefore come first, and that grid is overwritten for each
                                ' unit.
                                game.HandyFunctionsObj.MakeMovePrediction(apointer, game.Data.UnitObj(apointer).X, game.Data.UnitObj(apointer).Y, game.Data.UnitObj(apointer).Map, False, False, True, False, True, movetemp, False, False, False, False, False, True, False, -1, False, False, Nothing)
                                For squarex = 0 To game.Data.MapObj(0).MapWidth
                                    For squarey = 0 To game.Data.MapObj(0).MapHeight
                                        ' A square counts as covered when its predicted value is
                                        ' at most the range. Every covered square receives the
                                        ' same full amount, with no falloff by distance.
                                        If game.EditObj.TempValue(0).Value(squarex, squarey) <= movetemp Then
                                            ' The arguments here depend only on the unit, so the
                                            ' same power is computed for each covered square.
                                            temppower = GetUnitPower(apointer, True, -1, -1, -1, 2, False, 5.0F, False, False, False)
                                            ' In VB, groupticker / 100 is floating division, so
                                            ' the share is not truncated. For example, 250 power
                                            ' at 40 percent adds CInt(100.0) = 100 to the square.
                                            ' Contributions from several enemy units accumulate in
                                            ' the same square.
                                            tempval = CInt(temppower * (groupticker / 100))
                                            FighterMatrix(squarex, squarey) += tempval
                                        End If
                                    Next
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        Next apointer
        ' The screenshot is taken only after all units have been summed, so it shows the final
        ' grid.
        If ScreenyLog = True Then
            If alllog Then AddLog("Screenshot has been made.")
            Screenshot(1, "EnemyFighterMatrix", FighterMatrix)
        End If
    End Sub
End Class
