''' <summary>
''' One battle on a target hex. Init gathers the attacking units and the enemy units in the target
''' hex and splits their subformations into troops (IList) per unit (UList). Every DoRound lets the
''' troops fire at each other, each shot passing through the modifiers and the CustomCombatCalls
''' callbacks, until one side is gone, the attackers are spent or the round limit is reached.
''' EndBattle then writes the outcome into the game: losses, experience, readiness, morale and
''' action points of the subformations, retreats, the attackers moving in on a won land battle, the
''' hex changing hands, statistics and history. Nothing in the game data changes before EndBattle,
''' and a preview combat (previewMode) never changes it.
''' </summary>
Public Class CombatClass
    Public game As GameClass
    Public customCombatObj As CustomCombatCalls
    Public previewMode As Boolean
    Public dontUseSfx As Boolean
    Public breakContactFire As Boolean

    Public IList() As CombatIndividualClass
    ' ICounter and UCounter are the last used index, -1 when empty.
    Public ICounter As Integer
    Public UList() As CombatUnitClass
    Public UCounter As Integer

    Public AttackerRegime As Integer
    Public DefenderRegime As Integer
    Public TargetX As Integer
    Public TargetY As Integer
    Public CombatTarget As Coordinate
    ' 1 regular, 3 ranged (also intercept fire), 5 airstrike, 11 ambush, 12 rebel attack, 13 air
    ' recon or air bridge. CombatType2 is the report's attack kind: the same, or 15 air lift
    ' landing, 16 air bridge.
    Public CombatType As Integer
    Public CombatType2 As Integer
    Public CombatRound As Integer
    ' Attack multiplier for attacking from several sides, 1 = none.
    Public ConcentricBonus As Single
    ' 0 running, 1 attacker won, 2 defender held, 3 standoff.
    Public BattleEnded As Integer

    ' Combat log. RepFrom is 10000 + IList index for troop reports. RepCom(line, column, report)
    ' holds modifier lines: columns 0 and 1 attack modifier name and percent, 3 and 4 hitpoint
    ' modifier name and percent ("?" when hidden from the player).
    Public RepCounter As Integer
    Public RepType() As Integer
    Public RepTitle() As String
    Public RepText() As String
    Public RepFrom() As Integer
    Public RepRound() As Integer
    Public RepCom(,,) As String

    Public attBattleReport As BattleReportClass
    Public se1carryPointsDelivered As Integer
    Public se1damagePercentage As Integer

    Private RandomObj As Random
    Private MaxRound As Integer
    Private LandBattle As Boolean
    Private InterceptFire As Boolean
    Private AttackSides As Neighbours
    Private AttStackFactor As Single
    Private DefStackFactor As Single
    Private AttStackPts As Integer
    Private StructuralDamage As Integer
    Private UMoveCost() As Integer
    Private UStartAp() As Integer
    Private UPower() As Integer
    Private AllowHistoryForOwnRegime As Boolean
    Private NoHistory As Boolean
    Private BattleApplied As Boolean

    Public Sub New(ByVal tgame As GameClass, ByVal tpreviewMode As Boolean)
        game = tgame
        previewMode = tpreviewMode
        dontUseSfx = tpreviewMode
        customCombatObj = New CustomCombatCalls
        RandomObj = New Random
        ICounter = -1
        ReDim IList(0)
        UCounter = -1
        ReDim UList(0)
        ReDim UMoveCost(0)
        ReDim UStartAp(0)
        ReDim UPower(0)
        RepCounter = -1
        ReDim RepType(0)
        ReDim RepTitle(0)
        ReDim RepText(0)
        ReDim RepFrom(0)
        ReDim RepRound(0)
        ReDim RepCom(60, 4, 0)
        TargetX = -1
        TargetY = -1
        AttackerRegime = -1
        DefenderRegime = -1
        ConcentricBonus = 1
        AttStackFactor = 1
        DefStackFactor = 1
        MaxRound = 1
    End Sub

    ''' <summary>
    ''' Sets up the battle on tTarget. tAttackList holds the attacking side (tListSide 1, the only
    ''' use); tOrderType is the order that caused it: 2 attack, 11 ranged, 14 airstrike, 33 air
    ''' recon, 55 air bridge, 31 rebel or event battle, 18/49 air lift landing, 99 intercept fire by
    ''' the listed units on the target hex, 1/48 a move that ran into enemies (intercept fire when
    ''' the unit stands on the target hex, an ambush otherwise). Returns OK False, with the reason
    ''' in ErrorString, when there is nothing to fight.
    ''' </summary>
    Public Function Init(ByVal tTarget As Coordinate, ByVal tListSide As Integer, ByVal tAttackList As UnitList, ByVal tOrderType As Integer, ByVal tDontUseSfx As Boolean, ByVal tAllowHistoryForOwnRegime As Boolean, ByVal tNoHistory As Boolean) As OrderResult
        Dim result As New OrderResult
        Dim movers As New UnitList
        Dim firing As New UnitList
        Dim i, j, unr, reg, firstUnr, f, attInd, defInd, frontAtt, frontDef, limit, sides As Integer
        Dim cb As Single
        Dim mixed As Boolean

        result.OK = False
        TargetX = tTarget.x
        TargetY = tTarget.y
        CombatTarget.x = tTarget.x
        CombatTarget.y = tTarget.y
        CombatTarget.map = 0
        CombatTarget.onmap = True
        If tDontUseSfx Then dontUseSfx = True
        AllowHistoryForOwnRegime = tAllowHistoryForOwnRegime
        NoHistory = tNoHistory
        If TargetX < 0 Or TargetY < 0 Or TargetX > game.Data.MapObj(0).MapWidth Or TargetY > game.Data.MapObj(0).MapHeight Then
            result.ErrorString = "No target hex."
            Return result
        End If
        If IsNothing(tAttackList) OrElse tAttackList.counter < 0 Then
            result.ErrorString = "No units take part in this attack."
            Return result
        End If
        firstUnr = tAttackList.unr(0)

        ' Intercept fire: the units in the target hex are fired upon by the intercepting units.
        ' The fired-upon (moving) side counts as attacker, the firing units as defenders.
        InterceptFire = False
        If tOrderType = 99 Then
            InterceptFire = True
            firing = tAttackList
            For i = 0 To game.Data.MapObj(0).HexObj(TargetX, TargetY).UnitCounter
                unr = game.Data.MapObj(0).HexObj(TargetX, TargetY).UnitList(i)
                If game.Data.UnitObj(unr).Regime = game.Data.Turn Then movers.add(unr, -1, -1, -1)
            Next
        ElseIf (tOrderType = 1 Or tOrderType = 48) AndAlso game.Data.UnitObj(firstUnr).X = TargetX AndAlso game.Data.UnitObj(firstUnr).Y = TargetY Then
            InterceptFire = True
            movers = tAttackList
            firing = game.HandyFunctionsObj.GetInterceptFireUnits(firstUnr, TargetX, TargetY, 9999)
        End If

        If InterceptFire Then
            If movers.counter < 0 OrElse IsNothing(firing) OrElse firing.counter < 0 Then
                result.ErrorString = "No intercept fire."
                Return result
            End If
            CombatType = 3
            CombatType2 = 3
            AttackerRegime = game.Data.UnitObj(movers.unr(0)).Regime
            DefenderRegime = game.Data.UnitObj(firing.unr(0)).Regime
        Else
            Select Case tOrderType
                Case 2
                    CombatType = 1
                    CombatType2 = 1
                Case 11
                    CombatType = 3
                    CombatType2 = 3
                Case 14
                    CombatType = 5
                    CombatType2 = 5
                Case 33
                    CombatType = 13
                    CombatType2 = 13
                Case 55
                    CombatType = 13
                    CombatType2 = 16
                Case 31
                    CombatType = 12
                    CombatType2 = 12
                Case 18, 49
                    CombatType = 1
                    CombatType2 = 15
                Case 1, 48
                    CombatType = 11
                    CombatType2 = 11
                Case Else
                    CombatType = 1
                    CombatType2 = 1
            End Select
            AttackerRegime = game.Data.UnitObj(firstUnr).Regime
            DefenderRegime = -1
            For i = 0 To game.Data.MapObj(0).HexObj(TargetX, TargetY).UnitCounter
                unr = game.Data.MapObj(0).HexObj(TargetX, TargetY).UnitList(i)
                reg = game.Data.UnitObj(unr).Regime
                If DefenderRegime = -1 AndAlso reg <> AttackerRegime AndAlso game.HandyFunctionsObj.IsHostileNotSelf(AttackerRegime, reg) Then DefenderRegime = reg
            Next
            If DefenderRegime = -1 AndAlso game.Data.MapObj(0).HexObj(TargetX, TargetY).Regime <> AttackerRegime Then
                DefenderRegime = game.Data.MapObj(0).HexObj(TargetX, TargetY).Regime
            End If
        End If
        LandBattle = (CombatType = 1 Or CombatType = 11 Or CombatType = 12)

        If InterceptFire Then
            For i = 0 To movers.counter
                AddCombatUnit(movers.unr(i), 1)
            Next
            For i = 0 To firing.counter
                AddCombatUnit(firing.unr(i), 0)
            Next
        Else
            For i = 0 To tAttackList.counter
                AddCombatUnit(tAttackList.unr(i), 1)
            Next
            If ICounter > -1 Then
                ' The custom init may raise extra defenders in the target hex, so it runs before
                ' the defenders are gathered.
                customCombatObj.CustomInit(Me, game)
                For i = 0 To game.Data.MapObj(0).HexObj(TargetX, TargetY).UnitCounter
                    unr = game.Data.MapObj(0).HexObj(TargetX, TargetY).UnitList(i)
                    reg = game.Data.UnitObj(unr).Regime
                    If reg <> AttackerRegime AndAlso game.HandyFunctionsObj.IsHostileNotSelf(AttackerRegime, reg) Then AddCombatUnit(unr, 0)
                Next
            End If
        End If

        attInd = 0
        defInd = 0
        frontAtt = 0
        frontDef = 0
        For i = 0 To ICounter
            If IList(i).IAttacker = 1 Then
                attInd += 1
                frontAtt += game.Data.SFTypeObj(IList(i).ISFType).Frontage
            Else
                defInd += 1
                frontDef += game.Data.SFTypeObj(IList(i).ISFType).Frontage
            End If
        Next
        If attInd = 0 Then
            result.ErrorString = "None of the units can take part in this attack."
            ClearSides()
            Return result
        End If
        If defInd = 0 And CombatType <> 13 And Not (CombatType = 5 And game.Data.RuleVar(318) = 1) Then
            result.ErrorString = "No enemy units in the target hex."
            ClearSides()
            Return result
        End If

        ' Sides the attack comes from, and the concentric bonus for a land attack from several.
        AttackSides = New Neighbours
        sides = 0
        For j = 0 To UCounter
            If UList(j).Uattacker = 1 Then
                unr = UList(j).UNr
                If game.Data.UnitObj(unr).X <> TargetX Or game.Data.UnitObj(unr).Y <> TargetY Then
                    f = game.HandyFunctionsObj.HexFacing(TargetX, TargetY, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0)
                    If f >= 1 And f <= 6 Then
                        If AttackSides.data(f - 1) <> 1 Then sides += 1
                        AttackSides.data(f - 1) = 1
                    End If
                End If
            End If
        Next
        ' Attackers under different HQs coordinate less well, which lowers the bonus.
        ConcentricBonus = 1
        If LandBattle And Not InterceptFire And sides > 1 Then
            mixed = False
            f = -2
            For j = 0 To UCounter
                If UList(j).Uattacker = 1 Then
                    If f = -2 Then f = game.Data.UnitObj(UList(j).UNr).HQ
                    If game.Data.UnitObj(UList(j).UNr).HQ <> f Then mixed = True
                End If
            Next
            cb = game.HandyFunctionsObj.GetConcentricBonus(AttackSides, mixed, game.Data.RegimeObj(AttackerRegime).AI)
            If cb > 0 Then ConcentricBonus = cb
        End If

        ' Over-stacking: fire power above the stack limit counts only partly, 0.33 + 0.66 * limit
        ' / stack. The attackers' limit counts the stack already used on the hex this turn.
        AttStackPts = frontAtt
        limit = 0
        If LandBattle Then limit = CInt(game.Data.RuleVar(31) * Math.Max(2, sides))
        If CombatType = 3 And Not InterceptFire Then limit = CInt(game.Data.RuleVar(834))
        If CombatType = 5 Or CombatType = 13 Then limit = CInt(game.Data.RuleVar(833))
        If AttackerRegime > -1 And game.Data.RuleVar(859) < 1 Then
            If LandBattle Then frontAtt += game.Data.MapObj(0).HexObj(TargetX, TargetY).BattleStack(AttackerRegime)
            If CombatType = 3 And Not InterceptFire Then frontAtt += game.Data.MapObj(0).HexObj(TargetX, TargetY).BattleStackArt(AttackerRegime)
            If CombatType = 5 Or CombatType = 13 Then frontAtt += game.Data.MapObj(0).HexObj(TargetX, TargetY).BattleStackAir(AttackerRegime)
        End If
        AttStackFactor = 1
        If limit > 0 And frontAtt > limit Then AttStackFactor = CSng(0.33 + 0.66 * limit / frontAtt)
        DefStackFactor = 1
        limit = CInt(game.Data.RuleVar(30))
        If limit > 0 And frontDef > limit Then DefStackFactor = CSng(0.33 + 0.66 * limit / frontDef)

        ' Where each unit falls back to: attackers to their own hex, defenders to a friendly
        ' neighbour hex free of enemies.
        For j = 0 To UCounter
            unr = UList(j).UNr
            If UList(j).Uattacker = 1 Or InterceptFire Then
                UList(j).UCanRetreat.x = game.Data.UnitObj(unr).X
                UList(j).UCanRetreat.y = game.Data.UnitObj(unr).Y
                UList(j).UCanRetreat.map = 0
                UList(j).UCanRetreat.onmap = True
            Else
                UList(j).UCanRetreat = FindRetreatHex(unr)
            End If
        Next

        MaxRound = 20
        If CombatType = 3 Then MaxRound = 3
        If CombatType = 5 Then
            MaxRound = 3
            If game.Data.RuleVar(341) = 1 Then MaxRound = 20
        End If
        If CombatType = 13 Then MaxRound = 3
        If InterceptFire Then MaxRound = Math.Max(1, CInt(game.Data.RuleVar(428)))
        If breakContactFire Then MaxRound = 1
        i = customCombatObj.AlterCombatLastRound(Me)
        If i > 0 Then MaxRound = i

        customCombatObj.PreCombatCall(Me, game)

        game.EditObj.CombatOneSentence = ""
        game.EditObj.CombatOneSentenceCustom = ""
        CombatRound = 0
        BattleEnded = 0
        MakeStartReport()

        result.OK = True
        Return result
    End Function

    ''' <summary>
    ''' Fights rounds until the battle has ended.
    ''' </summary>
    Public Sub DoBattle()
        Do While BattleEnded = 0
            DoRound()
            If CombatRound > 500 And BattleEnded = 0 Then
                BattleEnded = 3
                FinishBattle()
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Fights one round. Every troop able to fire does so in order of initiative, as often as its
    ''' type's Attacks, each shot possibly answered by a counter attack. Then units that lost too
    ''' much retreat or panic, attackers pay action points, and the end of the battle is checked.
    ''' </summary>
    Public Sub DoRound()
        Dim i, k, n, a, d, attacks, ini, loss As Integer
        Dim order As SimpleList

        If BattleEnded > 0 Then Exit Sub
        ' After a refused Init there is nothing to fight.
        If ICounter < 0 Then
            BattleEnded = 3
            Exit Sub
        End If
        CombatRound += 1
        For i = 0 To ICounter
            If IList(i).IRetreat > 0 And IList(i).IRetreated = 0 And IList(i).IKilled = 0 And IList(i).IRetreat < CombatRound Then
                IList(i).IRetreated = CombatRound
            End If
            IList(i).AttackCount = 0
            IList(i).AttackedCount = 0
        Next
        For i = 0 To UCounter
            If UList(i).URetreat > 0 And UList(i).URetreated = 0 And UnitActiveCount(i) = 0 Then UList(i).URetreated = CombatRound
        Next
        If CombatRound = 1 Then AddTroopSteps(21)

        customCombatObj.StartCombatRound(Me, game, CombatRound)

        ' Fighting wears readiness down: half the type's readiness loss per round.
        For i = 0 To ICounter
            If IsActive(i) Then
                loss = CInt(game.Data.SFTypeObj(IList(i).ISFType).ReadinessLoss / 2)
                If InterceptFire And game.Data.RuleVar(436) > 0 Then loss = CInt(loss * game.Data.RuleVar(436))
                IList(i).IRdn -= loss
                If IList(i).IRdn < 0 Then IList(i).IRdn = 0
            End If
        Next

        order = New SimpleList
        For i = 0 To ICounter
            If IsActive(i) AndAlso CanAct(i) Then
                If IList(i).IAttacker = 1 Then
                    ini = game.Data.SFTypeObj(IList(i).ISFType).Initiative
                Else
                    ini = game.Data.SFTypeObj(IList(i).ISFType).InitiativeDef
                End If
                order.AddBlind(i, ini + CombatNext(0, 100))
            End If
        Next
        order.ReverseSortHighSpeed(False)

        For k = 0 To order.Counter
            a = order.Id(k)
            If IsActive(a) Then
                attacks = Math.Max(1, game.Data.SFTypeObj(IList(a).ISFType).Attacks)
                For n = 1 To attacks
                    d = PickTarget(a)
                    If d = -1 Then Exit For
                    DoAttack(a, d, False)
                    If CounterAllowed(a, d) Then
                        DoAttack(d, a, True)
                        IList(d).TotalCounterAttackCount += 1
                    End If
                    If Not IsActive(a) Then Exit For
                Next
            End If
        Next

        UnitRoundCheck()
        CheckBattleEnd()
        If BattleEnded > 0 Then
            FinishBattle()
        Else
            AddRoundSteps()
        End If
    End Sub

    ''' <summary>
    ''' Writes the battle into the game. Runs the battle to its end first if it is still going,
    ''' and does its work only once. A preview combat changes nothing.
    ''' </summary>
    Public Sub EndBattle()
        Dim i, k, u, s, sf, unr, reg, killerReg, sft, fromX, fromY, ap, advanceCost, recon, card As Integer
        Dim sfKilled(), sfSurv(), sumRdn(), sumMor(), sumXp(), sumEntr() As Integer
        Dim maxXp As Integer
        Dim advanced, conquered As Boolean
        Dim removeList As SimpleList
        Dim lossList As SimpleList

        If BattleApplied Then Exit Sub
        If BattleEnded = 0 Then DoBattle()
        BattleApplied = True
        If previewMode Or ICounter < 0 Then Exit Sub

        ' Troops recruited by the enemy change sides before the losses are counted.
        For u = 0 To UCounter
            customCombatObj.ReformUnitCall(Me, game, UList(u).UNr)
        Next
        For u = 0 To UCounter
            If UnitAliveCount(u) = 0 Then UList(u).UDead = 1
        Next

        ' Subformations: lose their dead troops and take the survivors' average figures.
        maxXp = CInt(game.Data.RuleVar(81))
        If maxXp <= 0 Then maxXp = 100
        ReDim sfKilled(game.Data.SFCounter)
        ReDim sfSurv(game.Data.SFCounter)
        ReDim sumRdn(game.Data.SFCounter)
        ReDim sumMor(game.Data.SFCounter)
        ReDim sumXp(game.Data.SFCounter)
        ReDim sumEntr(game.Data.SFCounter)
        For i = 0 To ICounter
            sf = IList(i).ISFNr
            If sf > -1 And sf <= game.Data.SFCounter Then
                If IList(i).IKilled > 0 Then
                    sfKilled(sf) += 1
                Else
                    sfSurv(sf) += 1
                    sumRdn(sf) += IList(i).IRdn
                    sumMor(sf) += IList(i).IMor
                    sumXp(sf) += IList(i).IXp
                    sumEntr(sf) += IList(i).IEntrench
                End If
            End If
        Next
        For sf = 0 To game.Data.SFCounter
            If sfKilled(sf) > 0 Or sfSurv(sf) > 0 Then
                game.Data.SFObj(sf).Qty -= sfKilled(sf)
                If game.Data.SFObj(sf).Qty < 0 Then game.Data.SFObj(sf).Qty = 0
                If sfSurv(sf) > 0 Then
                    game.Data.SFObj(sf).Rdn = CInt(sumRdn(sf) / sfSurv(sf))
                    game.Data.SFObj(sf).Mor = CInt(sumMor(sf) / sfSurv(sf))
                    game.Data.SFObj(sf).Xp = Math.Min(maxXp, CInt(sumXp(sf) / sfSurv(sf)))
                    game.Data.SFObj(sf).CurrentEntrench = CInt(sumEntr(sf) / sfSurv(sf))
                End If
            End If
        Next

        ' Loss statistics of the hex and the regimes.
        lossList = New SimpleList
        For i = 0 To ICounter
            sft = IList(i).ISFType
            If IList(i).IKilled > 0 Then
                reg = game.Data.UnitObj(IList(i).IUnr).Regime
                If IList(i).IAttacker = 1 Then
                    killerReg = DefenderRegime
                Else
                    killerReg = AttackerRegime
                End If
                If reg > -1 Then
                    game.Data.MapObj(0).HexObj(TargetX, TargetY).PowerPointsLost(reg) += game.Data.SFTypeObj(sft).PowerPts
                    If sft <= game.Data.RegimeObj(reg).SLoss.GetUpperBound(0) And game.Data.Round <= game.Data.RegimeObj(reg).SLoss.GetUpperBound(1) Then
                        game.Data.RegimeObj(reg).SLoss(sft, game.Data.Round) += 1
                    End If
                End If
                If killerReg > -1 Then
                    game.Data.MapObj(0).HexObj(TargetX, TargetY).PowerPointsKilled(killerReg) += game.Data.SFTypeObj(sft).PowerPts
                    If sft <= game.Data.RegimeObj(killerReg).SKills.GetUpperBound(0) And game.Data.Round <= game.Data.RegimeObj(killerReg).SKills.GetUpperBound(1) Then
                        game.Data.RegimeObj(killerReg).SKills(sft, game.Data.Round) += 1
                    End If
                End If
            End If
            ' Per type and side: Weight counts the dead, Data2 the survivors.
            k = lossList.FindNr(sft, IList(i).IAttacker)
            If k = -1 Then
                lossList.AddBlind(sft, 0, IList(i).IAttacker, 0, 0, 0, 0)
                k = lossList.Counter
            End If
            If IList(i).IKilled > 0 Then
                lossList.Weight(k) += 1
            Else
                lossList.Data2(k) += 1
            End If
        Next

        ' Action points, activity and the stack used on the hex this turn.
        For u = 0 To UCounter
            unr = UList(u).UNr
            If UList(u).Uattacker = 1 And Not InterceptFire Then
                For s = 0 To game.Data.UnitObj(unr).SFCount
                    sf = game.Data.UnitObj(unr).SFList(s)
                    game.Data.SFObj(sf).Ap -= UList(u).UApSpend
                    If game.Data.SFObj(sf).Ap < 0 Then game.Data.SFObj(sf).Ap = 0
                Next
                game.Data.UnitObj(unr).DidAttack = True
                game.Data.UnitObj(unr).offensiveCombat += 1
            Else
                game.Data.UnitObj(unr).defensiveCombat += 1
            End If
        Next
        If AttackerRegime > -1 And Not InterceptFire Then
            If game.Data.RuleVar(859) < 1 Then
                If LandBattle Then game.Data.MapObj(0).HexObj(TargetX, TargetY).BattleStack(AttackerRegime) += AttStackPts
                If CombatType = 3 Then game.Data.MapObj(0).HexObj(TargetX, TargetY).BattleStackArt(AttackerRegime) += AttStackPts
                If CombatType = 5 Or CombatType = 13 Then game.Data.MapObj(0).HexObj(TargetX, TargetY).BattleStackAir(AttackerRegime) += AttStackPts
            End If
            ' Moving into a fought-over hex costs extra AP: RuleVar(325) per round at 100 stack
            ' points, at most ten times the rule value.
            If LandBattle And game.Data.RuleVar(325) > 0 Then
                ap = game.Data.MapObj(0).HexObj(TargetX, TargetY).BattlePenalty(AttackerRegime) + CInt(game.Data.RuleVar(325) * CombatRound * AttStackPts / 100)
                game.Data.MapObj(0).HexObj(TargetX, TargetY).BattlePenalty(AttackerRegime) = Math.Min(ap, CInt(game.Data.RuleVar(325) * 10))
            End If
        End If

        ' Air recon: the planes that made it report what they saw.
        If CombatType = 13 And CombatType2 <> 16 And AttackerRegime > -1 Then
            recon = 0
            For i = 0 To ICounter
                If IList(i).IAttacker = 1 And IList(i).IKilled = 0 And (IList(i).IRetreat = 0 Or IList(i).IRetreatMode = 2) Then
                    recon += game.Data.SFTypeObj(IList(i).ISFType).ReconPts
                End If
            Next
            If recon > 0 Then
                game.Data.MapObj(0).HexObj(TargetX, TargetY).ReconPts(AttackerRegime) += recon
                If AttackerRegime = game.Data.Turn And game.Data.MapObj(0).HexObj(TargetX, TargetY).MaxRecon < game.Data.MapObj(0).HexObj(TargetX, TargetY).ReconPts(AttackerRegime) Then
                    game.Data.MapObj(0).HexObj(TargetX, TargetY).MaxRecon = game.Data.MapObj(0).HexObj(TargetX, TargetY).ReconPts(AttackerRegime)
                End If
            End If
        End If

        ' Damage to the location and to the assets of the hex.
        If StructuralDamage > 0 Then
            If game.Data.MapObj(0).HexObj(TargetX, TargetY).Location > -1 Then
                game.HandyFunctionsObj.DoStrucPtsDammage(TargetX, TargetY, 0, StructuralDamage, True, False, 0)
            End If
        End If
        customCombatObj.DoStructuralDamageCall(Me, game, StructuralDamage)

        ' History of the battle itself.
        If Not NoHistory And AttackerRegime > -1 Then
            game.Data.StepNr += 1
            game.EditObj.HisLossCounter = -1
            game.EditObj.HisLossAttacker = New Integer(0) {}
            game.EditObj.HisLossDEAD = New Integer(0) {}
            game.EditObj.HisLossOK = New Integer(0) {}
            game.EditObj.HisLossSFType = New Integer(0) {}
            For i = 0 To lossList.Counter
                game.EditObj.HisLossCounter += 1
                ReDim Preserve game.EditObj.HisLossAttacker(game.EditObj.HisLossCounter)
                ReDim Preserve game.EditObj.HisLossDEAD(game.EditObj.HisLossCounter)
                ReDim Preserve game.EditObj.HisLossOK(game.EditObj.HisLossCounter)
                ReDim Preserve game.EditObj.HisLossSFType(game.EditObj.HisLossCounter)
                game.EditObj.HisLossAttacker(game.EditObj.HisLossCounter) = lossList.Data1(i)
                game.EditObj.HisLossSFType(game.EditObj.HisLossCounter) = lossList.Id(i)
                game.EditObj.HisLossDEAD(game.EditObj.HisLossCounter) = lossList.Weight(i)
                game.EditObj.HisLossOK(game.EditObj.HisLossCounter) = lossList.Data2(i)
            Next
            game.EditObj.HisRegimeWon = -1
            If BattleEnded = 1 Then game.EditObj.HisRegimeWon = AttackerRegime
            If BattleEnded = 2 Then game.EditObj.HisRegimeWon = DefenderRegime
            game.EditObj.HisLossAttReg = AttackerRegime
            game.EditObj.HisLossDefReg = DefenderRegime
            game.EditObj.HisDefBattleReport = attBattleReport
            game.HandyFunctionsObj.HistoryAddHex(TargetX, TargetY, 0, AttackerRegime, 4, 0, -1, AttackSides, CombatType2, game.EditObj.CombatOneSentence, -1, -1, AllowHistoryForOwnRegime, "Battle", "Battle", -1)
            game.EditObj.HisDefBattleReport = Nothing
            game.EditObj.HisLossCounter = -1
        End If

        ' Movement after a land battle: defenders that fell back leave the hex, and after a won
        ' battle the attackers still fighting move in and take the hex.
        conquered = False
        If LandBattle Then
            For u = 0 To UCounter
                If UList(u).Uattacker = 0 And UList(u).UDead = 0 And UList(u).URetreat > 0 And UList(u).UCanRetreat.onmap Then
                    unr = UList(u).UNr
                    If game.Data.UnitObj(unr).X = TargetX And game.Data.UnitObj(unr).Y = TargetY Then
                        MoveCombatUnit(unr, UList(u).UCanRetreat.x, UList(u).UCanRetreat.y, game.Data.UnitObj(unr).Name & " retreats...", 0)
                    End If
                End If
            Next
            If BattleEnded = 1 And AttackerRegime > -1 Then
                advanced = False
                fromX = -1
                fromY = -1
                For u = 0 To UCounter
                    If UList(u).Uattacker = 1 And UList(u).UDead = 0 And UList(u).URetreat = 0 And UnitActiveCount(u) > 0 Then
                        unr = UList(u).UNr
                        If game.Data.UnitObj(unr).X = TargetX And game.Data.UnitObj(unr).Y = TargetY Then
                            advanced = True
                        Else
                            If Not advanced Then
                                fromX = game.Data.UnitObj(unr).X
                                fromY = game.Data.UnitObj(unr).Y
                            End If
                            advanced = True
                        End If
                    End If
                Next
                If advanced And Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(TargetX, TargetY).LandscapeType).IsSea Then
                    If game.Data.MapObj(0).HexObj(TargetX, TargetY).Regime <> AttackerRegime Then
                        reg = game.Data.MapObj(0).HexObj(TargetX, TargetY).Regime
                        If reg > -1 Then game.Data.MapObj(0).HexObj(TargetX, TargetY).LastReg(reg) = AttackerRegime
                        game.Data.MapObj(0).HexObj(TargetX, TargetY).LastReg(AttackerRegime) = AttackerRegime
                        game.Data.MapObj(0).HexObj(TargetX, TargetY).Regime = AttackerRegime
                        conquered = True
                    End If
                End If
                For u = 0 To UCounter
                    If UList(u).Uattacker = 1 And UList(u).UDead = 0 And UList(u).URetreat = 0 And UnitActiveCount(u) > 0 Then
                        unr = UList(u).UNr
                        If game.Data.UnitObj(unr).X <> TargetX Or game.Data.UnitObj(unr).Y <> TargetY Then
                            ' Moving in costs the hex's move cost, as far as the AP reach.
                            advanceCost = UMoveCost(u)
                            For s = 0 To game.Data.UnitObj(unr).SFCount
                                sf = game.Data.UnitObj(unr).SFList(s)
                                game.Data.SFObj(sf).Ap -= advanceCost
                                If game.Data.SFObj(sf).Ap < 0 Then game.Data.SFObj(sf).Ap = 0
                            Next
                            If conquered Then
                                MoveCombatUnit(unr, TargetX, TargetY, game.Data.UnitObj(unr).Name & " advances...", 1)
                            Else
                                MoveCombatUnit(unr, TargetX, TargetY, game.Data.UnitObj(unr).Name & " advances...", 0)
                            End If
                        End If
                    End If
                Next
                If conquered Then
                    If fromX > -1 Then game.HandyFunctionsObj.UnitCausesHexOwnershipChange(AttackerRegime, TargetX, TargetY, fromX, fromY, False, True)
                    game.HandyFunctionsObj.SetHexReconAndZOC(TargetX, TargetY, 0, AttackerRegime)
                    card = game.Data.MapObj(0).HexObj(TargetX, TargetY).CardUponConquest
                    If card > -1 Then
                        game.EditObj.AreaX = TargetX
                        game.EditObj.AreaY = TargetY
                        game.EditObj.AreaMap = 0
                        If game.Data.RegimeObj(AttackerRegime).AI Then
                            game.ProcessingObj.PlayCard(card)
                        Else
                            game.EditObj.DoCardSlot = card
                        End If
                    End If
                End If
            End If
        End If

        customCombatObj.EndBattleCall(Me, game)
        For u = 0 To UCounter
            If UList(u).UDead > 0 Then customCombatObj.UnitLost(Me, game, UList(u).UNr)
        Next

        ' Emptied subformations go, then units left without any, highest numbers first so the
        ' lower numbers stay valid.
        removeList = New SimpleList
        For i = 0 To ICounter
            sf = IList(i).ISFNr
            If sf > -1 And sf <= game.Data.SFCounter Then
                If game.Data.SFObj(sf).Qty <= 0 Then removeList.Add(sf, sf, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        removeList.ReverseSortHighSpeed(False)
        For i = 0 To removeList.Counter
            game.Data.RemoveSF(removeList.Id(i))
        Next
        removeList = New SimpleList
        For u = 0 To UCounter
            unr = UList(u).UNr
            If unr > -1 And unr <= game.Data.UnitCounter Then
                If game.Data.UnitObj(unr).SFCount < 0 Then removeList.Add(unr, unr, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        removeList.ReverseSortHighSpeed(False)
        For i = 0 To removeList.Counter
            game.Data.RemoveUnit(removeList.Id(i), game)
        Next

        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' A random whole number from tMin up to but not including tMax (tMin when tMax is not above
    ''' it). All combat dice go through here.
    ''' </summary>
    Public Function CombatNext(ByVal tMin As Integer, ByVal tMax As Integer) As Integer
        If tMax <= tMin Then Return tMin
        Return RandomObj.Next(tMin, tMax)
    End Function

    ''' <summary>
    ''' The IList index of the troop with this IID, -1 when there is none.
    ''' </summary>
    Public Function FindISlot(ByVal tIID As Integer) As Integer
        Dim i As Integer
        If tIID >= 0 And tIID <= ICounter Then
            If IList(tIID).IID = tIID Then Return tIID
        End If
        For i = 0 To ICounter
            If IList(i).IID = tIID Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The UList index of unit unr, -1 when it does not take part.
    ''' </summary>
    Public Function FindUSlot(ByVal tunr As Integer) As Integer
        Dim i As Integer
        For i = 0 To UCounter
            If UList(i).UNr = tunr Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Adds a line to the combat log. tType 0 effect, 1 troop attack, 2 important message. tCom may
    ''' be Nothing.
    ''' </summary>
    Public Sub AddReport(ByVal tType As Integer, ByVal tTitle As String, ByVal tText As String, ByVal tFrom As Integer, ByVal tRound As Integer, ByVal tCom(,) As String)
        Dim i, k, maxLine, maxCol As Integer

        RepCounter += 1
        If RepCounter > RepType.GetUpperBound(0) Then
            ReDim Preserve RepType(RepCounter + 200)
            ReDim Preserve RepTitle(RepCounter + 200)
            ReDim Preserve RepText(RepCounter + 200)
            ReDim Preserve RepFrom(RepCounter + 200)
            ReDim Preserve RepRound(RepCounter + 200)
            ReDim Preserve RepCom(60, 4, RepCounter + 200)
        End If
        RepType(RepCounter) = tType
        RepTitle(RepCounter) = tTitle
        RepText(RepCounter) = tText
        RepFrom(RepCounter) = tFrom
        RepRound(RepCounter) = tRound
        If Not IsNothing(tCom) Then
            maxLine = Math.Min(60, tCom.GetUpperBound(0))
            maxCol = Math.Min(4, tCom.GetUpperBound(1))
            For i = 0 To maxLine
                For k = 0 To maxCol
                    RepCom(i, k, RepCounter) = tCom(i, k)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Logs an important message of the battle (a leader killed, structural damage).
    ''' </summary>
    Public Sub AddBiggy(ByVal tText As String)
        AddReport(2, "Important", tText, -1, CombatRound, Nothing)
    End Sub

    ''' <summary>
    ''' Gives troop inr tChances experience rolls (after the custom XP modifier). Each roll adds a
    ''' point with chance (1 - xp/100) ^ RuleVar(80), up to the RuleVar(81) maximum.
    ''' </summary>
    Public Sub AddXp(ByVal inr As Integer, ByVal tChances As Integer)
        Dim i, chances, maxXp As Integer
        Dim growth, chance As Double

        If inr < 0 Or inr > ICounter Then Exit Sub
        chances = customCombatObj.IndividualXPMod(Me, inr, tChances)
        maxXp = CInt(game.Data.RuleVar(81))
        If maxXp <= 0 Then maxXp = 100
        growth = game.Data.RuleVar(80)
        If growth <= 0 Then growth = 1
        For i = 1 To chances
            If IList(inr).IXp >= maxXp Then Exit For
            chance = Math.Pow(Math.Max(0, 1 - IList(inr).IXp / 100), growth) * 1000
            If CombatNext(0, 1000) < chance Then IList(inr).IXp += 1
        Next
    End Sub

    ' ---------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Adds unit unr on side tSide (1 attacker, 0 defender) with one troop per Qty of every
    ''' subformation that fights in this kind of battle. A unit with none is left out.
    ''' </summary>
    Private Sub AddCombatUnit(ByVal unr As Integer, ByVal tSide As Integer)
        Dim s, sf, sft, q, u, dist, lisPct, lt, mt As Integer
        Dim take As Boolean
        Dim lisMod As Single
        Dim ind As CombatIndividualClass

        If FindUSlot(unr) > -1 Then Exit Sub
        u = -1
        lisMod = 1
        lisPct = game.Data.UnitObj(unr).TempLisItemPercentage
        If lisPct > 0 And lisPct < 100 Then lisMod = 0.5F + lisPct / 200.0F
        lt = game.Data.MapObj(0).HexObj(TargetX, TargetY).LandscapeType
        dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, TargetX, TargetY, 0, 999)
        For s = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(s)
            sft = game.Data.SFObj(sf).Type
            take = True
            If InterceptFire Then
                If tSide = 0 And game.Data.SFTypeObj(sft).ArtRange < 1 Then take = False
            ElseIf tSide = 1 Then
                If LandBattle And game.Data.SFTypeObj(sft).Theater >= 2 Then take = False
                If CombatType = 3 And (game.Data.SFTypeObj(sft).ArtRange < 1 Or game.Data.SFTypeObj(sft).ArtRange < dist) Then take = False
                If (CombatType = 5 Or CombatType = 13) And game.Data.SFTypeObj(sft).Theater <> 2 Then take = False
            End If
            If take And game.Data.SFObj(sf).Qty > 0 Then
                If u = -1 Then
                    UCounter += 1
                    If UCounter > UList.GetUpperBound(0) Then
                        ReDim Preserve UList(UCounter + 20)
                        ReDim Preserve UMoveCost(UCounter + 20)
                        ReDim Preserve UStartAp(UCounter + 20)
                        ReDim Preserve UPower(UCounter + 20)
                    End If
                    u = UCounter
                    UList(u) = New CombatUnitClass
                    UList(u).UNr = unr
                    UList(u).Uattacker = tSide
                    UList(u).UhqPow = game.HandyFunctionsObj.Gethqpow(unr, False)
                    UList(u).UCanRetreat.x = -1
                    UList(u).UCanRetreat.y = -1
                    UList(u).UCanRetreat.onmap = False
                    If CombatType = 5 Or CombatType = 13 Then
                        UStartAp(u) = game.HandyFunctionsObj.GetLowestAirAp(unr)
                        UMoveCost(u) = 20
                    Else
                        UStartAp(u) = game.HandyFunctionsObj.GetLowestAp(unr, False)
                        UMoveCost(u) = 20
                        mt = game.HandyFunctionsObj.GetMoveType(unr)
                        If mt >= 0 And mt <= game.Data.LandscapeTypeObj(lt).MoveCost.GetUpperBound(0) Then UMoveCost(u) = game.Data.LandscapeTypeObj(lt).MoveCost(mt)
                        If UMoveCost(u) <= 0 Or UMoveCost(u) >= 999 Then UMoveCost(u) = 20
                    End If
                    UPower(u) = 0
                End If
                UPower(u) += game.Data.SFTypeObj(sft).PowerPts * game.Data.SFObj(sf).Qty
                For q = 1 To game.Data.SFObj(sf).Qty
                    ICounter += 1
                    If ICounter > IList.GetUpperBound(0) Then ReDim Preserve IList(ICounter + 100)
                    ind = New CombatIndividualClass
                    ind.IID = ICounter
                    ind.IUnr = unr
                    ind.IUlistNr = u
                    ind.ISFNr = sf
                    ind.ISFType = sft
                    ind.IAttacker = tSide
                    ind.IRdn = game.Data.SFObj(sf).Rdn
                    ind.IMor = game.Data.SFObj(sf).Mor
                    ind.IXp = game.Data.SFObj(sf).Xp
                    ind.IEntrench = game.Data.SFObj(sf).CurrentEntrench
                    ind.IRdnInitial = ind.IRdn
                    ind.IMorInitial = ind.IMor
                    ind.IXpInitial = ind.IXp
                    ind.IEntrenchInitial = ind.IEntrench
                    If game.Data.SFTypeObj(sft).DepletingHitpointRule > 0 Then ind.IHp = game.Data.SFTypeObj(sft).HitPoints(0)
                    ind.ILisAmmoMod = lisMod
                    ind.ILisFuelMod = lisMod
                    ind.IunitFeat = New SimpleList
                    ' Defenders hide behind their own and the hex's hide points; what the
                    ' attacker's recon on the hex does not reach stays unseen until it fights.
                    ind.IcoverPoints = 0
                    ind.IvisibleFromRound = 0
                    If tSide = 0 Then
                        ind.IcoverPoints = game.Data.SFTypeObj(sft).HidePts + game.Data.LandscapeTypeObj(lt).HidePts
                        If game.Data.FOWOn And AttackerRegime > -1 Then
                            If game.Data.MapObj(0).HexObj(TargetX, TargetY).ReconPts(AttackerRegime) < ind.IcoverPoints Then ind.IvisibleFromRound = 9999
                        End If
                    End If
                    IList(ICounter) = ind
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empties both sides again after Init found nothing to fight.
    ''' </summary>
    Private Sub ClearSides()
        ICounter = -1
        UCounter = -1
    End Sub

    ''' <summary>
    ''' A friendly (own or allied) neighbour hex of the target without enemy units, of the same
    ''' kind (land or sea) as the unit, preferably away from the attack. onmap False when none.
    ''' </summary>
    Private Function FindRetreatHex(ByVal unr As Integer) As Coordinate
        Dim best, c As Coordinate
        Dim dir, k, reg, hreg, score, bestScore As Integer
        Dim needSea, ok As Boolean

        best.x = -1
        best.y = -1
        best.map = 0
        best.onmap = False
        bestScore = -1
        reg = game.Data.UnitObj(unr).Regime
        needSea = Not game.HandyFunctionsObj.HasUnitlandSF(unr) AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr)
        For dir = 1 To 6
            c = game.HandyFunctionsObj.HexNeighbour(TargetX, TargetY, 0, dir)
            If c.onmap Then
                hreg = game.Data.MapObj(0).HexObj(c.x, c.y).Regime
                ok = False
                If hreg = reg Then ok = True
                If hreg > -1 AndAlso hreg <> reg AndAlso reg > -1 AndAlso game.Data.RegimeObj(reg).RegimeRel(hreg) = 2 Then ok = True
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(c.x, c.y).LandscapeType).IsSea <> needSea Then ok = False
                If ok Then
                    For k = 0 To game.Data.MapObj(0).HexObj(c.x, c.y).UnitCounter
                        If game.HandyFunctionsObj.IsHostileNotSelf(reg, game.Data.UnitObj(game.Data.MapObj(0).HexObj(c.x, c.y).UnitList(k)).Regime) Then ok = False
                    Next
                End If
                If ok Then
                    score = 10 + CombatNext(0, 5)
                    If Not IsNothing(AttackSides) Then
                        If AttackSides.data(dir - 1) = 1 Then score -= 10
                    End If
                    If score > bestScore Then
                        best = c
                        bestScore = score
                    End If
                End If
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' Moves unit unr, and what it transports, to hex (tx, ty) and records the move in the
    ''' history. A unit on the move loses its entrenchment.
    ''' </summary>
    Private Sub MoveCombatUnit(ByVal unr As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal txt As String, ByVal ownerChange As Integer)
        Dim ox, oy, s, k, c, reg As Integer

        ox = game.Data.UnitObj(unr).X
        oy = game.Data.UnitObj(unr).Y
        reg = game.Data.UnitObj(unr).Regime
        game.Data.MapObj(0).HexObj(ox, oy).RemoveUnitFromList(unr)
        game.Data.UnitObj(unr).X = tx
        game.Data.UnitObj(unr).Y = ty
        game.Data.UnitObj(unr).Map = 0
        game.Data.MapObj(0).HexObj(tx, ty).AddUnitToList(unr)
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(ox, oy, 0, tx, ty, 0, reg, unr, True, True, True, 0)
        For s = 0 To game.Data.UnitObj(unr).SFCount
            game.Data.SFObj(game.Data.UnitObj(unr).SFList(s)).CurrentEntrench = 0
        Next
        For k = 0 To game.Data.UnitObj(unr).TransportCounter
            c = game.Data.UnitObj(unr).TransportList(k)
            If game.Data.UnitObj(c).X = ox And game.Data.UnitObj(c).Y = oy Then
                game.Data.MapObj(0).HexObj(ox, oy).RemoveUnitFromList(c)
                game.Data.UnitObj(c).X = tx
                game.Data.UnitObj(c).Y = ty
                game.Data.UnitObj(c).Map = 0
                game.Data.MapObj(0).HexObj(tx, ty).AddUnitToList(c)
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(ox, oy, 0, tx, ty, 0, game.Data.UnitObj(c).Regime, c, True, True, True, 0)
            End If
        Next
        If Not NoHistory Then
            game.Data.StepNr += 1
            game.EditObj.HisDefBattleReport = Nothing
            game.HandyFunctionsObj.HistoryAddHex(tx, ty, 0, reg, 2, ownerChange, unr, Nothing, -1, txt, -1, -1, AllowHistoryForOwnRegime, "Unknown unit moves...", "Unseen unit moves...", game.HandyFunctionsObj.HexFacing(tx, ty, 0, ox, oy, 0) - 1)
        End If
    End Sub

    ''' <summary>
    ''' Still in the fight: not killed and not retreating or retreated.
    ''' </summary>
    Private Function IsActive(ByVal i As Integer) As Boolean
        If IList(i).IKilled > 0 Then Return False
        If IList(i).IRetreat > 0 Then Return False
        If IList(i).IRetreated > 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Troops of UList entry u still in the fight.
    ''' </summary>
    Private Function UnitActiveCount(ByVal u As Integer) As Integer
        Dim i, n As Integer
        For i = 0 To ICounter
            If IList(i).IUlistNr = u AndAlso IsActive(i) Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Troops of UList entry u not killed.
    ''' </summary>
    Private Function UnitAliveCount(ByVal u As Integer) As Integer
        Dim i, n As Integer
        For i = 0 To ICounter
            If IList(i).IUlistNr = u AndAlso IList(i).IKilled = 0 Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Which side fires on its own: both in land and air battles, only the attackers in a ranged
    ''' attack, only the intercepting units in intercept fire.
    ''' </summary>
    Private Function CanAct(ByVal i As Integer) As Boolean
        If InterceptFire Then Return IList(i).IAttacker = 0
        If CombatType = 3 Then Return IList(i).IAttacker = 1
        Return True
    End Function

    ''' <summary>
    ''' Attack value of troop a against the unit group of troop d: the artillery value in ranged
    ''' fire, otherwise the attack value (defenders use their defensive attack value when set).
    ''' </summary>
    Private Function BaseAttack(ByVal a As Integer, ByVal d As Integer) As Single
        Dim t, g As Integer
        Dim v As Single

        t = IList(a).ISFType
        g = game.Data.SFTypeObj(IList(d).ISFType).UnitGroup
        If CombatType = 3 Then Return game.Data.SFTypeObj(t).AttackArt(g)
        If IList(a).IAttacker = 1 Then Return game.Data.SFTypeObj(t).AttackPower(g)
        v = game.Data.SFTypeObj(t).AttackPowerDef(g)
        If v <= 0 Then v = game.Data.SFTypeObj(t).AttackPower(g)
        Return v
    End Function

    ''' <summary>
    ''' Hitpoints of troop d against the unit group of troop a (defenders use their defensive
    ''' hitpoints when set).
    ''' </summary>
    Private Function BaseHitpoints(ByVal d As Integer, ByVal a As Integer) As Single
        Dim t, g As Integer
        Dim v As Single

        t = IList(d).ISFType
        g = game.Data.SFTypeObj(IList(a).ISFType).UnitGroup
        If IList(d).IAttacker = 1 Then Return game.Data.SFTypeObj(t).HitPoints(g)
        v = game.Data.SFTypeObj(t).HitPointsDef(g)
        If v <= 0 Then v = game.Data.SFTypeObj(t).HitPoints(g)
        Return v
    End Function

    ''' <summary>
    ''' Whether troop a can fire at troop d: the other side, not dead or gone, and a has attack
    ''' value against it. Recon planes only engage aircraft; fired-upon movers do not fire.
    ''' </summary>
    Private Function CanTarget(ByVal a As Integer, ByVal d As Integer) As Boolean
        If IList(d).IAttacker = IList(a).IAttacker Then Return False
        If IList(d).IKilled > 0 Or IList(d).IRetreated > 0 Then Return False
        If InterceptFire And IList(a).IAttacker = 1 Then Return False
        If CombatType = 13 And IList(a).IAttacker = 1 And game.Data.SFTypeObj(IList(d).ISFType).Theater <> 2 Then Return False
        If BaseAttack(a, d) <= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Whether target d answers a's shot: only in land battles (and counter-battery fire when
    ''' RuleVar(142) allows it), while d still fights and is not past its MaxAttacked unless
    ''' RuleVar(925) allows that. RuleVar(807) = 1 switches counter attacks off.
    ''' </summary>
    Private Function CounterAllowed(ByVal a As Integer, ByVal d As Integer) As Boolean
        Dim mx As Integer

        If game.Data.RuleVar(807) = 1 Then Return False
        If Not IsActive(a) Or Not IsActive(d) Then Return False
        If InterceptFire Then Return False
        If CombatType = 3 Then
            If game.Data.RuleVar(142) <> 1 Then Return False
            If game.Data.SFTypeObj(IList(d).ISFType).ArtRange < 1 Then Return False
        ElseIf Not LandBattle Then
            Return False
        End If
        mx = game.Data.SFTypeObj(IList(d).ISFType).MaxAttacked
        If mx > 0 And IList(d).AttackedCount > mx And game.Data.RuleVar(925) <> 1 Then Return False
        Return CanTarget(d, a)
    End Function

    ''' <summary>
    ''' Picks the target of troop a: front-line troops before back-bench ones; out of FavTargetTries
    ''' random picks the one whose unit group ranks best in a's FavTarget list, avoiding troops that
    ''' were already attacked MaxAttacked times this round. -1 when there is none.
    ''' </summary>
    Private Function PickTarget(ByVal a As Integer) As Integer
        Dim front(), back() As Integer
        Dim nf, nb, i, t, tries, c, best, score, bestScore, rank, mx, aType As Integer

        ReDim front(ICounter)
        ReDim back(ICounter)
        nf = -1
        nb = -1
        For i = 0 To ICounter
            If CanTarget(a, i) Then
                If game.Data.SFTypeObj(IList(i).ISFType).BackBench And CombatType <> 3 Then
                    nb += 1
                    back(nb) = i
                Else
                    nf += 1
                    front(nf) = i
                End If
            End If
        Next
        If nf = -1 And nb = -1 Then Return -1
        aType = IList(a).ISFType
        tries = Math.Max(1, game.Data.SFTypeObj(aType).FavTargetTries)
        best = -1
        bestScore = Integer.MaxValue
        For t = 1 To tries
            If nf > -1 Then
                c = front(CombatNext(0, nf + 1))
            Else
                c = back(CombatNext(0, nb + 1))
            End If
            rank = game.Data.SFTypeObj(aType).FavTarget(game.Data.SFTypeObj(IList(c).ISFType).UnitGroup)
            If rank <= 0 Then rank = 50
            score = rank * 10
            mx = game.Data.SFTypeObj(IList(c).ISFType).MaxAttacked
            If mx > 0 And IList(c).AttackedCount >= mx Then score += 1000
            If score < bestScore Then
                best = c
                bestScore = score
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' Records one modifier step of a shot for the reports, as the percentage change.
    ''' </summary>
    Private Sub AddMod(ByRef names() As String, ByRef pcts() As Integer, ByRef cnt As Integer, ByVal tName As String, ByVal before As Single, ByVal after As Single)
        If before <= 0 Or after = before Or cnt >= 60 Then Exit Sub
        cnt += 1
        names(cnt) = tName
        If IsNothing(tName) Then names(cnt) = "Modifier"
        pcts(cnt) = CInt((after - before) * 100 / before)
    End Sub

    ''' <summary>
    ''' One shot of troop a at troop d: attack value against hitpoints, both through the modifiers
    ''' and the custom calls, then the dice, the result modifier, and the effect on both troops.
    ''' Returns 0 no effect, 1 KILL, 3 RETREAT or 4 PINNED.
    ''' </summary>
    Private Function DoAttack(ByVal a As Integer, ByVal d As Integer, ByVal isCounter As Boolean) As Integer
        Dim attName(60), defName(60) As String
        Dim attPct(60), defPct(60) As Integer
        Dim attCnt, defCnt As Integer
        Dim com(60, 4) As String
        Dim s9, txt, title, aName, dName, resName As String
        Dim attval, defval, before, factor As Single
        Dim aType, dType, aGroup, dGroup, lt, dlt, result, k, modNr, nrMods, pct, killPct, retreatPct, r As Integer
        Dim aRoll, dRoll, help, hq, xp, loss, facing, rt, aUnr, dUnr, mx, sp As Integer
        Dim hidden As Boolean
        Dim ratio As Double
        Dim bs As BattleStepClass

        attCnt = -1
        defCnt = -1
        txt = ""
        aType = IList(a).ISFType
        dType = IList(d).ISFType
        aUnr = IList(a).IUnr
        dUnr = IList(d).IUnr
        aGroup = game.Data.SFTypeObj(aType).UnitGroup
        dGroup = game.Data.SFTypeObj(dType).UnitGroup
        lt = game.Data.MapObj(0).HexObj(TargetX, TargetY).LandscapeType
        hidden = (IList(d).IvisibleFromRound > CombatRound)

        If Not isCounter And IList(a).AttackCount = 0 Then
            s9 = ""
            customCombatObj.IndividualCombatCall_FirstAttackOfRound(Me, game, a, d, s9)
            If s9.Length > 0 Then txt &= s9 & " "
        End If

        ' ---- attack value
        attval = BaseAttack(a, d)

        before = attval
        If IList(a).IAttacker = 1 Then factor = game.Data.RuleVar(106) Else factor = game.Data.RuleVar(107)
        attval = attval * (1 - factor * (100 - Math.Max(0, Math.Min(100, IList(a).IRdn))) / 100)
        AddMod(attName, attPct, attCnt, "Readiness", before, attval)

        before = attval
        attval = attval * (1 + IList(a).IXp / 200.0F * (100 - game.Data.RuleVar(877)) / 100)
        AddMod(attName, attPct, attCnt, "Experience", before, attval)

        before = attval
        pct = CInt(game.Data.SFTypeObj(aType).CombatModAtt(lt) * 100)
        If pct < 1 Then
            attval = 0
        Else
            s9 = ""
            pct = customCombatObj.IndividualCombatCall_RiverTypeAndLandscapeTypeModifier(Me, game, a, d, isCounter, s9, 0, pct, 0, -1)
            attval = attval * pct / 100
            If s9.Length > 0 Then txt &= s9 & " "
        End If
        AddMod(attName, attPct, attCnt, "Landscape", before, attval)

        ' Attacking across a river from a neighbour hex; a bridge takes off part of the penalty.
        If LandBattle And IList(a).IAttacker = 1 And (game.Data.UnitObj(aUnr).X <> TargetX Or game.Data.UnitObj(aUnr).Y <> TargetY) Then
            facing = game.HandyFunctionsObj.HexFacing(TargetX, TargetY, 0, game.Data.UnitObj(aUnr).X, game.Data.UnitObj(aUnr).Y, 0) - 1
            If facing >= 0 And facing <= 5 Then
                rt = game.Data.MapObj(0).HexObj(TargetX, TargetY).RiverType(facing)
                If rt > -1 Then
                    factor = game.Data.RiverTypeObj(rt).AttackPenalty(aGroup)
                    If game.Data.MapObj(0).HexObj(TargetX, TargetY).Bridge(facing) Then factor = factor * game.Data.RuleVar(5)
                    pct = CInt((1 - factor) * 100)
                    If pct < 100 Then
                        before = attval
                        s9 = ""
                        pct = customCombatObj.IndividualCombatCall_RiverTypeAndLandscapeTypeModifier(Me, game, a, d, isCounter, s9, Math.Max(1, pct), 0, 0, rt)
                        attval = attval * pct / 100
                        If s9.Length > 0 Then txt &= s9 & " "
                        AddMod(attName, attPct, attCnt, "River", before, attval)
                    End If
                End If
            End If
        End If

        If LandBattle And IList(a).IAttacker = 1 And ConcentricBonus <> 1 Then
            before = attval
            attval = attval * ConcentricBonus
            AddMod(attName, attPct, attCnt, "Concentric", before, attval)
        End If

        sp = game.Data.UnitObj(aUnr).LastSupplyPercent
        If sp >= 0 And sp < 100 Then
            before = attval
            attval = attval * (0.5F + sp / 200.0F)
            AddMod(attName, attPct, attCnt, "Supply", before, attval)
        End If

        If IList(a).ILisAmmoMod < 1 Then
            before = attval
            attval = attval * IList(a).ILisAmmoMod
            AddMod(attName, attPct, attCnt, "Ammunition Mod", before, attval)
        End If
        If IList(a).ILisFuelMod < 1 Then
            If (IList(a).IAttacker = 1 And game.Data.SFTypeObj(aType).FuelForAttack > 0) Or (IList(a).IAttacker = 0 And game.Data.SFTypeObj(aType).FuelForAttackDef > 0) Then
                before = attval
                attval = attval * IList(a).ILisFuelMod
                AddMod(attName, attPct, attCnt, "Fuel Mod", before, attval)
            End If
        End If

        If IList(a).IAttacker = 1 Then factor = AttStackFactor Else factor = DefStackFactor
        If factor < 1 Then
            before = attval
            attval = attval * factor
            AddMod(attName, attPct, attCnt, "Stack", before, attval)
        End If

        ' Land attacks other than artillery start slowly (RuleVar 316 and 317 for rounds 1 and 2).
        If LandBattle And IList(a).IAttacker = 1 And Not isCounter And CombatRound <= 2 And game.Data.SFTypeObj(aType).ArtRange < 1 Then
            If CombatRound = 1 Then factor = game.Data.RuleVar(316) Else factor = game.Data.RuleVar(317)
            If factor > 0 And factor <> 1 Then
                s9 = ""
                pct = customCombatObj.IndividualCombatCall_HasNoEarlyCombatRoundPenalties(Me, game, a, d, isCounter, s9)
                before = attval
                attval = attval * (1 - (1 - factor) * pct / 100)
                If s9.Length > 0 Then txt &= s9 & " "
                AddMod(attName, attPct, attCnt, "Initial Rounds", before, attval)
            End If
        End If

        If isCounter Then
            If game.Data.SFTypeObj(aType).Theater = 0 Then
                If IList(a).IAttacker = 1 Then factor = game.Data.RuleVar(101) Else factor = game.Data.RuleVar(102)
            Else
                If IList(a).IAttacker = 1 Then factor = game.Data.RuleVar(103) Else factor = game.Data.RuleVar(104)
            End If
            If factor > 0 Then
                before = attval
                attval = attval * factor
                AddMod(attName, attPct, attCnt, "Counter Attack", before, attval)
            End If
        End If

        If IList(d).IRetreat > 0 And IList(d).IRetreated = 0 Then
            If IList(d).IRetreatMode = 3 Then
                If IList(d).IAttacker = 1 Then factor = game.Data.RuleVar(114) Else factor = game.Data.RuleVar(115)
            Else
                If IList(d).IAttacker = 1 Then factor = game.Data.RuleVar(112) Else factor = game.Data.RuleVar(113)
            End If
            If factor > 0 Then
                before = attval
                attval = attval * factor
                AddMod(attName, attPct, attCnt, "Retreating Target", before, attval)
            End If
        End If

        ' Surprise of the defenders in the first round of an ambush or a landing.
        If CombatRound = 1 And IList(a).IAttacker = 0 And (CombatType = 11 Or CombatType2 = 15) Then
            If CombatType = 11 Then factor = game.Data.RuleVar(108) Else factor = game.Data.RuleVar(109)
            If factor > 0 Then
                before = attval
                attval = attval * factor
                AddMod(attName, attPct, attCnt, "Surprise", before, attval)
            End If
        End If

        If CombatType = 12 And IList(a).IAttacker = 1 And game.Data.RuleVar(111) > 0 Then
            before = attval
            attval = attval * game.Data.RuleVar(111)
            AddMod(attName, attPct, attCnt, "Rebel Advantage", before, attval)
        End If

        mx = game.Data.SFTypeObj(dType).MaxAttacked
        If mx > 0 And IList(d).AttackedCount >= mx Then
            before = attval
            attval = attval / Math.Min(3, IList(d).AttackedCount - mx + 2)
            AddMod(attName, attPct, attCnt, "Max Attacked", before, attval)
        End If

        hq = game.Data.UnitObj(aUnr).HQ
        If hq > -1 And UList(IList(a).IUlistNr).UhqPow > 0 Then
            before = attval
            attval = attval * (1 + game.HandyFunctionsObj.GetRealHqCombatImprovementPercentage(hq) / 100.0F * UList(IList(a).IUlistNr).UhqPow / 100.0F)
            AddMod(attName, attPct, attCnt, "HQ", before, attval)
        End If

        ' Battlegroups below the minimum power of RuleVar(476) fight below strength.
        If game.Data.RuleVar(476) > 0 AndAlso UPower(IList(a).IUlistNr) < game.Data.RuleVar(476) Then
            If customCombatObj.IndividualCombatCall_SmallSizeBGmodifierApplies(Me, game, a, d) Then
                before = attval
                attval = attval * Math.Max(0.5F, UPower(IList(a).IUlistNr) / game.Data.RuleVar(476))
                AddMod(attName, attPct, attCnt, "Small Battlegroup", before, attval)
            End If
        End If

        If game.Data.RegimeObj(game.Data.UnitObj(aUnr).Regime).AI Then
            help = customCombatObj.AIHelpCombatChanger(Me, a, d, game.Data.RegimeObj(game.Data.UnitObj(aUnr).Regime).AIHelpCombat)
            If help > 0 Then
                before = attval
                attval = attval * (1 + help / 100.0F)
                AddMod(attName, attPct, attCnt, "AI Help", before, attval)
            End If
        End If

        nrMods = customCombatObj.NumberOfMods()
        For modNr = 1 To nrMods
            before = attval
            s9 = ""
            attval = customCombatObj.IndividualCombatCall_AttValModder(modNr, Me, game, a, d, isCounter, attval, s9)
            If s9.Length > 0 Then txt &= s9 & " "
            AddMod(attName, attPct, attCnt, customCombatObj.GetModName(modNr), before, attval)
        Next
        If attval < 0 Then attval = 0

        ' ---- hitpoints
        defval = BaseHitpoints(d, a)

        before = defval
        defval = defval * (1 - game.Data.RuleVar(116) * (100 - Math.Max(0, Math.Min(100, IList(d).IRdn))) / 100)
        AddMod(defName, defPct, defCnt, "Readiness", before, defval)

        before = defval
        defval = defval * (1 + IList(d).IXp / 200.0F * (100 - game.Data.RuleVar(876)) / 100)
        AddMod(defName, defPct, defCnt, "Experience", before, defval)

        ' The landscape the target stands in.
        dlt = game.Data.MapObj(0).HexObj(game.Data.UnitObj(dUnr).X, game.Data.UnitObj(dUnr).Y).LandscapeType
        factor = game.Data.SFTypeObj(dType).CombatModDef(dlt)
        If factor > 0 Then
            before = defval
            defval = defval * factor
            AddMod(defName, defPct, defCnt, "Landscape", before, defval)
        End If

        If IList(d).IAttacker = 0 And IList(d).IEntrench > 0 Then
            before = defval
            pct = customCombatObj.EntrenchModifier(Me, d, TargetX, TargetY, IList(d).IEntrench)
            defval = defval * (1 + pct / 100.0F)
            AddMod(defName, defPct, defCnt, "Entrenchment", before, defval)
        End If

        sp = game.Data.UnitObj(dUnr).LastSupplyPercent
        If sp >= 0 And sp < 100 Then
            before = defval
            defval = defval * (0.5F + sp / 200.0F)
            AddMod(defName, defPct, defCnt, "Supply", before, defval)
        End If

        ' Combat recon: troops not yet seen take hits as if stronger (RuleVar 431 and 432).
        If hidden And game.Data.RuleVar(431) > 0 And game.Data.RuleVar(432) > 1 Then
            before = defval
            defval = defval * game.Data.RuleVar(432)
            AddMod(defName, defPct, defCnt, "Hidden", before, defval)
        End If

        hq = game.Data.UnitObj(dUnr).HQ
        If hq > -1 And UList(IList(d).IUlistNr).UhqPow > 0 Then
            before = defval
            defval = defval * (1 + game.HandyFunctionsObj.GetRealHqCombatImprovementPercentage(hq) / 100.0F * UList(IList(d).IUlistNr).UhqPow / 100.0F)
            AddMod(defName, defPct, defCnt, "HQ", before, defval)
        End If

        If game.Data.RegimeObj(game.Data.UnitObj(dUnr).Regime).AI Then
            help = customCombatObj.AIHelpCombatChanger(Me, d, a, game.Data.RegimeObj(game.Data.UnitObj(dUnr).Regime).AIHelpCombat)
            If help > 0 Then
                before = defval
                defval = defval * (1 + help / 100.0F)
                AddMod(defName, defPct, defCnt, "AI Help", before, defval)
            End If
        End If

        For modNr = 1 To nrMods
            before = defval
            s9 = ""
            defval = customCombatObj.IndividualCombatCall_DefValModder(modNr, Me, game, a, d, isCounter, defval, s9)
            If s9.Length > 0 Then txt &= s9 & " "
            AddMod(defName, defPct, defCnt, customCombatObj.GetModName(modNr), before, defval)
        Next
        If defval < 1 Then defval = 1

        ' Both sides reveal themselves by fighting.
        If IList(a).IvisibleFromRound > CombatRound Then IList(a).IvisibleFromRound = CombatRound
        If IList(d).IvisibleFromRound > CombatRound Then IList(d).IvisibleFromRound = CombatRound

        ' ---- the dice: a hit when the attack roll beats the hitpoint roll, then the attacker's
        ' kill and retreat percentages decide its kind.
        result = 0
        If attval > 0 Then
            aRoll = CombatNext(0, CInt(attval) + 1)
            dRoll = CombatNext(0, CInt(defval) + 1)
            If aRoll > dRoll Then
                killPct = game.Data.SFTypeObj(aType).KillPercent
                retreatPct = game.Data.SFTypeObj(aType).RetreatPercent
                If CombatRound <= 2 And game.Data.RuleVar(319) > 0 And game.Data.RuleVar(319) < 1 Then
                    k = CInt(killPct * game.Data.RuleVar(319))
                    retreatPct += killPct - k
                    killPct = k
                End If
                If game.Data.RuleVar(895) > 0 And CombatType <> 3 And game.Data.SFTypeObj(aType).ArtRange > 0 Then
                    killPct = CInt(killPct * game.Data.RuleVar(895))
                End If
                r = CombatNext(0, 100)
                If r < killPct Then
                    result = 1
                ElseIf r < killPct + retreatPct Then
                    result = 3
                Else
                    result = 4
                End If
                ' Shields of depleting-hitpoint types soak up the damage before a troop dies.
                If result = 1 And IList(d).IHp > 0 Then
                    IList(d).IHp -= CInt(attval)
                    If IList(d).IHp > 0 Then
                        result = 4
                    Else
                        IList(d).IHp = 0
                    End If
                End If
            End If
        End If
        s9 = ""
        result = customCombatObj.IndividualCombatCall_ResultModifier(result, Me, game, a, d, isCounter, attval, defval, s9)
        If s9.Length > 0 Then txt &= s9 & " "

        ' ---- effect
        xp = 0
        Select Case result
            Case 1
                If IList(d).IKilled = 0 Then IList(d).IKilled = CombatRound
                IList(a).ItotalKills += 1
                IList(a).ItotalHits += 1
                xp = CInt(game.Data.RuleVar(119))
            Case 3
                IList(a).ItotalHits += 1
                If IList(d).IRetreat = 0 Then
                    IList(d).IRetreat = CombatRound
                    IList(d).IRetreatMode = 1
                End If
                IList(d).IRdn -= CInt(IList(d).IRdn * game.Data.RuleVar(122) / 100)
                loss = customCombatObj.IndividualMORMod(Me, d, CInt(IList(d).IMor * game.Data.RuleVar(124) / 100))
                IList(d).IMor -= loss
                IList(d).IEntrench -= CInt(IList(d).IEntrench * game.Data.RuleVar(126) / 100)
                ' A worn-out troop may surrender instead of falling back.
                If game.Data.RuleVar(301) > 0 And IList(d).IKilled = 0 Then
                    If IList(d).IRdn < game.Data.RuleVar(301) And IList(d).IMor <= game.Data.RuleVar(37) Then
                        If CombatNext(0, 1000) > IList(d).IRdn / game.Data.RuleVar(301) * 1000 Then
                            IList(d).ICapitulate = True
                            IList(d).IKilled = CombatRound
                        End If
                    End If
                End If
                xp = CInt(game.Data.RuleVar(120))
            Case 4
                IList(a).ItotalHits += 1
                IList(d).IRdn -= CInt(IList(d).IRdn * game.Data.RuleVar(123) / 100)
                loss = customCombatObj.IndividualMORMod(Me, d, CInt(IList(d).IMor * game.Data.RuleVar(125) / 100))
                IList(d).IMor -= loss
                IList(d).IEntrench -= CInt(IList(d).IEntrench * game.Data.RuleVar(127) / 100)
                xp = CInt(game.Data.RuleVar(121))
        End Select
        If IList(d).IRdn < 0 Then IList(d).IRdn = 0
        If IList(d).IMor < 0 Then IList(d).IMor = 0
        If IList(d).IEntrench < 0 Then IList(d).IEntrench = 0
        If result > 0 Then
            IList(d).ILastHit = CombatRound
            IList(a).ISuccesfullAttack = CombatRound
            ' Experience for the hit, more for hitting a stronger troop (RuleVar 117 to 118).
            If xp > 0 Then
                ratio = game.Data.SFTypeObj(dType).PowerPts / Math.Max(1, game.Data.SFTypeObj(aType).PowerPts)
                If game.Data.RuleVar(117) > 0 And ratio < game.Data.RuleVar(117) Then ratio = game.Data.RuleVar(117)
                If game.Data.RuleVar(118) > 0 And ratio > game.Data.RuleVar(118) Then ratio = game.Data.RuleVar(118)
                AddXp(a, CInt(xp * ratio))
            End If
            ' Attacks on the hex damage its structures.
            If IList(a).IAttacker = 1 And Not InterceptFire Then
                factor = 1
                If game.Data.SFTypeObj(aType).Theater = 2 And CombatType2 <> 6 And game.Data.RuleVar(128) > 0 Then factor = game.Data.RuleVar(128)
                StructuralDamage += CInt(game.Data.SFTypeObj(aType).AntiStrucPts * factor)
            End If
            ' Some troops die by making a hit.
            If game.Data.SFTypeObj(aType).ChanceOnDeathIfMakeHit > 0 Then
                If CombatNext(0, 1000) < game.Data.SFTypeObj(aType).ChanceOnDeathIfMakeHit * 1000 Then
                    If IList(a).IKilled = 0 Then IList(a).IKilled = CombatRound
                End If
            End If
        End If
        IList(a).AttackCount += 1
        IList(d).AttackedCount += 1

        ' ---- reports
        aName = game.Data.SFTypeObj(aType).Name
        dName = game.Data.SFTypeObj(dType).Name
        Select Case result
            Case 1
                resName = "KILL"
            Case 3
                resName = "RETREAT"
            Case 4
                resName = "PINNED"
            Case Else
                resName = "no effect"
        End Select
        For k = 0 To attCnt
            com(k, 0) = attName(k)
            com(k, 1) = attPct(k).ToString
        Next
        For k = 0 To defCnt
            com(k, 3) = defName(k)
            If hidden And game.Data.UnitObj(dUnr).Regime <> game.Data.Turn Then
                com(k, 4) = "?"
            Else
                com(k, 4) = defPct(k).ToString
            End If
        Next
        s9 = aName & " (#" & a.ToString & ")"
        If isCounter Then s9 &= " counter attacked " Else s9 &= " attacked "
        s9 &= dName & " (#" & d.ToString & ") with " & CInt(attval).ToString & " attack points against " & CInt(defval).ToString & " hitpoints. Result: " & resName & ". " & txt
        title = "#" & a.ToString & " " & aName & " => #" & d.ToString & " " & dName
        AddReport(1, title, s9, 10000 + a, CombatRound, com)
        title = "#" & d.ToString & " " & dName & " <= #" & a.ToString & " " & aName
        AddReport(1, title, s9, 10000 + d, CombatRound, com)

        If Not IsNothing(attBattleReport) Then
            bs = attBattleReport.AddBattleStep(CombatRound, 31)
            bs.AddVar(1000, IList(a).IID)
            bs.AddVar(2000, IList(d).IID)
            bs.AddVar(1001, result)
            bs.AddVar(1070, VisibleToSide(a, 0))
            bs.AddVar(1071, VisibleToSide(a, 1))
            bs.AddVar(1170, VisibleToSide(d, 0))
            bs.AddVar(1171, VisibleToSide(d, 1))
            For k = 0 To attCnt
                bs.AddString(1100 + k, attName(k))
                bs.AddVar(1200 + k, attPct(k))
            Next
            For k = 0 To defCnt
                bs.AddString(2100 + k, defName(k))
                bs.AddVar(2200 + k, defPct(k))
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' 1 when side tSide (1 attacker, 0 defender) can see troop i: its own troops, the attackers
    ''' (they fire from the open), defenders once the attacker's recon on the hex reaches their
    ''' cover or they have fought.
    ''' </summary>
    Private Function VisibleToSide(ByVal i As Integer, ByVal tSide As Integer) As Integer
        If IList(i).IAttacker = tSide Then Return 1
        If IList(i).IAttacker = 1 Then Return 1
        If Not game.Data.FOWOn Then Return 1
        If IList(i).IvisibleFromRound <= CombatRound Then Return 1
        If AttackerRegime > -1 Then
            If game.Data.MapObj(0).HexObj(TargetX, TargetY).ReconPts(AttackerRegime) >= IList(i).IcoverPoints Then Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Ends the retreat of unit entry u's fighting troops: unit mode 1 retreat, 2 out of AP, 5
    ''' panic; troop mode 4 orderly, 2 out of AP, 3 panicked.
    ''' </summary>
    Private Sub SetUnitRetreat(ByVal u As Integer, ByVal unitMode As Integer, ByVal troopMode As Integer)
        Dim i As Integer
        UList(u).URetreat = CombatRound
        UList(u).URetreatMode = unitMode
        For i = 0 To ICounter
            If IList(i).IUlistNr = u AndAlso IsActive(i) Then
                IList(i).IRetreat = CombatRound
                IList(i).IRetreatMode = troopMode
            End If
        Next
    End Sub

    ''' <summary>
    ''' End-of-round checks per unit: destroyed, all troops gone, orderly retreat at the unit's
    ''' defend percentage, panic when losses exceed morale, and the action points of the attackers.
    ''' </summary>
    Private Sub UnitRoundCheck()
        Dim u, i, unr, total, outCnt, killed, active, lossPct, leaveAt, sumMor, sumRdn, roundCost, avgMor As Integer
        Dim s9 As String
        Dim canRetreat, panicPossible As Boolean

        For u = 0 To UCounter
            If UList(u).UDead = 0 And UList(u).URetreat = 0 Then
                unr = UList(u).UNr
                total = 0
                outCnt = 0
                killed = 0
                active = 0
                sumMor = 0
                sumRdn = 0
                For i = 0 To ICounter
                    If IList(i).IUlistNr = u Then
                        total += 1
                        If IList(i).IKilled > 0 Then
                            killed += 1
                            outCnt += 1
                        ElseIf IList(i).IRetreat > 0 Or IList(i).IRetreated > 0 Then
                            outCnt += 1
                        Else
                            active += 1
                            sumMor += IList(i).IMor
                            sumRdn += IList(i).IRdn
                        End If
                    End If
                Next
                If total > 0 Then
                    If killed = total Then
                        UList(u).UDead = 1
                    ElseIf active = 0 Then
                        UList(u).URetreat = CombatRound
                        UList(u).URetreatMode = 1
                    Else
                        lossPct = CInt(outCnt * 100 / total)
                        canRetreat = (UList(u).Uattacker = 1) Or UList(u).UCanRetreat.onmap
                        leaveAt = 100
                        If game.Data.UnitObj(unr).SODefendPercent > 0 Then leaveAt = 100 - game.Data.UnitObj(unr).SODefendPercent
                        s9 = ""
                        If canRetreat And lossPct > 0 Then leaveAt = customCombatObj.UnitOrderlyRetreat_leaveAt(Me, game, unr, leaveAt, s9)
                        avgMor = CInt(sumMor / active)
                        panicPossible = (lossPct > avgMor) Or (game.Data.RuleVar(996) = 1 And lossPct > 0 And CombatNext(0, 100) < lossPct)
                        If canRetreat And lossPct > 0 And lossPct >= leaveAt Then
                            SetUnitRetreat(u, 1, 4)
                            AddReport(0, game.Data.UnitObj(unr).Name & " retreats", game.Data.UnitObj(unr).Name & " falls back in good order after " & lossPct.ToString & "% losses. " & s9, -1, CombatRound, Nothing)
                        ElseIf panicPossible And game.Data.RuleVar(70) > 0 AndAlso CombatNext(0, 100) < game.Data.RuleVar(70) * 100 Then
                            s9 = ""
                            If customCombatObj.UnitCombatCall_AvoidPanic(Me, game, unr, s9) = 0 Then
                                SetUnitRetreat(u, 5, 3)
                                If Not canRetreat Or CInt(sumRdn / active) < game.Data.RuleVar(301) Then UList(u).UBreaks = True
                                For i = 0 To ICounter
                                    If IList(i).IUlistNr = u AndAlso IList(i).IKilled = 0 Then
                                        IList(i).IMor -= customCombatObj.IndividualMORMod(Me, i, CInt(IList(i).IMor * game.Data.RuleVar(129) / 100))
                                        If IList(i).IMor < 0 Then IList(i).IMor = 0
                                    End If
                                Next
                                AddReport(0, game.Data.UnitObj(unr).Name & " panics", game.Data.UnitObj(unr).Name & " panics after " & lossPct.ToString & "% losses.", -1, CombatRound, Nothing)
                            Else
                                AddReport(0, game.Data.UnitObj(unr).Name & " holds", s9, -1, CombatRound, Nothing)
                            End If
                        End If
                        ' Each round costs the attackers action points; who cannot pay for another
                        ' round stops.
                        If UList(u).URetreat = 0 And UList(u).Uattacker = 1 And Not InterceptFire Then
                            If LandBattle Then roundCost = Math.Max(5, CInt(UMoveCost(u) / 2)) Else roundCost = 20
                            UList(u).UApSpend += roundCost
                            If UStartAp(u) - UList(u).UApSpend < roundCost Then
                                SetUnitRetreat(u, 2, 2)
                                AddReport(0, game.Data.UnitObj(unr).Name & " out of AP", game.Data.UnitObj(unr).Name & " has no action points left to go on fighting.", -1, CombatRound, Nothing)
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets BattleEnded: 1 when no defender fights on, 2 when no attacker does (3 for a
    ''' bombardment or air mission whose attackers ran out of AP), 3 when neither; at the round
    ''' limit 2 for a land battle and 3 for any other. In air recon only defenders
    ''' able to fire at the planes count.
    ''' </summary>
    Private Sub CheckBattleEnd()
        Dim i, j, attActive, defActive, attDone As Integer
        Dim threat As Boolean

        For i = 0 To ICounter
            If IList(i).IAttacker = 1 And IList(i).IKilled = 0 And IList(i).IRetreatMode = 2 Then attDone += 1
            If IsActive(i) Then
                If IList(i).IAttacker = 1 Then
                    attActive += 1
                ElseIf CombatType = 13 Then
                    threat = False
                    For j = 0 To ICounter
                        If IList(j).IAttacker = 1 AndAlso IsActive(j) AndAlso CanTarget(i, j) Then
                            threat = True
                            Exit For
                        End If
                    Next
                    If threat Then defActive += 1
                Else
                    defActive += 1
                End If
            End If
        Next
        If attActive = 0 And defActive = 0 Then
            BattleEnded = 3
        ElseIf defActive = 0 Then
            BattleEnded = 1
        ElseIf attActive = 0 Then
            ' A bombardment or air mission that simply used up its action points ends undecided.
            If Not LandBattle And attDone > 0 Then BattleEnded = 3 Else BattleEnded = 2
        ElseIf CombatRound >= MaxRound Then
            If LandBattle Then BattleEnded = 2 Else BattleEnded = 3
        End If
    End Sub

    ''' <summary>
    ''' Closes the fight once BattleEnded is set: defenders of a lost hex fall back or surrender,
    ''' retreats under way are completed, the air bridge result and the one-sentence summary are
    ''' made, the last round and the result go into the battle report, and the end-of-combat call
    ''' runs.
    ''' </summary>
    Private Sub FinishBattle()
        Dim i, u, total, lost, bonus, r, attLost, attRet, defLost, defRet As Integer
        Dim carry As Double
        Dim s, attName, defName, hexName As String
        Dim bs As BattleStepClass

        If BattleEnded = 1 And LandBattle Then
            For i = 0 To ICounter
                If IList(i).IAttacker = 0 And IList(i).IKilled = 0 Then
                    If UList(IList(i).IUlistNr).UCanRetreat.onmap Then
                        If IList(i).IRetreat = 0 Then
                            IList(i).IRetreat = CombatRound
                            IList(i).IRetreatMode = 1
                        End If
                    Else
                        IList(i).ICapitulate = True
                        IList(i).IKilled = CombatRound
                    End If
                End If
            Next
            For u = 0 To UCounter
                If UList(u).Uattacker = 0 And UList(u).URetreat = 0 Then
                    UList(u).URetreat = CombatRound
                    UList(u).URetreatMode = 1
                End If
            Next
        End If
        For i = 0 To ICounter
            If IList(i).IRetreat > 0 And IList(i).IRetreated = 0 And IList(i).IKilled = 0 Then IList(i).IRetreated = CombatRound
        Next
        For u = 0 To UCounter
            If UnitAliveCount(u) = 0 Then
                UList(u).UDead = 1
            ElseIf UList(u).URetreat > 0 And UList(u).URetreated = 0 Then
                UList(u).URetreated = CombatRound
            End If
        Next

        ' Air bridge: what the surviving planes carry in, and the share of the mission lost.
        If CombatType2 = 16 Then
            total = 0
            lost = 0
            carry = 0
            For u = 0 To UCounter
                If UList(u).Uattacker = 1 Then
                    bonus = customCombatObj.UnitAirBridgeBonus(Me, game, UList(u).UNr)
                    For i = 0 To ICounter
                        If IList(i).IUlistNr = u Then
                            total += 1
                            If IList(i).IKilled > 0 Or (IList(i).IRetreat > 0 And IList(i).IRetreatMode <> 2) Then
                                lost += 1
                            Else
                                carry += game.Data.SFTypeObj(IList(i).ISFType).CarryCap * (100 + bonus) / 100.0
                            End If
                        End If
                    Next
                End If
            Next
            se1carryPointsDelivered = CInt(carry)
            se1damagePercentage = 0
            If total > 0 Then se1damagePercentage = CInt(lost * 100 / total)
        End If

        ' One-sentence summary for the result screen and the history.
        For i = 0 To ICounter
            r = Math.Max(1, game.Data.SFTypeObj(IList(i).ISFType).Ratio)
            If IList(i).IAttacker = 1 Then
                If IList(i).IKilled > 0 Then
                    attLost += r
                ElseIf IList(i).IRetreat > 0 And IList(i).IRetreatMode <> 2 Then
                    attRet += r
                End If
            Else
                If IList(i).IKilled > 0 Then
                    defLost += r
                ElseIf IList(i).IRetreat > 0 Then
                    defRet += r
                End If
            End If
        Next
        attName = "The attacker"
        If AttackerRegime > -1 Then attName = game.Data.RegimeObj(AttackerRegime).Name
        defName = "The defender"
        If DefenderRegime > -1 Then defName = game.Data.RegimeObj(DefenderRegime).Name
        hexName = game.HandyFunctionsObj.GetHexName(TargetX, TargetY, 0, False)
        If BattleEnded = 1 And LandBattle Then
            s = attName & " won the battle for " & hexName & "."
        ElseIf BattleEnded = 1 Then
            s = "The attack on " & hexName & " met no more resistance."
        ElseIf BattleEnded = 2 Then
            s = defName & " held " & hexName & "."
        Else
            s = "The fighting at " & hexName & " ended without a decision."
        End If
        s &= " " & attName & " lost " & attLost.ToString & " troops"
        If attRet > 0 Then s &= " and " & attRet.ToString & " fell back"
        s &= ". " & defName & " lost " & defLost.ToString & " troops"
        If defRet > 0 Then s &= " and " & defRet.ToString & " fell back"
        s &= "."
        game.EditObj.CombatOneSentence = s

        AddRoundSteps()
        If Not IsNothing(attBattleReport) Then
            bs = attBattleReport.AddBattleStep(CombatRound, 2)
            bs.AddVar(201, BattleEnded)
        End If

        customCombatObj.EndCombatCall(Me, game)
    End Sub

    ''' <summary>
    ''' Opens the battle report: step 1 the battle (101 attack kind, 102 combat type, 103 intercept
    ''' fire, 105/106 regime ids and names, 107/108 target hex, 109 concentric percentage) and one
    ''' step 11 per unit (300 unit, 301 side, 302/303 position, 304 historical id and unit name,
    ''' 305 historical sub part, 308 intercept fire unit).
    ''' </summary>
    Private Sub MakeStartReport()
        Dim u, unr, his As Integer
        Dim bs As BattleStepClass

        attBattleReport = New BattleReportClass(Not previewMode)
        bs = attBattleReport.AddBattleStep(0, 1)
        bs.AddVar(101, CombatType2)
        bs.AddVar(102, CombatType)
        If InterceptFire Then bs.AddVar(103, 1) Else bs.AddVar(103, 0)
        bs.AddVar(104, 0)
        If AttackerRegime > -1 Then
            bs.AddVar(105, game.Data.RegimeObj(AttackerRegime).id)
            bs.AddString(105, game.Data.RegimeObj(AttackerRegime).Name)
        Else
            bs.AddVar(105, -1)
        End If
        If DefenderRegime > -1 Then
            bs.AddVar(106, game.Data.RegimeObj(DefenderRegime).id)
            bs.AddString(106, game.Data.RegimeObj(DefenderRegime).Name)
        Else
            bs.AddVar(106, -1)
        End If
        bs.AddVar(107, TargetX)
        bs.AddVar(108, TargetY)
        bs.AddVar(109, CInt(ConcentricBonus * 100))
        For u = 0 To UCounter
            unr = UList(u).UNr
            bs = attBattleReport.AddBattleStep(0, 11)
            bs.AddVar(300, unr)
            bs.AddVar(301, UList(u).Uattacker)
            bs.AddVar(302, game.Data.UnitObj(unr).X)
            bs.AddVar(303, game.Data.UnitObj(unr).Y)
            his = game.Data.UnitObj(unr).Historical
            If his > -1 Then bs.AddVar(304, game.Data.HistoricalUnitObj(his).ID) Else bs.AddVar(304, -1)
            bs.AddString(304, game.Data.UnitObj(unr).Name)
            bs.AddVar(305, game.Data.UnitObj(unr).HistoricalSubPart)
            If InterceptFire And UList(u).Uattacker = 0 Then bs.AddVar(308, 1) Else bs.AddVar(308, 0)
        Next
    End Sub

    ''' <summary>
    ''' Battle report steps per troop: 21 at the start (initial figures), 22 at the end of a round
    ''' (figures, 509 dead, 510 retreating). Vars 500 troop, 501-504 readiness, morale,
    ''' experience, entrenchment, 580 type id, 587 unit, 588 side, 570/571 seen by defender /
    ''' attacker.
    ''' </summary>
    Private Sub AddTroopSteps(ByVal tType As Integer)
        Dim i As Integer
        Dim bs As BattleStepClass

        If IsNothing(attBattleReport) Then Exit Sub
        For i = 0 To ICounter
            bs = attBattleReport.AddBattleStep(CombatRound, tType)
            bs.AddVar(500, IList(i).IID)
            If tType = 21 Then
                bs.AddVar(501, IList(i).IRdnInitial)
                bs.AddVar(502, IList(i).IMorInitial)
                bs.AddVar(503, IList(i).IXpInitial)
                bs.AddVar(504, IList(i).IEntrenchInitial)
            Else
                bs.AddVar(501, IList(i).IRdn)
                bs.AddVar(502, IList(i).IMor)
                bs.AddVar(503, IList(i).IXp)
                bs.AddVar(504, IList(i).IEntrench)
                If IList(i).IKilled > 0 Then bs.AddVar(509, 1) Else bs.AddVar(509, 0)
                If IList(i).IRetreat > 0 Or IList(i).IRetreated > 0 Then bs.AddVar(510, 1) Else bs.AddVar(510, 0)
            End If
            bs.AddVar(580, game.Data.SFTypeObj(IList(i).ISFType).Id)
            bs.AddVar(587, IList(i).IUnr)
            bs.AddVar(588, IList(i).IAttacker)
            bs.AddVar(570, VisibleToSide(i, 0))
            bs.AddVar(571, VisibleToSide(i, 1))
        Next
    End Sub

    ''' <summary>
    ''' End-of-round report steps: 12 per unit (400 unit, 401 move cost, 402 AP spent, 403 AP at
    ''' the start, 405 broken, 406 retreat kind, 407 retreat done, 408 destroyed) and 22 per troop.
    ''' </summary>
    Private Sub AddRoundSteps()
        Dim u As Integer
        Dim bs As BattleStepClass

        If IsNothing(attBattleReport) Then Exit Sub
        For u = 0 To UCounter
            bs = attBattleReport.AddBattleStep(CombatRound, 12)
            bs.AddVar(400, UList(u).UNr)
            bs.AddVar(401, UMoveCost(u))
            bs.AddVar(402, UList(u).UApSpend)
            bs.AddVar(403, UStartAp(u))
            If UList(u).UBreaks Then bs.AddVar(405, 1) Else bs.AddVar(405, 0)
            If UList(u).URetreat > 0 Then bs.AddVar(406, UList(u).URetreatMode) Else bs.AddVar(406, 0)
            If UList(u).URetreated > 0 Then bs.AddVar(407, 1) Else bs.AddVar(407, 0)
            bs.AddVar(408, UList(u).UDead)
        Next
        AddTroopSteps(22)
    End Sub
End Class
