' Event actions that each take up to four numbers and a string from an event and change game data
' directly: historical units, unit and location items, subformation stats, supply and stockpiles,
' the start date, landscape and subformation type values, and item type costs. Most actions read
' their targets from game.Data and write in place. A value of -1 is often a wildcard for "all".
' The logic-setting group works as a pipeline: Helper_SetLogic, ExecSetLogic and
' ExecSetLogicWithReturnList split a logic string on ";" and pass each statement to ExecSetLogic2.
' ExecSetLogic2 evaluates the right-hand side with CheckLogicStringStart and stores the result in
' a string list described by a row of the flag list.
Partial Public Class EventRelatedClass

    Sub ExecRemoveTroopsFromHistorical(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Stores y as the RemoveReinforce entry at index x in the editor state.
        game.EditObj.RemoveReinforce(x) = y
    End Sub

    Sub ExecSetHistoricalCounter(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat1 is a historical unit ID; GetHistoricalUnitByID turns it into an array index, and -1
        ' means no such unit, so the action does nothing.
        Dim histNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)

        If histNr = -1 Then Exit Sub

        game.Data.HistoricalUnitObj(histNr).NameCounter = dat2
    End Sub

    Sub ExecSetHistoricalName(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        Dim histNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If histNr = -1 Then Exit Sub
        ' Both the display name and the counter string are replaced in one call, and the lookup is
        ' the same ID-to-index step as the other historical setters.
        game.Data.HistoricalUnitObj(histNr).Name = dat2
        game.Data.HistoricalUnitObj(histNr).CounterString = dat3
    End Sub

    Sub ExecSetHistoricalSmallGfx(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim histNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If histNr = -1 Then Exit Sub
        ' dat2 is stored as given, with no check on range.
        game.Data.HistoricalUnitObj(histNr).SmallGfx = dat2
    End Sub

    Sub ExecSetLocationItem(ByVal slot As Integer, ByVal id As Integer, ByVal qty As Integer, ByVal mode As Integer, ByVal datastring As String)
        ' The item list is created on first use, so FindNr and Add below always have a list to
        ' work on.
        If IsNothing(game.Data.LocObj(slot).items) Then game.Data.LocObj(slot).items = New ItemList
        Dim listnr As Integer = game.Data.LocObj(slot).items.list.FindNr(id, -1, -1, -1, -1, -1)

        ' For an item already present, mode below 1 adds qty (a negative qty subtracts) and mode 1
        ' overwrites it. Any other mode leaves it unchanged. A new item is always added with qty,
        ' whatever the mode.
        If listnr > -1 Then
            If mode < 1 Then game.Data.LocObj(slot).items.list.Weight(listnr) += qty
            If mode = 1 Then game.Data.LocObj(slot).items.list.Weight(listnr) = qty
        Else
            game.Data.LocObj(slot).items.list.Add(id, qty, 0, 0, 0, 0, 0, True, False)
        End If
    End Sub

    Sub ExecSetUnitItem(ByVal slot As Integer, ByVal id As Integer, ByVal qty As Integer, ByVal mode As Integer, ByVal datastring As String)
        ' Same rules as ExecSetLocationItem, applied to a unit's items instead of a location's.
        If IsNothing(game.Data.UnitObj(slot).items) Then game.Data.UnitObj(slot).items = New ItemList
        Dim listnr As Integer = game.Data.UnitObj(slot).items.list.FindNr(id, -1, -1, -1, -1, -1)

        If listnr > -1 Then
            If mode < 1 Then game.Data.UnitObj(slot).items.list.Weight(listnr) += qty
            If mode = 1 Then game.Data.UnitObj(slot).items.list.Weight(listnr) = qty

        Else
            game.Data.UnitObj(slot).items.list.Add(id, qty, 0, 0, 0, 0, 0, True, False)
        End If
    End Sub

    Sub ExecChangeUnitStat(ByVal dat1 As Integer, ByVal statNr As Integer, ByVal tValue As Integer, ByVal dat4 As Integer, Optional ByVal datastring As String = "")
        Dim sfNr As Integer

        ' A unit index of -1 means no target, so the action stops before indexing UnitObj.
        Select Case dat1
            Case -1
                Exit Sub
            Case Else
        End Select

        ' Values below 1 are ignored. Others are capped at 100, except stat 2 (entrenchment),
        ' which is capped at 500. For example, tValue 700 gives entrench 500 but readiness 100.
        If tValue < 1 Then Exit Sub

        If statNr <> 2 And tValue > 100 Then tValue = 100
        If statNr = 2 And tValue > 500 Then tValue = 500

        ' SFCount is used as an inclusive upper bound. Every subformation of the unit gets the
        ' same value, and statNr values outside 1-5 change nothing.
        For r As Integer = 0 To game.Data.UnitObj(dat1).SFCount
            sfNr = game.Data.UnitObj(dat1).SFList(r)

            If statNr = 1 Then game.Data.SFObj(sfNr).Rdn = tValue
            If statNr = 2 Then game.Data.SFObj(sfNr).CurrentEntrench = tValue
            If statNr = 3 Then game.Data.SFObj(sfNr).Mor = tValue
            If statNr = 4 Then game.Data.SFObj(sfNr).Xp = tValue
            If statNr = 5 Then game.Data.SFObj(sfNr).Vigor = tValue
        Next
    End Sub

    Sub ExecSetHistoricalRegime(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim histNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)

        If histNr = -1 Then Exit Sub

        ' Sets TempRegime on the historical unit found by ID. The unit's own regime field is not
        ' touched here.
        game.Data.HistoricalUnitObj(histNr).TempRegime = dat2
    End Sub

    Sub ExecSetHistoricalColor(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim histNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)

        If histNr = -1 Then Exit Sub
        ' dat2, dat3 and dat4 are taken as the red, green and blue parts of the unit's color,
        ' stored unchecked.
        game.Data.HistoricalUnitObj(histNr).Red = dat2
        game.Data.HistoricalUnitObj(histNr).Green = dat3
        game.Data.HistoricalUnitObj(histNr).Blue = dat4
    End Sub

    Sub ExecSetHistoricalUnitHQ(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim histNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If histNr = -1 Then Exit Sub

        ' When dat3 is positive it is a historical ID, and the new HQ is the unit currently
        ' carrying that historical. Otherwise dat2 is used directly as a unit index.
        If dat3 > 0 Then
            dat2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(dat3))
        Else
            dat2 = dat2
        End If

        ' Units are matched by their Historical index (histNr), not by the ID in dat1. Every unit
        ' sharing that historical gets the same HQ.
        For nr As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(nr).Historical = histNr Then
                game.Data.UnitObj(nr).HQ = dat2
            End If
        Next
    End Sub

    Sub ExecAddAntiSupply(ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal pts As Integer, ByVal datastring As String)
        ' pts is added both to the hex's total infrastructure damage and to the share recorded for
        ' regime reg, on the map chosen by EditObj.EventMap. Negative pts lowers both.
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammageToInfra += pts
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammagePerRegime(reg) += pts
    End Sub

    Sub ExecChangeDate2(ByVal tempint1 As Integer, ByVal tempint2 As Integer, ByVal tempint3 As Integer, ByVal pts As Integer, ByVal datastring As String)

        ' Days are applied before months and months before years. Order matters at month ends: Jan
        ' 31 plus one day and one month gives Mar 1, while adding the month first gives Feb 28 or
        ' 29 plus one day.
        If tempint1 <> 0 Then game.Data.StartData = game.Data.StartData.AddDays(tempint1)
        If tempint2 <> 0 Then game.Data.StartData = game.Data.StartData.AddMonths(tempint2)
        If tempint3 <> 0 Then game.Data.StartData = game.Data.StartData.AddYears(tempint3)

    End Sub

    Sub ExecQuit(ByVal tempint3 As Integer, ByVal tempint2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        ' Only raises the DoQuit flag. Acting on it is left to whatever reads EditObj.DoQuit.
        game.EditObj.DoQuit = True
    End Sub

    Sub ExecAIStance(ByVal tempint3 As Integer, ByVal tempint2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        ' tempint3 is a regime index used unchecked, and tempint2 becomes its AI stance.
        game.Data.RegimeObj(tempint3).AIStance = tempint2
    End Sub

    Sub ExecSetAllUnitsReady(ByVal reg As Integer, ByVal tempint2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        Dim sfnr As Integer
        Dim sfListNr As Integer
        Dim newqty As Integer

        ' reg -1 selects units of every regime. The first pass sets action points and readiness of
        ' each subformation to 100.
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = reg Or reg = -1 Then
                For r As Integer = 0 To game.Data.UnitObj(i).SFCount
                    sfnr = game.Data.UnitObj(i).SFList(r)
                    game.Data.SFObj(sfnr).Ap = 100
                    game.Data.SFObj(sfnr).Rdn = 100
                Next
            End If
        Next

        ' The second pass resets standing orders and sets Supply to a sum over subformations.
        ' Theater 1 types count Qty times SupplyCarry, others Qty times BasicSupplyNeed. For
        ' example, 10 troops carrying 5 plus 4 troops needing 2 give 58.
        For obm As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(obm).Regime = reg Or reg = -1 Then
                newqty = 0
                game.Data.UnitObj(obm).SODefendPercent = 50
                game.Data.UnitObj(obm).SOSupReqPercent = 100
                For r As Integer = 0 To game.Data.UnitObj(obm).SFCount
                    sfListNr = game.Data.UnitObj(obm).SFList(r)
                    If game.Data.SFTypeObj(game.Data.SFObj(sfListNr).Type).Theater = 1 Then
                        newqty += game.Data.SFObj(sfListNr).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfListNr).Type).SupplyCarry
                    Else
                        newqty += game.Data.SFObj(sfListNr).Qty * game.Data.SFTypeObj(game.Data.SFObj(sfListNr).Type).BasicSupplyNeed
                    End If
                Next
                game.Data.UnitObj(obm).Supply = newqty
            End If
        Next

        ' The third pass overwrites Supply for every non-HQ unit with UnitSupplyStore and fills
        ' its stockpile to the maximum. Only HQ units keep the sum from the second pass.
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = reg Or reg = -1 Then
                If game.Data.UnitObj(u).IsHQ = False Then
                    game.Data.UnitObj(u).Supply = game.HandyFunctionsObj.UnitSupplyStore(u, -1)
                    game.Data.UnitObj(u).StockpileCurrent = game.HandyFunctionsObj.GetMaxStockpile(u)
                End If
            End If
        Next
    End Sub

    Sub ExecSetStockpile(ByVal underhis As Integer, ByVal moddy As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        ' underhis arrives as a historical ID and is turned into an index. The unit carrying it is
        ' the HQ whose whole chain is affected, and without such a unit nothing happens.
        underhis = game.HandyFunctionsObj.GetHistoricalUnitByID(underhis)
        Dim nHQ As Integer = game.HandyFunctionsObj.GetUnitByHistorical(underhis)

        If nHQ = -1 Then Exit Sub

        For i As Integer = 0 To game.Data.UnitCounter
            If game.HandyFunctionsObj.IsUnitInHQChain(i, nHQ) = True Then
                ' moddy is a percentage, so 50 halves the stockpile and 150 raises it by half. Any
                ' value of 999 or more fills it to the maximum instead. The result is then clamped
                ' to the range 0 to GetMaxStockpile.
                game.Data.UnitObj(i).StockpileCurrent = game.Data.UnitObj(i).StockpileCurrent * moddy / 100
                If moddy >= 999 Then game.Data.UnitObj(i).StockpileCurrent = game.HandyFunctionsObj.GetMaxStockpile(i)

                If game.HandyFunctionsObj.GetMaxStockpile(i) < game.Data.UnitObj(i).StockpileCurrent Then
                    game.Data.UnitObj(i).StockpileCurrent = game.HandyFunctionsObj.GetMaxStockpile(i)
                End If

                If game.Data.UnitObj(i).StockpileCurrent < 0 Then game.Data.UnitObj(i).StockpileCurrent = 0

            End If
        Next
    End Sub

    Function Helper_CheckLogic(ByVal logicString As String) As Integer
        ' Both string lists are found through CheckStringlistID and then turned into array
        ' indexes. Their IDs are passed on, because the checking and setting routines take IDs.
        Dim flagInstructionsId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        Dim flagId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        ' Returns whatever CheckLogicString2 yields for logicString against the flag list and the
        ' instruction list.
        Helper_CheckLogic = game.EventRelatedObj.CheckLogicString2(game.Data.StringListObj(flagId).ID, _
                                                                   game.Data.StringListObj(flagInstructionsId).ID, _
                                                                   logicString, _
                                                                   0, _
                                                                   Nothing)
    End Function

    ''' <summary>
    ''' Same list lookup as Helper_CheckLogic, but the string is executed as one or more assignments
    ''' rather than tested.
    ''' </summary>
    Sub Helper_SetLogic(ByVal logicString As String)
        Dim flagInstructionsId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        Dim flagId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        Dim abc() As String = {";"}
        Dim asta() As String
        Dim t As Integer

        ' Statements are separated by ";" and run in order, so a later statement can see a value
        ' written by an earlier one. Empty pieces, such as after a trailing ";", return at once in
        ' ExecSetLogic2.
        If InStr(logicString, ";") > 0 Then
            asta = logicString.Split(abc, StringSplitOptions.None)

            For t = 0 To asta.GetUpperBound(0)
                ExecSetLogic2(game.Data.StringListObj(flagId).ID, _
                              game.Data.StringListObj(flagInstructionsId).ID, _
                              asta(t))
            Next
        Else
            ExecSetLogic2(game.Data.StringListObj(flagId).ID, _
                          game.Data.StringListObj(flagInstructionsId).ID, _
                          logicString)
        End If
    End Sub

    ''' <summary>
    ''' Same splitting as Helper_SetLogic, but the caller passes the flag and instruction list IDs
    ''' directly. The change lists returned by ExecSetLogic2 are discarded here.
    ''' </summary>
    Sub ExecSetLogic(ByVal flagId As Integer, ByVal flagInstructionsId As Integer, ByVal logicString As String, ByVal dat4 As Integer, ByVal datastring As String)

        Dim abc() As String = {";"}
        Dim asta() As String

        If InStr(logicString, ";") > 0 Then
            asta = logicString.Split(abc, StringSplitOptions.None)

            For t As Integer = 0 To asta.GetUpperBound(0)
                ExecSetLogic2(flagId, _
                              flagInstructionsId, _
                              asta(t))
            Next
        Else
            ExecSetLogic2(flagId, _
                          flagInstructionsId, _
                          logicString)
        End If

    End Sub

    ''' <summary>
    ''' Like ExecSetLogic, but the change records from each statement are appended, in order, to one
    ''' list that is returned. tempRA is passed through ByRef to the evaluator.
    ''' </summary>
    Function ExecSetLogicWithReturnList(ByVal flagId As Integer, ByVal flagInstructionsId As Integer, ByVal logicString As String, Optional ByRef tempRA As Random = Nothing) As SimpleStringList

        ExecSetLogicWithReturnList = New SimpleStringList
        Dim abc() As String = {";"}
        Dim asta() As String

        If InStr(logicString, ";") > 0 Then
            asta = logicString.Split(abc, StringSplitOptions.None)

            For t As Integer = 0 To asta.GetUpperBound(0)
                ExecSetLogicWithReturnList.AddList(ExecSetLogic2(flagId, _
                                                   flagInstructionsId, _
                                                   asta(t), tempRA), False)
            Next
        Else
            ExecSetLogicWithReturnList.AddList(ExecSetLogic2(flagId, _
                                               flagInstructionsId, _
                                               logicString, tempRA), False)

        End If


    End Function

    ''' <summary>
    ''' Executes one "name=expression" or "name.key=expression" statement. The name is looked up
    ''' first as an instruction in the instruction list, then as a row of the flag list that
    ''' describes a target string list, its key columns and its value column. Each cell written is
    ''' also recorded in the returned list.
    ''' </summary>
    Function ExecSetLogic2(ByVal flagId As Integer, ByVal flagInstructionsId As Integer, ByVal logicString As String, Optional ByRef tempRA As Random = Nothing) As SimpleStringList
        ExecSetLogic2 = New SimpleStringList
        Dim logicListNr As Integer = game.HandyFunctionsObj.GetStringListByID(flagId)
        Dim instructionsListNr As Integer = game.HandyFunctionsObj.GetStringListByID(flagInstructionsId)

        ' An empty statement returns an empty change list.
        If logicString = "" Then Exit Function

        Dim tcx As String
        Dim tcy As String
        Dim t As Integer
        Dim u As Integer
        Dim y As Integer
        Dim po As String

        Dim YH As Integer
        Dim YH3 As Boolean

        Dim KLP As Integer
        Dim KLP2 As Integer
        Dim CET1 As Integer
        Dim CET2 As Integer
        Dim CET3 As String
        Dim CET4 As String

        Dim CET6 As Integer
        Dim CET7 As Integer
        Dim GEE As Boolean

        Dim CE71 As Integer
        Dim CE72 As Integer
        Dim CE73 As Integer
        Dim CE74 As Integer
        Dim CE75 As Integer
        Dim CE76 As Integer
        Dim CE77 As Integer
        Dim CE78 As String
        Dim CE79 As String

        Dim giantFlag As Boolean
        Dim qsd As String
        Dim varPart As String
        Dim valuePart As String


        Dim gla() As String
        Dim glb() As String
        Dim wuod() As String = {"."}
        ' For product 6, spaces are removed only outside double-quoted text. u flips on each quote
        ' character, and t steps back after a removal so the character that shifted into place is
        ' checked too. For every other product, all spaces are removed.
        If game.Data.Product = 6 Then
            t = 1
            u = 0
            Do Until t > logicString.Length
                qsd = Mid(logicString, t, 1)
                If LCase(qsd) = Chr(34) Then
                    If u = 1 Then
                        u = 0
                    Else
                        u = 1
                    End If
                End If
                If qsd = " " Then
                    If u = 1 Then
                    Else
                        If t > 1 Then
                            logicString = Microsoft.VisualBasic.Strings.Left(logicString, t - 1) & Mid(logicString, t + 1)
                        Else
                            logicString = Mid(logicString, t + 1)
                        End If
                        t -= 1
                    End If
                End If
                t += 1
            Loop
        Else
            logicString = logicString.Replace(" ", "")
        End If

        ' Splits at the first "=". eqPos is zero-based while Mid is one-based, so eqPos + 2 starts
        ' right after the "=". For example, "a.b=5" gives varPart "a.b" and valuePart "5". Only
        ' the name is lowercased.
        Dim eqPos As Integer = logicString.IndexOf("=")
        If eqPos > -1 Then
            varPart = Left(logicString, eqPos)
            valuePart = Mid(logicString, eqPos + 2)
            varPart = LCase(varPart)
        Else
            valuePart = logicString
        End If

        Dim bin As Integer
        ' The right-hand side (or the whole string when there is no "=") is evaluated before
        ' anything else. With no "=" nothing is stored.
        bin = CheckLogicStringStart(flagId, flagInstructionsId, valuePart, 0, tempRA)

        If eqPos < 0 Then Exit Function

        glb = wuod
        ' "name.key" gives tcx = name and tcy = key, and parts after a second dot are ignored. A
        ' name without a dot sets giantFlag, which means an instruction or a keyless row.
        gla = varPart.Split(glb, StringSplitOptions.None)

        If gla.GetUpperBound(0) > 0 Then
            tcx = gla(0)

            tcy = gla(1)

        Else
            tcx = varPart
            tcy = ""
            giantFlag = True
        End If

        If giantFlag = True Then
            ' A dotless name that already exists in column 0 of the instruction list, matched
            ' case-insensitively, just gets its column 1 replaced by the evaluated value. Nothing
            ' is recorded in the change list.
            For t = 0 To game.Data.StringListObj(instructionsListNr).Length
                po = game.Data.StringListObj(instructionsListNr).Data(t, 0)
                If LCase(po) = LCase(varPart) Then
                    game.Data.StringListObj(instructionsListNr).Data(t, 1) = bin.ToString
                    Exit Function
                End If
            Next
        End If

        tcx = LCase(tcx)

        If Not giantFlag Then
            For t = 0 To game.Data.StringListObj(logicListNr).Length
                po = game.Data.StringListObj(logicListNr).Data(t, 0)
                po = LCase(po)

                ' Columns of the matching flag row: 1 is the target list ID; 2 and 4 are key
                ' columns whose required values come from the instructions named in columns 3 and
                ' 5; 6 is the column matched against tcy; 7 is the value column. A value of -1
                ' disables that column.
                If po = tcx Then
                    CET1 = logicListNr
                    CET2 = game.HandyFunctionsObj.GetStringListByID(Val(game.Data.StringListObj(CET1).Data(t, 1)))
                    y = Val(game.Data.StringListObj(CET1).Data(t, 2))
                    YH = Val(game.Data.StringListObj(CET1).Data(t, 4))
                    KLP = Val(game.Data.StringListObj(CET1).Data(t, 6))
                    KLP2 = Val(game.Data.StringListObj(CET1).Data(t, 7))
                    CET3 = game.Data.StringListObj(CET1).Data(t, 3)
                    CET4 = game.Data.StringListObj(CET1).Data(t, 5)
                    If y > -1 Then CET6 = Val(game.Data.StringListObj(instructionsListNr).GetData(0, CET3, 1))
                    If YH > -1 Then CET7 = Val(game.Data.StringListObj(instructionsListNr).GetData(0, CET4, 1))
                    For u = 0 To game.Data.StringListObj(CET2).Length
                        GEE = True
                        If y > -1 Then
                            If CInt(Val(game.Data.StringListObj(CET2).Data(u, y))) <> CET6 Then GEE = False
                        End If
                        If YH > -1 Then
                            If CInt(Val(game.Data.StringListObj(CET2).Data(u, YH))) <> CET7 Then GEE = False
                        End If
                        If KLP > -1 Then
                            ' tcy is compared as a number only when it is in canonical integer
                            ' form. "3" compares numerically, while "03" or "abc" are compared as
                            ' lowercase text.
                            If Val(tcy).ToString = tcy Then
                                If CInt(Val(game.Data.StringListObj(CET2).Data(u, KLP))) <> CInt(Val(tcy)) Then GEE = False
                            Else
                                If LCase(game.Data.StringListObj(CET2).Data(u, KLP)) <> tcy Then GEE = False
                            End If

                        End If

                        If GEE = True Then
                            ' With no value column (KLP2 = -1) and a numeric key, the key itself
                            ' names the column to write. For example, "x.4=7" writes 7 into column
                            ' 4 of the first matching row. The call above it passes the list ID,
                            ' row, column, previous value and new value to the returned list.
                            If Val(tcy).ToString = tcy And KLP2 = -1 Then
                                ExecSetLogic2.Add(game.Data.StringListObj(CET2).ID.ToString, 0, u, Val(tcy), Val(game.Data.StringListObj(CET2).Data(u, Val(tcy))), bin, 0, True, False)
                                game.Data.StringListObj(CET2).Data(u, Val(tcy)) = bin.ToString
                            Else
                                If KLP2 <> -1 Then
                                    ExecSetLogic2.Add(game.Data.StringListObj(CET2).ID.ToString, 0, u, KLP2, Val(game.Data.StringListObj(CET2).Data(u, KLP2)), bin, 0, True, False)
                                    game.Data.StringListObj(CET2).Data(u, KLP2) = bin.ToString
                                End If
                            End If

                            ' Only the first matching row is changed.
                            Exit Function
                        End If
                    Next
                    ' No row matched, so a row is appended at index Length and filled with the key
                    ' values and the result. The previous value is recorded as 0. A numeric key
                    ' without a value column only adds the row with its keys.
                    game.Data.StringListObj(CET2).AddRow(game.Data.StringListObj(CET2).Length)
                    If KLP2 > -1 Then

                        ExecSetLogic2.Add(game.Data.StringListObj(CET2).ID.ToString, 0, game.Data.StringListObj(CET2).Length, KLP2, 0, bin, 0, True, False)
                    End If
                    If y > -1 Then
                        game.Data.StringListObj(CET2).Data(game.Data.StringListObj(CET2).Length, y) = CET6.ToString
                    End If
                    If YH > -1 Then
                        game.Data.StringListObj(CET2).Data(game.Data.StringListObj(CET2).Length, YH) = CET7.ToString
                    End If
                    If KLP > -1 Then
                        game.Data.StringListObj(CET2).Data(game.Data.StringListObj(CET2).Length, KLP) = tcy
                    End If
                    If KLP2 > -1 Then
                        game.Data.StringListObj(CET2).Data(game.Data.StringListObj(CET2).Length, KLP2) = bin.ToString
                    End If
                    Exit Function

                End If
            Next

        End If
        ' A dotless name missing from the instruction list is tried as a flag row without a key.
        ' The rows are filtered only by the two instruction-driven key columns, and the result
        ' goes to column 7.
        If giantFlag = True Then
            For t = 0 To game.Data.StringListObj(logicListNr).Length
                po = game.Data.StringListObj(logicListNr).Data(t, 0)
                If LCase(po) = LCase(tcx) Then
                    CE71 = logicListNr
                    CE72 = game.HandyFunctionsObj.GetStringListByID(Val(game.Data.StringListObj(CE71).Data(t, 1)))
                    CE73 = Val(game.Data.StringListObj(CE71).Data(t, 2))
                    CE74 = Val(game.Data.StringListObj(CE71).Data(t, 4))
                    CE77 = Val(game.Data.StringListObj(CE71).Data(t, 7))
                    CE78 = game.Data.StringListObj(CE71).Data(t, 3)
                    CE79 = game.Data.StringListObj(CE71).Data(t, 5)
                    If CE73 > -1 Then CE75 = Val(game.Data.StringListObj(instructionsListNr).GetData(0, CE78, 1))
                    If CE74 > -1 Then CE76 = Val(game.Data.StringListObj(instructionsListNr).GetData(0, CE79, 1))
                    For u = 0 To game.Data.StringListObj(CE72).Length
                        YH3 = True
                        If CE73 > -1 Then
                            If CInt(Val(game.Data.StringListObj(CE72).Data(u, CE73))) <> CE75 Then YH3 = False
                        End If
                        If CE74 > -1 Then
                            If CInt(Val(game.Data.StringListObj(CE72).Data(u, CE74))) <> CE76 Then YH3 = False
                        End If
                        If YH3 = True Then

                            If CE77 > -1 Then
                                ExecSetLogic2.Add(game.Data.StringListObj(CE72).ID.ToString, 0, u, CE77, Val(game.Data.StringListObj(CE72).Data(u, CE77)), bin, 0, True, False)
                                game.Data.StringListObj(CE72).Data(u, CE77) = bin.ToString
                            End If
                            Exit Function
                        End If
                    Next
                    ' As in the keyed branch, an unmatched target gets a new row carrying the key
                    ' values and the result.
                    game.Data.StringListObj(CE72).AddRow(game.Data.StringListObj(CE72).Length)
                    If CE77 > -1 Then
                        ExecSetLogic2.Add(game.Data.StringListObj(CE72).ID.ToString, 0, game.Data.StringListObj(CE72).Length, CE77, 0, bin, 0, True, False)
                    End If
                    If CE73 > -1 Then
                        game.Data.StringListObj(CE72).Data(game.Data.StringListObj(CE72).Length, CE73) = CE75.ToString
                    End If
                    If CE74 > -1 Then
                        game.Data.StringListObj(CE72).Data(game.Data.StringListObj(CE72).Length, CE74) = CE76.ToString
                    End If
                    If CE77 > -1 Then
                        game.Data.StringListObj(CE72).Data(game.Data.StringListObj(CE72).Length, CE77) = bin.ToString
                    End If

                    Exit Function
                End If
            Next

        End If
        ' Reached when a dotless name matched neither an instruction nor a flag row. It creates a
        ' new instruction named tcx, already lowercased, holding the evaluated value, with the
        ' remaining columns left empty.
        If giantFlag And InStr(tcx, ".") < 1 Then
            game.Data.StringListObj(instructionsListNr).AddRowWithData(tcx, bin.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

    End Function

    Sub ExecReduceLandInitialEntrench(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)
        ' dat1 -1 scales every landscape type. dat2 is a percentage, and only positive bonuses are
        ' scaled, rounded by CInt. For example, bonus 30 with dat2 50 becomes 15.
        For i As Integer = 0 To game.Data.LandscapeTypeCounter
            If i = dat1 Or dat1 = -1 Then
                For s As Integer = 0 To 99
                    If game.Data.LandscapeTypeObj(i).DefBonus(s) > 0 Then game.Data.LandscapeTypeObj(i).DefBonus(s) = CInt(game.Data.LandscapeTypeObj(i).DefBonus(s) * (dat2 / 100))
                Next
            End If
        Next
    End Sub

    Sub ExecSetSpecial(ByVal typ As Integer, ByVal spr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = typ
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = spr
    End Sub

    Sub ExecReduceAntiStructural(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal tempint As Integer, ByVal pts As Integer, ByVal datastring As String)

        ' dat1 -1 applies the percentage dat2 to every subformation type. For example, dat2 200
        ' doubles the anti-structural points.
        For y As Integer = 0 To game.Data.SFTypeCounter
            If y = dat1 Or dat1 = -1 Then
                game.Data.SFTypeObj(y).AntiStrucPts = game.Data.SFTypeObj(y).AntiStrucPts * (dat2 / 100)
            End If
        Next

    End Sub

    Sub ExecReduceTroops(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim tQty As Integer
        Dim yX As Integer
        Dim sfNr As Integer

        For u As Integer = 0 To game.Data.UnitCounter
            ' Only units with PreDef -1 are affected. dat1 (type) and dat2 (people) filter
            ' subformations, and -1 accepts any value.
            If game.Data.UnitObj(u).PreDef = -1 Then
                For p As Integer = 0 To game.Data.UnitObj(u).SFCount
                    sfNr = game.Data.UnitObj(u).SFList(p)
                    If (game.Data.SFObj(sfNr).Type = dat1 Or dat1 = -1) AndAlso (game.Data.SFObj(sfNr).People = dat2 Or dat2 = -1) Then
                        tQty = dat3

                        ' The cut is dat3 percent plus a random extra between 0 and dat4, rounded
                        ' to a whole number. For example, qty 200 with dat3 10 and dat4 0 becomes
                        ' 180. Quantity never drops below 1.
                        yX = Rnd() * dat4
                        tQty += yX

                        game.Data.SFObj(sfNr).Qty = game.Data.SFObj(sfNr).Qty * ((100 - tQty) / 100)
                        If game.Data.SFObj(sfNr).Qty < 1 Then game.Data.SFObj(sfNr).Qty = 1
                    End If
                Next
            End If
        Next

    End Sub

    Sub ExecSFTypeAllHP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat2 is stored as the type's DefPower.
        game.Data.SFTypeObj(dat1).DefPower = dat2
    End Sub

    Sub ExecSFTypePower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        ' A dat2 of -1 sets attack and defensive attack power against all 100 target slots.
        ' Otherwise only slot dat2 is set.
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).AttackPower(dat2) = dat3
            game.Data.SFTypeObj(dat1).AttackPowerDef(dat2) = dat4
        Else
            For r As Integer = 0 To 99
                game.Data.SFTypeObj(dat1).AttackPower(r) = dat3
                game.Data.SFTypeObj(dat1).AttackPowerDef(r) = dat4
            Next
        End If
    End Sub

    Sub ExecSFTypedescription(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Replaces the type's description text with dat2.
        game.Data.SFTypeObj(dat1).Description = dat2
    End Sub

    Sub ExecSFTypelogo(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat2 is the LogoString slot index and dat3 the text put there.
        game.Data.SFTypeObj(dat1).LogoString(dat2) = dat3
    End Sub

    Sub ExecSFTypeHP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        ' Same slot rule as ExecSFTypePower: -1 fills all 100 hit point entries, and any other
        ' value sets only that slot.
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).HitPoints(dat2) = dat3
            game.Data.SFTypeObj(dat1).HitPointsDef(dat2) = dat4

        Else
            For r As Integer = 0 To 99
                game.Data.SFTypeObj(dat1).HitPoints(r) = dat3
                game.Data.SFTypeObj(dat1).HitPointsDef(r) = dat4
            Next
        End If
    End Sub

    Sub ExecSFTypeMoveType(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat1 is the subformation type index and dat2 its new move type.
        game.Data.SFTypeObj(dat1).MoveType = dat2
    End Sub

    Sub ExecSFTypeMoveRedux(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat2 is stored as the type's MoveRedux.
        game.Data.SFTypeObj(dat1).MoveRedux = dat2
    End Sub

    Sub ExecSFTypeDeathOnMakeHit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat2 is a percentage stored as a fraction, so 25 becomes 0.25.
        game.Data.SFTypeObj(dat1).ChanceOnDeathIfMakeHit = dat2 / 100
    End Sub

    Sub ExecSFTypeModelLastState(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat2 selects the ModelLastState entry to set to dat3.
        game.Data.SFTypeObj(dat1).ModelLastState(dat2) = dat3
    End Sub

    Sub ExecItemTypeCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' dat2 0 sets the production weight. Values 1 to 5 select regime cost slots 0 to 4, and
        ' any other value does nothing.
        If dat2 = 0 Then
            game.Data.ItemTypeObj(dat1).ProdWeight = dat3
        ElseIf dat2 > 0 And dat2 < 6 Then
            dat2 -= 1
            game.Data.ItemTypeObj(dat1).RegimeSlotsCostQty(dat2) = dat3

            ' The cost's slot type changes only for dat4 in 0-499. A quantity of 0 clears the slot
            ' to -1, even if dat4 was also given.
            If dat4 > -1 And dat4 <= 499 Then game.Data.ItemTypeObj(dat1).RegimeSlotsCost(dat2) = dat4

            If dat3 = 0 Then game.Data.ItemTypeObj(dat1).RegimeSlotsCost(dat2) = -1
        End If

    End Sub

End Class
