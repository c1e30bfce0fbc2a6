' Event actions that edit officer records (draw decks, hands, auto events and experience), build
' and trim string-list tables, set extra tab slots and AI defense values, and teleport units. Each
' action takes the same five arguments (four integers and a string) and reads only the ones it
' needs; some integers are record indexes and others are IDs turned into indexes through
' HandyFunctionsObj lookups. Officer edits keep each counter as the index of the last used slot,
' with -1 meaning empty, and grow the parallel arrays with ReDim Preserve. Both move actions run
' the same sequence: recon and ZOC, unlink from the old hex, link into the event map hex, and then
' either a battle or a capture.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Only dat1 (unit index) and dat2 (string list ID) are used. The list is read with column 1 as
    ''' the card, column 2 as its chance and column 3 as text for the description.
    ''' </summary>
    Sub ExecCommanderAddDeckCard(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim his As Integer = game.Data.UnitObj(dat1).Historical
        If his = -1 Then
            Exit Sub
        End If
        Dim stat As Integer
        Dim strlist As Integer
        Dim found As Integer
        Dim j As Integer
        Dim l As Integer

        Dim unit As Integer = his

        strlist = game.HandyFunctionsObj.GetStringListByID(dat2)

        If strlist > -1 Then
            stat = 0
            ' Up to 100 random draws are tried. The first row whose card is not yet in the deck is
            ' added, and stat = 200 then ends the loop. If every row is already in the deck, all
            ' 100 draws fail and nothing changes. Example: deck [5,7]; a draw of 7 is rejected and
            ' a draw of 9 is stored at index 2, making the counter 2.
            Do While stat < 100
                stat = stat + 1
                l = game.ProcessingObj.GetRandomFromStringList(strlist, 0)
                If l = -1 Then Exit Do

                found = 1
                ' With an empty deck (counter -1) this loop doesn't run, so the first draw is
                ' always accepted.
                For j = 0 To game.Data.HistoricalUnitObj(unit).DeckCardCounter
                    If game.Data.HistoricalUnitObj(unit).DeckCard(j) = CInt(game.Data.StringListObj(strlist).Data(l, 1)) Then
                        found = 0
                    End If
                Next
                If found = 1 Then
                    stat = 200
                    game.Data.HistoricalUnitObj(unit).DeckCardCounter = game.Data.HistoricalUnitObj(unit).DeckCardCounter + 1
                    ' The two arrays stay parallel: both grow to the new counter before the new
                    ' slot is written.
                    ReDim Preserve game.Data.HistoricalUnitObj(unit).DeckCard(game.Data.HistoricalUnitObj(unit).DeckCardCounter)
                    ReDim Preserve game.Data.HistoricalUnitObj(unit).DeckChance(game.Data.HistoricalUnitObj(unit).DeckCardCounter)
                    game.Data.HistoricalUnitObj(unit).DeckCard(game.Data.HistoricalUnitObj(unit).DeckCardCounter) = game.Data.StringListObj(strlist).Data(l, 1)
                    game.Data.HistoricalUnitObj(unit).DeckChance(game.Data.HistoricalUnitObj(unit).DeckCardCounter) = Val(game.Data.StringListObj(strlist).Data(l, 2))
                    ' The description text is added only when it doesn't already appear in
                    ' Descript, so drawing several cards that share a text adds it once.
                    If InStr(game.Data.HistoricalUnitObj(unit).Descript, game.Data.StringListObj(strlist).Data(l, 3)) <= 0 Then
                        game.Data.HistoricalUnitObj(unit).Descript = game.Data.HistoricalUnitObj(unit).Descript + " " + game.Data.StringListObj(strlist).Data(l, 3)
                    End If
                End If
            Loop
        End If

    End Sub


    ''' <summary>
    ''' dat4 picks the operation. -1 removes every copy of card dat3. -2 empties the deck. -3
    ''' empties both deck and hand. -4 removes hand card dat3, or the whole hand when dat3 is -1. -5
    ''' and -6 set the chance of card dat3 to 0 or 100. Any other value appends card dat3 with
    ''' chance dat4.
    ''' </summary>
    Sub ExecCommanderAddDeckCard2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim his As Integer
        ' A non-negative dat1 is a unit index. Otherwise dat2 is used as a historical unit ID, so
        ' the card and mode stay in dat3 and dat4 either way.
        If dat1 > -1 Then
            his = game.Data.UnitObj(dat1).Historical
        Else
            his = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
        End If
        If his = -1 Then
            Exit Sub
        End If

        Dim i As Integer
        Dim j As Integer
        Dim unit As Integer = his

        If dat4 = -1 Then
            i = game.Data.HistoricalUnitObj(unit).DeckCardCounter
            ' The scan runs from the top down. Removing an entry shifts the later entries down by
            ' one, and those entries have already been checked, so nothing is skipped. Example:
            ' [3,8,3] with dat3=3 first drops index 2 (counter 1), then drops index 0 by shifting
            ' 8 down, which leaves [8].
            Do While i >= 0
                If game.Data.HistoricalUnitObj(unit).DeckCard(i) = dat3 Then
                    If i < game.Data.HistoricalUnitObj(unit).DeckCardCounter Then
                        For j = i To game.Data.HistoricalUnitObj(unit).DeckCardCounter - 1
                            game.Data.HistoricalUnitObj(unit).DeckCard(j) = game.Data.HistoricalUnitObj(unit).DeckCard(j + 1)
                            game.Data.HistoricalUnitObj(unit).DeckChance(j) = game.Data.HistoricalUnitObj(unit).DeckChance(j + 1)
                        Next
                    End If
                    ' The arrays are not shrunk. Lowering the counter is what drops the last slot.
                    game.Data.HistoricalUnitObj(unit).DeckCardCounter = game.Data.HistoricalUnitObj(unit).DeckCardCounter - 1
                End If
                i = i - 1
            Loop
        ElseIf dat4 = -2 Then
            ' Only the counter marks the deck as empty. Slot 0 remains for the next append, which
            ' first grows the arrays to the new counter.
            game.Data.HistoricalUnitObj(unit).DeckCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(unit).DeckCard(0)
            ReDim game.Data.HistoricalUnitObj(unit).DeckChance(0)
        ElseIf dat4 = -3 Then
            game.Data.HistoricalUnitObj(unit).DeckCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(unit).DeckCard(0)
            ReDim game.Data.HistoricalUnitObj(unit).DeckChance(0)
            game.Data.HistoricalUnitObj(unit).HandCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(unit).HandCard(0)
        ElseIf dat4 = -4 Then
            If game.Data.HistoricalUnitObj(unit).HandCardCounter > -1 Then
                i = game.Data.HistoricalUnitObj(unit).HandCardCounter
                Do While i >= 0
                    ' When dat3 = -1, every slot matches, so the whole hand is removed one slot at
                    ' a time.
                    If game.Data.HistoricalUnitObj(unit).HandCard(i) = dat3 Or dat3 = -1 Then
                        If i < game.Data.HistoricalUnitObj(unit).HandCardCounter Then
                            For j = i To game.Data.HistoricalUnitObj(unit).HandCardCounter - 1
                                game.Data.HistoricalUnitObj(unit).HandCard(j) = game.Data.HistoricalUnitObj(unit).HandCard(j + 1)
                            Next
                        End If
                        game.Data.HistoricalUnitObj(unit).HandCardCounter = game.Data.HistoricalUnitObj(unit).HandCardCounter - 1
                    End If
                    i = i - 1
                Loop
            End If
        ElseIf dat4 = -5 Then
            i = game.Data.HistoricalUnitObj(unit).DeckCardCounter
            Do While i >= 0
                If game.Data.HistoricalUnitObj(unit).DeckCard(i) = dat3 Then
                    game.Data.HistoricalUnitObj(unit).DeckChance(i) = 0
                End If
                i = i - 1
            Loop
        ElseIf dat4 = -6 Then
            i = game.Data.HistoricalUnitObj(unit).DeckCardCounter
            Do While i >= 0
                If game.Data.HistoricalUnitObj(unit).DeckCard(i) = dat3 Then
                    game.Data.HistoricalUnitObj(unit).DeckChance(i) = 100
                End If
                i = i - 1
            Loop
        Else
            ' Reached for dat4 >= 0 or below -6. No duplicate check is made, so the same card can
            ' appear more than once with different chances.
            game.Data.HistoricalUnitObj(unit).DeckCardCounter = game.Data.HistoricalUnitObj(unit).DeckCardCounter + 1
            ReDim Preserve game.Data.HistoricalUnitObj(unit).DeckCard(game.Data.HistoricalUnitObj(unit).DeckCardCounter)
            ReDim Preserve game.Data.HistoricalUnitObj(unit).DeckChance(game.Data.HistoricalUnitObj(unit).DeckCardCounter)
            game.Data.HistoricalUnitObj(unit).DeckCard(game.Data.HistoricalUnitObj(unit).DeckCardCounter) = dat3
            game.Data.HistoricalUnitObj(unit).DeckChance(game.Data.HistoricalUnitObj(unit).DeckCardCounter) = dat4
        End If

    End Sub

    ''' <summary>
    ''' dat1 is a historical unit ID. dat2, dat3 and dat4 each clear one part only when they equal
    ''' exactly 1: the hand, the deck, and the auto events together with the combat, morale and
    ''' staff values.
    ''' </summary>
    Sub ExecClearCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If his = -1 Then
            Exit Sub
        End If

        Dim unit As Integer = his
        If dat2 = 1 Then
            game.Data.HistoricalUnitObj(unit).HandCardCounter = -1
            ' ReDim Preserve to (0) keeps only element 0. The counter of -1 is what marks the list
            ' as empty.
            ReDim Preserve game.Data.HistoricalUnitObj(unit).HandCard(0)
        End If
        If dat3 = 1 Then
            game.Data.HistoricalUnitObj(unit).DeckCardCounter = -1
            ReDim Preserve game.Data.HistoricalUnitObj(unit).DeckCard(0)
            ReDim Preserve game.Data.HistoricalUnitObj(unit).DeckChance(0)
        End If
        If dat4 = 1 Then
            game.Data.HistoricalUnitObj(unit).AutoEventCounter = -1
            ReDim Preserve game.Data.HistoricalUnitObj(unit).AutoEvent(0)
            ReDim Preserve game.Data.HistoricalUnitObj(unit).AutoChance(0)
            game.Data.HistoricalUnitObj(unit).CombatMod = 0
            game.Data.HistoricalUnitObj(unit).MoraleMod = 0
            game.Data.HistoricalUnitObj(unit).StaffSize = 0
        End If

    End Sub


    ''' <summary>
    ''' This works like the deck-card draw but fills AutoEvent and AutoChance from the list's
    ''' columns 1 and 2, with the same 100-try limit, duplicate check and description update.
    ''' </summary>
    Sub ExecCommanderAddAutoEvent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim his As Integer = game.Data.UnitObj(dat1).Historical
        If his = -1 Then
            Exit Sub
        End If
        Dim stat As Integer
        Dim strlist As Integer
        Dim found As Integer
        Dim j As Integer
        Dim l As Integer

        Dim unit As Integer = his

        strlist = game.HandyFunctionsObj.GetStringListByID(dat2)

        If strlist > -1 Then
            stat = 0
            Do While stat < 100
                stat = stat + 1
                l = game.ProcessingObj.GetRandomFromStringList(strlist, 0)
                If l = -1 Then Exit Do

                found = 1
                For j = 0 To game.Data.HistoricalUnitObj(unit).AutoEventCounter
                    If game.Data.HistoricalUnitObj(unit).AutoEvent(j) = CInt(game.Data.StringListObj(strlist).Data(l, 1)) Then
                        found = 0
                    End If
                Next
                If found = 1 Then
                    stat = 200
                    game.Data.HistoricalUnitObj(unit).AutoEventCounter = game.Data.HistoricalUnitObj(unit).AutoEventCounter + 1
                    ReDim Preserve game.Data.HistoricalUnitObj(unit).AutoEvent(game.Data.HistoricalUnitObj(unit).AutoEventCounter)
                    ReDim Preserve game.Data.HistoricalUnitObj(unit).AutoChance(game.Data.HistoricalUnitObj(unit).AutoEventCounter)
                    game.Data.HistoricalUnitObj(unit).AutoEvent(game.Data.HistoricalUnitObj(unit).AutoEventCounter) = game.Data.StringListObj(strlist).Data(l, 1)
                    game.Data.HistoricalUnitObj(unit).AutoChance(game.Data.HistoricalUnitObj(unit).AutoEventCounter) = Val(game.Data.StringListObj(strlist).Data(l, 2))
                    If InStr(game.Data.HistoricalUnitObj(unit).Descript, game.Data.StringListObj(strlist).Data(l, 3)) <= 0 Then
                        game.Data.HistoricalUnitObj(unit).Descript = game.Data.HistoricalUnitObj(unit).Descript + " " + game.Data.StringListObj(strlist).Data(l, 3)
                    End If
                End If
            Loop
        End If

    End Sub


    ''' <summary>
    ''' The target is unit dat1 when dat1 is non-negative, otherwise historical ID dat4. If neither
    ''' is given, his stays -1 and nothing happens.
    ''' </summary>
    Sub ExecCommanderAddAutoEvent2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim his As Integer = -1
        If dat1 > -1 Then
            his = game.Data.UnitObj(dat1).Historical
        ElseIf dat4 > -1 Then
            his = game.HandyFunctionsObj.GetHistoricalUnitByID(dat4)
        End If
        If his = -1 Then
            Exit Sub
        End If

        Dim unit As Integer = his

        Dim j As Integer
        Dim found As Integer
        ' A non-negative dat3 appends event dat2 with chance dat3, without a duplicate check.
        ' Otherwise only the first entry equal to dat2 is removed, so any further copies remain.
        If dat3 > -1 Then
            game.Data.HistoricalUnitObj(unit).AutoEventCounter = game.Data.HistoricalUnitObj(unit).AutoEventCounter + 1
            ReDim Preserve game.Data.HistoricalUnitObj(unit).AutoEvent(game.Data.HistoricalUnitObj(unit).AutoEventCounter)
            ReDim Preserve game.Data.HistoricalUnitObj(unit).AutoChance(game.Data.HistoricalUnitObj(unit).AutoEventCounter)
            game.Data.HistoricalUnitObj(unit).AutoEvent(game.Data.HistoricalUnitObj(unit).AutoEventCounter) = dat2
            game.Data.HistoricalUnitObj(unit).AutoChance(game.Data.HistoricalUnitObj(unit).AutoEventCounter) = dat3
        Else
            found = -1
            For j = 0 To game.Data.HistoricalUnitObj(his).AutoEventCounter
                If game.Data.HistoricalUnitObj(his).AutoEvent(j) = dat2 Then
                    found = j
                    Exit For
                End If
            Next
            If found > -1 Then
                If found < game.Data.HistoricalUnitObj(his).AutoEventCounter Then
                    For j = found To game.Data.HistoricalUnitObj(his).AutoEventCounter - 1
                        game.Data.HistoricalUnitObj(his).AutoEvent(j) = game.Data.HistoricalUnitObj(his).AutoEvent(j + 1)
                        game.Data.HistoricalUnitObj(his).AutoChance(j) = game.Data.HistoricalUnitObj(his).AutoChance(j + 1)
                    Next
                End If
                game.Data.HistoricalUnitObj(his).AutoEventCounter = game.Data.HistoricalUnitObj(his).AutoEventCounter - 1
            End If
        End If

    End Sub


    ''' <summary>
    ''' The new list is read back as index StringListCounter after AddStringList. dat1 rows are then
    ''' added, followed by dat2 columns titled "New Col", each at the current Length or Width
    ''' position.
    ''' </summary>
    Sub ExecAddStringList(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        game.Data.AddStringList()
        Do While dat1 > 0
            dat1 = dat1 - 1
            game.Data.StringListObj(game.Data.StringListCounter).AddRow(game.Data.StringListObj(game.Data.StringListCounter).Length)
        Loop
        Do While dat2 > 0
            dat2 = dat2 - 1
            game.Data.StringListObj(game.Data.StringListCounter).AddCol(game.Data.StringListObj(game.Data.StringListCounter).Width, "New Col")
        Loop

    End Sub


    ''' <summary>
    ''' The same row and column growth as ExecAddStringList, applied to the existing list with ID
    ''' dat1. Counts of zero or less add nothing.
    ''' </summary>
    Sub ExecAddStringListCells(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim ID As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If ID = -1 Then
            Exit Sub
        End If
        Do While dat2 > 0
            dat2 = dat2 - 1
            game.Data.StringListObj(ID).AddRow(game.Data.StringListObj(ID).Length)
        Loop
        Do While dat3 > 0
            dat3 = dat3 - 1
            game.Data.StringListObj(ID).AddCol(game.Data.StringListObj(ID).Width, "New Col")
        Loop

    End Sub


    Sub ExecRemoveStringListRow(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim ID As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If ID = -1 Then
            Exit Sub
        End If
        ' Positions from 0 through Length pass this check, which matches the 0 To Length loops
        ' used to walk list rows elsewhere in this class.
        If dat2 < 0 Or dat2 > game.Data.StringListObj(ID).Length Then
            Exit Sub
        End If
        game.Data.StringListObj(ID).RemoveRow(dat2)

    End Sub


    Sub ExecRemoveStringListCol(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim ID As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If ID = -1 Then
            Exit Sub
        End If
        ' The same bound check as for rows, here against Width.
        If dat2 < 0 Or dat2 > game.Data.StringListObj(ID).Width Then
            Exit Sub
        End If
        game.Data.StringListObj(ID).RemoveCol(dat2)

    End Sub


    ''' <summary>
    ''' tabNr 0 or any negative value sets the first tab. Values above 4 change nothing. Only name,
    ''' ev and tabNr are used.
    ''' </summary>
    Sub ExecSetExtraTab(ByVal name As String, ByVal ev As Integer, ByVal tabNr As Integer, ByVal pow As Integer, ByVal datastring As String)

        If tabNr <= 1 Then
            game.Data.ExtraTabEvent = ev
            game.Data.ExtraTabName = name
        ElseIf tabNr = 2 Then
            game.Data.ExtraTabEvent2 = ev
            game.Data.ExtraTabName2 = name
        ElseIf tabNr = 3 Then
            game.Data.ExtraTabEvent3 = ev
            game.Data.ExtraTabName3 = name
        ElseIf tabNr = 4 Then
            game.Data.ExtraTabEvent4 = ev
            game.Data.ExtraTabName4 = name
        End If

    End Sub


    Sub ExecChangeAIDefense(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal pow As Integer, ByVal datastring As String)

        ' The first AIDefense layer is created on demand at the size of map 0, so the write below
        ' always has a matrix to use.
        If IsNothing(game.Data.RegimeObj(reg).AIDefense(0)) Then
            game.Data.RegimeObj(reg).AIDefense(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If

        game.Data.RegimeObj(reg).AIDefense(0).Value(x, y) = pow

    End Sub


    ''' <summary>
    ''' Adds dat2 (which may be negative) to the officer's Xp and clamps the result at 0. Example:
    ''' Xp 10 with dat2 = -25 gives -15, which is raised to 0.
    ''' </summary>
    Sub ExecGiveCommanderXP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim his As Integer = game.Data.UnitObj(dat1).Historical
        If his = -1 Then
            Exit Sub
        End If

        game.Data.HistoricalUnitObj(his).Xp = game.Data.HistoricalUnitObj(his).Xp + dat2
        If 0 > game.Data.HistoricalUnitObj(his).Xp Then
            game.Data.HistoricalUnitObj(his).Xp = 0
        End If

    End Sub


    Sub ExecCreateCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        ' Passes dat1 and dat2 to RecruitOfficer with False and -1 for its other arguments.
        game.ProcessingObj.RecruitOfficer(dat1, False, -1, dat2)

    End Sub


    ''' <summary>
    ''' Each row holds a historical unit ID in column 0 and a flag in column 1. A row whose flag is
    ''' 0 is set to 1 when its officer's CommanderName is in use: either by a pooled historical unit
    ''' of regime reg (any regime when reg is -1) or by the historical unit of any HQ unit.
    ''' </summary>
    Sub ExecRemoveActiveOfficersFromStringlist(ByVal reg As Integer, ByVal strlid As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim prevcomm As Integer
        Dim i As Integer
        Dim j As Integer
        Dim id As Integer
        Dim found As Integer
        Dim u As Integer

        id = game.HandyFunctionsObj.GetStringListByID(strlid)
        If id = -1 Then
            Exit Sub
        End If

        ' Null names are replaced with empty strings first, so the Length test and the name
        ' comparisons below can run on every record.
        For i = 0 To game.Data.HistoricalUnitCounter
            If IsNothing(game.Data.HistoricalUnitObj(i).CommanderName) Then
                game.Data.HistoricalUnitObj(i).CommanderName = ""
            End If
        Next

        For j = 0 To game.Data.StringListObj(id).Length
            prevcomm = game.Data.StringListObj(id).Data(j, 0)
            prevcomm = game.HandyFunctionsObj.GetHistoricalUnitByID(prevcomm)
            ' AndAlso must guard the index check. The inner And evaluates every operand, so
            ' without it HistoricalUnitObj(-1) would be read for IDs that don't resolve. Officers
            ' with empty names are skipped.
            If prevcomm > -1 AndAlso (CInt(game.Data.StringListObj(id).Data(j, 1)) = 0 And game.Data.HistoricalUnitObj(prevcomm).CommanderName.Length > 0) Then
                found = 0
                ' Matching is by name, not by index, so any record that shares the officer's name
                ' counts as that officer.
                For i = 0 To game.Data.HistoricalUnitCounter
                    If game.Data.HistoricalUnitObj(i).CommanderName = game.Data.HistoricalUnitObj(prevcomm).CommanderName Then
                        If game.Data.HistoricalUnitObj(i).Pool And (game.Data.HistoricalUnitObj(i).TempRegime = reg Or reg = -1) Then
                            found = 1
                        End If
                    End If
                Next

                For u = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(u).Historical > -1 And game.Data.UnitObj(u).IsHQ Then
                        i = game.Data.UnitObj(u).Historical
                        If game.Data.HistoricalUnitObj(i).CommanderName = game.Data.HistoricalUnitObj(prevcomm).CommanderName Then
                            found = 1
                        End If
                    End If
                Next

                If found = 1 Then
                    game.Data.StringListObj(id).Data(j, 1) = 1
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Same row marking as the active-officer version, except a name counts as taken when any
    ''' historical unit with that name belongs to people ppl (any people when ppl is -1). Pool state
    ''' and HQ units are not checked.
    ''' </summary>
    Sub ExecRemovePeopleOfficersFromStringlist(ByVal ppl As Integer, ByVal strlid As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim prevcomm As Integer
        Dim i As Integer
        Dim j As Integer
        Dim id As Integer
        Dim found As Integer

        id = game.HandyFunctionsObj.GetStringListByID(strlid)
        If id = -1 Then
            Exit Sub
        End If

        For i = 0 To game.Data.HistoricalUnitCounter
            If IsNothing(game.Data.HistoricalUnitObj(i).CommanderName) Then
                game.Data.HistoricalUnitObj(i).CommanderName = ""
            End If
        Next

        For j = 0 To game.Data.StringListObj(id).Length
            prevcomm = game.Data.StringListObj(id).Data(j, 0)
            prevcomm = game.HandyFunctionsObj.GetHistoricalUnitByID(prevcomm)
            If prevcomm > -1 AndAlso (prevcomm > -1 And CInt(game.Data.StringListObj(id).Data(j, 1)) = 0 And game.Data.HistoricalUnitObj(prevcomm).CommanderName.Length > 0) Then
                found = 0
                For i = 0 To game.Data.HistoricalUnitCounter
                    If game.Data.HistoricalUnitObj(i).CommanderName = game.Data.HistoricalUnitObj(prevcomm).CommanderName Then
                        If game.Data.HistoricalUnitObj(i).People = ppl Or ppl = -1 Then
                            found = 1
                        End If
                    End If
                Next
                If found = 1 Then
                    game.Data.StringListObj(id).Data(j, 1) = 1
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Takes out of the pool each officer that matches regime reg and people ppl (-1 matches any).
    ''' When vartyp is not -1, the officer's variable vartyp must also equal varqty.
    ''' </summary>
    Sub ExecRemoveOfficerFromPool(ByVal reg As Integer, ByVal ppl As Integer, ByVal vartyp As Integer, ByVal varqty As Integer, ByVal datastring As String)

        Dim i As Integer
        Dim doit As Integer

        For i = 0 To game.Data.HistoricalUnitCounter
            If IsNothing(game.Data.HistoricalUnitObj(i).CommanderName) Then
                game.Data.HistoricalUnitObj(i).CommanderName = ""
            End If
        Next

        For i = 0 To game.Data.HistoricalUnitCounter
            doit = 0

            If game.Data.HistoricalUnitObj(i).Pool And (game.Data.HistoricalUnitObj(i).TempRegime = reg Or reg = -1) And (game.Data.HistoricalUnitObj(i).People = ppl Or ppl = -1) Then

                If vartyp = -1 Then
                    doit = 1
                ElseIf game.Data.HistoricalUnitObj(i).GiveHisVarValue(vartyp) = varqty Then
                    doit = 1
                End If
            End If

            If doit = 1 Then
                game.Data.HistoricalUnitObj(i).Pool = False
            End If
        Next

    End Sub


    Sub ExecMoveUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)


        Dim i As Integer

        ' dat1 is the unit index, and dat2 and dat3 give the target hex on the current event map.
        If dat1 = -1 Or dat2 = -1 Then
            Exit Sub
        End If

        Dim x As Integer = dat2
        Dim y As Integer = dat3
        i = dat1
        Dim reg As Integer = game.Data.UnitObj(i).Regime

        ' Recon and ZOC
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, x, y, game.EditObj.EventMap, reg, i, False, False, True, 0)

        ' The unit leaves the old hex's list before it is added to the new one, and its own
        ' coordinates are updated last.
        game.Data.MapObj(game.Data.UnitObj(i).Map).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).RemoveUnitFromList(i)
        game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, -1, -1, -1, -1, Nothing, -1, "Unit is removed from hex", -1, -1, False, "", "", -1)

        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AddUnitToList(i)

        game.Data.UnitObj(i).X = x
        game.Data.UnitObj(i).Y = y
        game.Data.UnitObj(i).Map = game.EditObj.EventMap

        ' Get unit regime
        Dim attackerregime As Integer = game.Data.UnitObj(i).Regime
        Dim IsFriend As Boolean
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime > -1 Then
            ' A regime relation of 2 toward the hex owner is treated as friendly, so no battle and
            ' no capture happens there.
            If game.Data.RegimeObj(reg).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime) = 2 Then
                IsFriend = True
            End If
        End If

        ' If not an enemy hex
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = attackerregime Or IsFriend Then
            ' Do nothing
        ElseIf game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, game.EditObj.EventMap, attackerregime, True, False, False) Then
            ' Do a battle if enemy units present

            game.TempCombat = New CombatClass(game, False)
            Dim C As Coordinate
            C.x = x
            C.y = y
            game.EditObj.TempUnitList = New UnitList
            game.EditObj.TempUnitList.add(i, -1, -1, -1)
            ' The moved unit is the only entry in the temporary attacker list. The battle starts,
            ' resolves and closes in one step, and the target fields are reset afterwards.
            game.TempCombat.Init(C, 1, game.EditObj.TempUnitList, 31, False, False, False)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
        Else
            ' No enemy units present

            ' Capture hex
            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = attackerregime
            End If

            ' StepNr is advanced only on this path, not after a battle or on a friendly hex.
            game.Data.StepNr = game.Data.StepNr + 1

            game.EditObj.HisDefBattleReport = Nothing
            game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is moved to this hex", -1, -1, False, "", "", -1)
        End If

    End Sub


    ''' <summary>
    ''' his and dat4 are historical unit IDs, turned into indexes before the scan. Every unit that
    ''' belongs to historical unit his or dat4 moves to hex (dat2, dat3), provided PreDef is -1. For
    ''' dat4, every unit whose HQ belongs to dat4 also moves, without the PreDef check.
    ''' </summary>
    Sub ExecMoveHistoricalUnit(ByVal his As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim i As Integer
        Dim s As Integer

        Dim x As Integer = dat2
        Dim y As Integer = dat3

        If his > -1 Then
            his = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        End If
        If dat4 > -1 Then
            dat4 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat4)
        End If

        For s = 0 To game.Data.UnitCounter

            ' i first serves as a "move this unit" flag and is then reused as the unit index for
            ' the move.
            i = 0

            If game.Data.UnitObj(s).Historical = his And his > -1 And game.Data.UnitObj(s).PreDef = -1 Then
                i = 1
            End If

            If game.Data.UnitObj(s).Historical = dat4 And dat4 > -1 And game.Data.UnitObj(s).PreDef = -1 Then
                i = 1
            End If

            If game.Data.UnitObj(s).HQ > -1 Then
                ' The HQ test looks at the HQ unit's historical link, so the units under a
                ' commander move together with it.
                If game.Data.UnitObj(game.Data.UnitObj(s).HQ).Historical = dat4 And dat4 > -1 Then
                    i = 1
                End If
            End If

            If i = 1 Then
                i = s
                Dim reg As Integer = game.Data.UnitObj(i).Regime


                ' Recon and ZOC
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, x, y, game.EditObj.EventMap, reg, i, False, False, True, 0)

                game.Data.MapObj(game.Data.UnitObj(i).Map).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).RemoveUnitFromList(i)
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, -1, -1, -1, -1, Nothing, -1, "Unit is removed from hex", -1, -1, False, "", "", -1)

                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AddUnitToList(i)

                game.Data.UnitObj(i).X = x
                game.Data.UnitObj(i).Y = y
                game.Data.UnitObj(i).Map = game.EditObj.EventMap

                ' Get unit regime
                Dim attackerregime As Integer = game.Data.UnitObj(i).Regime
                Dim IsFriend As Boolean
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime > -1 Then
                    If game.Data.RegimeObj(reg).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime) = 2 Then
                        IsFriend = True
                    End If
                End If

                ' If not an enemy hex
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = attackerregime Or IsFriend Then
                    ' Do nothing
                ElseIf game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, game.EditObj.EventMap, attackerregime, True, False, False) Then
                    ' Do a battle if enemy units present

                    game.TempCombat = New CombatClass(game, False)
                    Dim C As Coordinate
                    C.x = x
                    C.y = y
                    game.EditObj.TempUnitList = New UnitList
                    game.EditObj.TempUnitList.add(i, -1, -1, -1)
                    ' A battle happens once for each selected unit that reaches an enemy-held hex.
                    ' This path does not reset TargetX or TargetY.
                    game.TempCombat.Init(C, 1, game.EditObj.TempUnitList, 31, False, False, False)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                Else
                    ' No enemy units present

                    ' Capture hex
                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = attackerregime
                    End If

                    ' StepNr increases once for each unit that captures or enters an empty
                    ' non-friendly hex.
                    game.Data.StepNr = game.Data.StepNr + 1

                    game.EditObj.HisDefBattleReport = Nothing
                    game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is moved to this hex", -1, -1, False, "", "", -1)
                End If
            End If
        Next

    End Sub

End Class
