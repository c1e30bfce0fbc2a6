' Runs the start-of-turn pass for the regime at index game.Data.Turn. It resolves several
' string-list tables once at the top, then writes HQ links, Mirror flags, province unlocks, hex VP
' maps, per-regime position slots, trade steps, statistics and item stocks. The steps share
' game.Data and run in a fixed order. HQ links set early are read later by the round-one
' starting-item record. The VP map is zeroed and then rebuilt in three passes, and later passes
' override earlier ones. HQ repair, treasure and cargo use run only when the regime's column-1
' entry in table jk is 1, and statistics written to a table are read back from it in the same call
' to compute a virtus penalty.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' None of the parameters is read; the method works on game.Data for the regime at
    ''' game.Data.Turn and on the shared tables and slots it updates.
    ''' </summary>
    Public Sub ExecMakeStartTurn(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)

        Dim stemp As String = "SE_Data"

        Dim a As Integer, b As Integer, c As Integer, d As Integer, e As Integer, f As Integer, i As Integer
        Dim j As Integer, m As Integer, o As Integer, p As Integer, s As Integer, t As Integer
        Dim x As Integer, y As Integer, z As Integer, aa As Integer, ax As Single
        Dim ba As Integer, bb As Integer, bf As Integer
        Dim br As String, bs As String
        Dim bv As SimpleList
        Dim cc As Integer, cn As Integer, crew As Integer
        Dim cu As Integer, cv As Integer
        Dim db As Integer, df As Integer, dg As Integer
        Dim ek As Integer, ek2 As Integer
        Dim hs As Integer, hu As Integer, hx As Integer, hy As Integer
        Dim ic As Integer, ie As Integer
        Dim jy As Integer, jz As Integer
        Dim kf As Integer, mf As Integer
        Dim nx As Integer, ny As Integer
        Dim a2 As Integer, ar As Integer, aw1 As Integer

        Dim HistUnitID As Integer
        Dim loc As Integer

        Dim kk As Integer, sl As Integer, sprp As Integer, sl2 As Integer, sprp2 As Integer, sl3 As Integer
        Dim ProvRes As Integer, cm As Integer, cp As Integer, cs As Integer, ce As Integer, jk As Integer
        Dim cf As Integer, cg As Integer

        Dim info As Integer, arm As Integer, x2 As Integer, y2 As Integer, relcapacity As Integer
        Dim cargo As Integer, carmor As Integer, battle As Integer, demora As Integer
        Dim hc As Integer, x3 As Integer, regcode As Integer
        Dim relj As Integer, ak As Integer, akn As Integer, akm As Integer, am As Integer, relk As Integer
        Dim aj As Integer, aka As Integer, akc As Integer, ag As Integer, k As Integer, akk As Integer
        Dim akj As Integer, akh As Integer, akcs As Integer

        ' Each table is found by passing the library name and a fixed number to CheckStringlistID,
        ' then turning the result into an index into game.Data.StringListObj; the later reads and
        ' writes go through these indexes.
        sl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 123, 0, 0))
        sprp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 156, 0, 0))
        kk = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 242, 0, 0))
        sl2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 169, 0, 0))
        sprp2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 168, 0, 0))
        sl3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 236, 0, 0))
        ProvRes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 238, 0, 0))
        cm = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 241, 0, 0))

        cp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 160, 0, 0))
        cs = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stemp, 210, 0, 0))

        ce = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 273, 0, 0))

        jk = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 143, 0, 0))

        cf = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 148, 0, 0))
        cg = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 144, 0, 0))

        ' MapWidth and MapHeight are used as inclusive upper bounds in the hex loops below, so hex
        ' indexes run from 0 to df and from 0 to dg.
        df = game.Data.MapObj(0).MapWidth
        dg = game.Data.MapObj(0).MapHeight
        ' crew is the regime's id and keys the string-list rows, while game.Data.Turn is its index
        ' into RegimeObj and the value stored in hex and unit Regime fields; the two are kept
        ' apart throughout.
        crew = game.Data.RegimeObj(game.Data.Turn).id
        ' cn is column 1 of the jk row keyed by crew. The HQ block, treasure and cargo steps run
        ' only when it is 1, and the AI VP values below differ for cn >= 2.
        cn = Val(game.Data.StringListObj(jk).GetData(0, crew, 1))

        ' These three context rows (organisation 0, regime id, round) go into sl2 before any
        ' CheckLogicStringStart call, since those calls pass sl2's ID as their context table.
        game.Data.StringListObj(sl2).SetData(0, "ORGID", 1, 0, False)
        game.Data.StringListObj(sl2).SetData(0, "REGIMEID", 1, crew, False)
        game.Data.StringListObj(sl2).SetData(0, "ROUND", 1, game.Data.Round, False)

        If game.Data.Turn = 2 Then
            y = y
        End If

        ' RuleVar 38 and 925 are set to fixed values on every call, whatever they held before.
        game.Data.RuleVar(38) = 4

        game.Data.RuleVar(925) = 1

        hx = 0

        If cn = 1 Then

            ' Counts this regime's live, non-predefined historical units whose historical type is
            ' SHQ; hx holds that count for the test below.
            For a = 0 To game.Data.UnitCounter
                HistUnitID = game.Data.UnitObj(a).Historical
                If HistUnitID > -1 And game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = game.Data.Turn Then
                    If game.Data.HistoricalUnitObj(HistUnitID).Type = tHistUnitType.SHQ Then
                        hx += 1
                    End If

                End If
            Next a

            ' With no SHQ at all, one is created at the most populous owned location. Candidates
            ' are sl rows whose column 8 is crew and column 6 a positive location id, kept only if
            ' the hex still belongs to the current turn, weighted by the 'pop' value from cp.
            If hx = 0 Then
                bv = New SimpleList
                For a = 0 To game.Data.StringListObj(sl).Length
                    e = Val(game.Data.StringListObj(sl).Data(a, 6))
                    i = Val(game.Data.StringListObj(sl).Data(a, 8))

                    If i = crew And e > 0 Then
                        hx = game.HandyFunctionsObj.GetLocationByID(e)
                        If hx > -1 Then
                            If game.Data.MapObj(0).HexObj(game.Data.LocObj(hx).X, game.Data.LocObj(hx).Y).Regime = game.Data.Turn Then
                                m = Val(game.Data.StringListObj(cp).GetData2(0, e, 1, "pop", 2))
                                bv.Add(e, m, game.Data.LocObj(hx).X, game.Data.LocObj(hx).Y, 0, 0, 0, True, False)
                            End If
                        End If

                    End If
                Next a
                If bv.Counter > -1 Then
                    ' ReverseSort puts the highest weight first, so Data1(0) and Data2(0) are the
                    ' X and Y of the most populous location; with weights 300 and 120 the 300
                    ' location gets the new SHQ.
                    bv.ReverseSort()
                    ba = bv.Data1(0)
                    bb = bv.Data2(0)
                    Helper_AddShq(game.Data.Turn, ba, bb)
                End If
            End If

            'Find appropriate HQ
            For a = 0 To game.Data.StringListObj(sl).Length
                ' Second pass over the same sl rows: each owned listed location whose HQ is -1 is
                ' linked to the SHQ with the lowest predicted value from that location.
                e = Val(game.Data.StringListObj(sl).Data(a, 6))
                i = Val(game.Data.StringListObj(sl).Data(a, 8))

                If i = crew And e > 0 Then
                    hx = game.HandyFunctionsObj.GetLocationByID(e)
                    If hx > -1 Then
                        If game.Data.MapObj(0).HexObj(game.Data.LocObj(hx).X, game.Data.LocObj(hx).Y).Regime = game.Data.Turn Then
                            If game.Data.LocObj(hx).HQ = -1 Then
                                bv = New SimpleList
                                ' The prediction runs from the location's hex; the loop below
                                ' reads game.EditObj.TempValue(0) at each SHQ's position, so the
                                ' values it compares come from this call.
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 8, 0, 200, game.Data.LocObj(hx).X, game.Data.LocObj(hx).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                                For b = 0 To game.Data.UnitCounter
                                    HistUnitID = game.Data.UnitObj(b).Historical
                                    If HistUnitID > -1 And game.Data.UnitObj(b).PreDef = -1 And game.Data.UnitObj(b).Regime = game.Data.Turn Then
                                        If game.Data.HistoricalUnitObj(HistUnitID).Type = tHistUnitType.SHQ Then

                                            bv.Add(b, game.EditObj.TempValue(0).Value(game.Data.UnitObj(b).X, game.Data.UnitObj(b).Y), 0, 0, 0, 0, 0, True, False)

                                        End If
                                    End If
                                Next b

                                If bv.Counter > -1 Then
                                    ' After Sort, Id(0) is the SHQ with the smallest weight; with
                                    ' values 40 and 95 the unit at 40 becomes the location's HQ.
                                    ' An empty list leaves HQ at -1.
                                    bv.Sort()
                                    b = bv.Id(0)
                                    game.Data.LocObj(hx).HQ = b
                                End If

                            End If
                        End If
                    End If

                End If
            Next a

            'now find hqs for units
            For b = 0 To game.Data.UnitCounter
                ' Third pass: each non-SHQ unit of this regime with HQ = -1 is linked to the SHQ
                ' with the lowest predicted value from the unit's own hex, using the same
                ' prediction and sort as above. Units that already have an HQ keep it.
                HistUnitID = game.Data.UnitObj(b).Historical
                If HistUnitID > -1 And game.Data.UnitObj(b).PreDef = -1 And game.Data.UnitObj(b).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(b).HQ = -1 Then
                        If game.Data.HistoricalUnitObj(HistUnitID).Type <> tHistUnitType.SHQ Then

                            bv = New SimpleList
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 8, 0, 200, game.Data.UnitObj(b).X, game.Data.UnitObj(b).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                            For a = 0 To game.Data.UnitCounter
                                x = game.Data.UnitObj(a).Historical
                                If x > -1 And game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = game.Data.Turn Then
                                    If game.Data.HistoricalUnitObj(x).Type = tHistUnitType.SHQ Then

                                        bv.Add(a, game.EditObj.TempValue(0).Value(game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y), 0, 0, 0, 0, 0, True, False)

                                    End If
                                End If
                            Next a

                            If bv.Counter > -1 Then
                                bv.Sort()
                                a = bv.Id(0)
                                game.Data.UnitObj(b).HQ = a
                            End If
                        End If
                    End If
                End If
            Next b

        End If 'Ai

        ' Mirror is cleared for every regime, then set for each other regime whose relation entry
        ' in the current regime is 0; the current regime itself always ends up False.
        For j = 1 To game.Data.RegimeCounter
            game.Data.RegimeObj(j).Mirror = False
            If game.Data.Turn <> j Then
                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(j) = 0 Then
                    game.Data.RegimeObj(j).Mirror = True
                End If
            End If
        Next j

        cs = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stemp, 210, 0, 0))

        ' The regime's 'bp' value in cs is read and then zeroed, so it starts every turn at 0.
        t = Val(game.Data.StringListObj(cs).GetData2(0, crew, 1, "bp", 2))
        game.Data.StringListObj(cs).SetData2(0, crew, 1, "bp", 2, 0, False)

        Helper_ClearMaximizationPoints()

        If game.Data.Turn = 7 Then
            hx = hx
        End If


        ' Province results: an sl3 row with column 7 = 0 and no (province, regime) row in ProvRes
        ' yet is unlocked when its column-5 logic string is empty or CheckLogicStringStart returns
        ' a positive value.
        For a = 0 To game.Data.StringListObj(sl3).Length
            p = Val(game.Data.StringListObj(sl3).Data(a, 0))
            bs = game.Data.StringListObj(sl3).Data(a, 5)
            c = Val(game.Data.StringListObj(sl3).Data(a, 7))
            m = Val(game.Data.StringListObj(sl3).Data(a, 3))
            d = Val(game.Data.StringListObj(sl3).Data(a, 11))
            z = Val(game.Data.StringListObj(sl3).Data(a, 10))

            If p >= 1240 And p < 1242 Then
                p = p
            End If

            If c = 0 Then
                If game.Data.StringListObj(ProvRes).FindValue2(0, CStr(p), 1, CStr(crew)) = False Then
                    hx = 1
                    If bs.Length > 0 Then hx = CheckLogicStringStart(game.Data.StringListObj(sprp2).ID, game.Data.StringListObj(sl2).ID, bs, 0, Nothing)

                    If hx > 0 Then

                        'DIRECT
                        If d = 0 Then

                            ' Column 11 of the sl3 row sets the fifth ProvRes field: 0 writes 1
                            ' (direct), any other value writes 0 (indirect). The third field is 1
                            ' and the fourth is 0 in both cases.
                            game.Data.StringListObj(ProvRes).AddRowWithData(CStr(p), CStr(crew), CStr(1), CStr(0), CStr(1), CStr(0), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            'INDIRECT
                            game.Data.StringListObj(ProvRes).AddRowWithData(CStr(p), CStr(crew), CStr(1), CStr(0), CStr(0), CStr(0), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If

                        ' After a row is unlocked, every other sl3 row with the same column-3
                        ' value is unlocked too if it passes its own logic string. Column 7 is not
                        ' tested in this inner pass.
                        For b = 0 To game.Data.StringListObj(sl3).Length
                            e = Val(game.Data.StringListObj(sl3).Data(b, 0))
                            o = Val(game.Data.StringListObj(sl3).Data(b, 3))
                            bs = game.Data.StringListObj(sl3).Data(b, 5)
                            f = Val(game.Data.StringListObj(sl3).Data(b, 7))
                            s = Val(game.Data.StringListObj(sl3).Data(b, 11))
                            cc = Val(game.Data.StringListObj(sl3).Data(b, 10))
                            ' e <> p skips the row that started the pass. The FindValue2 check
                            ' stops a province from getting a second row for this regime when
                            ' several rows share the group.
                            If m = o And e <> p Then
                                If game.Data.StringListObj(ProvRes).FindValue2(0, CStr(e), 1, CStr(crew)) = False Then
                                    a2 = 1

                                    If bs.Length > 0 Then a2 = CheckLogicStringStart(game.Data.StringListObj(sprp2).ID, game.Data.StringListObj(sl2).ID, bs, 0, Nothing)

                                    If a2 > 0 Then
                                        If s = 0 Then
                                            'DIRECT
                                            game.Data.StringListObj(ProvRes).AddRowWithData(CStr(e), CStr(crew), CStr(1), CStr(0), CStr(1), CStr(0), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        Else
                                            'INDIRECT
                                            game.Data.StringListObj(ProvRes).AddRowWithData(CStr(e), CStr(crew), CStr(1), CStr(0), CStr(0), CStr(0), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                        End If
                                    End If

                                End If
                            End If
                        Next b
                    End If
                End If
            End If

        Next a

        ' VP and this regime's AIVP layer 0 are zeroed across the whole map before the passes
        ' below set and add to them, so each call rebuilds both from scratch.
        For a = 0 To df
            For b = 0 To dg
                game.Data.MapObj(0).HexObj(a, b).VP = 0
                game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(a, b) = 0
            Next b
        Next a

        ' These are the defaults for regimes not flagged AI. cu is the VP for otherwise empty
        ' locations and cv for listed locations. x is for a listed location that matches its
        ' owner's column-12 entry in jk. ek and ek2 are for the freefolk and perk hexes.
        cu = 1
        cv = 5
        x = 5

        ek = 1
        ek2 = 1


        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            ' AI regimes get higher values. With cn >= 2, a plain location is worth 4 and freefolk
            ' hexes 4. Otherwise a plain location is worth 3 and freefolk hexes 1; perk hexes are
            ' 2 in both cases.
            If cn >= 2 Then
                cu = 4
                cv = 15
                x = 20


                ek2 = 2
                ek = 4
            Else
                cu = 3
                cv = 15
                x = 20

                ek = 1
                ek2 = 2
            End If
        End If

        'calc the free loc vp
        nx = DrawMod.TGame.Data.FindLibVar("freefolk", stemp)
        ny = DrawMod.TGame.Data.FindLibVar("perk", stemp)
        For a = 0 To game.Data.MapObj(0).MapWidth
            For b = 0 To game.Data.MapObj(0).MapHeight
                ' A hex with a positive freefolk value gets VP ek, and one with a positive perk
                ' value gets ek2. A hex with both ends at ek2 because that assignment comes
                ' second, while AIVP is raised once for each.
                hx = DrawMod.TGame.Data.MapObj(0).HexObj(a, b).GetHexLibVarValue(nx)
                hy = DrawMod.TGame.Data.MapObj(0).HexObj(a, b).GetHexLibVarValue(ny)
                If hx > 0 Then
                    game.Data.MapObj(0).HexObj(a, b).VP = ek
                    game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(a, b) += 1
                End If
                If hy > 0 Then
                    game.Data.MapObj(0).HexObj(a, b).VP = ek2
                    game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(a, b) += 1
                End If

            Next b
        Next a

        'calc the unowned loc vp
        For a = 0 To df
            For b = 0 To dg
                ' Only location hexes with VP still below 1 get cu, so this pass never lowers the
                ' values set above. For an AI regime with cn = 1, an ordinary location gets 3
                ' while a freefolk location keeps 1.
                If game.Data.MapObj(0).HexObj(a, b).Location > -1 And game.Data.MapObj(0).HexObj(a, b).VP < 1 Then
                    game.Data.MapObj(0).HexObj(a, b).VP = cu
                    game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(a, b) += 1
                End If

            Next b
        Next a

        For a = 0 To game.Data.StringListObj(sl).Length
            ' Listed locations (column 6 location id, column 8 owner regime id, owner > 0)
            ' override earlier passes. They get cv, or x when the location equals the owner's
            ' column-12 entry in jk and the owner's column 1 there is 1, and their AIVP rises by
            ' 10.
            hx = Val(game.Data.StringListObj(sl).Data(a, 6))

            hy = Val(game.Data.StringListObj(sl).Data(a, 8))

            If hy > 0 Then
                ic = Val(game.Data.StringListObj(jk).GetData(0, hy, 12))
                ie = Val(game.Data.StringListObj(jk).GetData(0, hy, 1))
                If hx > 0 Then
                    loc = game.HandyFunctionsObj.GetLocationByID(hx)
                    If loc > -1 Then
                        ba = game.Data.LocObj(loc).X
                        bb = game.Data.LocObj(loc).Y

                        game.Data.MapObj(0).HexObj(ba, bb).VP = cv

                        If ic = hx And ie = 1 Then
                            game.Data.MapObj(0).HexObj(ba, bb).VP = x
                        End If

                        game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(ba, bb) += 10
                    End If
                End If

            End If
        Next a

        ' Slots 10 to 26 are cleared for the current regime only. Below, each regime gets up to
        ' four position blocks: X at 10+4n, Y at 11+4n and a flag at 13+4n, for n = 0 to 3; slot
        ' 12+4n is not written.
        For a = 10 To 26
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(a) = 0
        Next a
        game.Data.RuleVar(148) = 10
        game.Data.RuleVar(149) = 5


        If game.Data.Turn = 14 Then
            a = a
        End If

        For aa = 1 To game.Data.RegimeCounter

            ' db counts positions found, starting at -1. Only the first four (db 0 to 3) are
            ' stored; later finds still raise db but are dropped.
            db = -1

            ' First choice is the position of each of this regime's placed (X > -1),
            ' non-predefined SHQ units.
            For a = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(a).Regime = aa Then
                    y = game.Data.UnitObj(a).Historical
                    If y > -1 And game.Data.UnitObj(a).X > -1 And game.Data.UnitObj(a).PreDef = -1 Then
                        If game.Data.HistoricalUnitObj(y).Type = tHistUnitType.SHQ Then
                            db += 1
                            If db <= 3 Then
                                game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 0) = game.Data.UnitObj(a).X
                                game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 1) = game.Data.UnitObj(a).Y
                                game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 3) = 1
                            End If
                        End If
                    End If
                End If
            Next a

            ' Fallback when no SHQ was found: sl locations listed for this regime's id that
            ' resolve to a location, whether or not the regime still owns that hex.
            If db = -1 Then
                For a = 0 To game.Data.StringListObj(sl).Length
                    If CInt(Val(game.Data.StringListObj(sl).Data(a, 8))) = game.Data.RegimeObj(aa).id Then
                        e = Val(game.Data.StringListObj(sl).Data(a, 6))
                        If e > 0 Then
                            e = game.HandyFunctionsObj.GetLocationByID(e)
                            If e > -1 Then
                                db += 1
                                If db <= 3 Then
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 0) = game.Data.LocObj(e).X
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 1) = game.Data.LocObj(e).Y
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 3) = 1
                                End If
                            End If
                        End If
                    End If
                Next a

            End If
            ' Second fallback: the raw coordinates in sl columns 10 and 11 of the regime's rows.
            ' They are used only when both are non-negative and the hex belongs to the regime.
            If db = -1 Then

                For a = 0 To game.Data.StringListObj(sl).Length
                    If CInt(Val(game.Data.StringListObj(sl).Data(a, 8))) = game.Data.RegimeObj(aa).id Then
                        e = Val(game.Data.StringListObj(sl).Data(a, 10))
                        f = Val(game.Data.StringListObj(sl).Data(a, 11))

                        If e >= 0 And f >= 0 Then
                            If game.Data.MapObj(0).HexObj(e, f).Regime = aa Then
                                db += 1
                                If db <= 3 Then
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 0) = e
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 1) = f
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 3) = 1
                                End If
                            End If
                        End If
                    End If

                Next a

            End If

            ic = Val(game.Data.StringListObj(jk).GetData(0, game.Data.RegimeObj(aa).id, 1))

            ' When the regime's jk column 1 is 2 or 3 and still nothing was found, any placed,
            ' non-predefined historical unit of the regime provides a position.
            If ic = 3 Or ic = 2 Then
                If db = -1 Then

                    For a = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(a).Regime = aa Then
                            y = game.Data.UnitObj(a).Historical
                            If y > -1 And game.Data.UnitObj(a).X > -1 And game.Data.UnitObj(a).PreDef = -1 Then
                                db += 1
                                If db <= 3 Then
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 0) = game.Data.UnitObj(a).X
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 1) = game.Data.UnitObj(a).Y
                                    game.Data.RegimeObj(aa).RegimeSlot(10 + db * 4 + 3) = 1
                                End If
                            End If
                        End If
                    Next a

                End If
            End If

            ' Blocks after the last one found are set to -1, so no block keeps coordinates from an
            ' earlier call. For example, db = 1 fills blocks 0 and 1 and blanks slots 18, 19, 21,
            ' 22, 23 and 25.
            If db <= 2 Then
                For i = db + 1 To 3
                    game.Data.RegimeObj(aa).RegimeSlot(10 + i * 4 + 0) = -1
                    game.Data.RegimeObj(aa).RegimeSlot(10 + i * 4 + 1) = -1
                    game.Data.RegimeObj(aa).RegimeSlot(10 + i * 4 + 3) = -1
                Next i

            End If

        Next aa


        ResetSleep()

        If game.Data.Turn = 16 Then
            hx = hx
        End If

        ' The trade start step runs once, or twice in round 1 when Helper_NavyEnabled is true; the
        ' reserve shop and new prices follow it.
        TradeStartTurn()
        If game.Data.Round = 1 And game.EventRelatedObj.Helper_NavyEnabled() = True Then
            TradeStartTurn()
        End If


        TradeReserveShop()
        TradeNewPrices()


        'Starting Items
        If game.Data.Round = 1 Then

            ' In round 1, the items of each owned listed location's HQ are written to mf as rows
            ' of historical unit id, regime id, item id and weight. Items with weight 0 or less
            ' are skipped, and only locations whose HQ was set earlier contribute.
            mf = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stemp, 284, 0, 0))

            For a = 0 To game.Data.StringListObj(sl).Length
                e = Val(game.Data.StringListObj(sl).Data(a, 6))
                i = Val(game.Data.StringListObj(sl).Data(a, 8))
                If i = crew And e > 0 Then
                    hx = game.HandyFunctionsObj.GetLocationByID(e)
                    If hx > -1 Then
                        If game.Data.MapObj(0).HexObj(game.Data.LocObj(hx).X, game.Data.LocObj(hx).Y).Regime = game.Data.Turn Then
                            hy = game.Data.LocObj(hx).HQ
                            If hy > -1 Then
                                ic = game.Data.UnitObj(hy).Historical
                                If ic > -1 Then
                                    ie = game.Data.HistoricalUnitObj(ic).ID
                                    If IsNothing(game.Data.UnitObj(hy).items) = False Then
                                        For b = 0 To game.Data.UnitObj(hy).items.list.Counter
                                            If game.Data.UnitObj(hy).items.list.Weight(b) > 0 Then
                                                game.Data.StringListObj(mf).AddRowWithData(CStr(ie), CStr(crew), CStr(game.Data.UnitObj(hy).items.list.Id(b)), CStr(game.Data.UnitObj(hy).items.list.Weight(b)), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                        Next b
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next a
        End If

        hu = 0
        i = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 292, 0, 0))
        ' SLoss is summed over its first dimension for the previous round (round 0 when Round is
        ' 1) and multiplied by 100. When the result is positive, it is stored in table i under
        ' this regime and the current round.
        For b = 0 To game.Data.RegimeObj(game.Data.Turn).SLoss.GetUpperBound(0)
            hu += game.Data.RegimeObj(game.Data.Turn).SLoss(b, Math.Max(0, game.Data.Round - 1))
        Next b

        hu = hu * 100 '% value
        hx = Val(game.Data.StringListObj(i).GetData4(0, "Casualties", 1, CStr(game.Data.Turn), 2, "Casualties", 3, CStr(game.Data.Round), 4))
        hx = hu
        If hx > 0 Then
            game.Data.StringListObj(i).SetData4(0, "Casualties", 1, CStr(game.Data.Turn), 2, "Casualties", 3, CStr(game.Data.Round), 4, hx, True)
        End If

        ' For a regime not flagged AI, with politics enabled, kills are stored the same way. Then
        ' a trailing window of the stored casualty and kill values is summed to judge the
        ' loss-to-kill ratio.
        If Helper_PolticsEnabled() = True And game.Data.RegimeObj(game.Data.Turn).AI = False Then
            hs = 0
            For b = 0 To game.Data.RegimeObj(game.Data.Turn).SKills.GetUpperBound(0)
                hs += game.Data.RegimeObj(game.Data.Turn).SKills(b, Math.Max(0, game.Data.Round - 1))
            Next b

            hs = hs * 100 '% value
            hx = Val(game.Data.StringListObj(i).GetData4(0, "Kills", 1, CStr(game.Data.Turn), 2, "Kills", 3, CStr(game.Data.Round), 4))
            hx = hs
            If hx > 0 Then
                game.Data.StringListObj(i).SetData4(0, "Kills", 1, CStr(game.Data.Turn), 2, "Kills", 3, CStr(game.Data.Round), 4, hx, True)
            End If
            hs = 0
            hu = 0
            ic = 0


            ' The window runs from Round-20 to Round and skips round numbers below 1, so ic is at
            ' most 21 and equals Round during the first 20 rounds.
            For b = game.Data.Round - 20 To game.Data.Round
                If b > 0 Then
                    ic += 1
                    hu += CInt(Val(game.Data.StringListObj(i).GetData4(0, "Casualties", 1, CStr(game.Data.Turn), 2, "Casualties", 3, CStr(b), 4)))
                    hs += CInt(Val(game.Data.StringListObj(i).GetData4(0, "Kills", 1, CStr(game.Data.Turn), 2, "Kills", 3, CStr(b), 4)))
                End If

            Next b

            If hu > 0 And ic > 0 Then

                'bad loss to kill report
                ax = hu / Math.Max(hs, 100)
                ' ax divides casualties by kills, with kills floored at 100. The penalty jy steps
                ' through 0, 5, 10, 15 and 20 at ratio thresholds 1.5, 2.5, 4 and 6.
                jy = 0
                If ax < 1.5 Then
                ElseIf ax < 2.5 Then
                    jy = 5
                ElseIf ax < 4 Then
                    jy = 10
                ElseIf ax < 6 Then
                    jy = 15
                Else
                    jy = 20
                End If

                ' The penalty shrinks for short windows and small losses, and each Integer
                ' assignment rounds to even. With ax = 3 (penalty 10), ic = 10 gives 10*10/20 = 5;
                ' hu = 2000 then gives 5*2000/4000 = 2.5, which becomes 2.
                If ic < 20 Then
                    jy = jy * ic / 20
                End If
                If hu < 4000 Then
                    jy = jy * hu / 4000
                End If

                ' The penalty is subtracted from this regime's 'virtus' in cs, and the result is
                ' floored at 0.
                bf = Val(game.Data.StringListObj(cs).GetData2(0, crew, 1, "virtus", 2))

                bf -= jy
                If 0 > bf Then
                    bf = 0
                End If
                game.Data.StringListObj(cs).SetData2(0, crew, 1, "virtus", 2, bf, False)

                If jy > 0 Then
                    ' A report row goes to table jz, showing the penalty divided by 10; jy = 15
                    ' with ax = 4.8 reads '-1.5 Virtus ... (4.8).'
                    jz = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 372, 0, 0))
                    br = "-" & CStr(System.Math.Round((jy / 10), 1)) & " Virtus for depressing loss:kill ratio (" & CStr(System.Math.Round(ax, 1)) & ")."

                    game.Data.StringListObj(jz).AddRowWithData(CStr(crew), "5", br, CStr(0), "16", CStr(-jy), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If


            End If


        End If

        If cn = 1 Then
            FindTreasure()
        End If


        If cn = 1 Then

            kf = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stemp, 187, 0, 0))

            ' These are consecutive SFTypeVar indexes starting at RuleVar itemClassSetup. They
            ' form three class/amount pairs, (+5, +9), (+2, +8) and (+0, +7), and each pair is
            ' checked for class 15.
            info = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 5
            arm = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 9
            x2 = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 0
            y2 = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 7
            relcapacity = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 2
            cargo = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 8
            carmor = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 6
            battle = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 1
            demora = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 3

            hc = 7

            x3 = 1

            regcode = game.Data.RegimeObj(game.Data.Turn).id
            relj = 0
            ak = 0
            akn = 0 'cargo weight available
            akm = 0 'space available
            akn = 0
            akm = 0
            am = 100
            relk = 100
            If game.Data.Turn = 2 Then
                y = y
            End If
            ' The cargo step runs only when the numeric value of game.Data.Designer is at least
            ' 188.
            If CintVal(game.Data.Designer) >= 188 Then
                For y = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(y).Regime = game.Data.Turn And game.Data.UnitObj(y).Historical > -1 And game.Data.UnitObj(y).PreDef = -1 Then

                        aj = y

                        ' A unit is processed only when this kf value, looked up with 128 and the
                        ' regime id, is below 100. aka is then reused for the remainder of akc
                        ' divided by 10.
                        aka = Val(game.Data.StringListObj(kf).GetData2(0, 128, 1, regcode, 2))
                        If aka < 100 Then
                            akc = 0
                            For ag = 0 To game.Data.UnitObj(aj).SFCount
                                k = game.Data.UnitObj(aj).SFList(ag)
                                akk = game.Data.SFObj(k).Type

                                ' Only subformations whose SFTypeVar 79 is below 1 count. For each
                                ' pair whose class value is 15, the per-unit amount times Qty is
                                ' added to akc.
                                If game.Data.SFTypeObj(akk).SFTypeVar(79) < 1 Then 'not a vehicle

                                    m = game.Data.SFObj(k).Qty
                                    ar = game.Data.SFTypeObj(akk).SFTypeVar(info)
                                    aw1 = game.Data.SFTypeObj(akk).SFTypeVar(arm) * m
                                    If ar = 15 Then 'cargo 
                                        akc += aw1
                                    End If

                                    ar = game.Data.SFTypeObj(akk).SFTypeVar(relcapacity)
                                    aw1 = game.Data.SFTypeObj(akk).SFTypeVar(cargo) * m
                                    If ar = 15 Then 'cargo 
                                        akc += aw1
                                    End If


                                    ar = game.Data.SFTypeObj(akk).SFTypeVar(x2)
                                    aw1 = game.Data.SFTypeObj(akk).SFTypeVar(y2) * m
                                    If ar = 15 Then 'cargo 
                                        akc += aw1
                                    End If

                                End If

                            Next ag


                            If akc > 0 Then
                                ' akc is split into whole tens plus a chance of one more. For akc
                                ' = 23, 2 are used, plus 1 when Next(1, 11) returns 1 or 2, which
                                ' gives 2-in-10 odds.
                                akj = Math.Floor(akc / 10)
                                aka = akc - (akj * 10)
                                akh = akj
                                If DrawMod.RandyNumber.Next(1, 11) < aka Then akh += 1

                                If IsNothing(game.Data.UnitObj(aj).items) = False Then
                                    ' The unit's current weight for item 15 minus the amount used
                                    ' is passed to Add for item 15. No floor is applied, so akcs
                                    ' can be negative.
                                    akcs = game.Data.UnitObj(aj).items.list.FindWeight(15, -1, -1, -1, -1, -1)
                                    akcs -= akh
                                    game.Data.UnitObj(aj).items.list.Add(15, akcs, 0, 0, 0, 0, 0, True, False)
                                End If

                            End If
                        End If
                    End If
                Next y
            End If


        End If
    End Sub


End Class
