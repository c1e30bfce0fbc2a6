Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Imports every row of the list with ID strlID into the event tables, using the column layout
    ''' chosen by mode: 1, 2, 3 (campaign), 4 and 7, 5 (mobile), 6 (secret operation) and 8
    ''' (special). Rows are only appended. Nothing here looks for an earlier import, so importing
    ''' the same list twice creates every event again under new numbers. Modes 4 and 7 also read the
    ''' list with ID strlID + 1 as linked texts.
    ''' </summary>
    Public Sub ExecCustomDataImport(strlID As Integer, mode As Integer, dat3 As Integer, dat4 As Integer, datastring As String)

        ' Every table handle below comes from passing this one set name, together with a table
        ' number, to CheckStringlistID and handing the result to GetStringListByID. Only the
        ' number differs from one call to the next, so a table is selected by its number alone,
        ' and changing a number points every write for that table at another list.
        Dim DATname As String = "SE_Data"
        ' checkid keys the per-option rows: STRveceffect, STRcoseffect, CDIcomactid and, in mode
        ' 2, FLGListID rows start with it, and CustomDataImport_AddAdvise receives it. Each option
        ' loop recomputes it before it reads that option's cells. All rows for one option must
        ' therefore be added inside that same iteration, before the next recomputation moves on to
        ' a new id.
        Dim checkid As Integer
        ' Only modes 4 and 7 assign or read this handle, so it stays -1 in every other mode.
        Dim linktextlistID As Integer = -1
        ' ctr walks the import rows, or the event table in the closing pass, and ctr2 walks the
        ' options or slots inside one row. ctr3, ctr4 and ctr5 walk linked-text options and
        ' outcome triples. No loop resets ctr2 afterwards, so when a loop ends it is left one past
        ' its last value.
        Dim ctr, ctr2, ctr3, ctr4, ctr5 As Integer
        Dim tmpstringreg As String
        Dim tmpstring1, tmpstring2, tmpstring3, tmpstring4, tmpstring5 As String
        Dim tmptext, CommentID, targetID, short_name, checkstring As String
        ' These are list handles, not IDs: each one is used directly as an index into
        ' game.Data.StringListObj. They are resolved once, before any mode branch runs, so every
        ' mode writes into the same tables. A mode value outside 1 to 8 matches no branch, and
        ' only the closing pass over the event table runs.
        Dim DATListID, CONListID, CDIcomondid, STRveceffect, STRcoseffect, CDIcomactid, STRKeys, CDIcomlodid As Integer
        Dim LIMListID, TTXListID, FLGListID, STRMission, STRNOY, updateflags As Integer
        ' eventnr is set at the top of each import row and stays fixed for every row written from
        ' it. So the CON, CDIcomondid, STRMission and STRNOY rows of one import row all carry the
        ' same event number, even when they are added before the event row itself.
        Dim eventnr, datID, contextID, enablingEventID, probability, forced, flags, actionID, target2ID As Integer
        Dim witness_target, limit, hidden, usable As Integer
        Dim tmpint, ltmp, tmpint1, tmpint2, tmpint3 As Integer
        ' eventtype and eventstate are used only in the closing pass. There eventtype holds column
        ' 17 of an event row, the slot every mode fills with actionID, and eventstate holds its
        ' column 22.
        Dim eventtype, eventstate, extraflag, force As Integer

        ' Each target table is found by its number within the SE_Data set. updateflags, fetched
        ' last, is the import list itself, and every mode reads its rows cell by cell.
        DATListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 191, 0, 0))
        ' CON rows start with the event number. Immediate effects and enabling texts use five
        ' fields (event, option, condition, kind, text). Context rows and stored expressions use a
        ' longer row with 0 in the fourth field, an empty fifth, and the expression in the sixth.
        CONListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 260, 0, 0))
        ' Condition rows are (id, event, label, condition, witness flag). Modes 2, 3, 5, 6 and 8
        ' add the witness target as a sixth field. Modes 1, 2, 4 and 7 leave the label empty,
        ' while modes 3, 5, 6 and 8 fill it from the cell just before each condition.
        CDIcomondid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 261, 0, 0))
        ' Vector effect rows are (condition id, "1", key, value). Mode 1 stores only a value that
        ' Val reads as above 0. Every other mode stores the value cell as text whenever both the
        ' key cell and the value cell are non-empty.
        STRveceffect = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 262, 0, 0))
        ' Key effect rows are (condition id, key, "1", value). Each option writes at most two. A
        ' pair is skipped when Val reads its value as 0, so "0", a blank or text such as "abc"
        ' drops it, while "12abc" stores 12.
        STRcoseffect = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 263, 0, 0))
        ' CDIcomactid rows are (condition id, order, condition, expression, text). Option orders
        ' step by ten in modes 1, 2, 4 and 7 (10, 20, 30, 40) and by a hundred in modes 3, 5, 6
        ' and 8 (100, 200 and so on). The same option number therefore lands in different order
        ' ranges depending on the mode.
        CDIcomactid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 264, 0, 0))
        ' Advice rows reach STRKeys through CustomDataImport_AddAdvise, with one exception. In
        ' modes 2 and 5 a column picks one option, and that advice is added here directly as
        ' (condition id, 100, value, text, 2).
        STRKeys = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 265, 0, 0))
        CDIcomlodid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 266, 0, 0))
        LIMListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 169, 0, 0))
        TTXListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 168, 0, 0))
        ' Only mode 2 adds rows to this table.
        FLGListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 300, 0, 0))
        ' STRMission receives two row shapes, both keyed by the event number. Three-field
        ' new-event rows come from modes 2, 3, 5, 6 and 8. Eight-field portrait rows, with an
        ' empty third field, come from modes 3, 4, 5, 7 and 8.
        STRMission = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 359, 0, 0))
        ' Only modes 6 and 8 write to STRNOY, at most one row per import row, with the event
        ' number as the eighth field.
        STRNOY = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DATname, 452, 0, 0))
        ' strlID is handed to GetStringListByID directly rather than through CheckStringlistID.
        ' The same strlID is the list argument of every Helper_LookupCreation call except the one
        ' in the linked-text loop.
        updateflags = game.HandyFunctionsObj.GetStringListByID(strlID)

        Dim sourcerow, orderoffset, ordernr, tagweight As Integer
        Dim counters() As Integer
        Dim witness As Integer
        ' lowestvalue is created fresh inside the mode 4/7 branch. A variant can therefore only
        ' find a base imported earlier in this same list; an event from an earlier import is never
        ' found as a base.
        Dim lowestvalue As SimpleStringList
        ' Each condids array is allocated anew for every import row, so an id kept for one row
        ' never carries over into the next.
        Dim condids47() As Integer
        Dim witnessnr As Integer
        Dim mode_only As Boolean
        Dim candidateID As Integer
        Dim tagstring, tagbase, keyword, tmpstring1A As String
        Dim tmpstringAR() As String
        Dim tmpstringAR1, tmpstringAR2, strContext7, candidatestring As String
        Dim doneflag As Boolean
        Dim strContext2 As String
        Dim condids2() As Integer
        Dim witness2, witnesstarget2 As Integer
        Dim vecvalue2, vecvalue3 As String
        Dim witness3 As Integer
        Dim strContext3 As String
        Dim candidate3, witnesstarget3, special3, ctr6 As Integer
        Dim vecvalue5 As String
        Dim condids5() As Integer
        Dim witness5 As Integer
        Dim strContext5 As String
        Dim candidate5, witnesstarget5, special5 As Integer
        Dim diffstring, rollcond, rollexpr, rolltext, failtext, failexpr, rollstring, successtext, successexpr, vecvalue6 As String
        Dim condids6() As Integer
        Dim witness6 As Integer
        Dim noyname6, strContext6 As String
        Dim witnesstarget6 As Integer
        Dim diff6, rollcond6, rollexpr6, rolltext6, roll6 As String
        Dim vecvalue8 As String
        Dim condids8() As Integer
        Dim witness8 As Integer
        Dim noyname8, strContext8 As String
        Dim witnesstarget8 As Integer
        Dim diff8, rollcond8, rollexpr8, rolltext8, roll8 As String

        ' Mode 1 layout: name in 1, type code in 2, text in 3, immediate effects in 4–12, short
        ' name in 13, three options from 14, and witness and tooltips in 57–59.
        If mode = 1 Then '----------------------------------------------------------------------------------------------------------------------------
            ' Length is the index of the last row, not a count: rows just added are later
            ' addressed as Data(Length, ...). So "0 To Length" visits every import row, and every
            ' row loop in this method follows the same rule.
            For ctr = 0 To game.Data.StringListObj(updateflags).Length
                ' The event number is the highest number in column 0 plus one. It is fetched again
                ' for each row, so every added event raises the next number. Numbers 449 to 550
                ' are never handed out: any highest value from 448 to 549 yields 551.
                eventnr = game.Data.StringListObj(DATListID).GetHighestValue(0, True) + 1
                If eventnr >= 449 And eventnr <= 550 Then eventnr = 551

                ' tmpint is 0 when the event row is added, which puts "0" in field 1. The effect
                ' loop below then reuses it as kind 1, so it must not be reassigned between here
                ' and the AddRowWithData call.
                tmpint = 0
                ' Column 1 is the event name and goes to field 2. Column 2 is read next as the
                ' combined code; flags takes that raw code before datID is reduced to the type.
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 1)
                datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 2))
                enablingEventID = 0
                probability = 0
                ' contextID 1, limit 501, hidden 0 and the empty CommentID and targetID are fixed
                ' in every mode. None of them is read from the import list, so every imported
                ' event row gets the same values in fields 7 to 13, apart from forced.
                contextID = 1
                forced = 0
                flags = datID
                actionID = 0
                target2ID = 0
                ' In mode 1, column 2 holds a combined code. Below 20 it is reduced by 10 and
                ' flags keep the raw code, so 11 gives type 1 with flags 11. From 20 to 29 it is
                ' reduced by 20 and flags are fixed at 19, so 23 gives type 3 with flags 19. From
                ' 30 up it passes unchanged. A code below 10 turns negative, matches no case and
                ' leaves forced at 0.
                If datID < 20 Then
                    ' Code 12 gives type 2, which this mode's cases leave out, so forced stays 0
                    ' and flags are 12. Code 15 gives type 5 with forced 80 and flags 15. Code 13
                    ' gives type 3 with forced 60.
                    datID = datID - 10
                    If datID = 1 Then
                        probability = 21
                        forced = 50
                    End If
                    If datID = 0 Then
                        probability = 31
                        forced = 40
                    End If
                    If datID = 3 Then
                        probability = 11
                        forced = 60
                    End If
                    If datID = 4 Then
                        probability = 41
                        forced = 40
                    End If
                    If datID = 5 Then
                        probability = 51
                        forced = 80
                    End If
                ElseIf datID < 30 Then
                    ' Code 25 gives type 5 with forced 80 and flags 19. Code 22 gives type 2,
                    ' forced 0 and flags 19, because the cases here skip type 2 as they do in the
                    ' branch above.
                    flags = 19
                    datID = datID - 20
                    If datID = 1 Then
                        probability = 21
                        forced = 50
                    End If
                    If datID = 0 Then
                        probability = 31
                        forced = 40
                    End If
                    If datID = 3 Then
                        probability = 11
                        forced = 60
                    End If
                    If datID = 4 Then
                        probability = 41
                        forced = 40
                    End If
                    If datID = 5 Then
                        probability = 51
                        forced = 80
                    End If
                End If
                ' Column 3 is stored as the event text exactly as read. Unlike the effect and
                ' advice cells, it does not pass through Helper_LookupCreation.
                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 3)
                CommentID = ""
                witness_target = 0
                targetID = ""
                limit = 501
                hidden = 0
                ' Column 13 becomes the short name. Mode 1 sets usable to 1 whatever the column
                ' holds, so an event with an empty short name is still usable here, unlike in mode
                ' 2.
                short_name = game.Data.StringListObj(updateflags).Data(ctr, 13)
                ' The event row is written by position: 0 number, 2 name, 3 type, 6 text, 12
                ' forced, 14 short name, 15 usable, 16 flags, 17 actionID, 18 target2ID. Later
                ' steps address columns 5, 21, 23, 26, 28 and 29 directly, so the argument order
                ' must stay as it is.
                usable = 1

                'add event
                game.Data.StringListObj(DATListID).AddRowWithData(eventnr.ToString, tmpint.ToString, tmpstring2, datID.ToString, enablingEventID.ToString, "", tmptext, CommentID, witness_target.ToString, targetID, limit.ToString, contextID.ToString, forced.ToString, hidden.ToString, short_name, usable.ToString, flags.ToString, actionID.ToString, target2ID.ToString,
                    "", "", "", "", "", "", "", "", "", "")
                ' Every mode 1 event gets 1 in column 23. Modes 3 and 5 fill the same column from
                ' a column of their own layout instead.
                game.Data.StringListObj(DATListID).SetData(0, eventnr, 23, 1, False)

                'add immediate effects
                For ctr2 = 0 To 2
                    ' Options 1 to 3 each take three cells from column 4 on: an enabling regkey, a
                    ' text link and an event link (option 2 uses columns 7–9). Each one becomes a
                    ' CON row (event, option, "", kind, text) with kind 1, 2 or 4. Values of one
                    ' character or less are dropped.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 4 + 3 * ctr2)
                    tmpint = 1
                    ' The fourth lookup argument is slot × 3 + 1..3, which gives 1 to 9 for the
                    ' immediate effects.
                    tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 3 + 1, 0) 'REGKEY.ENABLING#
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 5 + 3 * ctr2)
                    ltmp = 2
                    tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 3 + 2, 0) 'LINK TO TEXT
                    tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 6 + 3 * ctr2)
                    ' datID is reused here as the event-link kind 4. The event type it held has
                    ' already been written, so option steps can overwrite it; the advice step
                    ' below reuses it again as a plain number.
                    datID = 4
                    tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 3 + 3, 0) 'LINK TO EVENT
                    ' The length test reads what Helper_LookupCreation returned, not the raw cell,
                    ' and a result of one character or less adds no row. The three links of a slot
                    ' are tested separately, so one slot can add none, one, two or three CON rows.
                    If tmpstring1.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", tmpint.ToString, tmpstring1)
                    If tmpstring2.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", ltmp.ToString, tmpstring2)
                    If tmpstring3.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", datID.ToString, tmpstring3)
                Next

                'Candidate ID
                witness = Val(game.Data.StringListObj(updateflags).Data(ctr, 57))
                ' witness (column 57) is a 1-based option number. Only that option's condition row
                ' gets 1 in its witness field, and all the others get 0. Val turns a blank or
                ' non-numeric cell into 0, which marks no option.
                counters = New Integer(3) {}
                'preprocessing
                For ctr2 = 0 To 2
                    ' A condition id is taken only when a row is actually added with it. When this
                    ' option's condition is empty, no row is written, and the next option receives
                    ' the same number. The same bounds as for event numbers apply, and the id is
                    ' at least 1.
                    checkid = game.Data.StringListObj(CDIcomondid).GetHighestValue(0, True) + 1
                    If checkid >= 449 And checkid <= 550 Then checkid = 551
                    If checkid < 1 Then checkid = 1
                    ' counters keeps each slot's id for the tooltip loop. That loop runs after all
                    ' three options, when the highest condition id has moved on, so it cannot
                    ' recompute the ids and must use the ones kept here.
                    counters(ctr2) = checkid
                    ' Each option occupies 14 columns starting at column 14 (option 1: 14–27,
                    ' option 2: 28–41, option 3: 42–55). An option whose condition has one
                    ' character or less writes nothing at all, not even its effects.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 14 + 14 * ctr2)
                    If tmpstring1.Length > 1 Then
                        If witness = (ctr2 + 1) Then
                            game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, "", tmpstring1, 1.ToString)
                        Else
                            game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, "", tmpstring1, 0.ToString)
                        End If

                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 15 + 14 * ctr2)
                        ' Val reads only the leading number, so "15%" gives 15. With Option Strict
                        ' Off a fraction is rounded to the nearest even integer when it is
                        ' assigned to an Integer: "2.5" gives 2, and "0.4" gives 0, which skips
                        ' the row.
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 16 + 14 * ctr2))
                        ' In this mode a vector effect needs a value that parses to a number above
                        ' 0. Zero, negative or non-numeric values skip the row.
                        If tmpint > 0 And tmpstring1.Length > 0 Then
                            game.Data.StringListObj(STRveceffect).AddRowWithData(checkid.ToString, "1", tmpstring1, tmpint.ToString,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "") 'STRVECEFFECT
                        End If
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 17 + 14 * ctr2)
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 18 + 14 * ctr2))
                        ' For option 2 the two pairs are columns 31/32 and 33/34, and for option 3
                        ' they are columns 45/46 and 47/48.
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 14 * ctr2)
                        ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 14 * ctr2))
                        ' Two key/value pairs (columns 17/18 and 19/20 for option 1) become
                        ' STRcoseffect rows, and a value of 0 skips its pair.
                        If tmpint <> 0 And tmpstring1.Length > 0 Then
                            game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring1, 1.ToString, tmpint.ToString,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "")
                        End If
                        If ltmp <> 0 And tmpstring2.Length > 0 Then
                            game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring2, 1.ToString, ltmp.ToString,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "")
                        End If

                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 21 + 14 * ctr2)
                        ' Each advice text is looked up under key option-index × 10 + 1, 2 or 3.
                        ' Option 2's three texts use 11, 12 and 13, and option 3's use 21, 22 and
                        ' 23. The index passed to CustomDataImport_AddAdvise is the 0-based ctr2.
                        tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 10 + 1, 0) 'STRLINK TO TEXT 1
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 22 + 14 * ctr2))
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 23 + 14 * ctr2)
                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 2, 0) 'STRLINK TO TEXT 2
                        ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 24 + 14 * ctr2))
                        tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 25 + 14 * ctr2)
                        tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 10 + 3, 0) 'STRLINK TO TEXT 3
                        ' datID now holds the third advice number, from column 26, 40 or 54 for
                        ' options 1 to 3. The event type it once held is no longer needed at this
                        ' point.
                        datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 26 + 14 * ctr2))
                        ' An advice text is stored only when its number is non-zero and the
                        ' looked-up text is not empty. All three share this option's condition id.
                        If tmpint <> 0 And tmpstring1.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, tmpint, tmpstring1, 1)
                        If ltmp <> 0 And tmpstring2.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, ltmp, tmpstring2, 1)
                        If datID <> 0 And tmpstring3.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, datID, tmpstring3, 1)

                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 27 + 14 * ctr2)
                        ' CDIcomactid rows hold (condition id, order, condition, expression,
                        ' text). The option's main text goes in at order 10, 20 or 30.
                        If tmpstring1.Length > 1 Then game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1)).ToString.ToString, "", "", tmpstring1) 'COMACT
                        'convert modifiers to old style
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 17 + 14 * ctr2)
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 18 + 14 * ctr2))
                        If tmpint <> 0 And tmpstring1.Length > 0 Then
                            ' A positive value becomes an inv(...) increase and a negative one a
                            ' percentage cut; Math.Abs keeps the sign out of the text. Key K with
                            ' 20 gives "REGKEY.K = REGKEY.K + inv(REGKEY.K,20)", and with -20 it
                            ' gives "REGKEY.K = REGKEY.K - (REGKEY.K * 20/100)".
                            If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                            If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                            ' These rows use orders 11/12, 21/22 and 31/32 for options 1 to 3,
                            ' right after each option's main text. They repeat the same key/value
                            ' pairs that already went into STRcoseffect.
                            game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 1).ToString, "", tmpstringreg, "")
                        End If
                        ' The second pair follows the same rule at order 12, 22 or 32. Option 2
                        ' with key K in column 33 and -50 in column 34 writes "REGKEY.K = REGKEY.K
                        ' - (REGKEY.K * 50/100)" at order 22.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 14 * ctr2)
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 14 * ctr2))
                        If tmpint <> 0 And tmpstring1.Length > 0 Then
                            If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                            If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                            game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 2).ToString, "", tmpstringreg, "")
                        End If
                    End If
                Next

                'add tooltipps
                For ctr2 = 0 To 2
                    ' Tooltips come from columns 57–59 and go to orders 101, 201 and 301 under the
                    ' id kept in counters for that slot. counters also holds an id for a slot
                    ' whose condition row was never added.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 57 + ctr2)
                    If tmpstring1.Length > 1 And counters(ctr2) > 0 Then
                        checkid = counters(ctr2)
                        ' Tooltip rows put the text in the expression field and leave the display
                        ' text empty, the reverse of the option's main text row, which fills only
                        ' the last field.
                        game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 1).ToString, "", tmpstring1, "")
                    End If
                Next
            Next
        End If

        If mode = 4 Or mode = 7 Then '--------------------------------------------------------------------------------------------------------
            ' The linked-text list is read from the list with ID strlID + 1.
            linktextlistID = game.HandyFunctionsObj.GetStringListByID(strlID + 1)
            ' lowestvalue maps each keyword without "#" to its import row and, once its event is
            ' added, to its event-table row. Later variant rows use it to find their base.
            lowestvalue = New SimpleStringList
            'add all events
            For ctr = 0 To game.Data.StringListObj(updateflags).Length
                ' The number has to be known before the keyword check, because a plain keyword is
                ' registered in lowestvalue together with this eventnr.
                eventnr = game.Data.StringListObj(DATListID).GetHighestValue(0, True) + 1
                If eventnr >= 449 And eventnr <= 550 Then eventnr = 551

                tmpint = 0
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 1)

                'check if event with same TAG# exists
                keyword = game.Data.StringListObj(updateflags).Data(ctr, 0)
                mode_only = False
                tagweight = -1
                ' A keyword that contains "#" marks a variant of the event named before the "#":
                ' "SPY#2" looks up "SPY". The base row must come earlier in the list. If it does
                ' not, nothing is inherited, tagweight stays -1 and the row is still treated as a
                ' variant.
                If InStr(keyword, "#") > 0 Then
                    mode_only = True
                    ' Split drops empty parts. "#SPY" therefore looks up "SPY" and "A#B#C" looks
                    ' up "A". A bare "#" yields no parts, so no lookup happens and the row is
                    ' still a variant with weight -1.
                    tmpstringAR = keyword.Split(New Char() {"#"c}, StringSplitOptions.RemoveEmptyEntries)
                    If tmpstringAR.Length > 0 Then
                        tmpint1 = lowestvalue.FindNr(tmpstringAR(0), -1, -1, -1, -1, -1)
                        If tmpint1 > -1 Then
                            tagweight = lowestvalue.Weight(tmpint1)
                            ' Data1 is the event-table row stored for the base right after the
                            ' base's own event row was added, in the branch after AddRowWithData
                            ' below. Columns 28 and 29 are written into that row.
                            tmpint2 = lowestvalue.Data1(tmpint1)
                            sourcerow = lowestvalue.Data2(tmpint1)
                            ' The base event's row is marked 1 in column 28, and its column 29 is
                            ' emptied.
                            game.Data.StringListObj(DATListID).Data(tmpint2, 28) = "1"
                            game.Data.StringListObj(DATListID).Data(tmpint2, 29) = ""
                            ' Every cell from column 13 onward that is empty in this variant row
                            ' is filled from the base event's import row, so a variant only needs
                            ' the cells where it differs. The copy writes into the import list
                            ' itself, so all later reads of this row see the inherited values.
                            ' Columns 0 to 12 (name, type, text and immediate effects) are never
                            ' inherited.
                            For ctr2 = 13 To game.Data.StringListObj(updateflags).Width
                                ' The base row is read from the import list, but this copy writes
                                ' only into the variant row ctr and never into a base row. The
                                ' values copied are therefore always the base's own imported
                                ' cells.
                                tmpstringAR1 = game.Data.StringListObj(updateflags).Data(sourcerow, ctr2)
                                tmpstringAR2 = game.Data.StringListObj(updateflags).Data(ctr, ctr2)
                                ' A cell that was never filled can be Nothing. It counts as empty,
                                ' so a base value can fill it.
                                If IsNothing(tmpstringAR2) Then tmpstringAR2 = ""
                                If IsNothing(tmpstringAR1) Then tmpstringAR1 = ""
                                ' Only an empty variant cell is filled. Any text in the variant
                                ' cell, even a single space, keeps the variant's own value, and a
                                ' base cell that is empty or Nothing copies nothing.
                                If tmpstringAR1.Length > 0 And tmpstringAR2.Length < 1 Then
                                    game.Data.StringListObj(updateflags).Data(ctr, ctr2) = game.Data.StringListObj(updateflags).Data(sourcerow, ctr2)
                                End If
                            Next
                        End If
                    End If
                Else
                    ' Only rows without "#" are registered, with their import row, so a variant
                    ' can never serve as the base of another variant.
                    lowestvalue.Add(keyword, eventnr, 0, ctr, 0, 0, 0, True, False)
                End If

                datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 2))
                enablingEventID = 0
                probability = 0
                contextID = 1
                forced = 0
                flags = datID
                actionID = 0
                target2ID = 0

                If mode = 4 Then
                    ' In mode 4, type codes 23, 24 and 25 become type 3 and 52 becomes type 2,
                    ' with flags keeping the raw code. Any other code is used as the type, and
                    ' flags then come from column 4.
                    If datID = 23 Or datID = 24 Or datID = 25 Then
                        ' Code 24 gives type 3, flags 24 and forced 60. Code 52 gives type 2,
                        ' flags 52 and forced 40. Code 7 gives type 7, flags from column 4, and
                        ' forced 0 unless the condition check below lowers it to 10.
                        datID = 3
                    ElseIf datID = 52 Then
                        datID = 2
                    Else
                        datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 2))
                        flags = Val(game.Data.StringListObj(updateflags).Data(ctr, 4))
                    End If
                ElseIf mode = 7 Then
                    flags = Val(game.Data.StringListObj(updateflags).Data(ctr, 4))
                    ' Mode 7 keeps the raw type, reads flags from column 4 and turns column 5 into
                    ' a CON row for option 0.
                    strContext7 = game.Data.StringListObj(updateflags).Data(ctr, 5)
                    If strContext7.Length > 0 Then
                        ' tmpint is still 0 here, so the kind field of this context row is "0", as
                        ' in the other modes' context rows.
                        game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, 0.ToString, "", tmpint.ToString, "", strContext7,
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "")
                    End If
                End If
                ' Default forced values by type in modes 4 and 7: 0 gives 40, 1 gives 50, 2 gives
                ' 40, 3 and 4 give 60, and other types keep 0.
                If datID = 1 Then
                    probability = 21
                    forced = 50
                End If
                If datID = 0 Then
                    probability = 31
                    forced = 40
                End If
                If datID = 2 Then
                    probability = datID
                    forced = 40
                End If
                If datID = 3 Then
                    probability = 11
                    forced = 60
                End If
                If datID = 4 Then
                    probability = 11
                    forced = 60
                End If
                checkstring = game.Data.StringListObj(updateflags).Data(ctr, 14)
                ' An event whose first option condition is empty or a single character gets forced
                ' 10, overriding the table above. Every mode except 1 applies this rule, using the
                ' condition column of its own layout.
                If checkstring.Length <= 1 Then forced = 10
                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 3)
                CommentID = ""
                witness_target = 0
                targetID = ""
                limit = 501
                hidden = 0
                ' Column 13 is read after inheritance, so a variant without its own short name
                ' takes its base's. Modes 4 and 7 never set usable to 0.
                short_name = game.Data.StringListObj(updateflags).Data(ctr, 13)
                usable = 1

                'add event
                game.Data.StringListObj(DATListID).AddRowWithData(eventnr.ToString, tmpint.ToString, tmpstring2, datID.ToString, enablingEventID.ToString, "", tmptext, CommentID, witness_target.ToString, targetID, limit.ToString, contextID.ToString, forced.ToString, hidden.ToString, short_name, usable.ToString, flags.ToString, actionID.ToString, target2ID.ToString,
                    "", "", "", "", "", "", "", "", "", "")

                ' Counter points at the entry registered just above, and Length now points at the
                ' new event's row. The base entry therefore learns which event-table row to mark
                ' once a variant of it appears.
                If Not mode_only And lowestvalue.Counter > -1 Then
                    lowestvalue.Data1(lowestvalue.Counter) = game.Data.StringListObj(DATListID).Length
                ElseIf mode_only Then
                    ' A variant's own row gets 2 in column 28 and the base entry's weight in
                    ' column 29. The weight is -1 when no earlier base was found.
                    tmpint2 = game.Data.StringListObj(DATListID).Length
                    game.Data.StringListObj(DATListID).Data(tmpint2, 28) = "2"
                    game.Data.StringListObj(DATListID).Data(tmpint2, 29) = tagweight.ToString
                End If

                'add immediate effects
                For ctr2 = 0 To 2
                    ' Mode 7 imports no enabling regkey or text link for option 1. Only its event
                    ' link (column 6) is read, and it is stored with kind 1 instead of 4.
                    If mode = 4 Or ctr2 > 0 Then
                        ' For options 2 and 3 both modes read three cells each. Option 2 uses
                        ' columns 7, 8 and 9 with lookup keys 4, 5 and 6, and option 3 uses
                        ' columns 10, 11 and 12 with keys 7, 8 and 9.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 4 + 3 * ctr2)
                        tmpint = 1
                        tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 3 + 1, 0) 'REGKEY.ENABLING#
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 5 + 3 * ctr2)
                        ltmp = 2
                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 3 + 2, 0) 'LINK TO TEXT
                        tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 6 + 3 * ctr2)
                        datID = 4
                        tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 3 + 3, 0) 'LINK TO EVENT
                        If tmpstring1.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", tmpint.ToString, tmpstring1)
                        If tmpstring2.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", ltmp.ToString, tmpstring2)
                        If tmpstring3.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", datID.ToString, tmpstring3)
                    ElseIf mode = 7 And ctr2 = 0 Then
                        tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 6 + 3 * ctr2)
                        datID = 1
                        tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 3 + 3, 0) 'LINK TO EVENT
                        If tmpstring3.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", datID.ToString, tmpstring3)
                    End If
                Next
                ' Modes 4 and 7 have four options of 14 columns each from column 14 (14–27, 28–41,
                ' 42–55, 56–69), followed by the witness option in column 70 and the candidate in
                ' column 71.
                witnessnr = Val(game.Data.StringListObj(updateflags).Data(ctr, 70))
                candidateID = Val(game.Data.StringListObj(updateflags).Data(ctr, 71))
                condids47 = New Integer(4) {}
                ' A variant stores column 71 as text in column 21, so it can carry a non-numeric
                ' candidate. Other rows store Val of the cell, where a blank gives 0.
                If mode_only Then
                    ' The raw cell is passed, so an empty candidate cell stores an empty string in
                    ' column 21, where a non-variant would store 0.
                    candidatestring = game.Data.StringListObj(updateflags).Data(ctr, 71)
                    game.Data.StringListObj(DATListID).SetData(0, eventnr, 21, candidatestring, False)
                Else
                    game.Data.StringListObj(DATListID).SetData(0, eventnr, 21, candidateID, False)
                End If
                'preprocessing
                For ctr2 = 0 To 3
                    ' condids47 keeps each option's id by position so that linked texts can attach
                    ' to options 1 to 4.
                    checkid = game.Data.StringListObj(CDIcomondid).GetHighestValue(0, True) + 1
                    If checkid >= 449 And checkid <= 550 Then checkid = 551
                    If checkid < 1 Then checkid = 1
                    ' condids47 holds an id for every position, filled or not. For an option
                    ' without a condition no row takes the id, so it equals the id the next filled
                    ' option receives, or is taken by no row at all if no filled option follows.
                    condids47(ctr2) = checkid
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 14 + 14 * ctr2)
                    If tmpstring1.Length > 1 Then
                        If witnessnr = (ctr2 + 1) Then
                            game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, "", tmpstring1, 1.ToString)
                        Else
                            game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, "", tmpstring1, 0.ToString)
                        End If
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 15 + 14 * ctr2)
                        tmpstring1A = game.Data.StringListObj(updateflags).Data(ctr, 16 + 14 * ctr2)
                        ' Unlike mode 1, the vector effect value is taken as text here and only
                        ' needs to be non-empty.
                        If tmpstring1A.Length > 0 And tmpstring1.Length > 0 Then
                            game.Data.StringListObj(STRveceffect).AddRowWithData(checkid.ToString, "1", tmpstring1, tmpstring1A,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "") 'STRVECEFFECT
                        End If
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 17 + 14 * ctr2)
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 18 + 14 * ctr2))
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 14 * ctr2)
                        ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 14 * ctr2))
                        If tmpint <> 0 And tmpstring1.Length > 0 Then
                            game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring1, 1.ToString, tmpint.ToString,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "")
                        End If
                        If ltmp <> 0 And tmpstring2.Length > 0 Then
                            game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring2, 1.ToString, ltmp.ToString,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "")
                        End If
                        ' Advice keys follow mode 1 (option-index × 10 + 1 to 3), so option 4's
                        ' texts are looked up as 31, 32 and 33, and its advice cells sit in
                        ' columns 63 to 68.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 21 + 14 * ctr2)
                        tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 10 + 1, 0) 'STRLINK TO TEXT 1
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 22 + 14 * ctr2))
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 23 + 14 * ctr2)
                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 2, 0) 'STRLINK TO TEXT 2
                        ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 24 + 14 * ctr2))
                        tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 25 + 14 * ctr2)
                        datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 26 + 14 * ctr2))
                        tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 10 + 3, 0) 'STRLINK TO TEXT 3
                        If tmpint <> 0 And tmpstring1.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, tmpint, tmpstring1, 1)
                        If ltmp <> 0 And tmpstring2.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, ltmp, tmpstring2, 1)
                        If datID <> 0 And tmpstring3.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, datID, tmpstring3, 1)
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 27 + 14 * ctr2)
                        ' Option 4's main text goes in at order 40 and its two modifiers at 41 and
                        ' 42. Each option's rows use their own block of ten orders under its own
                        ' condition id.
                        If tmpstring1.Length > 1 Then game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1)).ToString.ToString, "", "", tmpstring1) 'COMACT
                        'convert modifiers to old style
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 17 + 14 * ctr2)
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 18 + 14 * ctr2))
                        If tmpint <> 0 And tmpstring1.Length > 0 Then
                            If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                            If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                            game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 1).ToString, "", tmpstringreg, "")
                        End If
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 14 * ctr2)
                        tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 14 * ctr2))
                        If tmpint <> 0 And tmpstring1.Length > 0 Then
                            If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                            If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                            game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 2).ToString, "", tmpstringreg, "")
                        End If
                    End If
                Next

                'add leader portraits
                If game.Data.StringListObj(updateflags).Width >= 82 Then
                    ' Columns 77–82 are read only when the list is at least that wide. A row is
                    ' added when column 78 or 79 is filled.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 77)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 78)
                    tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 79)
                    tmpstring4 = game.Data.StringListObj(updateflags).Data(ctr, 80)
                    tmpstring5 = game.Data.StringListObj(updateflags).Data(ctr, 81)
                    tmptext = game.Data.StringListObj(updateflags).Data(ctr, 82)
                    If tmpstring3.Length > 0 Or tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, "", tmpstring2, tmpstring3, tmpstring4, tmpstring5, tmptext,
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "", "", "", "", "", "", "", "",
                            "")
                    End If
                End If

                'add linked texts
                tagstring = "[" + game.Data.StringListObj(updateflags).Data(ctr, 0) + "]"
                ' Tags are bracketed so that "[SPY]" never matches inside "[SPYX]". For "SPY#2",
                ' tagstring is "[SPY#2]", and tagbase cuts at the "#" to give "[SPY]".
                tagbase = tagstring
                If InStr(tagbase, "#") > 0 Then
                    tmpint1 = InStr(tagbase, "#")
                    tagbase = Left(tagbase, tmpint1 - 1) + "]"
                End If
                ' A linked-text row applies when its column 0 contains this event's full tag. A
                ' variant also takes rows that name only its base tag, provided the row has no "#"
                ' anywhere. A row containing "#0" applies to every non-variant event and never to
                ' a variant, whatever else matched. Matching is by containment, so one row can
                ' serve several events by listing several bracketed tags.
                For ctr2 = 0 To game.Data.StringListObj(linktextlistID).Length
                    tmpstring1 = game.Data.StringListObj(linktextlistID).Data(ctr2, 0)
                    doneflag = False
                    ' A plain event "[SPY]" matches a link row whose column 0 reads "[SPY][SPY#2]"
                    ' as well as one reading "[SPY]". The variant "[SPY#2]" matches the first of
                    ' these through its full tag.
                    If InStr(tmpstring1, tagstring) > 0 Then
                        doneflag = True
                    End If
                    ' For the variant SPY#2, a link row "[SPY]" matches through the base tag
                    ' because it contains no "#". A row "[SPY][OTHER#1]" contains a "#", so the
                    ' base tag alone does not make it apply to the variant.
                    If mode_only AndAlso InStr(tmpstring1, "#") < 1 AndAlso InStr(tmpstring1, tagbase) > 0 Then
                        doneflag = True
                    End If
                    If InStr(tmpstring1, "#0") > 0 Then
                        If Not mode_only Then
                            doneflag = True
                        Else
                            doneflag = False
                        End If
                    End If
                    If doneflag Then
                        ' Column 1 lists option numbers as digits: "13" attaches the text to
                        ' options 1 and 3 of this event. Only the digits 1 to 4 are checked.
                        For ctr3 = 1 To 4
                            ' All five cells are read again for each option tested, and the lookup
                            ' below runs for each of the four options whether or not that option's
                            ' digit is present.
                            tmpstring1A = game.Data.StringListObj(linktextlistID).Data(ctr2, 1)
                            tmpstring2 = game.Data.StringListObj(linktextlistID).Data(ctr2, 2)
                            tmpstring3 = game.Data.StringListObj(linktextlistID).Data(ctr2, 3)
                            tmpstring4 = game.Data.StringListObj(linktextlistID).Data(ctr2, 4)
                            ' The lookup key is link-row × 5 + option: link row 2 with option 3
                            ' gives 13.
                            tmpstring4 = Helper_LookupCreation(tmpstring4, linktextlistID, ctr2, ctr2 * 5 + ctr3, 0)
                            tmpint3 = Val(game.Data.StringListObj(linktextlistID).Data(ctr2, 5))
                            orderoffset = Val(game.Data.StringListObj(linktextlistID).Data(ctr2, 6))
                            tmpint1 = ctr3
                            ' tmpint1.ToString is a single digit from "1" to "4", so column 1 "24"
                            ' yields rows for options 2 and 4. A repeated digit, as in "22", still
                            ' gives one row, because each option is tested only once.
                            If InStr(tmpstring1A, tmpint1.ToString) > 0 Then
                                checkid = condids47(tmpint1 - 1)
                                ordernr = 0
                                ' Column 6 sets the order. An offset of 5 gives order 105, while 0
                                ' or a blank gives order 0.
                                If orderoffset > 0 Then ordernr = 100 + orderoffset
                                ' The row keeps the link list's own field order: the condition
                                ' from column 2, the expression from column 3, and the text from
                                ' column 4 after lookup, all under the option's condition id.
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, ordernr.ToString, tmpstring2, tmpstring3, tmpstring4)
                            End If
                        Next
                    End If
                Next
            Next
        End If



        If mode = 2 Then '---------------------------------------------------------------------------------------------------------
            For ctr = 0 To game.Data.StringListObj(updateflags).Length
                eventnr = game.Data.StringListObj(DATListID).GetHighestValue(0, True) + 1
                If eventnr >= 449 And eventnr <= 550 Then eventnr = 551

                tmpint = 0
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 1)
                ' Mode 2 reads its code from column 0 and uses it as flags. Every event gets type
                ' 2 and forced 65, or 10 when column 14 is empty.
                datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 0))
                enablingEventID = 0
                probability = 0
                contextID = 1
                forced = 0
                flags = datID
                actionID = 0
                target2ID = 0
                probability = datID
                forced = 65
                datID = 2
                checkstring = game.Data.StringListObj(updateflags).Data(ctr, 14)
                If checkstring.Length <= 1 Then forced = 10
                ' In this mode the text is in column 2 and the context in column 3, one column
                ' earlier than in modes 3, 5, 6 and 8, since column 0 holds the code and column 1
                ' the name.
                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 2)
                strContext2 = game.Data.StringListObj(updateflags).Data(ctr, 3)
                If strContext2.Length > 0 Then
                    game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, 0.ToString, "", tmpint.ToString, "", strContext2,
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "")
                End If
                CommentID = ""
                witness_target = 0
                targetID = ""
                limit = 501
                hidden = 0
                short_name = game.Data.StringListObj(updateflags).Data(ctr, 13)
                usable = 1
                ' An event without a short name (column 13) is not usable. It then keeps only
                ' columns 21 and 22 as CON expressions and skips all options, new events, advice
                ' and flag rows.
                If short_name.Length < 1 Then usable = 0

                'add event
                game.Data.StringListObj(DATListID).AddRowWithData(eventnr.ToString, tmpint.ToString, tmpstring2, datID.ToString, enablingEventID.ToString, "", tmptext, CommentID, witness_target.ToString, targetID, limit.ToString, contextID.ToString, forced.ToString, hidden.ToString, short_name, usable.ToString, flags.ToString, actionID.ToString, target2ID.ToString,
                    "", "", "", "", "", "", "", "", "", "")

                'add immediate effects
                For ctr2 = 0 To 2
                    ' Immediate effects use columns 4 to 12 and keys 1 to 9, as in mode 1. They
                    ' are written even for an unusable event, because this loop runs before the
                    ' usable test.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 4 + 3 * ctr2)
                    tmpint = 1
                    tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 3 + 1, 0) 'REGKEY.ENABLING#
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 5 + 3 * ctr2)
                    ltmp = 2
                    tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 3 + 2, 0) 'LINK TO TEXT
                    tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 6 + 3 * ctr2)
                    datID = 4
                    tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 3 + 3, 0) 'LINK TO EVENT
                    If tmpstring1.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", tmpint.ToString, tmpstring1)
                    If tmpstring2.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", ltmp.ToString, tmpstring2)
                    If tmpstring3.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", datID.ToString, tmpstring3)
                Next

                'preprocessing
                If usable = 0 Then
                    ' For a usable event these same columns 21 and 22 are option 1's ready-made
                    ' expressions at orders 16 and 17. Only an unusable event turns them into
                    ' event-level CON rows instead.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 21)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 22)
                    If tmpstring1.Length > 0 Then
                        tmpstringreg = tmpstring1
                        ' ctr2 is 3 here, left over from the loop above, so both of these rows get
                        ' order 10 × 4 + 5 = 45.
                        game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (10 * (ctr2 + 1) + 5).ToString, "", 0.ToString, "", tmpstringreg,
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "")
                    End If
                    If tmpstring2.Length > 0 Then
                        tmpstringreg = tmpstring2
                        game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (10 * (ctr2 + 1) + 5).ToString, "", 0.ToString, "", tmpstringreg,
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "")
                    End If
                End If
                'Candidate ID
                If usable = 1 Then
                    ' Three options of 22 columns each from column 14 (14–35, 36–57, 58–79). The
                    ' witness option is in column 87 and the witness target in column 93.
                    condids2 = New Integer(2) {}
                    ' Every option's condition row gets the same target from column 93, and only
                    ' the witness flag differs. With witness "2" and target "5", option 2 gets 1
                    ' and 5, and the other options get 0 and 5.
                    witness2 = Val(game.Data.StringListObj(updateflags).Data(ctr, 87))
                    witnesstarget2 = Val(game.Data.StringListObj(updateflags).Data(ctr, 93))
                    'preprocessing
                    For ctr2 = 0 To 2
                        checkid = game.Data.StringListObj(CDIcomondid).GetHighestValue(0, True) + 1
                        If checkid >= 449 And checkid <= 550 Then checkid = 551
                        If checkid < 1 Then checkid = 1
                        condids2(ctr2) = checkid
                        ' The option conditions are in columns 14, 36 and 58. A condition of one
                        ' character or less skips the whole 22-column block of that option,
                        ' including its text, expressions and advice.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 14 + 22 * ctr2)
                        If tmpstring1.Length > 1 Then
                            If witness2 = (ctr2 + 1) Then
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, "", tmpstring1, 1.ToString, witnesstarget2.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            Else
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, "", tmpstring1, 0.ToString, witnesstarget2.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            End If
                            'STRVECEFFECT
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 15 + 22 * ctr2)
                            ' The vector cells are 15/16, 37/38 and 59/60 for options 1 to 3, and
                            ' the value is stored as text.
                            vecvalue2 = game.Data.StringListObj(updateflags).Data(ctr, 16 + 22 * ctr2)
                            If vecvalue2.Length > 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRveceffect).AddRowWithData(checkid.ToString, "1", tmpstring1, vecvalue2,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            'STRLIGHTEFX
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 25 + 22 * ctr2)
                            ' This layout keeps its STRcoseffect pairs in columns 25 to 28 (47 to
                            ' 50 and 69 to 72 for options 2 and 3). It uses columns 17 to 20 only
                            ' for the clamped expressions further down.
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 26 + 22 * ctr2))
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 27 + 22 * ctr2)
                            ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 28 + 22 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring1, 1.ToString, tmpint.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            If ltmp <> 0 And tmpstring2.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring2, 1.ToString, ltmp.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 29 + 22 * ctr2)
                            ' Advice lookup keys here are (option-index + 10) × 3 + 1..3, giving
                            ' 31–33, 34–36 and 37–39 for options 1 to 3.
                            tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, (ctr2 + 10) * 3 + 1, 0) 'STRLINK TO TEXT 1
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 30 + 22 * ctr2))
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 31 + 22 * ctr2)
                            tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, (ctr2 + 10) * 3 + 2, 0) 'STRLINK TO TEXT 2
                            ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 32 + 22 * ctr2))
                            tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 33 + 22 * ctr2)
                            tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, (ctr2 + 10) * 3 + 3, 0) 'STRLINK TO TEXT 3
                            ' The advice cells are 29 to 34 for option 1, 51 to 56 for option 2
                            ' and 73 to 78 for option 3, read as text and number pairs.
                            datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 34 + 22 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, tmpint, tmpstring1, 1)
                            End If
                            If ltmp <> 0 And tmpstring2.Length > 0 Then
                                CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, ltmp, tmpstring2, 1)
                            End If
                            If datID <> 0 And tmpstring3.Length > 0 Then
                                CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, datID, tmpstring3, 1)
                            End If
                            'COMACT
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 35 + 22 * ctr2)
                            If tmpstring1.Length > 1 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1)).ToString.ToString, "", "", tmpstring1)
                            End If
                            ' With a witness target, the old-style REGKEY expressions are left
                            ' out. The clamped REGREGKEY and REVREGREGKEY expressions below are
                            ' written in either case.
                            If witnesstarget2 < 1 Then
                                'convert modifiers to old style
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 25 + 22 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 26 + 22 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 1).ToString, "", tmpstringreg, "")
                                End If
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 27 + 22 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 28 + 22 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 2).ToString, "", tmpstringreg, "")
                                End If
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 17 + 22 * ctr2)
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 18 + 22 * ctr2))
                            ' The REVREGREGKEY row is added before tmpstringreg is rebuilt for
                            ' REGREGKEY, so each row keeps its own text. With key K and -20, order
                            ' 13 gets "REVREGREGKEY.K = min(100,max(1,(REVREGREGKEY.K - 20)))",
                            ' and order 14 gets the same expression with REGREGKEY.
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                ' Columns 17/18 adjust both REVREGREGKEY and REGREGKEY, kept
                                ' within 1 to 100. Key K with 15 gives "REVREGREGKEY.K =
                                ' min(100,max(1,(REVREGREGKEY.K + 15)))" at order 13, and the same
                                ' for REGREGKEY at order 14 (option 1).
                                If tmpint > 0 Then tmpstringreg = "REVREGREGKEY." + tmpstring1 + " = min(100,max(1,(REVREGREGKEY." + tmpstring1 + " + " + Math.Abs(tmpint).ToString + ")))"
                                If tmpint < 0 Then tmpstringreg = "REVREGREGKEY." + tmpstring1 + " = min(100,max(1,(REVREGREGKEY." + tmpstring1 + " - " + Math.Abs(tmpint).ToString + ")))"
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 3).ToString, "", tmpstringreg, "")
                                If tmpint > 0 Then tmpstringreg = "REGREGKEY." + tmpstring1 + " = min(100,max(1,(REGREGKEY." + tmpstring1 + " + " + Math.Abs(tmpint).ToString + ")))"
                                If tmpint < 0 Then tmpstringreg = "REGREGKEY." + tmpstring1 + " = min(100,max(1,(REGREGKEY." + tmpstring1 + " - " + Math.Abs(tmpint).ToString + ")))"
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 4).ToString, "", tmpstringreg, "")
                            End If
                            ' Columns 19/20 change only REVREGREGKEY, at order 15, 25 or 35 for
                            ' options 1 to 3.
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 22 * ctr2)
                            ' For option 2 this pair is columns 41/42 and writes order 25. For
                            ' option 3 it is columns 63/64 and writes order 35.
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 22 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                If tmpint > 0 Then tmpstringreg = "REVREGREGKEY." + tmpstring1 + " = min(100,max(1,(REVREGREGKEY." + tmpstring1 + " + " + Math.Abs(tmpint).ToString + ")))"
                                If tmpint < 0 Then tmpstringreg = "REVREGREGKEY." + tmpstring1 + " = min(100,max(1,(REVREGREGKEY." + tmpstring1 + " - " + Math.Abs(tmpint).ToString + ")))"
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 5).ToString, "", tmpstringreg, "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 21 + 22 * ctr2)
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 22 + 22 * ctr2)
                            ' Columns 21 and 22 are copied as ready-made expressions to orders 16
                            ' and 17 (option 1), 26 and 27, or 36 and 37.
                            If tmpstring1.Length > 0 Then
                                tmpstringreg = tmpstring1
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 6).ToString, "", tmpstringreg, "")
                            End If
                            If tmpstring2.Length > 0 Then
                                tmpstringreg = tmpstring2
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 7).ToString, "", tmpstringreg, "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 23 + 22 * ctr2)
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 24 + 22 * ctr2)
                            ' Column 24 is used both as a number and as text. A non-zero number
                            ' adds to the source zone key, or subtracts with a floor of 0: "-3"
                            ' gives "SOURCEZONEKEY.K = max(0,(SOURCEZONEKEY.K - 3))". Text that
                            ' Val reads as 0 is appended verbatim, so "X*2" gives "SOURCEZONEKEY.K
                            ' = SOURCEZONEKEY.K + X*2".
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 24 + 22 * ctr2))
                            ' Val reads a leading number, so "5x" takes the numeric branch, writes
                            ' "+ 5" and drops the "x". Only text that Val reads as 0 reaches the
                            ' verbatim branch. The key comes from column 23, or 45 and 67 for
                            ' options 2 and 3.
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                If tmpint > 0 Then tmpstringreg = "SOURCEZONEKEY." + tmpstring1 + " = SOURCEZONEKEY." + tmpstring1 + " + " + Math.Abs(tmpint).ToString
                                If tmpint < 0 Then tmpstringreg = "SOURCEZONEKEY." + tmpstring1 + " = max(0,(SOURCEZONEKEY." + tmpstring1 + " - " + Math.Abs(tmpint).ToString + "))"
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 8).ToString, "", tmpstringreg, "")
                            ElseIf tmpstring2.Length > 0 And tmpstring1.Length > 0 Then
                                tmpstringreg = "SOURCEZONEKEY." + tmpstring1 + " = SOURCEZONEKEY." + tmpstring1 + " + " + tmpstring2
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (10 * (ctr2 + 1) + 8).ToString, "", tmpstringreg, "")
                            End If
                        End If
                    Next

                    'now new events
                    For ctr2 = 0 To 1
                        ' Two new-event pairs sit in columns 93–96. A pair is added when either of
                        ' its cells is filled.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 93 + 2 * ctr2)
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 94 + 2 * ctr2)
                        If tmpstring1.Length > 0 Or tmpstring2.Length > 0 Then
                            game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, tmpstring2)
                        End If
                    Next

                    ' Column 80 picks the option (1 to 3) whose condition id receives the advice
                    ' rows from columns 81–86. These rows go straight to STRKeys with order 100
                    ' and kind 2. A 0 or blank skips them, and a value above 3 indexes past the
                    ' three entries of condids2.
                    tmpint1 = Val(game.Data.StringListObj(updateflags).Data(ctr, 80))
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 81)
                    ' These lookups use the fixed keys 101, 102 and 103. They run even when column
                    ' 80 is 0 and the rows are then skipped.
                    tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, 101, 0) 'STRLINK TO TEXT 1
                    tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 82))
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 83)
                    tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, 102, 0) 'STRLINK TO TEXT 2
                    ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 84))
                    tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 85)
                    tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, 103, 0) 'STRLINK TO TEXT 3
                    datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 86))
                    If tmpint1 > 0 Then
                        tmpint2 = condids2(tmpint1 - 1)
                        If tmpint <> 0 And tmpstring1.Length > 0 Then
                            game.Data.StringListObj(STRKeys).AddRowWithData(tmpint2.ToString, 100.ToString, tmpint.ToString, tmpstring1, 2.ToString)
                        End If
                        If ltmp <> 0 And tmpstring2.Length > 0 Then
                            game.Data.StringListObj(STRKeys).AddRowWithData(tmpint2.ToString, 100.ToString, ltmp.ToString, tmpstring2, 2.ToString)
                        End If
                        If datID <> 0 And tmpstring3.Length > 0 Then
                            game.Data.StringListObj(STRKeys).AddRowWithData(tmpint2.ToString, 100.ToString, datID.ToString, tmpstring3, 2.ToString)
                        End If
                    End If

                    ' A positive number in column 88 adds one FLGListID row for each of columns
                    ' 90, 91 and 92 that is filled, tied to options 1, 2 and 3 respectively.
                    ' Column 89 supplies the third field of each row.
                    tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 88))
                    ' Column 89 is stored through Val, so a blank gives "0" in the third field.
                    ' Column 88 becomes the second field of every flag row added.
                    ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 89))
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 90)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 91)
                    tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 92)
                    If tmpint > 0 Then
                        If tmpstring1.Length > 0 Then
                            tmpint2 = condids2(0)
                            game.Data.StringListObj(FLGListID).AddRowWithData(tmpint2.ToString, tmpint.ToString, ltmp.ToString, tmpstring1,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "")
                        End If
                        If tmpstring2.Length > 0 Then
                            tmpint2 = condids2(1)
                            game.Data.StringListObj(FLGListID).AddRowWithData(tmpint2.ToString, tmpint.ToString, ltmp.ToString, tmpstring2,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "")
                        End If
                        If tmpstring3.Length > 0 Then
                            tmpint2 = condids2(2)
                            game.Data.StringListObj(FLGListID).AddRowWithData(tmpint2.ToString, tmpint.ToString, ltmp.ToString, tmpstring3,
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "", "", "", "", "", "",
                                "", "", "", "", "")
                        End If
                    End If
                End If
            Next
        End If

        'CAMPAIGN--------------------------------------------------------------------------------------------------------------------------------
        If mode = 3 Then
            For ctr = 0 To game.Data.StringListObj(updateflags).Length
                eventnr = game.Data.StringListObj(DATListID).GetHighestValue(0, True) + 1
                If eventnr >= 449 And eventnr <= 550 Then eventnr = 551

                tmpint = 0
                ' Column 1 is the event name. It also decides whether the event row, and
                ' everything in the block that depends on it, is written at all.
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 1)
                datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 2))
                enablingEventID = 0
                probability = 0
                contextID = 1
                forced = 0
                ' Flags come from column 90 and target2ID from column 91; they are stored in event
                ' fields 16 and 18.
                flags = Val(game.Data.StringListObj(updateflags).Data(ctr, 90))
                ' Campaign events take actionID, which is event column 17, from import column 0.
                ' The pass at the end of this method checks that column.
                actionID = Val(game.Data.StringListObj(updateflags).Data(ctr, 0))
                target2ID = Val(game.Data.StringListObj(updateflags).Data(ctr, 91))
                ' Campaign defaults for forced by type: 0 gives 40, 1 gives 50, 2 gives 40, 3
                ' gives 60, 4 gives 40, 5 gives 80, and 7 gives 60.
                If datID = 1 Then
                    probability = 21
                    forced = 50
                End If
                If datID = 0 Then
                    probability = 31
                    forced = 40
                End If
                If datID = 3 Then
                    probability = 11
                    forced = 60
                End If
                If datID = 2 Then
                    probability = datID
                    forced = 40
                End If
                If datID = 4 Then
                    probability = 41
                    forced = 40
                End If
                If datID = 5 Then
                    probability = datID
                    forced = 80
                End If
                If datID = 7 Then
                    ' Type 6, or any type above 7, matches none of these cases and keeps forced 0
                    ' unless column 16 lowers it to 10.
                    probability = 11
                    forced = 60
                End If
                checkstring = game.Data.StringListObj(updateflags).Data(ctr, 16)
                If checkstring.Length <= 1 Then forced = 10
                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 3)
                ' Campaign reads the context from column 4 and its immediate effects from columns
                ' 5 to 13, one column to the right of mode 1.
                strContext3 = game.Data.StringListObj(updateflags).Data(ctr, 4)
                If strContext3.Length > 0 Then
                    game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, 0.ToString, "", tmpint.ToString, "", strContext3,
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "")
                End If
                CommentID = ""
                witness_target = 0
                targetID = ""
                limit = 501
                hidden = 0
                ' The short name is column 14 here; column 13 is the last immediate-effect cell.
                short_name = game.Data.StringListObj(updateflags).Data(ctr, 14)
                usable = 1
                witness3 = Val(game.Data.StringListObj(updateflags).Data(ctr, 86))
                ' The event is marked not usable only when it has neither a witness option (column
                ' 86) nor any option condition in columns 16, 34, 52 or 70.
                force = 0
                ' With only column 34 holding a condition and no witness, force is 1 and the event
                ' stays usable. A condition of a single character does not count.
                For ctr2 = 0 To 3
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 16 + 18 * ctr2)
                    If tmpstring1.Length > 1 Then force = force + 1
                Next
                If witness3 < 1 And force < 1 Then usable = 0
                ' This runs after the usable test, so flags 106 gives usable 15 even for an event
                ' with no witness and no condition.
                If flags = 106 Then usable = 15
                ' extraflag, from column 89, is written to event field 20, right after field 19,
                ' which repeats the name from column 1.
                extraflag = Val(game.Data.StringListObj(updateflags).Data(ctr, 89))

                'add event
                If tmpstring2.Length > 0 Then
                    ' This row is added only when column 1 is non-empty. When it is empty, the new
                    ' events, column 121 and the portraits below still use this eventnr, and
                    ' because no row raised the highest number, the next import row receives the
                    ' same eventnr.
                    game.Data.StringListObj(DATListID).AddRowWithData(eventnr.ToString, tmpint.ToString, tmpstring2, datID.ToString, enablingEventID.ToString, "", tmptext, CommentID, witness_target.ToString, targetID, limit.ToString, contextID.ToString, forced.ToString, hidden.ToString, short_name, usable.ToString, flags.ToString, actionID.ToString, target2ID.ToString, tmpstring2, extraflag.ToString,
                        "", "", "", "", "", "", "", "")
                    ' Column 135 is read only when the list is that wide, and it sets column 23 of
                    ' the event.
                    If game.Data.StringListObj(updateflags).Width >= 135 Then
                        special3 = Val(game.Data.StringListObj(updateflags).Data(ctr, 135))
                        game.Data.StringListObj(DATListID).SetData(0, eventnr, 23, special3, False)
                    End If
                    ' The witness target is read only when the event row exists. It goes into
                    ' every condition row of the event and decides, for each option, between
                    ' writing old-style modifiers and updating that option's condition row further
                    ' down.
                    witnesstarget3 = Val(game.Data.StringListObj(updateflags).Data(ctr, 88))

                    'add immediate effects
                    For ctr2 = 0 To 2
                        ' Immediate effects come from columns 5 to 13 here, with the same lookup
                        ' keys 1 to 9 as in mode 1 and the same kinds 1, 2 and 4.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 5 + 3 * ctr2)
                        tmpint = 1
                        tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 3 + 1, 0)
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 6 + 3 * ctr2)
                        ltmp = 2
                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 3 + 2, 0)
                        tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 7 + 3 * ctr2)
                        datID = 4
                        tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 3 + 3, 0)
                        If tmpstring1.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", tmpint.ToString, tmpstring1)
                        If tmpstring2.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", ltmp.ToString, tmpstring2)
                        If tmpstring3.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, "", datID.ToString, tmpstring3)
                    Next

                    ' Column 92 is stored through Val, so a blank candidate becomes 0 in event
                    ' column 21.
                    candidate3 = Val(game.Data.StringListObj(updateflags).Data(ctr, 92))
                    game.Data.StringListObj(DATListID).SetData(0, eventnr, 21, candidate3, False)

                    'preprocessing
                    For ctr2 = 0 To 3
                        checkid = game.Data.StringListObj(CDIcomondid).GetHighestValue(0, True) + 1
                        If checkid >= 449 And checkid <= 550 Then checkid = 551
                        If checkid < 1 Then checkid = 1
                        ' Four options of 18 columns each from column 15, with the label first and
                        ' the condition second (option 2: 33/34, option 3: 51/52, option 4:
                        ' 69/70). The label becomes the third field of the condition row.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 16 + 18 * ctr2)
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 15 + 18 * ctr2)
                        If tmpstring1.Length > 1 Then
                            If witness3 = (ctr2 + 1) Then
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, tmpstring2, tmpstring1, 1.ToString, witnesstarget3.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            Else
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, tmpstring2, tmpstring1, 0.ToString, witnesstarget3.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            End If

                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 17 + 18 * ctr2)
                            ' The vector cells are 17/18, 35/36, 53/54 and 71/72 for options 1 to
                            ' 4.
                            vecvalue3 = game.Data.StringListObj(updateflags).Data(ctr, 18 + 18 * ctr2)
                            If vecvalue3.Length > 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRveceffect).AddRowWithData(checkid.ToString, "1", tmpstring1, vecvalue3,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 18 * ctr2)
                            ' The key pairs are columns 19 to 22 for option 1 (37–40, 55–58 and
                            ' 73–76 for options 2 to 4). The same cells feed the old-style
                            ' modifiers further down.
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 18 * ctr2))
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 21 + 18 * ctr2)
                            ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 22 + 18 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring1, 1.ToString, tmpint.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            If ltmp <> 0 And tmpstring2.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring2, 1.ToString, ltmp.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 23 + 18 * ctr2)
                            ' The advice cells are 23 to 28 for option 1 and move by 18 for each
                            ' later option. Lookup keys are option-index × 10 + 1 to 3, as in mode
                            ' 1.
                            tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 10 + 1, 0) 'STRLINK TO TEXT 1
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 24 + 18 * ctr2))
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 25 + 18 * ctr2)
                            tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 2, 0) 'STRLINK TO TEXT 2
                            ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 26 + 18 * ctr2))
                            tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 27 + 18 * ctr2)
                            tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 10 + 3, 0) 'STRLINK TO TEXT 3
                            datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 28 + 18 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, tmpint, tmpstring1, 1)
                            If ltmp <> 0 And tmpstring2.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, ltmp, tmpstring2, 1)
                            If datID <> 0 And tmpstring3.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, datID, tmpstring3, 1)

                            ' Campaign orders run per hundred. Option 1 uses 100 for text, 101 for
                            ' the expression, 102 for the conditional expression, 103/104 for
                            ' old-style modifiers and 105–110 for shared rows; option 2 starts at
                            ' 200.
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 29 + 18 * ctr2)
                            If tmpstring1.Length > 1 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1)).ToString.ToString, "", "", tmpstring1)
                            End If

                            ' Column 30 (48, 66 or 84 for later options) is a ready-made
                            ' expression. It is stored at order 101, 201, 301 or 401 with no
                            ' condition and no text.
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 30 + 18 * ctr2)
                            If tmpstring1.Length > 1 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 1).ToString.ToString, "", tmpstring1, "")
                            End If

                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 31 + 18 * ctr2)
                            ' Columns 31 and 32, shifted by 18 for each later option, hold the
                            ' condition and the expression stored at order 102, 202, 302 or 402.
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 32 + 18 * ctr2)
                            ' A condition without an expression is dropped, and an expression
                            ' without a condition is stored as unconditional.
                            If tmpstring1.Length >= 1 And tmpstring2.Length >= 1 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 2).ToString.ToString, tmpstring1, tmpstring2, "")
                            ElseIf tmpstring1.Length < 1 And tmpstring2.Length > 0 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 2).ToString.ToString, "", tmpstring2, "")
                            End If

                            'convert modifiers to old style
                            If witnesstarget3 < 1 Then
                                ' Old-style modifiers reuse the key pairs from columns 19 to 22 at
                                ' orders 103 and 104 (203/204 and so on). They are written only
                                ' for events without a witness target.
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 18 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 18 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 3).ToString, "", tmpstringreg, "")
                                End If
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 21 + 18 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 22 + 18 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 4).ToString, "", tmpstringreg, "")
                                End If
                            Else
                                ' With a witness target, column 5 of this option's condition row
                                ' is set to 1, replacing the target value stored there above, and
                                ' no old-style modifiers are added.
                                game.Data.StringListObj(CDIcomondid).SetData(0, checkid, 5, 1, False)
                            End If

                            ' Columns 93–110 hold six (condition, expression, text) triples. Each
                            ' is copied to every option that has a condition, at orders 105 to 110
                            ' of that option.
                            For ctr6 = 0 To 5
                                ' Option 2 with triple 3 (columns 99 to 101) gives order 207. A
                                ' triple with any one cell filled is copied, so the same triple
                                ' appears once under each option that has a condition.
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 93 + 3 * ctr6)
                                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 94 + 3 * ctr6)
                                tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 95 + 3 * ctr6)
                                If tmpstring1.Length > 0 Or tmpstring2.Length > 0 Or tmpstring3.Length > 0 Then
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + (5 + ctr6)).ToString.ToString, tmpstring1, tmpstring2, tmpstring3)
                                End If
                            Next
                        End If
                    Next
                End If

                'now new events
                For ctr2 = 0 To 4
                    ' Up to five new-event pairs sit in columns 111–120. They are added even when
                    ' the event row itself was skipped.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 111 + 2 * ctr2)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 112 + 2 * ctr2)
                    If tmpstring1.Length > 0 Or tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, tmpstring2)
                    End If
                Next
                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 121)
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 122)
                ' Column 121 fills column 5 of the event row.
                If tmpstring1.Length > 0 Then
                    game.Data.StringListObj(DATListID).SetData(0, eventnr.ToString, 5, tmpstring1, False)
                End If

                'add leader portraits
                For ctr2 = 0 To 1
                    ' Portraits come in two six-column blocks, 123–128 and 129–134. The first cell
                    ' goes to field 1, field 2 stays empty, the next four go to fields 3 to 6 and
                    ' the last goes to field 7.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 123 + 6 * ctr2)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 124 + 6 * ctr2)
                    tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 125 + 6 * ctr2)
                    tmpstring4 = game.Data.StringListObj(updateflags).Data(ctr, 126 + 6 * ctr2)
                    tmpstring5 = game.Data.StringListObj(updateflags).Data(ctr, 127 + 6 * ctr2)
                    tmptext = game.Data.StringListObj(updateflags).Data(ctr, 128 + 6 * ctr2)
                    If tmpstring3.Length > 0 Or tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, "", tmpstring2, tmpstring3, tmpstring4, tmpstring5, tmptext,
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "", "", "", "", "", "", "", "",
                            "")
                    End If
                Next
            Next
        End If

        'MOBILE-------------------------------------------------------------------------------------------------------------------------------------
        If mode = 5 Then
            For ctr = 0 To game.Data.StringListObj(updateflags).Length
                eventnr = game.Data.StringListObj(DATListID).GetHighestValue(0, True) + 1
                If eventnr >= 449 And eventnr <= 550 Then eventnr = 551

                tmpint = 0
                ' Column 1 is the event name. As in campaign mode, an empty name skips the event
                ' row but not the new events, portraits and advice at the end, which then use the
                ' eventnr that the next row will also get.
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 1)
                datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 2))
                enablingEventID = 0
                probability = 0
                contextID = 1
                forced = 0
                ' Mobile events take flags from column 106, actionID from column 0 and target2ID
                ' from column 107. Only type 2 gets forced 65; every other type starts at 0.
                flags = Val(game.Data.StringListObj(updateflags).Data(ctr, 106))
                actionID = Val(game.Data.StringListObj(updateflags).Data(ctr, 0))
                target2ID = Val(game.Data.StringListObj(updateflags).Data(ctr, 107))
                ' Type 2 with a condition in column 16 gets forced 65, while type 1 or 3 stays at
                ' 0. Any type gets 10 when column 16 holds one character or less.
                If datID = 2 Then
                    probability = datID
                    forced = 65
                End If
                checkstring = game.Data.StringListObj(updateflags).Data(ctr, 16)
                If checkstring.Length <= 1 Then forced = 10
                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 3)
                ' As in campaign mode, column 4 holds the context expression.
                strContext5 = game.Data.StringListObj(updateflags).Data(ctr, 4)
                If strContext5.Length > 0 Then
                    game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, 0.ToString, "", tmpint.ToString, "", strContext5,
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "")
                End If
                CommentID = ""
                witness_target = 0
                targetID = ""
                limit = 501
                hidden = 0
                ' The short name is column 14, just before option 1's label in column 15.
                short_name = game.Data.StringListObj(updateflags).Data(ctr, 14)
                usable = 1
                ' The witness option is column 103, right after the last option block, which ends
                ' at column 102.
                witness5 = Val(game.Data.StringListObj(updateflags).Data(ctr, 103))

                ' Usable is decided as in campaign mode, with conditions in columns 16, 38, 60 and
                ' 82 and the witness option in column 103.
                force = 0
                For ctr2 = 0 To 3
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 16 + 22 * ctr2)
                    If tmpstring1.Length > 1 Then force = force + 1
                Next
                If witness5 < 1 And force < 1 Then usable = 0
                ' extraflag, from column 105, goes to event field 20, after the repeated name in
                ' field 19.
                extraflag = Val(game.Data.StringListObj(updateflags).Data(ctr, 105))
                ' condids5 has ten slots, all 0 at the start of each row. The option loop fills
                ' slots 0 to 3, and the shared triples and the column-picked advice read them.
                condids5 = New Integer(9) {}

                'add event
                If tmpstring2.Length > 0 Then
                    game.Data.StringListObj(DATListID).AddRowWithData(eventnr.ToString, tmpint.ToString, tmpstring2, datID.ToString, enablingEventID.ToString, "", tmptext, CommentID, witness_target.ToString, targetID, limit.ToString, contextID.ToString, forced.ToString, hidden.ToString, short_name, usable.ToString, flags.ToString, actionID.ToString, target2ID.ToString, tmpstring2, extraflag.ToString,
                        "", "", "", "", "", "", "", "")
                    ' Column 158 is read only from a list at least that wide, and it goes to event
                    ' column 23. Otherwise that column keeps the empty value the row was added
                    ' with.
                    If game.Data.StringListObj(updateflags).Width >= 158 Then
                        special5 = Val(game.Data.StringListObj(updateflags).Data(ctr, 158))
                        game.Data.StringListObj(DATListID).SetData(0, eventnr, 23, special5, False)
                    End If
                    ' The witness target is column 104. It goes into each condition row and
                    ' chooses between old-style modifiers and the condition-row update.
                    witnesstarget5 = Val(game.Data.StringListObj(updateflags).Data(ctr, 104))

                    'preprocessing
                    For ctr2 = 0 To 8
                        ' Columns 5–13 hold nine enabling texts, all attached to option 1. The
                        ' slot decides which TARGETREGIMEAIID condition guards each one, and slots
                        ' 7 to 9 add a second row with another id.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 5 + ctr2)
                        ' Slot n (0-based) reads column 5 + n and uses lookup key n + 1, so column
                        ' 9 is looked up as key 5. Every row is attached to option 1 with kind 1,
                        ' with its guard in the third field.
                        tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 + 1, 0)
                        tmpstring2 = ""
                        tmpstring3 = ""
                        If ctr2 = 0 Then tmpstring2 = "TARGETREGIMEAIID==21"
                        If ctr2 = 1 Then tmpstring2 = "TARGETREGIMEAIID==22"
                        If ctr2 = 2 Then tmpstring2 = "TARGETREGIMEAIID==23"
                        If ctr2 = 3 Then tmpstring2 = "TARGETREGIMEAIID==31"
                        If ctr2 = 4 Then tmpstring2 = "TARGETREGIMEAIID==32"
                        If ctr2 = 5 Then tmpstring2 = "TARGETREGIMEAIID==33"
                        If ctr2 = 6 Then
                            tmpstring2 = "TARGETREGIMEAIID==41"
                            tmpstring3 = "TARGETREGIMEAIID==51"
                        End If
                        If ctr2 = 7 Then
                            tmpstring2 = "TARGETREGIMEAIID==42"
                            tmpstring3 = "TARGETREGIMEAIID==52"
                        End If
                        If ctr2 = 8 Then
                            tmpstring2 = "TARGETREGIMEAIID==43"
                            tmpstring3 = "TARGETREGIMEAIID==53"
                        End If

                        If tmpstring1.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, 1.ToString, tmpstring2, 1.ToString, tmpstring1)
                        If tmpstring3.Length > 1 And tmpstring1.Length > 1 Then game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, 1.ToString, tmpstring3, 1.ToString, tmpstring1)
                    Next

                    'more preprocessing
                    candidate5 = Val(game.Data.StringListObj(updateflags).Data(ctr, 108))
                    game.Data.StringListObj(DATListID).SetData(0, eventnr, 21, candidate5, False)
                    For ctr2 = 0 To 3
                        checkid = game.Data.StringListObj(CDIcomondid).GetHighestValue(0, True) + 1
                        If checkid >= 449 And checkid <= 550 Then checkid = 551
                        If checkid < 1 Then checkid = 1
                        condids5(ctr2) = checkid
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 16 + 22 * ctr2)
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 15 + 22 * ctr2)

                        ' Four options of 22 columns each from column 15 (15–36, 37–58, 59–80,
                        ' 81–102), with the label first and the condition second.
                        If tmpstring1.Length > 1 Then
                            If witness5 = (ctr2 + 1) Then
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, tmpstring2, tmpstring1, 1.ToString, witnesstarget5.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            Else
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, tmpstring2, tmpstring1, 0.ToString, witnesstarget5.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            End If

                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 17 + 22 * ctr2)
                            ' The vector cells are 17/18, 39/40, 61/62 and 83/84 for options 1 to
                            ' 4.
                            vecvalue5 = game.Data.StringListObj(updateflags).Data(ctr, 18 + 22 * ctr2)
                            If vecvalue5.Length > 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRveceffect).AddRowWithData(checkid.ToString, "1", tmpstring1, vecvalue5,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If

                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 22 * ctr2)
                            ' The key pairs are 19–22, 41–44, 63–66 and 85–88 for options 1 to 4.
                            ' The same cells feed the old-style modifiers at orders 103 and 104.
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 22 * ctr2))
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 21 + 22 * ctr2)
                            ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 22 + 22 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring1, 1.ToString, tmpint.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            If ltmp <> 0 And tmpstring2.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring2, 1.ToString, ltmp.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If

                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 23 + 22 * ctr2)
                            ' The advice cells are 23 to 28 for option 1, moving by 22 for each
                            ' later option, with lookup keys option-index × 10 + 1 to 3.
                            tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 10 + 1, 0) 'STRLINK TO TEXT 1
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 24 + 22 * ctr2))
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 25 + 22 * ctr2)
                            tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 2, 0) 'STRLINK TO TEXT 2
                            ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 26 + 22 * ctr2))
                            tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 27 + 22 * ctr2)
                            tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, ctr2 * 10 + 3, 0) 'STRLINK TO TEXT 3
                            datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 28 + 22 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, tmpint, tmpstring1, 1)
                            If ltmp <> 0 And tmpstring2.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, ltmp, tmpstring2, 1)
                            If datID <> 0 And tmpstring3.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, datID, tmpstring3, 1)

                            diffstring = game.Data.StringListObj(updateflags).Data(ctr, 29 + 22 * ctr2)
                            rollstring = game.Data.StringListObj(updateflags).Data(ctr, 30 + 22 * ctr2)
                            successtext = game.Data.StringListObj(updateflags).Data(ctr, 32 + 22 * ctr2)
                            ' In this layout the failure cells come before the success cells: 31
                            ' is the fail text, 32 the success text, 33 the fail expression and 34
                            ' the success expression.
                            failtext = game.Data.StringListObj(updateflags).Data(ctr, 31 + 22 * ctr2)
                            successexpr = game.Data.StringListObj(updateflags).Data(ctr, 34 + 22 * ctr2)
                            failexpr = game.Data.StringListObj(updateflags).Data(ctr, 33 + 22 * ctr2)
                            ' A roll check needs a difficulty (column 29), a roll (30) and a fail
                            ' text longer than one character. It writes order 100 "DIFF=d" and 101
                            ' "ROLL=r", each with display text, then 102 for the success guarded
                            ' by ROLL>=DIFF and 103 for the failure guarded by ROLL<DIFF. Without
                            ' a roll check, 100 carries the success text and 101 the success
                            ' expression.
                            If diffstring.Length > 0 And rollstring.Length > 0 And failtext.Length > 1 Then
                                rollcond = ""
                                rollexpr = "DIFF=" + diffstring
                                rolltext = "Difficulty is <DIFF>"
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1)).ToString.ToString, rollcond, rollexpr, rolltext)
                                rollcond = ""
                                rollexpr = "ROLL=" + rollstring
                                rolltext = "Roll is <ROLL>"
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 1).ToString.ToString, rollcond, rollexpr, rolltext)
                                rollcond = "ROLL>=DIFF"
                                rollexpr = successexpr
                                rolltext = successtext
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 2).ToString.ToString, rollcond, rollexpr, rolltext)
                                rollcond = "ROLL<DIFF"
                                rollexpr = failexpr
                                rolltext = failtext
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 3).ToString.ToString, rollcond, rollexpr, rolltext)
                            Else
                                ' Without a roll check these two rows are added whether or not the
                                ' success cells hold anything, so every option with a condition
                                ' gets orders 100 and 101.
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1)).ToString.ToString, "", "", successtext)
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 1).ToString.ToString, "", successexpr, "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 35 + 22 * ctr2)
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 36 + 22 * ctr2)
                            ' A filled condition/expression pair in columns 35/36 is also stored
                            ' at order 102 of the option.
                            If tmpstring1.Length >= 1 And tmpstring2.Length >= 1 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 2).ToString.ToString, tmpstring1, tmpstring2, "")
                            End If
                            If witnesstarget5 < 1 Then
                                'convert modifiers to old style
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 19 + 22 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 20 + 22 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    ' The old-style modifiers use orders 103 and 104 (203/204 and
                                    ' so on) and are written only when the event has no witness
                                    ' target.
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 3).ToString, "", tmpstringreg, "")
                                End If
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 21 + 22 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 22 + 22 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 4).ToString, "", tmpstringreg, "")
                                End If
                            Else
                                game.Data.StringListObj(CDIcomondid).SetData(0, checkid, 5, 1, False)
                            End If
                        Else
                            ' An option without a condition gets id 0, so the shared rows below
                            ' are attached only to options that exist.
                            condids5(ctr2) = 0
                        End If
                    Next

                    'more preprocessing
                    For ctr2 = 0 To 5
                        ' Columns 109–126 hold six shared triples, stored at orders 105–110,
                        ' 205–210 and so on for each option that has a condition.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 109 + 3 * ctr2)
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 110 + 3 * ctr2)
                        tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 111 + 3 * ctr2)
                        If tmpstring1.Length > 0 Or tmpstring2.Length > 0 Or tmpstring3.Length > 0 Then
                            If condids5(0) > 0 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(condids5(0).ToString, (100 + (5 + ctr2)).ToString.ToString, tmpstring1, tmpstring2, tmpstring3)
                            End If
                            If condids5(1) > 0 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(condids5(1).ToString, (200 + (5 + ctr2)).ToString.ToString, tmpstring1, tmpstring2, tmpstring3)
                            End If
                            If condids5(2) > 0 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(condids5(2).ToString, (300 + (5 + ctr2)).ToString.ToString, tmpstring1, tmpstring2, tmpstring3)
                            End If
                            If condids5(3) > 0 Then
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(condids5(3).ToString, (400 + (5 + ctr2)).ToString.ToString, tmpstring1, tmpstring2, tmpstring3)
                            End If
                        End If
                    Next
                End If

                'now new events
                For ctr2 = 0 To 5
                    ' Six new-event pairs sit in columns 127–138.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 127 + 2 * ctr2)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 128 + 2 * ctr2)
                    If tmpstring1.Length > 0 Or tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, tmpstring2)
                    End If
                Next

                'add leader portraits
                For ctr2 = 0 To 1
                    ' Two six-column blocks, 139–144 and 145–150, are added when their second or
                    ' third cell is filled.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 139 + 6 * ctr2)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 140 + 6 * ctr2)
                    tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 141 + 6 * ctr2)
                    tmpstring4 = game.Data.StringListObj(updateflags).Data(ctr, 142 + 6 * ctr2)
                    tmpstring5 = game.Data.StringListObj(updateflags).Data(ctr, 143 + 6 * ctr2)
                    tmptext = game.Data.StringListObj(updateflags).Data(ctr, 144 + 6 * ctr2)
                    If tmpstring3.Length > 0 Or tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, "", tmpstring2, tmpstring3, tmpstring4, tmpstring5, tmptext,
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "", "", "", "", "", "", "", "",
                            "")
                    End If
                Next

                ' Column 151 picks option 1 to 4 for the advice rows in columns 152–157, written
                ' with order 100 and kind 2. A 0 or blank skips them.
                tmpint1 = Val(game.Data.StringListObj(updateflags).Data(ctr, 151))
                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 152)
                ' These lookups use the fixed keys 101 to 103, as in mode 2, and run even when
                ' column 151 is 0.
                tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, 101, 0) 'STRLINK TO TEXT 1
                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 153))
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 154)
                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, 102, 0) 'STRLINK TO TEXT 2
                ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 155))
                tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 156)
                tmpstring3 = Helper_LookupCreation(tmpstring3, strlID, ctr, 103, 0) 'STRLINK TO TEXT 3
                datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 157))
                If tmpint1 > 0 Then
                    tmpint2 = condids5(tmpint1 - 1)
                    If tmpint <> 0 And tmpstring1.Length > 0 Then
                        game.Data.StringListObj(STRKeys).AddRowWithData(tmpint2.ToString, 100.ToString, tmpint.ToString, tmpstring1, 2.ToString)
                    End If
                    If ltmp <> 0 And tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRKeys).AddRowWithData(tmpint2.ToString, 100.ToString, ltmp.ToString, tmpstring2, 2.ToString)
                    End If
                    If datID <> 0 And tmpstring3.Length > 0 Then
                        game.Data.StringListObj(STRKeys).AddRowWithData(tmpint2.ToString, 100.ToString, datID.ToString, tmpstring3, 2.ToString)
                    End If
                End If
            Next
        End If

        'SECRET OPERATION-----------------------------------------------------------------------------------------------------------------------
        If mode = 6 Then
            For ctr = 0 To game.Data.StringListObj(updateflags).Length
                eventnr = game.Data.StringListObj(DATListID).GetHighestValue(0, True) + 1
                If eventnr >= 449 And eventnr <= 550 Then eventnr = 551

                tmpint = 0
                ' Column 1 is the event name. When it is empty, the event row, its CON pairs and
                ' its options are skipped, but the new events and the STRNOY row still use this
                ' eventnr.
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 1)
                datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 2))
                enablingEventID = 0
                probability = 0
                contextID = 1
                forced = 0
                ' Secret operations take flags from column 0. Forced by type: 0 gives 40, 1 gives
                ' 50, 2 gives 65, 3 gives 60, 4 gives 40 and 5 gives 80. Column 30, the first
                ' option's condition, decides the override to 10.
                flags = Val(game.Data.StringListObj(updateflags).Data(ctr, 0))
                actionID = 0
                target2ID = 0
                ' Type 2 with a condition in column 30 gets forced 65 here, while campaign mode
                ' gives type 2 forced 40.
                If datID = 2 Then
                    forced = 65
                End If
                If datID = 1 Then
                    forced = 50
                End If
                If datID = 0 Then
                    forced = 40
                End If
                If datID = 3 Then
                    forced = 60
                End If
                If datID = 4 Then
                    forced = 40
                End If
                If datID = 5 Then
                    forced = 80
                End If
                checkstring = game.Data.StringListObj(updateflags).Data(ctr, 30)
                If checkstring.Length <= 1 Then forced = 10

                ' The text is column 3 and the context column 4, as in campaign and mobile modes.
                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 3)
                strContext6 = game.Data.StringListObj(updateflags).Data(ctr, 4)
                If strContext6.Length > 0 Then
                    game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, 0.ToString, "", tmpint.ToString, "", strContext6,
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "")
                End If
                CommentID = ""
                witness_target = 0
                targetID = ""
                limit = 501
                hidden = 0
                ' The short name is column 28, just before option 1's label in column 29.
                short_name = game.Data.StringListObj(updateflags).Data(ctr, 28)
                usable = 1
                ' The witness option is column 209, just after the last option block, which ends
                ' at column 208.
                witness6 = Val(game.Data.StringListObj(updateflags).Data(ctr, 209))
                force = 0
                ' Only the first four of the six option conditions (columns 30, 60, 90 and 120)
                ' are counted when deciding whether the event is usable.
                For ctr2 = 0 To 3
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 30 + 30 * ctr2)
                    If tmpstring1.Length > 1 Then force = force + 1
                Next
                If witness6 < 1 And force < 1 Then usable = 0
                ' extraflag, from column 211, goes to event field 20. Column 238 is the name
                ' stored later in event column 26.
                extraflag = Val(game.Data.StringListObj(updateflags).Data(ctr, 211))
                noyname6 = game.Data.StringListObj(updateflags).Data(ctr, 238)
                ' condids6 has ten slots, all 0 at the start of each row, and the option loop
                ' fills slots 0 to 5.
                condids6 = New Integer(9) {}

                'add event
                If tmpstring2.Length > 0 Then
                    game.Data.StringListObj(DATListID).AddRowWithData(eventnr.ToString, tmpint.ToString, tmpstring2, datID.ToString, enablingEventID.ToString, "", tmptext, CommentID, witness_target.ToString, targetID, limit.ToString, contextID.ToString, forced.ToString, hidden.ToString, short_name, usable.ToString, flags.ToString, actionID.ToString, target2ID.ToString, tmpstring2, extraflag.ToString,
                        "", "", "", "", "", "", "", "")
                    ' Length now points at the row just added, so column 26 of the new event takes
                    ' the name from column 238.
                    game.Data.StringListObj(DATListID).Data(game.Data.StringListObj(DATListID).Length, 26) = noyname6
                    ' The witness target is column 210. It goes into each condition row and
                    ' chooses between old-style modifiers and the condition-row update.
                    witnesstarget6 = Val(game.Data.StringListObj(updateflags).Data(ctr, 210))

                    'preprocessing
                    For ctr2 = 0 To 8
                        ' Nine (condition, text) pairs in columns 10–27 become CON rows numbered 1
                        ' to 9. The last lookup argument follows the event type: type 3 uses 12,
                        ' type 4 uses 13, type 1 uses 14, and all others use 11.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 10 + ctr2 * 2)
                        ' Pair 5 reads columns 18 and 19 and becomes CON option 5. Every pair is
                        ' stored with kind 1 and its condition in the third field.
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 11 + ctr2 * 2)
                        ' Only the text decides: a pair whose text has one character or less is
                        ' dropped even when its condition is filled, and the lookup runs only for
                        ' texts that pass.
                        If tmpstring2.Length > 1 Then
                            If datID = 3 Then
                                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 + 1, 12)
                            ElseIf datID = 4 Then
                                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 + 1, 13)
                            ElseIf datID = 1 Then
                                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 + 1, 14)
                            Else
                                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 + 1, 11)
                            End If
                            game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, tmpstring1, 1.ToString, tmpstring2)
                        End If
                    Next

                    ' Six options of 30 columns each from column 29: label 29, condition 30,
                    ' vector 31/32, key pairs 33–36, advice 37/38, roll and difficulty 39/40, and
                    ' six outcome triples 41–58. Option 6 ends at column 208, just before the
                    ' witness option (209), witness target (210) and extra flag (211).
                    For ctr2 = 0 To 5
                        checkid = game.Data.StringListObj(CDIcomondid).GetHighestValue(0, True) + 1
                        If checkid >= 449 And checkid <= 550 Then checkid = 551
                        If checkid < 1 Then checkid = 1
                        condids6(ctr2) = checkid
                        ' Option 3's label and condition are columns 89 and 90, and option 6's are
                        ' 179 and 180.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 30 + 30 * ctr2)
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 29 + 30 * ctr2)
                        If tmpstring1.Length > 1 Then
                            If witness6 = (ctr2 + 1) Then
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, tmpstring2, tmpstring1, 1.ToString, witnesstarget6.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            Else
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, tmpstring2, tmpstring1, 0.ToString, witnesstarget6.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 31 + 30 * ctr2)
                            ' The vector cells are 31/32 for option 1 and move by 30 for each
                            ' later option, up to 181/182 for option 6.
                            vecvalue6 = game.Data.StringListObj(updateflags).Data(ctr, 32 + 30 * ctr2)
                            If vecvalue6.Length > 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRveceffect).AddRowWithData(checkid.ToString, "1", tmpstring1, vecvalue6,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If

                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 33 + 30 * ctr2)
                            ' The key pairs are 33 to 36 for option 1, moving by 30. The same
                            ' cells feed the old-style modifiers at orders 110 and 111.
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 34 + 30 * ctr2))
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 35 + 30 * ctr2)
                            ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 36 + 30 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring1, 1.ToString, tmpint.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            If ltmp <> 0 And tmpstring2.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring2, 1.ToString, ltmp.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 37 + 30 * ctr2)
                            ' Each option has one advice text, from column 37 with lookup key
                            ' option-index × 10 + 1, and its number in column 38.
                            tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 10 + 1, 0) 'STRLINK TO TEXT 1
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 38 + 30 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, tmpint, tmpstring1, 1)
                            ' This layout reads the roll from column 39 and the difficulty from
                            ' column 40. Both are stored without display text at orders 100 and
                            ' 101 of the option.
                            diff6 = game.Data.StringListObj(updateflags).Data(ctr, 40 + 30 * ctr2)
                            roll6 = game.Data.StringListObj(updateflags).Data(ctr, 39 + 30 * ctr2)
                            If diff6.Length > 0 And roll6.Length > 0 Then
                                rollcond6 = ""
                                rollexpr6 = "DIFF=" + diff6
                                rolltext6 = ""
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1)).ToString.ToString, rollcond6, rollexpr6, rolltext6)
                                rollcond6 = ""
                                rollexpr6 = "ROLL=" + roll6
                                rolltext6 = ""
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 1).ToString.ToString, rollcond6, rollexpr6, rolltext6)
                            End If
                            ' Each outcome triple is read as (condition, text, expression) and
                            ' stored as (condition, expression, text) to fit the CDIcomactid field
                            ' order, at orders 102 to 107. Lookup keys run option-index × 10 + 10
                            ' + outcome-index, so option 2 with outcome 3 gives 22.
                            For ctr4 = 0 To 5
                                ' Option 1 outcome 2 reads columns 44 to 46 and goes to order 103.
                                ' Option 2 outcome 1 reads columns 71 to 73 and goes to order 202.
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 41 + 30 * ctr2 + ctr4 * 3)
                                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 42 + 30 * ctr2 + ctr4 * 3)
                                tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 43 + 30 * ctr2 + ctr4 * 3)
                                If tmpstring2.Length > 1 Then
                                    If datID = 3 Then
                                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 10 + ctr4, 12)
                                    ElseIf datID = 4 Then
                                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 10 + ctr4, 13)
                                    ElseIf datID = 1 Then
                                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 10 + ctr4, 14)
                                    Else
                                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 10 + ctr4, 11)
                                    End If
                                End If
                                ' A triple with only its condition filled writes nothing. The text
                                ' is measured after lookup, so a text that the lookup returns
                                ' empty counts as missing.
                                If tmpstring2.Length >= 1 Or tmpstring3.Length >= 1 Then
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 2 + ctr4).ToString, tmpstring1, tmpstring3, tmpstring2)
                                End If
                            Next
                            ' Old-style modifiers go to orders 110 and 111 here, after the six
                            ' outcome rows.
                            If witnesstarget6 < 1 Then
                                'convert modifiers to old style
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 33 + 30 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 34 + 30 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 10).ToString, "", tmpstringreg, "")
                                End If
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 35 + 30 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 36 + 30 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 11).ToString, "", tmpstringreg, "")
                                End If
                            Else
                                game.Data.StringListObj(CDIcomondid).SetData(0, checkid, 5, 1, False)
                            End If
                        End If
                    Next
                End If

                'now new events
                For ctr2 = 0 To 12
                    ' Thirteen new-event pairs sit in columns 212–237.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 212 + 2 * ctr2)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 213 + 2 * ctr2)
                    If tmpstring1.Length > 0 Or tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, tmpstring2)
                    End If
                Next

                ' The STRNOY fields run: number from column 239, then columns 240, 241 and 242,
                ' Val of column 243, then columns 244 and 245, and finally the event number.
                tmpint1 = Val(game.Data.StringListObj(updateflags).Data(ctr, 239))
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 240)
                tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 241)
                tmpstring4 = game.Data.StringListObj(updateflags).Data(ctr, 242)
                tmpint3 = Val(game.Data.StringListObj(updateflags).Data(ctr, 243))
                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 244)
                ' CommentID and tmptext are reassigned only now, after the event row was written
                ' with an empty comment and the column 3 text, so these values reach only the
                ' STRNOY row.
                CommentID = game.Data.StringListObj(updateflags).Data(ctr, 245)
                ' A STRNOY row needs a positive number in column 239 and more than one character
                ' in column 241. The event number is its last field.
                If tmpint1 > 0 And tmpstring3.Length > 1 Then
                    game.Data.StringListObj(STRNOY).AddRowWithData(tmpint1.ToString, tmpstring2, tmpstring3, tmpstring4, tmpint3.ToString, tmptext, CommentID, eventnr.ToString,
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "", "", "", "", "", "", "", "",
                        "")
                End If
            Next
        End If

        'SPECIAL-----------------------------------------------------------------------------------------------------------------------
        If mode = 8 Then
            ' Special events use the secret operation layout unchanged and add one six-column
            ' block in columns 246–251.
            For ctr = 0 To game.Data.StringListObj(updateflags).Length
                eventnr = game.Data.StringListObj(DATListID).GetHighestValue(0, True) + 1
                If eventnr >= 449 And eventnr <= 550 Then eventnr = 551

                tmpint = 0
                ' As in mode 6, an empty column 1 skips the event row and its options, while the
                ' new events, the STRNOY row and the portrait still use this eventnr.
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 1)
                datID = Val(game.Data.StringListObj(updateflags).Data(ctr, 2))
                enablingEventID = 0
                probability = 0
                contextID = 1
                forced = 0
                flags = Val(game.Data.StringListObj(updateflags).Data(ctr, 0))
                actionID = 0
                target2ID = 0
                If datID = 2 Then
                    forced = 65
                End If
                If datID = 1 Then
                    forced = 50
                End If
                If datID = 0 Then
                    forced = 40
                End If
                If datID = 3 Then
                    forced = 60
                End If
                If datID = 4 Then
                    forced = 40
                End If
                If datID = 5 Then
                    forced = 80
                End If
                checkstring = game.Data.StringListObj(updateflags).Data(ctr, 30)
                If checkstring.Length <= 1 Then forced = 10

                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 3)
                strContext8 = game.Data.StringListObj(updateflags).Data(ctr, 4)
                If strContext8.Length > 0 Then
                    game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, 0.ToString, "", tmpint.ToString, "", strContext8,
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "")
                End If
                CommentID = ""
                witness_target = 0
                targetID = ""
                limit = 501
                hidden = 0
                short_name = game.Data.StringListObj(updateflags).Data(ctr, 28)
                usable = 1
                witness8 = Val(game.Data.StringListObj(updateflags).Data(ctr, 209))
                force = 0
                For ctr2 = 0 To 3
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 30 + 30 * ctr2)
                    If tmpstring1.Length > 1 Then force = force + 1
                Next
                If witness8 < 1 And force < 1 Then usable = 0
                extraflag = Val(game.Data.StringListObj(updateflags).Data(ctr, 211))
                noyname8 = game.Data.StringListObj(updateflags).Data(ctr, 238)
                condids8 = New Integer(9) {}

                'add event
                If tmpstring2.Length > 0 Then
                    game.Data.StringListObj(DATListID).AddRowWithData(eventnr.ToString, tmpint.ToString, tmpstring2, datID.ToString, enablingEventID.ToString, "", tmptext, CommentID, witness_target.ToString, targetID, limit.ToString, contextID.ToString, forced.ToString, hidden.ToString, short_name, usable.ToString, flags.ToString, actionID.ToString, target2ID.ToString, tmpstring2, extraflag.ToString,
                        "", "", "", "", "", "", "", "")
                    ' As in secret operations, column 26 of the row just added takes the name from
                    ' column 238.
                    game.Data.StringListObj(DATListID).Data(game.Data.StringListObj(DATListID).Length, 26) = noyname8
                    witnesstarget8 = Val(game.Data.StringListObj(updateflags).Data(ctr, 210))

                    'preprocessing
                    For ctr2 = 0 To 8
                        ' Pair 9 reads columns 26 and 27 and becomes CON option 9, the last slot
                        ' before the short name in column 28.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 10 + ctr2 * 2)
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 11 + ctr2 * 2)
                        If tmpstring2.Length > 1 Then
                            If datID = 3 Then
                                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 + 1, 12)
                            ElseIf datID = 4 Then
                                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 + 1, 13)
                            ElseIf datID = 1 Then
                                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 + 1, 14)
                            Else
                                tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 + 1, 11)
                            End If
                            game.Data.StringListObj(CONListID).AddRowWithData(eventnr.ToString, (ctr2 + 1).ToString, tmpstring1, 1.ToString, tmpstring2)
                        End If
                    Next

                    For ctr2 = 0 To 5
                        checkid = game.Data.StringListObj(CDIcomondid).GetHighestValue(0, True) + 1
                        If checkid >= 449 And checkid <= 550 Then checkid = 551
                        If checkid < 1 Then checkid = 1
                        condids8(ctr2) = checkid
                        ' Option 4's label and condition sit in columns 119 and 120, and option
                        ' 5's in 149 and 150. All six options are written here, although only the
                        ' first four conditions counted toward usable.
                        tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 30 + 30 * ctr2)
                        tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 29 + 30 * ctr2)
                        If tmpstring1.Length > 1 Then
                            If witness8 = (ctr2 + 1) Then
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, tmpstring2, tmpstring1, 1.ToString, witnesstarget8.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            Else
                                game.Data.StringListObj(CDIcomondid).AddRowWithData(checkid.ToString, eventnr.ToString, tmpstring2, tmpstring1, 0.ToString, witnesstarget8.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "")
                            End If

                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 31 + 30 * ctr2)
                            ' Option 6's vector cells are columns 181 and 182.
                            vecvalue8 = game.Data.StringListObj(updateflags).Data(ctr, 32 + 30 * ctr2)
                            If vecvalue8.Length > 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRveceffect).AddRowWithData(checkid.ToString, "1", tmpstring1, vecvalue8,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If

                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 33 + 30 * ctr2)
                            ' Option 4's key pairs are columns 123 to 126; the old-style modifiers
                            ' below read the same cells.
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 34 + 30 * ctr2))
                            tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 35 + 30 * ctr2)
                            ltmp = Val(game.Data.StringListObj(updateflags).Data(ctr, 36 + 30 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring1, 1.ToString, tmpint.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            If ltmp <> 0 And tmpstring2.Length > 0 Then
                                game.Data.StringListObj(STRcoseffect).AddRowWithData(checkid.ToString, tmpstring2, 1.ToString, ltmp.ToString,
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "", "", "", "", "", "",
                                    "", "", "", "", "")
                            End If
                            tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 37 + 30 * ctr2)
                            ' Option 5's advice text is column 157 with lookup key 41, and its
                            ' number is in column 158.
                            tmpstring1 = Helper_LookupCreation(tmpstring1, strlID, ctr, ctr2 * 10 + 1, 0) 'STRLINK TO TEXT 1
                            tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 38 + 30 * ctr2))
                            If tmpint <> 0 And tmpstring1.Length > 0 Then CustomDataImport_AddAdvise(STRKeys, checkid, ctr2, tmpint, tmpstring1, 1)
                            diff8 = game.Data.StringListObj(updateflags).Data(ctr, 40 + 30 * ctr2)
                            ' Option 6 reads its roll from column 189 and its difficulty from
                            ' column 190, and stores them at orders 600 and 601.
                            roll8 = game.Data.StringListObj(updateflags).Data(ctr, 39 + 30 * ctr2)
                            If diff8.Length > 0 And roll8.Length > 0 Then
                                rollcond8 = ""
                                rollexpr8 = "DIFF=" + diff8
                                rolltext8 = ""
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1)).ToString.ToString, rollcond8, rollexpr8, rolltext8)
                                rollcond8 = ""
                                rollexpr8 = "ROLL=" + roll8
                                rolltext8 = ""
                                game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 1).ToString.ToString, rollcond8, rollexpr8, rolltext8)
                            End If
                            ' Outcome triples are handled exactly as in secret operations: stored
                            ' as (condition, expression, text) at orders 102 to 107, with lookup
                            ' variants chosen by the event type.
                            For ctr5 = 0 To 5
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 41 + 30 * ctr2 + ctr5 * 3)
                                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 42 + 30 * ctr2 + ctr5 * 3)
                                tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 43 + 30 * ctr2 + ctr5 * 3)
                                If tmpstring2.Length > 1 Then
                                    If datID = 3 Then
                                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 10 + ctr5, 12)
                                    ElseIf datID = 4 Then
                                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 10 + ctr5, 13)
                                    ElseIf datID = 1 Then
                                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 10 + ctr5, 14)
                                    Else
                                        tmpstring2 = Helper_LookupCreation(tmpstring2, strlID, ctr, ctr2 * 10 + 10 + ctr5, 11)
                                    End If
                                End If
                                If tmpstring2.Length >= 1 Or tmpstring3.Length >= 1 Then
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 2 + ctr5).ToString, tmpstring1, tmpstring3, tmpstring2)
                                End If
                            Next
                            If witnesstarget8 < 1 Then
                                'convert modifiers to old style
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 33 + 30 * ctr2)
                                ' For option 3 the old-style pairs are columns 93/94 and 95/96,
                                ' written at orders 310 and 311.
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 34 + 30 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 10).ToString, "", tmpstringreg, "")
                                End If
                                tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 35 + 30 * ctr2)
                                tmpint = Val(game.Data.StringListObj(updateflags).Data(ctr, 36 + 30 * ctr2))
                                If tmpint <> 0 And tmpstring1.Length > 0 Then
                                    If tmpint > 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + " + inv(REGKEY." + tmpstring1 + "," + Math.Abs(tmpint).ToString + ")"
                                    If tmpint < 0 Then tmpstringreg = "REGKEY." + tmpstring1 + " = REGKEY." + tmpstring1 + "  - (REGKEY." + tmpstring1 + " * " + Math.Abs(tmpint).ToString + "/100)"
                                    game.Data.StringListObj(CDIcomactid).AddRowWithData(checkid.ToString, (100 * (ctr2 + 1) + 11).ToString, "", tmpstringreg, "")
                                End If
                            Else
                                game.Data.StringListObj(CDIcomondid).SetData(0, checkid, 5, 1, False)
                            End If
                        End If
                    Next
                End If

                'now new events
                For ctr2 = 0 To 12
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 212 + 2 * ctr2)
                    ' The thirteenth pair reads columns 236 and 237, right before the name in
                    ' column 238.
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 213 + 2 * ctr2)
                    If tmpstring1.Length > 0 Or tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, tmpstring2)
                    End If
                Next

                tmpint1 = Val(game.Data.StringListObj(updateflags).Data(ctr, 239))
                tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 240)
                tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 241)
                tmpstring4 = game.Data.StringListObj(updateflags).Data(ctr, 242)
                tmpint3 = Val(game.Data.StringListObj(updateflags).Data(ctr, 243))
                tmptext = game.Data.StringListObj(updateflags).Data(ctr, 244)
                CommentID = game.Data.StringListObj(updateflags).Data(ctr, 245)
                If tmpint1 > 0 And tmpstring3.Length > 1 Then
                    game.Data.StringListObj(STRNOY).AddRowWithData(tmpint1.ToString, tmpstring2, tmpstring3, tmpstring4, tmpint3.ToString, tmptext, CommentID, eventnr.ToString,
                        "", "", "", "", "", "", "", "", "", "",
                        "", "", "", "", "", "", "", "", "", "",
                        "")
                End If

                'add leader portraits
                For ctr2 = 0 To 0
                    ' A single block: column 246 goes to field 1, columns 247 to 250 to fields 3
                    ' to 6, and column 251 to field 7. It is added when column 247 or 248 is
                    ' filled.
                    tmpstring1 = game.Data.StringListObj(updateflags).Data(ctr, 246 + 6 * ctr2)
                    tmpstring2 = game.Data.StringListObj(updateflags).Data(ctr, 247 + 6 * ctr2)
                    tmpstring3 = game.Data.StringListObj(updateflags).Data(ctr, 248 + 6 * ctr2)
                    tmpstring4 = game.Data.StringListObj(updateflags).Data(ctr, 249 + 6 * ctr2)
                    tmpstring5 = game.Data.StringListObj(updateflags).Data(ctr, 250 + 6 * ctr2)
                    tmptext = game.Data.StringListObj(updateflags).Data(ctr, 251 + 6 * ctr2)
                    If tmpstring3.Length > 0 Or tmpstring2.Length > 0 Then
                        game.Data.StringListObj(STRMission).AddRowWithData(eventnr.ToString, tmpstring1, "", tmpstring2, tmpstring3, tmpstring4, tmpstring5, tmptext,
                            "", "", "", "", "", "", "", "", "", "",
                            "", "", "", "", "", "", "", "", "", "",
                            "")
                    End If
                Next
            Next
        End If


        ' This pass runs after every mode and covers the whole event table, old rows as well as
        ' new ones. Any event whose column 17 is 1004 gets at least 2 in column 22: a blank, 0 or
        ' 1 becomes "2", and 3 or more stays as it is.
        For ctr = 0 To game.Data.StringListObj(DATListID).Length
            datID = Val(game.Data.StringListObj(DATListID).Data(ctr, 3))
            ' Column 17 is the actionID slot. Modes 3 and 5 fill it from import column 0 and every
            ' other mode writes 0, so among new rows only those two modes can match; older rows
            ' match on whatever they already hold.
            eventtype = Val(game.Data.StringListObj(DATListID).Data(ctr, 17))
            If eventtype = 1004 Then
                ' Val reads the cell as it stands, so text such as "abc" also counts as 0 and is
                ' replaced. Rounding on assignment means "1.6" becomes 2 here and the cell keeps
                ' "1.6", while "0.5" rounds to 0 and is replaced.
                eventstate = Val(game.Data.StringListObj(DATListID).Data(ctr, 22))
                If eventstate < 2 Then
                    ' Only column 22 of the matching row changes. Rows with any other column 17
                    ' value, and every other cell of a matching row, are left as they are.
                    game.Data.StringListObj(DATListID).Data(ctr, 22) = 2.ToString
                End If
            End If
        Next

    End Sub

End Class
