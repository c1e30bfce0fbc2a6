' Places a group of pre-defined reinforcement units on the map for the current turn, then resolves
' what happens on each hex they land on. A spawn code in TempVar(0) selects one row of a string
' list. That row's columns give the PreDef tag of the group, an optional scatter radius and a
' placement mode in C, while TempVar(2) and TempVar(3) give the origin hex. Each matching unit is
' moved onto a hex, has its action points zeroed and is logged, and the distinct landing hexes are
' gathered in a SimpleList. A second pass over that list either claims each hex or fights a battle
' where visible enemy units stand. At the end, a summary message built from the log goes to the
' current regime.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Partial Public Class EventRelatedClass

    Public Sub ExecHardcodedDC_UnitToTable_PlayCard(ByVal libName As String, ByVal varSlot As Integer)
        Dim ListNumber2, CurrentRow, UnitID, SpawnChance, BaseTypeID, DefaultTargetX, ParentStack, StartHexString, SpawnColumn, TargetColumn, HQPlaceTries As Integer
        Dim IDString, LibCode As String
        Dim FoundNewUnit As Boolean
        Dim OutNr, StackedUnitName, SpawnHexString, TargetHexString, SortString, ShortString As String
        Dim x, y, NeutralCode As Integer
        Dim SpawnCode, Design, C, D, DisbD, EventMap, ProgressLimit As Integer
        ' Val turns the looked-up list ID into a number; with Option Strict Off, its Double result
        ' is narrowed into the Integer implicitly.
        ListNumber2 = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 76, 0, 0)))
        EventMap = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        ProgressLimit = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))
        ' Resets area code slot 0 on every hex of map 0; the loop bounds are inclusive, so
        ' MapWidth and MapHeight are treated as the last valid indexes.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(x, y).AreaCode(0) = 0
            Next
        Next
        SpawnCode = game.Data.TempVar(0)
        ' The row is matched on column 11 against the spawn code; when FindRow finds no row, it
        ' gives a negative value and the method ends with nothing placed or reported.
        CurrentRow = game.Data.StringListObj(ListNumber2).FindRow(11, SpawnCode)
        If CurrentRow < 0 Then
            Exit Sub
        End If
        LibCode = game.Data.StringListObj(ListNumber2).Data(CurrentRow, 0)
        IDString = game.Data.StringListObj(ListNumber2).Data(CurrentRow, 1)
        ' Column 5 is read twice: Val stops at the first non-numeric character, so text such as
        ' "3,4,2,5" yields 3 here, while the full text is kept for the parsing below.
        BaseTypeID = Val(game.Data.StringListObj(ListNumber2).Data(CurrentRow, 5))
        SpawnHexString = game.Data.StringListObj(ListNumber2).Data(CurrentRow, 5)
        DefaultTargetX = Val(game.Data.StringListObj(ListNumber2).Data(CurrentRow, 6))
        StackedUnitName = game.Data.StringListObj(ListNumber2).Data(CurrentRow, 7)
        TargetHexString = game.Data.StringListObj(ListNumber2).Data(CurrentRow, 8)
        DisbD = Val(game.Data.StringListObj(ListNumber2).Data(CurrentRow, 9))
        Design = Val(game.Data.StringListObj(ListNumber2).Data(CurrentRow, 10))
        ' UnitID is the PreDef tag that marks which units on the unit list belong to this spawn
        ' group.
        UnitID = Val(game.Data.StringListObj(ListNumber2).Data(CurrentRow, 11))
        C = 0
        ' Column 13 is only read when the list reports a width of at least 13; otherwise C stays
        ' 0, which gives the basic landing checks and leaves RuleVar(111) untouched in battles.
        If game.Data.StringListObj(ListNumber2).Width >= 13 Then
            C = Val(game.Data.StringListObj(ListNumber2).Data(CurrentRow, 13))
        End If
        ' TempVar(2) and TempVar(3) are used as the X and Y of the origin hex, and every placement
        ' fallback below returns to this hex.
        ParentStack = game.Data.TempVar(2)
        StartHexString = game.Data.TempVar(3)
        NeutralCode = game.Data.MapObj(0).HexObj(ParentStack, StartHexString).Regime
        SpawnChance = 0
        ' Comma-separated text gives up to four fields and only the fourth becomes the scatter
        ' radius, e.g. "1,2,3,4" gives SpawnChance 4; with three or fewer fields, DisbD stays -1
        ' and SpawnChance stays 0, so units land on the origin hex.
        If InStr(SpawnHexString, ",") > 0 Then
            Dim SArr() As String
            ReDim SArr(0)
            SArr(0) = ","
            Dim SArr2() As String
            SArr2 = SpawnHexString.Split(SArr, StringSplitOptions.None)
            SpawnColumn = -1
            TargetColumn = -1
            HQPlaceTries = 1
            DisbD = -1
            If SArr2.GetUpperBound(0) >= 0 Then
                SpawnColumn = Val(SArr2(0))
            End If
            If SArr2.GetUpperBound(0) >= 1 Then
                TargetColumn = Val(SArr2(1))
            End If
            If SArr2.GetUpperBound(0) >= 2 Then
                HQPlaceTries = Val(SArr2(2))
            End If
            If SArr2.GetUpperBound(0) >= 3 Then
                DisbD = Val(SArr2(3))
            End If
            If DisbD > 0 Then
                SpawnChance = DisbD
            End If
        ElseIf InStr(SpawnHexString, "#") > 0 Then
            Dim SArr() As String
            ReDim SArr(0)
            SArr(0) = "#"
            Dim SArr2() As String
            SArr2 = SpawnHexString.Split(SArr, StringSplitOptions.None)
            SpawnColumn = -1
            TargetColumn = -1
            HQPlaceTries = 1
            DisbD = -1
            IDString = ""
            If SArr2.GetUpperBound(0) >= 0 Then
                IDString = SArr2(0)
            End If
            If SArr2.GetUpperBound(0) >= 1 Then
                TargetColumn = Val(SArr2(1))
            End If
            If SArr2.GetUpperBound(0) >= 2 Then
                HQPlaceTries = Val(SArr2(2))
            End If
            If HQPlaceTries > 0 Then
                SpawnChance = HQPlaceTries
            End If
        End If
        Dim UnitIDc, SF, SFID, UnitHistID, TargetUnit As Integer
        Dim ExpX, ExpY, NoSuccessX As Integer
        Dim MapEdgeBlock As Boolean
        Dim SubString, SubString2 As String
        Dim D2 As Integer
        Dim i32, Counter2, Data1, Data2 As Integer
        Dim UnitIsVisible As Boolean
        Dim OrigUnitDen As Single
        Dim CoordA, CoordB As Coordinate
        Dim H, PlId As Integer
        Dim TempMatrix2, TempMatrix3 As AIMatrix
        Dim HQID As Integer
        FoundNewUnit = False
        PlId = -1
        Dim TempList As New SimpleList
        ' Historical types run from 8 down to 1, so units with higher type values are placed and
        ' logged first; within a type, units are scanned from the highest index down.
        For D = 8 To 1 Step -1
            For UnitIDc = game.Data.UnitCounter To 0 Step -1
                ' A unit qualifies only if it carries the group's PreDef tag and has a historical
                ' record; setting PreDef to -1 after placement keeps it from matching again.
                If game.Data.UnitObj(UnitIDc).PreDef = UnitID Then
                    UnitHistID = game.Data.UnitObj(UnitIDc).Historical
                    If UnitHistID > -1 Then
                        If game.Data.HistoricalUnitObj(UnitHistID).Type = D Then
                            ShortString = "New Unit has been deployed. "
                            ' Each placed unit bumps the step counter and clears the history loss
                            ' counter and battle report before its history entry is written.
                            game.EditObj.HisLossCounter = -1
                            game.Data.StepNr += 1
                            game.EditObj.HisDefBattleReport = vbNullString

                            ExpX = ParentStack
                            ExpY = StartHexString
                            ' Scatter gives each axis an offset from -SpawnChance to +SpawnChance,
                            ' since Next(0, 2n+1) returns 0..2n; with SpawnChance 2 and origin X
                            ' 10, the candidate X is 8..12, then clamped to the map edges.
                            If SpawnChance > 0 Then
                                MapEdgeBlock = False
                                NoSuccessX = 0
                                While MapEdgeBlock = False
                                    ExpX = ParentStack
                                    ExpX -= SpawnChance
                                    ExpX += DrawMod.RandyNumber.Next(0, SpawnChance * 2 + 1)
                                    If ExpX < 0 Then
                                        ExpX = 0
                                    End If
                                    If ExpX > game.Data.MapObj(0).MapWidth Then
                                        ExpX = game.Data.MapObj(0).MapWidth
                                    End If
                                    ExpY = StartHexString
                                    ExpY -= SpawnChance
                                    ExpY += DrawMod.RandyNumber.Next(0, SpawnChance * 2 + 1)
                                    If ExpY < 0 Then
                                        ExpY = 0
                                    End If
                                    If ExpY > game.Data.MapObj(0).MapHeight Then
                                        ExpY = game.Data.MapObj(0).MapHeight
                                    End If
                                    ' A candidate is accepted only on a hex with a regime above
                                    ' -1, not sea, and whose landscape has AIBlock below 1. Mode C
                                    ' 2 also needs tempDc4_var1 above 0, and a C above 2 never
                                    ' accepts, so it always ends on the fallback.
                                    If game.Data.MapObj(0).HexObj(ExpX, ExpY).Regime > -1 Then
                                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(ExpX, ExpY).LandscapeType).IsSea Then
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(ExpX, ExpY).LandscapeType).AIBlock < 1 Then
                                                If C <= 1 Then
                                                    MapEdgeBlock = True
                                                ElseIf C = 2 AndAlso game.Data.MapObj(0).HexObj(ExpX, ExpY).tempDc4_var1 > 0 Then
                                                    MapEdgeBlock = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The counter also rises on the accepting pass, so after 51
                                    ' draws the unit goes to the origin hex, even if the 51st draw
                                    ' had passed.
                                    NoSuccessX += 1
                                    If NoSuccessX > 50 Then
                                        MapEdgeBlock = True
                                        ExpX = ParentStack
                                        ExpY = StartHexString
                                    End If
                                End While
                            End If

                            ' When the chosen hex holds a unit counter of 15 or more, neighbours
                            ' of the origin hex (not of the scattered hex) are tried: first ones
                            ' owned by the current turn with a road, then any owned one. The loops
                            ' never stop early, so the last match in directions 1 to 6 wins; with
                            ' no match, the crowded hex is kept.
                            If game.Data.MapObj(0).HexObj(ExpX, ExpY).UnitCounter >= 15 Then
                                MapEdgeBlock = False
                                For H = 1 To 6
                                    CoordA = game.HandyFunctionsObj.HexNeighbour(ParentStack, StartHexString, 0, H)
                                    If CoordA.onmap Then
                                        If game.Data.MapObj(0).HexObj(CoordA.x, CoordA.y).Regime = game.Data.Turn Then
                                            If game.HandyFunctionsObj.HasHexRoad(CoordA.x, CoordA.y, 0) Then
                                                ExpX = CoordA.x
                                                ExpY = CoordA.y
                                                MapEdgeBlock = True
                                            End If
                                        End If
                                    End If
                                Next
                                If MapEdgeBlock = False Then
                                    For H = 1 To 6
                                        CoordA = game.HandyFunctionsObj.HexNeighbour(ParentStack, StartHexString, 0, H)
                                        If CoordA.onmap Then
                                            If game.Data.MapObj(0).HexObj(CoordA.x, CoordA.y).Regime = game.Data.Turn Then
                                                ExpX = CoordA.x
                                                ExpY = CoordA.y
                                                MapEdgeBlock = True
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            ' Writes a history entry at the landing hex carrying the deployment
                            ' text set above.
                            game.HandyFunctionsObj.HistoryAddHex(ExpX, ExpY, 0, game.Data.Turn, 4, -1, -1, Nothing, 998, (ShortString), -1, -1, False, "", "", -1)

                            HQID = game.Data.UnitObj(UnitIDc).HQ
                            ' Landing hexes are keyed as X*1000+Y so each hex enters the list once
                            ' however many units land there; the key stays distinct only while Y
                            ' is below 1000.
                            If TempList.FindNr(ExpX * 1000 + ExpY, -1, -1, -1, -1, -1) = -1 Then
                                TempList.Add(ExpX * 1000 + ExpY, 1, ExpX, ExpY, 0, 0, 0, True, False)
                            End If
                            ' The hex's unit list and the unit's own coordinates are updated
                            ' together, and action points on the unit reserve and on each
                            ' subformation are zeroed so it arrives with none left.
                            game.Data.MapObj(0).HexObj(ExpX, ExpY).AddUnitToList(UnitIDc)
                            game.Data.UnitObj(UnitIDc).X = ExpX
                            game.Data.UnitObj(UnitIDc).Y = ExpY
                            game.Data.UnitObj(UnitIDc).apReserve = 0
                            game.Data.UnitObj(UnitIDc).PreDef = -1
                            ' An HQ whose historical type is OHQ is remembered in PlId; if several
                            ' qualify, the last one placed wins, and PlId gates the AI matrix step
                            ' below.
                            If game.Data.UnitObj(UnitIDc).IsHQ AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(UnitIDc).Historical).Type = tHistUnitType.OHQ Then
                                PlId = UnitIDc
                            End If
                            For SF = 0 To game.Data.UnitObj(UnitIDc).SFCount
                                SFID = game.Data.UnitObj(UnitIDc).SFList(SF)
                                game.Data.SFObj(SFID).Ap = 0
                            Next
                            OutNr &= game.Data.UnitObj(UnitIDc).Name & " placed on " & ExpX.ToString & "," & ExpY.ToString & "." & vbNewLine
                            ' The unit gets its initial winter condition only when SubProduct is
                            ' at least 1.
                            If game.Data.SubProduct >= 1 Then
                                DC5_SetInitialWinterCondition_v2(UnitIDc)
                            End If
                            FoundNewUnit = True
                        End If
                    End If
                End If
            Next UnitIDc
        Next D


        ' The second pass goes over each distinct landing hex and decides between claiming it and
        ' fighting for it.
        For i32 = 0 To TempList.Counter
            Data1 = TempList.Data1(i32)
            Data2 = TempList.Data2(i32)
            ' UnitIsVisible becomes True if any unit on the hex belongs to another regime, whether
            ' or not that unit can be seen.
            UnitIsVisible = False
            For Counter2 = 0 To game.Data.MapObj(0).HexObj(Data1, Data2).UnitCounter
                TargetUnit = game.Data.MapObj(0).HexObj(Data1, Data2).UnitList(Counter2)
                If game.Data.UnitObj(TargetUnit).Regime <> game.Data.Turn Then
                    UnitIsVisible = True
                End If
            Next
            ' Peaceful claim: the event map already shows the hex as the current turn's and only
            ' its own units stand there, so each own unit sets ownership and updates recon and
            ' zone of control from the hex.
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(Data1, Data2).Regime = game.Data.Turn And UnitIsVisible = False Then
                For Counter2 = 0 To game.Data.MapObj(0).HexObj(Data1, Data2).UnitCounter
                    TargetUnit = game.Data.MapObj(0).HexObj(Data1, Data2).UnitList(Counter2)
                    If game.Data.UnitObj(TargetUnit).Regime = game.Data.Turn Then
                        game.Data.MapObj(0).HexObj(Data1, Data2).Regime = game.Data.Turn
                        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, Data1, Data2, 0, game.Data.UnitObj(TargetUnit).Regime, TargetUnit, True, True, True, 0)
                    End If
                Next
            ElseIf game.HandyFunctionsObj.VisibleEnemyUnitsInHex(Data1, Data2, game.EditObj.EventMap, game.Data.Turn, True, False, False) = True Then
                ' RuleVar(111) is saved and, when C is 1 or more, set to 0.5 for this battle only;
                ' it is restored after EndBattle so later combats see the usual value.
                OrigUnitDen = game.Data.RuleVar(111)
                If C >= 1 Then
                    game.Data.RuleVar(111) = 0.5!
                End If
                game.TempCombat = New CombatClass(game, False)
                CoordB = New Coordinate
                CoordB.x = Data1
                CoordB.y = Data2
                game.EditObj.TempUnitList = New UnitList
                For Counter2 = 0 To game.Data.MapObj(0).HexObj(Data1, Data2).UnitCounter
                    TargetUnit = game.Data.MapObj(0).HexObj(Data1, Data2).UnitList(Counter2)
                    If game.Data.UnitObj(TargetUnit).Regime = game.Data.Turn Then
                        game.EditObj.TempUnitList.add(TargetUnit, -1, -1, -1)
                    End If
                Next
                OutNr &= "Battle ensued on " & Data1.ToString & "," & Data2.ToString & "." & vbNewLine
                ' Init, DoBattle and EndBattle run in that order on a fresh CombatClass, and the
                ' edit target hex is reset to -1 afterwards.
                game.TempCombat.Init(CoordB, 1, game.EditObj.TempUnitList, 31, False, False, False)
                game.TempCombat.DoBattle()
                game.TempCombat.EndBattle()
                game.EditObj.TargetX = -1
                game.EditObj.TargetY = -1
                game.Data.RuleVar(111) = OrigUnitDen
            Else
                For Counter2 = 0 To game.Data.MapObj(0).HexObj(Data1, Data2).UnitCounter
                    TargetUnit = game.Data.MapObj(0).HexObj(Data1, Data2).UnitList(Counter2)
                    If game.Data.UnitObj(TargetUnit).Regime = game.Data.Turn Then
                        game.Data.MapObj(0).HexObj(Data1, Data2).Regime = game.Data.Turn
                        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, Data1, Data2, 0, game.Data.UnitObj(TargetUnit).Regime, TargetUnit, True, True, True, 0)
                    End If
                Next
            End If
        Next i32

        ' This step runs only for an AI regime with RuleVar(706) above 0 and an OHQ placed in this
        ' call. A matrix marks each hex 1 if owned by the current turn and 2 otherwise, and the
        ' unit power matrix is computed.
        If game.Data.RuleVar(706) > 0 _
        And game.Data.RegimeObj(game.Data.Turn).AI = True Then
            If PlId > -1 Then
                TempMatrix3 = New AIMatrix(game.DC2AIObj)
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                            TempMatrix3.Value(x, y) = 1
                        Else
                            TempMatrix3.Value(x, y) = 2
                        End If
                    Next
                Next
                TempMatrix2 = game.DC2AIObj.SetMatrixUnitPower(False, False)
            End If
        End If

        ' Human regimes get a fuzzy ownership refresh after the moves; AI regimes skip it.
        If Not (game.Data.RegimeObj(game.Data.Turn).AI) Then
            game.HandyFunctionsObj.MakeFuzzyOwner(False, True, game.Data.Turn, False)
        End If
        ' SortString starts empty, so the posted text ends up being OutNr alone, the log of
        ' placements and battles.
        SortString = ""
        ShortString = ""
        SubString = ""
        D2 = -1
        SubString2 = ""
        If SortString.Length > 0 Then
            SortString += vbNewLine
        End If
        SortString += (OutNr)
        ' The message name and group are set before GenericAddMessage posts the summary to the
        ' current turn's regime.
        ExecSetMessageNameAndGroup("", 0, 1, 0, "")
        GenericAddMessage(game.Data.Turn, -1, -1, -1, (SortString), False)
    End Sub

End Class
