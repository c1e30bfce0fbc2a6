' Resolves a possible dynastic revolt in a regime that refused to strengthen the feudal code, and
' on success splits its zones, units and rebel assets between the loyal regime and the rebel
' regime stored for it. DynasticUprising first consumes the refusal flag, picks one dynasty, and
' makes a single roll against a weight built from virtus and that dynasty's leader level. A
' successful roll then runs staged passes over two shared SimpleLists. v2 tags each unit with an
' allegiance weight, and v3 tallies rebel and loyal strength per zone and decides which zones
' rebel. Later passes disband, relocate, weaken and reassign units from those lists, and they must
' run in order because each reads the -999 disband markers, zone verdicts or unit regimes written
' by the passes before it. It ends by adjusting political values, queuing a cinematic and report,
' and clearing the dynasty from zone data.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Drawing.Drawing2D
Partial Public Class RepublicaClass


    Sub DynasticUprising(ByVal regId As Integer)
        ' Each CheckStringlistID call yields a string-list ID, and GetStringListByID turns it into
        ' the index used with game.Data.StringListObj.
        Dim stringId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
        Dim stringId143 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        Dim stringId210 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        Dim stringId306 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        Dim stringId572 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim stringId573 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        Dim stringId169 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 169, 0, 0))
        Dim stringId168 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 168, 0, 0))
        Dim stringId372 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 372, 0, 0))
        Dim stringId255 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 255, 0, 0))
        Dim stringId292 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 292, 0, 0))
        Dim stringId340 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))
        Dim stringId196 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim stringId197 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))
        ' stringId196e holds the same index as stringId196; that table serves both the
        ' leader-to-dynasty lookup and the rebel spec ops rows further down.
        Dim stringId196e As Integer = stringId196
        Dim stringId160, stringId123 As Integer
        stringId123 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        ' Column 11 of the regime's row in table 143 is the ID of the regime rebels join; Val
        ' returns a Double that Option Strict Off narrows into this Integer, as in most reads
        ' below.
        Dim newRegimeOverall As Integer = Val(game.Data.StringListObj(stringId143).GetData(0, regId, 11))
        If newRegimeOverall = -1 Then Exit Sub 'already been taken over
        Dim stringId388 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 388, 0, 0))
        Dim dynastiesToHave As Integer = 10
        ' A FindRow2 result of -1 means no matching row; these three lookups only set the has*
        ' flags, and the lookup variables are then reused as scratch counters.
        Dim lookup1 As Integer = Val(game.Data.StringListObj(stringId388).FindRow2(1, 11, 0, regId))
        Dim lookup28 As Integer = Val(game.Data.StringListObj(stringId388).FindRow2(1, 28, 0, regId))
        Dim lookup29 As Integer = Val(game.Data.StringListObj(stringId388).FindRow2(1, 29, 0, regId))
        Dim hasAutocracy As Boolean
        Dim hasDemocracy As Boolean
        Dim hasMeritocracy As Boolean
        If lookup1 > -1 Then hasAutocracy = True
        If lookup28 > -1 Then hasDemocracy = True
        If lookup29 > -1 Then hasMeritocracy = True
        Dim dynastyWinnerId As Integer = -1
        Dim i, a, b, c, i2, ir As Integer
        Dim d, a2, b2 As Integer
        Dim v1, v10, v12 As Integer
        ' Table 210 holds per-regime key/value pairs, read and written with the regime ID in
        ' column 0, the key name in column 1 and the value in column 2.
        v1 = Val(game.Data.StringListObj(stringId210).GetData2(0, regId, 1, "virtus", 2))
        Dim feudalLevel As Integer = Val(game.Data.StringListObj(stringId210).GetData2(0, regId, 1, "feudalLevel", 2))
        Dim feudalNoAnswer As Integer = Val(game.Data.StringListObj(stringId210).GetData2(0, regId, 1, "feudalNoAnswer", 2))
        ' A missing or zero refusal flag ends the call with nothing changed.
        If feudalNoAnswer < 1 Then Exit Sub
        ' The refusal flag is consumed and the stored revolt chance cleared before the feudalLevel
        ' check, so a refusal at feudal level 0 is used up without any roll.
        game.Data.StringListObj(stringId210).SetData2(0, regId, 1, "feudalNoAnswer", 2, 0, False)
        game.Data.StringListObj(stringId210).SetData2(0, regId, 1, "dynasticChance", 2, 0, True)
        If feudalLevel < 1 Then Exit Sub
        stringId160 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))
        stringId123 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        Dim v4 As SimpleList
        Dim v5 As Integer
        v4 = New SimpleList
        Dim ii As Integer
        For ii = 0 To game.Data.StringListObj(stringId).Length
            ' Column 3 ties a dynasty row to its regime, column 0 is the dynasty ID and column 16
            ' must be above 0.
            If Val(game.Data.StringListObj(stringId).Data(ii, 3)) = regId Then
                a = Val(game.Data.StringListObj(stringId).Data(ii, 0))
                c = Val(game.Data.StringListObj(stringId).Data(ii, 16))
                If c > 0 Then
                    'we have an active dynasty here
                    v5 = Val(game.Data.StringListObj(stringId).Data(ii, 5)) 'leaderlevel
                    ' Next(0, 20) gives 0 to 19, so after subtracting 10 the score is the leader
                    ' level shifted by -10 to +9; leader level 60 scores between 50 and 69.
                    v5 += DrawMod.RandyNumber.Next(0, 20)
                    v5 -= 10
                    lookup1 = 0
                    ' Counts rows of table 123 owned by this regime (column 8) whose "dynasty"
                    ' entry in table 160 equals dynasty a; only dynasties with at least one such
                    ' row become candidates.
                    For i = 0 To game.Data.StringListObj(stringId123).Length
                        If Val(game.Data.StringListObj(stringId123).Data(i, 8)) = regId Then 'is that my regime
                            ir = Val(game.Data.StringListObj(stringId123).Data(i, 0)) 'ID of personality
                            lookup28 = Val(game.Data.StringListObj(stringId160).GetData2(0, ir, 1, "dynasty", 2))
                            If lookup28 = a Then
                                'this person is part of it
                                lookup1 += 1
                            End If
                        End If
                    Next i
                    If lookup1 > 0 Then
                        ' The dynasty ID is stored with the jittered score as its weight.
                        v4.Add(a, v5, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next ii
        ' No candidate dynasty means no uprising, and the refusal flag is already consumed by now.
        If v4.Counter = -1 Then Exit Sub
        v4.SortHighSpeed()
        ' The winner is whichever candidate SortHighSpeed places first when ordering by the
        ' jittered scores.
        dynastyWinnerId = v4.Id(0)
        ' This rereads the winner's unjittered leader level, so the weight below ignores the
        ' random score used only for ranking.
        v10 = Val(game.Data.StringListObj(stringId).GetData(0, dynastyWinnerId, 5))
        ' A higher weight makes success less likely because the roll must exceed it; virtus 300
        ' and leader level 80 give 30 + 80 + (80 - 70) * 4 = 150.
        Dim weight As Integer = CInt(v1 / 10) + v10 'base value
        If v10 > 70 Then
            weight += (v10 - 70) * 4
        End If
        Dim success As Boolean
        success = False
        Dim chanceRevolt As Integer = 0
        lookup1 = 0
        ' Samples the same roll range as the real roll below to estimate the percent of rolls
        ' above weight, stored like the other revolt chances. This estimate is only stored; the
        ' outcome comes from the single roll.
        For ii = 1 To 1000
            lookup28 = RandyNumber.Next(0, 150 + feudalLevel * 10)
            If lookup28 > weight Then
                lookup1 += 1
            End If
        Next ii
        ' Dividing the hit count of 1000 samples by 10 gives a percentage; 112 hits give
        ' CInt(11.2) = 11.
        chanceRevolt = CInt(lookup1 / 10)
        ' The roll spans 0 to 149 + feudalLevel * 10, so at feudal level 2 with weight 150 only
        ' rolls 151 to 169 succeed, 19 of 170 values or about 11 percent; a weight at or above the
        ' top value rules success out except through the debug override.
        Dim roll As Integer = RandyNumber.Next(0, 150 + feudalLevel * 10)
        If roll > weight Then
            success = True
        End If
        game.Data.StringListObj(stringId210).SetData2(0, regId, 1, "dynasticChance", 2, chanceRevolt, True)
        ' Debug setting 4 forces success when the regime whose turn it is has AI off; both
        ' operands of And are always evaluated.
        If game.UserDebugAct1 = 4 And game.Data.RegimeObj(game.Data.Turn).AI = False Then success = True

        If success = False Then Exit Sub
        'prepare general parts
        '############################################
        Dim v2 As SimpleList
        v2 = New SimpleList
        Dim v7 As Integer
        ' v7 is the capital location ID; v9 is the zone whose capital is v7.
        v7 = Val(game.Data.StringListObj(stringId143).GetData(0, regId, 12))
        Dim v9 As Integer
        Dim hexLib7 As Integer
        ' GetData(6, v7, 0) finds the table 123 row whose column 6 equals v7 and returns its
        ' column 0.
        v9 = Val(game.Data.StringListObj(stringId123).GetData(6, v7, 0))
        Dim CapitalX, CapitalY, loc3 As Integer
        loc3 = game.HandyFunctionsObj.GetLocationByID(v7)
        ' Without a valid capital location the uprising stops, although the roll has already
        ' succeeded and the chance was stored.
        If loc3 < 0 Then Exit Sub
        CapitalX = game.Data.LocObj(loc3).X
        CapitalY = game.Data.LocObj(loc3).Y
        ' hexLib7 is the hex library variable holding each hex's zone ID, read through
        ' GetHexLibVarValue in every zone lookup below.
        hexLib7 = game.Data.FindLibVar("Zones", "SE_Data")
        Dim unit3 As Integer
        ' Builds v2 with one entry per real unit of the regime whose turn it is: Id is the unit
        ' index, Weight the rebel weight b, Data1 and Data2 the hex, Data3 the power points, Data4
        ' the zone and Data5 the historical unit ID.
        For unit3 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unit3).Regime = game.Data.Turn And game.Data.UnitObj(unit3).PreDef = -1 Then
                If game.Data.UnitObj(unit3).Historical > -1 Then
                    'we have a real unit
                    b = 0
                    Dim v6 As Integer
                    Dim b6 As Integer
                    ' An HQ decides its own allegiance and other units take it from their HQ; a
                    ' unit with no HQ keeps weight 0 and counts as loyal.
                    If game.Data.UnitObj(unit3).IsHQ = True Then
                        b6 = unit3
                    Else
                        b6 = game.Data.UnitObj(unit3).HQ
                    End If
                    If b6 > -1 Then
                        'a leader unit has a HQ, so we have a czar now, he needs to be part of the dynasty
                        a = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unit3).X, game.Data.UnitObj(unit3).Y).GetHexLibVarValue(hexLib7)
                        v6 = game.Data.UnitObj(b6).Historical
                        ' c is historical variable 13 of the unit's own historical unit; a match
                        ' of c with the winning dynasty is enough on its own to side with the
                        ' rebels.
                        c = game.Data.HistoricalUnitObj(game.Data.UnitObj(unit3).Historical).GiveHisVarValue(13) 'czar locId
                        If c > 0 Then
                            lookup1 = lookup1
                        End If
                        ' Job type 4 is asked for, or 3 when the HQ's historical type is 5; a
                        ' result of -1 is treated as no leader, and otherwise the returned row of
                        ' table 196 gives the leader's dynasty in column 13.
                        d = 4
                        If game.Data.HistoricalUnitObj(v6).Type = 5 Then
                            d = 3
                        End If
                        lookup1 = game.EventRelatedObj.CheckHardcoded_JobLeader(d, game.Data.HistoricalUnitObj(v6).ID, regId)
                        If lookup1 > -1 Or c > 0 Then
                            i = Val(game.Data.StringListObj(stringId196e).GetData(0, lookup1, 13))
                            ' Weights: 2 in the capital zone v9, 200 in a zone whose "dynasty" is
                            ' the winner, 100 elsewhere, and 0 when neither the leader nor c
                            ' belongs to the winner.
                            If i = dynastyWinnerId Or c = dynastyWinnerId Then
                                a = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unit3).X, game.Data.UnitObj(unit3).Y).GetHexLibVarValue(hexLib7)
                                If a = v9 Then
                                    ' Units standing in zone v9 get only a token weight, so they
                                    ' add little to rebel strength there.
                                    b = 2
                                Else
                                    If a > 0 Then
                                        a2 = Val(game.Data.StringListObj(stringId160).GetData2(0, a, 1, "dynasty", 2))
                                        If a2 = dynastyWinnerId Then
                                            b = 200
                                        Else
                                            b = 100
                                        End If
                                    Else
                                        b = 100
                                    End If
                                End If
                            End If
                            ' Without the c match the weight is halved; b / 2 is a Double narrowed
                            ' back to Integer, so 200 becomes 100, 100 becomes 50 and 2 becomes 1.
                            If c <> dynastyWinnerId Then b = b / 2
                        Else
                            b = 0
                        End If
                    Else
                        b = 0
                    End If
                    b2 = game.HandyFunctionsObj.GetPowerPtsAbsolute(unit3, False, True)
                    a = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unit3).X, game.Data.UnitObj(unit3).Y).GetHexLibVarValue(hexLib7)
                    v2.Add(unit3, b, game.Data.UnitObj(unit3).X, game.Data.UnitObj(unit3).Y, b2, a, game.Data.HistoricalUnitObj(game.Data.UnitObj(unit3).Historical).ID, True, False)
                End If
            End If
        Next unit3

        Dim v3 As SimpleList
        Dim listX, listY As Integer
        Dim i2i, i2y As Integer
        v3 = New SimpleList
        ' Builds v3 with one entry per zone holding a v2 unit: Id is the zone, Weight 1 if it
        ' rebels, Data1 rebel strength c and Data2 loyal strength d; FindNr skips zones already
        ' added.
        For unit3 = 0 To v2.Counter
            listX = v2.Data1(unit3)
            listY = v2.Data2(unit3)
            c = 0
            d = 0
            b2 = game.Data.MapObj(0).HexObj(listX, listY).GetHexLibVarValue(hexLib7)
            If v3.FindNr(b2, -1, -1, -1, -1, -1) = -1 Then
                For i = 0 To v2.Counter
                    i2i = v2.Data1(i)
                    i2y = v2.Data2(i)
                    a2 = game.Data.MapObj(0).HexObj(i2i, i2y).GetHexLibVarValue(hexLib7)
                    If b2 = a2 Then
                        b = v2.Weight(i)
                        If b > 0 Then
                            ' Rebel strength adds power scaled by the weight as a percent, and
                            ' weights under 50 (the capital-zone 2 or 1) also add a quarter of the
                            ' power to loyal strength; power 400 at weight 1 adds 4 to c and 100
                            ' to d, while at weight 200 it adds 800 to c.
                            c += CInt(v2.Data3(i) * b / 100)
                            If b < 50 Then d += CInt(v2.Data3(i) * 25 / 100)
                        Else
                            ' Units with weight 0 or below count fully for the loyalists.
                            d += v2.Data3(i)
                        End If
                    End If
                Next i
                b = 0
                If v9 <> b2 Then
                    ' The zone v9 never rebels. Any other zone rebels when rebel strength c is at
                    ' least loyal strength d, or when d is below 1, even if c is 0.
                    If c >= d Or d < 1 Then
                        b = 1
                    Else
                        b = 0
                    End If
                End If
                v3.Add(b2, b, c, d, 0, 0, 0, True, False)
            End If
        Next unit3
        ' v3 is empty only when v2 is, since every v2 entry either finds or adds its zone.
        If v3.Counter = -1 Then Exit Sub
        Dim unit2, b3, a3 As Integer
        Dim f As Boolean
        Dim a31, a3a, b3a As Integer
        ' Marks with -999 the units left on the losing side: a unit sharing its hex with a v2 unit
        ' of the other side, or standing on its zone's capital, is marked when its side differs
        ' from the zone's verdict.
        For unit3 = 0 To v2.Counter
            ' Units are found again through their historical ID because Id is overwritten with
            ' -999 or other values by this and later passes.
            unit2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(v2.Data5(unit3)))
            If unit2 > -1 Then
                a2 = v2.Data4(unit3)
                c = v3.FindNr(a2, -1, -1, -1, -1, -1)
                b2 = v2.Data1(unit3)
                a3 = v2.Data2(unit3)
                b3 = v2.Data3(unit3)
                If c > -1 Then
                    f = False
                    Dim f2 As Boolean = False
                    Dim aHis As Integer
                    ' Every unit in the hex is scanned, but only those whose historical ID is in
                    ' v2 can set f2.
                    For i = 0 To game.Data.MapObj(0).HexObj(b2, a3).UnitCounter
                        aHis = game.Data.UnitObj(game.Data.MapObj(0).HexObj(b2, a3).UnitList(i)).Historical
                        If aHis > -1 Then
                            a31 = game.Data.HistoricalUnitObj(aHis).ID
                            loc3 = -1
                            For i2 = 0 To v2.Counter
                                If v2.Data5(i2) = a31 Then
                                    If v2.Weight(i2) > 0 And v2.Weight(unit3) <= 0 Then
                                        f2 = True
                                    End If
                                    If v2.Weight(i2) <= 0 And v2.Weight(unit3) > 0 Then
                                        f2 = True
                                    End If
                                End If
                            Next i2
                        End If
                    Next i
                    ' In a mixed hex only the units whose side disagrees with the zone verdict are
                    ' marked: loyal ones in a rebel zone, rebel ones in a loyal zone.
                    If f2 = True Then
                        If v3.Weight(c) > 0 Then
                            If v2.Weight(unit3) <= 0 Then
                                f = True
                            End If
                        Else
                            If v2.Weight(unit3) > 0 Then
                                f = True
                            End If
                        End If
                    End If
                    ' Column 6 of the zone's row in table 123 is its capital location ID, turned
                    ' into a location index for the hex comparison.
                    a3a = Val(game.Data.StringListObj(stringId123).GetData(0, v3.Id(c), 6)) 'capital
                    b3a = game.HandyFunctionsObj.GetLocationByID(a3a)
                    If b3a > -1 Then
                        If b2 = game.Data.LocObj(b3a).X And a3 = game.Data.LocObj(b3a).Y Then
                            If v3.Weight(c) > 0 Then
                                If v2.Weight(unit3) <= 0 Then
                                    f = True
                                End If
                            Else
                                If v2.Weight(unit3) > 0 Then
                                    f = True
                                End If
                            End If

                        End If
                    End If
                    If f = True Then
                        v2.Id(unit3) = -999
                    End If
                End If
            End If
        Next unit3
        'then assign the headquarters
        Dim unitnr As Integer
        ' Marked HQs of historical type 5 are saved by jumping to one of their unmarked same-side
        ' subordinates, picked at random with power as weight, and are unmarked by storing their
        ' unit index in Id.
        For unit3 = 0 To v2.Counter
            If v2.Id(unit3) = -999 Then
                unit2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(v2.Data5(unit3)))
                If unit2 > -1 Then
                    If game.Data.UnitObj(unit2).IsHQ = True And game.Data.UnitObj(unit2).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unit2).Historical).Type = 5 Then
                            'this is an hq, look for units around it
                            Dim v3b As SimpleList
                            v3b = New SimpleList
                            For unitnr = 0 To v2.Counter
                                If v2.Id(unitnr) <> -999 Then
                                    a31 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(v2.Data5(unitnr)))
                                    ' Only same-side subordinates qualify: both weights above 0,
                                    ' or both at 0 or below.
                                    If game.Data.UnitObj(a31).HQ = unit2 Then
                                        If v2.Weight(unit3) > 0 And v2.Weight(unitnr) > 0 Then
                                            v3b.Add(a31, v2.Data3(unitnr), 0, 0, 0, 0, 0, True, False)
                                        Else
                                            If v2.Weight(unit3) <= 0 And v2.Weight(unitnr) <= 0 Then
                                                v3b.Add(a31, v2.Data3(unitnr), 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    End If
                                End If
                            Next unitnr
                            If v3b.Counter > -1 Then
                                a31 = v3b.GetRandomIdbasedOnWeight()
                                If a31 > -1 Then
                                    ' The HQ leaves its old hex list and joins the chosen unit's
                                    ' hex list before X and Y change, keeping hex lists and
                                    ' coordinates in step.
                                    game.Data.MapObj(0).HexObj(game.Data.UnitObj(unit2).X, game.Data.UnitObj(unit2).Y).RemoveUnitFromList(unit2)
                                    game.Data.MapObj(0).HexObj(game.Data.UnitObj(a31).X, game.Data.UnitObj(a31).Y).AddUnitToList(unit2)
                                    game.Data.UnitObj(unit2).X = game.Data.UnitObj(a31).X
                                    game.Data.UnitObj(unit2).Y = game.Data.UnitObj(a31).Y
                                    v2.Id(unit3) = unit2
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next unit3
        Dim a3b, unit2b As Integer
        Dim power As Integer
        ' Units still marked are disbanded, their power added to the "pop" value of their zone
        ' when that zone ID is above 0; survivors lose troops in proportion to how outnumbered
        ' their side was in their zone.
        For unit3 = 0 To v2.Counter
            If v2.Id(unit3) = -999 Then
                unit2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(v2.Data5(unit3)))
                If unit2 > -1 Then
                    a2 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unit2).X, game.Data.UnitObj(unit2).Y).GetHexLibVarValue(hexLib7)
                    If a2 > 0 Then
                        'assign units to the zone pop
                        power = game.HandyFunctionsObj.GetPowerPtsAbsolute(unit2, False, True)
                        a = Val(game.Data.StringListObj(stringId160).GetData2(0, a2, 1, "pop", 2))
                        a += power
                        game.Data.StringListObj(stringId160).SetData2(0, a2, 1, "pop", 2, a, True)
                    End If
                    ' Removal comes after the power is read, because the unit's points feed the
                    ' pop increase.
                    game.Data.RemoveUnit(unit2, Nothing, False) 'disband remaining units
                End If
            Else
                unit2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(v2.Data5(unit3)))
                If unit2 > -1 Then
                    a2 = v2.Data4(unit3)
                    c = v3.FindNr(a2, -1, -1, -1, -1, -1)
                    If v2.Weight(unit3) <= 0 Then
                        Dim troops3 As Single
                        ' Loyal survivors lose rebel strength over loyal strength divided by 5,
                        ' capped at 0.5, with Math.Max guarding against dividing by zero; c 300
                        ' and d 200 give 1.5 / 5 = 0.3, so 30 percent of troops are removed.
                        troops3 = v3.Data1(c) / Math.Max(1, v3.Data2(c))
                        troops3 = troops3 / 5
                        If troops3 > 0.5 Then troops3 = 0.5
                        If troops3 > 0 Then
                            game.EventRelatedObj.ExecRemoveTroopsHistorical(-1, v2.Data5(unit3), -1, troops3 * 100, "")
                        End If
                    Else
                        Dim troops2 As Single
                        ' Rebel survivors use the mirror ratio, so a zone with d equal to 0 costs
                        ' its rebels nothing.
                        troops2 = v3.Data2(c) / Math.Max(1, v3.Data1(c))
                        troops2 = troops2 / 5
                        If troops2 > 0.5 Then troops2 = 0.5
                        If troops2 > 0 Then
                            game.EventRelatedObj.ExecRemoveTroopsHistorical(-1, v2.Data5(unit3), -1, troops2 * 100, "")
                        End If
                    End If
                End If
            End If
        Next unit3
        Dim id2, id3, v18, v19, v20 As Integer
        Dim d3, e3 As String
        ' Spec ops rows in this regime (column 5) that belong to the winning dynasty (column 13)
        ' move to the rebel regime, with column 26 keeping the old regime, column 25 the current
        ' round, and diplostatus and applyrtr reset to 0.
        For ir = 0 To game.Data.StringListObj(stringId196e).Length
            id2 = Val(game.Data.StringListObj(stringId196e).Data(ir, 0))
            d3 = game.Data.StringListObj(stringId196e).Data(ir, 3)
            Dim region3 As Integer
            e3 = game.Data.StringListObj(stringId196e).Data(ir, 4) 'info
            region3 = Val(game.Data.StringListObj(stringId196e).Data(ir, 5))
            v12 = Val(game.Data.StringListObj(stringId196e).Data(ir, 6)) 'diplostatus
            v18 = Val(game.Data.StringListObj(stringId196e).Data(ir, 7)) 'applyrtr
            v19 = Val(game.Data.StringListObj(stringId196e).Data(ir, 19)) 'timerounds
            v20 = Val(game.Data.StringListObj(stringId196e).Data(ir, 20)) 'timest
            id3 = Val(game.Data.StringListObj(stringId196e).Data(ir, 13))
            If region3 = regId Then
                If id3 = dynastyWinnerId Then
                    'take over this rebel spec ops
                    game.Data.StringListObj(stringId196e).Data(ir, 5) = newRegimeOverall.ToString
                    game.Data.StringListObj(stringId196e).Data(ir, 26) = regId.ToString
                    game.Data.StringListObj(stringId196e).Data(ir, 25) = game.Data.Round.ToString
                    game.Data.StringListObj(stringId196e).Data(ir, 6) = "0"
                    game.Data.StringListObj(stringId196e).Data(ir, 7) = "0"
                End If
            End If
        Next ir
        Dim amountRebelZones As Integer = 0
        Dim amountLoyalZones As Integer = 0
        Dim regimeOverall As Integer
        regimeOverall = game.HandyFunctionsObj.GetRegimeByID(newRegimeOverall)
        ' Each rebelling zone's row in table 123 gets the rebel regime ID in column 8, and every
        ' matching hex gets the rebel regime's index from GetRegimeByID; the full-map scan repeats
        ' once per rebel zone.
        For i = 0 To v3.Counter
            If v3.Weight(i) > 0 Then
                amountRebelZones += 1
                game.Data.StringListObj(stringId123).SetData(0, v3.Id(i), 8, newRegimeOverall, False) 'switch regime
                For listX = 0 To game.Data.MapObj(0).MapWidth
                    For listY = 0 To game.Data.MapObj(0).MapHeight
                        b2 = game.Data.MapObj(0).HexObj(listX, listY).GetHexLibVarValue(hexLib7)
                        If b2 = v3.Id(i) Then
                            game.Data.MapObj(0).HexObj(listX, listY).Regime = regimeOverall 'switch zone regime
                        End If
                    Next listY
                Next listX
            Else
                amountLoyalZones += 1
            End If
        Next i
        'need to set unit regime
        For unit3 = 0 To v2.Counter
            If v2.Id(unit3) <> -999 Then
                unit2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(v2.Data5(unit3)))
                If unit2 > -1 Then
                    listX = game.Data.UnitObj(unit2).X
                    listY = game.Data.UnitObj(unit2).Y
                    If v2.Weight(unit3) < 1 Then
                        game.Data.MapObj(0).HexObj(listX, listY).Regime = game.Data.Turn
                    Else
                        game.Data.MapObj(0).HexObj(listX, listY).Regime = regimeOverall
                        game.Data.UnitObj(unit2).Regime = regimeOverall
                    End If
                End If
            End If
        Next unit3
        ' Must follow the regime assignment: a surviving unit whose HQ now belongs to another
        ' regime loses its HQ link.
        For unit3 = 0 To v2.Counter
            If v2.Id(unit3) <> -999 Then
                unit2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(v2.Data5(unit3)))
                If unit2 > -1 Then
                    a3 = game.Data.UnitObj(unit2).HQ
                    If a3 > -1 Then
                        If game.Data.UnitObj(a3).Regime <> game.Data.UnitObj(unit2).Regime Then
                            game.Data.UnitObj(unit2).HQ = -1
                        End If
                    End If

                End If
            End If
        Next unit3
        lookup1 = Val(game.Data.StringListObj(stringId210).GetData2(0, regId, 1, "autocracy", 2))
        lookup28 = Val(game.Data.StringListObj(stringId210).GetData2(0, regId, 1, "democracy", 2))
        lookup29 = Val(game.Data.StringListObj(stringId210).GetData2(0, regId, 1, "meritocracy", 2))
        lookup1 = lookup1
        lookup28 = lookup28
        ' Only meritocracy changes, dropping to two thirds with rounding on the Integer
        ' assignment, so 90 becomes 59.94 and is stored as 60; autocracy and democracy are written
        ' back unchanged.
        lookup29 = lookup29 * 0.666
        game.Data.StringListObj(stringId210).SetData2(0, regId, 1, "autocracy", 2, lookup1, False)
        game.Data.StringListObj(stringId210).SetData2(0, regId, 1, "democracy", 2, lookup28, False)
        game.Data.StringListObj(stringId210).SetData2(0, regId, 1, "meritocracy", 2, lookup29, False)
        'reset necessary stuff from an empire who capitulated
        game.EventRelatedObj.Helper_ResetSecretary(regId)
        Dim timeoutfieldId, timeoutvalue As Integer
        ' The cinematic timeout is the highest column-0 value of the list named by rule variable
        ' 971, divided by 10 with rounding, floored at 0 and raised by 1; a highest value of 37
        ' gives 4 + 1 = 5.
        timeoutfieldId = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
        timeoutvalue = game.Data.StringListObj(timeoutfieldId).GetHighestValue(0, False)
        timeoutvalue = timeoutvalue / 10
        If timeoutvalue < 0 Then timeoutvalue = 0
        timeoutvalue += 1
        If timeoutvalue < 1 Then timeoutvalue = 1

        Dim info As String
        Dim dyn As String
        ' Column 4 of the winning dynasty's row supplies the name shown in both messages.
        dyn = game.Data.StringListObj(stringId).GetData(0, dynastyWinnerId, 4)
        'rebel Zones      : show cinematic:
        If amountRebelZones > 0 Then
            ' The total counts only zones that held units in v3, so the text may read 3 out of 7
            ' even if the regime has more zones.
            info = dyn & " is outraged about your recent refusal to strengthen the Feudal Code. They have risen up against us. "
            info += amountRebelZones.ToString & " out of " & (amountLoyalZones + amountRebelZones).ToString & " Zones have joined the Rebels."
            game.EventRelatedObj.Helper_AddCinematic(timeoutvalue, "Dynastic Uprising", info, "", "shadow/complex1/feudalUprising.jpg", 3, -1, Nothing, -1, -1, "", "")
        Else
            info = dyn & " was outraged about your recent refusal to strengthen the Feudal Code. They rebelled and failed. "
            info += "Their Dynasty members have been either killed or forced into exile during the rebellion."
            game.EventRelatedObj.Helper_AddCinematic(timeoutvalue, "Dynastic Uprising", info, "", "shadow/complex1/feudalUprising.jpg", 3, -1, Nothing, -1, -1, "", "")
        End If
        ' The report reuses whichever message the branch above built.
        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeRevolutionWithoutCinematic, regId, info, -1)
        ' Clears the winning dynasty from every "dynasty" entry in table 160 by setting it to "0",
        ' so later member counts and zone-dynasty checks no longer match it.
        For i = 0 To game.Data.StringListObj(stringId160).Length
            If game.Data.StringListObj(stringId160).Data(i, 1) = "dynasty" Then
                a = Val(game.Data.StringListObj(stringId160).Data(i, 2))
                If a = dynastyWinnerId Then
                    game.Data.StringListObj(stringId160).Data(i, 2) = "0"
                End If
            End If
        Next i
        Helper_SeperateWrongAdvisors(regId)
        Helper_RemoveRebelHQs(newRegimeOverall)

        'done with administration
        SetDSSrelatedStuff(True, False)

    End Sub


End Class
