' Builds a leader comparison table in a StringListClass for the regime whose turn it is, reading
' leader rows from game string lists and choosing the columns by sub-tab. The leader passed in as
' charId does not get a data row on the tabbed views. Instead, its values are appended under each
' column title, so every other listed leader's row is compared against that header. The caller's
' table is cleared and refilled on each call, and the tab-specific columns are created once, on
' the first accepted leader. Data rows carry click descriptions built from useEventNrPort and the
' character id, plus tooltip text for the job and relation cells.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Fills str by reference. curSubTab picks the column set: 1 gives ratings, 2 attributes, 3
    ''' personality values and 11 to 15 special skills, while any other value gives only the four
    ''' base columns. shortVersion narrows widths and drops some columns, and showCategory is mapped
    ''' to a job-code filter. The compared leader is recognised by matching charId against column 0
    ''' of the leader list.
    ''' </summary>
    Public Sub Helper_MakeLeaderCompareStringlist(ByRef str As StringListClass, curSubTab As Integer, charId As Integer, shortVersion As Boolean, useEventNr As Integer, useEventNrPort As Integer, showCategory As Integer)
        Dim showColor As IO_ColNr

        Dim sdata As String = "SE_Data"

        Dim k As Integer
        Dim w As Integer
        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim curCharId As Integer
        Dim curEventNr As Integer
        Dim tmpBmp1 As Integer
        Dim curRegimeNodeId As Integer
        Dim curRegimeId As Integer
        Dim tmpValue As Integer
        Dim tmpValue2 As Integer
        Dim tmpValue3 As Integer
        Dim tmpValue4 As Integer
        Dim tmpValue5 As Integer
        Dim tmpValue6 As Integer
        Dim tmpValue7 As Integer
        Dim tmpValue8 As Integer
        Dim tmpValue9 As Integer
        Dim tmpValue10 As Integer
        Dim tmpValue11 As Integer
        Dim tmpValue12 As Integer
        Dim tmpJobFilter As Integer
        Dim tmpString As String
        Dim tmpString2 As String
        Dim tmpString3 As String
        Dim tmpString4 As String
        Dim tmpString4x As String
        Dim tmpString5 As String
        Dim tmpString6 As String
        Dim tmpString7 As String
        Dim tmpString8 As String
        Dim tmpString9 As String
        Dim tmpString10 As String
        Dim tmpString11 As String
        Dim tmpString12 As String
        Dim tmpString13 As String
        Dim tmpString14 As String
        Dim tmpString15 As String
        Dim tmpString16 As String
        Dim tmpString21 As String
        Dim tmpString22 As String
        Dim tmpString30 As String
        Dim tmpJobString As String
        Dim tmpJobTitle As String
        Dim tmpRelString As String
        Dim tmpRelTooltip As String
        Dim tmpSkillName As String

        ' Each list is found by its id in the SE_Data set and then used through its index into
        ' game.Data.StringListObj. The first one, the leader list, drives the main loop, and the
        ' special-lead list supplies the skill definitions used on tabs 11 to 15.
        Dim sListStLead As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 196, 0, 0))
        Dim sListLeaderRelObj As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 365, 0, 0))
        Dim sListPortrait As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 204, 0, 0))    'portrait
        Dim sListCriminal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 197, 0, 0))
        Dim sListLeadSkill As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 199, 0, 0)) 'skill used by certain leaders
        Dim sListTrait As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 198, 0, 0))    'personality traits of leaders
        Dim sListSpecialLead As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 203, 0, 0))
        Dim sListLeadDisease As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sdata, 258, 0, 0))
        Dim sListStCharArmy As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 376, 0, 0))
        Dim sListArmy_Band As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 377, 0, 0))
        Dim sListBand_Unit As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 378, 0, 0))
        Dim sListLeaderJob As Integer = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 200, 0, 0))
        Dim sListLeaderRel As Integer = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sdata, 202, 0, 0))    'relations between leaders and rulers
        Dim comDataObj As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim narratorImage As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        showColor = IO_ColNr.White
        curEventNr = useEventNr
        tmpBmp1 = game.Data.FindEventPic("", 1, "SE_Present")
        curRegimeNodeId = game.Data.Turn
        ' Under the normal filter below, only leaders whose column 5 equals this regime id are
        ' accepted, so the table lists the leaders of the regime whose turn it is.
        curRegimeId = game.Data.RegimeObj(game.Data.Turn).id
        ' Clearing first gives a known starting set of four columns, indexed 0 to 3. The per-tab
        ' code then adds its columns from index 4 upward.
        str.Clear()
        str.AddCol(0, "por".ToUpper) 'port
        str.AddCol(1, "name".ToUpper)
        str.AddCol(2, "job".ToUpper)
        str.AddCol(3, "rel".ToUpper)
        ' Column 0 is typed YesNo but ends up holding the character id of each row. Name and job
        ' are text, and relation is numeric unless the short version turns it into a delta string
        ' below.
        str.ColValueType(0) = NewEnums.LibVarValueType.YesNo
        str.ColValueType(1) = NewEnums.LibVarValueType.Text
        str.ColValueType(2) = NewEnums.LibVarValueType.Text
        str.ColValueType(3) = NewEnums.LibVarValueType.Number
        str.ColWidth(0) = 60
        str.ColWidth(1) = 150 'name
        str.ColWidth(2) = 50 'job
        str.ColWidth(3) = 40
        Dim tmpHeight As Integer

        ' tmpHeight is not a row height. It is the total width later divided among the
        ' special-skill columns on tabs 11 to 15: 800 in the long version and 580 in both short
        ' cases.
        If shortVersion = True Then
            str.ColWidth(1) = 100 'name
            If curSubTab < 10 Then
                str.ColWidth(3) = 70
                tmpHeight = 580
            Else
                tmpHeight = 580
            End If
        Else
            tmpHeight = 800
        End If

        '2nd create a list of usable traits that we will use as the header texts in the table, also addskills
        Dim tmpList As SimpleList
        ' tmpList collects the ids of special skills that apply to the current tab. Its order
        ' fixes the order of the skill columns from 4 upward, and its Counter is used as the last
        ' index.
        tmpList = New SimpleList
        Dim tmpAttrId As Integer
        Dim tmpString20 As String
        Dim tmpDateId As Integer
        ' The loop runs from 0 to Length, so Length is the last valid row index. The same
        ' convention is relied on for str, where str.Length addresses the row just added.
        For j = 0 To game.Data.StringListObj(sListSpecialLead).Length
            tmpAttrId = CInt(Val(game.Data.StringListObj(sListSpecialLead).Data(j, 0)))
            tmpString20 = game.Data.StringListObj(sListSpecialLead).Data(j, 1)
            tmpValue = CInt(Val(game.Data.StringListObj(sListSpecialLead).Data(j, 5))) 'only armies
            tmpValue2 = CInt(Val(game.Data.StringListObj(sListSpecialLead).Data(j, 6))) 'only poles
            tmpValue3 = CInt(Val(game.Data.StringListObj(sListSpecialLead).Data(j, 7))) 'only sciences
            Dim tmpValue30 As Integer = CInt(Val(game.Data.StringListObj(sListSpecialLead).Data(j, 8))) 'only merc
            tmpDateId = CInt(Val(game.Data.StringListObj(sListSpecialLead).Data(j, 9))) 'date

            ' VB evaluates And before Or, so each tab is tested only against its own flag column.
            ' Tab 11 needs column 5 above zero, 12 column 6, 13 column 7, 14 column 8 and 15
            ' column 9. A skill with several flags shows on each of those tabs, and on tabs below
            ' 11 the list stays empty.
            If curSubTab = 11 And tmpValue > 0 Or curSubTab = 12 And tmpValue2 > 0 Or curSubTab = 13 And tmpValue3 > 0 Or curSubTab = 14 And tmpValue30 > 0 Or curSubTab = 15 And tmpDateId > 0 Then
                'this skill is usable regarding this leaderklass=specific tab
                tmpList.Add(tmpAttrId, 1)
            End If
        Next
        ' Maps the category selector to a leader job code used as a filter. A value of 0, or
        ' anything outside 1 to 7, leaves the filter at 0, meaning all jobs. For example,
        ' showCategory 5 keeps only leaders with job code 10.
        tmpJobFilter = 0
        If showCategory = 1 Then tmpJobFilter = 1
        If showCategory = 2 Then tmpJobFilter = 3
        If showCategory = 3 Then tmpJobFilter = 4
        If showCategory = 4 Then tmpJobFilter = 5
        If showCategory = 5 Then tmpJobFilter = 10
        If showCategory = 6 Then tmpJobFilter = 6
        If showCategory = 7 Then tmpJobFilter = 8

        ' n counts accepted leaders, the compared leader included. When n equals 1, the current
        ' leader is the first accepted one, and the tab-specific columns are added exactly once.
        n = 0
        For i = 0 To game.Data.StringListObj(sListStLead).Length
            Dim helpOk As Boolean = False
            ' A leader passes when it belongs to the current regime, has a job code from 1 to 11,
            ' and is either the compared leader or matches the job filter. This lets the compared
            ' leader through any category filter, so its header values are always written when it
            ' meets the first two conditions.
            If CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 5))) = curRegimeId And CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 6))) > 0 And CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 6))) <= 11 AndAlso (charId = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 0))) Or tmpJobFilter = 0 Or tmpJobFilter = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 6)))) Then helpOk = True
            ' In debug mode, a leader is also accepted when column 26 holds the regime id and
            ' column 25 is at least the previous round. This path bypasses the job-code and filter
            ' checks.
            If Helper_IsDebug() = True Then
                If CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 26))) = curRegimeId Then
                    If CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 25))) >= game.Data.Round - 1 Then
                        helpOk = True
                    End If
                End If
            End If
            If helpOk = True Then
                n += 1
                curCharId = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 0)))
                ' Cell 0 is handed to AddRowWithData as this placeholder text and is overwritten
                ' with the character id once the row exists.
                tmpString = "PORTRAIT"
                tmpString3 = game.Data.StringListObj(sListStLead).Data(i, 3)
                tmpString4 = game.Data.StringListObj(sListStLead).Data(i, 4)
                tmpString2 = tmpString3 & " " & tmpString4
                tmpString20 = tmpString4 'this is the only name we show once we get the portrait -> no need to repeat the first name
                ' Job codes 7 and 9 have no label here and stay "XXX". Code 12 only reaches this
                ' point through the debug path, because the normal filter stops at 11.
                tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 6)))
                tmpString30 = "XXX"
                If tmpValue = 1 Then tmpString30 = "Res" '"RES"
                If tmpValue = 2 Then tmpString30 = "Uni" '"UNI"
                If tmpValue = 3 Then tmpString30 = "Ohq" '"OHQ"
                If tmpValue = 4 Then tmpString30 = "Shq" '"SHQ"
                If tmpValue = 5 Then tmpString30 = "Dir" '"DIR"
                If tmpValue = 6 Then tmpString30 = "Adv" '"ADV"
                If tmpValue = 8 Then tmpString30 = "Sec" '"SEC"
                If tmpValue = 10 Then tmpString30 = "Gov" '"GOV"
                If tmpValue = 11 Then tmpString30 = "Ai" '"AI"
                If tmpValue = 12 Then tmpString30 = "3rd"
                tmpJobString = tmpString30 'our only job -> no need to repeat that column
                ' On tab 1, the full job title replaces the short code and the job column is
                ' widened. On the other tabs, the title is used only as the job cell tooltip.
                tmpJobTitle = Helper_GetCharacterJobTitle(curCharId, False, False)
                If curSubTab = 1 Then
                    tmpJobString = tmpJobTitle
                    str.ColWidth(2) = 250
                End If
                ' Column 20 is shown as a plain number. The delta form below is only built in the
                ' short version on tabs below 10.
                tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 20))) 'relation
                tmpRelString = tmpValue.ToString
                tmpRelTooltip = "" 'this will be used as tempdesc key for the objhelp mouse over
                If curSubTab < 10 And shortVersion = True Then
                    ' Looks up a stored relation value for this character. When it is above zero,
                    ' the cell becomes "1#current#delta" and the tooltip key gets the relation
                    ' log. For example, current 55 and stored 50 passes a delta of 5 to the delta
                    ' helper.
                    tmpValue3 = CInt(Val(game.Data.StringListObj(sListLeaderRelObj).GetData(0, curCharId, 2)))
                    If tmpValue3 > 0 Then
                        tmpRelString = "1#" & tmpRelString & "#" & Helper_GiveUdsTableDeltaTextAndGraphic(tmpValue - tmpValue3)
                        tmpRelTooltip = Helper_GetLeaderRelationLog(curCharId, 2)
                    End If
                End If
                If curSubTab = 1 Then
                    ' Columns 4 to 11 are added only for the first accepted leader, and later
                    ' leaders reuse them. All eight share width 70, or 40 in the short version.
                    If n = 1 Then
                        'define the newly added col and column width
                        tmpValue = 70
                        If shortVersion = True Then tmpValue = 40
                        str.AddCol(4, "Cap.Lvl".ToUpper) 'cap-id
                        str.ColValueType(4) = NewEnums.LibVarValueType.Text
                        str.ColWidth(4) = tmpValue 'cap
                        If shortVersion = True Then
                            str.ColWidth(4) = tmpValue
                            ' In the short version the header is replaced by a three-letter form
                            ' to fit width 40. The faction column is renamed the same way.
                            str.ColumnName(4) = "CAP"
                        End If
                        str.AddCol(5, "Suit.".ToUpper) 'suit
                        str.ColValueType(5) = NewEnums.LibVarValueType.Number
                        str.ColWidth(5) = tmpValue
                        str.AddCol(6, "Loy.".ToUpper) 'our loyalty
                        str.ColValueType(6) = NewEnums.LibVarValueType.Number
                        str.ColWidth(6) = tmpValue
                        str.AddCol(7, "Sen.".ToUpper) 'seniority
                        str.ColValueType(7) = NewEnums.LibVarValueType.Number
                        str.ColWidth(7) = tmpValue
                        str.AddCol(8, "TR.".ToUpper) 'technical rating
                        str.ColValueType(8) = NewEnums.LibVarValueType.Number
                        str.ColWidth(8) = tmpValue
                        str.AddCol(9, "CR.".ToUpper) 'command rating
                        str.ColValueType(9) = NewEnums.LibVarValueType.Number
                        str.ColWidth(9) = tmpValue
                        str.AddCol(10, "IPR.".ToUpper) 'interpers
                        str.ColValueType(10) = NewEnums.LibVarValueType.Number
                        str.ColWidth(10) = tmpValue
                        str.AddCol(11, "Faction".ToUpper)
                        str.ColValueType(11) = NewEnums.LibVarValueType.Text
                        str.ColWidth(11) = tmpValue
                        If shortVersion = True Then
                            str.ColWidth(11) = tmpValue
                            str.ColumnName(11) = "FAC"
                        End If
                    End If
                    ' The capability level from column 1 becomes text through GetRomanNumerical. A
                    ' zero or negative level shows "?".
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 1)))
                    If tmpValue > 0 Then
                        tmpString4 = game.HandyFunctionsObj.GetRomanNumerical(tmpValue)
                    Else
                        tmpString4 = "?"
                    End If
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 0)))
                    tmpValue2 = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 6)))
                    tmpValue3 = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 7)))
                    ' Suitability is computed from the character id, the job code and column 7.
                    ' Job code 1 hides the result as "-".
                    tmpValue = Helper_GetCharacterSuitabilityRating(tmpValue, tmpValue2, tmpValue3)
                    tmpString4x = tmpValue.ToString
                    If tmpValue2 = 1 Then tmpString4x = "-"

                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 19)))
                    tmpString5 = tmpValue.ToString 'loyalty
                    tmpValue = Helper_GetCharacterSeniorityRanking(curRegimeId, curCharId, 0)
                    tmpString6 = tmpValue.ToString 'senior
                    ' Interpersonal, technical and command ratings at or below zero are shown as
                    ' "-" rather than as a number.
                    tmpValue = Helper_GetCharacterInterpersonalRating(curCharId)
                    tmpString8 = tmpValue.ToString 'ip rating
                    If tmpValue <= 0 Then
                        tmpString8 = "-"
                    End If
                    tmpValue = Helper_GetCharacterTechnicalRating(curCharId)
                    tmpString9 = tmpValue.ToString 'technical rating
                    If tmpValue <= 0 Then
                        tmpString9 = "-"
                    End If
                    tmpValue = Helper_GetCharacterCommandRating(curCharId)
                    tmpString10 = tmpValue.ToString 'command rating
                    If tmpValue <= 0 Then
                        tmpString10 = "-"
                    End If
                    ' The faction id is read by looking this character up in the leader list. A
                    ' positive id becomes a short name from column 10 of the job list; otherwise
                    ' the cell shows "-".
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).GetData(0, curCharId, 13))) 'faction
                    If tmpValue > 0 Then
                        tmpString11 = game.Data.StringListObj(sListLeaderJob).GetData(0, tmpValue, 10) 'short Name
                    Else
                        tmpString11 = "-"
                    End If

                    ' Widens the relation column in the long version. It is set again for every
                    ' row, always to the same width.
                    If shortVersion = False Then str.ColWidth(3) = 80
                    ' For the compared leader, each value is appended under its column title after
                    ' a line break, giving a two-line header. Every other accepted leader becomes
                    ' a data row.
                    If charId = curCharId Then
                        'we did this, now add the column titles
                        str.ColumnName(0) &= vbCrLf 'port id, not shown
                        str.ColumnName(1) &= vbCrLf & tmpString20 'name
                        str.ColumnName(2) &= vbCrLf & tmpJobString 'job
                        str.ColumnName(3) &= vbCrLf & tmpRelString 'rel

                        str.ColumnName(4) &= vbCrLf & tmpString4 'cap
                        str.ColumnName(5) &= vbCrLf & tmpString4x 'suit
                        str.ColumnName(6) &= vbCrLf & tmpString5 'loyalty
                        str.ColumnName(7) &= vbCrLf & tmpString6 'seniority
                        str.ColumnName(8) &= vbCrLf & tmpString9 'technical rating
                        str.ColumnName(9) &= vbCrLf & tmpString10 'command rating
                        str.ColumnName(10) &= vbCrLf & tmpString8 'interpersonal rating
                        str.ColumnName(11) &= vbCrLf & tmpString11 'faction or nothing
                    Else
                        ' The new row is then addressed as str.Length. Column 0 gets the character
                        ' id, columns 0 and 1 get the same click description carrying
                        ' useEventNrPort and CHARID, and columns 2 and 3 get their tooltips.
                        str.AddRowWithData(tmpString, tmpString2, tmpJobString, tmpRelString, tmpString4, tmpString4x, tmpString5, tmpString6, tmpString9, tmpString10, tmpString8, tmpString11, tmpString12, tmpString13, tmpString14, tmpString15, tmpString16)
                        str.Data(str.Length, 0) = curCharId.ToString
                        str.TempDesc(str.Length, 2) = tmpJobTitle 'tooltip for the job
                        str.TempDesc(str.Length, 3) = tmpRelTooltip 'tooltip for the relation number
                        str.TempBmp(str.Length, 0) = 100001
                        str.TempDesc(str.Length, 0) = "Click for detailed info on leader#" & useEventNrPort.ToString & "#CHARID#" & curCharId.ToString
                        str.TempDesc(str.Length, 1) = "Click for detailed info on leader#" & useEventNrPort.ToString & "#CHARID#" & curCharId.ToString
                    End If
                ElseIf curSubTab = 3 Then
                    'labels column data
                    If n = 1 Then
                        ' Tab 3 adds seven columns, 4 to 10, with width 100, or 70 in the short
                        ' version. Corruption and theft are typed as text because theft can get a
                        ' suffix.
                        str.AddCol(4, "Emotion".ToUpper) 'reasoning/emotion
                        str.ColValueType(4) = NewEnums.LibVarValueType.Number
                        str.ColWidth(4) = 100 'attrib
                        If shortVersion = True Then str.ColWidth(4) = 70
                        str.AddCol(5, "Heroic".ToUpper) 'heroism
                        str.ColValueType(5) = NewEnums.LibVarValueType.Number
                        str.ColWidth(5) = 100 'attrib
                        If shortVersion = True Then str.ColWidth(5) = 70
                        str.AddCol(6, "Ambit.".ToUpper) 'ambit
                        str.ColValueType(6) = NewEnums.LibVarValueType.Number
                        str.ColWidth(6) = 100 'attrib
                        If shortVersion = True Then str.ColWidth(6) = 70
                        str.AddCol(7, "Auth.".ToUpper) 'authority
                        str.ColValueType(7) = NewEnums.LibVarValueType.Number
                        str.ColWidth(7) = 100 'attrib
                        If shortVersion = True Then str.ColWidth(7) = 70
                        str.AddCol(8, "Egoism".ToUpper) 'egoism
                        str.ColValueType(8) = NewEnums.LibVarValueType.Number
                        str.ColWidth(8) = 100 'attrib
                        If shortVersion = True Then str.ColWidth(8) = 70
                        str.AddCol(9, "Corrupt".ToUpper) 'corruption
                        str.ColValueType(9) = NewEnums.LibVarValueType.Text
                        str.ColWidth(9) = 100 'attrib
                        If shortVersion = True Then str.ColWidth(9) = 70
                        str.AddCol(10, "Theft".ToUpper) 'theft
                        str.ColValueType(10) = NewEnums.LibVarValueType.Text
                        str.ColWidth(10) = 100 'attrib
                        If shortVersion = True Then str.ColWidth(10) = 70
                    End If
                    ' Personality values are read from columns 45 to 49, corruption from column 29
                    ' and theft from column 28.
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 45))) 'reasoning
                    tmpString4 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 46))) 'heroism
                    tmpString5 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 47))) 'ambition
                    tmpString6 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 48))) 'authority
                    tmpString7 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 49))) 'egoism
                    tmpString8 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 29))) 'corruption
                    tmpString9 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 28))) 'theft
                    tmpString10 = tmpValue.ToString
                    ' A theft of 0 shows "None", and a positive amount gets " Cr" appended. A
                    ' negative amount stays a plain number.
                    If tmpValue = 0 Then tmpString10 = "None"
                    If tmpValue > 0 Then tmpString10 = tmpValue.ToString & " Cr"
                    If shortVersion = False Then str.ColWidth(3) = 80
                    If charId = curCharId Then
                        'we did this, now add the column titles
                        str.ColumnName(0) &= vbCrLf 'port id, not shown
                        str.ColumnName(1) &= vbCrLf & tmpString20 'name
                        str.ColumnName(2) &= vbCrLf & tmpJobString 'job
                        str.ColumnName(3) &= vbCrLf & tmpRelString 'rel

                        str.ColumnName(4) &= vbCrLf & tmpString4 'reasoning
                        str.ColumnName(5) &= vbCrLf & tmpString5 'heroism
                        str.ColumnName(6) &= vbCrLf & tmpString6 'ambition
                        str.ColumnName(7) &= vbCrLf & tmpString7 'authority
                        str.ColumnName(8) &= vbCrLf & tmpString8 'egoism
                        str.ColumnName(9) &= vbCrLf & tmpString9 'corruption
                        str.ColumnName(10) &= vbCrLf & tmpString10 'theft
                    Else
                        str.AddRowWithData(tmpString, tmpString2, tmpJobString, tmpRelString, tmpString4, tmpString5, tmpString6, tmpString7, tmpString8, tmpString9, tmpString10)
                        str.Data(str.Length, 0) = curCharId.ToString
                        str.TempDesc(str.Length, 2) = tmpJobTitle 'tooltip for the job
                        str.TempDesc(str.Length, 3) = tmpRelTooltip 'tooltip for the relation number
                        str.TempBmp(str.Length, 0) = 100001
                        str.TempDesc(str.Length, 0) = "Click for detailed info on leader#" & useEventNrPort.ToString & "#CHARID#" & curCharId.ToString
                        str.TempDesc(str.Length, 1) = "Click for detailed info on leader#" & useEventNrPort.ToString & "#CHARID#" & curCharId.ToString
                    End If
                ElseIf curSubTab = 2 Then
                    'labels column data
                    If n = 1 Then
                        ' Tab 2 adds five attribute columns, 4 to 8. In the long version only, it
                        ' also adds a capability column 9.
                        str.AddCol(4, "Strength".ToUpper) 'strength
                        str.ColValueType(4) = NewEnums.LibVarValueType.Number
                        str.ColWidth(4) = 130 'attrib
                        If shortVersion = True Then str.ColWidth(4) = 100
                        str.AddCol(5, "War".ToUpper) 'war
                        str.ColValueType(5) = NewEnums.LibVarValueType.Number
                        str.ColWidth(5) = 130 'attrib
                        If shortVersion = True Then str.ColWidth(5) = 100
                        str.AddCol(6, "Charisma".ToUpper) 'charisma
                        str.ColValueType(6) = NewEnums.LibVarValueType.Number
                        str.ColWidth(6) = 130 'attrib
                        If shortVersion = True Then str.ColWidth(6) = 100
                        str.AddCol(7, "Intell.".ToUpper) 'intelligence
                        str.ColValueType(7) = NewEnums.LibVarValueType.Number
                        str.ColWidth(7) = 130 'attrib
                        If shortVersion = True Then str.ColWidth(7) = 100
                        str.AddCol(8, "Willpower".ToUpper) 'willpower
                        str.ColValueType(8) = NewEnums.LibVarValueType.Number
                        str.ColWidth(8) = 130 'attrib
                        If shortVersion = True Then str.ColWidth(8) = 100
                        If shortVersion = False Then
                            str.AddCol(9, "Capability Lvl".ToUpper) 'capLvl
                            str.ColValueType(9) = NewEnums.LibVarValueType.Text
                            str.ColWidth(9) = 150 'attrib
                        End If
                    End If
                    ' Attributes are read from columns 35 to 39. The capability level comes from
                    ' column 1 and is converted as on tab 1.
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 35))) 'str
                    tmpString4 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 36))) 'war
                    tmpString5 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 37))) 'cha
                    tmpString6 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 38))) 'int
                    tmpString7 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 39))) 'wil
                    tmpString8 = tmpValue.ToString
                    tmpValue = CInt(Val(game.Data.StringListObj(sListStLead).Data(i, 1))) 'caplevel
                    If tmpValue > 0 Then
                        tmpString9 = game.HandyFunctionsObj.GetRomanNumerical(tmpValue)
                    Else
                        tmpString9 = "?"
                    End If
                    If charId = curCharId Then
                        'we did this, now add the column titles
                        str.ColumnName(0) &= vbCrLf 'port id, not shown
                        str.ColumnName(1) &= vbCrLf & tmpString20 'name
                        str.ColumnName(2) &= vbCrLf & tmpJobString 'job
                        str.ColumnName(3) &= vbCrLf & tmpRelString 'rel

                        str.ColumnName(4) &= vbCrLf & tmpString4 'strength
                        str.ColumnName(5) &= vbCrLf & tmpString5 'war
                        str.ColumnName(6) &= vbCrLf & tmpString6 'charisma
                        str.ColumnName(7) &= vbCrLf & tmpString7 'intelligence
                        str.ColumnName(8) &= vbCrLf & tmpString8 'willpower
                        ' The capability header is appended only when column 9 was created, which
                        ' is only in the long version.
                        If shortVersion = False Then str.ColumnName(9) &= vbCrLf & tmpString9 'capability level
                    Else
                        str.AddRowWithData(tmpString, tmpString2, tmpJobString, tmpRelString, tmpString4, tmpString5, tmpString6, tmpString7, tmpString8, tmpString9)
                        str.Data(str.Length, 0) = curCharId.ToString
                        str.TempDesc(str.Length, 2) = tmpJobTitle 'tooltip for the job
                        str.TempDesc(str.Length, 3) = tmpRelTooltip 'tooltip for the relation number
                        str.TempBmp(str.Length, 0) = 100001
                        str.TempDesc(str.Length, 0) = "Click for detailed info on leader#" & useEventNrPort.ToString & "#CHARID#" & curCharId.ToString
                        str.TempDesc(str.Length, 1) = "Click for detailed info on leader#" & useEventNrPort.ToString & "#CHARID#" & curCharId.ToString
                    End If
                ElseIf curSubTab >= 11 And curSubTab <= 15 Then
                    '-11=army, by commands
                    '-12=pole, by development projects
                    '-13=sciCouncil, by science studies
                    '-14=merc, by events and skillusage
                    w = tmpHeight / (tmpList.Counter + 1)
                    ' The three arrays hold per-skill text for one leader, and with a bound of 30
                    ' at most 31 skills fit. tmpTraitCounters accepts ids 0 to 99 and
                    ' tmpDateObject ids 0 to 999; a larger id from the band list would throw on
                    ' assignment.
                    Dim tmpLeaderSkillObject(30) As String
                    Dim tmpLeaderSkillObjectLong(30) As String
                    Dim tmpLeaderSkillObjectLongBetter(30) As String
                    Dim tmpTraitCounters(99) As Integer
                    Dim tmpDateObject(999) As Integer
                    ' Scans the army list for entries whose column 0 equals charId, then reads
                    ' every band-unit entry matching that entry's column 1. A later duplicate id
                    ' overwrites an earlier one. The arrays are rebuilt for each accepted leader
                    ' but always keyed by charId, so the same values feed every row.
                    For j = 0 To game.Data.StringListObj(sListStCharArmy).Length
                        tmpAttrId = CInt(Val(game.Data.StringListObj(sListStCharArmy).Data(j, 0)))
                        If tmpAttrId = charId Then
                            tmpValue = CInt(Val(game.Data.StringListObj(sListStCharArmy).Data(j, 1)))
                            For h = 0 To game.Data.StringListObj(sListBand_Unit).Length
                                tmpValue2 = CInt(Val(game.Data.StringListObj(sListBand_Unit).Data(h, 0)))
                                If tmpValue2 = tmpValue Then
                                    tmpString3 = ""
                                    ' In each band-unit entry, column 1 says whether column 2 is a
                                    ' trait id (1) or a date id (2), and column 3 is the value
                                    ' stored at that id.
                                    tmpValue3 = CInt(Val(game.Data.StringListObj(sListBand_Unit).Data(h, 1))) '1=trait 2=date
                                    tmpValue4 = CInt(Val(game.Data.StringListObj(sListBand_Unit).Data(h, 2))) 'trait id
                                    tmpValue5 = CInt(Val(game.Data.StringListObj(sListBand_Unit).Data(h, 3))) 'value
                                    If tmpValue3 = 1 Then
                                        tmpTraitCounters(tmpValue4) = tmpValue5
                                    ElseIf tmpValue3 = 2 Then
                                        tmpDateObject(tmpValue4) = tmpValue5
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' For each applicable skill, builds the cell text, the short column title and
                    ' the long tooltip, all indexed by the skill's position j in tmpList.
                    For j = 0 To tmpList.Counter
                        tmpAttrId = tmpList.Id(j)
                        tmpSkillName = game.Data.StringListObj(sListSpecialLead).GetData(0, tmpAttrId, 1) 'name
                        tmpString21 = game.Data.StringListObj(sListSpecialLead).GetData(0, tmpAttrId, 10) 'description for objHelp mouse over showing text
                        tmpString22 = game.Data.StringListObj(sListSpecialLead).GetData(0, tmpAttrId, 11) 'used in this type of use
                        tmpLeaderSkillObjectLong(j) = tmpSkillName.ToUpper
                        If n = 1 Then
                            ' Column titles are created only for the first accepted leader,
                            ' truncated so they fit width w.
                            tmpString3 = Left(tmpSkillName, CInt(w / 10) - 1)
                            str.AddCol(4 + j, tmpString3.ToUpper)
                            str.ColValueType(4 + j) = NewEnums.LibVarValueType.Number
                            str.ColWidth(4 + j) = w 'attrib
                        End If
                        'now find the art. leader skill usage, traits and experience levels in previous battles
                        tmpLeaderSkillObject(j) = ""
                        ' The leader's skill value and usage points come from a two-key lookup on
                        ' the character id and the skill id.
                        tmpValue = CInt(Val(game.Data.StringListObj(sListLeadSkill).GetData2(0, curCharId, 1, tmpAttrId, 2))) 'get the skill value for our leader for this skill
                        tmpValue6 = CInt(Val(game.Data.StringListObj(sListLeadSkill).GetData2(0, curCharId, 1, tmpAttrId, 4))) 'get the skill usage points for our leader for this skill
                        ' Columns 2 to 4 of the skill definition hold column numbers into the
                        ' leader list, and zero means that stat does not apply. The same number is
                        ' also used as the index into tmpTraitCounters.
                        tmpValue2 = CInt(Val(game.Data.StringListObj(sListSpecialLead).GetData(0, tmpAttrId, 2))) 'strength bonus from the leader/trait
                        tmpValue3 = CInt(Val(game.Data.StringListObj(sListSpecialLead).GetData(0, tmpAttrId, 3))) 'war bonus from the leader/trait
                        tmpValue4 = CInt(Val(game.Data.StringListObj(sListSpecialLead).GetData(0, tmpAttrId, 4))) 'charisma bonus from the leader/trait
                        tmpValue9 = 0 'mod from individual traits traits
                        tmpString4 = ""
                        tmpValue5 = 4 'average numbers of traits to consider (3 modifiers, and one skilllvl)
                        tmpValue10 = 0 'nr of traits
                        tmpValue12 = 0 'total mod value for this leader
                        If tmpValue2 > 0 Then tmpValue5 -= 1
                        If tmpValue3 > 0 Then tmpValue5 -= 1
                        If tmpValue4 > 0 Then tmpValue5 -= 1
                        ' Each applicable stat is read from the leader row and, when the skill is
                        ' below 20, scaled by skill/20. For example, with skill 10, stats 60 and
                        ' 40 scale to 30 and 20. A skill of 0 scales every stat to 0.
                        For k = 1 To 3
                            tmpValue8 = 0
                            If k = 1 Then tmpValue8 = tmpValue2 'strength
                            If k = 2 Then tmpValue8 = tmpValue3 'war power
                            If k = 3 Then tmpValue8 = tmpValue4 'charisma
                            If tmpValue8 > 0 Then
                                tmpValue7 = CInt(Val(game.Data.StringListObj(sListStLead).GetData(0, curCharId, tmpValue8)))
                                If tmpValue < 20 Then tmpValue7 = CInt(tmpValue7 * tmpValue / 20)
                                tmpValue12 += tmpValue7
                                tmpValue10 += 1
                                tmpValue9 += tmpTraitCounters(tmpValue8)
                            End If
                        Next
                        If tmpValue10 > 0 Then
                            ' Averages the stats and trait counters over the number of applicable
                            ' stats. CInt rounds halves to even, so 25 stays 25 but an average of
                            ' 12.5 becomes 12.
                            tmpValue12 = CInt(tmpValue12 / tmpValue10)
                            tmpValue9 = CInt(tmpValue9 / tmpValue10)
                        End If
                        ' The averaged trait modifier is scaled like the stats, so with skill 10
                        ' an average of 6 becomes 3. The date value for this skill is then added
                        ' to it without scaling.
                        If tmpValue < 20 Then tmpValue9 = CInt(tmpValue9 * tmpValue / 20) 'skill lvl is lower than fully trained -> reduce trait effect
                        tmpValue11 = tmpValue9 'store the original mod value
                        tmpValue9 += tmpDateObject(tmpAttrId) 'add any recent experience to the total modifier
                        tmpString30 = "+" & tmpValue9.ToString
                        ' Continuing the example, a date value of 2 gives a feat modifier of 5,
                        ' and the total is 10 + 25 + 5 = 40. A total of zero or less is shown as
                        ' "-".
                        tmpValue10 = tmpValue + tmpValue12 + tmpValue9 'this is the total combat effeciency, includes mods and skill and experience
                        ' A usage text shorter than two characters is shown as "Unknown" in the
                        ' tooltip.
                        If tmpString22.Length < 2 Then tmpString22 = "Unknown"
                        ' The feat modifier shown in the breakdown already includes the date
                        ' value, while the stat modifier is the scaled average.
                        tmpLeaderSkillObjectLongBetter(j) = tmpString21 & vbCrLf & "Used in: " & tmpString22 & vbCrLf & "Skill Value = " & tmpValue.ToString & vbCrLf & "Stat Modifier = " & tmpValue12.ToString & vbCrLf & "Feat Modifier = " & tmpValue9.ToString
                        If tmpValue10 > 0 Then
                            tmpLeaderSkillObject(j) = tmpValue10.ToString
                        Else
                            tmpLeaderSkillObject(j) = "-"
                        End If
                        ' An asterisk marks skills that have usage points, and the point count is
                        ' also added to the tooltip.
                        If tmpValue6 > 0 Then
                            tmpLeaderSkillObject(j) &= "*"
                            tmpLeaderSkillObjectLongBetter(j) &= vbCrLf & "(usage points=" & tmpValue6.ToString & ")"
                        End If
                    Next
                    ' For the compared leader, the skill totals are appended under the skill
                    ' column titles, as on the other tabs.
                    If charId = curCharId Then
                        'we did this, now add the column titles
                        str.ColumnName(0) &= vbCrLf 'port id, not shown
                        str.ColumnName(1) &= vbCrLf & tmpString20 'name
                        str.ColumnName(2) &= vbCrLf & tmpJobString 'job
                        str.ColumnName(3) &= vbCrLf & tmpRelString 'rel
                        'now add the traits as columns
                        For h = 0 To tmpList.Counter
                            str.ColumnName(4 + h) &= vbCrLf & tmpLeaderSkillObject(h)
                        Next
                    Else
                        ' The empty placeholders create the cells that the loop below fills. This
                        ' is needed because the number of skill columns varies with the tab.
                        str.AddRowWithData(tmpString, tmpString2, tmpJobString, tmpRelString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        str.TempDesc(str.Length, 2) = tmpJobTitle 'tooltip for the job
                        str.TempDesc(str.Length, 3) = tmpRelTooltip 'tooltip for the relation number
                        'now add the traits as columns
                        For h = 0 To tmpList.Counter
                            ' Appending to an empty placeholder simply sets the cell. The tooltip
                            ' then starts with the upper-case skill name.
                            str.Data(str.Length, 4 + h) &= tmpLeaderSkillObject(h)
                            str.TempDesc(str.Length, 4 + h) = tmpLeaderSkillObjectLong(h)
                            ' The tooltip breakdown is appended only when one was built and is not
                            ' empty.
                            If IsNothing(tmpLeaderSkillObjectLongBetter(h)) = False Then
                                If tmpLeaderSkillObjectLongBetter(h).Length > 0 Then str.TempDesc(str.Length, 4 + h) &= vbCrLf & tmpLeaderSkillObjectLongBetter(h)
                            End If
                        Next
                        ' On this tab, the character id and click descriptions are set after the
                        ' skill cells, with the same end result as on the other tabs.
                        str.Data(str.Length, 0) = curCharId.ToString
                        str.TempBmp(str.Length, 0) = 100001
                        str.TempDesc(str.Length, 0) = "Click for detailed info on leader#" & useEventNrPort.ToString & "#CHARID#" & curCharId.ToString
                        str.TempDesc(str.Length, 1) = "Click for detailed info on leader#" & useEventNrPort.ToString & "#CHARID#" & curCharId.ToString
                    End If
                Else
                    ' Any other tab gets only the portrait, name, job and relation cells, with no
                    ' tooltips or click text. Here the compared leader also gets an ordinary row
                    ' instead of header values.
                    str.AddRowWithData(tmpString, tmpString2, tmpJobString, tmpRelString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    str.Data(str.Length, 0) = curCharId.ToString
                    str.TempBmp(str.Length, 0) = 100001
                End If
            End If
        Next
    End Sub


End Class
