' Prepares the map and unit highlighting for picking the target of the action card in the current
' regime's active card slot. The card's row in list nb gives a tag number and a selection mode,
' and each mode walks its own kind of candidate. For each candidate it writes variables into the
' name/value list ne and evaluates every condition row of list c4 carrying the card's tag through
' CheckLogicStringStart. Results go into shared state read elsewhere: AreaCode(0) of hexes marks
' selectable regimes or zones, TempString2 holds failure text per hex, TempUnitSelectable flags
' units, and tempOtherTest/tempOtherTestText hold per-index flags and messages. Because conditions
' read ne, each candidate's variables must be written before its evaluation.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' The card row's column 7 picks the mode g. Mode 0 checks the card's conditions once with no
    ''' candidate, 4 walks rows of list na, 3 walks HQ units, 5 walks non-HQ units, 1 walks other
    ''' regimes and 2 walks map zones. A g value outside these leaves only the cleared map and unit
    ''' flags.
    ''' </summary>
    Sub Hardcoded_Gui_CardMapSelect(ByVal feedback As Integer)
        Dim tid As String = "SE_Data"
        Dim c As Integer
        ' regimeid is the id of the regime whose turn it is, which differs from its index
        ' game.Data.turn; string lists are keyed by the id, while RegimeObj, RegimeRel, ea, errr
        ' and Hex.Regime use the index.
        Dim regimeid As Integer = game.Data.RegimeObj(game.Data.turn).id
        Dim tregimeid As Integer
        Dim ttext As String
        Dim terror As String
        Dim efileid As Integer
        Dim etargetCharCode As Integer
        Dim emayself As Integer
        Dim emod As Integer
        Dim p As Integer
        Dim er As Integer
        Dim ea As Boolean()
        Dim errr As String()
        Dim na As Integer
        Dim nb As Integer
        Dim nc As Integer
        Dim ne As Integer
        Dim nf As Integer
        Dim ng As Integer
        Dim nm As String
        Dim np As String
        Dim nv As Integer
        Dim nx As Integer
        Dim nam As Integer
        Dim ngl As Integer
        Dim nhi As Integer
        Dim nio As Integer
        Dim nlo As Integer
        Dim npo As Integer
        Dim ro As Integer
        Dim c1 As Integer
        Dim c2 As Integer
        Dim c3 As Integer
        Dim c4 As Integer
        Dim h As Integer
        Dim s As Integer
        Dim g As Integer
        Dim i As Integer
        Dim abba As Integer
        Dim tt As String
        Dim q As Integer
        Dim tq As String
        Dim obihid As Integer
        Dim hq As Integer
        Dim tu As UnitClass
        Dim etargetHisID As Integer
        Dim u As Integer
        Dim cval As String
        Dim okCond As Boolean
        Dim sle As Integer
        Dim z As Integer
        Dim e As Integer
        Dim tempValue As Integer
        Dim r As Integer
        Dim found As Boolean
        Dim targetid As Integer
        Dim targetregime As Integer
        Dim targetmajor As Integer
        Dim terrainstrid As String
        Dim bgcolor As Object
        Dim lorgid As Integer
        Dim echarid As Integer
        Dim count2a As Integer, count2b As Integer
        Dim mainregime As Integer
        Dim subcultureid As Integer
        Dim tmp0 As Integer


        ' Each list is resolved in two steps: CheckStringlistID maps a numbered SE_Data entry to a
        ' stringlist ID, and GetStringListByID turns that ID into the index into StringListObj
        ' used by every later access.
        nam = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 210, 0, 0))
        ngl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 204, 0, 0))
        na = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 196, 0, 0))
        lorgid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 123, 0, 0))
        nhi = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 184, 0, 0))
        nio = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 188, 0, 0))
        nb = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 277, 0, 0))
        nc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 276, 0, 0))
        nam = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 210, 0, 0))
        ne = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 169, 0, 0))
        nf = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 168, 0, 0))
        ' c1 is read by regime id: column 1 is compared with 1 and 2 and written as TARGETMAJOR,
        ' column 2 gives the culture key, and column 13 gives TARGETREGIMEAIID.
        c1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tid, 143, 0, 0))
        c2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 275, 0, 0))
        c3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 288, 0, 0))
        c4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 345, 0, 0))

        ' The slot DoCardSlot holds an index into ActionCardObj; that card's TempVar0 is the key
        ' matched against column 0 of list nb.
        tempValue = game.Data.RegimeObj(game.Data.turn).ActionCard(game.EditObj.DoCardSlot)
        e = game.Data.ActionCardObj(tempValue).TempVar0

        ReDim ea(game.Data.RegimeCounter)
        r = game.Data.StringListObj(nb).FindRow(0, e)

        ' The card row is read by column position; column 0 becomes the tag abba used to pick
        ' condition rows, column 5 the key ro used in mode 1, and column 7 the mode g.
        abba = Val(game.Data.StringListObj(nb).Data(r, 0))
        tq = game.Data.StringListObj(nb).Data(r, 1)
        q = Val(game.Data.StringListObj(nb).Data(r, 2))
        p = Val(game.Data.StringListObj(nb).Data(r, 3))
        terror = game.Data.StringListObj(nb).Data(r, 4)
        ro = Val(game.Data.StringListObj(nb).Data(r, 5))
        ttext = game.Data.StringListObj(nb).Data(r, 6)
        g = Val(game.Data.StringListObj(nb).Data(r, 7))
        nm = game.Data.StringListObj(nb).Data(r, 8)
        np = game.Data.StringListObj(nb).Data(r, 9)
        c = Val(game.Data.StringListObj(nb).Data(r, 10))

        ' ne is a name/value table, name in column 0 and value in column 1, that the logic strings
        ' read; both the current and the source regime are set to the player's own id.
        game.Data.StringListObj(ne).SetData(0, "REGIMEID", 1, regimeid, True)

        game.Data.StringListObj(ne).SetData(0, "SOURCEREGIMEID", 1, regimeid, True)
        game.Data.StringListObj(ne).SetData(0, "ROUND", 1, game.Data.Round, True)

        ' Resets the per-hex text layer; hexes that receive no message below keep the empty
        ' string.
        game.HandyFunctionsObj.RedimTempString2("")

        Dim l As Integer
        Dim u1 As Integer
        Dim tb As String
        Dim clearing As Integer
        ReDim errr(game.Data.RegimeCounter)


        ' tanic keeps one failure message per zone id and is sized by the highest column 0 value
        ' of list lorgid, so any zone id stored on a hex must not exceed that value or the zone
        ' arrays overflow.
        Dim maxid As Integer = game.Data.StringListObj(lorgid).GetHighestValue(0, False)
        Dim tanic(maxid) As String
        Dim ra As String
        Dim rb As Integer
        Dim rc As Integer
        Dim rd As Integer
        Dim regimeF As Integer

        Dim re As Boolean
        Dim rf As Integer
        Dim rg As Boolean
        Dim rh As String
        Dim ri As Integer
        Dim rj As Integer
        Dim rk As Boolean
        Dim rm As String
        Dim rn As Integer
        Dim rq As Integer
        Dim rr As Boolean
        Dim rs As String
        Dim rt As Boolean
        Dim ru As Integer

        Dim regimeallowed() As Boolean
        Dim regimeselectable() As Boolean
        Dim rx As Integer
        Dim ry As Integer
        Dim rz As Boolean
        Dim sa As Integer
        Dim sb As Integer
        Dim sc As Integer
        Dim sl As Integer, sm As Integer
        Dim sc1 As Boolean
        Dim allowedCond As Boolean
        Dim tc1 As Boolean
        Dim xc As Integer
        Dim tmpc As String


        'Clear zones
        For l = 0 To game.Data.MapObj(0).MapWidth
            For u1 = 0 To game.Data.MapObj(0).MapHeight
                ' AreaCode(0) is the highlight layer, where 1 marks a hex as selectable; every
                ' mode starts from an unhighlighted map.
                game.Data.MapObj(0).HexObj(l, u1).AreaCode(0) = 0
            Next
        Next

        'clear unitselectable
        For p = 0 To game.Data.UnitCounter
            game.Data.UnitObj(p).TempUnitSelectable = False
        Next

        ' Mode 0 has a single result slot: tempOtherTest(1) becomes 1 when all tagged conditions
        ' pass, otherwise tempOtherTestText(1) receives the message of the first failing row.
        If g = 0 Then
            game.EditObj.tempOtherTest = New Integer(1) {}
            game.EditObj.tempOtherTestText = New String(1) {}
            game.EditObj.tempOtherTest(0) = 0
            game.EditObj.tempOtherTestText(0) = ""
            okCond = True
            ' The brackets make tag matching exact: with abba = 12 the tag is "[12]", so a
            ' condition row whose column 0 reads "[3][12]" applies, while a card with abba = 1
            ' searches for "[1]", which that row does not contain.
            tt = "[" & abba.ToString & "]"
            For c = 0 To game.Data.StringListObj(c4).Length
                ' A condition row holds a logic string in column 1, the failure message in column
                ' 2 and the expected result in column 3. An empty logic string counts as result 1,
                ' so such a row passes only when it expects 1. The loop stops at the first
                ' mismatch, keeping one message.
                If InStr(game.Data.StringListObj(c4).Data(c, 0), tt) > 0 Then
                    tempValue = 0
                    terrainstrid = game.Data.StringListObj(c4).Data(c, 1)
                    cval = game.Data.StringListObj(c4).Data(c, 2)
                    emod = Val(game.Data.StringListObj(c4).Data(c, 3))
                    If terrainstrid.Length > 0 Then
                        ' The logic string is evaluated against list nf and the variables
                        ' currently in ne, so it sees whatever candidate was written last.
                        tempValue = CheckLogicStringStart(game.Data.StringListObj(nf).ID, game.Data.StringListObj(ne).ID, terrainstrid, 0, Nothing)
                    Else
                        tempValue = 1
                    End If
                    If tempValue <> emod Then
                        game.EditObj.tempOtherTestText(1) = cval
                        okCond = False
                        Exit For
                    End If
                End If
            Next
            If okCond Then
                game.EditObj.tempOtherTest(1) = 1
            End If
        End If

        ' Mode 4 takes rows of list na whose column 5 equals the current regime id and writes
        ' column 0 as TARGETCHARID. Results are indexed by the row number p, with 1 meaning the
        ' row passed; the arrays get ten spare slots beyond the last row.
        If g = 4 Then
            c = game.Data.StringListObj(na).Length + 10
            game.EditObj.tempOtherTest = New Integer(c) {}
            game.EditObj.tempOtherTestText = New String(c) {}
            For p = 0 To c
                game.EditObj.tempOtherTest(p) = 0
                game.EditObj.tempOtherTestText(p) = ""
            Next
            ' The current TARGETREGIMEID is saved because with politics enabled each candidate
            ' overwrites it, and it is written back after the loop.
            ri = Val(game.Data.StringListObj(ne).GetData(0, "TARGETREGIMEID", 1))
            For p = 0 To game.Data.StringListObj(na).Length
                h = Val(game.Data.StringListObj(na).Data(p, 0))
                i = Val(game.Data.StringListObj(na).Data(p, 5))
                If i = regimeid Then
                    game.Data.StringListObj(ne).SetData(0, "TARGETCHARID", 1, h, True)
                    If Helper_PolticsEnabled() Then
                        ' With politics enabled the candidate's column 0 value is also placed in
                        ' TARGETREGIMEID, so conditions on the target regime evaluate against it.
                        game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEID", 1, h, True)
                    End If
                    tt = "[" & abba.ToString & "]"
                    rg = True
                    For c = 0 To game.Data.StringListObj(c4).Length
                        If InStr(game.Data.StringListObj(c4).Data(c, 0), tt) > 0 Then
                            tempValue = 0
                            terrainstrid = game.Data.StringListObj(c4).Data(c, 1)
                            cval = game.Data.StringListObj(c4).Data(c, 2)
                            emod = Val(game.Data.StringListObj(c4).Data(c, 3))
                            If terrainstrid.Length > 0 Then
                                tempValue = CheckLogicStringStart(game.Data.StringListObj(nf).ID, game.Data.StringListObj(ne).ID, terrainstrid, 0, Nothing)
                            Else
                                tempValue = 1
                            End If
                            If tempValue <> emod Then
                                game.EditObj.tempOtherTestText(p) = cval
                                rg = False
                                Exit For
                            End If
                        End If
                    Next
                    If rg Then
                        game.EditObj.tempOtherTest(p) = 1
                    End If
                End If
            Next
            If Helper_PolticsEnabled() Then
                game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEID", 1, ri, False)
            End If
        End If

        ' Mode 3 takes the current regime's units with PreDef -1, IsHQ set and a historical unit
        ' whose variable 1 is above 0. Here tempOtherTest(p) is indexed by unit number and set to
        ' 1 when the unit fails; passing units are marked through TempUnitSelectable instead.
        If g = 3 Then
            c = game.Data.UnitCounter + 1000
            game.EditObj.tempOtherTest = New Integer(c) {}
            game.EditObj.tempOtherTestText = New String(c) {}
            For p = 0 To c
                game.EditObj.tempOtherTest(p) = 0
                game.EditObj.tempOtherTestText(p) = ""
            Next
            ri = Val(game.Data.StringListObj(ne).GetData(0, "TARGETREGIMEID", 1))
            For p = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(p).Regime = game.Data.turn AndAlso game.Data.UnitObj(p).PreDef = -1 And game.Data.UnitObj(p).IsHQ = True And game.Data.UnitObj(p).Historical > -1 Then
                    hq = game.Data.UnitObj(p).Historical
                    If game.Data.HistoricalUnitObj(hq).GiveHisVarValue(1) > 0 Then
                        ' HISID carries the id of the unit's historical unit, the value the
                        ' conditions read for this candidate.
                        game.Data.StringListObj(ne).SetData(0, "HISID", 1, game.Data.HistoricalUnitObj(hq).ID, True)
                        If Helper_PolticsEnabled() Then
                            game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEID", 1, game.Data.HistoricalUnitObj(hq).ID, True)
                        End If
                        tt = "[" & abba.ToString & "]"
                        rk = True
                        For c = 0 To game.Data.StringListObj(c4).Length
                            If InStr(game.Data.StringListObj(c4).Data(c, 0), tt) > 0 Then
                                tempValue = 0
                                terrainstrid = game.Data.StringListObj(c4).Data(c, 1)
                                cval = game.Data.StringListObj(c4).Data(c, 2)
                                emod = Val(game.Data.StringListObj(c4).Data(c, 3))
                                If terrainstrid.Length > 0 Then
                                    tempValue = CheckLogicStringStart(game.Data.StringListObj(nf).ID, game.Data.StringListObj(ne).ID, terrainstrid, 0, Nothing)
                                Else
                                    tempValue = 1
                                End If
                                If tempValue <> emod Then
                                    game.EditObj.tempOtherTest(p) = 1
                                    game.EditObj.tempOtherTestText(p) = cval
                                    rk = False
                                    Exit For
                                End If
                            End If
                        Next
                        If rk Then
                            game.Data.UnitObj(p).TempUnitSelectable = True
                        End If
                    End If
                End If
            Next
            If Helper_PolticsEnabled() Then
                ' Puts back the saved target regime so later evaluations see the value from before
                ' this mode.
                game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEID", 1, ri, False)
            End If
        End If

        ' Mode 5 walks the current regime's non-HQ units with PreDef -1 and a historical unit,
        ' with no historical variable test. Failures are recorded the same way as in mode 3.
        If g = 5 Then
            c = game.Data.UnitCounter + 1000
            game.EditObj.tempOtherTest = New Integer(c) {}
            game.EditObj.tempOtherTestText = New String(c) {}
            For p = 0 To c
                game.EditObj.tempOtherTest(p) = 0
                game.EditObj.tempOtherTestText(p) = ""
            Next
            ri = Val(game.Data.StringListObj(ne).GetData(0, "TARGETREGIMEID", 1))
            For p = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(p).Regime = game.Data.turn AndAlso game.Data.UnitObj(p).PreDef = -1 And game.Data.UnitObj(p).IsHQ = False And game.Data.UnitObj(p).Historical > -1 Then
                    obihid = game.Data.UnitObj(p).Historical
                    rr = True

                    game.Data.StringListObj(ne).SetData(0, "HISID", 1, game.Data.HistoricalUnitObj(obihid).ID, True)
                    If Helper_PolticsEnabled() Then
                        game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEID", 1, game.Data.HistoricalUnitObj(obihid).ID, True)
                    End If
                    tt = "[" & abba.ToString & "]"
                    For c = 0 To game.Data.StringListObj(c4).Length
                        If InStr(game.Data.StringListObj(c4).Data(c, 0), tt) > 0 Then
                            tempValue = 0
                            terrainstrid = game.Data.StringListObj(c4).Data(c, 1)
                            cval = game.Data.StringListObj(c4).Data(c, 2)
                            emod = Val(game.Data.StringListObj(c4).Data(c, 3))
                            If terrainstrid.Length > 0 Then
                                tempValue = CheckLogicStringStart(game.Data.StringListObj(nf).ID, game.Data.StringListObj(ne).ID, terrainstrid, 0, Nothing)
                            Else
                                tempValue = 1
                            End If
                            If tempValue <> emod Then
                                game.EditObj.tempOtherTest(p) = 1
                                game.EditObj.tempOtherTestText(p) = cval
                                rr = False
                                Exit For
                            End If
                        End If
                    Next
                    If rr Then
                        ' A unit that passes every condition is still made selectable only when
                        ' HasUnitAirSF returns False for it and its SFCount is above -1.
                        If game.HandyFunctionsObj.HasUnitAirSF(p, False, False, False) = False And game.Data.UnitObj(p).SFCount > -1 Then
                            game.Data.UnitObj(p).TempUnitSelectable = True
                        End If
                    End If
                End If
            Next
            If Helper_PolticsEnabled() Then
                game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEID", 1, ri, False)
            End If
        End If
        'Choosing regime
        If g = 1 Then
            ' Mode 1 walks regime indices from 1, so index 0 is never a candidate; the player's
            ' own regime gets a fixed message and no evaluation.
            For p = 1 To game.Data.RegimeCounter

                errr(p) = ""
                game.Data.RegimeObj(p).TempSelectable = False
                ea(p) = False
                If p <> game.Data.turn Then
                    ' GetData3 finds the c2 row whose columns 0, 1 and 2 are the own id, the
                    ' candidate's id and "recon", and returns column 3. A candidate needs a value
                    ' above 0 there unless fog of war is off.
                    tempValue = Val(game.Data.StringListObj(c2).GetData3(0, regimeid, 1, game.Data.RegimeObj(p).id, 2, "recon", 3))
                    If tempValue > 0 Or game.Data.FOWOn = False Then
                        ' nlo is column 0 of the nhi row whose column 1 equals the card's ro and
                        ' column 2 the own regime id; npo is column 2 of the nio row keyed by ro.
                        ' npo 1 or 2 pass 5 or 9 with nlo to Helper_GetCharacterId, any other
                        ' value passes 8 with 0.
                        nlo = Val(game.Data.StringListObj(nhi).GetData2(1, ro, 2, regimeid, 0))
                        npo = Val(game.Data.StringListObj(nio).GetData(0, ro, 2))

                        hq = -1
                        If npo = 1 Then
                            hq = Helper_GetCharacterId(regimeid, 5, nlo, -1, -1)
                        ElseIf npo = 2 Then
                            hq = Helper_GetCharacterId(regimeid, 9, nlo, -1, -1)

                        Else
                            hq = Helper_GetCharacterId(regimeid, 8, 0, -1, -1)
                        End If
                        game.Data.StringListObj(ne).SetData(0, "ORGID", 1, nlo, True)
                        game.Data.StringListObj(ne).SetData(0, "CHARID", 1, hq, True)
                        game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEID", 1, game.Data.RegimeObj(p).id, True)
                        ' TARGETWAR is 1 only when RegimeRel is 0, except that a candidate whose
                        ' c1 column 1 is 2 and whose "dipClear" value for this pair is below 1
                        ' gets 0. For example, relation 0, column value 2, dipClear 0 gives 0; the
                        ' same with dipClear 1 gives 1; any nonzero relation gives 0.
                        tempValue = game.Data.RegimeObj(game.Data.turn).RegimeRel(p)
                        targetregime = Val(game.Data.StringListObj(c1).GetData(0, game.Data.RegimeObj(p).id, 1))
                        If tempValue = 0 And targetregime = 2 And CInt(Val(game.Data.StringListObj(c2).GetData3(0, regimeid, 1, game.Data.RegimeObj(p).id, 2, "dipClear", 3))) < 1 Then
                            game.Data.StringListObj(ne).SetData(0, "TARGETWAR", 1, 0, True)
                        ElseIf tempValue = 0 Then
                            game.Data.StringListObj(ne).SetData(0, "TARGETWAR", 1, 1, True)
                        Else
                            game.Data.StringListObj(ne).SetData(0, "TARGETWAR", 1, 0, True)
                        End If
                        tempValue = Val(game.Data.StringListObj(c1).GetData(0, game.Data.RegimeObj(p).id, 1))
                        game.Data.StringListObj(ne).SetData(0, "TARGETMAJOR", 1, tempValue, True)


                        ' The culture key from c1 column 2 looks up list 306: its column 1 becomes
                        ' TARGETCULTURE and, only when Designer is at least 199, column 6 becomes
                        ' TARGETSUBCULTURE; otherwise the subculture stays 0.
                        tempValue = Val(game.Data.StringListObj(c1).GetData(0, game.Data.RegimeObj(p).id, 2))
                        '0 is Global
                        subcultureid = 0
                        mainregime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 306, 0, 0))
                        targetregime = Val(game.Data.StringListObj(mainregime).GetData(0, tempValue, 1))

                        If CInt(Val(game.Data.Designer)) >= 199 Then
                            subcultureid = Val(game.Data.StringListObj(mainregime).GetData(0, tempValue, 6))
                        End If
                        game.Data.StringListObj(ne).SetData(0, "TARGETSUBCULTURE", 1, subcultureid, True)
                        game.Data.StringListObj(ne).SetData(0, "TARGETCULTURE", 1, targetregime, True)
                        game.Data.StringListObj(ne).SetData(0, "TARGETCULTUREID", 1, tempValue, True)

                        ' Column 13 is read only when c1 is wide enough; otherwise
                        ' TARGETREGIMEAIID keeps whatever value ne already held.
                        If game.Data.StringListObj(c1).Width >= 13 Then
                            tempValue = Val(game.Data.StringListObj(c1).GetData(0, game.Data.RegimeObj(p).id, 13))
                            game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEAIID", 1, tempValue, True)
                        End If

                        tt = "[" & abba.ToString & "]"
                        allowedCond = True
                        For c = 0 To game.Data.StringListObj(c4).Length
                            If InStr(game.Data.StringListObj(c4).Data(c, 0), tt) > 0 Then
                                tempValue = 0
                                terrainstrid = game.Data.StringListObj(c4).Data(c, 1)
                                cval = game.Data.StringListObj(c4).Data(c, 2)
                                emod = Val(game.Data.StringListObj(c4).Data(c, 3))
                                If terrainstrid.Length > 0 Then
                                    tempValue = CheckLogicStringStart(game.Data.StringListObj(nf).ID, game.Data.StringListObj(ne).ID, terrainstrid, 0, Nothing)
                                Else
                                    tempValue = 1
                                End If
                                If tempValue <> emod Then
                                    If g = 1 Then
                                        errr(p) = cval
                                    End If
                                    allowedCond = False
                                    Exit For
                                End If
                            End If
                        Next

                        ' ea records the regime index as selectable for the map pass below.
                        If allowedCond Then
                            ea(p) = True
                            game.Data.RegimeObj(p).TempSelectable = True
                        End If
                    Else
                        errr(p) = "You need at least 1 Recon on the Regime."
                    End If
                Else
                    errr(p) = "Target regime cannot be your own regime."
                End If
            Next


            ' Every hex is cleared, then hexes owned by a selectable regime are highlighted and
            ' hexes of any other regime get the message stored for that regime; unowned hexes get
            ' neither.
            For sl = 0 To game.Data.MapObj(0).MapWidth
                For sm = 0 To game.Data.MapObj(0).MapHeight

                    game.Data.MapObj(0).HexObj(sl, sm).AreaCode(0) = 0
                    If game.Data.MapObj(0).HexObj(sl, sm).Regime > -1 Then
                        If ea(game.Data.MapObj(0).HexObj(sl, sm).Regime) Then
                            game.Data.MapObj(0).HexObj(sl, sm).AreaCode(0) = 1
                        Else
                            game.EditObj.TempString2(0).Value(sl, sm) = errr(game.Data.MapObj(0).HexObj(sl, sm).Regime)
                        End If
                    End If

                Next
            Next
        End If

        'Choosing zone
        If g = 2 Then

            ' Mode 2 reads a zone id from each hex through the "Zones" library variable; zone ids
            ' index tanic, rr1 and znhi, and 0 means no zone.
            tmp0 = game.Data.FindLibVar("Zones", tid)

            For c = 0 To maxid : tanic(c) = "" : Next

            ' Here regimeselectable marks which c4 rows carry the card's tag, so the per-zone loop
            ' tests only those rows; it is sized with a margin beyond the row count.
            ReDim regimeselectable(game.Data.StringListObj(c4).Length + 1000)

            'check conditions for target
            re = False
            ra = "error"

            'check target != source
            rg = False
            rh = "error"

            'check targetmajor
            rk = False
            rm = "error"


            tt = "[" & abba.ToString & "]"
            For c = 0 To game.Data.StringListObj(c4).Length
                regimeselectable(c) = False
                If InStr(game.Data.StringListObj(c4).Data(c, 0), tt) > 0 Then
                    regimeselectable(c) = True

                    rs = game.Data.StringListObj(c4).Data(c, 1).ToLower
                    If rs = "targetregimeid==regimeid" Then
                        ttext = game.Data.StringListObj(c4).Data(c, 2)
                        ra = ttext
                        re = True
                    ElseIf rs = "targetregimeid!=sourceregimeid" Then
                        ttext = game.Data.StringListObj(c4).Data(c, 2)
                        rh = ttext
                        rg = True
                    End If


                    If rs = "targetmajor==1" Then
                        ttext = game.Data.StringListObj(c4).Data(c, 2)
                        rm = ttext
                        rk = True
                    End If

                End If
            Next

            Dim znhi As Boolean()
            Dim rr1 As Boolean()

            rr1 = New Boolean(maxid) {}
            znhi = New Boolean(maxid) {}

            tmp0 = game.Data.FindLibVar("Zones", tid)

            ' Each zone is judged once, on the first hex of it met while scanning x outer and y
            ' inner; rr1 marks zones already judged, so the owner checks use only that first hex's
            ' regime.
            For count2a = 0 To game.Data.MapObj(0).MapWidth
                For count2b = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(count2a, count2b).Regime > -1 Then

                        l = game.Data.MapObj(0).HexObj(count2a, count2b).GetHexLibVarValue(tmp0)
                        If l > 0 AndAlso rr1(l) = False Then

                            tanic(l) = ""

                            sc1 = True

                            ' When several owner checks fail, each later one overwrites tanic(l),
                            ' so the last message wins; with re and rk both set and a first hex
                            ' owned by another regime whose column 1 is not 1, the zone shows rm.
                            If re AndAlso game.Data.MapObj(0).HexObj(count2a, count2b).Regime <> game.Data.turn Then
                                tanic(l) = ra
                                sc1 = False
                            End If

                            If rg AndAlso game.Data.MapObj(0).HexObj(count2a, count2b).Regime = game.Data.turn Then
                                tanic(l) = rh
                                sc1 = False
                            End If

                            If rk AndAlso game.Data.MapObj(0).HexObj(count2a, count2b).Regime > -1 Then
                                'check targetmajor==1
                                targetregime = game.Data.RegimeObj(game.Data.MapObj(0).HexObj(count2a, count2b).Regime).id
                                targetmajor = Val(game.Data.StringListObj(c1).GetData(0, targetregime, 1))
                                If targetmajor <> 1 Then
                                    tanic(l) = rm
                                    sc1 = False
                                End If
                            End If

                            If sc1 Then
                                ' A zone that passes the owner checks takes its target regime id
                                ' from column 8 of the lorgid row for that zone. If the id is 0 or
                                ' GetRegimeByID finds no regime, TARGETWAR, TARGETMAJOR and the
                                ' culture variables keep the values left in ne by an earlier
                                ' candidate.
                                targetid = Val(game.Data.StringListObj(lorgid).GetData(0, l, 8))   'get target regimeid for that zone
                                game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEID", 1, targetid, True)
                                If targetid > 0 Then
                                    targetregime = game.HandyFunctionsObj.GetRegimeByID(targetid)
                                    If targetregime > -1 Then
                                        tempValue = game.Data.RegimeObj(game.Data.turn).RegimeRel(targetregime)
                                        targetmajor = Val(game.Data.StringListObj(c1).GetData(0, game.Data.RegimeObj(targetregime).id, 1))
                                        If tempValue = 0 And targetmajor = 2 And CInt(Val(game.Data.StringListObj(c2).GetData3(0, regimeid, 1, game.Data.RegimeObj(targetregime).id, 2, "dipClear", 3))) < 1 Then
                                            game.Data.StringListObj(ne).SetData(0, "TARGETWAR", 1, 0, True)
                                        ElseIf tempValue = 0 Then
                                            game.Data.StringListObj(ne).SetData(0, "TARGETWAR", 1, 1, True)
                                        Else
                                            game.Data.StringListObj(ne).SetData(0, "TARGETWAR", 1, 0, True)
                                        End If
                                        tempValue = Val(game.Data.StringListObj(c1).GetData(0, targetid, 1))
                                        game.Data.StringListObj(ne).SetData(0, "TARGETMAJOR", 1, tempValue, True)

                                        If game.Data.StringListObj(c1).Width >= 13 Then
                                            tempValue = Val(game.Data.StringListObj(c1).GetData(0, targetid, 13))
                                            game.Data.StringListObj(ne).SetData(0, "TARGETREGIMEAIID", 1, tempValue, True)
                                        End If

                                        mainregime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tid, 306, 0, 0))
                                        ' targetregime is reused here: from this line on it holds
                                        ' the culture key, not a regime index.
                                        targetregime = Val(game.Data.StringListObj(c1).GetData(0, game.Data.RegimeObj(targetregime).id, 2))

                                        targetmajor = Val(game.Data.StringListObj(mainregime).GetData(0, targetregime, 1))
                                        '0 is Global
                                        subcultureid = 0

                                        If CInt(Val(game.Data.Designer)) >= 199 Then
                                            subcultureid = Val(game.Data.StringListObj(mainregime).GetData(0, targetregime, 6))
                                        End If
                                        game.Data.StringListObj(ne).SetData(0, "TARGETSUBCULTURE", 1, subcultureid, True)
                                        game.Data.StringListObj(ne).SetData(0, "TARGETCULTURE", 1, targetmajor, True)
                                        game.Data.StringListObj(ne).SetData(0, "TARGETCULTUREID", 1, targetregime, True)

                                    End If
                                End If

                                ' All tagged rows are then evaluated, including the three owner
                                ' strings, now through CheckLogicStringStart with ZONEID set; the
                                ' first mismatch replaces the zone's message.
                                game.Data.StringListObj(ne).SetData(0, "ZONEID", 1, l, True)
                                For c = 0 To game.Data.StringListObj(c4).Length
                                    If regimeselectable(c) Then
                                        tempValue = 0
                                        terrainstrid = game.Data.StringListObj(c4).Data(c, 1)
                                        cval = game.Data.StringListObj(c4).Data(c, 2)
                                        emod = Val(game.Data.StringListObj(c4).Data(c, 3))
                                        If terrainstrid.Length > 0 Then
                                            tempValue = CheckLogicStringStart(game.Data.StringListObj(nf).ID, game.Data.StringListObj(ne).ID, terrainstrid, 0, Nothing)
                                        Else
                                            tempValue = 1
                                        End If
                                        If tempValue <> emod Then
                                            tanic(l) = cval
                                            sc1 = False
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If

                            If sc1 Then
                                znhi(l) = True
                            End If
                            ' The zone is marked judged whether it passed or not, so its other
                            ' hexes do not overwrite the result.
                            rr1(l) = True
                        End If


                    End If
                Next
            Next

            tmp0 = game.Data.FindLibVar("Zones", tid)
            ' Second pass: every hex is cleared, hexes in a passing zone are highlighted, hexes in
            ' a failing zone show the zone's message, and hexes with no owner or zone id 0 are
            ' left blank.
            For count2a = 0 To game.Data.MapObj(0).MapWidth
                For count2b = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(count2a, count2b).AreaCode(0) = 0
                    If game.Data.MapObj(0).HexObj(count2a, count2b).Regime > -1 Then

                        l = game.Data.MapObj(0).HexObj(count2a, count2b).GetHexLibVarValue(tmp0)
                        If l > 0 Then
                            If znhi(l) Then
                                game.Data.MapObj(0).HexObj(count2a, count2b).AreaCode(0) = 1
                            Else
                                game.EditObj.TempString2(0).Value(count2a, count2b) = tanic(l)
                            End If
                        End If
                    End If
                Next
            Next
        End If

    End Sub


End Class
