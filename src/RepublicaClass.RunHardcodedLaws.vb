' Decides which law vote the current regime's assembly holds next, or, for a computer-run regime,
' applies that decision at once. It first reads per-regime string-list data to find the assembly
' type, a cap on active laws and a waiting pace between votes. It then builds weighted candidate
' lists: laws the regime's factions would enact, scored faction by faction, and laws to retract.
' Both lists are adjusted by how recently each law was voted on. One of several cases is then
' chosen in a fixed priority: leader request, simple vote, forced swap or forced retraction. The
' result is staged as voteLaw, voteType, voteOtherLaw, voteInitiative and voteForced rows, or for
' AI written straight into the faction vote table.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Web

Partial Public Class RepublicaClass



#Region "HardcodedLaws"

    ''' <summary>
    ''' When forAI is True, the chosen enact or retract is written into the vote table and the
    ''' method returns, leaving the staged vote fields cleared; otherwise the vote is only staged in
    ''' the laws table.
    ''' </summary>
    Public Sub RunHardcodedLaws(Optional ByVal forAI As Boolean = False)
        Dim x As Integer
        Dim y As Integer
        Dim HoldID As Integer
        Dim Pril As Integer
        Dim Theocracy As Integer, Junta As Integer
        Dim LawID, Originator, Secondo As Integer
        Dim TestLawID As Integer
        Dim PickedFaction As Integer
        Dim InitiativeFaction As Integer
        Dim LawValue As Integer
        Dim LogicString As String
        Dim LogicResult As Integer
        Dim FactionID, FactionRegime, FactionWeight As Integer
        Dim FactionRandom As Random
        Dim SupportScore As ModifierPlusText
        Dim ScoreVal, AbsScore, RollVal As Integer
        Dim VoteStatus, LastEnact, LastRetract, LastVote, RoundsPassed, RoundsLeft, DecayPercent As Integer
        Dim FactionName As String
        Dim Report As String
        Dim ChaosVal As Integer

        ' With politics disabled nothing below runs, so previously staged vote fields and pending
        ' requests stay as they were.
        If game.EventRelatedObj.Helper_PolticsEnabled() = False Then Exit Sub


        game.UserDebugAct5 = 0

        ' The regime whose turn it is; every lookup and write below is filtered by this id.
        Dim RegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim tmp1, tmp2, tmp3, tmp4, tmp91 As Integer
        Dim PoliticsData, FactionData, ConditionData, LawsData, ImpData As Integer
        ' Each table is located by library name and number and turned into an index into
        ' game.Data.StringListObj; all later reads and writes go through these indexes.
        Dim EarlyMatrix As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
        Dim FactionConditions As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        LawsData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        Dim WarConditions As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        Dim FactionLaws As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim FactionVotes As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        ConditionData = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 169, 0, 0))
        FactionData = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 168, 0, 0))
        PoliticsData = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 388, 0, 0))
        ImpData = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))
        ' FindRow2 matches a row on two columns; any result above -1 means the regime has that
        ' entry, which switches on the corresponding assembly type below.
        Dim DemocracyVal As Integer = Val(game.Data.StringListObj(PoliticsData).FindRow2(1, 11, 0, RegimeID))
        Dim ConstitutionVal As Integer = Val(game.Data.StringListObj(PoliticsData).FindRow2(1, 28, 0, RegimeID))
        Dim LawEnablerVal As Integer = Val(game.Data.StringListObj(PoliticsData).FindRow2(1, 29, 0, RegimeID))
        Dim ParliamentPossible, SenatePossible, PolitburoPossible As Boolean
        If DemocracyVal > -1 Then ParliamentPossible = True
        If ConstitutionVal > -1 Then SenatePossible = True
        If LawEnablerVal > -1 Then PolitburoPossible = True
        Dim AssemblyMode As String
        AssemblyMode = ""
        Dim AssemblyModeValue As Integer = 0
        ' Tested in this order so that Politburo outranks Senate, which outranks Parliament, when
        ' more than one applies; AssemblyName below follows the same order.
        If ParliamentPossible Then
            AssemblyModeValue = 0
            AssemblyMode = "Parliament"
        End If
        If SenatePossible Then
            AssemblyModeValue = -1
            AssemblyMode = "Senate"
        End If
        If PolitburoPossible Then
            AssemblyModeValue = -2
            AssemblyMode = "Politburo"
        End If


        ' These rows are keyed with the regime in column 0 and a key name in column 1, and hold
        ' the value in column 2. Virtus is clamped at zero, so the chaos term below tops out at
        ' Floor(879 / 80) = 10.
        Dim AdminLevel As Integer = Val(game.Data.StringListObj(LawsData).GetData2(0, RegimeID, 1, "adminLevel", 2))
        Dim Virtus As Integer = System.Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(LawsData).GetData2(0, RegimeID, 1, "virtus", 2))))
        Dim RequestForEnactedLaw As Integer = Val(game.Data.StringListObj(LawsData).GetData2(0, RegimeID, 1, "requestLawEnact", 2))
        Dim RequestForRetractedLaw As Integer = Val(game.Data.StringListObj(LawsData).GetData2(0, RegimeID, 1, "requestLawRetract", 2))
        Dim RequestLawRound As Integer = Val(game.Data.StringListObj(LawsData).GetData2(0, RegimeID, 1, "requestLawRound", 2))
        Dim CivilLibertiesVal As Integer = Val(game.Data.StringListObj(ImpData).GetData(0, 42, 2))
        ' Worked example: AdminLevel 3 gives 4 + Ceiling(1.5) = 6, and Virtus 400 adds Floor(479 /
        ' 80) = 5, for a cap of 11. A Senate halves this to Ceiling(5.5) = 6, and a Politburo
        ' quarters it. Virtus of 800 or more adds nothing. Both reductions apply in sequence if
        ' both flags are set.
        Dim AssemblyNumberMax As Integer = 4 + Math.Ceiling(AdminLevel / 2)
        ChaosVal = 0
        If Virtus < 800 Then ChaosVal = Math.Floor((879 - Virtus) / 80)
        AssemblyNumberMax += ChaosVal
        If SenatePossible Then AssemblyNumberMax = Math.Ceiling(AssemblyNumberMax / 2)
        If PolitburoPossible Then AssemblyNumberMax = Math.Ceiling(AssemblyNumberMax / 4)
        ' This ceiling applies only to AI regimes and only after the scaling above; for example, a
        ' value of 15 against a scaled cap of 12 yields 9.
        If game.Data.RegimeObj(game.Data.Turn).AI Then
            ' A lower difficulty level allows a computer-run nation a larger cap.
            If CivilLibertiesVal <= 10 Then
                AssemblyNumberMax = Math.Min(11, AssemblyNumberMax)
            ElseIf CivilLibertiesVal <= 20 Then
                AssemblyNumberMax = Math.Min(9, AssemblyNumberMax)
            Else
                AssemblyNumberMax = Math.Min(7, AssemblyNumberMax)
            End If
        End If

        ' Filled by one pass over this regime's vote rows. It tracks the latest enact or retract
        ' round (columns 7 and 8) and counts rows with a positive status whose law has 1 in column
        ' 1 of the law table. That count is compared with the cap throughout.
        Dim AssembliesActiveLawIDMostTime As Integer = 0
        Dim AssemblyMembers As Integer = 0


        For x = 0 To game.Data.StringListObj(FactionVotes).Length
            LawID = Val(game.Data.StringListObj(FactionVotes).Data(x, 0))
            Originator = Val(game.Data.StringListObj(FactionVotes).Data(x, 1))
            Secondo = Val(game.Data.StringListObj(FactionVotes).Data(x, 2))
            If RegimeID = Originator Then
                tmp1 = Val(game.Data.StringListObj(FactionVotes).Data(x, 7))
                tmp2 = Val(game.Data.StringListObj(FactionVotes).Data(x, 8))
                If tmp1 > AssembliesActiveLawIDMostTime Then AssembliesActiveLawIDMostTime = tmp1
                If tmp2 > AssembliesActiveLawIDMostTime Then AssembliesActiveLawIDMostTime = tmp2
                If Secondo > 0 Then
                    tmp91 = Val(game.Data.StringListObj(FactionLaws).GetData(0, LawID, 1))
                    If tmp91 = 1 Then AssemblyMembers += 1
                End If
            End If
        Next x

        ' This value is later compared with the rounds elapsed since the latest vote, so it works
        ' as a number of rounds to wait. Lower Virtus shortens it; for example, a Parliament with
        ' Virtus 450 gets 3.
        Dim NumLawsPerYear As Integer
        NumLawsPerYear = 5
        If ParliamentPossible Then
            If Virtus < 700 Then NumLawsPerYear = 4
            If Virtus < 500 Then NumLawsPerYear = 3
            If Virtus < 300 Then NumLawsPerYear = 2
        ElseIf SenatePossible Then
            If Virtus < 600 Then NumLawsPerYear = 4
            If Virtus < 400 Then NumLawsPerYear = 3
            If Virtus < 200 Then NumLawsPerYear = 2
        Else
            If Virtus < 500 Then NumLawsPerYear = 4
            If Virtus < 300 Then NumLawsPerYear = 3
            If Virtus < 100 Then NumLawsPerYear = 2
        End If
        ' Over the cap, the wait goes back to 5 before the scaling further down.
        If AssemblyMembers > AssemblyNumberMax Then NumLawsPerYear = 5

        Dim AssemblyName As String
        AssemblyName = "Parliament"
        If SenatePossible Then AssemblyName = "Senate"
        If PolitburoPossible Then AssemblyName = "Politburo"

        Dim bEnact As Boolean
        Dim bRepeal As Boolean
        bEnact = False
        bRepeal = False
        Dim SortSpeed As SimpleList
        Dim SortSpeed3 As SimpleList
        Dim SortSpeed4 As SimpleList
        Dim SortSpeed2 As SimpleList
        SortSpeed = New SimpleList
        SortSpeed3 = New SimpleList
        SortSpeed4 = New SimpleList
        SortSpeed2 = New SimpleList
        Report = ""
        ' A pending leader request takes priority. When either flag is set, no candidate lists are
        ' built and every automatic case below is skipped.
        If RequestForEnactedLaw > 0 Then
            bEnact = True
            Report &= "<NATIONLEADER> has requested a vote to enact a Law." & vbCrLf
        ElseIf RequestForRetractedLaw > 0 Then
            bRepeal = True
            Report &= "<NATIONLEADER> has requested a vote to retract a Law." & vbCrLf
        Else
            Report &= "<NATIONLEADER> has not requested any vote." & vbCrLf
        End If

        ' Factions of this regime with a positive weight in column 11 enter a weighted draw. Its
        ' seed combines game id, round and regime, so repeated calls in the same round pick the
        ' same initiative faction.
        Dim FactionRoll As SimpleList
        FactionRoll = New SimpleList
        For y = 0 To game.Data.StringListObj(EarlyMatrix).Length
            FactionID = Val(game.Data.StringListObj(EarlyMatrix).Data(y, 0))
            FactionRegime = Val(game.Data.StringListObj(EarlyMatrix).Data(y, 3))
            FactionWeight = Val(game.Data.StringListObj(EarlyMatrix).Data(y, 11))
            If FactionRegime = RegimeID And FactionWeight > 0 Then
                FactionRoll.Add(FactionID, FactionWeight, 0, 0, 0, 0, 0, True, False)
            End If
        Next y
        ' InitiativeFaction stays 0 if no faction qualifies or the draw returns nothing, so no
        ' score gets the fivefold boost.
        If FactionRoll.Counter > -1 Then
            PickedFaction = FactionRoll.GetRandomIdbasedOnWeightWithSeed(CInt(game.Data.GameID / 1000 * game.Data.Round * RegimeID))
            If PickedFaction > 0 Then
                InitiativeFaction = PickedFaction
                FactionName = game.Data.StringListObj(EarlyMatrix).GetData(0, PickedFaction, 4)
                Report = Report & FactionName & " seems to be the Faction that currently has the initiative in the " & AssemblyName & ", based on a roll versus Faction vote percentages."
            End If
        End If

        ' Candidate lists are built only when the leader made no request.
        If Not bEnact And Not bRepeal Then
            For x = 0 To game.Data.StringListObj(FactionLaws).Length
                LawID = Val(game.Data.StringListObj(FactionLaws).Data(x, 0))
                Originator = Val(game.Data.StringListObj(FactionLaws).Data(x, 1))
                LogicString = game.Data.StringListObj(FactionLaws).Data(x, 4)
                LawValue = Val(game.Data.StringListObj(FactionLaws).Data(x, 6))
                ' Only laws with 1 in column 1 are considered. The condition table is pointed at
                ' this regime before the logic string is evaluated, and a string of one character
                ' or less counts as passed.
                If Originator = 1 Then
                    game.Data.StringListObj(ConditionData).SetData(0, "REGID", 1, RegimeID, True)
                    game.Data.StringListObj(ConditionData).SetData(0, "REGIMEID", 1, RegimeID, True)
                    LogicResult = 1
                    If LogicString.Length > 1 Then
                        LogicResult = game.EventRelatedObj.CheckLogicStringStart(game.Data.StringListObj(FactionData).ID, game.Data.StringListObj(ConditionData).ID, LogicString, 0, Nothing)
                    End If
                    If LogicResult > 0 Then
                        For y = 0 To game.Data.StringListObj(EarlyMatrix).Length
                            FactionID = Val(game.Data.StringListObj(EarlyMatrix).Data(y, 0))
                            FactionRegime = Val(game.Data.StringListObj(EarlyMatrix).Data(y, 3))
                            FactionWeight = Val(game.Data.StringListObj(EarlyMatrix).Data(y, 11))
                            ' A new generator is created per faction and law with a seed of only
                            ' game id and faction id. Its first draw is therefore the same for a
                            ' faction on every law and every round, acting as a fixed per-faction
                            ' bias.
                            FactionRandom = New System.Random(CInt(game.Data.GameID / 433 * FactionID))
                            If FactionRegime = RegimeID And FactionWeight > 0 Then
                                SupportScore = Helper_FactionLawSupportScore(FactionID, LawID)
                                ScoreVal = SupportScore.moddy
                                AbsScore = Math.Abs(ScoreVal)
                                ' Score shaping for a support of 40: half plus a random share of
                                ' the other half gives 20 to 40. A coin flip then subtracts or
                                ' adds up to 20 more. The result is halved again, plus the
                                ' faction's fixed share. The initiative faction's final value is
                                ' multiplied by 5.
                                ScoreVal = CInt(ScoreVal * 0.5) + CInt(ScoreVal * 0.5 * DrawMod.RandyNumber.Next(0, 100) / 100)
                                RollVal = DrawMod.RandyNumber.Next(0, 100)
                                If RollVal < 50 Then
                                    ScoreVal -= DrawMod.RandyNumber.Next(0, 1 + CInt(AbsScore / 2))
                                Else
                                    ScoreVal += DrawMod.RandyNumber.Next(0, 1 + CInt(AbsScore / 2))
                                End If
                                ScoreVal = CInt(ScoreVal * 0.5) + CInt(ScoreVal * 0.5 * FactionRandom.Next(0, 100) / 100)
                                If FactionID = InitiativeFaction Then ScoreVal *= 5
                                ' SortSpeed4 collects each law's score times the faction weight.
                                ' SortSpeed2 keeps entries per law holding the faction weight and,
                                ' in Data1, the faction id; it is searched later for the law's
                                ' strongest backer.
                                SortSpeed4.AddWeight(LawID, ScoreVal * FactionWeight, 0, 0, 0, 0, 0, True, False, False)
                                SortSpeed2.AddWeight(LawID, FactionWeight, FactionID, 0, 0, 0, 0, True, True, False)
                            End If
                        Next y
                    End If
                End If
            Next x
            SortSpeed4.SortHighSpeed()
            ' SortSpeed becomes the enact list. Laws already active for this regime (status 1) are
            ' removed, and so are laws whose logic string fails when rechecked.
            SortSpeed = SortSpeed4.Clone()
            For x = 0 To game.Data.StringListObj(FactionVotes).Length
                LawID = Val(game.Data.StringListObj(FactionVotes).Data(x, 0))
                Originator = Val(game.Data.StringListObj(FactionVotes).Data(x, 1))
                Secondo = Val(game.Data.StringListObj(FactionVotes).Data(x, 2))
                If Originator = RegimeID And Secondo = 1 Then
                    SortSpeed.Remove(LawID)
                End If
                ' This recheck runs for every vote row, not only this regime's, and always with
                ' the condition table set to this regime.
                LogicString = game.Data.StringListObj(FactionLaws).GetData(0, LawID, 4)
                If LogicString.Length > 1 Then
                    game.Data.StringListObj(ConditionData).SetData(0, "REGID", 1, RegimeID, True)
                    game.Data.StringListObj(ConditionData).SetData(0, "REGIMEID", 1, RegimeID, True)
                    LogicResult = game.EventRelatedObj.CheckLogicStringStart(game.Data.StringListObj(FactionData).ID, game.Data.StringListObj(ConditionData).ID, LogicString, 0, Nothing)
                    If LogicResult < 1 Then SortSpeed.Remove(LawID)
                End If
            Next x
            ' SortSpeed3 holds what was removed from the enact list, which makes it the retract
            ' list.
            SortSpeed3 = SortSpeed4.Clone()
            For x = 0 To SortSpeed.Counter
                SortSpeed3.Remove(SortSpeed.Id(x))
            Next x
        End If

        ' Enact candidates that are not active and were voted on within the last 30 rounds lose
        ' weight, so they are not brought back at once. For example, weight 2000 with the last
        ' vote 10 rounds ago leaves 20 rounds and DecayPercent 67; 3000 × 0.67 = 2010 is
        ' subtracted, leaving -10. Adding 1000 before Abs makes even a zero-weight law drop.
        For x = 0 To SortSpeed.Counter
            LawID = SortSpeed.Id(x)
            VoteStatus = Val(game.Data.StringListObj(FactionVotes).GetData2(0, LawID, 1, RegimeID, 2))
            If VoteStatus = 0 Then
                LastEnact = Val(game.Data.StringListObj(FactionVotes).GetData2(0, LawID, 1, RegimeID, 7))
                LastRetract = Val(game.Data.StringListObj(FactionVotes).GetData2(0, LawID, 1, RegimeID, 8))
                LastVote = Math.Max(LastEnact, LastRetract)
                If LastVote > 0 Then
                    RoundsPassed = game.Data.Round - LastVote
                    RoundsLeft = 30 - RoundsPassed
                    If RoundsLeft < 0 Then RoundsLeft = 0
                    DecayPercent = CInt(100 * RoundsLeft / 30)
                    SortSpeed.Weight(x) -= CInt(Math.Abs(SortSpeed.Weight(x) + 1000) * (DecayPercent / 100))
                End If
            End If
        Next x
        ' The mirror step for active retract candidates: a recent vote pushes weight upward, away
        ' from the negative values a retraction needs.
        For x = 0 To SortSpeed3.Counter
            LawID = SortSpeed3.Id(x)
            VoteStatus = Val(game.Data.StringListObj(FactionVotes).GetData2(0, LawID, 1, RegimeID, 2))
            If VoteStatus = 1 Then
                LastEnact = Val(game.Data.StringListObj(FactionVotes).GetData2(0, LawID, 1, RegimeID, 7))
                LastRetract = Val(game.Data.StringListObj(FactionVotes).GetData2(0, LawID, 1, RegimeID, 8))
                LastVote = Math.Max(LastEnact, LastRetract)
                If LastVote > 0 Then
                    RoundsPassed = game.Data.Round - LastVote
                    RoundsLeft = 30 - RoundsPassed
                    If RoundsLeft < 0 Then RoundsLeft = 0
                    DecayPercent = CInt(100 * RoundsLeft / 30)
                    SortSpeed3.Weight(x) += CInt(Math.Abs(SortSpeed3.Weight(x) + 1000) * (DecayPercent / 100))
                End If
            End If
        Next x

        ' Many active laws relative to the cap lengthen the wait. With a cap of 6 and 5 active
        ' laws, the 0.8 and 0.7 tests both compare 5 > 5 and fail. The 0.6 test is 5 > 4 and
        ' holds, so a wait of 3 becomes 6. A Senate then doubles the result and a Politburo
        ' quadruples it.
        If AssemblyMembers > CInt(Math.Ceiling(AssemblyNumberMax * 0.8)) Then
            NumLawsPerYear = Math.Ceiling(NumLawsPerYear * 3)
        ElseIf AssemblyMembers > CInt(Math.Ceiling(AssemblyNumberMax * 0.7)) Then
            NumLawsPerYear = Math.Ceiling(NumLawsPerYear * 2.5)
        ElseIf AssemblyMembers > CInt(Math.Ceiling(AssemblyNumberMax * 0.6)) Then
            NumLawsPerYear = Math.Ceiling(NumLawsPerYear * 2)
        ElseIf AssemblyMembers > CInt(Math.Ceiling(AssemblyNumberMax * 0.5)) Then
            NumLawsPerYear = Math.Ceiling(NumLawsPerYear * 1.5)
        End If
        If SenatePossible Then NumLawsPerYear *= 2
        If PolitburoPossible Then NumLawsPerYear *= 4


        Dim bSimple As Boolean
        Dim bEnact3 As Boolean
        Dim bRepeal3 As Boolean
        Dim bRepeal2 As Boolean
        Dim bEnact2 As Boolean
        bSimple = False
        bEnact3 = False
        bRepeal3 = False
        bRepeal2 = False
        ' Exceeding the cap arms a forced retraction, which is tried only after the simple and
        ' swap cases produce nothing.
        If AssemblyMembers > AssemblyNumberMax Then bRepeal2 = True
        bEnact2 = False
        ' Rounds since the regime's latest enact or retract, jittered by a seeded roll. A roll of
        ' 0–20 subtracts 2, 21–45 subtracts 1, 46–75 leaves it, 76–92 adds 1 and 93–99 adds 2. The
        ' seed has no round term, so the jitter is the same every round for a given regime and
        ' game.
        Dim LawsSinceLastPeriod As Integer = game.Data.Round - AssembliesActiveLawIDMostTime
        Dim RNG As Random = New System.Random((RegimeID * 6) + CInt(game.Data.GameID / 45000))
        Dim RNGRoll As Integer = RNG.Next(0, 100)
        If RNGRoll <= 20 Then
            LawsSinceLastPeriod -= 2
        ElseIf RNGRoll <= 45 Then
            LawsSinceLastPeriod -= 1
        ElseIf RNGRoll > 75 Then
            If RNGRoll <= 92 Then
                LawsSinceLastPeriod += 1
            Else
                LawsSinceLastPeriod += 2
            End If
        End If

        Dim bForce As Boolean = False
        ' bSimple is set once the wait has passed; bForce is set one round earlier, enabling the
        ' swap case at the cap.
        If LawsSinceLastPeriod >= NumLawsPerYear Then bSimple = True
        If LawsSinceLastPeriod >= NumLawsPerYear - 1 Then bForce = True
        ' Simple case: the first enact candidate after ReverseSortHighSpeed is tested. Its
        ' initiative faction is the SortSpeed2 entry with the largest weight for that law;
        ' LawsSinceLastPeriod and ChaosVal are reused as scratch for this search. A law with no
        ' backing faction is dropped by setting TestLawID to 0.
        If bSimple And Not bEnact And Not bRepeal And Not bRepeal2 And Not bEnact2 Then
            SortSpeed.ReverseSortHighSpeed(False)
            ' Starting at -9999 lets a retract candidate win when there is no enact candidate.
            tmp3 = -9999
            If SortSpeed.Counter > -1 Then
                TestLawID = SortSpeed.Id(0)
                LawsSinceLastPeriod = 0
                ChaosVal = 0
                For y = 0 To SortSpeed2.Counter
                    If SortSpeed2.Id(y) = TestLawID Then
                        If SortSpeed2.Weight(y) > LawsSinceLastPeriod Then
                            LawsSinceLastPeriod = SortSpeed2.Weight(y)
                            ChaosVal = SortSpeed2.Data1(y)
                        End If
                    End If
                Next y
                If ChaosVal > 0 Then
                    Theocracy = ChaosVal
                    tmp3 = SortSpeed.Weight(0)
                    bEnact3 = True
                Else
                    TestLawID = 0
                End If
            End If
            ' The first retract candidate replaces the enact choice only if its weight is negative
            ' and its magnitude exceeds the enact score. For example, an enact weight of 300 and a
            ' retract weight of -450 yield a retraction.
            SortSpeed3.SortHighSpeed()
            If SortSpeed3.Counter > -1 Then
                tmp4 = SortSpeed3.Weight(0)
                tmp4 = Math.Abs(tmp4)
                If tmp4 > tmp3 And SortSpeed3.Weight(0) < 0 Then
                    LawsSinceLastPeriod = 0
                    ChaosVal = 0
                    For y = 0 To SortSpeed2.Counter
                        If SortSpeed2.Id(y) = SortSpeed3.Id(0) Then
                            If SortSpeed2.Weight(y) > LawsSinceLastPeriod Then
                                LawsSinceLastPeriod = SortSpeed2.Weight(y)
                                ChaosVal = SortSpeed2.Data1(y)
                            End If
                        End If
                    Next y
                    If ChaosVal > 0 Then
                        bEnact3 = False
                        bRepeal3 = True
                        TestLawID = SortSpeed3.Id(0)
                        Theocracy = ChaosVal
                    End If
                End If
            End If
        End If

        Pril = 0
        Junta = -1
        ' Swap case, entered only when active laws exactly fill the cap and both lists have
        ' entries. If the top enact weight beats the first retract weight, the retract law becomes
        ' TestLawID and the enact law goes into Junta as voteOtherLaw. Pril holds the margin,
        ' floored at 0.
        If bForce And Not bRepeal2 And Not bEnact3 And Not bRepeal3 And Not bEnact And Not bRepeal Then
            bEnact2 = False
            If AssemblyNumberMax = AssemblyMembers AndAlso (SortSpeed.Counter > -1 And SortSpeed3.Counter > -1) Then
                SortSpeed.ReverseSortHighSpeed(False)
                SortSpeed3.SortHighSpeed()
                If SortSpeed.Weight(0) > SortSpeed3.Weight(0) Then
                    LawsSinceLastPeriod = 0
                    ChaosVal = 0
                    TestLawID = SortSpeed3.Id(0)
                    Junta = SortSpeed.Id(0)
                    For y = 0 To SortSpeed2.Counter
                        If SortSpeed2.Id(y) = TestLawID Then
                            If SortSpeed2.Weight(y) > LawsSinceLastPeriod Then
                                LawsSinceLastPeriod = SortSpeed2.Weight(y)
                                ChaosVal = SortSpeed2.Data1(y)
                            End If
                        End If
                    Next y
                    If ChaosVal > 0 Then
                        bEnact3 = False
                        bRepeal3 = False
                        bEnact2 = True
                        Pril = SortSpeed.Weight(0) - SortSpeed3.Weight(0)
                        If 0 > Pril Then Pril = 0
                        TestLawID = SortSpeed3.Id(0)
                        Theocracy = ChaosVal
                    End If
                End If
            End If
        End If
        ' Forced retraction when over the cap: the first retract candidate is taken regardless of
        ' its weight, as long as some faction backs it.
        If bRepeal2 And Not bEnact2 And Not bEnact3 And Not bRepeal3 And Not bEnact And Not bRepeal Then
            bRepeal2 = False
            SortSpeed3.SortHighSpeed()
            If SortSpeed3.Counter > -1 Then
                TestLawID = SortSpeed3.Id(0)
                LawsSinceLastPeriod = 0
                ChaosVal = 0
                For y = 0 To SortSpeed2.Counter
                    If SortSpeed2.Id(y) = TestLawID Then
                        If SortSpeed2.Weight(y) > LawsSinceLastPeriod Then
                            LawsSinceLastPeriod = SortSpeed2.Weight(y)
                            ChaosVal = SortSpeed2.Data1(y)
                        End If
                    End If
                Next y
                If ChaosVal > 0 Then
                    Theocracy = ChaosVal
                    bRepeal2 = True
                Else
                    TestLawID = 0
                End If
            End If
        End If


        ' Each run past the politics check clears the staged vote and stores the cap as maxLaws
        ' and the wait as lawsPace. A case that finds no law therefore leaves voteType at 0. Both
        ' leader requests are cleared, so each is used once.
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteLaw", 2, 0, True)
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteType", 2, 0, True)
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteOtherLaw", 2, 0, True)
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteInitiative", 2, 0, True)
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteForced", 2, 0, True)
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "maxLaws", 2, AssemblyNumberMax, True)
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "lawsPace", 2, NumLawsPerYear, True)
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "requestLawEnact", 2, 0, False)
        game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "requestLawRetract", 2, 0, False)
        Dim CC2, CC3 As Boolean
        ' AI regimes skip staging. If no row for this law and regime exists, one is appended and
        ' HoldID is read from Length afterwards. Status column 2 becomes 1, and columns 3 and 7
        ' take the current round. Column 7 feeds the decay steps on later runs.
        If forAI Then
            If bEnact Or bEnact3 Then
                If bEnact Then TestLawID = RequestForEnactedLaw
                HoldID = Val(game.Data.StringListObj(FactionVotes).FindRow2(0, TestLawID, 1, RegimeID))
                CC2 = False
                If HoldID = -1 Then
                    CC2 = True
                    game.Data.StringListObj(FactionVotes).AddRow(game.Data.StringListObj(FactionVotes).Length)
                    HoldID = game.Data.StringListObj(FactionVotes).Length
                End If
                game.Data.StringListObj(FactionVotes).Data(HoldID, 0) = TestLawID.ToString
                game.Data.StringListObj(FactionVotes).Data(HoldID, 1) = RegimeID.ToString
                game.Data.StringListObj(FactionVotes).Data(HoldID, 2) = "1"
                game.Data.StringListObj(FactionVotes).Data(HoldID, 3) = game.Data.Round.ToString
                game.Data.StringListObj(FactionVotes).Data(HoldID, 7) = game.Data.Round.ToString

                If Not IsNothing(game.DC2AIObj) Then
                    game.DC2AIObj.AppendLog("politicalSystems", "Round#" & game.Data.Round.ToString & " .... " & game.Data.RegimeObj(game.Data.Turn).Name & " [#" & game.Data.Turn.ToString & "] => .................... Enacts Law #" & TestLawID.ToString)
                End If

            ElseIf bRepeal Or bRepeal2 Or bRepeal3 Or bEnact2 Then
                If bRepeal Then TestLawID = RequestForRetractedLaw
                HoldID = Val(game.Data.StringListObj(FactionVotes).FindRow2(0, TestLawID, 1, RegimeID))
                CC3 = False
                If HoldID = -1 Then
                    CC3 = True
                    game.Data.StringListObj(FactionVotes).AddRow(game.Data.StringListObj(FactionVotes).Length)
                    HoldID = game.Data.StringListObj(FactionVotes).Length
                End If
                game.Data.StringListObj(FactionVotes).Data(HoldID, 0) = TestLawID.ToString
                game.Data.StringListObj(FactionVotes).Data(HoldID, 1) = RegimeID.ToString
                game.Data.StringListObj(FactionVotes).Data(HoldID, 2) = "0"
                game.Data.StringListObj(FactionVotes).Data(HoldID, 4) = game.Data.Round.ToString
                game.Data.StringListObj(FactionVotes).Data(HoldID, 8) = game.Data.Round.ToString

                If Not IsNothing(game.DC2AIObj) Then
                    game.DC2AIObj.AppendLog("politicalSystems", "Round#" & game.Data.Round.ToString & " .... " & game.Data.RegimeObj(game.Data.Turn).Name & " [#" & game.Data.Turn.ToString & "] => ..................... Retracts Law #" & TestLawID.ToString)
                End If
            End If
            Exit Sub
        ElseIf bEnact Then
            bEnact3 = False
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteLaw", 2, RequestForEnactedLaw, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteType", 2, 1, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteOtherLaw", 2, 0, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteInitiative", 2, 0, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteForced", 2, 0, True)
        ElseIf bRepeal Then
            bEnact3 = False
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteLaw", 2, RequestForRetractedLaw, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteType", 2, 2, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteOtherLaw", 2, 0, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteInitiative", 2, 0, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteForced", 2, 0, True)

        ElseIf bEnact2 Then
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteLaw", 2, TestLawID, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteType", 2, 3, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteOtherLaw", 2, Junta, True)
            ' voteInitiative receives the faction id found as the law's strongest backer in
            ' SortSpeed2.
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteInitiative", 2, Theocracy, True)
            LawsSinceLastPeriod = Pril
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteForced", 2, LawsSinceLastPeriod, True)
        ElseIf bRepeal2 Then
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteLaw", 2, TestLawID, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteType", 2, 4, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteOtherLaw", 2, 0, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteInitiative", 2, Theocracy, True)
            ' The forced strength grows by 20 per law over the cap; for example, 8 active laws
            ' against a cap of 6 gives 40.
            LawsSinceLastPeriod = (AssemblyMembers - AssemblyNumberMax) * 20
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteForced", 2, LawsSinceLastPeriod, True)
        ElseIf bEnact3 Then
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteLaw", 2, TestLawID, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteType", 2, 1, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteOtherLaw", 2, 0, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteInitiative", 2, Theocracy, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteForced", 2, 0, True)
        ElseIf bRepeal3 Then
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteLaw", 2, TestLawID, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteType", 2, 2, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteOtherLaw", 2, 0, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteInitiative", 2, Theocracy, True)
            game.Data.StringListObj(LawsData).SetData2(0, RegimeID, 1, "voteForced", 2, 0, True)
        End If

    End Sub

#End Region

End Class
