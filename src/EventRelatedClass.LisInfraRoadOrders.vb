' Runs a road, rail and demolition order for units. A popup picks the kind of work. A setup pass
' checks the selected hex against its zone HQ and builds the movement fields. A feedback pass
' prices the hovered path against the HQ's stock. An implement pass writes the new road values
' onto both facing sides of each path step and deducts the cost. The passes share state only
' through game.EditObj: OrderSubType carries the chosen kind (0 dirt, 1 sealed, 2 rail, 8
' demolish), OrderData holds the HQ unit once setup succeeds, and TempMovePathList holds the path
' that feedback and implement read. Pricing is written out twice, in Hardcoded_Lis_Infra_Implement
' and Helper_Lis_GetRoadCost, so the displayed cost matches the charge only while both copies stay
' identical.
Option Strict Off
Option Explicit On

Imports System.Math
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Resets the order target, then looks for the HQ of the zone on the selected hex. Every early
    ''' exit leaves OrderData at -1, which Feedback reads as no connection.
    ''' </summary>
    Public Sub Hardcoded_Lis_Infra_Setup(ByVal feedback As Integer)

        Dim ScriptDataName As String = "SE_Data"

        Dim i, stamp, a As Integer
        Dim stringlistid1, stringlistid2 As Integer
        stringlistid1 = CheckStringlistID("SE_IO", 158, 0, 0)
        stringlistid2 = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim SE_Present As Integer = game.HandyFunctionsObj.GetStringListByID(stringlistid2)
        Dim regimeid As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim ArrayY As Integer = game.EditObj.OrderSubType

        IO_AddClear()
        ' -1 marks the order as having no target; only the end of a completed setup replaces these
        ' values.
        game.EditObj.OrderData = -1
        game.EditObj.OrderX = -1
        game.EditObj.OrderY = -1

        Dim SelectX As Integer = game.SelectX
        Dim SelectY As Integer = game.SelectY

        ' Mode goes to the multi-start prediction and OrderItem4 to the path prediction from the
        ' selected hex. OrderItem4 (11) is also the MoveCost column that the pricing code uses.
        Dim OrderItem1 As Integer = 8
        Dim Mode As Integer = 9
        Dim OrderItem2 As Integer = 12
        Dim OrderItem3 As Integer = 10
        Dim OrderItem4 As Integer = 11

        Dim SEUnitList As Integer
        SEUnitList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ScriptDataName, 123, 0, 0))

        Dim SEZONEList As Integer
        SEZONEList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(ScriptDataName, 160, 0, 0))

        ' A value below 1 means the selected hex belongs to no zone, so there is nothing to build
        ' from.
        Dim CheckLibVar As Integer = CInt(CheckLibVarHex(SelectX, SelectY, ScriptDataName, "Zones"))
        If CheckLibVar < 1 Then
            Exit Sub
        End If

        Dim ZONEType As Integer
        ' Column 6 of the zone's entry is read as a location id, and that location's HQ unit
        ' becomes the start of the reach check. A missing location or HQ ends setup before any map
        ' state is changed.
        ZONEType = CInt(Val(game.Data.StringListObj(SEUnitList).GetData(0, CheckLibVar, 6)))
        Dim ZoneUnit As Integer
        ZoneUnit = game.HandyFunctionsObj.GetLocationByID(ZONEType)
        Dim hq As Integer = -1
        If ZoneUnit > -1 Then hq = game.Data.LocObj(ZoneUnit).HQ
        If hq < 0 Then Exit Sub

        Dim TempArray(,) As Integer
        ' Saves each hex's AP penalty for the side whose turn it is, so both exits below can put
        ' the values back. While the predictions run, any positive penalty is raised to 9999,
        ' which makes those hexes act as blocked.
        ReDim TempArray(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For i = 0 To game.Data.MapObj(0).MapWidth
            For a = 0 To game.Data.MapObj(0).MapHeight
                TempArray(i, a) = game.Data.MapObj(0).HexObj(i, a).APPenalty(game.Data.Turn)
                If game.Data.MapObj(0).HexObj(i, a).APPenalty(game.Data.Turn) > 0 Then game.Data.MapObj(0).HexObj(i, a).APPenalty(game.Data.Turn) = 9999
            Next
        Next i

        Dim ArielflagB As Integer = 0
        Dim Modifier As Integer = 0
        Dim militarysec As Boolean = False
        ' ArielflagB is only passed to the second prediction; rail (subtype 2) sets it to 1.
        If game.EditObj.OrderSubType = 2 Then
            ArielflagB = 1
        End If
        ' With the navy helper on, Modifier -10 and militarysec change the flags passed to the
        ' multi-start prediction; otherwise both keep their defaults.
        If Helper_NavyEnabled() = True Then
            Modifier = -10
            militarysec = True
        End If
        ' The first prediction spreads from the HQ hex into TempValue(0), and the air helper
        ' toggles one of its flags. Every hex it reaches with a value of 1 or more becomes a start
        ' point for the wider multi-start prediction. The reach check that follows reads
        ' TempValue(0) after both have run.
        If game.EventRelatedObj.Helper_NavyEnabled() = True Then
            Dim navyflag As Boolean = False
            If game.EventRelatedObj.Helper_NavyEnabled() = False Then navyflag = True
            If game.EventRelatedObj.Helper_AirEnabled() = True Then
                game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, game.Data.UnitObj(hq).Map, -1, False, False, True, 0, 999, False, True, navyflag, -1)
            Else
                game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, game.Data.UnitObj(hq).Map, -1, False, False, False, 0, 999, False, True, navyflag, -1)
            End If
            Dim movelist As New CoordList
            For i = 0 To game.Data.MapObj(0).MapWidth
                For a = 0 To game.Data.MapObj(0).MapHeight
                    If game.EditObj.TempValue(0).Value(i, a) >= 1 Then movelist.AddCoord(i, a, 0)
                Next a
            Next i
            game.HandyFunctionsObj.MakeMovePrediction2_multiStart(movelist, game.Data.Turn, Mode, 0, 5000, game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, 0, False, True, militarysec, True, False, Not militarysec, Not militarysec, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, 0, 1.0F, 0, 0, False, Modifier, -1)
        Else
            ' Runs the same two predictions as the branch above, with navyflag set to True.
            Dim navyflag As Boolean = False
            navyflag = True
            If game.EventRelatedObj.Helper_AirEnabled() = True Then
                game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, game.Data.UnitObj(hq).Map, -1, False, False, True, 0, 999, False, True, navyflag, -1)
            Else
                game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, game.Data.UnitObj(hq).Map, -1, False, False, False, 0, 999, False, True, navyflag, -1)
            End If
            Dim movelist As New CoordList
            For i = 0 To game.Data.MapObj(0).MapWidth
                For a = 0 To game.Data.MapObj(0).MapHeight
                    If game.EditObj.TempValue(0).Value(i, a) >= 1 Then movelist.AddCoord(i, a, 0)
                Next a
            Next i
            game.HandyFunctionsObj.MakeMovePrediction2_multiStart(movelist, game.Data.Turn, Mode, 0, 5000, game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y, 0, False, True, militarysec, True, False, Not militarysec, Not militarysec, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, False, False, False, 0, 1.0F, 0, 0, False, Modifier, -1)
        End If

        ' A value of 999 or more at the selected hex counts as no reach from the HQ. In that case
        ' the penalties are restored, the temp field and coordinate list are emptied, and
        ' OrderData stays -1.
        If game.EditObj.TempValue(0).Value(SelectX, SelectY) >= 999 Then
            For i = 0 To game.Data.MapObj(0).MapWidth
                For a = 0 To game.Data.MapObj(0).MapHeight
                    game.Data.MapObj(0).HexObj(i, a).APPenalty(game.Data.Turn) = TempArray(i, a)
                Next
            Next i
            game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
            game.EditObj.TempCoordList = New CoordList
            Exit Sub
        End If


        ' The second prediction starts at the selected hex itself with a limit of 900, and its
        ' returned coordinate list becomes TempCoordList.
        game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
        game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, OrderItem4, 0, 900, SelectX, SelectY, 0, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 19, -1, 0, False, False, False, False, False, 0, 1.0F, ArielflagB, 0, True, 0, -1)

        ' Penalties are restored only after both predictions have run, so the 9999 marks never
        ' outlast this setup.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For a = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(i, a).APPenalty(game.Data.Turn) = TempArray(i, a)
            Next
        Next i

        ' Only here does the order gain a target. Feedback and Implement read OrderData as the HQ
        ' unit whose items pay for the work.
        game.EditObj.OrderData = hq
        game.EditObj.OrderX = SelectX
        game.EditObj.OrderY = SelectY

    End Sub

    ''' <summary>
    ''' Builds the order-bar text, its colour and the udsOrderPossible flag. It starts from an
    ''' empty, colour 1, not-possible state, so any path through the checks that sets nothing leaves
    ''' the order blocked.
    ''' </summary>
    Public Sub Hardcoded_Lis_Infra_Feedback(ByVal feedback As Integer)

        Dim ScriptDataName As String = "SE_Data"

        Dim i, stamp As Integer
        Dim stringlistid1, stringlistid2 As Integer
        stringlistid1 = CheckStringlistID("SE_IO", 158, 0, 0)
        stringlistid2 = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim SE_Present As Integer = game.HandyFunctionsObj.GetStringListByID(stringlistid2)
        Dim regimeid As Integer = game.Data.RegimeObj(game.Data.Turn).id

        IO_AddClear()
        game.EditObj.udsOrderBarFeedbackString = ""
        game.EditObj.udsOrderBarFeedbackColor = 1
        game.EditObj.udsOrderPossible = False

        Dim zonecheck As Integer
        Dim roadlist As SimpleList = Nothing

        ' All pricing feedback depends on rule 540 being 1; with any other value the bar stays
        ' empty and the order stays impossible.
        If game.Data.RuleVar(540) = 1 Then
            If game.EditObj.mouseOverActive = True And game.EditObj.OrderData > -1 Then
                If Not IsNothing(game.EditObj.TempMovePathList) Then
                    ' Prices the hovered path with the same rules Implement charges. The helper
                    ' returns only ids 8 and 2, which become the Industrial Points and Metal parts
                    ' of the text.
                    roadlist = Helper_Lis_GetRoadCost(game.EditObj.OrderSubType, game.EditObj.TempMovePathList)
                    For i = 0 To roadlist.Counter
                        If roadlist.Weight(i) > 0 Then
                            If game.EditObj.udsOrderBarFeedbackString.Length > 0 Then game.EditObj.udsOrderBarFeedbackString &= ", "
                            If roadlist.Id(i) = 8 Then game.EditObj.udsOrderBarFeedbackString &= roadlist.Weight(i).ToString & " Industrial Points"
                            If roadlist.Id(i) = 2 Then game.EditObj.udsOrderBarFeedbackString &= roadlist.Weight(i).ToString & " Metal"
                        End If
                    Next
                End If
                ' An empty string means either that there was no path or that no step needed
                ' paying, for example a demolish path where no road exists.
                If game.EditObj.udsOrderBarFeedbackString = "" Then
                    game.EditObj.udsOrderBarFeedbackString = "No cost"
                    game.EditObj.udsOrderBarFeedbackColor = 3
                Else
                    game.EditObj.udsOrderBarFeedbackString = "Cost: " & game.EditObj.udsOrderBarFeedbackString
                    ' Affordability is checked on a clone, so the HQ's real stock is untouched.
                    ' Weights of 0 for ids 8 and 2 are added before RemoveWeight, and any entry
                    ' left below zero marks a shortfall. Example: the HQ holds 30 of id 8 and the
                    ' path costs 40, leaving -10, so the bar turns colour 2 and the order is
                    ' refused.
                    Dim unitcheck As SimpleList = game.Data.UnitObj(game.EditObj.OrderData).items.list.Clone
                    unitcheck.AddWeight(8, 0, 0, 0, 0, 0, 0, True, False, False)
                    unitcheck.AddWeight(2, 0, 0, 0, 0, 0, 0, True, False, False)
                    unitcheck.RemoveWeight(roadlist)
                    zonecheck = 0
                    For i = 0 To unitcheck.Counter
                        If unitcheck.Weight(i) < 0 Then zonecheck = 1
                    Next i
                    If zonecheck = 1 Then
                        game.EditObj.udsOrderBarFeedbackColor = 2
                        game.EditObj.udsOrderPossible = False
                    Else
                        game.EditObj.udsOrderPossible = True
                        game.EditObj.udsOrderBarFeedbackColor = 3
                    End If
                End If
            Else
                ' Without an active mouse-over or a target from setup, the bar shows the
                ' no-connection message. That message is replaced by the AP penalty message when
                ' the hovered hex lies on the map and has a positive penalty for the current side.
                game.EditObj.udsOrderBarFeedbackString = "No connection to SHQ found (initial Logistical Pts)"
                game.EditObj.udsOrderBarFeedbackColor = 2
                If game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1 Then
                    If game.EditObj.MouseOverX <= game.Data.MapObj(0).MapWidth And game.EditObj.MouseOverY <= game.Data.MapObj(0).MapHeight Then
                        zonecheck = game.Data.MapObj(0).HexObj(game.EditObj.MouseOverX, game.EditObj.MouseOverY).APPenalty(game.Data.Turn)
                        If zonecheck > 0 Then
                            game.EditObj.udsOrderBarFeedbackString = "AP Penalty on Hex (just conquered Hex)"
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Walks TempMovePathList step by step and prices each step exactly as Helper_Lis_GetRoadCost
    ''' does. It writes the resulting road value onto the facing sides of both hexes, then charges
    ''' the summed cost to the HQ in OrderData once at the end.
    ''' </summary>
    Public Sub Hardcoded_Lis_Infra_Implement(ByVal feedback As Integer)

        Dim ScriptDataName As String = "SE_Data"

        Dim stamp, j, i As Integer
        Dim stringlistid1, stringlistid2 As Integer
        stringlistid1 = CheckStringlistID("SE_IO", 158, 0, 0)
        stringlistid2 = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim SE_Present As Integer = game.HandyFunctionsObj.GetStringListByID(stringlistid2)
        Dim regimeid As Integer = game.Data.RegimeObj(game.Data.Turn).id

        IO_AddClear()


        Dim PlayerList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        Dim leadinglight As Integer
        ' leadinglight is read only after turn 0 and when the designer value is at least 188.
        ' Otherwise it stays 0, and the square-root cap below never applies.
        If game.Data.Turn > 0 Then
            If CintVal(game.Data.Designer) >= 188 Then leadinglight = CInt(Val(game.Data.StringListObj(PlayerList).GetData2(0, 133, 1, game.Data.RegimeObj(game.Data.Turn).id, 2)))
        End If

        Dim output As New SimpleList
        Dim OrderItem1 As Integer = 8
        Dim OrderItem4 As Integer = 11

        Dim zonecheck As Integer = 0
        Dim list As CoordList = game.EditObj.TempMovePathList
        ' Each step j joins coord(j) and coord(j+1). ArielflagB is declared with an initializer
        ' inside the loop, so it resets to OrderSubType on every step even after the upgrade
        ' mapping below changes it.
        For j = 0 To list.counter - 1
            Dim ArielflagB As Integer = game.EditObj.OrderSubType
            Dim l1 As Integer = game.Data.MapObj(0).HexObj(list.coord(j).x, list.coord(j).y).LandscapeType
            Dim l2 As Integer = game.Data.MapObj(0).HexObj(list.coord(j + 1).x, list.coord(j + 1).y).LandscapeType
            Dim riverflag1 As Integer = -1
            Dim roadflag1 As Integer = -1
            Dim tempdir1 As Integer
            Dim tempdir2 As Integer
            If j < list.counter Then
                ' HexFacing gives the side of each hex that faces the other, and the -1 turns it
                ' into an index into RiverType and RoadType. A river on either side counts, but an
                ' existing road counts only when both facing sides hold one; otherwise roadflag1
                ' is -1.
                tempdir1 = game.HandyFunctionsObj.HexFacing(list.coord(j).x, list.coord(j).y, 0, list.coord(j + 1).x, list.coord(j + 1).y, 0)
                tempdir2 = game.HandyFunctionsObj.HexFacing(list.coord(j + 1).x, list.coord(j + 1).y, 0, list.coord(j).x, list.coord(j).y, 0)
                riverflag1 = game.Data.MapObj(0).HexObj(list.coord(j).x, list.coord(j).y).RiverType(tempdir1 - 1)
                If riverflag1 = -1 Then riverflag1 = game.Data.MapObj(0).HexObj(list.coord(j + 1).x, list.coord(j + 1).y).RiverType(tempdir2 - 1)
                roadflag1 = game.Data.MapObj(0).HexObj(list.coord(j).x, list.coord(j).y).RoadType(tempdir1 - 1)
                If game.Data.MapObj(0).HexObj(list.coord(j + 1).x, list.coord(j + 1).y).RoadType(tempdir2 - 1) = -1 Then roadflag1 = -1
            End If
            Dim riverpass As Integer = 0
            ' The step's base cost is the larger of the two hexes' MoveCost. Demolish fixes both
            ' at 10. Rail raises any cost above 10 by (cost-10) times cost/100 rounded up, capped
            ' at 9999. Example: cost 30 gives 30+20*1=50, and cost 150 gives 150+140*2=430.
            Dim basecost As Integer = game.Data.LandscapeTypeObj(l1).MoveCost(OrderItem4)
            If ArielflagB = 8 Then basecost = 10
            If ArielflagB = 2 AndAlso basecost > 10 And basecost < 9999 Then
                basecost += CInt((basecost - 10) * Ceiling(basecost / 100))
                If basecost > 9999 Then basecost = 9999
            End If
            Dim basecost2 As Integer = game.Data.LandscapeTypeObj(l2).MoveCost(OrderItem4)
            If ArielflagB = 8 Then basecost2 = 10
            If ArielflagB = 2 AndAlso basecost2 > 10 And basecost2 < 9999 Then
                basecost2 += CInt((basecost2 - 10) * Ceiling(basecost2 / 100))
                If basecost2 > 9999 Then basecost2 = 9999
            End If
            riverpass += Math.Max(basecost, basecost2)
            ' A river crossing adds its movement penalty. With leadinglight at 100 or more, the
            ' total is then cut to ceil(sqrt(total)*7) wherever that is smaller. For example, 100
            ' becomes 70, while 30 stays 30 because ceil(38.3)=39.
            If riverflag1 > -1 Then riverpass += game.Data.RiverTypeObj(riverflag1).MovePenalty(OrderItem4)
            If leadinglight >= 100 Then
                Dim ttemp As Integer = CInt(Ceiling(Sqrt(riverpass) * 7))
                If ttemp < riverpass Then riverpass = ttemp
            End If
            ' canrepair sets which existing road values each kind may be laid over. Dirt goes over
            ' no road or 2; sealed over no road, 0, 2 or 3; rail over no road, 0 or 1; demolish
            ' over any existing road. The step is priced and written only when riverpass is also
            ' positive.
            Dim canrepair As Boolean = False
            If ArielflagB = 0 And roadflag1 = -1 Then canrepair = True
            If ArielflagB = 1 And roadflag1 = -1 Then canrepair = True
            If ArielflagB = 1 And roadflag1 = 0 Then canrepair = True
            If roadflag1 < ArielflagB And Not ArielflagB = 8 Then canrepair = True
            If ArielflagB = 0 And roadflag1 = 2 Then canrepair = True
            If ArielflagB = 1 And roadflag1 = 2 Then canrepair = True
            If ArielflagB = 1 And roadflag1 = 3 Then canrepair = True
            If ArielflagB = 8 And roadflag1 > -1 Then canrepair = True
            If canrepair = True And riverpass > 0 Then
                Dim imp As Integer = 0
                Dim metal As Integer = 0
                ' The base rates apply to a step whose cost total is 10: dirt 20, sealed 50, rail
                ' 30 plus 30 metal, demolish 5. They are scaled by riverpass/10 and rounded up.
                ' Example: dirt across a riverpass of 25 costs ceil(20*25/10)=50.
                If ArielflagB = 0 Then imp = 20
                If ArielflagB = 1 Then imp = 50
                If ArielflagB = 2 Then imp = 30
                If ArielflagB = 2 Then metal = 30
                If ArielflagB = 8 Then imp = 5
                imp = CInt(Ceiling(imp * riverpass / 10))
                ' Upgrades are discounted. Sealed over 0 or 3 pays 30/50 of the price; rail over 0
                ' or 1, and dirt or sealed over 2 to 4, pay half. CInt rounds halves to even, so
                ' 45/2 gives 22 and 75/2 gives 38. Metal is not discounted.
                If ArielflagB = 1 And (roadflag1 = 0 Or roadflag1 = 3) Then
                    imp = CInt(Ceiling(imp * 30 / 50))
                ElseIf ArielflagB = 2 And (roadflag1 = 0 Or roadflag1 = 1) Then
                    imp = CInt(imp / 2)
                ElseIf (ArielflagB = 0 Or ArielflagB = 1) And (roadflag1 >= 2 And roadflag1 <= 4) Then
                    imp = CInt(imp / 2)
                End If
                ' Industrial points go into output under id 8 and metal under id 2, the ids that
                ' Feedback turns into text.
                If imp > 0 Then output.AddWeight(OrderItem1, imp, 0, 0, 0, 0, 0, True, False, False)
                metal = CInt(Ceiling(metal * riverpass / 10))
                If metal > 0 Then output.AddWeight(2, metal, 0, 0, 0, 0, 0, True, False, False)
                ' Laying one kind over another stores a combined value. Rail over 0, or dirt over
                ' 2, gives 3. Rail over 1, or sealed over 2 or 3, gives 4. Every other case writes
                ' the chosen kind itself.
                If roadflag1 = 0 And ArielflagB = 2 Then
                    ArielflagB = 3
                End If
                If roadflag1 = 1 And ArielflagB = 2 Then
                    ArielflagB = 4
                End If
                If roadflag1 = 2 And ArielflagB = 0 Then
                    ArielflagB = 3
                End If
                If roadflag1 = 2 And ArielflagB = 1 Then
                    ArielflagB = 4
                End If
                If roadflag1 = 3 And ArielflagB = 1 Then
                    ArielflagB = 4
                End If
                If j < list.counter Then
                    ' Demolish clears the road on both facing sides and zeroes the traffic stored
                    ' for those sides. Each hex's traffic record is read, changed and written
                    ' back.
                    If ArielflagB = 8 Then
                        game.Data.MapObj(0).HexObj(list.coord(j).x, list.coord(j).y).RoadType(tempdir1 - 1) = -1
                        game.Data.MapObj(0).HexObj(list.coord(j + 1).x, list.coord(j + 1).y).RoadType(tempdir2 - 1) = -1
                        Dim Traffic As NeighboursExtra = game.HandyFunctionsObj.GetLisTraffic(list.coord(j).x, list.coord(j).y)
                        Traffic.data(tempdir1 - 1) = 0
                        game.HandyFunctionsObj.SetLisTraffic(list.coord(j).x, list.coord(j).y, Traffic)
                        Traffic = game.HandyFunctionsObj.GetLisTraffic(list.coord(j + 1).x, list.coord(j + 1).y)
                        Traffic.data(tempdir2 - 1) = 0
                        game.HandyFunctionsObj.SetLisTraffic(list.coord(j + 1).x, list.coord(j + 1).y, Traffic)
                    Else
                        game.Data.MapObj(0).HexObj(list.coord(j).x, list.coord(j).y).RoadType(tempdir1 - 1) = ArielflagB
                        game.Data.MapObj(0).HexObj(list.coord(j + 1).x, list.coord(j + 1).y).RoadType(tempdir2 - 1) = ArielflagB
                    End If
                End If
            End If
        Next j

        ' The summed cost of the whole path is removed from the HQ's items in one call, after all
        ' steps have been written.
        game.Data.UnitObj(game.EditObj.OrderData).items.list.RemoveWeight(output)

    End Sub

    ''' <summary>
    ''' Returns the cost of laying roadType along roadList without touching the map, as a SimpleList
    ''' with id 8 for industrial points and id 2 for metal. Each step uses the same base costs,
    ''' river penalty, leadinglight cap, canrepair rules and discounts as Implement. A roadList
    ''' whose counter is 0 runs no steps and yields an empty list, as does a path where canrepair
    ''' admits no step.
    ''' </summary>
    Public Function Helper_Lis_GetRoadCost(ByVal roadType As Integer, ByVal roadList As CoordList) As SimpleList

        Dim output As New SimpleList
        Dim OrderItem1 As Integer = 8
        Dim OrderItem4 As Integer = 11

        Dim PlayerList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        Dim leadinglight As Integer
        If game.Data.Turn > 0 Then
            If CintVal(game.Data.Designer) >= 188 Then leadinglight = CInt(Val(game.Data.StringListObj(PlayerList).GetData2(0, 133, 1, game.Data.RegimeObj(game.Data.Turn).id, 2)))
        End If

        Dim j As Integer
        For j = 0 To roadList.counter - 1
            Dim ArielflagB As Integer = roadType
            Dim l1 As Integer = game.Data.MapObj(0).HexObj(roadList.coord(j).x, roadList.coord(j).y).LandscapeType
            Dim l2 As Integer = game.Data.MapObj(0).HexObj(roadList.coord(j + 1).x, roadList.coord(j + 1).y).LandscapeType
            Dim riverflag1 As Integer = -1
            Dim roadflag1 As Integer = -1
            Dim tempdir1 As Integer
            Dim tempdir2 As Integer
            If j < roadList.counter Then
                tempdir1 = game.HandyFunctionsObj.HexFacing(roadList.coord(j).x, roadList.coord(j).y, 0, roadList.coord(j + 1).x, roadList.coord(j + 1).y, 0)
                tempdir2 = game.HandyFunctionsObj.HexFacing(roadList.coord(j + 1).x, roadList.coord(j + 1).y, 0, roadList.coord(j).x, roadList.coord(j).y, 0)
                riverflag1 = game.Data.MapObj(0).HexObj(roadList.coord(j).x, roadList.coord(j).y).RiverType(tempdir1 - 1)
                If riverflag1 = -1 Then riverflag1 = game.Data.MapObj(0).HexObj(roadList.coord(j + 1).x, roadList.coord(j + 1).y).RiverType(tempdir2 - 1)
                roadflag1 = game.Data.MapObj(0).HexObj(roadList.coord(j).x, roadList.coord(j).y).RoadType(tempdir1 - 1)
                If game.Data.MapObj(0).HexObj(roadList.coord(j + 1).x, roadList.coord(j + 1).y).RoadType(tempdir2 - 1) = -1 Then roadflag1 = -1
            End If
            Dim riverpass As Integer = 0
            Dim basecost As Integer = game.Data.LandscapeTypeObj(l1).MoveCost(OrderItem4)
            If ArielflagB = 8 Then basecost = 10
            If ArielflagB = 2 AndAlso basecost > 10 And basecost < 9999 Then
                basecost += CInt((basecost - 10) * Ceiling(basecost / 100))
                If basecost > 9999 Then basecost = 9999
            End If
            Dim basecost2 As Integer = game.Data.LandscapeTypeObj(l2).MoveCost(OrderItem4)
            If ArielflagB = 8 Then basecost2 = 10
            If ArielflagB = 2 AndAlso basecost2 > 10 And basecost2 < 9999 Then
                basecost2 += CInt((basecost2 - 10) * Ceiling(basecost2 / 100))
                If basecost2 > 9999 Then basecost2 = 9999
            End If
            riverpass += Math.Max(basecost, basecost2)
            If riverflag1 > -1 Then riverpass += game.Data.RiverTypeObj(riverflag1).MovePenalty(OrderItem4)
            If leadinglight >= 100 Then
                Dim ttemp As Integer = CInt(Ceiling(Sqrt(riverpass) * 7))
                If ttemp < riverpass Then riverpass = ttemp
            End If
            Dim canrepair As Boolean = False
            If ArielflagB = 0 And roadflag1 = -1 Then canrepair = True
            If ArielflagB = 1 And roadflag1 = -1 Then canrepair = True
            If ArielflagB = 1 And roadflag1 = 0 Then canrepair = True
            If roadflag1 < ArielflagB And Not ArielflagB = 8 Then canrepair = True
            If ArielflagB = 0 And roadflag1 = 2 Then canrepair = True
            If ArielflagB = 1 And roadflag1 = 2 Then canrepair = True
            If ArielflagB = 1 And roadflag1 = 3 Then canrepair = True
            If ArielflagB = 8 And roadflag1 > -1 Then canrepair = True
            If canrepair = True And riverpass > 0 Then
                Dim imp As Integer = 0
                Dim metal As Integer = 0
                If ArielflagB = 0 Then imp = 20
                If ArielflagB = 1 Then imp = 50
                If ArielflagB = 2 Then imp = 30
                If ArielflagB = 8 Then imp = 5
                If ArielflagB = 2 Then metal = 30
                imp = CInt(Ceiling(imp * riverpass / 10))
                If ArielflagB = 1 And (roadflag1 = 0 Or roadflag1 = 3) Then
                    imp = CInt(Ceiling(imp * 30 / 50))
                ElseIf ArielflagB = 2 And (roadflag1 = 0 Or roadflag1 = 1) Then
                    imp = CInt(imp / 2)
                ElseIf (ArielflagB = 0 Or ArielflagB = 1) And (roadflag1 >= 2 And roadflag1 <= 4) Then
                    imp = CInt(imp / 2)
                End If
                If imp > 0 Then output.AddWeight(OrderItem1, imp, 0, 0, 0, 0, 0, True, False, False)
                metal = CInt(Ceiling(metal * riverpass / 10))
                If metal > 0 Then output.AddWeight(2, metal, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next j

        Return output

    End Function

    ''' <summary>
    ''' Drives a two-stage popup through the ROADCHOICE key. With no choice yet (0), it lists the
    ''' options, each button carrying its own ROADCHOICE value. A later call maps 1, 2, 3 and 8 to
    ''' OrderSubType 0, 1, 2 and 8 and switches the order mode to 36, while 9 clears both the mode
    ''' and the order type.
    ''' </summary>
    Public Sub Hardcoded_Lis_Infra_SelectOrder(ByVal feedback As Integer)

        Dim ScriptDataName As String = "SE_Data"

        Dim regimeid As Integer
        Dim stringlistid1, stringlistid2 As Integer
        stringlistid1 = CheckStringlistID("SE_IO", 158, 0, 0)
        stringlistid2 = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim SE_Present As Integer = game.HandyFunctionsObj.GetStringListByID(stringlistid2)
        regimeid = game.Data.RegimeObj(game.Data.Turn).id

        Dim stamp As Integer

        Dim rx As Integer = 50
        Dim ry2 As Integer = 50
        Dim rxx As Integer = 1000

        Dim FoorRoadPButton As Integer = CInt(Val(CheckUDSKey("ROADCHOICE", "", 0, 0)))

        stamp = CheckGetEventByLib("SE_Present", 588, 0, 0)

        SetUDSKey("POPUP", 1)

        IO_AddClear()

        If FoorRoadPButton = 0 Then

            IO_AddText("What kind of road do you want to build?", rx, ry2, rxx, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            ry2 += 40
            IO_AddButton("Dirt Road", rx, ry2, 220, "ROADCHOICE", 1, 0, "Dirt Roads are cheap, but not as effective.", stamp, 0)
            ' The per-hex figures shown are the base rates, which equal the charge for a step
            ' whose cost total is 10; steps with a higher total scale them up.
            IO_AddText("Dirt road costs 20 IP per hex.", rx + 230, ry2 + 5, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ry2 += 40
            ' Sealed road is offered only when tech 95 stands at 100 or more. Otherwise a note
            ' fills its row and no button carries the value 2.
            If Helper_CheckTech(regimeid, 95) >= 100 Then
                IO_AddButton("Sealed Road", rx, ry2, 220, "ROADCHOICE", 2, 0, "More expansive but provides better range for LIS and lower AP cost for wheeled vehicles.", stamp, 0)
                IO_AddText("Sealed road costs 50 IP per hex.", rx + 230, ry2 + 5, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                IO_AddText("You still need to research Sealed Roads.", rx, ry2 + 5, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If
            ry2 += 40
            IO_AddButton("Rail", rx, ry2, 220, "ROADCHOICE", 3, 0, "More expansive but provides better range for LIS and lower AP cost for maglev logistics.", stamp, 0)
            IO_AddText("Rail costs 30 IP + 30 Metal per hex.", rx + 230, ry2 + 5, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            ry2 += 60
            ry2 += IO_AddTextAndReturnHeight("Or maybe you'd like to demolish some roads?", rx, ry2, rxx, IO_ColNr.Black, IO_FontNr.RegularBold)
            ry2 += 20
            IO_AddButton("Demolish Infra", rx, ry2, 220, "ROADCHOICE", 8, 0, "Demolish existing Roads or Rails.", stamp, 0)
            IO_AddText("Demolishing costs 5 IP per hex.", rx + 230, ry2 + 5, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            ry2 += 60
            IO_AddText("Or if none of the above you can abort.", rx, ry2, rxx, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
            ry2 += 40
            IO_AddButton("Abort", rx, ry2, 220, "ROADCHOICE", 9, 0, "Cancel starting road construction", stamp, 0)

        ElseIf FoorRoadPButton <= 3 Or FoorRoadPButton = 8 Then

            If FoorRoadPButton = 1 Then
                game.EditObj.OrderSubType = 0
            End If
            If FoorRoadPButton = 2 Then
                game.EditObj.OrderSubType = 1
            End If
            If FoorRoadPButton = 3 Then
                game.EditObj.OrderSubType = 2
            End If
            If FoorRoadPButton = 8 Then
                game.EditObj.OrderSubType = 8
            End If

            game.EditObj.udsUnitOrderMode = 36

        ElseIf FoorRoadPButton = 9 Then
            game.EditObj.udsUnitOrderMode = 0
            game.EditObj.OrderType = 0
        End If

    End Sub

End Class
