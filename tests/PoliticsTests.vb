''' <summary>
''' Politics (RepublicaClass): the turn rules on a small scenario whose SE_Data, SE_Politics and
''' other library string lists are built in the test.
''' </summary>
Public Class PoliticsTests

    ' Every string list id the politics code looks up, made in each library (60 empty columns),
    ' so a lookup by library and id always finds a list.
    Private Shared ReadOnly ListIds As Integer() = {79, 84, 86, 123, 143, 144, 145, 146, 147, 148, 149, 156, 158, 160, 168, 169, 184, 185, 188, 189, 191, 196, 197, 198, 199, 200, 201, 202, 203, 210, 211, 252, 253, 254, 255, 260, 261, 262, 263, 264, 265, 266, 275, 277, 278, 288, 289, 292, 300, 306, 308, 340, 345, 359, 372, 376, 377, 387, 388, 398, 400, 402, 408, 501, 549, 550, 555, 558, 559, 572, 573, 574, 593}

    ' Two regimes (ids 1 and 2), round 3, regime 0's turn, with the libraries.
    Friend Shared Function Scenario() As GameClass
        Dim g As GameClass = EventTests.Game()
        Dim lb As Integer
        g.Data.AddRegime()
        g.Data.AddRegime()
        g.Data.Turn = 0
        g.Data.Round = 3
        For Each name As String In New String() {"SE_Data", "SE_Politics", "SE_Random", "SE_Present", "SE_IO", "SE_Trade"}
            lb = EventTests.NewLibrary(g, name)
            For Each id As Integer In ListIds
                EventTests.NewList(g, 60, lb, id)
            Next
        Next
        ' the relevance list of messages (rule 971)
        g.Data.RuleVar(971) = EventTests.NewList(g, 3)
        ' the SE_IO library's functions that the message builders (IO_Add*) call
        For Each f As String In New String() {"Clear", "AddPicture", "AddTemporaryPicture", "AddButton", "AddFlag", "AddSpacer", "AddTable", "AddSlider", "AddMatrix", "AddGfxMatrix", "AddSmallGfx", "AddWav"}
            EventTests.NewEvent(g, f)
            g.Data.EventObj(g.Data.EventCounter).LibId.libSlot = g.Data.FindLibrary("SE_IO")
        Next
        Return g
    End Function

    ' The list with library id id in library libName.
    Friend Shared Function SL(g As GameClass, libName As String, id As Integer) As StringListClass
        Return g.Data.StringListObj(g.HandyFunctionsObj.GetStringListByID(g.EventRelatedObj.CheckStringlistID(libName, id, 0, 0)))
    End Function

    ' Rows (regime id, key, value) of the regime data list SE_Data 210.
    Private Shared Sub RegVar(g As GameClass, key As String, value As Integer)
        SL(g, "SE_Data", 210).SetData2(0, "1", 1, key, 2, value.ToString, True)
    End Sub

    Private Shared Function GetRegVar(g As GameClass, key As String) As String
        Return SL(g, "SE_Data", 210).GetData2(0, "1", 1, key, 2)
    End Function

    ' Behind the Republica DLC check (as TestGame starts behind the licence check), with advanced
    ' politics switched on in the setup list.
    Private Shared Function PoliticsOn(g As GameClass) As GameClass
        g.AddDLC(3)
        SL(g, "SE_Data", 156).AddRowWithData("79", "", "1")
        Return g
    End Function

    <Fact>
    Public Sub LawVoteTakesTheLeadersRequestAndSetsTheAssemblyLimits()
        Dim g As GameClass = Scenario()
        RegVar(g, "requestLawEnact", 7)
        RegVar(g, "adminLevel", 3)
        RegVar(g, "virtus", 900)
        ' Without the Republica DLC the laws do not run.
        g.EventRelatedObj.republicaObj.RunHardcodedLaws(False)
        Assert.Equal("7", GetRegVar(g, "requestLawEnact"))
        PoliticsOn(g)
        g.EventRelatedObj.republicaObj.RunHardcodedLaws(False)
        Assert.Equal("7", GetRegVar(g, "voteLaw"))
        Assert.Equal("1", GetRegVar(g, "voteType"))
        Assert.Equal("0", GetRegVar(g, "requestLawEnact"))
        Assert.Equal("6", GetRegVar(g, "maxLaws"))      ' 4 + admin level 3 / 2 rounded up
        Assert.Equal("5", GetRegVar(g, "lawsPace"))
        ' A computer-run nation enacts it at once: the law row records the round.
        RegVar(g, "requestLawEnact", 7)
        g.EventRelatedObj.republicaObj.RunHardcodedLaws(True)
        With SL(g, "SE_Politics", 573)
            Assert.Equal(0, .FindRow2(0, "7", 1, "1"))
            Assert.Equal("1", .Data(0, 2))
            Assert.Equal("3", .Data(0, 7))
        End With
        Assert.Equal("0", GetRegVar(g, "voteLaw"))
    End Sub

    ' A computer-run nation's law cap (4 + admin level 20 / 2 = 14) is held to 7 at difficulty
    ' 30 (row 42 of the setup list).
    <Fact>
    Public Sub AComputerRunNationsLawCapFollowsTheDifficulty()
        Dim g As GameClass = PoliticsOn(Scenario())
        g.Data.RegimeObj(0).AI = True
        RegVar(g, "adminLevel", 20)
        RegVar(g, "virtus", 900)
        SL(g, "SE_Data", 156).AddRowWithData("42", "", "30")
        g.EventRelatedObj.republicaObj.RunHardcodedLaws(True)
        Assert.Equal("7", GetRegVar(g, "maxLaws"))
    End Sub

    <Fact>
    Public Sub LawCostsAreChargedFromTheRegimesFunds()
        Dim g As GameClass = Scenario()
        ' law 7 costs BP (type 1, quantity 1: 7 halved to 4%), law 8 PP (type 2, quantity 2: 10%)
        SL(g, "SE_Politics", 572).AddRowWithData("7", "1", "", "", "", "", "", "", "", "", "", "1", "1")
        SL(g, "SE_Politics", 572).AddRowWithData("8", "1", "", "", "", "", "", "", "", "", "", "2", "2")
        SL(g, "SE_Politics", 572).AddRowWithData("9", "1", "", "", "", "", "", "", "", "", "", "1", "1")
        SL(g, "SE_Politics", 573).AddRowWithData("7", "1", "1")
        SL(g, "SE_Politics", 573).AddRowWithData("8", "1", "1")
        SL(g, "SE_Politics", 573).AddRowWithData("9", "1", "0")   ' not enacted
        SL(g, "SE_Politics", 573).AddRowWithData("9", "2", "1")   ' another regime's
        RegVar(g, "bp", 1000)
        RegVar(g, "PPGain", 50)
        g.Data.RegimeObj(0).ResPts = 100
        g.EventRelatedObj.republicaObj.ChargeCostsForLaws()
        ' BP: 4% of 1000 is 40, halved; PP: 10% of 50
        Assert.Equal("980", GetRegVar(g, "bp"))
        Assert.Equal("20", GetRegVar(g, "lawcost_bp"))
        Assert.Equal("5", GetRegVar(g, "lawcost_pp"))
        Assert.Equal("0", GetRegVar(g, "lawcost_crd"))
        Assert.Equal(95, g.Data.RegimeObj(0).ResPts)
        ' one report row per cost kind, and the laws stay in force
        Assert.Equal(1, SL(g, "SE_Data", 372).GetData2Count(0, "1", 1, "31"))
        Assert.Equal(1, SL(g, "SE_Data", 372).GetData2Count(0, "1", 1, "32"))
        Assert.Equal("0", SL(g, "SE_Politics", 573).Data(0, 10))
    End Sub

    ' A credit law (type 3, quantity 1: 10 halved to 5%) would take 50 of 1000 credits, but the
    ' floor of 40 per law is scaled by the root of row 51 of the setup list in thousands: 4000
    ' doubles it to 80.
    <Fact>
    Public Sub TheCreditLawFloorFollowsTheSetupListsStat()
        Dim g As GameClass = Scenario()
        SL(g, "SE_Politics", 572).AddRowWithData("7", "1", "", "", "", "", "", "", "", "", "", "3", "1")
        SL(g, "SE_Politics", 573).AddRowWithData("7", "1", "1")
        SL(g, "SE_Data", 156).AddRowWithData("51", "", "4000")
        RegVar(g, "credits", 1000)
        Assert.Equal(80, g.EventRelatedObj.republicaObj.Helper_GetMinimumLawCost(7))
        g.EventRelatedObj.republicaObj.ChargeCostsForLaws()
        Assert.Equal("80", GetRegVar(g, "lawcost_crd"))
        Assert.Equal("920", GetRegVar(g, "credits"))
    End Sub

    <Fact>
    Public Sub InternalVotesGoToTheFavouriteOfTheFactionsActiveMembers()
        Dim g As GameClass = Scenario()
        Dim log As String = ""
        ' characters: id, first, last name (3, 4), regime id (5), active (6), faction (13)
        For Each c As String() In New String()() {New String() {"11", "1", "1"}, New String() {"12", "1", "1"}, New String() {"13", "1", "1"}, New String() {"14", "1", "0"}, New String() {"15", "2", "1"}}
            SL(g, "SE_Data", 196).AddRowWithData(c(0), "", "", "Char", c(0), c(1), c(2), "", "", "", "", "", "", "5")
        Next
        ' 13 is the patron of 11 and 12
        SL(g, "SE_Politics", 593).AddRowWithData("13", "11", "400", "0")
        SL(g, "SE_Politics", 593).AddRowWithData("13", "12", "400", "0")
        ' 11 and 12 vote for 13, 13 for one of them; 14 is inactive, 15 in another regime
        Assert.Equal(50, g.EventRelatedObj.republicaObj.GetInternalVotes(log, 5, 13).Weight(0))
        Assert.Equal(2, g.EventRelatedObj.republicaObj.GetInternalVotes(log, 5, 13, True).Weight(0))
        Assert.Equal(0, g.EventRelatedObj.republicaObj.GetInternalVotes(log, 5, 14, True).Weight(0))
        Assert.Contains("Char 11 votes for Char 13.", log)
    End Sub

    ' The coup (OPL) and palace revolution (BDL) pressures of a human regime's turn.
    <Fact>
    Public Sub CoupChecksRaisePressureAfterLossesDampedAfterASystemChange()
        Dim g As GameClass = Scenario()
        Dim r As Integer
        g.Data.Round = 50
        ' national hex count and bureaucracy points 400 until round 48, 300 last round
        For r = 8 To 49
            SL(g, "SE_Data", 292).AddRowWithData("National", "0", "SizeHex", r.ToString, If(r = 49, "300", "400"))
            SL(g, "SE_Data", 292).AddRowWithData("National", "0", "BP", r.ToString, If(r = 49, "300", "400"))
        Next
        SL(g, "SE_Data", 388).AddRowWithData("1", "11")      ' a democracy
        RegVar(g, "virtus", 500)
        RegVar(g, "coupOPL", 800)
        RegVar(g, "palaceBDL", 800)
        g.EventRelatedObj.republicaObj.AdvPol_FactionRelatedStuff()
        ' a quarter of the land lost: OPL 2500 / 3, BDL 2500 * (666 / 500)^2; both rise at most
        ' 10% a turn, and below 1000 there is no chance of a coup
        Assert.Equal("833", GetRegVar(g, "coupOPL"))
        Assert.Equal("900", GetRegVar(g, "palaceBDL"))
        Assert.Equal("0", GetRegVar(g, "coupChance"))
        Assert.Equal("0", GetRegVar(g, "palaceChance"))
        Assert.Equal("1", GetRegVar(g, "currentDemocracyRounds"))
        ' five rounds after a system change only 5/20 of the pressure counts, rising at most 100
        RegVar(g, "coupOPL", 0)
        RegVar(g, "palaceBDL", 0)
        RegVar(g, "lastSystemChange", 45)
        g.EventRelatedObj.republicaObj.AdvPol_FactionRelatedStuff()
        Assert.Equal("100", GetRegVar(g, "coupOPL"))
        Assert.Equal("100", GetRegVar(g, "palaceBDL"))
        Assert.Equal("2", GetRegVar(g, "currentDemocracyRounds"))
    End Sub

    <Fact>
    Public Sub CloseTurnSettlesCompuLevelDeadCharactersAndNominalLaws()
        Dim g As GameClass = Scenario()
        RegVar(g, "compuMaintenance", 3)
        RegVar(g, "compuLevel", 0)
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1")    ' a living character
        SL(g, "SE_Data", 376).AddRowWithData("11", "100902")
        SL(g, "SE_Data", 376).AddRowWithData("99", "100902")               ' of a dead one
        ' law rows: law, regime, enacted, ... 9 nominal now, 10 nominal at end of turn
        SL(g, "SE_Politics", 573).AddRowWithData("7", "1", "1", "", "", "", "", "", "", "0", "1")
        SL(g, "SE_Politics", 573).AddRowWithData("7", "2", "1", "", "", "", "", "", "", "0", "1")
        g.EventRelatedObj.republicaObj.Republica_CloseTurnEvents()
        Assert.Equal("3", GetRegVar(g, "compuLevel"))
        Assert.Equal("0", GetRegVar(g, "compuMaintenance"))
        Assert.Equal(0, SL(g, "SE_Data", 376).Length)
        Assert.Equal("11", SL(g, "SE_Data", 376).Data(0, 0))
        Assert.Equal("1", SL(g, "SE_Politics", 573).Data(0, 9))
        Assert.Equal("0", SL(g, "SE_Politics", 573).Data(1, 9))
    End Sub

    <Fact>
    Public Sub PendingVotingRightsChangeIsAppliedOnceByTheAdvancedRules()
        Dim g As GameClass = Scenario()
        Dim virtus As Integer
        RegVar(g, "voteChangeType", 1)                  ' population
        RegVar(g, "voteChangeValue", 1)                 ' gains the vote
        RegVar(g, "cultureLevel", 4)
        RegVar(g, "voteLast", 1)                        ' last election in round 1, every 20
        RegVar(g, "votePeriod", 20)
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "", "", "1")   ' zone 31 of regime 1
        SL(g, "SE_Data", 160).AddRowWithData("31", "pop", "100")
        SL(g, "SE_Data", 160).AddRowWithData("31", "popHapiness", "60")
        g.EventRelatedObj.republicaObj.ExecAdvancedPoliticsRules(0)
        Assert.Equal("1", GetRegVar(g, "votePop"))
        Assert.Equal("0", GetRegVar(g, "voteChangeType"))
        Assert.Equal("0", GetRegVar(g, "voteChangeValue"))
        Assert.Equal("3", GetRegVar(g, "cooldownPolChangeRound"))
        ' happiness rises by 5 * culture level percent of the room to 100
        Assert.Equal("68", SL(g, "SE_Data", 160).GetData2(0, "31", 1, "popHapiness", 2))
        virtus = CInt(GetRegVar(g, "virtus"))
        Assert.InRange(virtus, 60, 600)                 ' six ten-sided dice, in tenths
        ' nothing pending: the happiness stays
        g.EventRelatedObj.republicaObj.ExecAdvancedPoliticsRules(0)
        Assert.Equal("68", SL(g, "SE_Data", 160).GetData2(0, "31", 1, "popHapiness", 2))
    End Sub

    ' At a due election a Senate whose populace has the vote becomes a Parliament, and the human
    ' regime gets the news as a page of the present list (SE_Present 79).
    <Fact>
    Public Sub ASenateBecomesAParliamentWithANewsPage()
        Dim g As GameClass = Scenario()
        SL(g, "SE_Data", 388).AddRowWithData("1", "28")
        RegVar(g, "voteLast", 1)
        RegVar(g, "votePeriod", 2)
        RegVar(g, "votePop", 1)
        g.EventRelatedObj.ExecPoliticalRules(0)
        Assert.Equal("11", SL(g, "SE_Data", 388).Data(0, 1))
        Assert.Equal("Parliament replaces Senate", SL(g, "SE_Present", 79).GetData(0, "24002", 4))
    End Sub

    ' A zone without assets of its own asks its dynasty (faction 7, a dynasty since round 2, led
    ' by character 11 of feudal regime 1), whose leader holds asset 100935 on a sure core people.
    <Fact>
    Public Sub AZoneHasTheAssetItsDynastysLeaderHolds()
        Dim g As GameClass = PoliticsOn(Scenario())
        RegVar(g, "feudalLevel", 1)
        SL(g, "SE_Data", 200).AddRowWithData("7", "", "", "1", "", "", "11", "", "", "", "", "", "", "", "", "", "2")
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1", "", "", "", "", "", "", "", "7")
        SL(g, "SE_Data", 376).AddRowWithData("11", "100935", "900")
        SL(g, "SE_Data", 148).AddRowWithData("31", "", "", "", "", "", "", "", "", "900", "", "100")
        SL(g, "SE_Data", 160).AddRowWithData("32", "dynasty", "7")
        Assert.Equal(1, g.EventRelatedObj.Helper_HasSSFasset(32, 100935))
    End Sub

    ' The task priorities a council head confirms (sliders from 0 to 100) are scaled to 100; with
    ' every slider at 0 there is nothing to scale and the priorities stay as they were.
    <Fact>
    Public Sub ConfirmingAllTaskPrioritiesAtZeroKeepsThePriorities()
        Dim g As GameClass = Scenario()
        ' the decision data, character function and portrait lists the decision reads
        For Each id As Integer In New Integer() {186, 204, 310}
            EventTests.NewList(g, 60, g.Data.FindLibrary("SE_Data"), id)
        Next
        ' driver params: instance 5, driver 1 and 2, priority 50 each
        SL(g, "SE_Data", 185).AddRowWithData("5", "1", "50")
        SL(g, "SE_Data", 185).AddRowWithData("5", "2", "50")
        ' the pending decision message of story 7 for instance 5
        SL(g, "SE_Present", 79).AddRowWithData("", "", "", "", "", "", "", "", "", "", "", "7", "5")
        g.EditObj.UDSClearInput()
        g.EditObj.UDSAddInput("CONFIRM", "1")
        g.EditObj.UDSAddInput("INSTANCE1ID", "5")
        g.EditObj.UDSAddInput("TASK1", "0")
        g.EditObj.UDSAddInput("TASK2", "0")
        g.EventRelatedObj.ExecHardcodedDecision_ChangeTaskPriorities(7)
        Assert.Equal("50", SL(g, "SE_Data", 185).Data(0, 2))
        Assert.Equal("50", SL(g, "SE_Data", 185).Data(1, 2))
    End Sub

    ' A council head's budget screen (SE_Data 184: id, area, regime, percent) shows the rows whose
    ' area (SE_Data 188: id, name, type, parent) is of type 2 under the head's own area; the
    ' confirmed sliders are written to those rows.
    <Fact>
    Public Sub ConfirmingACouncilBudgetSetsItsTasksShares()
        Dim g As GameClass = Scenario()
        ' the decision data and portrait lists the decision reads
        For Each id As Integer In New Integer() {186, 310}
            EventTests.NewList(g, 60, g.Data.FindLibrary("SE_Data"), id)
        Next
        SL(g, "SE_Data", 184).AddRowWithData("5", "100", "1", "0")
        SL(g, "SE_Data", 184).AddRowWithData("6", "101", "1", "60")
        SL(g, "SE_Data", 184).AddRowWithData("7", "102", "1", "40")
        SL(g, "SE_Data", 188).AddRowWithData("100", "Industry", "1", "0")
        SL(g, "SE_Data", 188).AddRowWithData("101", "Mines", "2", "100")
        SL(g, "SE_Data", 188).AddRowWithData("102", "Docks", "2", "100")
        g.EditObj.UDSClearInput()
        g.EditObj.UDSAddInput("CONFIRM", "1")
        g.EditObj.UDSAddInput("INSTANCE1ID", "5")
        g.EditObj.UDSAddInput("BUDGET6", "70")
        g.EditObj.UDSAddInput("BUDGET7", "30")
        g.EventRelatedObj.ExecHardcodedDecision_SetBudgetCouncil(7)
        Assert.Equal("70", SL(g, "SE_Data", 184).Data(1, 3))
        Assert.Equal("30", SL(g, "SE_Data", 184).Data(2, 3))
    End Sub

    ' Confirmed council sliders are scaled to the tasks' old total: raising one task from 60 to 80
    ' with the other left at 40 gives 67 and 33, 80 and 40 of 120 times the old 100.
    <Fact>
    Public Sub ACouncilBudgetKeepsTheSlidersProportions()
        Dim g As GameClass = Scenario()
        For Each id As Integer In New Integer() {186, 310}
            EventTests.NewList(g, 60, g.Data.FindLibrary("SE_Data"), id)
        Next
        SL(g, "SE_Data", 184).AddRowWithData("5", "100", "1", "0")
        SL(g, "SE_Data", 184).AddRowWithData("6", "101", "1", "60")
        SL(g, "SE_Data", 184).AddRowWithData("7", "102", "1", "40")
        SL(g, "SE_Data", 188).AddRowWithData("100", "Industry", "1", "0")
        SL(g, "SE_Data", 188).AddRowWithData("101", "Mines", "2", "100")
        SL(g, "SE_Data", 188).AddRowWithData("102", "Docks", "2", "100")
        g.EditObj.UDSClearInput()
        g.EditObj.UDSAddInput("CONFIRM", "1")
        g.EditObj.UDSAddInput("INSTANCE1ID", "5")
        g.EditObj.UDSAddInput("BUDGET6", "80")
        g.EditObj.UDSAddInput("BUDGET7", "40")
        g.EventRelatedObj.ExecHardcodedDecision_SetBudgetCouncil(7)
        Assert.Equal("67", SL(g, "SE_Data", 184).Data(1, 3))
        Assert.Equal("33", SL(g, "SE_Data", 184).Data(2, 3))
    End Sub

    ' The weather library's superset: a cold round (temperature type above 3; higher types are
    ' colder) raises the cumulative freeze, and at 500 a river of type 0 freezes to type 4.
    <Fact>
    Public Sub AColdRoundRaisesTheCumulativeFreezeAndFreezesRivers()
        Dim g As GameClass = EventTests.Game()
        Dim lb As Integer = EventTests.NewLibrary(g, "VR Weather")
        Dim id As Integer
        For id = 1 To 18
            EventTests.NewList(g, 20, lb, id)
        Next
        ' the landscape conversion table's header row names no class of this map
        SL(g, "VR Weather", 15).AddRowWithData("-1")
        For Each v As String() In New String()() {New String() {"initialTemperatureType", "10"}, New String() {"cumulativeFreeze", "490"}}
            g.Data.AddLibVar(lb)
            g.Data.LibVarObj(g.Data.LibVarCounter).name = v(0)
            g.Data.LibVarObj(g.Data.LibVarCounter).value = CInt(v(1))
        Next
        g.Data.Round = 1
        g.Data.StartData = New Date(1942, 1, 1)
        g.Data.MapObj(0).HexObj(1, 1).RiverType(0) = 0
        g.EventRelatedObj.ExecHardcodedDC_VRWeatherLibrary("VR Weather", 2)
        ' type 10 adds (10 - 3) * 3 = 21
        Assert.Equal("511", g.EventRelatedObj.CheckLibVarGlobal("VR Weather", "cumulativeFreeze", 0, 0))
        Assert.Equal(4, g.Data.MapObj(0).HexObj(1, 1).RiverType(0))
    End Sub

    ' After a shady revolution in a zone, a leader of the regime whose category-3 SSF (SE_Data 377
    ' column 11, looked up by the SSF type the leader holds) stands in that zone becomes a
    ' revolution hero.
    <Fact>
    Public Sub AShadyRevolutionMakesTheLeaderWithACategory3SsfInTheZoneARevolutionHero()
        Dim g As GameClass = Scenario()
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "", "", "1")   ' zone 31 of regime 1
        SL(g, "SE_Data", 160).AddRowWithData("31", "shadyPoints", "5")
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1", "3")          ' leader 11 of regime 1
        SL(g, "SE_Data", 376).AddRowWithData("11", "500", "900")                      ' holds SSF 500 on asset 900
        SL(g, "SE_Data", 148).AddRowWithData("31", "", "", "", "", "", "", "", "", "900")   ' asset 900 in zone 31
        SL(g, "SE_Data", 377).AddRowWithData("500", "Cell", "", "", "", "", "", "", "", "", "", "3")
        g.EventRelatedObj.republicaObj.ShadyRevolutionReward(1)
        Assert.Equal("0", SL(g, "SE_Data", 160).GetData2(0, "31", 1, "shadyPoints", 2))
        Assert.Equal("3", SL(g, "SE_Data", 340).GetData2(0, "11", 1, "revolutionHero", 2))
    End Sub

    ' The monthly cost of a vote option follows the factions' support weighted by their vote
    ' share. Under a parliament, option 1 (democracy 5, rival autocracy 4) scores 33 and costs
    ' 150; option 0 (meritocracy 6, rival democracy 5, ally autocracy 4) scores 67 and costs 10.
    <Fact>
    Public Sub ASystemChangeOptionCostsByTheFactionsWeightedSupport()
        Dim g As GameClass = Scenario()
        SL(g, "SE_Data", 388).AddRowWithData("1", "11")
        SL(g, "SE_Data", 200).AddRowWithData("7", "", "", "1", "", "", "", "", "", "", "", "100")   ' faction 7 has all votes
        SL(g, "SE_Data", 202).AddRowWithData("7", "democracy", "5")
        SL(g, "SE_Data", 202).AddRowWithData("7", "meritocracy", "6")
        SL(g, "SE_Data", 202).AddRowWithData("7", "autocracy", "4")
        Assert.Equal(150, g.EventRelatedObj.republicaObj.checkHardcodedIF(1, 1, 1, 0))
    End Sub

    ' The unit upgrade pass of a regime's turn (system 1, MinGov 10) meets a unit with no
    ' historical unit and passes it by.
    <Fact>
    Public Sub TheUnitUpgradePassPassesAUnitWithoutAHistoricalUnit()
        Dim g As GameClass = Scenario()
        Dim u As Integer
        RegVar(g, "currentSystem", 1)
        SL(g, "SE_Data", 156).AddRowWithData("42", "", "10")
        SL(g, "SE_Data", 402).AddRowWithData("5")
        u = g.Data.AddUnit(1, 1, 0)
        g.Data.UnitObj(u).Regime = 0
        g.EventRelatedObj.republicaObj.aiRules()
        Assert.Equal("1", GetRegVar(g, "currentSystemLastVidcom"))
    End Sub

    ' A leader who left regime 1 (column 26) this round (column 25) loses his SSFs when no
    ' dynasty head takes them on.
    <Fact>
    Public Sub TheWealthPassDeletesTheSsfsOfALeaderWhoLeftThisRound()
        Dim g As GameClass = Scenario()
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "3", "1")
        SL(g, "SE_Data", 377).AddRowWithData("500", "Cell", "", "", "1")
        SL(g, "SE_Data", 376).AddRowWithData("11", "500", "900")
        g.EventRelatedObj.republicaObj.DoWealthStats()
        Assert.Equal(-1, SL(g, "SE_Data", 376).FindRow(0, "11"))
    End Sub

    ' Under a feudal level, the head (13) of the dynasty that holds zone 31 (its "dynasty" in
    ' SE_Data 160, head in column 6 of SE_Data 200) buys out the category-2 SSF a leader holds on
    ' an asset of that zone.
    <Fact>
    Public Sub UnderFeudalPressureTheZonesDynastyHeadLiquidatesALeadersSsf()
        Dim g As GameClass = Scenario()
        Dim c As Integer
        ' the census reads leaders' columns up to 86; the salary list
        For c = 1 To 30
            SL(g, "SE_Data", 196).AddCol(SL(g, "SE_Data", 196).Width, "c")
        Next
        EventTests.NewList(g, 60, g.Data.FindLibrary("SE_Data"), 364)
        RegVar(g, "feudalLevel", 1)
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1")
        SL(g, "SE_Data", 196).AddRowWithData("13", "", "", "", "", "2")
        SL(g, "SE_Data", 196).SetData(0, "13", 23, "100", False)   ' buy allocation
        SL(g, "SE_Data", 196).SetData(0, "13", 40, "100", False)   ' credits
        SL(g, "SE_Data", 376).AddRowWithData("11", "500", "900")
        SL(g, "SE_Data", 377).AddRowWithData("500", "Cell", "", "", "2", "", "", "", "", "31", "", "2", "0")
        SL(g, "SE_Data", 148).AddRowWithData("31", "", "", "", "", "", "", "", "", "900")
        SL(g, "SE_Data", 160).AddRowWithData("31", "dynasty", "7")
        SL(g, "SE_Data", 200).AddRowWithData("7", "", "", "", "", "", "13")
        g.EventRelatedObj.republicaObj.DoWealthStats()
        ' half the price (500 * 31 / 100 = 155) is 78, of which each side gets or pays half
        Assert.Equal(-1, SL(g, "SE_Data", 376).FindRow(0, "11"))
        Assert.Equal("61", SL(g, "SE_Data", 196).GetData(0, "13", 40))
    End Sub

    ' Zone 31's workers all work at a productive building, so the zone's governor (job 10) gets
    ' nothing and the 1000 points go to the directors (job 5) of regime 1's budgets (SE_Data 184:
    ' id, type, regime, percent) by percent: 60 of 80 takes 750, then 20 of 80 of the rest 63.
    <Fact>
    Public Sub ZoneWorkersProfitTheDirectorsOfTheRegimesBudgets()
        Dim g As GameClass = Scenario()
        Dim res As SimpleList
        SL(g, "SE_Data", 148).AddRowWithData("31", "40")
        SL(g, "SE_Data", 144).AddRowWithData("40", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "5")
        SL(g, "SE_Data", 147).AddRowWithData("40", "1", "bp")
        SL(g, "SE_Data", 145).AddRowWithData("40", "3", "workerPoints", "100")
        SL(g, "SE_Data", 184).AddRowWithData("5", "1", "1", "60")
        SL(g, "SE_Data", 184).AddRowWithData("6", "1", "2", "40")
        SL(g, "SE_Data", 184).AddRowWithData("7", "1", "1", "20")
        For Each c As String() In New String()() {New String() {"10", "10", "31"}, New String() {"11", "5", "5"}, New String() {"12", "5", "6"}, New String() {"13", "5", "7"}}
            SL(g, "SE_Data", 196).AddRowWithData(c(0), "", "", "", "", "1", c(1), c(2))
        Next
        res = g.EventRelatedObj.republicaObj.GetOligarchsThatProfitFromZoneWorkers(31, 1)
        Assert.Equal(2, res.Counter)
        Assert.Equal(New Integer() {10, 11, 13}, New Integer() {res.Id(0), res.Id(1), res.Id(2)})
        Assert.Equal(New Integer() {0, 750, 63}, New Integer() {res.Weight(0), res.Weight(1), res.Weight(2)})
    End Sub

    ' Under autocracy a computer-run nation's leaders have their stored uprising support forced
    ' to 100 by chance (80% at difficulty 30, row 42 of the setup list); their own is far lower.
    <Fact>
    Public Sub AtDifficulty30AComputerRunNationsLeadersMostlyBackAnUprising()
        Dim g As GameClass = Scenario()
        Dim id As Integer
        Dim backers As Integer = 0
        g.Data.RegimeObj(0).AI = True
        DrawMod.RandyNumber = New Random(1)
        SL(g, "SE_Data", 143).AddRowWithData("1", "", "", "", "", "", "", "", "", "", "", "2")   ' remains regime 2
        SL(g, "SE_Data", 388).AddRowWithData("1", "29")
        SL(g, "SE_Data", 156).AddRowWithData("42", "", "30")
        For id = 11 To 20
            SL(g, "SE_Data", 196).AddRowWithData(id.ToString, "", "", "", "", "1", "1")
        Next
        g.EventRelatedObj.republicaObj.PopularUprisingEvent(1)
        For id = 11 To 20
            If SL(g, "SE_Data", 340).GetData2(0, id.ToString, 1, "uprisingPCS", 2) = "100" Then backers += 1
        Next
        Assert.InRange(backers, 5, 10)
    End Sub

    ' In a democracy a computer-run nation's military leaders who hold a democratic profile are
    ' not ready for a coup, but each is made fully ready by chance (80% at difficulty 30, row 42
    ' of the setup list), so the readiness (MCP) of the ready ones is 100.
    <Fact>
    Public Sub AtDifficulty30AComputerRunNationsGeneralsAreMadeReadyForACoup()
        Dim g As GameClass = Scenario()
        Dim id, u As Integer
        g.Data.RegimeObj(0).AI = True
        DrawMod.RandyNumber = New Random(1)
        g.Data.AddSFType()
        g.Data.SFTypeObj(0).PowerPts = 1
        SL(g, "SE_Data", 388).AddRowWithData("1", "11")
        SL(g, "SE_Data", 156).AddRowWithData("42", "", "30")
        For id = 11 To 13
            u = SEScenario.AddTroops(g, 0, id, 1, 0, 10)
            SL(g, "SE_Data", 196).AddRowWithData(id.ToString, "", "", "", "", "1", "3", g.Data.HistoricalUnitObj(g.Data.UnitObj(u).Historical).ID.ToString)
            SL(g, "SE_Data", 197).AddRowWithData(id.ToString, "democracy", "4")
        Next
        g.EventRelatedObj.republicaObj.MilitaryCoupEvent(1)
        Assert.Equal("100", GetRegVar(g, "coupMCP"))
    End Sub

    ' In a palace revolution the units under the HQ of the top-ranked leader (here the only one)
    ' stay loyal and go to the rebel regime, but a computer-run nation's units are won for the
    ' revolution by chance (80% at difficulty 30, row 42 of the setup list) and stay.
    <Fact>
    Public Sub AtDifficulty30MostOfAComputerRunNationsUnitsJoinAPalaceRevolution()
        Dim g As GameClass = Scenario()
        Dim zones, x, hq, u As Integer
        Dim stay As Integer = 0
        g.Data.RegimeObj(0).AI = True
        DrawMod.RandyNumber = New Random(1)
        g.Data.AddSFType()
        g.Data.SFTypeObj(0).PowerPts = 1
        zones = EventTests.NewHexVar(g, g.Data.FindLibrary("SE_Data"), "Zones")
        For x = 0 To 10
            g.Data.MapObj(0).HexObj(x, 1).SetHexLibVarValue(zones, 31)
        Next
        g.Data.AddLoc(0, 1, 0)
        ' rebel regime 2 and capital location; the capital zone 31 of regime 1
        SL(g, "SE_Data", 143).AddRowWithData("1", "", "", "", "", "", "", "", "", "", "", "2", g.Data.LocObj(0).ID.ToString)
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", g.Data.LocObj(0).ID.ToString, "Capital", "1")
        SL(g, "SE_Data", 156).AddRowWithData("42", "", "30")
        RegVar(g, "virtus", 666)
        RegVar(g, "palaceBDL", 10000)
        hq = SEScenario.AddTroops(g, 0, 1, 1, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1", "4", g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).ID.ToString)
        For x = 2 To 10
            u = SEScenario.AddTroops(g, 0, x, 1, 0, 10)
            g.Data.UnitObj(u).HQ = hq
        Next
        Assert.True(g.EventRelatedObj.republicaObj.PalaceRevolutionEvent(1))
        For u = 0 To g.Data.UnitCounter
            If g.Data.UnitObj(u).Regime = 0 Then stay += 1
        Next
        Assert.InRange(stay, 5, 10)
    End Sub

    ' A palace revolution adds each zone's own workers to the revolutionary side: zone 32's 1000
    ' workers hold it against its loyal HQ, though the last unit counted stands in capital zone 31.
    <Fact>
    Public Sub APalaceRevolutionZoneIsDefendedByItsOwnWorkers()
        Dim g As GameClass = Scenario()
        Dim zones, hq, u As Integer
        g.Data.RegimeObj(0).AI = True
        g.Data.RegimeObj(1).AI = True
        g.Data.AddSFType()
        g.Data.SFTypeObj(0).PowerPts = 1
        zones = EventTests.NewHexVar(g, g.Data.FindLibrary("SE_Data"), "Zones")
        g.Data.MapObj(0).HexObj(1, 1).SetHexLibVarValue(zones, 32)
        g.Data.MapObj(0).HexObj(2, 1).SetHexLibVarValue(zones, 31)
        g.Data.AddLoc(3, 1, 0)
        SL(g, "SE_Data", 143).AddRowWithData("1", "", "", "", "", "", "", "", "", "", "", "2", "1")
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "1", "Capital", "1")
        SL(g, "SE_Data", 123).AddRowWithData("32", "", "", "", "", "", "", "Province", "1")
        SL(g, "SE_Data", 160).AddRowWithData("32", "worker", "1000")
        RegVar(g, "virtus", 666)
        RegVar(g, "palaceBDL", 10000)
        hq = SEScenario.AddTroops(g, 0, 1, 1, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1", "4", g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).ID.ToString)
        u = SEScenario.AddTroops(g, 0, 2, 1, 0, 10)
        g.Data.UnitObj(u).HQ = hq
        Assert.True(g.EventRelatedObj.republicaObj.PalaceRevolutionEvent(1))
        Assert.Equal("1", SL(g, "SE_Data", 123).GetData(0, "32", 8))
    End Sub

    ' In a palace revolution a half-loyal unit (its HQ leader ranked in the middle third) gives a
    ' quarter of its strength to the loyalists: 20 gives 10 against 5 + 8 in zone 32, which is lost.
    <Fact>
    Public Sub AHalfLoyalUnitAddsAQuarterOfItsStrengthToTheLoyalistsOfAPalaceRevolution()
        Dim g As GameClass = Scenario()
        Dim zones, hq, hq2, u As Integer
        g.Data.RegimeObj(0).AI = True
        g.Data.RegimeObj(1).AI = True
        g.Data.AddSFType()
        g.Data.SFTypeObj(0).PowerPts = 1
        zones = EventTests.NewHexVar(g, g.Data.FindLibrary("SE_Data"), "Zones")
        g.Data.MapObj(0).HexObj(1, 1).SetHexLibVarValue(zones, 32)
        g.Data.MapObj(0).HexObj(2, 1).SetHexLibVarValue(zones, 31)
        g.Data.AddLoc(3, 1, 0)
        SL(g, "SE_Data", 143).AddRowWithData("1", "", "", "", "", "", "", "", "", "", "", "2", "1")
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "1", "Capital", "1")
        SL(g, "SE_Data", 123).AddRowWithData("32", "", "", "", "", "", "", "Province", "1")
        RegVar(g, "virtus", 666)
        RegVar(g, "palaceBDL", 10000)
        hq = SEScenario.AddTroops(g, 0, 1, 1, 0, 20)
        hq2 = SEScenario.AddTroops(g, 0, 1, 1, 0, 8)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(hq2).IsHQ = True
        ' leader 12 outranks leader 11 (autocracy 4), so their HQs' units back the revolution by
        ' 0 and 50
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1", "4", g.Data.HistoricalUnitObj(g.Data.UnitObj(hq).Historical).ID.ToString)
        SL(g, "SE_Data", 196).AddRowWithData("12", "", "", "", "", "1", "4", g.Data.HistoricalUnitObj(g.Data.UnitObj(hq2).Historical).ID.ToString)
        SL(g, "SE_Data", 197).AddRowWithData("12", "autocracy", "4")
        u = SEScenario.AddTroops(g, 0, 2, 1, 0, 1)
        g.Data.UnitObj(u).HQ = hq
        Assert.True(g.EventRelatedObj.republicaObj.PalaceRevolutionEvent(1))
        Assert.Equal("2", SL(g, "SE_Data", 123).GetData(0, "32", 8))
    End Sub

    ' In a palace revolution a unit whose HQ has no job leader stays loyal, so zone 32, held by
    ' such an HQ alone, is lost.
    <Fact>
    Public Sub AUnitWhoseHQHasNoLeaderStaysLoyalInAPalaceRevolution()
        Dim g As GameClass = Scenario()
        Dim zones, hq, u As Integer
        g.Data.RegimeObj(0).AI = True
        g.Data.RegimeObj(1).AI = True
        g.Data.AddSFType()
        g.Data.SFTypeObj(0).PowerPts = 1
        zones = EventTests.NewHexVar(g, g.Data.FindLibrary("SE_Data"), "Zones")
        g.Data.MapObj(0).HexObj(1, 1).SetHexLibVarValue(zones, 32)
        g.Data.MapObj(0).HexObj(2, 1).SetHexLibVarValue(zones, 31)
        g.Data.AddLoc(3, 1, 0)
        SL(g, "SE_Data", 143).AddRowWithData("1", "", "", "", "", "", "", "", "", "", "", "2", "1")
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "1", "Capital", "1")
        SL(g, "SE_Data", 123).AddRowWithData("32", "", "", "", "", "", "", "Province", "1")
        RegVar(g, "virtus", 666)
        RegVar(g, "palaceBDL", 10000)
        hq = SEScenario.AddTroops(g, 0, 1, 1, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        u = SEScenario.AddTroops(g, 0, 2, 1, 0, 10)
        g.Data.UnitObj(u).HQ = hq
        Assert.True(g.EventRelatedObj.republicaObj.PalaceRevolutionEvent(1))
        Assert.Equal("2", SL(g, "SE_Data", 123).GetData(0, "32", 8))
    End Sub

    ' In mouse-over mode the card check leaves the card's requirement text.
    <Fact>
    Public Sub TheCardCheckInMouseOverModeGivesTheRequirementText()
        Dim g As GameClass = Scenario()
        SL(g, "SE_Data", 277).AddRowWithData("2105")
        Assert.Equal(1, g.EventRelatedObj.republicaObj.CheckRepublicaCard_TargetLogicIF(0, 2105, 1, True))
        Assert.Contains("Major must have a line of communications open with you.", g.EventRelatedObj.localTempText)
    End Sub

    ' A technocracy score of 500 in the doctrine zone always brings the technocracy event, also
    ' while the inequality score is negative.
    <Fact>
    Public Sub TheTechnocracyEventComesWithANegativeInequalityScore()
        Dim g As GameClass = Scenario()
        g.Data.Round = 5
        SL(g, "SE_Data", 143).AddRowWithData("1", "", "", "", "", "", "", "", "", "", "", "", "77")
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "77", "", "1")   ' zone 31 of regime 1
        SL(g, "SE_Data", 388).AddRowWithData("1", "28")
        RegVar(g, "technocracyScore", 500)
        RegVar(g, "inequalityScore", -10)
        g.EventRelatedObj.republicaObj.MakePoliticsDSD_Momentum_Imperfection(1)
        Assert.Equal(0, SL(g, "SE_Data", 191).Length)
    End Sub

    ' A morality score of 1000 gives a 20% chance of protests about the nation's morality in
    ' its zone; with this seed the roll passes.
    <Fact>
    Public Sub AHighMoralityScoreCanBringMoralityProtests()
        Dim g As GameClass = Scenario()
        g.Data.Round = 5
        DrawMod.RandyNumber = New Random(14)
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "", "", "1")   ' zone 31 of regime 1
        SL(g, "SE_Data", 160).AddRowWithData("31", "pop", "100")
        RegVar(g, "moralityScore", 1000)
        g.EventRelatedObj.republicaObj.MakePoliticsDSD_Momentum_Imperfection(1)
        Assert.Equal("Peace movement protests in <ZONENAME>", SL(g, "SE_Data", 191).GetData(1, "1", 2))
    End Sub

    ' A wellbeing score of 1000 gives a 20% chance of unrest over living standards in its zone;
    ' with this seed the roll passes.
    <Fact>
    Public Sub AHighWellbeingScoreCanBringLivingStandardsUnrest()
        Dim g As GameClass = Scenario()
        g.Data.Round = 5
        DrawMod.RandyNumber = New Random(14)
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "", "", "1")   ' zone 31 of regime 1
        SL(g, "SE_Data", 160).AddRowWithData("31", "pop", "100")
        RegVar(g, "wellbeingScore", 1000)
        g.EventRelatedObj.republicaObj.MakePoliticsDSD_Momentum_Imperfection(1)
        Assert.Equal("Living standards in <ZONENAME>", SL(g, "SE_Data", 191).GetData(1, "1", 2))
    End Sub

    ' An ascendency score of 1000 gives a 20% chance that the troops lose faith; with this seed
    ' the roll passes.
    <Fact>
    Public Sub AHighAscendencyScoreCanMakeTheTroopsLoseFaith()
        Dim g As GameClass = Scenario()
        g.Data.Round = 5
        DrawMod.RandyNumber = New Random(14)
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "", "", "1")   ' zone 31 of regime 1
        SL(g, "SE_Data", 160).AddRowWithData("31", "pop", "100")
        RegVar(g, "ascendencyScore", 1000)
        g.EventRelatedObj.republicaObj.MakePoliticsDSD_Momentum_Imperfection(1)
        Assert.Equal("Troops are losing faith", SL(g, "SE_Data", 191).GetData(1, "1", 2))
    End Sub

    ' A character of a rebellious faction (100960) scores the highest band under autocracy, so the
    ' trait he gains is fanaticism (column 49); his low fanaticism of 10 rises although his tech
    ' (column 48) is 95. With this seed the 60% gain roll passes.
    <Fact>
    Public Sub ARebelWithHighTechButLowFanaticismGainsFanaticism()
        Dim g As GameClass = Scenario()
        Dim c As Integer
        ' the rules read leaders' columns up to 82
        For c = 1 To 30
            SL(g, "SE_Data", 196).AddCol(SL(g, "SE_Data", 196).Width, "c")
        Next
        DrawMod.RandyNumber = New Random(1)
        RegVar(g, "tyrannyScore", 100)
        SL(g, "SE_Data", 376).AddRowWithData("11", "100960")
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1", "5")
        SL(g, "SE_Data", 196).Data(0, 48) = "95"
        SL(g, "SE_Data", 196).Data(0, 49) = "10"
        g.EventRelatedObj.republicaObj.Autocracy_BasicRules(1)
        Assert.InRange(CInt(SL(g, "SE_Data", 196).Data(0, 49)), 15, 24)
    End Sub

    ' In a democracy a general (job 3) of virtus 101 always passes the roll against a coup
    ' pressure (OPL) of 10000, which falls to 8000 this round; holding no democratic profile, his
    ' autocracy profile of 4 rises to 5.
    <Fact>
    Public Sub UnderHighCoupPressureAGeneralsAutocracyProfileRises()
        Dim g As GameClass = Scenario()
        DrawMod.RandyNumber = New Random(1)
        SL(g, "SE_Data", 388).AddRowWithData("1", "11")
        RegVar(g, "coupOPL", 10000)
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1", "3")
        SL(g, "SE_Data", 196).Data(0, 46) = "101"
        SL(g, "SE_Data", 197).AddRowWithData("11", "autocracy", "4")
        g.EventRelatedObj.republicaObj.MilitaryCoupEvent(1)
        Assert.Equal("5", SL(g, "SE_Data", 197).GetData2(0, "11", 1, "autocracy", 2))
    End Sub

    ' Under system 7 the card pack rates the regime by the unrest of its zones, weighted by head
    ' count: unrest 25 and 5 over 100 heads each average 15, which rates 100 - 5 * (15 - 5) = 50.
    <Fact>
    Public Sub UnderSystem7TheCardPackRatesTheAverageUnrestOfTheZones()
        Dim g As GameClass = Scenario()
        RegVar(g, "currentSystem", 7)
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "", "", "1")
        SL(g, "SE_Data", 123).AddRowWithData("32", "", "", "", "", "", "", "", "1")
        SL(g, "SE_Data", 160).AddRowWithData("31", "unrest", "25")
        SL(g, "SE_Data", 160).AddRowWithData("31", "pop", "100")
        SL(g, "SE_Data", 160).AddRowWithData("32", "unrest", "5")
        SL(g, "SE_Data", 160).AddRowWithData("32", "pop", "100")
        Dim res As SimpleStringList = g.EventRelatedObj.republicaObj.CheckRepublicaCard_CardPack(True)
        Assert.Equal("Unrest", res.Id(0))
        Assert.Equal("50", res.Id(1))
    End Sub

    ' The computer (complex level 10) reviews leader 11 of regime 1 and lowers his defense by 50
    ' for his own agency row (100902 in SE_Data 376): with this seed it is 77 without the row.
    <Fact>
    Public Sub TheComputersReviewLowersTheDefenseOfALeaderWithAnAgencyRow()
        Dim g As GameClass = Scenario()
        DrawMod.RandyNumber = New Random(1)
        EventTests.NewList(g, 60, g.Data.FindLibrary("SE_Data"), 204)   ' portraits for the cinematic
        RegVar(g, "compuLevel", 10)
        SL(g, "SE_Data", 196).AddRowWithData("10", "", "", "", "", "1", "", "", "21")   ' the servant
        SL(g, "SE_Data", 196).AddRowWithData("11", "", "", "", "", "1", "2")
        SL(g, "SE_Data", 376).AddRowWithData("11", "100902")
        g.EventRelatedObj.republicaObj.CompuAccidents(1)
        Assert.Equal("27", SL(g, "SE_Data", 340).GetData2(0, "11", 1, "compuProfileCheck", 2))
    End Sub

    ' Leaders 11 and 13 (level 100) resist the computer's persuasion, so it stages accidents,
    ' harder by the capital's city level (SE_Data 143 column 12 gives its location, SE_Data 123
    ' its zone, SE_Data 160 the level) or the biohazard (row 2 of SE_Data 156). With this seed 11
    ' meets sabotage, 500 + 5 + 10 * 10 * 2, and 13 critters, 500 + 32 + 10 * 10 * 10 * 2.
    <Fact>
    Public Sub AStagedAccidentIsHarderInALargerCapitalAndUnderAHigherBiohazard()
        Dim g As GameClass = Scenario()
        DrawMod.RandyNumber = New Random(1)
        EventTests.NewList(g, 60, g.Data.FindLibrary("SE_Data"), 204)   ' portraits for the cinematic
        RegVar(g, "compuLevel", 10)
        SL(g, "SE_Data", 196).AddRowWithData("10", "", "", "", "", "1", "", "", "21")   ' the servant
        SL(g, "SE_Data", 196).AddRowWithData("11", "100", "", "", "", "1", "2")
        SL(g, "SE_Data", 196).AddRowWithData("12", "", "", "", "", "1", "8")   ' the secretary
        SL(g, "SE_Data", 196).AddRowWithData("13", "100", "", "", "", "1", "2")
        SL(g, "SE_Data", 156).AddRowWithData("2", "", "10")
        SL(g, "SE_Data", 143).AddRowWithData("1", "", "", "", "", "", "", "", "", "", "", "", "77")
        SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "77")
        SL(g, "SE_Data", 160).AddRowWithData("31", "city", "10")
        g.EventRelatedObj.republicaObj.CompuAccidents(1)
        Assert.EndsWith("(Technician Skill Roll = 75 vs Difficulty =705)", SL(g, "SE_Data", 211).GetData(1, "11", 3))
        Assert.EndsWith("(Ecology Skill Roll = 29 vs Difficulty =2532)", SL(g, "SE_Data", 211).GetData(1, "13", 3))
    End Sub

    ' A crusade weighs the neighbouring enemies (ids above 2, here both at war and equally
    ' strong) by bordering zones and by our relation to them (SE_Data 275): Ardan borders twice
    ' but is liked (relation 90), Belor once and hated (0), so the vows are renewed on Belor.
    <Fact>
    Public Sub ACrusadeTargetsTheEnemyWeRelateToWorst()
        Dim g As GameClass = Scenario()
        Dim r As Integer
        For r = 1 To 3
            g.Data.AddRegime()
        Next
        g.Data.RegimeObj(3).Name = "Ardan"
        g.Data.RegimeObj(4).Name = "Belor"
        g.Data.AddSFType()
        g.Data.SFTypeObj(0).PowerPts = 1
        SEScenario.AddTroops(g, 3, 1, 1, 0, 10)
        SEScenario.AddTroops(g, 4, 2, 1, 0, 10)
        EventTests.NewList(g, 60, g.Data.FindLibrary("SE_Data"), 157)
        RegVar(g, "crusade", 3)
        SL(g, "SE_Data", 388).AddRowWithData("1", "29")
        For Each z As String() In New String()() {New String() {"31", "1"}, New String() {"32", "4"}, New String() {"33", "4"}, New String() {"34", "5"}}
            SL(g, "SE_Data", 123).AddRowWithData(z(0), "", "", "", "", "", "", "", z(1))
        Next
        SL(g, "SE_Data", 157).AddRowWithData("31", "32")
        SL(g, "SE_Data", 157).AddRowWithData("31", "33")
        SL(g, "SE_Data", 157).AddRowWithData("31", "34")
        SL(g, "SE_Data", 143).AddRowWithData("4", "1")
        SL(g, "SE_Data", 143).AddRowWithData("5", "1")
        SL(g, "SE_Data", 275).AddRowWithData("1", "4", "relation", "90")
        SL(g, "SE_Data", 275).AddRowWithData("1", "5", "relation", "0")
        g.EventRelatedObj.republicaObj.UpheavalEvent_Crusade(1)
        Assert.Contains("renewed our vows of obliteration on Belor.", SL(g, "SE_Data", 211).Data(0, 3))
    End Sub

End Class
