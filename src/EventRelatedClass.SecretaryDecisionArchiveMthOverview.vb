' Builds two secretary screens for the regime whose turn it is, each filling the shared string
' list found through SE_IO 391 as a table and passing it to IO_AddTable. The archive screen walks
' the decision and stratagem list from its last row back. It keeps rows belonging to the current
' regime, resolves each target to a readable name through the regime, zone, character and
' historical unit tables, and attaches a hover text per row. The trade house overview first
' records which zone values lie on hexes the player can see. It then keeps the trade houses the
' player has intel on or a stake in, gathers their shareholdings into a weighted list, sorts it,
' and fills up to three shareholder columns with colour data. Both methods clear and refill that
' same presentation list and switch EditObj into tab-open mode before adding the table, so only
' the table built last stays in that list.
Option Strict Off
Option Explicit On


Partial Public Class EventRelatedClass


    Public Sub ExecHardcodedStory_Secretary_DecisionArchive(storyId As Integer, instance1id As Integer, instance2id As Integer)
        'this is the archive with all decisions ever in the game, that related to ds alternative or related regime or related with its zone
        'fetch relevant strings
        Dim sl As String = "SE_Data"

        '' desire list
        Dim re As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim dd As Integer
        Dim lastStory As Integer
        ' The regime is taken at index game.Data.Turn, but every row filter below compares its id,
        ' not the index.
        Dim regimeid As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' These are indexes into game.Data.StringListObj, resolved from library list ids. The zone
        ' list is read with column 0 as id and column 7 as name, and the character list with
        ' columns 3 and 4 as name parts.
        Dim rg1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sl, 497, 0, 0))
        Dim zo1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sl, 123, 0, 0))
        Dim ch1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sl, 196, 0, 0))
        Dim sortSl As SimpleList
        Dim strtSl As StringListClass

        Dim txt As String = "Decision and Stratagem Archive"
        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(txt, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)
        sortSl = New SimpleList
        Dim i, j, stratid, decid, round As Integer
        ' The loops here run 0 To Length, reading Length as the last row index. The same reading
        ' lets TempDesc(strtSl.Length, ...) further down address the row that was just added.
        For i = 0 To game.Data.StringListObj(zo1).Length
            stratid = Val(game.Data.StringListObj(zo1).Data(i, 0))
            decid = Val(game.Data.StringListObj(zo1).Data(i, 8))
            ' Column 8 of the zone list is compared with the regime id, so sortSl ends up with the
            ' ids of the zones tied to the current regime.
            If decid = regimeid Then
                sortSl.Add(stratid, 1, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        sortSl.Sort()
        Dim y As Integer = 40
        txt = "Sir, feel free to browse our archives as long as you like."
        IO_AddText(txt, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        ' The greeting takes 25 pixels, so y is 65 here and the table later starts at 65 + 50 - 10
        ' = 105.
        y += 25

        Dim half As Integer



        Dim curX As Integer
        Dim xCur As Integer
        Dim yCur As Integer
        ' half is never assigned before this, so curX and half stay 0, while xCur carries the
        ' current y down to the table position.
        curX = half
        xCur = y
        yCur = 1
        Dim newListNr As Integer
        newListNr = CheckGetEventByLib("SE_Present", 902, 0, 0)
        ' Tab-open mode is switched on with a fresh list holding the single entry 1 before the
        ' table is created.
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList()
        game.EditObj.udsInsideTabOpenModeList.Add(yCur, 1, 0, 0, 0, 0, 0, True, False)
        half = curX
        y = xCur + 50
        Dim strtList_id As Integer = game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0)
        Dim strtll_presents As Integer = game.HandyFunctionsObj.GetStringListByID(strtList_id)
        strtSl = game.Data.StringListObj(strtll_presents)
        ' This list is shared with the trade house overview, so Clear drops whatever that screen
        ' left behind before the four archive columns are defined.
        strtSl.Clear()
        strtSl.AddCol(0, "Round".ToUpper)
        strtSl.AddCol(1, "Type".ToUpper)
        strtSl.AddCol(2, "Target".ToUpper)
        strtSl.AddCol(3, "Title".ToUpper)
        ' Round is typed as a number and the other three columns as text.
        strtSl.ColValueType(0) = NewEnums.LibVarValueType.Number
        strtSl.ColValueType(1) = NewEnums.LibVarValueType.Text
        strtSl.ColValueType(2) = NewEnums.LibVarValueType.Text
        strtSl.ColValueType(3) = NewEnums.LibVarValueType.Text
        ' The four widths add up to 800, inside the 820 pixel table width passed at the end.
        strtSl.ColWidth(0) = 80
        strtSl.ColWidth(1) = 80
        strtSl.ColWidth(2) = 240
        strtSl.ColWidth(3) = 400

        Dim type As Integer
        Dim targettype As Integer
        Dim targetid As Integer
        Dim content As Integer
        Dim title As String
        Dim desc As String
        Dim StrType As String
        Dim targetname As String
        Dim regindex As Integer
        Dim zoneid As Integer
        ' Rows are walked from last to first, so the table shows the entries in reverse of their
        ' stored order.
        For i = game.Data.StringListObj(rg1).Length To 0 Step -1
            stratid = Val(game.Data.StringListObj(rg1).Data(i, 0))
            If stratid = regimeid Then
                ' Columns in use are 0 regime id, 1 round, 2 type, 3 content, 4 title, 5
                ' description, 6 target type and 7 target id.
                round = Val(game.Data.StringListObj(rg1).Data(i, 1))
                type = Val(game.Data.StringListObj(rg1).Data(i, 2))
                content = Val(game.Data.StringListObj(rg1).Data(i, 3))
                targettype = Val(game.Data.StringListObj(rg1).Data(i, 6))
                targetid = Val(game.Data.StringListObj(rg1).Data(i, 7))
                title = game.Data.StringListObj(rg1).Data(i, 4)
                desc = game.Data.StringListObj(rg1).Data(i, 5)
                ' Type codes other than 1, 2 and 3, and target types outside 0 to 6, fall through
                ' to the "???" label.
                StrType = "???"
                If type = 1 Then StrType = "STRAT"
                If type = 2 Then StrType = "DEC"
                If type = 3 Then StrType = "MESS"
                targetname = "???"
                If targettype = 0 Then targetname = "National"
                If targettype = 1 Then targetname = "Organisation"
                If targettype = 2 Then targetname = "Regime"
                If targettype = 3 Then targetname = "Zone"
                If targettype = 4 Then targetname = "Leader"
                If targettype = 5 Then targetname = "Unit"
                If targettype = 6 Then targetname = "HQ"
                ' A decision with a positive content value gets a suffix, so type 2 with content 3
                ' shows as "DEC(del)". Strategems and messages never get it.
                If content > 0 And type = 2 Then StrType += "(del)"
                Dim addname As String = ""
                If targettype = 2 Then
                    ' GetRegimeByID returns an index, or -1 when no regime has that id, in which
                    ' case the bare "Regime" label is kept.
                    regindex = game.HandyFunctionsObj.GetRegimeByID(targetid)
                    If regindex > -1 Then
                        addname = game.Data.RegimeObj(regindex).Name
                    End If
                End If
                If targettype = 3 Then
                    ' Zone names come from the zone list row whose column 0 equals the target id.
                    If game.Data.StringListObj(zo1).FindRow(0, targetid) > -1 Then
                        addname = game.Data.StringListObj(zo1).getData(0, targetid, 7)
                    End If
                End If
                If targettype = 4 Then
                    If game.Data.StringListObj(ch1).FindRow(0, targetid) > -1 Then
                        addname = game.Data.StringListObj(ch1).getData(0, targetid, 3) & " " & game.Data.StringListObj(ch1).getData(0, targetid, 4)
                        ' Only leader titles have the <CHARNAME> placeholder filled, using the
                        ' first and last name joined by a space.
                        If InStr(title, "<CHARNAME>") > 0 Then
                            title = title.Replace("<CHARNAME>", addname)
                        End If
                    End If
                End If
                ' Units and HQs share the historical unit lookup, so both show that unit's name.
                If targettype = 5 Or targettype = 6 Then
                    regindex = game.HandyFunctionsObj.GetHistoricalUnitByID(targetid)
                    If regindex > -1 Then
                        addname = game.Data.HistoricalUnitObj(regindex).Name
                    End If
                End If
                ' A name must be longer than one character to be appended, giving for example
                ' "Regime: " followed by the regime name.
                If addname.Length > 1 Then targetname += ": " & addname
                ' AddRowWithData takes 29 values; only the first four carry data here.
                strtSl.AddRowWithData(round.ToString, StrType, targetname, title, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                ' The hover text for the Title column is the title, a blank line, then the
                ' description.
                strtSl.TempDesc(strtSl.Length, 3) = title & vbNewLine & vbNewLine & desc

            End If
        Next
        ' On a 1080 pixel screen h = 350, or 570 with GuiDown. On a 900 pixel screen the result of
        ' 170 is raised to the 200 minimum.
        Dim h As Integer = game.ScreenHeight - 730
        If game.EditObj.GuiDown = True Then h += 220
        If h < 200 Then h = 200
        y -= 10
        IO_AddTable(strtll_presents, 0, y, 820, h, 25)


    End Sub

    Public Sub ExecHardcodedStory_Secretary_MTHoverview(storyId As Integer, instance1id As Integer, instance2id As Integer)
        'fetch relevant strings
        Dim sl As String = "SE_Data"

        '' desire list
        Dim re As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Trade house rows hold id in column 0, zone in column 1, type in column 2 and name in
        ' column 3. The property list (ps) holds mth id, key and value in columns 0, 1 and 2. The
        ' stake list (tr2) holds mth id, regime id, kind ("comm" or "stock") and amount. tr1 pairs
        ' a zone value with an mth id.
        Dim regimeid As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim zo1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sl, 123, 0, 0))
        Dim ch1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sl, 196, 0, 0))
        Dim co1 As Integer
        Dim mths As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim tr1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim tr2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim ps As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim mthLic As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))

        Dim w As Integer
        Dim dd As Integer
        Dim lastStory As Integer
        Dim sortSl As SimpleList
        Dim strtSl As StringListClass
        Dim zoneHexIds As SimpleList
        Dim simpleListMthForZone = New SimpleList
        ' Hexes carry their zone number in the "Zones" library variable of SE_Data; a value of 0
        ' or less means no zone.
        Dim keyZoneLibVarId = game.Data.FindLibVar("Zones", sl)
        Dim i, j, mthId As Integer
        Dim y As Integer
        ' Both bounds are inclusive, matching the other loops that treat width and height as last
        ' indexes.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                Dim v = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(keyZoneLibVarId)
                If v > 0 Then

                    ' With fog off every zoned hex counts. With fog on, a hex counts only if
                    ' LastLT for the current turn is above -1 or it has any MaxRecon. The result
                    ' is the set of zone values later looked up with FindNr.
                    If game.Data.ShrowdOn = False Then
                        simpleListMthForZone.AddWeight(v, 1, 0, 0, 0, 0, 0, True, False, False)
                    Else
                        If game.Data.MapObj(0).HexObj(i, j).LastLT(game.Data.Turn) > -1 Then
                            simpleListMthForZone.AddWeight(v, 1, 0, 0, 0, 0, 0, True, False, False)
                        ElseIf game.Data.MapObj(0).HexObj(i, j).MaxRecon > 0 Then
                            simpleListMthForZone.AddWeight(v, 1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            Next
        Next
        Dim txt As String = "MTH Overview"
        IO_AddText("SUBJECT:", 0, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        IO_AddTextAndReturnHeight(txt, -3, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)
        sortSl = New SimpleList
        Dim mthForRegimeList As SimpleList
        mthForRegimeList = New SimpleList
        Dim mthForRegimeSortList As SimpleList
        mthForRegimeSortList = New SimpleList
        Dim boolMth As Boolean
        For i = 0 To game.Data.StringListObj(mths).Length
            boolMth = False
            mthId = Val(game.Data.StringListObj(mths).Data(i, 0))
            Dim zoneid As Integer = Val(game.Data.StringListObj(mths).Data(i, 1))
            Dim type As Integer = Val(game.Data.StringListObj(mths).Data(i, 2))
            ' Only type 1 rows are treated as trade houses; every other type is skipped entirely.
            If type = 1 Then
                Dim commStock As Integer = Val(game.Data.StringListObj(tr2).GetData3(0, mthId, 1, regimeid, 2, "comm", 3))
                Dim stockStock As Integer = Val(game.Data.StringListObj(tr2).GetData3(0, mthId, 1, regimeid, 2, "stock", 3))
                Dim alliance As Integer = Val(game.Data.StringListObj(ps).GetData2(0, mthId, 1, "alliance", 2))
                ' Later checks overwrite earlier ones: 0 means no stake, 1 a commercial stake, 2
                ' shares or alliance. Debug mode forces 2. For example, comm 5, stock 0 and a
                ' foreign alliance give 1.
                Dim targetType As Integer = 0
                If commStock > 0 Then targetType = 1
                If stockStock > 0 Then targetType = 2
                If alliance = regimeid Then targetType = 2
                If game.EventRelatedObj.Helper_IsDebug Then targetType = 2
                Dim name As String = game.Data.StringListObj(mths).Data(i, 3)

                Dim zoneName As String = ""

                boolMth = False
                Dim intel As SimpleList
                intel = OceanStories_CanRegSee(regimeid, mthId, False, False)
                ' The intel list counts as non-empty when Counter is above -1, since Counter holds
                ' the last index.
                If intel.Counter > -1 Then boolMth = True
                If game.Data.ShrowdOn = False Then boolMth = True
                If targetType > 0 Then boolMth = True
                If boolMth = True Then
                    Dim regCount As Integer = 0
                    ' regCount counts the tr1 links from this house to zones present in the
                    ' visible-zone list. It becomes the weight read back as the Zones column.
                    For j = 0 To game.Data.StringListObj(tr1).Length
                        If simpleListMthForZone.FindNr(Val(game.Data.StringListObj(tr1).Data(j, 0)), -1, -1, -1, -1, -1) > -1 Then
                            If Val(game.Data.StringListObj(tr1).Data(j, 1)) = mthId Then
                                regCount += 1
                            End If
                        End If
                    Next
                    mthForRegimeList.Add(mthId, regCount, 0, 0, 0, 0, 0, False, False)
                    Dim totalStock As Integer = Val(game.Data.StringListObj(ps).GetData2(0, mthId, 1, "totalStock", 2))
                    Dim ownStock As Integer = Val(game.Data.StringListObj(ps).GetData2(0, mthId, 1, "ownStock", 2))
                    ' The entry with Data1 0 represents the house's own holding (total plus own
                    ' stock). Each regime holding below stores the regime index in Data1.
                    mthForRegimeSortList.AddWeight(mthId, totalStock + ownStock, 0, 0, 0, 0, 0, True, True, False)
                    For j = 0 To game.Data.StringListObj(tr2).Length
                        Dim mthId2 As Integer = Val(game.Data.StringListObj(tr2).Data(j, 0))
                        If mthId2 = mthId Then
                            Dim reg As Integer = Val(game.Data.StringListObj(tr2).Data(j, 1))
                            Dim stockname As String = game.Data.StringListObj(tr2).Data(j, 2)
                            Dim shares As Integer = Val(game.Data.StringListObj(tr2).Data(j, 3))
                            If stockname.ToLower = "stock" Then
                                If shares > 0 Then
                                    ' regCount is reused here for the regime index, which is safe
                                    ' only because the zone count was already stored on the line
                                    ' above.
                                    regCount = game.HandyFunctionsObj.GetRegimeByID(reg)
                                    If regCount > -1 Then
                                        mthForRegimeSortList.AddWeight(mthId, shares, regCount, 0, 0, 0, 0, True, True, False)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' The later scan fills shareholder columns in list order, so this sort decides which
        ' holder ends up under Main Shareh.
        mthForRegimeSortList.ReverseSortHighSpeed(False)

        y = 40
        txt = "There are no Maritime Trade Houses whose location is known to you."
        ' Counter is the last index: -1 keeps the "no houses" text, 0 means one house, and Counter
        ' 2 reads "There are 3".
        If mthForRegimeList.Counter = 0 Then
            txt = "There is 1 Maritime Trade House whose location is known to you."
        ElseIf mthForRegimeList.Counter > 0 Then
            txt = "There are " & (mthForRegimeList.Counter + 1).ToString & " Maritime Trade Houses with locations known to you."
        End If

        ' IO_AddText returns the height it used, which advances y before the table offset is
        ' taken.
        y += IO_AddText(txt, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        Dim half As Integer
        Dim curX As Integer
        Dim xCur As Integer
        Dim yCur As Integer
        curX = half
        xCur = y
        yCur = 1
        Dim newListNr As Integer
        newListNr = CheckGetEventByLib("SE_Present", 902, 0, 0)
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList()
        game.EditObj.udsInsideTabOpenModeList.Add(yCur, 1, 0, 0, 0, 0, 0, True, False)
        half = curX
        y = xCur + 50
        Dim strtList_id As Integer = game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0)
        Dim strtll_presents As Integer = game.HandyFunctionsObj.GetStringListByID(strtList_id)
        strtSl = game.Data.StringListObj(strtll_presents)
        ' The same shared list is cleared and redefined with seven columns whose widths add up to
        ' 780.
        strtSl.Clear()
        strtSl.AddCol(0, "MTH Name".ToUpper)
        strtSl.AddCol(1, "Recon".ToUpper)
        strtSl.AddCol(2, "Zones".ToUpper)
        strtSl.AddCol(3, "Ships".ToUpper)
        strtSl.AddCol(4, "MTH Shares".ToUpper)
        strtSl.AddCol(5, "Main Shareh.".ToUpper)
        strtSl.AddCol(6, "Other Shareh.".ToUpper)
        strtSl.ColValueType(0) = NewEnums.LibVarValueType.Text
        strtSl.ColValueType(1) = NewEnums.LibVarValueType.Text
        strtSl.ColValueType(2) = NewEnums.LibVarValueType.Number
        strtSl.ColValueType(3) = NewEnums.LibVarValueType.Number
        strtSl.ColValueType(4) = NewEnums.LibVarValueType.Number
        strtSl.ColValueType(5) = NewEnums.LibVarValueType.Number
        strtSl.ColValueType(6) = NewEnums.LibVarValueType.Number
        strtSl.ColWidth(0) = 240
        strtSl.ColWidth(1) = 80
        strtSl.ColWidth(2) = 80
        strtSl.ColWidth(3) = 80
        strtSl.ColWidth(4) = 90
        strtSl.ColWidth(5) = 105
        strtSl.ColWidth(6) = 105

        Dim specialData As SimpleList
        specialData = New SimpleList
        ' One table row is built per house kept above, in the order they appear in the trade house
        ' list.
        For i = 0 To mthForRegimeList.Counter
            mthId = mthForRegimeList.id(i)
            ' The stake is recomputed the same way as in the filter, adding a label where ALLY
            ' overrides SHARE and SHARE overrides COMM. Debug raises targetType but leaves the
            ' label as is.
            Dim commStock As Integer = Val(game.Data.StringListObj(tr2).GetData3(0, mthId, 1, regimeid, 2, "comm", 3))
            Dim stockStock As Integer = Val(game.Data.StringListObj(tr2).GetData3(0, mthId, 1, regimeid, 2, "stock", 3))
            Dim alliance As Integer = Val(game.Data.StringListObj(ps).GetData2(0, mthId, 1, "alliance", 2))
            Dim targetType As Integer = 0
            Dim targetType2 As String = "none"
            If commStock > 0 Then targetType = 1 : targetType2 = "COMM"
            If stockStock > 0 Then targetType = 2 : targetType2 = "SHARE"
            If alliance = regimeid Then targetType = 2 : targetType2 = "ALLY"
            If game.EventRelatedObj.Helper_IsDebug Then targetType = 2
            Dim name As String = game.Data.StringListObj(mths).GetData(0, mthId, 3) & " MTH"
            ' The weight stored earlier is the count of visible zones linked to this house.
            Dim simplelistVal As Integer = mthForRegimeList.Weight(i)
            Dim shipCount As Integer = Val(game.Data.StringListObj(ps).GetData2(0, mthId, 1, "ships", 2))
            Dim regOwnStock As Integer = 0
            Dim regOwnStock2 As Integer = 0
            Dim regOwnStock3 As Integer = 0
            Dim targetType3 As String = ""
            Dim desc1 As String = ""
            Dim desc2 As String = ""
            Dim desc3 As String = ""
            ' ownidx looks up an entry for this house weighted by the current turn index. A result
            ' below 1 lets other regimes' names be masked.
            Dim ownidx As Integer = mthForRegimeSortList.FindWeight(mthId, game.Data.Turn, -1, -1, -1, -1)
            If targetType > 0 Then
                For j = 0 To mthForRegimeSortList.Counter
                    If mthForRegimeSortList.id(j) = mthId Then


                        Dim shares = mthForRegimeSortList.Weight(j)
                        Dim regId = mthForRegimeSortList.Data1(j)
                        Dim removeIt As Boolean = False
                        Dim prefix As String = "MTH it self owns " & shares.ToString & " of its shares."
                        If regId <> 0 Then
                            prefix = game.Data.RegimeObj(regId).Name & " owns " & shares.ToString & " of the MTHs shares."
                            ' And binds tighter than Or, so a hidden regime is always masked, and
                            ' any other regime than the current one is masked when ownidx is below
                            ' 1.
                            If regId <> game.Data.Turn And ownidx < 1 Or game.Data.RegimeObj(regId).hideFromList = True Then
                                prefix = "Unknown Regime owns " & shares.ToString & " of the MTHs shares."
                                removeIt = True
                            End If
                        End If
                        ' A slot counts as free while its value is 0, so the first three holders
                        ' with nonzero shares fill columns 4, 5 and 6 in sorted order. Each
                        ' unmasked regime holder also gets a colour entry keyed by row and column.
                        If regOwnStock = 0 Then
                            regOwnStock = shares
                            If regOwnStock > 0 Then desc1 = prefix
                            If regId > 0 And removeIt = False Then
                                specialData.Add(i, 1, 4, game.Data.RegimeObj(regId).Red, game.Data.RegimeObj(regId).Green, game.Data.RegimeObj(regId).Blue, 120, False, False)
                            End If
                        ElseIf regOwnStock2 = 0 Then
                            regOwnStock2 = shares
                            If regOwnStock2 > 0 Then desc2 = prefix
                            If regId > 0 And removeIt = False Then
                                specialData.Add(i, 1, 5, game.Data.RegimeObj(regId).Red, game.Data.RegimeObj(regId).Green, game.Data.RegimeObj(regId).Blue, 120, False, False)
                            End If
                        ElseIf regOwnStock3 = 0 Then
                            regOwnStock3 = shares
                            If regOwnStock3 > 0 Then desc3 = prefix
                            If regId > 0 And removeIt = False Then
                                specialData.Add(i, 1, 6, game.Data.RegimeObj(regId).Red, game.Data.RegimeObj(regId).Green, game.Data.RegimeObj(regId).Blue, 120, False, False)
                            End If
                        Else
                            ' Any fourth or later holder is merged into column 6 and its colour
                            ' entry is dropped. Holdings of 50, 30, 20 and 10 show as 50, 30 and
                            ' "30*".
                            desc3 &= vbNewLine & prefix
                            regOwnStock3 += shares
                            Dim removeIdx As Integer = specialData.FindNr(i, 6, -1, -1, -1, -1)
                            If removeIdx > -1 Then
                                specialData.RemoveNr(removeIdx)
                            End If
                            targetType3 = "*"
                        End If
                    End If
                Next
            End If
            ' Without a stake the ship count and all share columns are shown as "?".
            If targetType < 1 Then shipCount = 0
            Dim zoneList As String = simplelistVal.ToString
            Dim shipCountList As String = shipCount.ToString
            If targetType < 1 Then shipCountList = "?"
            If targetType < 1 Then
                strtSl.AddRowWithData(name, targetType2, zoneList.ToString, shipCountList.ToString, "?", "?", "?", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                If desc1.Length > 0 Then strtSl.TempDesc(strtSl.Length, 4) = desc1
                If desc2.Length > 0 Then strtSl.TempDesc(strtSl.Length, 5) = desc2
                If desc3.Length > 0 Then strtSl.TempDesc(strtSl.Length, 6) = desc3
            Else
                strtSl.AddRowWithData(name, targetType2, zoneList.ToString, shipCountList.ToString, regOwnStock.ToString, regOwnStock2.ToString, regOwnStock3.ToString & targetType3, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                If desc1.Length > 0 Then strtSl.TempDesc(strtSl.Length, 4) = desc1
                If desc2.Length > 0 Then strtSl.TempDesc(strtSl.Length, 5) = desc2
                If desc3.Length > 0 Then strtSl.TempDesc(strtSl.Length, 6) = desc3
            End If
        Next
        ' Rows lacking a colour entry for column 5 or 6 get an entry with all-zero colour values,
        ' so every row has both columns listed.
        For i = 0 To strtSl.Length
            Dim idx = specialData.FindNr(i, 5, -1, -1, -1, -1)
            If idx = -1 Then
                specialData.Add(i, 1, 5, 0, 0, 0, 0, False, False)
            End If
            idx = specialData.FindNr(i, 6, -1, -1, -1, -1)
            If idx = -1 Then
                specialData.Add(i, 1, 6, 0, 0, 0, 0, False, False)
            End If
        Next

        ' The colour entries travel with the list, keyed by row index and column, for the table to
        ' read.
        strtSl.specialData = specialData

        ' Same sizing as the archive table: screen height minus 730, plus 220 when GuiDown, never
        ' below 200.
        Dim h As Integer = game.ScreenHeight - 730
        If game.EditObj.GuiDown = True Then h += 220
        If h < 200 Then h = 200
        y -= 10
        IO_AddTable(strtll_presents, 0, y, 820, h, 25)


    End Sub
End Class
