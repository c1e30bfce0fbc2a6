''' <summary>
''' The event-script engine (EventRelatedClass): phases, command lines, execs, functions, files
''' and the random-planet execs, on events built through DataClass.AddEvent.
''' </summary>
Public Class EventTests

    ' TestGame.MakeGame with AppPath ending in a separator, as the program's base directory does
    ' (xunit's has none), so the files the events write land in its folders.
    Friend Shared Function Game() As GameClass
        Dim g As GameClass = TestGame.MakeGame()
        If Not g.AppPath.EndsWith("/") Then g.AppPath &= "/"
        Return g
    End Function

    ' A new event named name with CheckMode mode and Priority prio; returns its slot.
    Friend Shared Function NewEvent(g As GameClass, name As String, Optional mode As Integer = 0, Optional prio As Integer = 0) As Integer
        g.Data.AddEvent()
        g.Data.EventObj(g.Data.EventCounter).Name = name
        g.Data.EventObj(g.Data.EventCounter).CheckMode = mode
        g.Data.EventObj(g.Data.EventCounter).Priority = prio
        Return g.Data.EventCounter
    End Function

    ' Appends a command line of the given type to event ev.
    Friend Shared Function Line(g As GameClass, ev As Integer, type As Integer) As CommandClass
        Dim e As EventClass = g.Data.EventObj(ev)
        e.CommandCounter += 1
        ReDim Preserve e.CommandList(e.CommandCounter)
        e.CommandList(e.CommandCounter) = New CommandClass(0)
        e.CommandList(e.CommandCounter).type = type
        Return e.CommandList(e.CommandCounter)
    End Function

    ' Item itemnr of a line as a plain value: kind 6 input number, 8 text, 1 TempVar(v).
    Friend Shared Sub Item(c As CommandClass, itemnr As Integer, kind As Integer, v As String)
        c.Data(itemnr, 0) = "1"
        c.Data(itemnr, 1) = kind.ToString
        c.Data(itemnr, 2) = v
    End Sub

    ' Check: if a op b (numbers) then ... EndCheck.
    Friend Shared Sub Check(g As GameClass, ev As Integer, a As String, op As Integer, b As String, Optional akind As Integer = 6)
        Dim c As CommandClass = Line(g, ev, 1)
        Item(c, 0, akind, a)
        c.Data(1, 1) = op.ToString
        Item(c, 2, 6, b)
    End Sub

    ' SetVar: target kind (1 TempVar, 2 regime slot, 3 game slot, 7 temp string) slot, op, value.
    Friend Shared Sub SetVar(g As GameClass, ev As Integer, target As Integer, slot As Integer, op As Integer, v As String, Optional vkind As Integer = 6, Optional regSlot As Integer = 0)
        Dim c As CommandClass = Line(g, ev, 4)
        c.Data(0, 1) = target.ToString
        c.Data(0, 2) = slot.ToString
        c.Data(0, 3) = regSlot.ToString
        c.Data(1, 1) = op.ToString
        Item(c, 2, vkind, v)
    End Sub

    ' Exec code with arguments (text values read as kind 8, numbers as kind 6).
    Friend Shared Sub Exec(g As GameClass, ev As Integer, code As Integer, ParamArray args() As Object)
        Dim c As CommandClass = Line(g, ev, 3)
        Dim i As Integer
        c.Data(0, 1) = code.ToString
        For i = 0 To args.GetUpperBound(0)
            If TypeOf args(i) Is String Then c.Data(0, 4 + i * 3) = "8" Else c.Data(0, 4 + i * 3) = "6"
            c.Data(0, 5 + i * 3) = args(i).ToString
        Next
    End Sub

    ' Item itemnr of a line as a call of check function id with plain arguments.
    Friend Shared Sub CheckFn(c As CommandClass, itemnr As Integer, id As Integer, ParamArray args() As Object)
        Dim i As Integer
        c.Data(itemnr, 0) = "2"
        c.Data(itemnr, 1) = id.ToString
        For i = 0 To args.GetUpperBound(0)
            If TypeOf args(i) Is String Then c.Data(itemnr, 4 + i * 3) = "8" Else c.Data(itemnr, 4 + i * 3) = "6"
            c.Data(itemnr, 5 + i * 3) = args(i).ToString
        Next
    End Sub

    ' A new string list in library slot libSlot (-1 none) with library id libId and the given
    ' column count; returns its ID.
    Friend Shared Function NewList(g As GameClass, cols As Integer, Optional libSlot As Integer = -1, Optional libId As Integer = -1) As Integer
        Dim i As Integer
        g.Data.AddStringList()
        With g.Data.StringListObj(g.Data.StringListCounter)
            For i = 0 To cols - 1
                .AddCol(.Width, "c" & i)
            Next
            .LibId.libSlot = libSlot
            .LibId.id = libId
            Return .ID
        End With
    End Function

    Friend Shared Function List(g As GameClass, id As Integer) As StringListClass
        Return g.Data.StringListObj(g.HandyFunctionsObj.GetStringListByID(id))
    End Function

    Friend Shared Function NewLibrary(g As GameClass, name As String) As Integer
        g.Data.AddLibrary()
        g.Data.LibraryObj(g.Data.LibraryCounter).name = name
        Return g.Data.LibraryCounter
    End Function

    ' A hex library variable named name in library slot libSlot; returns its slot.
    Friend Shared Function NewHexVar(g As GameClass, libSlot As Integer, name As String) As Integer
        g.Data.AddLibVar(libSlot)
        g.Data.LibVarObj(g.Data.LibVarCounter).name = name
        g.Data.LibVarObj(g.Data.LibVarCounter).type = NewEnums.LibVarType.Hex
        Return g.Data.LibVarCounter
    End Function

    <Fact>
    Public Sub PhaseRunsItsUnblockedEventsHighestPriorityFirst()
        Dim g As GameClass = Game()
        Dim ev As Integer
        Dim p As Integer
        g.Data.GameSlot(0) = 0
        For Each p In New Integer() {2, 9, 3, 1, 5}
            ev = NewEvent(g, "e" & p, 1, p)
            SetVar(g, ev, 3, 0, 5, "10")
            SetVar(g, ev, 3, 0, 2, p.ToString)
        Next
        g.Data.EventObj(1).Blocked = True
        g.Data.EventObj(4).CheckMode = 2
        ' with rule 948 the phase writes its event log
        g.Data.RuleVar(948) = 1
        IO.Directory.CreateDirectory(g.AppPath & "logs")
        IO.File.Delete(g.AppPath & "logs/EventLog_round0_turn-1_phase1.txt")
        g.EventRelatedObj.DoCheckEvents(1)
        Assert.Equal(321, g.Data.GameSlot(0))
        Assert.Contains("EventNr: 2, name: e3", IO.File.ReadAllText(g.AppPath & "logs/EventLog_round0_turn-1_phase1.txt"))
        g.Data.RuleVar(948) = 0
        ' A category filter keeps only the events of that group.
        g.Data.GameSlot(0) = 0
        g.Data.EventObj(2).Category = 7
        g.Data.RuleVar(815) = 7
        g.EventRelatedObj.DoCheckEvents(1)
        Assert.Equal(3, g.Data.GameSlot(0))
    End Sub

    <Fact>
    Public Sub ChecksCompareWithAllSixOperators()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "ops")
        Dim op As Integer
        ' For 3 op 5 and 5 op 5, bit op-1 of game slot 1 / 2 is set when the check passes.
        For op = 1 To 6
            Check(g, ev, "3", op, "5")
            SetVar(g, ev, 3, 1, 2, CStr(2 ^ (op - 1)))
            Line(g, ev, 2)
            Check(g, ev, "5", op, "5")
            SetVar(g, ev, 3, 2, 2, CStr(2 ^ (op - 1)))
            Line(g, ev, 2)
        Next
        ' a failed check skips to its own EndCheck, past nested ones
        Check(g, ev, "1", 3, "2")
        Check(g, ev, "1", 3, "1")
        Line(g, ev, 2)
        SetVar(g, ev, 3, 1, 2, "1000")
        Line(g, ev, 2)
        SetVar(g, ev, 3, 2, 2, "1000")
        g.Data.GameSlot(1) = 0
        g.Data.GameSlot(2) = 0
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        ' 3<5, 3<=5, 3<>5 ; 5=5, 5>=5, 5<=5
        Assert.Equal(2 + 16 + 32, g.Data.GameSlot(1))
        Assert.Equal(4 + 8 + 16 + 1000, g.Data.GameSlot(2))
    End Sub

    <Fact>
    Public Sub SetVarArithmeticOnTempVarsRegimeSlotsAndStrings()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "math")
        g.Data.AddRegime()
        g.Data.AddRegime()
        SetVar(g, ev, 1, 10, 1, "7")     ' t10 = 7
        SetVar(g, ev, 1, 10, 2, "5")     ' 12
        SetVar(g, ev, 1, 10, 3, "2")     ' 10
        SetVar(g, ev, 1, 10, 5, "3")     ' 30
        SetVar(g, ev, 1, 10, 4, "4")     ' 7
        SetVar(g, ev, 1, 11, 1, "-7")
        SetVar(g, ev, 1, 11, 4, "2")     ' floors: -4
        SetVar(g, ev, 1, 12, 1, "9")
        SetVar(g, ev, 1, 12, 4, "0")     ' a zero divisor counts as 1
        SetVar(g, ev, 2, 1, 1, "10", 1, 4) ' regime 1 slot 4 = t10
        SetVar(g, ev, 2, 1, 5, "6", 6, 4)
        SetVar(g, ev, 7, 3, 1, "Hello", 8)
        SetVar(g, ev, 7, 3, 2, " world", 8)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(7, g.Data.TempVar(10))
        Assert.Equal(-4, g.Data.TempVar(11))
        Assert.Equal(9, g.Data.TempVar(12))
        Assert.Equal(42, g.Data.RegimeObj(1).RegimeSlot(4))
        Assert.Equal("Hello world", g.Data.RealTempString(3))
    End Sub

    <Fact>
    Public Sub LoopersNestAndCountBothWays()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "loops")
        Dim c As CommandClass
        SetVar(g, ev, 1, 20, 1, "0")
        c = Line(g, ev, 5)               ' for t1 = 1 to 3
        c.Data(0, 0) = "1" : Item(c, 1, 6, "1") : Item(c, 2, 6, "3")
        c = Line(g, ev, 5)               ' for t2 = 4 to 2
        c.Data(0, 0) = "2" : Item(c, 1, 6, "4") : Item(c, 2, 6, "2")
        SetVar(g, ev, 1, 20, 2, "1")
        Line(g, ev, 6)
        Line(g, ev, 6)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(9, g.Data.TempVar(20))
    End Sub

    <Fact>
    Public Sub ExecLineChangesAHexThroughItsArguments()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "slot")
        Dim c As CommandClass
        SetVar(g, ev, 1, 30, 1, "4")
        Exec(g, ev, 20, 3, 2, 5, 0)
        ' the value comes from TempVar 30
        c = g.Data.EventObj(ev).CommandList(1)
        c.Data(0, 13) = "1" : c.Data(0, 14) = "30"
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(4, g.Data.MapObj(0).HexObj(3, 2).AreaCode(5))
    End Sub

    <Fact>
    Public Sub CallFunctionPassesAndReturnsTempVars900To999()
        Dim g As GameClass = Game()
        Dim main As Integer = NewEvent(g, "main")
        Dim f As Integer = NewEvent(g, "Doubler")
        SetVar(g, f, 1, 901, 1, "900", 1)
        SetVar(g, f, 1, 901, 5, "2")
        SetVar(g, f, 1, 5, 1, "77")       ' a local of the function
        SetVar(g, main, 1, 900, 1, "21")
        SetVar(g, main, 1, 5, 1, "3")
        Exec(g, main, 162, "doubler")
        g.EventRelatedObj.DoCheckSpecificEvent(main)
        Assert.Equal(42, g.Data.TempVar(901))
        Assert.Equal(3, g.Data.TempVar(5))
    End Sub

    ' Check 249 code 20 (the subformations of a unit) on a unit that is gone gives 0.
    <Fact>
    Public Sub HardcodedSubCountOfAGoneUnitIsZero()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "gone")
        Dim c As CommandClass = Line(g, ev, 4)
        c.Data(0, 1) = "1" : c.Data(0, 2) = "10" : c.Data(0, 3) = "0"
        c.Data(1, 1) = "1"
        CheckFn(c, 2, 249, 20, 4711, 0, 0)
        g.Data.TempVar(10) = 5
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(0, g.Data.TempVar(10))
    End Sub

    <Fact>
    Public Sub LibraryFunctionReadsAndWritesLibraryVariables()
        Dim g As GameClass = Game()
        Dim lb As Integer = NewLibrary(g, "Lib")
        Dim main As Integer = NewEvent(g, "main")
        Dim f As Integer = NewEvent(g, "Bump")
        Dim c As CommandClass
        g.Data.AddLibVar(lb)
        g.Data.LibVarObj(0).name = "count"
        g.Data.LibVarObj(0).value = 5
        g.Data.EventObj(f).LibId.libSlot = lb
        ' Bump: t901 = LibVarGlobal(Lib, count) + t900; count = t901; note = "done" (a new text variable)
        c = Line(g, f, 4)
        c.Data(0, 1) = "1" : c.Data(0, 2) = "901" : c.Data(1, 1) = "1"
        CheckFn(c, 2, 160, "Lib", "count")
        SetVar(g, f, 1, 901, 2, "900", 1)
        Exec(g, f, 237, "Lib", "count", "")
        c = g.Data.EventObj(f).CommandList(2)
        c.Data(0, 10) = "1" : c.Data(0, 11) = "901"
        Exec(g, f, 237, "Lib", "note", "done")
        SetVar(g, main, 1, 900, 1, "3")
        Exec(g, main, 233, "LIB", "bump")
        g.EventRelatedObj.DoCheckSpecificEvent(main)
        Assert.Equal(8, g.Data.LibVarObj(0).value)
        Assert.Equal(8, g.Data.TempVar(901))
        Assert.Equal("note", g.Data.LibVarObj(1).name)
        Assert.Equal("done", g.Data.LibVarObj(1).GetValue(g.Data, True))
        Assert.Equal(lb, g.Data.LibVarObj(1).libId.libSlot)
    End Sub

    <Fact>
    Public Sub WritePdfWritesTheDocumentUnderDocumentation()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "pdf")
        Dim file As String = g.AppPath & "documentation/evtest_report.pdf"
        IO.Directory.CreateDirectory(g.AppPath & "documentation")
        If IO.File.Exists(file) Then IO.File.Delete(file)
        Exec(g, ev, 257, "[element][type]text[/type][fontname]Arial[/fontname][fontsize]12[/fontsize][text]Turn 4 report[/text][/element][element][type]pagebreak[/type][/element][element][type]text[/type][text]Second page[/text][/element]", "evtest_report", "Evaluation")
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.True(IO.File.Exists(file))
        Assert.Equal("evtest_report.pdf", g.EditObj.pdfGenerated)
        Assert.StartsWith("%PDF", IO.File.ReadAllText(file).Substring(0, 8))
        Assert.Contains("/Count 2", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub StringListExportAndImportRoundTripInMetadataOnly()
        Dim g As GameClass = Game()
        Dim src As Integer = NewList(g, 3)
        Dim dst As Integer = NewList(g, 1)
        Dim ev As Integer = NewEvent(g, "io")
        Dim c As CommandClass
        IO.Directory.CreateDirectory(g.AppPath & "metadata")
        List(g, src).AddRowWithData("1", "alpha", "x y")
        List(g, src).AddRowWithData("2", "", "7")
        List(g, dst).AddRowWithData("old")
        Exec(g, ev, 260, src, "evtest.txt")
        Exec(g, ev, 260, src, "../evtest_out.txt")
        c = Line(g, ev, 4)                    ' t1 = ImportStringList(dst, "evtest.txt")
        c.Data(0, 1) = "1" : c.Data(0, 2) = "1" : c.Data(1, 1) = "1"
        CheckFn(c, 2, 210, dst, "evtest.txt")
        c = Line(g, ev, 4)                    ' t2 = ImportStringList(dst, "../evtest.txt")
        c.Data(0, 1) = "1" : c.Data(0, 2) = "2" : c.Data(1, 1) = "1"
        CheckFn(c, 2, 210, dst, "../evtest.txt")
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal("1" & vbTab & "alpha" & vbTab & "x y", IO.File.ReadAllLines(g.AppPath & "metadata/evtest.txt")(0))
        Assert.False(IO.File.Exists(g.AppPath & "evtest_out.txt"))
        Assert.Equal(1, g.Data.TempVar(1))
        Assert.Equal(-1, g.Data.TempVar(2))
        With List(g, dst)
            Assert.Equal(1, .Length)
            Assert.Equal(2, .Width)
            Assert.Equal("alpha", .Data(0, 1))
            Assert.Equal("", .Data(1, 1))
            Assert.Equal("7", .Data(1, 2))
        End With
    End Sub

    ' The random-planet steps as a script runs them, on a 26x26 map that an earlier step split
    ' into two tectonic plates (hex variable TectonicPlates, list 85) with land heights in
    ' AreaCode 1 and the tectonic sub-area, push direction and strength in AreaCode 2 to 4.
    <Fact>
    Public Sub RandomPlanetStepsBuildHeightsClimateAndVegetation()
        Dim g As GameClass = Game()
        Dim rnd As Integer = NewLibrary(g, "SE_Random")
        Dim dat As Integer = NewLibrary(g, "SE_Data")
        Dim setl, sev, rules, ev, x, y, i, plates, heightVar, tempVar, rainVar, top, low As Integer
        Dim kv() As String
        ' regimes, turn and AI helper as the loaded random scenario has them
        g.Data.AddRegime()
        g.Data.AddRegime()
        g.Data.Turn = 0
        g.DC2AIObj = New DC2AIClass(g)
        For i = 1 To 40
            g.Data.AddLandscapeType()
        Next
        For Each i In New Integer() {84, 85, 86, 102, 104, 110, 111, 119, 290}
            NewList(g, 12, rnd, i)
        Next
        For Each i In New Integer() {156, 242, 367, 369}
            NewList(g, 12, dat, i)
        Next
        plates = NewHexVar(g, rnd, "TectonicPlates")
        heightVar = NewHexVar(g, rnd, "HeightMap")
        tempVar = NewHexVar(g, rnd, "TemperatureMap")
        rainVar = NewHexVar(g, rnd, "RainMap")
        For Each n As String In New String() {"TemperatureMapWinter", "TemperatureMapSummer", "RainMapWinter", "RainMapSummer", "GeologicalRain", "Salinity"}
            NewHexVar(g, rnd, n)
        Next
        NewHexVar(g, dat, "Special")
        NewHexVar(g, dat, "snow")
        NewHexVar(g, dat, "originalLandscape")
        List(g, CheckListId(g, "SE_Random", 85)).AddRowWithData("1", "400", "2", "0")
        List(g, CheckListId(g, "SE_Random", 85)).AddRowWithData("2", "400", "5", "0")
        ' settings: 38 highest altitude, 37 sub-areas, 67 habitat, 122 wind ...
        setl = NewList(g, 3)
        For Each kv In New String()() {New String() {"38", "3000"}, New String() {"19", "100"}, New String() {"18", "1000"}, New String() {"78", "100"}, New String() {"37", "6"}, New String() {"41", "50"}, New String() {"79", "2"}, New String() {"122", "1"}, New String() {"15", "100"}, New String() {"54", "100"}, New String() {"67", "3"}}
            List(g, setl).AddRowWithData(kv(0), "", kv(1))
        Next
        ' severity by rain row: dry 4, wet 6; no landscape rules
        sev = NewList(g, 20)
        For x = 0 To 48
            List(g, sev).AddRow(x - 1)
            For y = 0 To 19
                List(g, sev).Data(x, y) = If(x < 5, "4", "6")
            Next
        Next
        rules = NewList(g, 5)
        For x = 0 To 25
            For y = 0 To 25
                With g.Data.MapObj(0).HexObj(x, y)
                    .SetHexLibVarValue(plates, If(x < 13, 1, 2))
                    .AreaCode(1) = 10 + x * 10
                    .AreaCode(2) = If(x < 13, 0, 1) + If(y < 13, 0, 2)
                    .AreaCode(3) = 1 + ((x + y) Mod 6)
                    .AreaCode(4) = 100
                End With
            Next
        Next
        ev = NewEvent(g, "mountains")
        Exec(g, ev, 294, setl)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        top = 0
        For x = 0 To 25
            For y = 0 To 25
                top = Math.Max(top, g.Data.MapObj(0).HexObj(x, y).AreaCode(1))
            Next
        Next
        ' 294 lifts the land (highest 260) towards the highest altitude
        Assert.True(top > 1000)
        ev = NewEvent(g, "planet")
        Exec(g, ev, 293, setl)
        Exec(g, ev, 292, setl, 30, -20, 3)
        ' winter, mean and summer temperatures to AreaCode 1 to 3, rain to 4 to 6
        i = 1
        For Each n As String In New String() {"TemperatureMapWinter", "TemperatureMap", "TemperatureMapSummer", "RainMapWinter", "RainMap", "RainMapSummer"}
            Exec(g, ev, 269, "SE_Random", n, i)
            i += 1
        Next
        Exec(g, ev, 295, setl, sev, rules, 0)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        low = 0
        Dim seen As New List(Of Integer)
        For x = 0 To 25
            For y = 0 To 25
                With g.Data.MapObj(0).HexObj(x, y)
                    Assert.True(.AreaCode(5) >= 0)
                    low += .AreaCode(5)
                    Assert.InRange(.GetHexLibVarValue(rainVar), 0, 1000)
                    Assert.InRange(.AreaCode(7), 4, 7)
                    If Not seen.Contains(.AreaCode(7)) Then seen.Add(.AreaCode(7))
                End With
            Next
        Next
        ' 293 builds the tectonic heights
        Assert.True(low > 0)
        ' 292: warm equator, cold poles; the west wind rains out over the land
        With g.Data.MapObj(0)
            Assert.True(.HexObj(5, 12).GetHexLibVarValue(tempVar) > .HexObj(5, 0).GetHexLibVarValue(tempVar) + 30)
            Assert.True(.HexObj(0, 12).GetHexLibVarValue(rainVar) > .HexObj(25, 12).GetHexLibVarValue(rainVar))
        End With
        ' 295: the dry and the wet severities of the table reach the map
        Assert.Contains(4, seen)
        Assert.Contains(6, seen)
    End Sub

    ' Exec 321 runs scenario script 594, the mass scrap of the unit popup. With MASSKEY 2 and no
    ' OHQ above the chosen unit, only that unit's troops go, not those of every unit without an HQ.
    <Fact>
    Public Sub MassScrapWithoutAnOHQTakesOnlyTheChosenUnit()
        Dim g As GameClass = SEScenario.MakeWar(6, 4)
        Dim u0, u1, ev As Integer
        u0 = SEScenario.AddTroops(g, 0, 1, 1, 0, 5)
        u1 = SEScenario.AddTroops(g, 0, 2, 2, 0, 5)
        g.EditObj.UDSClearInput()
        g.EditObj.UDSAddInput("SFNR", g.Data.UnitObj(u0).SFList(0).ToString)
        g.EditObj.UDSAddInput("UNR", u0.ToString)
        g.EditObj.UDSAddInput("MASSKEY", "2")
        ev = NewEvent(g, "scrap")
        Exec(g, ev, 321, 594, 0, 0, 0, "")
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        ' The chosen unit is scrapped away; the other keeps its 5 troops.
        Assert.Equal(0, g.Data.UnitCounter)
        Assert.Equal("Unit1", g.Data.UnitObj(0).Name)
        Assert.Equal(5, g.Data.SFObj(g.Data.UnitObj(0).SFList(0)).Qty)
    End Sub

    ' UPDATE on the unit popup's quality tab, which draws no intercept flag, writes the quality
    ' flags and keeps the unit's intercept order with air enabled (setup key 55 and DLC 1).
    <Fact>
    Public Sub UnitPopupQualityUpdateKeepsTheInterceptOrder()
        Dim g As GameClass = SEScenario.MakeWar(4, 4)
        Dim u As Integer = SEScenario.AddTroops(g, 0, 1, 1, 0, 5)
        SEScenario.List(g, 156).AddRowWithData("55", "", "1")
        g.AddDLC(1)
        g.Data.UnitObj(u).SOInterceptRdnStop = 75
        g.EditObj.UDSAddInput("UNIT", u.ToString)
        g.EditObj.UDSAddInput("FLAGUPDATE", "1")
        g.EditObj.UDSAddInput("FLAG3", "10")
        g.EventRelatedObj.Hardcoded_Gui_Unit_Detail_Popup(0)
        Assert.Equal(10, g.Data.HistoricalUnitObj(g.Data.UnitObj(u).Historical).GiveHisVarValue(43))
        Assert.Equal(75, g.Data.UnitObj(u).SOInterceptRdnStop)
    End Sub

    ' The militia pass of zone 5 (regime id 1, culture 1, hex 1,1) after round 1 runs through
    ' its supply and household steps past a unit of the regime that has no historical unit.
    <Fact>
    Public Sub MilitiaPassOfAZoneSkipsAUnitWithoutAHistoricalUnit()
        Dim g As GameClass = SEScenario.MakeWar(4, 4)
        Dim hed As HelperEconomyData
        Dim u As Integer = SEScenario.AddTroops(g, 0, 1, 1, 0, 5)
        g.Data.UnitObj(u).Historical = -1
        g.Data.Round = 2
        SEScenario.List(g, 123).AddRowWithData("5", "", "", "", "", "", "", "Zone", "1", "1", "1", "1")
        hed = New HelperEconomyData(g, "SE_Data")
        hed.zoneId = 5
        hed.Input(-1)
        g.EventRelatedObj.ZoneEconomy_Militia_and_Minors(hed, "SE_Data")
    End Sub

    ' The law vote screen of a regime whose only faction with seats has no leader (column 6 is
    ' -1): no leader speaks, and the table and the sway buttons are still drawn.
    <Fact>
    Public Sub LawVoteScreenWithoutAFactionLeaderIsStillBuilt()
        Dim g As GameClass = PoliticsTests.Scenario()
        Dim ev, i As Integer
        For i = 0 To g.Data.EventCounter
            If g.Data.EventObj(i).Name = "AddButton" Then ev = i
        Next
        PoliticsTests.SL(g, "SE_Data", 210).AddRowWithData("1", "voteLaw", "7")
        PoliticsTests.SL(g, "SE_Data", 210).AddRowWithData("1", "voteType", "1")
        PoliticsTests.SL(g, "SE_Politics", 572).AddRowWithData("7", "", "Free Press")
        ' faction 5 of regime 1 with 10 seats and no leader
        PoliticsTests.SL(g, "SE_Data", 200).AddRowWithData("5", "", "", "1", "Scribes", "", "-1", "", "", "", "", "10")
        ' every button the screen adds counts one in game slot 0
        SetVar(g, ev, 3, 0, 2, "1")
        g.Data.GameSlot(0) = 0
        g.EventRelatedObj.ExecHardcodedStory_LawVote(0, 0, 0)
        ' lean back, law info and the six sway buttons
        Assert.Equal(8, g.Data.GameSlot(0))
    End Sub

    ' A policy speech whose only goal type (91, war on a regime bordering ours) has no candidate,
    ' as our regime owns no zone: no goal is recorded and the speech is still made.
    <Fact>
    Public Sub PolicySpeechWithoutAViableGoalRecordsNone()
        Dim g As GameClass = PoliticsTests.Scenario()
        NewList(g, 60, g.Data.FindLibrary("SE_Data"), 256)
        NewList(g, 60, g.Data.FindLibrary("SE_Data"), 397)
        PoliticsTests.SL(g, "SE_Data", 397).AddRowWithData("1", "91")
        g.EventRelatedObj.ExecHardcodedStory_Speech_Make(0, 0, 0)
        Assert.Equal(-1, PoliticsTests.SL(g, "SE_Data", 398).Length)
        Assert.Equal("3", PoliticsTests.SL(g, "SE_Data", 210).GetData2(0, "1", 1, "lastSpeech", 2))
    End Sub

    ' Cancelling a transport contract (SE_Navy 555: house, ..., paid, first and last round)
    ' refunds half the unused rounds' share, less the trade house's greed (SE_Trade 550) over 200:
    ' 1000 paid over rounds 1 to 10 leaves 7 rounds at round 3, so 350, and greed 50 takes 88.
    <Fact>
    Public Sub CancellingAContractRefundsLessTheTradeHousesGreed()
        Dim g As GameClass = PoliticsTests.Scenario()
        NewList(g, 60, NewLibrary(g, "SE_Navy"), 555)
        NewList(g, 60, g.Data.FindLibrary("SE_Data"), 310)
        PoliticsTests.SL(g, "SE_Navy", 555).AddRowWithData("7", "", "", "", "", "1000", "1", "10")
        PoliticsTests.SL(g, "SE_Trade", 252).AddRowWithData("7", "10000")
        PoliticsTests.SL(g, "SE_Trade", 550).AddRowWithData("7", "greed", "50")
        PoliticsTests.SL(g, "SE_Data", 210).AddRowWithData("1", "credits", "0")
        g.EditObj.UDSClearInput()
        g.EditObj.UDSAddInput("CONTRACT", "0")
        g.EditObj.UDSAddInput("CANCELCONTRACT", "1")
        g.EventRelatedObj.Hardcoded_Gui_Naval_Contract_Details(0)
        Assert.Equal("262", PoliticsTests.SL(g, "SE_Data", 210).GetData2(0, "1", 1, "credits", 2))
    End Sub

    ' A production task (type 3 output of asset type 40, SE_Data 144) measures its asset base
    ' over the assets (SE_Data 148: zone, type) in the regime's zones (SE_Data 123, regime in
    ' column 8): one asset of 100 in each of two zones gives 200, so 100 BP make 12, halved
    ' without a director to 6.
    <Fact>
    Public Sub ProductionCountsEachAssetOfTheRegimesZonesOnce()
        Dim g As GameClass = PoliticsTests.Scenario()
        For Each i As Integer In New Integer() {186, 187, 190, 225, 228, 236, 238, 243}
            NewList(g, 60, g.Data.FindLibrary("SE_Data"), i)
        Next
        ' organisation 5 of group 1 puts 100 BP on task 20, which makes "steel" from type 3 output
        PoliticsTests.SL(g, "SE_Data", 184).AddRowWithData("5", "1")
        PoliticsTests.SL(g, "SE_Data", 185).AddRowWithData("5", "20", "0", "100", "0")
        PoliticsTests.SL(g, "SE_Data", 189).AddRowWithData("20", "Steelworks", "1", "", "steel", "3")
        PoliticsTests.SL(g, "SE_Data", 123).AddRowWithData("31", "", "", "", "", "", "", "", "1")
        PoliticsTests.SL(g, "SE_Data", 123).AddRowWithData("32", "", "", "", "", "", "", "", "1")
        PoliticsTests.SL(g, "SE_Data", 148).AddRowWithData("31", "40")
        PoliticsTests.SL(g, "SE_Data", 148).AddRowWithData("32", "40")
        PoliticsTests.SL(g, "SE_Data", 144).AddRowWithData("40", "", "", "100")
        g.EventRelatedObj.ExecHardcodedStory_Rules_OrganisationTaskProgress(0, 5, 0)
        Assert.Equal("6", PoliticsTests.SL(g, "SE_Data", 210).GetData2(0, "1", 1, "steel", 2))
    End Sub

    ' The Discovery Focus screen offers a kind 3 tech group (list 190, weight in column 10) that
    ' our regime holds with a positive value (list 187), besides No Discovery Focus.
    <Fact>
    Public Sub DiscoveryFocusScreenOffersTheRegimesTechGroups()
        Dim g As GameClass = PoliticsTests.Scenario()
        Dim ev, i As Integer
        For Each i In New Integer() {186, 187, 190}
            NewList(g, 60, g.Data.FindLibrary("SE_Data"), i)
        Next
        For i = 0 To g.Data.EventCounter
            If g.Data.EventObj(i).Name = "AddButton" Then ev = i
        Next
        PoliticsTests.SL(g, "SE_Data", 190).AddRowWithData("3", "Optics", "3", "", "", "", "", "", "", "", "10")
        PoliticsTests.SL(g, "SE_Data", 187).AddRowWithData("3", "1", "5")
        SetVar(g, ev, 3, 0, 2, "1")
        g.Data.GameSlot(0) = 0
        g.EventRelatedObj.ExecHardcodedStory_SetDiscoveryFocus(0, 0, 0)
        ' New Focus for Optics and No Discovery Focus
        Assert.Equal(2, g.Data.GameSlot(0))
    End Sub

    ' Join area (14): the enemy unit on a hex handed over is moved to the nearest hex of the given
    ' area held by its own side, not to a nearer one the receiving regime holds.
    <Fact>
    Public Sub JoinAreaMovesDisplacedUnitsToTheirOwnSide()
        Dim g As GameClass = SEScenario.MakeWar(10, 10)
        Dim ev As Integer = NewEvent(g, "join")
        Dim u As Integer = SEScenario.AddTroops(g, 1, 6, 4, 0, 10)
        g.Data.MapObj(0).HexObj(6, 4).AreaCode(0) = 1
        g.Data.MapObj(0).HexObj(4, 4).AreaCode(0) = 2
        g.Data.MapObj(0).HexObj(9, 4).AreaCode(0) = 2
        Exec(g, ev, 14, 0, 1, 0, 2)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(6, 4).Regime)
        Assert.Equal(9, g.Data.UnitObj(u).X)
    End Sub

    ' Raising an OOB (Helper_RaiseOOB) for a regime whose only melee weapon capability is 572
    ' (list 388): its new troops get that capability's 10 experience.
    <Fact>
    Public Sub RaisedTroopsGetTheSecondMeleeWeaponBonus()
        Dim g As GameClass = SEScenario.MakeWar(6, 4)
        Dim regId As String = g.Data.RegimeObj(0).id.ToString
        Dim shq, u As Integer
        ' The raising SHQ on 1,1, without troops of its own to hand over.
        shq = g.Data.AddUnit(1, 1, 0)
        g.Data.AddHistoricalUnit()
        g.Data.UnitObj(shq).Historical = g.Data.HistoricalUnitCounter
        g.Data.UnitObj(shq).Regime = 0
        g.Data.UnitObj(shq).IsHQ = True
        g.Data.HistoricalUnitObj(g.Data.HistoricalUnitCounter).Type = 8
        g.Data.Designer = "200"
        ' Capabilities (list 388): another one first, then 572.
        SEScenario.List(g, 388).AddRowWithData(regId, "1")
        SEScenario.List(g, 388).AddRowWithData(regId, "572")
        ' OOB 50 of one TOE (7): an HQ of 3 Infantry; the regime's Infantry model is Rifles.
        SEScenario.List(g, 236).AddRowWithData("50", "Guard", "1", "", "0", "", "", "", "", "", "", "", "7")
        SEScenario.List(g, 237).AddRowWithData("7", "HQ", "1", "", "", "", "", g.Data.ReinfId(0).ToString, "3")
        SEScenario.List(g, 228).AddRowWithData("1", "", regId, "", "1", g.Data.SFTypeObj(0).Id.ToString)
        g.EventRelatedObj.Helper_RaiseOOB(50, g.Data.RegimeObj(0).id, 0, 1, 1, True)
        For u = shq + 1 To g.Data.UnitCounter
            If g.Data.UnitObj(u).SFCount > -1 Then Assert.Equal(10, g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Xp)
        Next
        Assert.True(g.Data.UnitObj(g.Data.UnitCounter).SFCount > -1)
    End Sub

    ' Disbanding recruits into, and sending colonists as population to, a zone of the regime's
    ' own people (list 143 column 2 equals zone column 9) leave its cultural score as it is.
    <Fact>
    Public Sub SettlersOfTheRegimesOwnPeopleLeaveTheCulturalScore()
        Dim g As GameClass = SEScenario.MakeWar(6, 4)
        Dim regId As String = g.Data.RegimeObj(0).id.ToString
        Dim shq, loc As Integer
        shq = SEScenario.AddTroops(g, 0, 2, 2, 0, 1)
        g.Data.UnitObj(shq).items.list.Add(9, 5, 0, 0, 0, 0, 0, True, False)
        g.Data.UnitObj(shq).items.list.Add(12, 5, 0, 0, 0, 0, 0, True, False)
        g.Data.AddLoc(2, 2, 0)
        loc = g.Data.LocCounter
        g.Data.LocObj(loc).HQ = shq
        ' Zone 5 of people 3 at that location, with 6 pop and a score of 40; the regime is people 3.
        SEScenario.List(g, 123).AddRowWithData("5", "", "", "", "", "", g.Data.LocObj(loc).ID.ToString, "Dale", "", "3")
        SEScenario.List(g, 160).AddRowWithData("5", "pop", "6")
        SEScenario.List(g, 160).AddRowWithData("5", "cas", "40")
        SEScenario.List(g, 143).AddRowWithData(regId, "", "3")
        g.EventRelatedObj.ExecKey(g.EventRelatedObj.CheckStringlistID("SE_Present", 165, 0, 0), "ZONE", "5", "", "")
        g.EditObj.UDSClearInput()
        g.EditObj.UDSAddInput("CHOICE2", "1")
        g.EditObj.UDSAddInput("SLIDER2", "2")
        g.EventRelatedObj.Hardcoded_Gui_Colonist_Commence(0)
        Assert.Equal("8", SEScenario.List(g, 160).GetData2(0, "5", 1, "pop", 2))
        Assert.Equal("40", SEScenario.List(g, 160).GetData2(0, "5", 1, "cas", 2))
        g.EditObj.UDSClearInput()
        g.EditObj.UDSAddInput("CHOICE", "1")
        g.EditObj.UDSAddInput("SLIDER", "2")
        g.EditObj.UDSAddInput("JOINTYPE", "2")
        g.EventRelatedObj.Hardcoded_Gui_Colonist_Commence(0)
        Assert.Equal("10", SEScenario.List(g, 160).GetData2(0, "5", 1, "pop", 2))
        Assert.Equal("40", SEScenario.List(g, 160).GetData2(0, "5", 1, "cas", 2))
    End Sub

    Private Shared Function CheckListId(g As GameClass, libName As String, id As Integer) As Integer
        Return g.EventRelatedObj.CheckStringlistID(libName, id, 0, 0)
    End Function

    ' Logic strings (check function 247) whose brackets leave a minus behind an operator, or a
    ' comma behind a bracket: 10-(2-5) is 13, 5>=(0-3) is 1 and max(abs(0-4),2) is 4.
    <Fact>
    Public Sub LogicStringsKeepTheSignOfABracketAndListsAfterOne()
        Dim g As GameClass = Game()
        Dim a As Integer = NewList(g, 3)
        Dim b As Integer = NewList(g, 3)
        Dim ev As Integer = NewEvent(g, "logic")
        Dim c As CommandClass
        Dim i As Integer
        Dim s() As String = New String() {"10-(2-5)", "5>=(0-3)", "max(abs(0-4),2)"}
        For i = 0 To 2
            c = Line(g, ev, 4)
            c.Data(0, 1) = "1" : c.Data(0, 2) = (i + 1).ToString : c.Data(1, 1) = "1"
            CheckFn(c, 2, 247, a, b, s(i), 0)
        Next
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(13, g.Data.TempVar(1))
        Assert.Equal(1, g.Data.TempVar(2))
        Assert.Equal(4, g.Data.TempVar(3))
    End Sub

    ' A logic string that divides by zero divides by 1, as SetVar does: 10/0 is 10.
    <Fact>
    Public Sub LogicStringDividingByZeroDividesByOne()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "logic")
        Dim c As CommandClass = Line(g, ev, 4)
        c.Data(0, 1) = "1" : c.Data(0, 2) = "1" : c.Data(1, 1) = "1"
        CheckFn(c, 2, 247, NewList(g, 3), NewList(g, 3), "10/0", 0)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(10, g.Data.TempVar(1))
    End Sub

    ' Hardcoded check 49 finds an undiscovered mine site with ease above 1 in zone 5 of the
    ' human regime id 1, which sits at regime index 0.
    <Fact>
    Public Sub MineExtendCheckFindsTheSitesOfTheRegimeAtIndexZero()
        Dim g As GameClass = PoliticsTests.Scenario()
        Dim lb As Integer = g.Data.FindLibrary("SE_Data")
        Dim h As HexClass = g.Data.MapObj(0).HexObj(1, 1)
        h.Regime = 0
        h.SetHexLibVarValue(NewHexVar(g, lb, "Zones"), 5)
        h.SetHexLibVarValue(NewHexVar(g, lb, "MiningType"), 1)
        h.SetHexLibVarValue(NewHexVar(g, lb, "MiningEase"), 2)
        Assert.Equal(1, g.EventRelatedObj.checkHardcodedIF(49, 5, 1, 0))
    End Sub

    ' Every roll comes out at the top of its range.
    Private Class HighRolls
        Inherits Random
        Public Overrides Function [Next](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
            Return Math.Max(minValue, maxValue - 1)
        End Function
        Public Overrides Function [Next](ByVal maxValue As Integer) As Integer
            Return Math.Max(0, maxValue - 1)
        End Function
    End Class

    ' A naval battle of MTH Alpha (20 ships, feat 5, Fish Whisperer) against Beta (2 ships), at
    ' war over sea zones 1 and 2: the land power of the troops on zone 2's hexes (100 * 100 per
    ' troop, 30 troops) gives Alpha a bonus of sqrt(1 + 3) * 20 = 40 on its roll.
    <Fact>
    Public Sub NavalBattleGivesTheFishWhispererTheLandPowerOfTheBattleZone()
        Dim g As GameClass = SEScenario.MakeWar(6, 6)
        Dim zones, x, y As Integer
        Dim mth, data As StringListClass
        Dim logText As String = ""
        g.Data.AddRegime()
        g.Data.RegimeObj(2).AI = True
        g.Data.Turn = 2
        g.Data.Round = 20
        zones = NewHexVar(g, 0, "Zones")
        For x = 0 To g.Data.MapObj(0).MapWidth
            For y = 0 To g.Data.MapObj(0).MapHeight
                g.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(zones, If(x < 3, 1, 2))
            Next
        Next
        SEScenario.List(g, 123).AddRowWithData("1")
        SEScenario.List(g, 123).AddRowWithData("2")
        SEScenario.List(g, 157).AddRowWithData("1", "2")
        mth = SEScenario.List(g, 252, "SE_Trade")
        mth.AddRowWithData("10", "", "1", "Alpha")
        mth.AddRowWithData("20", "", "1", "Beta")
        SEScenario.List(g, 253, "SE_Trade").AddRowWithData("1", "10")
        SEScenario.List(g, 253, "SE_Trade").AddRowWithData("2", "20")
        data = SEScenario.List(g, 550, "SE_Trade")
        data.AddRowWithData("10", "ships", "20")
        data.AddRowWithData("10", "aggression", "100")
        data.AddRowWithData("10", "feat", "5")
        data.AddRowWithData("20", "ships", "2")
        SEScenario.List(g, 558, "SE_Trade").AddRowWithData("10", "20", "status", "1")
        SEScenario.List(g, 558, "SE_Trade").AddRowWithData("20", "10", "status", "1")
        g.Data.SFTypeObj(0).SFTypeVar(30) = 100
        g.Data.SFTypeObj(0).SFTypeVar(34) = 100
        SEScenario.AddTroops(g, 1, 4, 2, 0, 30)
        DrawMod.RandyNumber = New HighRolls()
        Try
            g.EventRelatedObj.MTH_Process()
        Finally
            DrawMod.RandyNumber = New Random()
        End Try
        With SEScenario.List(g, 559, "SE_Navy")
            For y = 0 To .Length
                If .Data(y, 0) = "10" Then logText &= .Data(y, 3) & vbLf
            Next
        End With
        Assert.Contains("Alpha MTH had +1d40 included in roll for Maritime Fish Whisperer Feat.", logText)
    End Sub

    ' The atmosphere reset that colony history calls rates the phase 3 level (row 4 of list 156)
    ' from the abundance the biosphere generation stored in row 1 of list 106: 95 gives level 0,
    ' 40 gives level 2, for a world with one living species.
    <Fact>
    Public Sub AtmosphereResetRatesPhase3FromTheStoredAbundance()
        Dim g As GameClass = Game()
        Dim rnd As Integer = NewLibrary(g, "SE_Random")
        Dim dat As Integer = NewLibrary(g, "SE_Data")
        Dim i As Integer
        Dim world As StringListClass
        g.DC2AIObj = New DC2AIClass(g)
        For Each i In New Integer() {86, 91, 100, 101, 102, 103, 104, 105, 106, 109, 110, 111, 112, 113, 114, 117, 118, 119, 120, 121, 122}
            NewList(g, 20, rnd, i)
        Next
        NewList(g, 3, dat, 156)
        world = List(g, CheckListId(g, "SE_Data", 156))
        For Each i In New Integer() {1, 2, 3, 4, 5, 11, 68}
            world.AddRowWithData(i.ToString, "", "0")
        Next
        world.SetData(0, 11, 2, 1)
        ' species 7: living (type 2), not extinct
        List(g, CheckListId(g, "SE_Random", 104)).AddRowWithData("7", "", "2", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "0")
        List(g, CheckListId(g, "SE_Random", 106)).AddRowWithData("1", "100", "95")
        g.EventRelatedObj.ExecMakeBiosphereAndAtmosphere_RESET("SE_Random", "SE_Data", 0, 0, "")
        Assert.Equal("0", world.GetData(0, 4, 2))
        List(g, CheckListId(g, "SE_Random", 106)).SetData(0, 1, 2, 40)
        g.EventRelatedObj.ExecMakeBiosphereAndAtmosphere_RESET("SE_Random", "SE_Data", 0, 0, "")
        Assert.Equal("2", world.GetData(0, 4, 2))
    End Sub

    ' Hex naming before the first round: zoned sea takes the name of its zone (SE_Data 123
    ' column 7) in its hex name row (SE_Data 382).
    <Fact>
    Public Sub ZonedSeaIsNamedAfterItsZone()
        Dim g As GameClass = Game()
        Dim rnd As Integer = NewLibrary(g, "SE_Random")
        Dim dat As Integer = NewLibrary(g, "SE_Data")
        Dim zones, hexname, x, y, i As Integer
        g.DC2AIObj = New DC2AIClass(g)
        g.Data.Round = 0
        For Each i In New Integer() {84, 86, 132}
            NewList(g, 30, rnd, i)
        Next
        For Each i In New Integer() {123, 156, 382}
            NewList(g, 30, dat, i)
        Next
        zones = NewHexVar(g, dat, "zones")
        hexname = NewHexVar(g, dat, "hexname")
        g.Data.AddLandscapeType()
        g.Data.LandscapeTypeObj(g.Data.LandscapeTypeCounter).IsSea = True
        For x = 0 To g.Data.MapObj(0).MapWidth
            For y = 0 To g.Data.MapObj(0).MapHeight
                g.Data.MapObj(0).HexObj(x, y).LandscapeType = g.Data.LandscapeTypeCounter
                g.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(zones, 4)
            Next
        Next
        List(g, CheckListId(g, "SE_Data", 123)).AddRowWithData("4", "", "", "", "", "", "", "Gulf of Ash")
        g.EventRelatedObj.HexNameCreation(True)
        i = g.Data.MapObj(0).HexObj(3, 2).GetHexLibVarValue(hexname)
        Assert.Equal("Gulf of Ash", List(g, CheckListId(g, "SE_Data", 382)).GetData(0, i, 1))
    End Sub

    ' The biosphere simulation (exec 300) on one land zone with one species: a later call goes on
    ' from the production the first call stored (times 100), instead of wiping it and marking the
    ' species extinct.
    <Fact>
    Public Sub BiosphereSimulationGoesOnFromTheStoredProduction()
        Dim g As GameClass = Game()
        Dim rnd As Integer = NewLibrary(g, "SE_Random")
        Dim dat As Integer = NewLibrary(g, "SE_Data")
        Dim veg, zones, ev, x, y, i As Integer
        Dim prod As StringListClass
        g.DC2AIObj = New DC2AIClass(g)
        For Each i In New Integer() {86, 91, 100, 101, 102, 103, 104, 105, 106, 109, 110, 111, 112, 113, 114, 117, 118, 119, 120, 121, 122}
            NewList(g, 20, rnd, i)
        Next
        NewList(g, 5, dat, 123)
        NewList(g, 3, dat, 156)
        veg = NewHexVar(g, rnd, "VegetationMap")
        zones = NewHexVar(g, dat, "Zones")
        For x = 0 To g.Data.MapObj(0).MapWidth
            For y = 0 To g.Data.MapObj(0).MapHeight
                g.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(veg, 5)
                g.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(zones, 1)
            Next
        Next
        ' vegetation 5 is worth 3 a hex; zone 1 is land
        List(g, CheckListId(g, "SE_Random", 100)).AddRowWithData("5", "", "3")
        List(g, CheckListId(g, "SE_Data", 123)).AddRowWithData("1", "1", "0", "0")
        ' species 7: carnivore rating 10, size 2, grade 1, land, seeded, not extinct
        List(g, CheckListId(g, "SE_Random", 104)).AddRowWithData("7", "", "", "", "", "", "", "", "10", "100", "", "", "2", "1", "", "0", "1", "0")
        ev = NewEvent(g, "biosphere")
        Exec(g, ev, 300, "SE_Random", "SE_Data", 1, 1)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        ' 676 hexes of 3 give 20; the round grows it to 22 and the food of 20 takes it back to 20,
        ' stored times 100
        prod = List(g, CheckListId(g, "SE_Random", 103))
        Assert.Equal("7", prod.Data(0, 1))
        Assert.Equal("2000", prod.Data(0, 2))
        ev = NewEvent(g, "later")
        Exec(g, ev, 300, "SE_Random", "SE_Data", 0, 1)
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(0, prod.Length)
        Assert.Equal("2000", prod.Data(0, 2))
        Assert.Equal("0", List(g, CheckListId(g, "SE_Random", 104)).Data(0, 17))
    End Sub

    ' Exec 103 (messagestyle) with a commander tag whose unit index comes out -1, as when no
    ' unit was found: the note reads "Commander" instead of failing.
    <Fact>
    Public Sub MessageStyleNamesAMissingCommanderCommander()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "style")
        SetVar(g, ev, 1, 5, 1, "-1")
        Exec(g, ev, 103, 2)
        g.Data.EventObj(ev).CommandList(1).DataString = "[commander][tempvar]5[/tempvar][/commander] reports"
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal(2, g.EditObj.MessageStyle)
        Assert.Equal("Commander reports", g.EditObj.MessageNote)
    End Sub

    ' Exec 11 (message2) with a commander tag whose unit index comes out -1: the regime gets the
    ' message with "Commander" in it instead of the event failing.
    <Fact>
    Public Sub MessageNamesAMissingCommanderCommander()
        Dim g As GameClass = Game()
        Dim ev As Integer = NewEvent(g, "message")
        g.Data.AddRegime()
        SetVar(g, ev, 1, 5, 1, "-1")
        Exec(g, ev, 11, 0, -1, 0, -1)
        g.Data.EventObj(ev).CommandList(1).DataString = "[commander][tempvar]5[/tempvar][/commander] reports"
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.Equal("Commander reports", g.Data.RegimeObj(0).MessString(g.Data.RegimeObj(0).MessCounter))
    End Sub

End Class
