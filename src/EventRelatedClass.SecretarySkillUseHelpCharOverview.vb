' Builds three secretary screens as story routines on the partial class: a debug-only table of
' which aux, director and governor skills are checked by stories and cards, a help page that lays
' out text blocks and pictures from a data list and joins them with red lines, and a personnel
' table of the current regime's leaders with sub-tab buttons and filter flags. Each routine
' resolves its data lists through CheckStringlistID and GetStringListByID, opens with
' Helper_TextIntro and places elements top to bottom by advancing a running y value. The two table
' screens clear and refill an SE_IO string list before handing its id to IO_AddTable, so the list
' is complete before the table is added. The personnel screen reads its current sub-tab and filter
' from the SUBTAB2 and CURSHOW keys, the same keys and values it passes to its own buttons and
' flags.
Partial Public Class EventRelatedClass


#Region "Skill Use Overview"
    'Debug only = not in release!

    Public Sub ExecHardcodedStory_Secretary_SkillUseOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        'Debug version
        If Helper_IsDebug() = False Then Exit Sub

        Dim tempString As String
        Dim tempStringNr1 As Integer
        Dim stringList2ID As Integer

        ''Get StringLists
        Dim stringListID_IO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringListID_Characters As Integer
        Dim stringListID_Oob As Integer
        Dim stringListID_Titles As Integer

        Dim tempStoryStringList1 As String = "SE_Data"
        stringListID_Characters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 196, 0, 0))
        Dim thisLeaderID As Integer
        ' The current turn's regime id serves as the leader id for the character lookup below.
        thisLeaderID = game.Data.RegimeObj(game.Data.Turn).id
        ' Resolves the same SE_Data list (196) as the characters list above.
        stringListID_Oob = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        stringListID_Titles = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))
        Dim stringListID_ActionGrouping As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0))

        Dim stringListID_Stories As Integer
        Dim stringListID_OhqSkills As Integer
        Dim stringListID_DirSkills As Integer
        Dim stringListID_GovSkills As Integer
        Dim stringListID_AuxSkills As Integer
        Dim stringListID_CardActions As Integer

        stringListID_Stories = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 143, 0, 0))
        stringListID_OhqSkills = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 277, 0, 0))
        stringListID_DirSkills = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 278, 0, 0))
        stringListID_GovSkills = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 279, 0, 0))
        stringListID_AuxSkills = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 264, 0, 0))
        stringListID_CardActions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 261, 0, 0))
        ' List 191 supplies the action name and group of a story once its card-action row has
        ' given the action row.
        Dim strLiActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 191, 0, 0))

        ''Select ONE personality, skip drawing the rest
        tempStringNr1 = Helper_GetCharacterId(thisLeaderID, 8, 0, 0, -1)

        Dim gender1, strName1, strName2, job As String

        ' Gender, names and job of the character are read here; strName1 and strName2 are reused
        ' later as row text.
        gender1 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempStringNr1, 2)
        strName1 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempStringNr1, 3)
        strName2 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempStringNr1, 4)

        job = Helper_GetCharacterJobTitle(tempStringNr1, False, False)

        Dim strNameCombined As String = strName1 & " " & strName2

        ' Helper_TextIntro draws the heading; its return value is not used here, the first text
        ' line sits at the fixed y of 50 set below.
        tempString = "Skill Usage Overview (debug)"
        Helper_TextIntro(tempString, 0, -1, 1)

        Dim tempBool1 As Boolean
        Dim tempInt1 As Integer                    'top left corner
        Dim tempInt2 As Integer                    'top left corner
        Dim tempInteger13 As Integer

        Dim temp As String                    'string for each value
        Dim tempInteger1 As Integer                    'integer for all sorts of purposes, but never for Loops, use tempCounter instead

        Dim templist1 As SimpleStringList
        Dim templist2 As SimpleStringList
        Dim templist3 As SimpleStringList
        Dim templist4 As SimpleStringList

        ' Running y position of the next element; each text line advances it by 20.
        Dim yCounter As Integer = 50
        Dim tempBoolArray() As Boolean

        tempBool1 = False

        'Texts--------------------------------

        ''Display skills that are played

        tempString = "Sir, here is an overview of skill usage:"
        Call IO_AddText(tempString, 0, yCounter, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yCounter += 20


        ' Four parallel lists hold one table row per index: type, group, title and skill. Every
        ' Add goes to all four together, so index i lines up across them when the table is filled.
        templist1 = New SimpleStringList
        templist2 = New SimpleStringList
        templist3 = New SimpleStringList
        templist4 = New SimpleStringList

        ' The marker array is sized by the highest value in column 0 of the card-action list, so
        ' ids up to that value can be marked; a negative result is clamped to 0 so the ReDim gets
        ' a valid bound.
        tempInteger1 = game.Data.StringListObj(stringListID_CardActions).GetHighestValue(0, False)
        If tempInteger1 < 0 Then tempInteger1 = 0
        ReDim tempBoolArray(tempInteger1)


        Dim tempCounter As Integer
        Dim tempHasSet As Boolean
        Dim tempHasSkill1Id As Integer
        Dim tempHistString As String
        Dim tempDeterm1IO As Integer
        Dim tempDeterm2IO As Integer

        'Go through Overall List and write objects
        For tempCounter = 0 To game.Data.StringListObj(stringListID_AuxSkills).Length
            ' Reset for each row so a skill found on an earlier row is not carried over.
            tempHasSet = False
            tempHasSkill1Id = -1


            '  0    ID
            tempStringNr1 = Val(game.Data.StringListObj(stringListID_AuxSkills).Data(tempCounter, 0))

            'this story ALREADY exists, do nothing...
            If tempBoolArray(tempStringNr1) = False Then


                'Select skill used, according to how checked
                For tempDeterm1IO = 1 To 2

                    ' Columns 2 and 3 are tried in that order; the first one holding a usable
                    ' check wins.
                    tempHistString = game.Data.StringListObj(stringListID_AuxSkills).Data(tempCounter, 1 + tempDeterm1IO)

                    ' Normalizing lets one search pattern match both chk( and che( spellings, any
                    ' spacing and targetcharid; e.g. 'CHK(249, 1, targetCharId, 17)' becomes
                    ' 'che(249,1,charid,17)'.
                    tempHistString = tempHistString.ToLower
                    tempHistString = tempHistString.Replace(" ", "")
                    tempHistString = tempHistString.Replace("chk(", "che(")
                    tempHistString = tempHistString.Replace("targetcharid", "charid")

                    If InStr(tempHistString, "che(249,1,charid") > 0 Then
                        ' The position walks forward: start of the pattern, then charid, then the
                        ' first comma after it, then the first closing bracket after that comma.
                        tempInt1 = InStr(tempHistString, "che(249,1,charid")
                        tempInt1 = InStr(tempInt1, tempHistString, "charid")
                        tempInt1 = InStr(tempInt1, tempHistString, ",")
                        tempInt2 = InStr(tempInt1, tempHistString, ")")

                        ' For 'che(249,1,charid,17)>0' the comma after charid and the next ')'
                        ' enclose '17', so Val gives 17. A zero or non-numeric value fails the > 0
                        ' test and the next column is tried.
                        temp = Mid(tempHistString, tempInt1 + 1, tempInt2 - tempInt1 - 1)
                        tempInteger1 = Val(temp)
                        If tempInteger1 > 0 Then
                            tempHasSkill1Id = tempInteger1
                            Exit For
                        End If
                    End If
                Next tempDeterm1IO

                ' Rows without such a check are left out of the table and stay unmarked.
                If tempHasSkill1Id > 0 Then


                    'a skill has been used
                    tempBoolArray(tempStringNr1) = True

                    'get skill name
                    tempString = game.Data.StringListObj(stringListID_ActionGrouping).GetData(0, tempHasSkill1Id, 1)

                    ' Column 1 of the card-action row points to the action row in list 191; column
                    ' 3 is the text shown after the colon.
                    tempInteger13 = Val(game.Data.StringListObj(stringListID_CardActions).GetData(0, tempStringNr1, 1))
                    strName2 = game.Data.StringListObj(stringListID_CardActions).GetData(0, tempStringNr1, 3)

                    strName1 = game.Data.StringListObj(strLiActions).GetData(0, tempInteger13, 2)
                    ' Column 16 of that action row is the group shown in the table; tempInteger13
                    ' is reused to hold it.
                    tempInteger13 = Val(game.Data.StringListObj(strLiActions).GetData(0, tempInteger13, 16))

                    'Add object to temp sublists according to group
                    templist1.Add("STORY", 1, 0, 0, 0, 0, 0, False, False)
                    templist2.Add(tempInteger13.ToString, 1, 0, 0, 0, 0, 0, False, False)
                    ' The title reads 'action name: card text(id)' and the skill cell 'skill
                    ' name(skill id)'.
                    templist3.Add(strName1 & ": " & strName2 & "(" & tempStringNr1.ToString & ")", 1, 0, 0, 0, 0, 0, False, False)
                    templist4.Add(tempString & "(" & tempHasSkill1Id.ToString & ")", 1, 0, 0, 0, 0, 0, False, False)

                End If


            End If
        Next tempCounter


        Dim tempInstruction As String
        Dim tempBool2 As Boolean
        Dim tempCardList As SimpleList


        'Go through Card List and write objects
        For tempDeterm2IO = 1 To 2

            ' First pass scans director skills, second pass governor skills; both switch the same
            ' stringList2ID used by the loop below.
            If tempDeterm2IO = 1 Then stringList2ID = stringListID_DirSkills
            If tempDeterm2IO = 2 Then stringList2ID = stringListID_GovSkills


            'Go through Overall List and write objects
            For tempCounter = 0 To game.Data.StringListObj(stringList2ID).Length
                ' The skill extraction below matches the aux-skill pass, but here nothing is
                ' marked, so rows are never skipped as duplicates.
                tempBool2 = False
                tempHasSkill1Id = -1


                'Select skill used, according to how checked
                For tempDeterm1IO = 1 To 2

                    ' Columns 2 and 3 of the skill row are searched for the check, in that order.
                    tempHistString = game.Data.StringListObj(stringList2ID).Data(tempCounter, 1 + tempDeterm1IO)

                    tempHistString = tempHistString.ToLower
                    tempHistString = tempHistString.Replace(" ", "")
                    tempHistString = tempHistString.Replace("chk(", "che(")
                    tempHistString = tempHistString.Replace("targetcharid", "charid")

                    ' Same pattern search as in the aux-skill pass: the number after the comma
                    ' following charid is the skill id.
                    If InStr(tempHistString, "che(249,1,charid") > 0 Then
                        tempInt1 = InStr(tempHistString, "che(249,1,charid")
                        tempInt1 = InStr(tempInt1, tempHistString, "charid")
                        tempInt1 = InStr(tempInt1, tempHistString, ",")
                        tempInt2 = InStr(tempInt1, tempHistString, ")")

                        temp = Mid(tempHistString, tempInt1 + 1, tempInt2 - tempInt1 - 1)
                        tempInteger1 = Val(temp)
                        If tempInteger1 > 0 Then
                            tempHasSkill1Id = tempInteger1
                            Exit For
                        End If
                    End If
                Next tempDeterm1IO


                ' Only rows whose check names a skill id above 0 produce CARD rows.
                If tempHasSkill1Id > 0 Then

                    ' Column 0 holds bracketed card ids; each [n] with n > 0 is collected, e.g.
                    ' '[12] or [34]' yields 12 and 34.
                    tempInstruction = game.Data.StringListObj(stringList2ID).Data(tempCounter, 0)
                    tempCardList = New SimpleList
                    ' Each pass cuts the string after the closing bracket so the search moves on;
                    ' a '[' with no later ']' empties the string and ends the loop.
                    Do While InStr(tempInstruction, "[") > 0
                        tempInt1 = InStr(tempInstruction, "[")
                        tempInt2 = InStr(tempInt1, tempInstruction, "]")
                        If tempInt2 > tempInt1 Then
                            temp = Mid(tempInstruction, tempInt1 + 1, tempInt2 - tempInt1 - 1)
                            tempInstruction = Mid(tempInstruction, tempInt2 + 1)
                            tempInteger1 = Val(temp)
                            ' Zero, negative and non-numeric entries are dropped.
                            If tempInteger1 > 0 Then tempCardList.Add(tempInteger1, 0, 0, 0, 0, 0, 0, False, False)
                        Else
                            tempInstruction = ""
                        End If
                    Loop

                    ' One CARD row is written per collected card, all sharing the skill found for
                    ' this row.
                    For tempDeterm1IO = 0 To tempCardList.Counter
                        tempStringNr1 = tempCardList.Id(tempDeterm1IO)

                        'get skill name
                        tempString = game.Data.StringListObj(stringListID_ActionGrouping).GetData(0, tempHasSkill1Id, 1)

                        'Col 1 Card Title
                        strName1 = game.Data.StringListObj(stringListID_OhqSkills).GetData(0, tempStringNr1, 1)
                        ' Column 1 of list 277 is the card title and column 7 its group.
                        tempInteger13 = Val(game.Data.StringListObj(stringListID_OhqSkills).GetData(0, tempStringNr1, 7))

                        'Add object to temp sublists according to group
                        templist1.Add("CARD", 1, 0, 0, 0, 0, 0, False, False)
                        ' Group and title follow the same order as the STORY rows so both kinds
                        ' share the four table columns.
                        templist2.Add(tempInteger13.ToString, 1, 0, 0, 0, 0, 0, False, False)
                        templist3.Add(strName1 & "(" & tempStringNr1.ToString & ")", 1, 0, 0, 0, 0, 0, False, False)
                        templist4.Add(tempString & "(" & tempHasSkill1Id.ToString & ")", 1, 0, 0, 0, 0, 0, False, False)

                    Next tempDeterm1IO

                End If


            Next tempCounter

        Next tempDeterm2IO


        tempString = ""


        Dim tempTableId4 As Integer
        ' List 392 of SE_IO backs the table; it is cleared first so rows from an earlier draw are
        ' not kept.
        tempTableId4 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 392, 0, 0))


        Dim stringListPointer As StringListClass
        stringListPointer = game.Data.StringListObj(tempTableId4)
        stringListPointer.Clear()

        ' Four text columns whose widths 80 + 80 + 420 + 220 add up to the 800 px width used by
        ' the text lines on this page.
        stringListPointer.AddCol(0, "Type".ToUpper)
        stringListPointer.AddCol(1, "Group".ToUpper)
        stringListPointer.AddCol(2, "Title".ToUpper)
        stringListPointer.AddCol(3, "Skill".ToUpper)

        stringListPointer.ColValueType(0) = NewEnums.LibVarValueType.Text
        stringListPointer.ColValueType(1) = NewEnums.LibVarValueType.Text
        stringListPointer.ColValueType(2) = NewEnums.LibVarValueType.Text
        stringListPointer.ColValueType(3) = NewEnums.LibVarValueType.Text

        stringListPointer.ColWidth(0) = 80
        stringListPointer.ColWidth(1) = 80
        stringListPointer.ColWidth(2) = 420
        stringListPointer.ColWidth(3) = 220

        'Add Data
        For tempDeterm1IO = 0 To templist1.Counter
            ' AddRowWithData fills the four shown columns and blanks the rest of the row.
            stringListPointer.AddRowWithData(templist1.Id(tempDeterm1IO), templist2.Id(tempDeterm1IO), templist3.Id(tempDeterm1IO), templist4.Id(tempDeterm1IO), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            ' TempDesc is written at index Length, the index the loops in this file treat as the
            ' last row, so it mirrors the cells of the row just added.
            stringListPointer.TempDesc(stringListPointer.Length, 0) = templist1.Id(tempDeterm1IO)
            stringListPointer.TempDesc(stringListPointer.Length, 1) = templist2.Id(tempDeterm1IO)
            stringListPointer.TempDesc(stringListPointer.Length, 2) = templist3.Id(tempDeterm1IO)
            stringListPointer.TempDesc(stringListPointer.Length, 3) = templist4.Id(tempDeterm1IO)

            ' Any Nothing left in TempDesc is replaced with an empty string.
            If IsNothing(stringListPointer.TempDesc(stringListPointer.Length, 0)) = True Then stringListPointer.TempDesc(stringListPointer.Length, 0) = ""
            If IsNothing(stringListPointer.TempDesc(stringListPointer.Length, 1)) = True Then stringListPointer.TempDesc(stringListPointer.Length, 1) = ""
            If IsNothing(stringListPointer.TempDesc(stringListPointer.Length, 2)) = True Then stringListPointer.TempDesc(stringListPointer.Length, 2) = ""
            If IsNothing(stringListPointer.TempDesc(stringListPointer.Length, 3)) = True Then stringListPointer.TempDesc(stringListPointer.Length, 3) = ""
        Next tempDeterm1IO


        Dim tempInteger2 As Integer
        ' The table takes what the screen leaves after 660 px, at least 200: a 1080 px screen
        ' gives 420, a 768 px screen gives 108, which is raised to 200.
        tempInteger2 = game.ScreenHeight - 660
        If tempInteger2 < 200 Then tempInteger2 = 200

        'Add a beautiful table
        IO_AddTable(tempTableId4, 0, yCounter, 800, tempInteger2, 24)
        ' Leaves 30 px between the table and the closing text.
        yCounter += tempInteger2 + 30


        '  9.   Conclusion Message
        tempString = Helper_TextExtro(0, -1)

        ' The closing text from Helper_TextExtro goes under the table at full 800 px width.
        Call IO_AddText(tempString, 0, yCounter, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub


#End Region


#Region "Help Topic"

    'Explains a rule with text blocks, pictures and lines connecting them
    Public Sub ExecHardcodedStory_HelpTopic(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim tempInt1, tempInt2, tempInt3, tempInt4 As Integer

        'Get Stringlists
        Dim stringListID_IO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        'ID, Title, Text, Stringlist #
        Dim tempStoryStringList1 As String = "SE_Data"
        Dim stringListID_Characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 196, 0, 0))
        Dim thisLeaderID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim stringListID_CardActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 191, 0, 0))
        ' List 504 holds the help layout: one row per object, grouped by story id in column 0.
        Dim stringListID_Stories As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 504, 0, 0))

        ''Select ONE personality, skip drawing the rest
        Dim tempCharId2 As Integer = Helper_GetCharacterId(thisLeaderID, 8, 0, 0, -1)

        Dim gender1, strName1, strName2, job As String

        gender1 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempCharId2, 2)
        strName1 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempCharId2, 3)
        strName2 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempCharId2, 4)

        job = Helper_GetCharacterJobTitle(tempCharId2, False, False)

        ''Text Intro
        Dim tempString As String = game.Data.StringListObj(stringListID_CardActions).GetData(0, storyId, 2)


        ' Connector lines are opaque red and 1 px wide.
        Dim tempLineColR, tempLineColG, tempLineColB, tempLineColA, tempLineWidth As Integer
        tempLineColR = 255
        tempLineColG = 0
        tempLineColB = 0
        tempLineColA = 255
        tempLineWidth = 1


        'Set
        Dim yCounter2 As Integer
        ' Helper_TextIntro returns the y where content continues; everything below is placed from
        ' there.
        yCounter2 = Helper_TextIntro(tempString, 0, -1, 1)

        Dim strNameCombined As String = strName1 & " " & strName2
        yCounter2 += 10

        '  4.   Intro Message
        tempString = "Sir, "
        Call IO_AddText(tempString, 0, yCounter2, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yCounter2 += 20

        'Objects 1
        Dim hasHelp As Boolean = False

        ' A row found for storyId in list 504 switches on the laid-out help; otherwise only the
        ' fallback text at the end is shown.
        tempInt3 = game.Data.StringListObj(stringListID_Stories).FindRow2(0, storyId, 1, 0)
        If tempInt3 > -1 Then hasHelp = True


        ' templist1 collects text blocks that point at a picture, templist2 collects placed
        ' pictures; both are read after layout to draw the connectors.
        Dim templist1 As New SimpleStringList
        Dim templist2 As New SimpleStringList
        Dim tempInteger21, tempInteger22, tempInteger23, tempInteger24 As Integer
        ' 40 px is the horizontal gap between columns, 20 px the vertical gap added on each new
        ' line.
        tempInteger22 = 40
        tempInteger23 = 20
        Dim tempHelpKey As String
        Dim tempInteger1, tempInteger3, tempInteger4, tempInteger5, tempInteger6, tempInteger7 As Integer
        Dim tempHelpPic As String
        Dim tempLeftX, tempLeftY, tempLeftWidth, tempLeftHeight As Integer
        Dim tempMidX, tempMidY, tempMidWidth, tempMidHeight As Integer
        Dim tempRightX, tempRightY, tempRightWidth, tempRightHeight As Integer
        Dim tempCounter As Integer

        If hasHelp = True Then

            tempString = "Let me explain..."
            ' The returned height moves the line start below this text plus 10 px.
            tempInt1 = IO_AddTextAndReturnHeight(tempString, 0, yCounter2, 800, IO_ColNr.Black, IO_FontNr.Regular)
            yCounter2 += tempInt1 + 10

            ' tempInt4 is a horizontal offset added to every x; it is only ever set to 0 here, so
            ' all x values are relative to the left edge.
            tempInt4 = 0

            ' Rows are taken in list order, which matters: auto widths and y positions depend on
            ' the objects already placed in the current line.
            For tempCounter = 0 To game.Data.StringListObj(stringListID_Stories).Length

                'ID  = ID
                tempInt1 = Val(game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 0))
                ' Only rows of the requested story are laid out.
                If tempInt1 = storyId Then
                    '  1    Object type (0=text, 2=pic)
                    tempInteger21 = Val(game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 1))
                    '  2    New line
                    tempInteger24 = Val(game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 2))
                    '  3    Position (0=left, 1=mid, 2=right)
                    tempInteger3 = Val(game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 3))
                    '  4    Text or picture name
                    tempHelpKey = game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 4)

                    '  5    Width
                    tempInteger4 = Val(game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 5))
                    '  6    Height
                    tempInteger5 = Val(game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 6))

                    '  7    HelpPic
                    tempHelpPic = game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 7)

                    '  8    Pic X
                    '  9    Pic Y
                    tempInteger6 = Val(game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 8))
                    tempInteger7 = Val(game.Data.StringListObj(stringListID_Stories).Data(tempCounter, 9))

                    'New line: continue under the lowest object
                    If tempInteger24 = 1 Then
                        ' The new line starts under the lowest bottom edge of the three columns;
                        ' if nothing was placed yet, all values are 0 and y stays as it is.
                        tempInt1 = Math.Max(tempRightY + tempRightHeight, Math.Max(tempLeftY + tempLeftHeight, tempMidY + tempMidHeight))
                        If tempInt1 > 0 Then yCounter2 = tempInt1
                        ' Clearing the column boxes makes the next objects start fresh at the new
                        ' y.
                        tempInt4 = 0
                        tempLeftX = 0
                        tempLeftY = 0
                        tempLeftWidth = 0
                        tempLeftHeight = 0
                        tempMidX = 0
                        tempMidY = 0
                        tempMidWidth = 0
                        tempMidHeight = 0
                        tempRightX = 0
                        tempRightY = 0
                        tempRightWidth = 0
                        tempRightHeight = 0

                        ' 20 px spacing between lines.
                        yCounter2 += tempInteger23

                    End If

                    ' Text objects need non-empty text; type values other than 0 and 2 place
                    ' nothing.
                    If tempInteger21 = 0 And tempHelpKey.Length > 0 Then
                        'Calculate X and Y positions
                        '  0    Left
                        '  1    Center 800/2 - halfWidth
                        '  2    Right 800 - Width

                        If tempInteger4 > 0 Then
                            ' With a fixed width: left x is the offset, centre x is (800 - width)
                            ' / 2, right x is 800 - width, so a 300 px centre block gets x 250. y
                            ' is the column's bottom, or the line top if the column is empty.
                            If tempInteger3 = 0 Then
                                tempInteger1 = tempInt4
                                tempInt2 = Math.Max(tempLeftY, yCounter2) + tempLeftHeight
                            End If
                            If tempInteger3 = 1 Then
                                tempInteger1 = tempInt4 + CInt((800 - tempInteger4) / 2)
                                tempInt2 = Math.Max(tempMidY, yCounter2) + tempMidHeight
                            End If
                            If tempInteger3 = 2 Then
                                tempInteger1 = tempInt4 + 800 - tempInteger4
                                tempInt2 = Math.Max(tempRightY, yCounter2) + tempRightHeight
                            End If
                        Else
                            ' Without a width the block fills the room its neighbours leave: a
                            ' left block runs up to 40 px before an already placed centre or right
                            ' block, else 800 px.
                            If tempInteger3 = 0 Then
                                tempInteger1 = tempInt4
                                tempInt2 = Math.Max(tempLeftY, yCounter2) + tempLeftHeight
                                If tempMidX > 0 Then
                                    tempInteger4 = tempMidX - tempInteger22
                                ElseIf tempRightX > 0 Then
                                    tempInteger4 = tempRightX - tempInteger22
                                Else
                                    tempInteger4 = 800
                                End If
                            End If
                            If tempInteger3 = 1 Then
                                ' A centre block spans from 40 px after the left block's width to
                                ' 40 px before the right block's x, at least 100 px, centred on
                                ' 400; with a left width of 200 and a right x of 600 it gets width
                                ' 320 at x 240.
                                tempInt3 = 0
                                tempInt1 = 800
                                If tempLeftWidth > 0 Then tempInt3 = tempLeftWidth + tempInteger22
                                If tempRightX > 0 Then tempInt1 = tempRightX - tempInteger22
                                tempInteger4 = tempInt1 - tempInt3
                                If tempInteger4 < 100 Then tempInteger4 = 100
                                tempInteger1 = tempInt4 + CInt((800 / 2) - tempInteger4 / 2)
                                tempInt2 = Math.Max(tempMidY, yCounter2) + tempMidHeight
                            End If
                            If tempInteger3 = 2 Then
                                ' A right block runs from 40 px after the centre (or else left)
                                ' block's right edge to 800 and is aligned right; after the centre
                                ' block above it gets width 200 at x 600.
                                If tempMidX > 0 Then
                                    tempInteger4 = 800 - (tempMidX + tempMidWidth) - tempInteger22
                                ElseIf tempLeftWidth > 0 Then
                                    tempInteger4 = 800 - (tempLeftX + tempLeftWidth) - tempInteger22
                                Else
                                    tempInteger4 = 800
                                End If
                                tempInteger1 = tempInt4 + 800 - tempInteger4
                                tempInt2 = Math.Max(tempRightY, yCounter2) + tempRightHeight
                            End If
                        End If

                        ' Stacking under an existing block in the same column adds a 10 px gap.
                        If tempInteger3 = 0 And tempLeftHeight > 0 Then tempInt2 += 10
                        If tempInteger3 = 1 And tempMidHeight > 0 Then tempInt2 += 10
                        If tempInteger3 = 2 And tempRightHeight > 0 Then tempInt2 += 10

                        ' The returned height is saved so the next block in the column and the
                        ' next new line start below this one.
                        tempInteger5 = IO_AddTextAndReturnHeight(tempHelpKey, tempInteger1, tempInt2, tempInteger4, IO_ColNr.Black, IO_FontNr.Regular)

                        'Save all 4 Values of Objects (only those that have text)
                        If tempInteger3 = 0 Then
                            ' Each column remembers only its latest block. Position values other
                            ' than 0, 1 and 2 update no column and reuse the x and y left from the
                            ' previous object.
                            tempLeftX = tempInteger1
                            tempLeftY = tempInt2
                            tempLeftWidth = tempInteger4
                            tempLeftHeight = tempInteger5
                        End If

                        If tempInteger3 = 1 Then
                            tempMidX = tempInteger1
                            tempMidY = tempInt2
                            tempMidWidth = tempInteger4
                            tempMidHeight = tempInteger5
                        End If

                        If tempInteger3 = 2 Then
                            tempRightX = tempInteger1
                            tempRightY = tempInt2
                            tempRightWidth = tempInteger4
                            tempRightHeight = tempInteger5
                        End If

                        'Objects 2 - describing if a Help Pic existed
                        If tempHelpPic.Length > 1 Then
                            ' A text linked to a picture (name longer than 1 character) is stored
                            ' with its height as weight, then x, y, width and the target point
                            ' inside the picture from columns 8 and 9; the connector pass reads
                            ' these back as Weight and Data1 to Data5.
                            templist1.Add(tempHelpPic, tempInteger5, tempInteger1, tempInt2, tempInteger4, tempInteger6, tempInteger7, False, False)
                        End If

                    End If

                    ' Pictures take their width and height from columns 5 and 6 as given; there is
                    ' no auto width for them.
                    If tempInteger21 = 2 Then

                        'Calculate X and Y positions
                        '  0    Left
                        '  1    Center 800/2 - halfPicWidth
                        '  2    Right 800 - PicWidth
                        If tempInteger3 = 0 Then
                            tempInteger1 = tempInt4
                            tempInt2 = Math.Max(tempLeftY, yCounter2) + tempLeftHeight
                        End If
                        If tempInteger3 = 1 Then
                            tempInteger1 = tempInt4 + CInt((800 / 2) - tempInteger4 / 2)
                            tempInt2 = Math.Max(tempMidY, yCounter2) + tempMidHeight
                        End If
                        If tempInteger3 = 2 Then
                            tempInteger1 = tempInt4 + 800 - tempInteger4
                            tempInt2 = Math.Max(tempRightY, yCounter2) + tempRightHeight
                        End If

                        ' The column-based y is replaced by the current line top, so every picture
                        ' starts at the top of its line whatever is above it in the column.
                        tempInt2 = yCounter2

                        ' The picture name becomes a path under shadow/complex1/help/.
                        IO_AddTemporaryPic(tempInteger1, tempInt2, tempInteger4, tempInteger5, "shadow/complex1/help/" & tempHelpKey, Color.White, 0)
                        ' The picture's box is stored under its name so linked texts can find it:
                        ' Data1 x, Data2 y, Data3 width, Data4 height.
                        templist2.Add(tempHelpKey, 1, tempInteger1, tempInt2, tempInteger4, tempInteger5, 0, False, False)

                        'Save all 4 Values of Objects
                        If tempInteger3 = 0 Then
                            ' The picture's box also feeds the column tracking, so later texts in
                            ' this column stack below its height.
                            tempLeftX = tempInteger1
                            tempLeftY = tempInt2
                            tempLeftWidth = tempInteger4
                            tempLeftHeight = tempInteger5
                        End If
                        If tempInteger3 = 1 Then
                            tempMidX = tempInteger1
                            tempMidY = tempInt2
                            tempMidWidth = tempInteger4
                            tempMidHeight = tempInteger5
                        End If
                        If tempInteger3 = 2 Then
                            tempRightX = tempInteger1
                            tempRightY = tempInt2
                            tempRightWidth = tempInteger4
                            tempRightHeight = tempInteger5
                        End If
                    End If

                End If
            Next tempCounter

        End If


        ''Draw the lines connecting them

        Dim tempInteger16, tempInteger17 As Integer                    'semi-temp

        Dim tempInteger10, tempInteger11, tempInteger12, tempInteger13, tempInteger14, tempInteger15 As Integer

        Dim tempInt16, tempInt17 As Integer
        Dim tempCounter1 As Integer

        Dim tempString2 As String

        ' Connectors are drawn only after all objects are placed, so a text may link to a picture
        ' from a later row.
        For tempCounter1 = 0 To templist1.Counter
            tempString2 = templist1.Id(tempCounter1)
            tempInteger10 = templist1.Data1(tempCounter1)
            tempInteger11 = templist1.Data2(tempCounter1)
            tempInteger12 = templist1.Data3(tempCounter1)
            tempInteger13 = templist1.Data4(tempCounter1)
            tempInteger14 = templist1.Data5(tempCounter1)
            tempInteger15 = templist1.Weight(tempCounter1)

            'Find object 1
            '(if exists)
            tempInt16 = templist2.FindNr(tempString2, -1, -1, -1, -1, -1)
            ' Texts naming a picture that was not placed get no line.
            If tempInt16 > -1 Then

                ' Picture x, y and width are read first; tempInt16 then drops its role as index
                ' and takes the picture height.
                tempInteger16 = templist2.Data1(tempInt16)
                tempInt17 = templist2.Data2(tempInt16)
                tempInteger17 = templist2.Data3(tempInt16)
                tempInt16 = templist2.Data4(tempInt16)

                'Draw line
                If tempInteger11 > tempInt17 + tempInt16 And tempInteger10 <= tempInteger16 + tempInteger17 Then
                    ' Text lying below the picture and not entirely right of it: the line runs
                    ' from 5 px above the text's top centre to the target point, which is offset
                    ' from the picture's top-left. A text at x 0, y 300, width 200 under a picture
                    ' at y 100 with height 150 qualifies (300 > 250) and starts at (100, 295).
                    Call IO_AddLine(tempInteger10 + CInt(tempInteger12 / 2), tempInteger11 - 5, tempInteger16 + tempInteger13, tempInt17 + tempInteger14, tempLineColR, tempLineColG, tempLineColB, tempLineColA, tempLineWidth)
                ElseIf tempInteger10 + tempInteger12 < tempInteger16 Then
                    ' Text entirely left of the picture: the line leaves 5 px right of the text's
                    ' right edge at half its height.
                    Call IO_AddLine(tempInteger10 + tempInteger12 + 5, tempInteger11 + CInt(tempInteger15 / 2), tempInteger16 + tempInteger13, tempInt17 + tempInteger14, tempLineColR, tempLineColG, tempLineColB, tempLineColA, tempLineWidth)
                ElseIf tempInteger10 > tempInteger16 + tempInteger17 Then
                    ' Text entirely right of the picture: the line leaves 5 px left of the text at
                    ' half its height. A text that overlaps the picture horizontally and is not
                    ' below it gets no line.
                    Call IO_AddLine(tempInteger10 - 5, tempInteger11 + CInt(tempInteger15 / 2), tempInteger16 + tempInteger13, tempInt17 + tempInteger14, tempLineColR, tempLineColG, tempLineColB, tempLineColA, tempLineWidth)
                End If

            End If

        Next tempCounter1


        ''Last Ending Line - Decide what to print IF help existed - else print simple 
        If hasHelp = False Then

            'Generic Help Text = No help available for this ID
            tempString = "This is an interesting topic. But for the moment I have to refer you to the Game Manual."
            ' Shown only when list 504 has no row for the story.
            tempInt1 = IO_AddTextAndReturnHeight(tempString, 0, yCounter2, 800, IO_ColNr.Black, IO_FontNr.Regular)
            yCounter2 += tempInt1 + 10

        End If


    End Sub

#End Region

#Region "Leader Personality Overview"

    'Debug only = not in release!

    Public Sub ExecHardcodedStory_Secretary_CharOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        ''Get StringLists
        Dim stringListID_IO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringListID_Characters As Integer

        Dim tempStoryStringList1 As String = "SE_Data"
        ' Holds the current regime's id; characters belonging to it are matched on column 5 below.
        Dim thisLeaderID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim stringListID_CardActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 191, 0, 0))
        stringListID_Characters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 196, 0, 0))

        Dim stringListID_Spots As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 204, 0, 0))
        Dim stringListID_TextSize As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempStoryStringList1, 365, 0, 0))

        Dim tempCharId As Integer

        ''Select ONE personality, skip drawing the rest
        tempCharId = Helper_GetCharacterId(thisLeaderID, 8, 0, 0, -1)

        'PicList
        Dim dimension1 As Integer = game.Data.FindEventPic("", 8, "SE_Present")
        Dim dimension2 As Integer = game.Data.FindEventPic("", 9, "SE_Present")
        Dim dimension3 As Integer = game.Data.FindEventPic("", 11, "SE_Present")

        '''Read SubTab Setting
        Dim tempSubTab As Integer = 1
        '   Default = Demographic
        tempSubTab = Val(CheckUDSKey("SUBTAB2", "", 0, 0))

        ' Valid sub-tabs are 1 to 3 and 11 to 15, the values of the buttons below; anything else,
        ' e.g. 0, 7 or 16, falls back to 1 (Demographic).
        If tempSubTab < 1 Then tempSubTab = 1
        If tempSubTab > 3 And tempSubTab < 11 Then tempSubTab = 1
        If tempSubTab > 15 Then tempSubTab = 1

        ''Show Up Mode
        Dim tempShowUpMode As Integer = 0
        ' CURSHOW selects the leader filter 0 to 7, the values of the eight flags; anything out of
        ' range becomes 0 (all leaders).
        tempShowUpMode = Val(CheckUDSKey("CURSHOW", "", 0, 0))
        If tempShowUpMode < 0 Then tempShowUpMode = 0
        If tempShowUpMode > 7 Then tempShowUpMode = 0

        Dim strName0, strName1, strName2, job As String

        ' Names and job of the selected character are read from columns 2 to 4 of the character
        ' list.
        strName0 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempCharId, 2)
        strName1 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempCharId, 3)
        strName2 = game.Data.StringListObj(stringListID_Characters).GetData(0, tempCharId, 4)

        job = Helper_GetCharacterJobTitle(tempCharId, False, False)

        Dim intro As String
        intro = "Personnel overview"
        ' Helper_TextIntro draws the heading; the body below starts at the fixed y of 40.
        Call Helper_TextIntro(intro, 0, -1, 1)

        Dim strNameCombined As String = strName1 & " " & strName2


        'Get Leaders
        '''Create List with leader ids to print them
        Dim templist As New SimpleList
        Dim settlementId As Integer
        Dim iLeader As Integer
        Dim tempPosType As Integer
        Dim tempPosOrder As Integer
        Dim tempRowId As Integer

        ' Every row of the character list is checked; only characters whose column 5 equals the
        ' current regime id are collected.
        For iLeader = 0 To game.Data.StringListObj(stringListID_Characters).Length

            settlementId = Val(game.Data.StringListObj(stringListID_Characters).Data(iLeader, 5))

            If settlementId = thisLeaderID Then

                ' Column 6 is the position type and column 0 the row id stored in the list.
                tempPosType = Val(game.Data.StringListObj(stringListID_Characters).Data(iLeader, 6))
                tempRowId = Val(game.Data.StringListObj(stringListID_Characters).Data(iLeader, 0))

                'Display order
                If tempPosType = 6 Then
                    tempPosOrder = 0
                End If
                'Reserve
                If tempPosType = 5 Then
                    tempPosOrder = 1
                End If

                'OHQ
                If tempPosType = 4 Then
                    ' Type 4 matches here and again below; the later check wins, so type 4 ends
                    ' with order 4.
                    tempPosOrder = 2
                End If

                'dir
                If tempPosType = 10 Then
                    tempPosOrder = 3
                End If

                'Governor
                If tempPosType = 4 Then
                    tempPosOrder = 4
                End If

                'advisor
                If tempPosType = 3 Then
                    tempPosOrder = 5
                End If

                If tempPosType = 2 Then
                    tempPosOrder = 6
                End If

                If tempPosType = 8 Then
                    tempPosOrder = -1
                End If

                If tempPosType = 1 Then
                    tempPosOrder = 99
                End If

                ' Types below 1 and type 12 are left out. A type with no mapping above keeps the
                ' order of the previous matching row, or 0 before any.
                If Not (tempPosType = 12) And tempPosType >= 1 Then
                    templist.Add(tempRowId, tempPosOrder, 0, 0, 0, 0, 0, True, False)
                End If

            End If

        Next iLeader

        ' Sorts the collected leaders with SimpleList.Sort before the table helper is called.
        templist.Sort()


        ''Start Y Position and loop
        Dim yCounter1 As Integer = 0
        Dim yCounter As Integer = 40
        Dim xCounter1, xCounter As Integer

        ' Counter + 1 gives the number of collected leaders, counted before any filter flag
        ' applies.
        Dim tempInteger1 As Integer = templist.Counter + 1

        Dim tempString As String = "You have " & tempInteger1.ToString & " leaders in your service."
        Call IO_AddText(tempString, 0, yCounter, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yCounter += 30

        ' xCounter starts at 0; xCounter1 and yCounter1 keep the top-left of the button block so
        ' each button column can restart from it.
        xCounter1 = xCounter
        yCounter1 = yCounter

        ''Buttons and switches
        ''Tabs

        'Tabselect
        Dim tempInteger2 As Integer = 1
        ' This event id is handed to the table helper together with the tab value.
        Dim tempInteger3 As Integer = CheckGetEventByLib("SE_Present", 531, 0, 0)
        Dim tempInteger5 As Integer
        ' Tab open mode is switched on with tab 1 in its list; the same tab value 1 is passed to
        ' every button and flag below.
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(tempInteger2, 1, 0, 0, 0, 0, 0, True, False)


        ' A button is drawn active when its value equals the current sub-tab. Buttons form four
        ' columns 200 px apart with two rows 35 px apart: Demographic and Stats, SHQ and OHQ, Gov.
        ' and Dir., Aux and Personality.
        If tempSubTab = 1 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddButton("Demographic", xCounter, yCounter, 185, "SUBTAB2", 1, tempInteger5, "View Age, Xp, Seniority, etc..", tempInteger2, 0)
        yCounter += 35

        If tempSubTab = 2 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddButton("Stats", xCounter, yCounter, 185, "SUBTAB2", 2, tempInteger5, "View Strength, Wisdom, Charisma, etc..", tempInteger2, 0)

        ' Each new button column returns to the top row of the block.
        yCounter = yCounter1
        xCounter += 200

        If tempSubTab = 11 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddButton("SHQ Skills", xCounter, yCounter, 185, "SUBTAB2", 11, tempInteger5, "View subset of all Skill Types", tempInteger2, 0)
        yCounter += 35

        If tempSubTab = 12 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddButton("OHQ Skills", xCounter, yCounter, 185, "SUBTAB2", 12, tempInteger5, "View Strength, Wisdom, Charisma, etc..", tempInteger2, 0)

        yCounter = yCounter1
        xCounter += 200

        If tempSubTab = 13 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddButton("Gov. Skills", xCounter, yCounter, 185, "SUBTAB2", 13, tempInteger5, "View subset of all Skill Types", tempInteger2, 0)
        yCounter += 35

        If tempSubTab = 14 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddButton("Dir. Skills", xCounter, yCounter, 185, "SUBTAB2", 14, tempInteger5, "View Strength, Wisdom, Charisma, etc..", tempInteger2, 0)

        yCounter = yCounter1
        xCounter += 200

        If tempSubTab = 15 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddButton("Aux Skills", xCounter, yCounter, 185, "SUBTAB2", 15, tempInteger5, "View subset of all Skill Types", tempInteger2, 0)
        yCounter += 35

        If tempSubTab = 3 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddButton("Personality", xCounter, yCounter, 185, "SUBTAB2", 3, tempInteger5, "View the personality stats.", tempInteger2, 0)


        ' The flag row starts again at the left edge, 38 px below the second button row.
        xCounter = xCounter1

        'Flags
        yCounter += 38

        ' Eight flags, one per CURSHOW value 0 to 7, sit 100 px apart, each with a short label 40
        ' px to its right; the one matching the current filter is drawn set.
        If tempShowUpMode = 0 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddFlag(xCounter, yCounter, "Show All Leaders", "CURSHOW", 0, 0, tempInteger5, 1, tempInteger2)
        Call IO_AddText("ALL", xCounter + 40, yCounter + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xCounter += 100

        If tempShowUpMode = 1 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddFlag(xCounter, yCounter, "Show Reserve Pool Leaders", "CURSHOW", 1, 0, tempInteger5, 1, tempInteger2)
        Call IO_AddText("RES", xCounter + 40, yCounter + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xCounter += 100

        If tempShowUpMode = 2 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddFlag(xCounter, yCounter, "Show Operational (OHQ) Commanders", "CURSHOW", 2, 0, tempInteger5, 1, tempInteger2)
        Call IO_AddText("OHQ", xCounter + 40, yCounter + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xCounter += 100

        If tempShowUpMode = 3 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddFlag(xCounter, yCounter, "Show Strategic (SHQ Commanders)", "CURSHOW", 3, 0, tempInteger5, 1, tempInteger2)
        Call IO_AddText("SHQ", xCounter + 40, yCounter + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xCounter += 100

        If tempShowUpMode = 4 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddFlag(xCounter, yCounter, "Show Council Directors", "CURSHOW", 4, 0, tempInteger5, 1, tempInteger2)
        Call IO_AddText("DIR", xCounter + 40, yCounter + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xCounter += 100

        If tempShowUpMode = 5 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddFlag(xCounter, yCounter, "Show Governors", "CURSHOW", 5, 0, tempInteger5, 1, tempInteger2)
        Call IO_AddText("GOV", xCounter + 40, yCounter + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xCounter += 100

        If tempShowUpMode = 6 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddFlag(xCounter, yCounter, "Show Advisors", "CURSHOW", 6, 0, tempInteger5, 1, tempInteger2)
        Call IO_AddText("ADV", xCounter + 40, yCounter + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xCounter += 100

        If tempShowUpMode = 7 Then tempInteger5 = 1 Else tempInteger5 = 0
        Call IO_AddFlag(xCounter, yCounter, "Show Secretary", "CURSHOW", 7, 0, tempInteger5, 1, tempInteger2)
        Call IO_AddText("SEC", xCounter + 40, yCounter + 2, 40, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        xCounter += 100


        xCounter = xCounter1
        ' The table starts 125 px below the top of the button block, clear of the flag row at 73
        ' px.
        yCounter = yCounter1 + 90 + 35


        'Add table

        Dim tempTableId2 As Integer

        ' List 391 of SE_IO is cleared so the helper below fills it from scratch for the chosen
        ' sub-tab and filter.
        tempTableId2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))


        Dim stringListPointer As StringListClass
        stringListPointer = game.Data.StringListObj(tempTableId2)
        stringListPointer.Clear()

        ' The helper receives the sub-tab, the tab value, the event id and the filter, which
        ' decide the columns and the leaders listed.
        Helper_MakeLeaderCompareStringlist(stringListPointer, tempSubTab, -1, True, tempInteger2, tempInteger3, tempShowUpMode)

        Dim tempTableHeight As Integer

        ' Height is the screen height minus 735, plus 220 when GuiDown is set, at least 200: a
        ' 1080 px screen gives 345, or 565 with GuiDown.
        tempTableHeight = game.ScreenHeight - 735

        If game.EditObj.GuiDown = True Then tempTableHeight += 220


        If tempTableHeight < 200 Then tempTableHeight = 200

        ' Moves the table 10 px up towards the flag row.
        yCounter -= 10

        'Add a beautiful table
        IO_AddTable(tempTableId2, 0, yCounter, 820, tempTableHeight, 50)


        ' Leaves 30 px between the table and the closing text.
        yCounter += tempTableHeight + 30


        '  9.   Conclusion Message
        tempString = Helper_TextExtro(0, -1)
        ' The closing text from Helper_TextExtro goes under the table at 800 px width.
        Call IO_AddText(tempString, 0, yCounter, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

#End Region


End Class
