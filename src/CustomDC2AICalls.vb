''' <summary>
''' Scenario rules the DC2 AI asks about, read from the scenario's own data: the regime list (SE_Data
''' 143, column 1 is the regime's size class, 1 = major and 2 or more = minor), the diplomacy list
''' (SE_Data 275, the "dipClear" key tells that a war is openly declared) and the game keys (SE_Data
''' 156, row 42 is the difficulty). A scenario without these lists has no custom calls and every
''' rule leaves the AI's own figures as they are.
''' </summary>
Public Class CustomDC2AICalls
    Public ai As DC2AIClass
    Public slotRegimes As Integer
    Public slotDiplomacy As Integer
    Public slotGameKeys As Integer
    Public difficultyLevel As Integer
    ''' <summary>
    ''' Per regime slot: True for a minor regime, taken once when the calls are made.
    ''' </summary>
    Public tempMinor() As Boolean

    Public Sub New(ByRef tai As DC2AIClass)
        Dim reg As Integer
        ai = tai
        slotRegimes = -1
        slotDiplomacy = -1
        slotGameKeys = -1
        If Not IsNothing(ai.game.EventRelatedObj) Then
            slotRegimes = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
            slotDiplomacy = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringlistID("SE_Data", 275, 0, 0))
            slotGameKeys = ai.game.HandyFunctionsObj.GetStringListByID(ai.game.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))
        End If
        If slotGameKeys > -1 Then difficultyLevel = CInt(Val(ai.game.Data.StringListObj(slotGameKeys).GetData(0, 42, 2)))
        ReDim tempMinor(ai.game.Data.RegimeCounter + 1)
        For reg = 0 To ai.game.Data.RegimeCounter
            tempMinor(reg) = CustomIsMinor(reg)
        Next
    End Sub

    Public Function HasCustumCalls() As Boolean
        If slotRegimes > -1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True when regime slot reg has a size class above 1 in the regime list.
    ''' </summary>
    Public Function CustomIsMinor(ByVal reg As Integer) As Boolean
        If slotRegimes = -1 Or reg < 0 Or reg > ai.game.Data.RegimeCounter Then Return False
        If CInt(Val(ai.game.Data.StringListObj(slotRegimes).GetData(0, ai.game.Data.RegimeObj(reg).id, 1))) > 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' CustomIsMinor as it stood when these calls were made (start of the AI turn).
    ''' </summary>
    Public Function tempIsMinor(ByVal reg As Integer) As Boolean
        If reg < 0 Or reg > UBound(tempMinor) Then Return False
        Return tempMinor(reg)
    End Function

    ''' <summary>
    ''' True when attacker is formally at war with the minor regime target (RegimeRel 0) but has not
    ''' declared it openly (dipClear below 1): then the AI should not start a fight there.
    ''' </summary>
    Public Function tempActuallyNotAtWarForAttack(ByVal attacker As Integer, ByVal target As Integer) As Boolean
        Dim dipClear As Integer
        If target < 0 Or attacker < 0 Then Return False
        If Not tempIsMinor(target) Then Return False
        If ai.game.Data.RegimeObj(attacker).RegimeRel(target) <> 0 Then Return False
        If slotDiplomacy = -1 Then Return False
        dipClear = CInt(Val(ai.game.Data.StringListObj(slotDiplomacy).GetData3(0, ai.game.Data.RegimeObj(attacker).id, 1, ai.game.Data.RegimeObj(target).id, 2, "dipClear", 3)))
        If dipClear < 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True when a hex of regime target should not be treated as an enemy hex by attacker: an
    ''' undeclared war with a minor, or with alsoPeace any regime attacker is not at war with.
    ''' </summary>
    Public Function TargetRegimeRelationIsActuallyNotWar(ByVal attacker As Integer, ByVal target As Integer, ByVal alsoPeace As Boolean) As Boolean
        If target < 0 Or attacker < 0 Then Return False
        If target = attacker Then Return False
        If ai.game.Data.RegimeObj(attacker).RegimeRel(target) <> 0 Then Return alsoPeace
        Return tempActuallyNotAtWarForAttack(attacker, target)
    End Function

    ''' <summary>
    ''' With the scenario's own supply network (custom calls present) a front may form round a
    ''' high-VP hex without an HQ standing on a supply source. hq is the HQ asked about, -1 for any.
    ''' </summary>
    Public Function CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ(ByVal hq As Integer) As Boolean
        If Not HasCustumCalls() Then Return False
        If hq > -1 Then
            If ai.game.Data.UnitObj(hq).IsHQ = False Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Multiplier for the force ratio the AI wants before attacking hex x,y. The scenario changes the
    ''' AI's combat help by the two regimes' size classes (as CustomCombatCalls.AIHelpCombatChanger
    ''' does in battle): a minor gets no help against a major, and a major gets 30, 60 or 90 extra
    ''' against a major at difficulty 10, 20 or 30. The ratio scales by how the help the battle will
    ''' give differs from the regime's own AIHelpCombat, which the theater already counts.
    ''' </summary>
    Public Function CustomRuleTheater_MinimalAttackModifier(ByVal x As Integer, ByVal y As Integer, ByVal requiredRatio As Single) As Single
        Dim defender, help, customHelp As Integer
        If Not HasCustumCalls() Then Return 1.0F
        If x < 0 Or y < 0 Or x > ai.map.MapWidth Or y > ai.map.MapHeight Then Return 1.0F
        defender = ai.map.HexObj(x, y).Regime
        If defender < 0 Then Return 1.0F
        help = ai.game.Data.RegimeObj(ai.game.Data.Turn).AIHelpCombat
        If help < 0 Then Return 1.0F
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).AI = False Or ai.game.Data.RegimeObj(defender).AI = False Then Return 1.0F
        customHelp = help
        If CustomIsMinor(ai.game.Data.Turn) And Not CustomIsMinor(defender) Then customHelp = 0
        If Not CustomIsMinor(ai.game.Data.Turn) And Not CustomIsMinor(defender) Then
            If difficultyLevel = 10 Then customHelp += 30
            If difficultyLevel = 20 Then customHelp += 60
            If difficultyLevel >= 30 Then customHelp += 90
        End If
        Return CSng((100 + help) / (100 + customHelp))
    End Function

    ''' <summary>
    ''' Multiplier for the VP value of hex x,y: half for a hex of a minor the AI is not openly at war
    ''' with, since taking it starts a war rather than winning one.
    ''' </summary>
    Public Function CustomRuleTheaterModifiers_VpModifier(ByVal x As Integer, ByVal y As Integer) As Single
        If x < 0 Or y < 0 Or x > ai.map.MapWidth Or y > ai.map.MapHeight Then Return 1.0F
        If tempActuallyNotAtWarForAttack(ai.game.Data.Turn, ai.map.HexObj(x, y).Regime) Then Return 0.5F
        Return 1.0F
    End Function

    ''' <summary>
    ''' Extra troops the world simulation puts on hex x,y: an enemy hex of a minor the AI is not
    ''' openly at war with is not attacked in the simulation's plan, so its troops count double as a
    ''' wall the fronts have to go round.
    ''' </summary>
    Public Function CustomRuleWorld_ExtraTroopsOnHex(ByVal x As Integer, ByVal y As Integer, ByVal troops As Integer) As Integer
        If troops <= 0 Then Return 0
        If tempActuallyNotAtWarForAttack(ai.game.Data.Turn, ai.map.HexObj(x, y).Regime) Then Return troops
        Return 0
    End Function
End Class
